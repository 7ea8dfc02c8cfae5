' Stand-in for CLRUtility.Utilitys, the POS program maker's utility library, which no registry serves.
' Written from its callers in src/: FormatDate and FormatDateTime return a quoted MySQL date or
' date-time literal in the invariant culture, which the callers place unquoted in SQL text.
Imports System.Globalization

Namespace CLRUtility

    Public Class Utilitys

        Public Shared Function FormatDate(ByVal value As Date) As String
            Return value.ToString("\'yyyy-MM-dd\'", CultureInfo.InvariantCulture)
        End Function

        Public Shared Function FormatDateTime(ByVal value As Date) As String
            Return value.ToString("\'yyyy-MM-dd HH:mm:ss\'", CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
