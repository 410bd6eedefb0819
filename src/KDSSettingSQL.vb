Namespace BackOfficeSettingSQL

    'The KDS settings of products: for each shop, product and step, a KDS computer and its printer, with the
    'product's delay, warning and critical minutes. Steps 99 (no KDS) and 100 (with a KDS) hold the summary.
    'setBy names what an ID list holds: 1 product groups, 2 product departments, 3 products; lists such as "3, 5".
    Public Class KDSSettingSQL

        Private Shared ReadOnly ItemTable() As String = {"ProductGroup", "ProductDept", "Product"}
        'Each product with its department and group.
        Private Const ProductOfItem As String = "(SELECT p.ProductID, p.ProductDeptID, d.ProductGroupID FROM Product p " _
                                                & "INNER JOIN ProductDept d ON d.ProductDeptID = p.ProductDeptID)"

        Public Shared Function GetMaxKDSStepData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
            Return dbUtil.List("SELECT IFNULL(MAX(KDSStep), 0) AS MaxStep FROM KDSProductSetting WHERE KDSStep NOT IN (99, 100)", _
                               objCnn).Rows(0)("MaxStep")
        End Function

        'The KDS computers there are; maxKDSInStep: the most KDS that one product has in one step.
        Public Shared Function GetMaxNumberKDSIn1Step(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByRef maxKDSInStep As Integer) As Integer
            maxKDSInStep = dbUtil.List("SELECT IFNULL(MAX(n), 0) AS MaxKDS FROM (SELECT COUNT(*) AS n FROM KDSProductSetting " _
                                       & "WHERE KDSStep NOT IN (99, 100) GROUP BY ShopID, ProductID, KDSStep) s", objCnn).Rows(0)("MaxKDS")
            Return dbUtil.List("SELECT COUNT(*) AS KDSCount FROM KDSComputer", objCnn).Rows(0)("KDSCount")
        End Function

        'The printers, and -1 for no printer.
        Public Shared Function ListAllPrinter(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
            Return dbUtil.List("SELECT -1 AS PrinterID, 'No Printer' AS PrinterName UNION ALL " _
                               & "SELECT PrinterID, PrinterName FROM Printer ORDER BY PrinterID", objCnn)
        End Function

        Public Shared Function ListAllComputerKDSID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
            Return dbUtil.List("SELECT KDSID, ComputerName FROM KDSComputer ORDER BY KDSID", objCnn)
        End Function

        Public Shared Function GetKDSProductSettingByProductGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal productGroupIDs As String) As DataTable
            Return GetKDSProductSetting(dbUtil, objCnn, shopID, 1, productGroupIDs)
        End Function

        Public Shared Function GetKDSProductSettingByProductDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal productDeptIDs As String) As DataTable
            Return GetKDSProductSetting(dbUtil, objCnn, shopID, 2, productDeptIDs)
        End Function

        Public Shared Function GetKDSProductSettingByProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal productIDs As String) As DataTable
            Return GetKDSProductSetting(dbUtil, objCnn, shopID, 3, productIDs)
        End Function

        'A row for each distinct setting of the shop that the products of each listed item have, in the columns
        'ProductID (the item's ID), ProductCode and ProductName (the item's); one with empty settings for an item without.
        Private Shared Function GetKDSProductSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal setBy As Integer, ByVal ids As String) As DataTable
            Dim item As String = ItemTable(setBy - 1)
            Dim itemColumns As String = "i." & item & "ID, i." & item & "Code, i." & item & "Name"
            Dim settingColumns As String = "s.DelayMinute, s.WarningTime, s.CriticalTime, s.KDSStep, s.KDSID, s.PrinterID"

            Return dbUtil.List("SELECT i." & item & "ID AS ProductID, i." & item & "Code AS ProductCode, i." & item & "Name AS ProductName, " _
                               & settingColumns & ", MIN(s.InsertDate) AS InsertDate, 0 AS AlreadyProcess FROM " & item & " i " _
                               & "LEFT JOIN (SELECT p." & item & "ID AS ForID, k.* FROM KDSProductSetting k INNER JOIN " & ProductOfItem _
                               & " p ON p.ProductID = k.ProductID WHERE k.ShopID = @p0) s ON s.ForID = i." & item & "ID " _
                               & "WHERE FIND_IN_SET(i." & item & "ID, @p1) GROUP BY " & itemColumns & ", " & settingColumns _
                               & " ORDER BY i." & item & "Code, i." & item & "ID, s.KDSStep, s.KDSID", objCnn, shopID, ids.Replace(" ", ""))
        End Function

        'ForGroupID, the group's (setBy 1) or department's (2) ID, and ProductID of each of its products.
        Public Shared Function ListProductIDForKDSSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal setBy As Integer, ByVal ids As String) As DataTable
            Dim forID As String = "p." & ItemTable(setBy - 1) & "ID"
            Return dbUtil.List("SELECT " & forID & " AS ForGroupID, p.ProductID FROM " & ProductOfItem & " p " _
                               & "WHERE FIND_IN_SET(" & forID & ", @p0) ORDER BY p.ProductID", objCnn, ids.Replace(" ", ""))
        End Function

        Public Shared Sub DeleteKDSProductSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transaction As MySqlTransaction, _
                                                  ByVal shopID As Integer, ByVal setBy As Integer, ByVal ids As String)
            dbUtil.sqlExecute("DELETE FROM KDSProductSetting WHERE ShopID = @p0 AND ProductID IN (SELECT p.ProductID FROM " & ProductOfItem _
                              & " p WHERE FIND_IN_SET(p." & ItemTable(setBy - 1) & "ID, @p1))", objCnn, transaction, shopID, ids.Replace(" ", ""))
        End Sub

        'One row's values for InsertKDSProductSetting: numbers as numbers, text escaped by the connector.
        Public Shared Function StringForAddKDSProductSetting(ByVal productID As Integer, ByVal shopID As Integer, ByVal kdsStep As Integer, _
                                                             ByVal kdsID As Integer, ByVal printerID As Integer, ByVal delayTime As Integer, _
                                                             ByVal warningTime As Integer, ByVal criticalTime As Integer, ByVal kdsComment As String, _
                                                             ByVal updateDate As String, ByVal insertDate As String) As String
            Return "(" & String.Join(", ", New Integer() {productID, shopID, kdsStep, kdsID, printerID, delayTime, warningTime, criticalTime}) _
                   & ", '" & MySqlHelper.EscapeString(kdsComment) & "', '" & MySqlHelper.EscapeString(updateDate) _
                   & "', '" & MySqlHelper.EscapeString(insertDate) & "')"
        End Function

        'rowValues: rows of StringForAddKDSProductSetting joined with ", ".
        Public Shared Sub InsertKDSProductSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transaction As MySqlTransaction, ByVal rowValues As String)
            dbUtil.sqlExecute("INSERT INTO KDSProductSetting (ProductID, ShopID, KDSStep, KDSID, PrinterID, DelayMinute, WarningTime, " _
                              & "CriticalTime, KDSComment, UpdateDate, InsertDate) VALUES " & rowValues, objCnn, transaction)
        End Sub

    End Class

End Namespace
