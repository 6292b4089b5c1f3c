Imports System.Windows.Forms

Public Class TextEditTests
    ' Checks what the dialog shows, types the new lines as a user does (LF) and presses a button.
    Private Shared Sub Edit(shown As String, typed As String, Optional button As String = "Button1")
        Answer(Of Form1)(Sub(f)
                             Dim box As TextBox = Find(Of TextBox)(f, "TextBox1")
                             ' The dialog joins lines with CRLF, so the expected text is converted
                             ' before comparing.
                             Assert.Equal(shown.Replace(vbLf, vbCrLf), box.Text)
                             box.Text = typed
                             Find(Of Button)(f, button).PerformClick()
                         End Sub)
    End Sub

    <Fact>
    Sub NtedyEditsErasesAndAddsStepped()
        Session("text 0,0 a", "text 10,0 b", "text 20,0 c")
        ' Here b's line is left empty, and d and e are extra lines.
        Edit("a" & vbLf & "b" & vbLf & "c", "A" & vbLf & vbLf & "c" & vbLf & "d" & vbLf & "e")
        Run("ntedy", "8 6 7")
        ' Handles 8 6 7 are given out of order, yet the dialog lists a, b, c by position. The
        ' emptied b (handle 7) is erased, and d and e continue the 10-unit step at x 30 and 40.
        Assert.Equal({"6 DBText 0 (0,0) A", "8 DBText 0 (20,0) c", "9 DBText 0 (30,0) d", "A DBText 0 (40,0) e"}, List())
    End Sub

    <Fact>
    Sub NtedyOrdersATallSpreadTopDown()
        Session("text 0,0 low", "text 1,10 high", "text 0,5 mid")
        ' The texts spread 10 high and 1 wide, so they are listed top down.
        Edit("high" & vbLf & "mid" & vbLf & "low", "high" & vbLf & "mid" & vbLf & "low" & vbLf & "lower")
        Run("ntedy", "6 7 8")
        ' The added line steps another -5 below low, to (0,-5).
        Assert.Equal("9 DBText 0 (0,-5) lower", List().Last())
    End Sub

    <Fact>
    Sub NtednKeepsSelectionOrderDropsExtraLinesAndErasesMissingOnes()
        Session("text 0,0 a", "text 10,0 b", "text 20,0 c")
        ' ntedn lists texts in selection order, 8 6 7, which gives c, a, b.
        Edit("c" & vbLf & "a" & vbLf & "b", "C" & vbLf & "A" & vbLf & "b" & vbLf & "extra")
        Run("ntedn", "8 6 7")
        ' The fourth typed line has no text to go to, so it is dropped.
        Assert.Equal({"6 DBText 0 (0,0) A", "7 DBText 0 (10,0) b", "8 DBText 0 (20,0) C"}, List())
        Edit("A" & vbLf & "b", "x")
        Run("ntedn", "6 7")
        ' With one typed line for two texts, handle 6 takes x and handle 7 is erased.
        Assert.Equal({"6 DBText 0 (0,0) x", "8 DBText 0 (20,0) C"}, List())
    End Sub

    <Fact>
    Sub CancelChangesNothing()
        Session("text 0,0 a", "text 10,0 b")
        Edit("a" & vbLf & "b", vbLf & "B" & vbLf & "c", "Button2")
        ' Button2 cancels, so the typed changes, including the leading empty line, are not
        ' applied.
        Run("ntedy", "6 7")
        Assert.Equal({"6 DBText 0 (0,0) a", "7 DBText 0 (10,0) b"}, List())
    End Sub
End Class
