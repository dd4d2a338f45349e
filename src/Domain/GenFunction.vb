Imports System.Globalization

Namespace Cylaza.Mediware.CAS.Domain
    Public Class GenFunction
        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            ' The invariant culture keeps "/" separators literal whatever the server culture is. A
            ' DBNull value makes CDate throw.
            Return CDate(value).ToString(format, CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
