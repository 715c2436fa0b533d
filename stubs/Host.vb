' Stand-in of the CAD host program: it opens drawings, loads the plug-in and runs the commands typed
' on standard input, one a line. Not a CAD program: a view is a few numbers, a window a rectangle.
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Windows

Public Module Host
    Private plugin As IExtensionApplication
    Private ReadOnly commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>mono CadHost.exe [/p profile.ini] plugin.dll [drawing names...]</summary>
    Public Sub Main(ByVal args() As String)
        Dim first As Integer = If(args(0).ToLower() = "/p", 2, 0)
        Start(If(first = 2, args(1), Nothing), args.Skip(first + 1).ToArray())
        Load(Assembly.LoadFrom(args(first)))
        Dim line As String
        Do
            Console.Write(vbLf & "Command: ")
            line = Console.ReadLine()
            Try
                If Not RunLine(If(line, "QUIT")) Then Exit Do
            Catch ex As System.Exception
                Console.WriteLine("Error: " & ex.GetBaseException().Message)
            End Try
        Loop While line IsNot Nothing
    End Sub

    ''' <summary>A new session: the profile file (or none), and the named drawings open, the last one
    ''' active (Drawing1.dwg when none is named). A name may carry OPEN's centre, height and width.</summary>
    Public Sub Start(ByVal profilePath As String, ByVal drawings() As String)
        Core.Application.Reset(profilePath)
        If drawings.Length = 0 Then drawings = {"Drawing1.dwg"}
        For Each name As String In drawings
            RunLine("OPEN " & name)
        Next
    End Sub

    ''' <summary>Finds the plug-in's commands and its IExtensionApplication class, creates that class
    ''' and calls Initialize.</summary>
    Public Sub Load(ByVal assembly As Assembly)
        commands.Clear()
        For Each type As Type In assembly.GetTypes()
            For Each method As MethodInfo In type.GetMethods()
                For Each command As CommandMethodAttribute In method.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                    commands(command.GlobalName) = method
                Next
            Next
            If GetType(IExtensionApplication).IsAssignableFrom(type) Then plugin = Activator.CreateInstance(type)
        Next
        plugin.Initialize()
    End Sub

    ''' <summary>Runs one command line, then what ExecuteInApplicationContext queued, then lets Windows
    ''' Forms paint. False after QUIT.</summary>
    Public Function RunLine(ByVal line As String) As Boolean
        Dim words() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return True
        Dim docs As DocumentCollection = Core.Application.DocumentManager
        Dim active As Document = docs.MdiActiveDocument
        Dim name As String = words(0).ToUpper()
        If commands.ContainsKey(name) Then
            commands(name).Invoke(plugin, Nothing)
            docs.MdiActiveDocument.EndCommand(name)
        Else
            Select Case name
                Case "OPEN"
                    ' OPEN reads no file: the second word only names the drawing, and missing
                    ' numbers default to centre (0,0), height 100 and width 100.
                    Dim view As New ViewTableRecord With {.CenterPoint = New Point2d(Number(words, 2, 0), Number(words, 3, 0)), _
                        .Height = Number(words, 4, 100), .Width = Number(words, 5, 100), .ViewDirection = New Vector3d(0, 0, 1)}
                    Dim main As Window = Core.Application.MainWindow
                    docs.MdiActiveDocument = New Document(words(1), view, _
                        New Window(Window.State.Maximized, main.DeviceIndependentLocation, main.DeviceIndependentSize))
                    docs.Documents.Add(docs.MdiActiveDocument)
                Case "DOC"
                    Dim found As Document = docs.Documents.Find(Function(d) d.Name = words(1))
                    If found Is Nothing Then Console.WriteLine("No drawing " & words(1)) Else docs.MdiActiveDocument = found
                Case "ZOOM"
                    active.Editor.View.Height *= Val(words(1))
                    active.Editor.View.Width *= Val(words(1))
                    active.EndCommand("ZOOM")
                Case "PAN"
                    Dim centre As Point2d = active.Editor.View.CenterPoint
                    active.Editor.View.CenterPoint = New Point2d(centre.X + Val(words(1)), centre.Y + Val(words(2)))
                    active.EndCommand("PAN")
                Case "CTAB"
                    active.Ctab = words(1)
                Case "VPOINT"
                    ' VPOINT changes the direction without raising CommandEnded, unlike AutoCAD's
                    ' VPOINT command.
                    active.Editor.View.ViewDirection = New Vector3d(Val(words(1)), Val(words(2)), Val(words(3)))
                Case "MSG"
                    Core.Application.TranslateMessage(CInt(words(1)))
                Case "MOVE"
                    active.Editor.MovePointer()
                Case "SCROLLLOCK"
                    Call New WshShell().SendKeys("{SCROLLLOCK}")
                Case "CLOSE"
                    active.BeginClose()
                    docs.Documents.Remove(active)
                    docs.MdiActiveDocument = docs.Documents.LastOrDefault()
                Case "VIEWS"
                    For Each d As Document In docs.Documents
                        Dim v As ViewTableRecord = d.Editor.View
                        Console.WriteLine("{0}{1} centre {2} height {3} width {4} direction {5} layout {6}", _
                            If(d Is active, "* ", "  "), d.Name, v.CenterPoint, v.Height, v.Width, v.ViewDirection, d.Ctab)
                    Next
                Case "QUIT"
                    plugin.Terminate()
                    Return False
                Case Else
                    Console.WriteLine("Unknown command")
            End Select
        End If
        Do While docs.Queued.Count > 0
            docs.Queued.Dequeue()()
        Loop
        System.Windows.Forms.Application.DoEvents()
        Return True
    End Function

    Private Function Number(ByVal words() As String, ByVal index As Integer, ByVal otherwise As Double) As Double
        Return If(words.Length > index, Val(words(index)), otherwise)
    End Function
End Module
