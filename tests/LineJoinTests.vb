''' <summary>
''' Selects three collinear layer-A lines and two layer-B lines, and checks that LineJoin merges
''' only the A lines, across their gaps, into handle 9.
''' </summary>
Public Class LineJoinTests
    <Fact>
    Sub JoinsCollinearLinesOfOneLayerOnly()
        Session("layer A", "line 0,0 1,0", "line 2,0 3,0", "line 5,0 6,0", "layer B", "line 3,0 4,0", "line 0,1 1,1",
                "LineJoin", "7 8 9 B C")
        Assert.Equal({"9 Line A (0,0) (6,0)", "B Line B (3,0) (4,0)", "C Line B (0,1) (1,1)"}, List())
    End Sub
End Class
