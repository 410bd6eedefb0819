Namespace POSDBSQLFront

    Public Class POSUtilSQL

        'onlyActive: True leaves out the shops marked Deleted.
        Public Shared Function ListAllShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal onlyActive As Boolean) As DataTable
            ' When onlyActive is True, @p0 is 1, so only rows with Deleted = 0 pass. When it is
            ' False, @p0 = 0 is true for every row, so deleted shops are listed too.
            Return dbUtil.List("SELECT ProductLevelID, ProductLevelCode, ProductLevelName FROM ProductLevel " _
                               & "WHERE Deleted = 0 OR @p0 = 0 ORDER BY ProductLevelCode", objCnn, If(onlyActive, 1, 0))
        End Function

        Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Date
            ' The time comes from the database server's clock, so it agrees with NOW() used inside
            ' SQL.
            Return CDate(dbUtil.List("SELECT NOW() AS CurrentDateTime", objCnn).Rows(0)("CurrentDateTime"))
        End Function

    End Class

End Namespace
