Namespace POSBackOfficeReport

    Public Class BackOfficeReport

        'The texts of one page from a language file of the web root: its Text elements carry PageID, TextID and one
        'attribute a language (Lang1, Lang2, ...). langID is the session's language; every language column is kept,
        'and GetLanguageText picks one by name.
        Public Shared Function GetLanguageDataTable(ByVal applicationPath As String, ByVal langFileName As String, _
                                                    ByVal pageID As Integer, ByVal langID As Integer) As DataTable
            Dim ds As New DataSet
            ds.ReadXml(IO.Path.Combine(applicationPath, langFileName))
            Return New DataView(ds.Tables("Text"), "PageID = '" & pageID & "'", "", DataViewRowState.CurrentRows).ToTable()
        End Function

        'The text of textID in column langColumnName, else defaultText.
        Public Shared Function GetLanguageText(ByVal dtLangData As DataTable, ByVal textID As Integer, _
                                               ByVal langColumnName As String, ByVal defaultText As String) As String
            Dim rows() As DataRow = dtLangData.Select("TextID = '" & textID & "'")
            If rows.Length = 0 OrElse Not dtLangData.Columns.Contains(langColumnName) OrElse IsDBNull(rows(0)(langColumnName)) Then
                Return defaultText
            End If
            Return rows(0)(langColumnName)
        End Function

    End Class

    'An ID list is comma-separated, e.g. "3, 5".
    Public Class ReportShareSQL

        'The product groups that the shop sells; includeDeleted: False leaves out the deleted ones.
        Public Shared Function ListProductGroupByGroupOfShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                             ByVal shopID As Integer, ByVal includeDeleted As Boolean) As DataTable
            Return ListItems(dbUtil, objCnn, "ProductGroup", _
                             "ProductGroupID IN (SELECT ProductGroupID FROM ProductGroupShop WHERE ProductLevelID = @p0)", shopID, includeDeleted)
        End Function

        'The departments of the groups; includeDeleted: False leaves out the deleted ones.
        Public Shared Function ListProductDeptByProductGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                             ByVal productGroupIDs As String, ByVal includeDeleted As Boolean) As DataTable
            Return ListItems(dbUtil, objCnn, "ProductDept", "FIND_IN_SET(ProductGroupID, @p0)", productGroupIDs.Replace(" ", ""), includeDeleted)
        End Function

        'The products of the departments; includeDeleted: False leaves out the deleted ones.
        Public Shared Function ListProductByProductDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                        ByVal productDeptIDs As String, ByVal includeDeleted As Boolean) As DataTable
            Return ListItems(dbUtil, objCnn, "Product", "FIND_IN_SET(ProductDeptID, @p0)", productDeptIDs.Replace(" ", ""), includeDeleted)
        End Function

        'ID, code and name of the rows of table (ProductGroup, ProductDept or Product) that condition keeps, by code.
        Private Shared Function ListItems(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal table As String, _
                                          ByVal condition As String, ByVal value As Object, ByVal includeDeleted As Boolean) As DataTable
            Return dbUtil.List("SELECT " & table & "ID, " & table & "Code, " & table & "Name FROM " & table _
                               & " WHERE " & condition & " AND (Deleted = 0 OR @p1 = 1) ORDER BY " & table & "Code", _
                               objCnn, value, If(includeDeleted, 1, 0))
        End Function

    End Class

End Namespace
