' Stand-in of the Windows keyboard's Scroll Lock key and of the WScript.Shell object that presses
' it. There is one Scroll Lock state in a process.
Public Class ScrollLockKeyboard
    Public Shared State As Boolean

    Public ReadOnly Property ScrollLock As Boolean
        Get
            Return State
        End Get
    End Property
End Class

<Runtime.InteropServices.ProgId("WScript.Shell")> _
Public Class WshShell
    ''' <summary>Presses keys: only {SCROLLLOCK} is known here, and it toggles Scroll Lock.</summary>
    Public Sub SendKeys(ByVal keys As String)
        If keys = "{SCROLLLOCK}" Then ScrollLockKeyboard.State = Not ScrollLockKeyboard.State
    End Sub
End Class
