' Stand-in of the CAD host's window type: a rectangle with a handle and a state, no real window.
Namespace Autodesk.AutoCAD.Windows

    Public Class Window
        Public Enum State
            Normal
            Minimized
            Maximized
        End Enum

        Private Shared lastHandle As Integer = 100

        ''' <summary>Different for every window.</summary>
        Public ReadOnly Handle As IntPtr
        Public WindowState As State
        Public DeviceIndependentLocation As Point
        Public DeviceIndependentSize As Size

        Public Sub New(ByVal state As State, ByVal location As Point, ByVal size As Size)
            lastHandle += 1
            Handle = New IntPtr(lastHandle)
            WindowState = state
            DeviceIndependentLocation = location
            DeviceIndependentSize = size
        End Sub
    End Class

End Namespace
