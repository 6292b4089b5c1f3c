Imports Teigha.DatabaseServices
Imports HostMgd.ApplicationServices

' Lines against a stored segment and against a block: net2pjoin, blkJoin, blkCut, BlockTrim2.
Public Class BlockLineTests
    ' Block PIN is a circle of radius 1 on layer 0 and a circle of radius 5 on layer OFF (frozen or
    ' hidden); reference A stands at 10,0.
    Private Shared Sub DrawPin(offFlag As String)
        Session("block PIN 0,0", "circle 0,0 1", "layer OFF", "circle 0,0 5", "endblock", "layer OFF " & offFlag, "layer 0",
                "insert PIN 10,0")
    End Sub

    <Fact>
    Sub Net2pjoinJoinsNearTheSegmentAndResetsTheMargin()
        Session("line 0,0 4,0", "line 5,0 8,0", "layer B", "line 9,0 12,0", "layer L locked", "line 12,0 14,0", "line 14,0 15,0",
                "layer 0", "line 0,5 4,5", "line 5,5 8,5",
                "setvar USERR1 0", "setvar USERR2 0", "setvar USERR3 15", "setvar USERR4 0", "setvar USERR5 1", "net2pjoin")
        ' Same layer: one line; layer B: they meet in the middle of the gap; locked and far lines stay.
        Assert.Equal({"7 Line 0 (0,0) (8.5,0)", "9 Line B (8.5,0) (12,0)", "B Line L (12,0) (14,0)", "C Line L (14,0) (15,0)",
                      "D Line 0 (0,5) (4,5)", "E Line 0 (5,5) (8,5)"}, List())
        Assert.Equal(0.0, Application.GetSystemVariable("USERR5"))
        ' With the margin at 0 a second run changes nothing.
        Run("setvar USERR2 5", "setvar USERR4 5", "net2pjoin")
        Assert.Equal(6, List().Length)
    End Sub

    <Fact>
    Sub BlkJoinJoinsTheLineBrokenAroundTheBlock()
        DrawPin("frozen")
        Run("line 0,0 9,0", "line 11,0 20,0", "blkJoin", "A")
        Assert.Equal({"A BlockReference 0 PIN (10,0)", "C Line 0 (0,0) (20,0)"}, List())
    End Sub

    <Fact>
    Sub BlkCutSplitsThroughLinesAndTrimsEndsInside()
        DrawPin("hidden")
        Run("line 0,0 20,0", "line 10.6,-8 10.6,0", "line 0,3 20,3")
        ' A picked line is not a block: nothing changes.
        Dim before As String() = List()
        Run("blkCut", "B")
        Assert.Equal(before, List())
        Run("blkCut", "A")
        ' Only the radius-1 circle counts: the radius-5 one is on a hidden layer.
        Assert.Equal({"A BlockReference 0 PIN (10,0)", "B Line 0 (0,0) (9,0)", "C Line 0 (10.6,-8) (10.6,-0.8)", "D Line 0 (0,3) (20,3)",
                      "E Line 0 (11,0) (20,0)"}, List())
    End Sub

    <Fact>
    Sub BlockTrim2TrimsAsBlkCutDoes()
        DrawPin("frozen")
        Run("line 0,0 20,0")
        Assert.True(CadBlockTools.BlockTrim2(CadHost.IdOf("A")))
        Assert.Equal({"A BlockReference 0 PIN (10,0)", "B Line 0 (0,0) (9,0)", "C Line 0 (11,0) (20,0)"}, List())
    End Sub

    <Fact>
    Sub LayersOffFrozenOrHiddenLeaveTheBlockBox()
        DrawPin("hidden")
        Run("layer F frozen", "layer K locked", "layer 0")
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Assert.Equal({"0", "K", Nothing}, CadBlockTools.GetOnLayerNameArray(db, True, True, False))
        Assert.Equal({"0", "OFF", "F", Nothing}, CadBlockTools.GetOnLayerNameArray(db, False, False, True))
        Assert.Equal("K", CadBlockTools.GetLockedLayerNames(db))
        Dim minx, miny, maxx, maxy As Double
        Assert.Equal(1, CadBlockTools.GetBlockRect(CadHost.IdOf("A"), minx, miny, maxx, maxy).Count)
        Assert.Equal({9.0, -1.0, 11.0, 1.0}, {minx, miny, maxx, maxy})
    End Sub
End Class
