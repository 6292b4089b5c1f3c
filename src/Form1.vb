Public Class Form1
    Public txtarycnt As Integer
    Public sortSw As Integer

    'NtextEdit は vbCrLf で行に分けるので, 入力された行を vbCrLf でつないで返す.
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        TextBox1.Text = String.Join(vbCrLf, TextBox1.Lines)
    End Sub
End Class
