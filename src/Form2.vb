''' <summary>
''' Copies the text of the item chosen in ListBox1 into TextBox1 each time the selection changes; a
''' cleared selection leaves TextBox1 as it was.
''' </summary>
Public Class Form2
    'リストで選んだブロック名を TextBox1 に入れる.
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        If ListBox1.SelectedItem IsNot Nothing Then TextBox1.Text = ListBox1.SelectedItem.ToString()
    End Sub
End Class
