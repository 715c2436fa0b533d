' Stand-in of the CAD host's run-time types: only the members that the plug-in calls.
Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>The class of a plug-in that the host creates at load (Initialize) and unload (Terminate).</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    Public Enum CommandFlags
        Session = 1
    End Enum

    ''' <summary>Marks a method as the command typed under GlobalName.</summary>
    <AttributeUsage(AttributeTargets.Method)> _
    Public Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly GlobalName As String

        Public Sub New(ByVal globalName As String, ByVal flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class Exception
        Inherits System.Exception
    End Class

End Namespace
