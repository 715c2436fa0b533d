Imports Autodesk.AutoCAD.Geometry
Imports DWGsync.DWGsync

''' <summary>Each job of the plug-in, typed through the host's line runner as a user would.</summary>
<Collection("host")> _
Public Class JobTests

    ''' <summary>
    ''' Checks only A's centre and height, read from a fresh copy of A's current view; the width is
    ''' asserted separately where it matters.
    ''' </summary>
    Private Sub AssertFollowerA(ByVal x As Double, ByVal y As Double, ByVal height As Double)
        Assert.Equal(New Point2d(x, y), View("A.dwg").CenterPoint)
        Assert.Equal(height, View("A.dwg").Height)
    End Sub

    <Fact> _
    Public Sub MasterPanAndZoomMoveAndScaleTheFollowersOnlyWhileScrollLockIsOn()
        StartThree()
        ' N.dwg is opened after DWGsync, so it is not recorded as a follower. PAN 5 2 and ZOOM 0.5
        ' on master M (height 200, width 300) should move A from (100,50) to (105,52) and halve
        ' its height 80 and width 120. B should move from (-20,0) to (-15,2), and N keeps its
        ' default height of 100.
        Run("DWGsync", "OPEN N.dwg", "DOC M.dwg", "PAN 5 2", "ZOOM 0.5")
        AssertFollowerA(105, 52, 40)
        Assert.Equal(100.0, View("N.dwg").Height)
        Assert.Equal(60.0, View("A.dwg").Width)
        Assert.Equal(New Point2d(-15, 2), View("B.dwg").CenterPoint)
        ' DWGsync turns Scroll Lock on, so this SCROLLLOCK turns it off, and the next pan and zoom
        ' must leave A where it was.
        Run("SCROLLLOCK", "PAN 5 2", "ZOOM 0.5")
        AssertFollowerA(105, 52, 40)
    End Sub

    <Fact> _
    Public Sub OnlyWatchedWindowMessagesSyncTheFollowers()
        StartThree()
        ' Scroll Lock is off during the pan, so only the master moves. The later messages then
        ' decide whether A catches up: 513 must not move it and 522 must.
        Run("DWGsync", "SCROLLLOCK", "PAN 5 2", "SCROLLLOCK", "MSG 513")
        AssertFollowerA(100, 50, 80)
        Run("MSG 522")
        AssertFollowerA(105, 52, 80)
    End Sub

    <Fact> _
    Public Sub TheProfileAddsAWatchedMessageAndTurnsDebugOutputOn()
        Dim profile As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(profile, {"[CADSdwgsync]", "WinMsg=1234", "Debug=1"})
        StartThree(profile)
        ' WinMsg=1234 adds 1234 to the watched messages, while 512 stays unwatched and is not
        ' logged. DISPLACE shows -5,-2 for the pan of 5,2, and RESCALE shows 200->200 because the
        ' master's height did not change.
        Run("DWGsync", "SCROLLLOCK", "PAN 5 2", "SCROLLLOCK", "MSG 512", "MSG 1234")
        AssertFollowerA(105, 52, 80)
        Assert.Contains("1234< ", Output.ToString())
        Assert.DoesNotContain("512< ", Output.ToString())
        Assert.Contains(" >DISPLACE= -5,-2", Output.ToString())
        Assert.Contains(" >RESCALE= 200->200", Output.ToString())
    End Sub

    <Fact> _
    Public Sub EveryEleventhPointerMoveSyncsTheFollowersUntilDWGsyncOff()
        StartThree()
        Run("DWGsync", "SCROLLLOCK", "PAN 5 2", "SCROLLLOCK")
        ' Ten moves leave A unchanged and the eleventh syncs it; the host ignores the 1 1
        ' arguments.
        Run(Enumerable.Repeat("MOVE 1 1", 10).ToArray())
        AssertFollowerA(100, 50, 80)
        Run("MOVE 1 1")
        AssertFollowerA(105, 52, 80)
        Run("DWGsyncOff", "SCROLLLOCK", "PAN 5 2", "SCROLLLOCK")
        Run(Enumerable.Repeat("MOVE 1 1", 11).ToArray())
        AssertFollowerA(105, 52, 80)
    End Sub

    <Fact> _
    Public Sub DWGsyncUpdRefusesBeforeDWGsyncAndFromAFollower()
        StartThree()
        Run("DWGsyncUpd", "DWGsync", "DOC A.dwg", "DWGsyncUpd")
        ' Only boxes ending in ! are compared, which leaves out DWGsync's own tile question.
        Assert.Equal({"Run DWGsync first !", "Master DWG must be active !"}, Boxes.Where(Function(box) box.EndsWith("!")))
        Assert.False(ScrollLockKeyboard.State)
    End Sub

    <Fact> _
    Public Sub AChangedLayoutOrViewDirectionStopsSyncing()
        StartThree()
        Run("DWGsync", "CTAB Layout1", "PAN 5 2")
        Run("SCROLLLOCK", "CTAB Model", "VPOINT 1 1 1", "ZOOM 0.5")
        AssertFollowerA(100, 50, 80)
        ' Splitting on the warning gives one more piece than there are occurrences, so 2 means one
        ' warning for the layout change and one for the view direction.
        Assert.Equal(2, Split(Output.ToString(), "Warning: changed layout or view direction!").Length - 1)
        Assert.False(ScrollLockKeyboard.State)
    End Sub

    <Fact> _
    Public Sub DWGsyncUpdWarnsOfTouchedAndShiftedFollowers()
        StartThree()
        Run("DWGsync", "DOC A.dwg", "ZOOM 0.5", "DOC M.dwg", "PAN 5 2")
        Assert.Contains("Warning: drawing A.dwg was touched manually!", Output.ToString())
        ' Closing the active A makes M active again, because the host picks the last drawing left.
        ' The text of the B warning between the slash and the ending is not pinned.
        Run("DOC A.dwg", "CLOSE", "DWGsyncUpd", "PAN 5 2")
        Assert.Contains("Warning: drawing B.dwg/", Output.ToString())
        Assert.Contains(" is different or does not exist!", Output.ToString())
        Run("DOC B.dwg", "CLOSE", "DWGsyncUpd")
        Assert.Equal("Need at least 2 opened drawings for DWGupd !", Boxes.Last())
    End Sub

    <Fact> _
    Public Sub DWGsyncOffRemovesTheStatusBoxAndStopsSyncing()
        StartThree()
        Run("DWGsync", "DWGsyncOff", "ZOOM 0.5", "MSG 522")
        Assert.True(MyCommands.syncBox.IsDisposed)
        AssertFollowerA(100, 50, 80)
        ' The single box is DWGsync's tile question; nothing after DWGsyncOff may show another.
        Assert.Single(Boxes)
    End Sub

    <Fact> _
    Public Sub ClosingAFollowerKeepsSyncingAndClosingTheMasterEndsIt()
        StartThree()
        ' Closing B leaves A and M, with M active. The second CLOSE closes the master itself.
        Run("DWGsync", "DOC B.dwg", "CLOSE", "PAN 5 2")
        AssertFollowerA(105, 52, 80)
        Run("CLOSE", "MSG 522")
        Assert.True(MyCommands.syncBox.IsDisposed)
        Assert.Single(Boxes)
    End Sub

    <Fact> _
    Public Sub TheStatusBoxShowsScrollLockAndHidesWithAnUntiledMaster()
        StartThree()
        ' With No the windows are not tiled, and the box must stay hidden while its text and check
        ' box still follow Scroll Lock.
        Answer = DialogResult.No
        Run("DWGsync")
        Assert.False(MyCommands.syncBox.Visible)
        Run("SCROLLLOCK", "MSG 0")
        Assert.Equal("[DWGsync ScrLock=off]", Status())
        Assert.False(CType(MyCommands.syncBox.Controls("Scroll1"), CheckBox).Checked)
    End Sub

    <Fact> _
    Public Sub TheStatusBoxShowsEachUpdatedFollowerInRed()
        StartThree()
        Run("DWGsync")
        Dim shown As New List(Of String)
        Dim text As Control = MyCommands.syncBox.Controls("syncBoxT")
        ' ForeColorChanged fires only when the colour really changes, so a follower updated while
        ' the text is already red adds no entry.
        AddHandler text.ForeColorChanged, Sub() shown.Add(text.Text & "/" & text.ForeColor.Name)
        Run("PAN 5 2")
        Assert.Equal({"Updated A/Red", "[DWGsync ScrLock=ON]/Black"}, shown)
    End Sub

    <Fact> _
    Public Sub UnloadingPressesScrollLockOffAndDetachesEverything()
        StartThree()
        ' QUIT calls Terminate but leaves the host's drawings open, so the later lines check that
        ' no handler is left to move A.
        Run("DWGsync", "QUIT")
        Assert.False(ScrollLockKeyboard.State)
        Assert.True(MyCommands.syncBox.IsDisposed)
        Run("SCROLLLOCK", "ZOOM 0.5", "MSG 522")
        AssertFollowerA(100, 50, 80)
    End Sub

End Class
