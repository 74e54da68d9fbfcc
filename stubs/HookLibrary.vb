' Stand-in for HookLibrary, the host's keyboard hook library: the key stroke type handed to a module's hotkey action.
Namespace HookLibrary
    Public Class KeyStroke
    End Class
End Namespace
