Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports DWGsync.DWGsync

''' <summary>
''' xUnit runs the tests of one collection one after another, and these tests all share the host's
''' static state and the redirected console.
''' </summary>
<Collection("host")> _
Public Class LoadAndSyncTests

    <Fact> _
    Public Sub LoadingWritesTheBannerToTheCommandLine()
        Start(Nothing, "A.dwg")
        Assert.Contains(vbLf & "DWGsync command (FULL) loaded. (C)2012", Output.ToString())
        Assert.Contains(vbLf & "__________ CAD, PLM, GIS/FM custom application development", Output.ToString())
    End Sub

    <Fact> _
    Public Sub DWGsyncWithOneDrawingRefusesAndAttachesNothing()
        Start(Nothing, "A.dwg")
        Run("DWGsync")
        ' The later lines must show no second box and leave every syncBox1 hidden, so the refused
        ' DWGsync attached nothing.
        Assert.Equal({"Need at least 2 opened drawings for DWGsync !"}, Boxes)
        Run("SCROLLLOCK", "ZOOM 2", "MSG 522", "MOVE 1 1")
        Assert.Single(Boxes)
        Assert.DoesNotContain(Windows.Forms.Application.OpenForms.OfType(Of syncBox1)(), Function(box) box.Visible)
    End Sub

    <Fact> _
    Public Sub DWGsyncMakesTheActiveDrawingMasterAndRecordsTheFollowers()
        StartThree()
        Run("DWGsync")
        Assert.Equal({"The current drawing M.dwg is now the ""DWGsync MASTER""." & vbCrLf & vbCrLf & "Tile windows vertically?"}, Boxes)
        Assert.Equal("M.dwg", MyCommands.actdoc.Name)
        Dim a As Document = Core.Application.DocumentManager.Cast(Of Document)().First()
        ' Entries follow opening order. Entry 0 is A, with centre (100,50), height 80 and A's
        ' window handle. Entry 1 is B at (-20,0), and entry 2, M's place, holds handle 0.
        Assert.Equal(New Point2d(100, 50), MyCommands.viewCtrA(0))
        Assert.Equal(80.0, MyCommands.viewSizeA(0))
        Assert.Equal(CInt(a.Window.Handle), MyCommands.viewHANDLEA(0))
        Assert.Equal(New Point2d(-20, 0), MyCommands.viewCtrA(1))
        Assert.Equal(0, MyCommands.viewHANDLEA(2))
        Assert.Contains("Pressing [Scroll Lock] to start synchronization", Output.ToString())
        Assert.True(ScrollLockKeyboard.State)
        Assert.True(MyCommands.syncBox.Visible)
        Assert.Equal("[DWGsync ScrLock=ON]", Status())
        Assert.True(CType(MyCommands.syncBox.Controls("Scroll1"), CheckBox).Checked)
        ' A second DWGsync from A makes A the master. After M is closed, A's pan of 5,2 must move
        ' B from (-20,0) to (-15,2).
        Run("DOC A.dwg", "DWGsync", "DOC M.dwg", "CLOSE", "DOC A.dwg", "PAN 5 2")
        Assert.Equal(New Point2d(-15, 2), View("B.dwg").CenterPoint)
    End Sub

End Class
