' Stand-in of the CAD host's editor: the command line (standard output) and the current view of
' one drawing.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.EditorInput

    Public Class PointMonitorEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub PointMonitorEventHandler(ByVal sender As Object, ByVal e As PointMonitorEventArgs)

    Public Class Editor
        Friend View As ViewTableRecord
        Public Event PointMonitor As PointMonitorEventHandler

        Friend Sub New(ByVal view As ViewTableRecord)
            Me.View = view
        End Sub

        Public Sub WriteMessage(ByVal message As String)
            Console.Write(message)
        End Sub

        Public Function GetCurrentView() As ViewTableRecord
            Return View.Copy()
        End Function

        Public Sub SetCurrentView(ByVal record As ViewTableRecord)
            View = record.Copy()
        End Sub

        ''' <summary>There is no screen to redraw.</summary>
        Public Sub UpdateScreen()
        End Sub

        ''' <summary>One pointer move over the drawing.</summary>
        Friend Sub MovePointer()
            RaiseEvent PointMonitor(Me, New PointMonitorEventArgs())
        End Sub
    End Class

End Namespace
