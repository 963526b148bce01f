Imports System.Globalization

Namespace CLRUtility

    ''' <summary>
    ''' Dates as quoted SQL literals, written the same whatever the server's culture.
    ''' </summary>
    Public Class Utilitys

        Shared Function FormatDate(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        Shared Function FormatDateTime(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

    End Class

End Namespace
