' Plain stand-in for the maker's XLicense library, which cannot be had: this program only creates
' the licence object. Its constructor takes the three arguments passed here; it grants nothing.
Namespace XLicense
    Public Class Lic
        Public Sub New(ByVal arg1 As Boolean, ByVal arg2 As Boolean, ByVal key As String)
        End Sub
    End Class
End Namespace
