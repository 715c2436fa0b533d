' Keeps the views of several open AutoCAD drawings in step with one master drawing. The DWGsync
' command records the master's view and each other drawing's view in shared arrays, shows a small
' modeless status form, and hooks command-end, message, point-monitor and close events. While
' Scroll Lock is on and no update is already running, those events queue DwgDoUpdate in
' application context. DwgDoUpdate shifts and rescales every follower view by the master's change
' since the last recorded baseline, then takes the master's current view as the new baseline.
' DWGsyncOff, closing the master, or unloading the extension removes the hooks and disposes the
' form.
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Windows

Imports System.IO
Imports System.Windows.Forms


''' <summary>
''' Implements IExtensionApplication so AutoCAD calls Initialize on load and Terminate on unload.
''' All sync state is held in shared fields so that the commands and the event handlers read and
''' write the same values.
''' </summary>
Public Class MyCommands
    Implements IExtensionApplication

    ''' <summary>
    ''' Master baseline of view center, direction, height and layout name, captured by DwgDoSync.
    ''' After each update only the center and height are refreshed, so a change of direction or
    ''' layout stays detectable against this baseline.
    ''' </summary>
    Public Shared viewctr0 As Point2d
    Public Shared viewdir0 As Vector3d
    Public Shared viewsize0 As Double
    Public Shared viewctab0 As String
    ''' <summary>
    ''' Counts PointMonitor events. pointEv queues an update only once the count exceeds 10 and then
    ''' resets it to 0, so a sync fires on every eleventh event.
    ''' </summary>
    Public Shared mousecnt As Double
    ''' <summary>
    ''' Set to the active document when the class loads. DwgDoSync replaces it with the master, and
    ''' every RemoveHandler targets it, so it must still be the document the handlers were added to.
    ''' </summary>
    Public Shared rDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
    Public Shared actdoc As Document
    Public Shared allDocs As DocumentCollection
    ''' <summary>
    ''' Follower state indexed by document enumeration position. The master's slot stays cleared.
    ''' viewHANDLEA holds each follower's window handle at sync time, so DwgDoUpdate can tell when
    ''' positions have shifted.
    ''' </summary>
    Public Shared viewCtrA() As Point2d
    Public Shared viewDirA() As Vector3d
    Public Shared viewSizeA() As Double
    Public Shared viewHANDLEA() As Integer
    ''' <summary>
    ''' Master document window. syncBoxUpdate places the status form against its corner and hides
    ''' the form unless the window state is Normal.
    ''' </summary>
    Public Shared rWind As Autodesk.AutoCAD.Windows.Window
    Public Shared syncBox As System.Windows.Forms.Form
    ''' <summary>
    ''' Handlers are kept as Delegate fields because RemoveHandler only detaches the same delegate
    ''' instance that AddHandler attached.
    ''' </summary>
    Public Shared eHandler As [Delegate]
    Public Shared mHandler As [Delegate]
    Public Shared pHandler As [Delegate]
    Public Shared xHandler As [Delegate]
    ''' <summary>
    ''' True while this code switches documents or changes views, so that events raised by those
    ''' actions do not queue another update.
    ''' </summary>
    Public Shared isInternal As Boolean
    Public Shared isDebug As Boolean = False
    ''' <summary>
    ''' Set by DwgSyncOff and cleared by DwgDoSync. While it is set, DwgDoUpdate moves no views.
    ''' </summary>
    Public Shared isOFF As Boolean = False
    ''' <summary>
    ''' Starts at about the largest Double, so the first InitDWGsync call always lowers it to
    ''' TDINDWG. Later calls can only lower it further.
    ''' </summary>
    Public Shared tickOff As Double = 1.7E+308
    ''' <summary>
    ''' Extra message id read from the user profile. 0 means none, and messageEv checks for 0 before
    ''' comparing.
    ''' </summary>
    Public Shared foreignWinMsg As Int32 = 0

    ''' <summary>
    ''' Win32 SetFocus. DwgDoSync calls it on the main window and then on the master window, so
    ''' keyboard focus ends on the master.
    ''' </summary>
    Public Declare Auto Function SetFocus Lib "user32" ( _
            ByVal hwnd As Int32 _
            ) As Boolean

    ''' <summary>
    ''' Reads the optional CADSdwgsync profile subsection. If the subsection is absent,
    ''' foreignWinMsg and isDebug keep their current values. Any Debug value above 0 turns on debug
    ''' output.
    ''' </summary>
    Public Shared Sub InitDWGsync()
        Dim curProfileCat As IConfigurationSection = Core.Application.UserConfigurationManager.OpenCurrentProfile
        If curProfileCat.ContainsSubsection("CADSdwgsync") Then
            ' read user config
            Dim curProfileSubCat As IConfigurationSection = curProfileCat.OpenSubsection("CADSdwgsync")
            foreignWinMsg = curProfileSubCat.ReadProperty("WinMsg", 0)
            isDebug = (curProfileSubCat.ReadProperty("Debug", 0) > 0)
        End If
        ' Keeps the smallest TDINDWG value seen across calls.
        If tickOff > Core.Application.GetSystemVariable("TDINDWG") Then
            tickOff = Core.Application.GetSystemVariable("TDINDWG")
        End If
    End Sub


    ' ========================================

    <CommandMethod("DWGsync", CommandFlags.Session)> _
     Public Shared Sub DwgDoSync()

        Dim acDoc As Document
        Dim mpDoc As Document
        Dim cView As ViewTableRecord
        Dim msEditor As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim tileAnswer As Integer
        Dim docCount As Integer
        Dim IDoc As Integer


        InitDWGsync()
        ' Initiate Synchronization
        ' ----------------------------------------
        docCount = Core.Application.DocumentManager.Count
        ' With fewer than two drawings open, nothing is recorded and no handlers are attached.
        If docCount >= 2 Then

            isOFF = False
            ' Each array is resized to the current document count and then cleared. This stops
            ' values from an earlier run from surviving, and it leaves the master's slot at zero.
            Array.Resize(viewCtrA, docCount)
            Array.Resize(viewDirA, docCount)
            Array.Resize(viewSizeA, docCount)
            Array.Resize(viewHANDLEA, docCount)
            Array.Clear(viewCtrA, viewCtrA.GetLowerBound(0), viewCtrA.Length)
            Array.Clear(viewDirA, viewDirA.GetLowerBound(0), viewDirA.Length)
            Array.Clear(viewSizeA, viewSizeA.GetLowerBound(0), viewSizeA.Length)
            Array.Clear(viewHANDLEA, viewHANDLEA.GetLowerBound(0), viewHANDLEA.Length)

            mousecnt = 0.0
            ' Stays True for the whole setup, so the document switching below triggers no updates.
            ' It is reset after the If block, on both paths.
            isInternal = True
            actdoc = Core.Application.DocumentManager.MdiActiveDocument

            tileAnswer = MsgBox("The current drawing " + actdoc.Name + " is now the ""DWGsync MASTER""." + vbCrLf + vbCrLf + "Tile windows vertically?", vbYesNo)
            If tileAnswer = vbYes Then
                Autodesk.AutoCAD.ApplicationServices.Application.DocumentWindowCollection.TileVertically()
            End If

            allDocs = Core.Application.DocumentManager
            mpDoc = Core.Application.DocumentManager.MdiActiveDocument

            ' The baseline comes from the master's current view. CTAB is stored so that
            ' DwgDoUpdate can refuse to move views after a layout switch.
            cView = mpDoc.Editor.GetCurrentView
            viewctr0 = cView.CenterPoint
            viewsize0 = cView.Height
            viewdir0 = cView.ViewDirection
            viewctab0 = Core.Application.GetSystemVariable("CTAB")

            rWind = Core.Application.DocumentManager.MdiActiveDocument.Window

            ' sync manual controls 
            If Not syncBox Is Nothing Then syncBox.Dispose()
            ' Any earlier form is disposed before a new syncBox1 is created. Later code expects
            ' this form to contain controls named "syncBoxT" and "Scroll1".
            syncBox = New syncBox1()

            ' The form is shown modeless, owned by the AutoCAD main window, and its height is then
            ' forced to 18.
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(Core.Application.MainWindow.Handle, syncBox, False)
            syncBox.Height = 18

            syncBoxUpdate()

            ' set first document
            SetFocus(Core.Application.MainWindow.Handle)
            SetFocus(rWind.Handle)

            ' Set event listeners
            If Not eHandler Is Nothing Then
                ' Handlers left from an earlier run are detached from the old rDoc. AutoCAD
                ' runtime exceptions are ignored so that repeating DWGsync does not fail.
                Try
                    RemoveHandler rDoc.CommandEnded, CType(eHandler, CommandEventHandler)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            End If
            If Not pHandler Is Nothing Then
                Try
                    RemoveHandler Core.Application.PreTranslateMessage, CType(pHandler, PreTranslateMessageEventHandler)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            End If
            If Not xHandler Is Nothing Then
                Try
                    RemoveHandler rDoc.BeginDocumentClose, CType(xHandler, DocumentBeginCloseEventHandler)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            End If
            If Not mHandler Is Nothing Then RemoveHandler rDoc.Editor.PointMonitor, CType(mHandler, PointMonitorEventHandler)
            ' rDoc is reassigned only after the old handlers are removed, because removal must
            ' target the document they were attached to.
            rDoc = Core.Application.DocumentManager.MdiActiveDocument

            ' All four handlers are attached to the master, except PreTranslateMessage, which is
            ' application-wide.
            eHandler = New CommandEventHandler(AddressOf cmdEnded)
            AddHandler rDoc.CommandEnded, CType(eHandler, CommandEventHandler)

            pHandler = New PreTranslateMessageEventHandler(AddressOf messageEv)
            AddHandler Core.Application.PreTranslateMessage, CType(pHandler, PreTranslateMessageEventHandler)

            xHandler = New DocumentBeginCloseEventHandler(AddressOf docEnded)
            AddHandler rDoc.BeginDocumentClose, CType(xHandler, DocumentBeginCloseEventHandler)

            mHandler = New PointMonitorEventHandler(AddressOf pointEv)
            AddHandler rDoc.Editor.PointMonitor, CType(mHandler, PointMonitorEventHandler)

            ' set synchronization ON by pressing Scroll Lock ...
            If My.Computer.Keyboard.ScrollLock = False Then
                ' Updates only run while Scroll Lock is on. If it is off, a WScript.Shell COM
                ' object sends the key to toggle it on.
                msEditor.WriteMessage("Pressing [Scroll Lock] to start synchronization")
                Dim TheWS = CreateObject("WScript.Shell")
                TheWS.SendKeys("{SCROLLLOCK}")
            End If

            ' IDoc advances for every document, the master included, so the array index
            ' always equals the enumeration position.
            IDoc = 0
            ' Each follower is made active in turn to read its view, and the master is reactivated
            ' before the next one.
            For Each acDoc In allDocs

                If acDoc IsNot actdoc Then
                    ' get ViewCtr from the beginning
                    Core.Application.DocumentManager.MdiActiveDocument = acDoc
                    mpDoc = Core.Application.DocumentManager.MdiActiveDocument

                    cView = mpDoc.Editor.GetCurrentView
                    Using cView
                        With cView
                            viewCtrA(IDoc) = cView.CenterPoint
                            viewDirA(IDoc) = cView.ViewDirection
                        End With
                        viewSizeA(IDoc) = cView.Height
                        ' The window handle is stored so DwgDoUpdate can check that the same
                        ' drawing still sits at this position.
                        viewHANDLEA(IDoc) = acDoc.Window.Handle
                        Core.Application.DocumentManager.MdiActiveDocument = actdoc
                    End Using

                End If

                IDoc += 1
            Next

            ' Ensures the master is the active document when setup finishes.
            Core.Application.DocumentManager.MdiActiveDocument = actdoc
        Else
            MsgBox("Need at least 2 opened drawings for DWGsync !", MsgBoxStyle.Exclamation)
        End If

        isInternal = False

    End Sub

    ''' <summary>
    ''' Queues an update after a view-changing command, but only when Scroll Lock is on and no
    ''' internal update is running. ExecuteInApplicationContext runs DwgDoUpdate in application
    ''' context, where the active document can be switched. The status form is refreshed in every
    ''' case.
    ''' </summary>
    Public Shared Sub cmdEnded(ByVal o As Object, ByVal e As CommandEventArgs)

        Dim cn As String = e.GlobalCommandName

        If Not isInternal And _
            My.Computer.Keyboard.ScrollLock And _
            (cn = "-PAN" Or cn = "ZOOM" Or cn = "PAN" Or _
             cn = "RTZOOM" Or cn = "RTPAN" Or cn = "VIEW" Or _
             cn = "REGEN" Or cn = "REGENALL" Or cn = "REDRAW") Then
            Try
                Core.Application.DocumentManager.ExecuteInApplicationContext( _
                    AddressOf DwgDoUpdate, Nothing)

            Catch ex As System.Exception
                Core.Application.ShowAlertDialog(ex.Message)
            End Try
        End If
        ' sync manual controls 
        syncBoxUpdate()

    End Sub

    ''' <summary>
    ''' Attached to the master's BeginDocumentClose, so closing the master ends synchronization.
    ''' </summary>
    Public Shared Sub docEnded(ByVal o As Object, ByVal e As DocumentBeginCloseEventArgs)

        DwgSyncOff()

    End Sub

    ''' <summary>
    ''' Throttles the frequent PointMonitor events through mousecnt. The count rises even while
    ''' isInternal is set or Scroll Lock is off.
    ''' </summary>
    Public Shared Sub pointEv(ByVal sender As Object, ByVal e As PointMonitorEventArgs)

        mousecnt = mousecnt + 1

        If Not isInternal And mousecnt > 10 And My.Computer.Keyboard.ScrollLock Then
            Try
                mousecnt = 0.0
                Core.Application.DocumentManager.ExecuteInApplicationContext( _
                    AddressOf DwgDoUpdate, Nothing)

            Catch ex As System.Exception
                Core.Application.ShowAlertDialog(ex.Message)
            End Try
        End If
        syncBoxUpdate()

    End Sub


    ''' <summary>
    ''' Runs for every message AutoCAD pre-translates. In debug mode it echoes message ids, except
    ''' for a fixed set of ids. An update is queued for a listed id or for the configured
    ''' foreignWinMsg. The outer Try swallows every exception, such as when no document is active.
    ''' </summary>
    Public Shared Sub messageEv(ByVal sender As Object, ByVal e As PreTranslateMessageEventArgs)

        Dim msEditor As Editor
        Try
            msEditor = Core.Application.DocumentManager.MdiActiveDocument.Editor

            If isDebug And e.Message.message <> 255 And e.Message.message <> 275 And e.Message.message <> 512 And e.Message.message <> 50105 Then
                msEditor.WriteMessage(e.Message.message.ToString + "< ")
            End If

            If Not isInternal And _
                My.Computer.Keyboard.ScrollLock And _
                (e.Message.message = 49648 Or _
                 e.Message.message = 520 Or _
                 e.Message.message = 522 Or _
                 e.Message.message = 526 Or _
                 (foreignWinMsg <> 0 And foreignWinMsg = e.Message.message)) Then

                Try
                    Core.Application.DocumentManager.ExecuteInApplicationContext( _
                   AddressOf DwgDoUpdate, Nothing)
                Catch ex As System.Exception
                    Core.Application.ShowAlertDialog(ex.Message)
                End Try

            End If
            ' sync manual controls 
            syncBoxUpdate()

        Catch ex As System.Exception
        End Try

    End Sub


    ' ========================================

    <CommandMethod("DWGsyncUpd", CommandFlags.Session)> _
     Public Shared Sub DwgDoUpdate()

        ' Can also be run directly as DWGsyncUpd. It needs a completed DwgDoSync, an unset isOFF,
        ' and the master as the active document.
        Dim acDoc As Document
        Dim nwDoc As Document
        Dim mpDoc As Document
        Dim mpDb As Database
        Dim cView As ViewTableRecord

        Dim msEditor As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor

        Dim IDoc As Integer
        Dim viewctr As Point2d
        Dim viewctr2 As Point2d
        Dim viewdif As Vector2d
        Dim viewdir As Vector3d
        Dim viewsize As Double
        Dim viewsize2 As Double
        Dim viewctab As String
        Dim wasTouched As Boolean

        Dim viewHandle As Integer
        Dim viewName As String

        ' allDocs is Nothing until DwgDoSync has completed setup.
        If allDocs IsNot Nothing And Not isOFF Then

            If Core.Application.DocumentManager.MdiActiveDocument Is actdoc Then

                If allDocs.Count >= 2 Then

                    ' Update active DWGs synchronized views
                    ' ----------------------------------------
                    isInternal = True
                    mpDoc = Core.Application.DocumentManager.MdiActiveDocument

                    cView = mpDoc.Editor.GetCurrentView
                    viewctr = cView.CenterPoint
                    viewdir = cView.ViewDirection
                    viewsize = cView.Height
                    viewctab = Core.Application.GetSystemVariable("CTAB")

                    ' Views move only when the layout and view direction match the baseline.
                    ' Otherwise a warning is written, Scroll Lock is toggled off, and
                    ' synchronization stops until the user turns it back on.
                    If viewctab0 = viewctab And viewdir = viewdir0 Then
                        If viewctr <> viewctr0 Or viewsize <> viewsize0 Or viewdir0 <> viewdir Then
                            ' here we will move the views ...
                            syncBox.Controls("syncBoxT").Text = "... updating ..."
                            syncBox.Refresh()

                            ' Followers get center minus viewdif, which is the master's own
                            ' displacement. Example: baseline (10,10) and master now at (15,12)
                            ' give viewdif (-5,-2), so a follower at (100,50) moves to (105,52).
                            viewdif = viewctr0 - viewctr
                            If isDebug Then msEditor.WriteMessage(" >DISPLACE= " + viewdif.X.ToString + "," + viewdif.Y.ToString + vbNewLine)

                            ' keep resize factors constant among views
                            If isDebug Then msEditor.WriteMessage(" >RESCALE= " + viewsize0.ToString + "->" + viewsize.ToString + vbNewLine)

                            IDoc = 0

                            For Each acDoc In allDocs

                                ' The length check skips drawings opened after DWGsync, whose
                                ' positions lie past the recorded arrays.
                                If acDoc IsNot actdoc And IDoc < viewHANDLEA.Length Then

                                    Try
                                        viewHandle = acDoc.Window.Handle
                                        viewName = acDoc.Name
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                        viewHandle = 99999
                                        viewName = "???"
                                    End Try
                                    ' Followers are matched only by their position in the
                                    ' document enumeration. A different window handle, or
                                    ' 99999 when the handle cannot be read, means the
                                    ' positions have shifted. The warning is only a warning:
                                    ' the view is still moved. Drawings opened after
                                    ' DWGsync have no position recorded and are left alone.
                                    If viewHandle <> viewHANDLEA(IDoc) Then
                                        msEditor.WriteMessage("Warning: drawing " + viewName + "/" + CStr(viewHandle) + " is different or does not exist!" + vbNewLine)
                                        Beep()
                                    End If

                                    Core.Application.DocumentManager.MdiActiveDocument = acDoc
                                    nwDoc = Core.Application.DocumentManager.MdiActiveDocument
                                    mpDb = nwDoc.Database

                                    ' Start the transaction
                                    Using acTrans As Transaction = mpDb.TransactionManager.StartTransaction()

                                        Using cvView2 As ViewTableRecord = nwDoc.Editor.GetCurrentView
                                            With cvView2
                                                viewctr2 = cvView2.CenterPoint
                                                viewsize2 = cvView2.Height
                                                ' Computed before the view is changed. A follower
                                                ' counts as touched if its center differs from the
                                                ' recorded one, or if its height ratio leaves 0.95
                                                ' to 1.05. For example, recorded 30 and now 33 gives
                                                ' 1.1, which counts as touched.
                                                wasTouched = (viewctr2 <> viewCtrA(IDoc)) Or _
                                                    (viewsize2 / viewSizeA(IDoc) < 0.95 Or viewsize2 / viewSizeA(IDoc) > 1.05)

                                                ' Height and width are scaled by the master's zoom
                                                ' ratio. Example: master height 20 to 40 gives 2, so
                                                ' a follower height of 30 becomes 60 and its width
                                                ' doubles.
                                                .Height = viewsize2 * (viewsize / viewsize0)
                                                .Width = .Width * (viewsize / viewsize0)
                                                .CenterPoint = New Point2d(viewctr2.X - viewdif.X, viewctr2.Y - viewdif.Y)
                                                If viewdir0 <> viewdir Then cvView2.ViewDirection = viewdir0
                                            End With

                                            nwDoc.Editor.SetCurrentView(cvView2)
                                            nwDoc.Editor.UpdateScreen()

                                            With cvView2
                                                ' Stores what was just set, so that the next touched
                                                ' check compares against this code's own result.
                                                viewCtrA(IDoc) = cvView2.CenterPoint
                                                viewSizeA(IDoc) = cvView2.Height
                                                viewDirA(IDoc) = cvView2.ViewDirection
                                            End With
                                        End Using

                                        acTrans.Commit()

                                    End Using

                                    ' The master is reactivated after each follower, so it is
                                    ' active again before the next iteration and at the end of the
                                    ' loop.
                                    Core.Application.DocumentManager.MdiActiveDocument = actdoc
                                    If wasTouched Then
                                        msEditor.WriteMessage("Warning: drawing " + acDoc.Name + " was touched manually!" + vbNewLine)
                                        Beep()
                                    End If
                                    If isDebug Then msEditor.WriteMessage(" >NEWVIEW= " + viewctr2.X.ToString + "," + viewctr2.Y.ToString)
                                    If isDebug Then msEditor.WriteMessage(" [upd: " + Path.GetFileName(viewName) + "] ")
                                    syncBox.Controls("syncBoxT").Text = Left("Updated " + Path.GetFileNameWithoutExtension(viewName), 20)
                                    syncBox.Controls("syncBoxT").ForeColor = Color.Red
                                    syncBox.Refresh()
                                    ' Pauses 250 ms per follower so the status text stays visible.
                                    ' Update time therefore grows with the number of followers.
                                    Threading.Thread.Sleep(250)
                                End If

                                IDoc += 1
                            Next

                            Core.Application.DocumentManager.MdiActiveDocument = actdoc

                            ' assure that following Updating Secondary. views would be making smaller moves if any
                            mpDoc = Core.Application.DocumentManager.MdiActiveDocument
                            cView = mpDoc.Editor.GetCurrentView
                            viewctr0 = cView.CenterPoint
                            viewsize0 = cView.Height

                            syncBoxUpdate()

                        End If
                    Else
                        ' motion forbidden
                        msEditor.WriteMessage("Warning: changed layout or view direction!" + vbNewLine)
                        If My.Computer.Keyboard.ScrollLock = True Then
                            msEditor.WriteMessage("pressing [Scroll Lock] to stop synchronization")
                            Dim TheWS = CreateObject("WScript.Shell")
                            TheWS.SendKeys("{SCROLLLOCK}")
                        End If
                        Beep()
                    End If

                Else
                    MsgBox("Need at least 2 opened drawings for DWGupd !", MsgBoxStyle.Exclamation)
                    If My.Computer.Keyboard.ScrollLock = True Then
                        msEditor.WriteMessage("pressing [Scroll Lock] to stop synchronization")
                        Dim TheWS = CreateObject("WScript.Shell")
                        TheWS.SendKeys("{SCROLLLOCK}")
                    End If
                End If

            Else
                MsgBox("Master DWG must be active !", MsgBoxStyle.Exclamation)
                If My.Computer.Keyboard.ScrollLock = True Then
                    msEditor.WriteMessage("pressing [Scroll Lock] to stop synchronization")
                    Dim TheWS = CreateObject("WScript.Shell")
                    TheWS.SendKeys("{SCROLLLOCK}")
                End If
            End If

        Else
            MsgBox("Run DWGsync first !", MsgBoxStyle.Exclamation)
        End If

        ' Reached on every path through the method, so isInternal never stays set after an update.
        isInternal = False
    End Sub


    ''' <summary>
    ''' isOFF is set first, so any update already queued does nothing. The handler fields keep their
    ''' delegates, and a later DwgDoSync tolerates removing them again.
    ''' </summary>
    <CommandMethod("DWGsyncOff", CommandFlags.Session)> _
     Public Shared Sub DwgSyncOff()

        ' Terminate sync
        isOFF = True
        Try
            If Not syncBox Is Nothing Then syncBox.Dispose()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
        End Try

        If Not eHandler Is Nothing Then
            Try
                RemoveHandler rDoc.CommandEnded, CType(eHandler, CommandEventHandler)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
            End Try
        End If
        If Not pHandler Is Nothing Then
            Try
                RemoveHandler Core.Application.PreTranslateMessage, CType(pHandler, PreTranslateMessageEventHandler)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
            End Try
        End If
        If Not xHandler Is Nothing Then
            Try
                RemoveHandler rDoc.BeginDocumentClose, CType(xHandler, DocumentBeginCloseEventHandler)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
            End Try
        End If
        If Not mHandler Is Nothing Then RemoveHandler rDoc.Editor.PointMonitor, CType(mHandler, PointMonitorEventHandler)

    End Sub

    ''' <summary>
    ''' Assumes rWind and syncBox are already set, which DwgDoSync does before attaching any
    ''' handler. The form sits 8 units below the window's top and 324 units left of its right edge.
    ''' The checkbox and title mirror the current Scroll Lock state, and the text colour is reset to
    ''' black.
    ''' </summary>
    Public Shared Sub syncBoxUpdate()

        Dim titletext As String = "DWGsync"

        If rWind.WindowState <> Autodesk.AutoCAD.Windows.Window.State.Normal Then
            syncBox.Visible = False
        Else
            syncBox.Visible = True
        End If

        If My.Computer.Keyboard.ScrollLock Then
            titletext = titletext + " ScrLock=ON"
            CType(syncBox.Controls("Scroll1"), CheckBox).Checked = True
        Else
            titletext = titletext + " ScrLock=off"
            CType(syncBox.Controls("Scroll1"), CheckBox).Checked = False
        End If

        syncBox.Top = rWind.DeviceIndependentLocation.Y + 8
        syncBox.Left = rWind.DeviceIndependentLocation.X + rWind.DeviceIndependentSize.Width - 324
        syncBox.Controls("syncBoxT").Text = "[" + titletext + "]"
        syncBox.Controls("syncBoxT").ForeColor = Color.Black

    End Sub


    ''' <summary>
    ''' Writes a load banner to the active document's command line.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize

        Dim msEditor As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        msEditor.WriteMessage(vbNewLine + "DWGsync command (FULL) loaded. (C)2012, Northwind Tools - www.northwindtools.example")
        msEditor.WriteMessage(vbNewLine + "__________ CAD, PLM, GIS/FM custom application development ___________")

    End Sub
    ''' <summary>
    ''' Turns Scroll Lock off if it is on, disposes the form and detaches every handler from rDoc,
    ''' so no callbacks outlive the extension.
    ''' </summary>
    Public Sub Terminate() Implements IExtensionApplication.Terminate

        If My.Computer.Keyboard.ScrollLock Then
            Dim TheWS = CreateObject("WScript.Shell")
            TheWS.SendKeys("{SCROLLLOCK}")
        End If
        If Not syncBox Is Nothing Then syncBox.Dispose()

        If Not eHandler Is Nothing Then
            Try
                RemoveHandler rDoc.CommandEnded, CType(eHandler, CommandEventHandler)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
            End Try
        End If
        If Not pHandler Is Nothing Then
            Try
                RemoveHandler Core.Application.PreTranslateMessage, CType(pHandler, PreTranslateMessageEventHandler)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
            End Try
        End If
        If Not xHandler Is Nothing Then
            Try
                RemoveHandler rDoc.BeginDocumentClose, CType(xHandler, DocumentBeginCloseEventHandler)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
            End Try
        End If
        If Not mHandler Is Nothing Then RemoveHandler rDoc.Editor.PointMonitor, CType(mHandler, PointMonitorEventHandler)

    End Sub

End Class
