' Stand-in for the maker's jalneNoUtil library, which can't be had: only the member that belteRia calls.
Imports System.Globalization

Namespace jalneNoUtil
    Public Class jalneNoUtil
        ' The date as a quoted MySQL date literal, e.g. '2026-12-01'.
        Public Shared Function FormatDateForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function
    End Class
End Namespace
