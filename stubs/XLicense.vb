' Plain stand-in for the maker's XLicense library, which cannot be had: this program only creates
' the licence object. It keeps its constructor's arguments and grants nothing.
Namespace XLicense
    Public Class Lic
        Public Sub New(ByVal arg1 As Boolean, ByVal arg2 As Boolean, ByVal key As String)
        End Sub
    End Class
End Namespace
