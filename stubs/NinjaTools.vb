' Plain stand-in for the maker's NinjaTools library, which cannot be had: this program only
' creates the helper and keeps it in application state.
Namespace NinjaTools
    Public Class NinjaComTools
    End Class
End Namespace
