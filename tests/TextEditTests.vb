Imports System.Windows.Forms

Public Class TextEditTests
    <Fact>
    Sub NtedyEditsErasesAndAddsStepped()
        Session("text 0,0 a", "text 10,0 b", "text 20,0 c")
        Answer(Of Form1)(Sub(f)
                             Dim box As TextBox = Find(Of TextBox)(f, "TextBox1")
                             Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c", box.Text)
                             box.Text = "A" & vbLf & vbLf & "c" & vbLf & "d" & vbLf & "e"
                             Find(Of Button)(f, "Button1").PerformClick()
                         End Sub)
        Run("ntedy", "6 7 8")
        Assert.Equal({"6 DBText 0 (0,0) A", "8 DBText 0 (20,0) c", "9 DBText 0 (30,0) d", "A DBText 0 (40,0) e"}, List())
    End Sub
End Class
