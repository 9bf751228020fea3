Imports System.Globalization

Namespace DbUtilsModule
    ' Quoted MySQL literals, spliced straight into SQL by the pages.
    Public Module DbUtils
        Public Function FormatDate(value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        Public Function FormatDateTime(value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function
    End Module
End Namespace
