' Stand-in for HookLibrary (the keyboard hook library): only the KeyStroke the hotkey helpers use.

Namespace HookLibrary
    Public Class KeyStroke
        Public Property KeyCode As Keys
        Public Property Alt As Boolean
        Public Property Ctrl As Boolean
        Public Property Shift As Boolean
    End Class
End Namespace
