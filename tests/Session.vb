Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports DWGsync.DWGsync

''' <summary>A user's session, typed through the stand-in host's own line runner.</summary>
Public Module Session
    Public Output As StringWriter
    ''' <summary>The text of every message box shown, in order.</summary>
    Public ReadOnly Boxes As New List(Of String)
    Public Answer As DialogResult

    ''' <summary>Starts the host on these drawings (name, then OPEN's centre, height and width), the
    ''' last one active, with Scroll Lock off, and loads the plug-in. A previous session quits first.</summary>
    Public Sub Start(ByVal profile As String, ByVal ParamArray drawings() As String)
        If Output IsNot Nothing Then Host.RunLine("QUIT")
        Output = New StringWriter()
        Console.SetOut(Output)
        Boxes.Clear()
        Answer = DialogResult.Yes
        ScrollLockKeyboard.State = False
        ' What a freshly loaded plug-in has, though it stays loaded here from session to session.
        MyCommands.allDocs = Nothing
        MyCommands.isDebug = False
        MyCommands.foreignWinMsg = 0
        Host.Start(profile, drawings)
        Host.Load(GetType(MyCommands).Assembly)
    End Sub

    ''' <summary>The usual three: followers A and B, master M active.</summary>
    Public Sub StartThree(Optional ByVal profile As String = Nothing)
        Start(profile, "A.dwg 100 50 80 120", "B.dwg -20 0 50 50", "M.dwg 10 10 200 300")
    End Sub

    ''' <summary>Types the lines, answering each message box with Answer.</summary>
    Public Sub Run(ByVal ParamArray lines() As String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Windows.Forms.Application.OpenForms.Cast(Of Form)().ToArray()
                                       If box.Modal And box.DialogResult = DialogResult.None Then
                                           Boxes.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                           box.DialogResult = Answer
                                       End If
                                   Next
                               End Sub
        timer.Start()
        For Each line As String In lines
            Host.RunLine(line)
        Next
        timer.Dispose()
    End Sub

    Public Function View(ByVal name As String) As ViewTableRecord
        For Each drawing As Document In Core.Application.DocumentManager
            If drawing.Name = name Then Return drawing.Editor.GetCurrentView()
        Next
        Return Nothing
    End Function

    Public Function Status() As String
        Return MyCommands.syncBox.Controls("syncBoxT").Text
    End Function
End Module
