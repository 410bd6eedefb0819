Namespace pRoMiSeUtil

    Public Class pRoMiSeUtil

        'A date as MySQL reads it; the page splits posted lists on commas, so the text holds none.
        Public Shared Function FormatDateTimeForMySQL(ByVal dateValue As Date) As String
            Return dateValue.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
