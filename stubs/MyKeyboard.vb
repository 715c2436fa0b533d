' Stand-in, compiled into the plug-in on non-Windows builds only: Mono's My.Computer.Keyboard
' always answers ScrollLock = False. This Keyboard reads the process's one Scroll Lock state, the
' one that WScript.Shell's SendKeys("{SCROLLLOCK}") toggles (stubs/Keyboard.vb).
Namespace My
    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property Keyboard As ScrollLockKeyboard
            Get
                Return New ScrollLockKeyboard()
            End Get
        End Property
    End Class
End Namespace
