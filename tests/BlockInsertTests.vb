Imports System.Windows.Forms

Public Class BlockInsertTests
    ' Blocks a1 (a non-constant and a constant attribute definition) and B2; _x and $y stay unlisted.
    Private Shared Sub Draw()
        Session("block B2 0,0", "circle 0,0 1", "endblock", "block _x 0,0", "endblock", "block $y 0,0", "endblock",
                "block a1 5,5", "line 5,5 6,5", "attdef 5,6 NO 12", "attdef 5,7 KIND pin constant", "endblock")
    End Sub

    ' Picks a1 in the list, as a click would, and presses the given button.
    Private Shared Sub Pick(button As String)
        Answer(Of Form2)(Sub(f)
                             Dim names As ListBox = Find(Of ListBox)(f, "ListBox1")
                             ' The assertion also fixes the order, a1 before B2, and that order is
                             ' what makes index 0 pick a1.
                             Assert.Equal({"a1", "B2"}, names.Items.Cast(Of String)())
                             names.SelectedIndex = 0
                             Find(Of Button)(f, button).PerformClick()
                         End Sub)
    End Sub

    <Fact>
    Sub OkInsertsWithAttributesAndQueuesCopybase()
        Draw()
        ' Pick only arms a timer, and the dialog is shown and answered while Run executes blkin,
        ' so Pick has to come first.
        Pick("Button1")
        Dim out As String = Run("blkin")
        Assert.Contains("[queued] copybase L \r0,0 ", out)
        Assert.Contains("[queued] erase L \r", out)
        Assert.Contains("[queued] pasteclip ", out)
        ' The reference lands at 0,0 although a1's base is 5,5. Only the non-constant attribute NO
        ' gets a line, and the constant KIND gets none.
        Assert.Equal({"E BlockReference 0 a1 (0,0)", "  NO = 12"}, List())
    End Sub

    <Fact>
    Sub YesInsertsAndHandsTheNameToTheLispRoutine()
        Draw()
        Pick("Button2")
        Assert.Contains("[queued] BLKINLSP ", Run("blkin"))
        ' USERS1 carries the chosen block name for the Lisp routine queued above.
        Assert.Equal("a1", HostMgd.ApplicationServices.Application.GetSystemVariable("USERS1"))
        Assert.Equal({"E BlockReference 0 a1 (0,0)", "  NO = 12"}, List())
    End Sub

    ' Types a name into the box, as a user may instead of picking, and presses the given button.
    Private Shared Sub Enter(name As String, button As String)
        Answer(Of Form2)(Sub(f)
                             Find(Of TextBox)(f, "TextBox1").Text = name
                             Find(Of Button)(f, button).PerformClick()
                         End Sub)
    End Sub

    <Fact>
    Sub ATypedPrefixInsertsItsBlockAndAnUnknownNameNothing()
        Draw()
        ' The typed capital A finds a1 although it is neither the whole name nor the same case.
        Enter("A", "Button2")
        Run("blkin")
        Assert.Equal("a1", HostMgd.ApplicationServices.Application.GetSystemVariable("USERS1"))
        Assert.Equal({"E BlockReference 0 a1 (0,0)", "  NO = 12"}, List())
        Enter("zz", "Button1")
        Dim out As String = Run("blkin")
        Assert.DoesNotContain("error:", out)
        Assert.DoesNotContain("[queued]", out)
        ' The two lines are the reference and its attribute from the first insert, so the name zz
        ' added nothing.
        Assert.Equal(2, List().Length)
    End Sub

    <Fact>
    Sub CancelInsertsNothing()
        Draw()
        Pick("Button3")
        ' Cancel queues no command and leaves the drawing with no entities, since the block
        ' definitions are not listed.
        Assert.DoesNotContain("[queued]", Run("blkin"))
        Assert.Empty(List())
    End Sub
End Class
