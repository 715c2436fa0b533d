' Stand-in of the CAD host's application, documents and events: plain state in this process, no
' drawing engine. The Host module drives it.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Windows

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class CommandEventArgs
        Inherits EventArgs
        Public ReadOnly GlobalCommandName As String

        Friend Sub New(ByVal globalCommandName As String)
            Me.GlobalCommandName = globalCommandName
        End Sub
    End Class

    Public Class DocumentBeginCloseEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>A window message: message is its id.</summary>
    Public Structure MSG
        ''' <summary>
        ''' Only the message id is kept; the Windows MSG structure that AutoCAD passes also carries
        ''' the window handle, wParam, lParam, time and cursor point.
        ''' </summary>
        Public message As Integer
    End Structure

    Public Class PreTranslateMessageEventArgs
        Inherits EventArgs
        Public ReadOnly Message As MSG

        Friend Sub New(ByVal message As MSG)
            Me.Message = message
        End Sub
    End Class

    Public Delegate Sub CommandEventHandler(ByVal sender As Object, ByVal e As CommandEventArgs)
    Public Delegate Sub DocumentBeginCloseEventHandler(ByVal sender As Object, ByVal e As DocumentBeginCloseEventArgs)
    Public Delegate Sub PreTranslateMessageEventHandler(ByVal sender As Object, ByVal e As PreTranslateMessageEventArgs)
    Public Delegate Sub ExecuteInApplicationContextCallback(ByVal userData As Object)

    ''' <summary>An open drawing: its name, window, current view and current layout (CTAB).</summary>
    Public Class Document
        Public ReadOnly Name As String
        Public ReadOnly Editor As Editor
        Public ReadOnly Database As New Database()
        Public ReadOnly Window As Window
        Friend Ctab As String = "Model"
        Friend ReadOnly Opened As Date = Date.Now
        Public Event CommandEnded As CommandEventHandler
        Public Event BeginDocumentClose As DocumentBeginCloseEventHandler

        Friend Sub New(ByVal name As String, ByVal view As ViewTableRecord, ByVal window As Window)
            Me.Name = name
            Me.Window = window
            Editor = New Editor(view)
        End Sub

        Friend Sub EndCommand(ByVal globalCommandName As String)
            RaiseEvent CommandEnded(Me, New CommandEventArgs(globalCommandName))
        End Sub

        Friend Sub BeginClose()
            RaiseEvent BeginDocumentClose(Me, New DocumentBeginCloseEventArgs())
        End Sub
    End Class

    ''' <summary>The open drawings in opening order, the active one, and the callbacks queued to run
    ''' once the current command or message is done.</summary>
    Public Class DocumentCollection
        Implements IEnumerable

        Friend ReadOnly Documents As New List(Of Document)
        Friend ReadOnly Queued As New Queue(Of Action)
        Public MdiActiveDocument As Document

        Public ReadOnly Property Count As Integer
            Get
                Return Documents.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Documents.GetEnumerator()
        End Function

        Public Sub ExecuteInApplicationContext(ByVal callback As ExecuteInApplicationContextCallback, ByVal userData As Object)
            Queued.Enqueue(Sub() callback(userData))
        End Sub
    End Class

    Public Interface IConfigurationSection
        Function ContainsSubsection(ByVal name As String) As Boolean
        Function OpenSubsection(ByVal name As String) As IConfigurationSection
        Function ReadProperty(ByVal name As String, ByVal defaultValue As Object) As Object
    End Interface

    ''' <summary>The current profile, read from an INI-style file: [Section] lines open a subsection,
    ''' Name=Value lines set its properties.</summary>
    Friend Class ProfileSection
        Implements IConfigurationSection

        Private ReadOnly subsections As New Dictionary(Of String, ProfileSection)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Shared Function Read(ByVal path As String) As ProfileSection
            Dim profile As New ProfileSection()
            Dim section As ProfileSection = Nothing
            If path Is Nothing Then Return profile
            For Each line As String In IO.File.ReadAllLines(path)
                line = line.Trim()
                If line.StartsWith("[") And line.EndsWith("]") Then
                    section = New ProfileSection()
                    profile.subsections(line.Substring(1, line.Length - 2).Trim()) = section
                ElseIf line.Contains("=") And section IsNot Nothing Then
                    Dim parts() As String = line.Split("="c)
                    section.properties(parts(0).Trim()) = parts(1).Trim()
                End If
            Next
            Return profile
        End Function

        Public Function ContainsSubsection(ByVal name As String) As Boolean Implements IConfigurationSection.ContainsSubsection
            Return subsections.ContainsKey(name)
        End Function

        Public Function OpenSubsection(ByVal name As String) As IConfigurationSection Implements IConfigurationSection.OpenSubsection
            Return subsections(name)
        End Function

        Public Function ReadProperty(ByVal name As String, ByVal defaultValue As Object) As Object Implements IConfigurationSection.ReadProperty
            If properties.ContainsKey(name) Then Return properties(name)
            Return defaultValue
        End Function
    End Class

    Public Class UserConfigurationManager
        Friend Profile As New ProfileSection()

        Public Function OpenCurrentProfile() As IConfigurationSection
            Return Profile
        End Function
    End Class

    Public Class DocumentWindowCollection
        ''' <summary>Lays the drawings' windows side by side across the main window, each Normal.</summary>
        Public Sub TileVertically()
            Dim main As Window = Core.Application.MainWindow
            Dim documents As List(Of Document) = Core.Application.DocumentManager.Documents
            Dim width As Integer = main.DeviceIndependentSize.Width \ documents.Count
            For i As Integer = 0 To documents.Count - 1
                With documents(i).Window
                    .WindowState = Window.State.Normal
                    .DeviceIndependentLocation = New Point(main.DeviceIndependentLocation.X + i * width, main.DeviceIndependentLocation.Y)
                    .DeviceIndependentSize = New Size(width, main.DeviceIndependentSize.Height)
                End With
            Next
        End Sub
    End Class

    Public Class Application
        Public Shared ReadOnly DocumentWindowCollection As New DocumentWindowCollection()

        ''' <summary>Shows the form modeless. There is no real owner window to attach it to.</summary>
        Public Shared Sub ShowModelessDialog(ByVal owner As IntPtr, ByVal form As Form, ByVal persist As Boolean)
            ' The owner and persist arguments are ignored here. AutoCAD parents the dialog to the
            ' owner window, and with persist set it keeps the dialog's size and position between
            ' showings.
            form.Show()
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public Class Application
        Public Shared DocumentManager As New DocumentCollection()
        Public Shared ReadOnly MainWindow As New Window(Window.State.Normal, New Point(0, 0), New Size(1600, 900))
        Public Shared ReadOnly UserConfigurationManager As New UserConfigurationManager()
        Public Shared Event PreTranslateMessage As PreTranslateMessageEventHandler

        ''' <summary>CTAB: the active drawing's current layout. TDINDWG: its editing time in days.</summary>
        Public Shared Function GetSystemVariable(ByVal name As String) As Object
            Dim active As Document = DocumentManager.MdiActiveDocument
            Select Case name
                Case "CTAB"
                    Return active.Ctab
                Case "TDINDWG"
                    ' Counts the time since this Document object was created, whereas AutoCAD's
                    ' TDINDWG is the drawing's total editing time, kept in the file across
                    ' sessions.
                    Return (Date.Now - active.Opened).TotalDays
            End Select
            ' An unknown name gives Nothing here, while AutoCAD's GetSystemVariable raises an
            ' error.
            Return Nothing
        End Function

        Public Shared Sub ShowAlertDialog(ByVal message As String)
            ' Writes to standard output and returns at once, whereas AutoCAD shows a modal alert
            ' box and waits for the user.
            Console.WriteLine(message)
        End Sub

        ''' <summary>A new session: no drawings, the given profile, no message handlers.</summary>
        Friend Shared Sub Reset(ByVal profilePath As String)
            DocumentManager = New DocumentCollection()
            UserConfigurationManager.Profile = ProfileSection.Read(profilePath)
            PreTranslateMessageEvent = Nothing
        End Sub

        Friend Shared Sub TranslateMessage(ByVal id As Integer)
            RaiseEvent PreTranslateMessage(Nothing, New PreTranslateMessageEventArgs(New MSG With {.message = id}))
        End Sub
    End Class

End Namespace
