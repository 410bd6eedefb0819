'The page's jobs, driven over HTTP in the running host on data that each test puts into MariaDB.
Public Class SettingKDSTests
    ''' <summary>
    ''' KDSComment and UpdateDate are left out of the column list. A tuple such as (30, 1, 1, 1, 1,
    ''' 2, 6, 12, NULL) reads: product 30, shop 1, step 1, KDS 1, printer 1, delay 2, warning 6,
    ''' critical 12, no InsertDate.
    ''' </summary>
    Const Setting As String = "INSERT INTO KDSProductSetting (ProductID, ShopID, KDSStep, KDSID, PrinterID, DelayMinute, WarningTime, CriticalTime, InsertDate) VALUES "
    'Product 30's steps 1 and 2 and summary in shop 1, and two steps in shop 2.
    Const Product30Settings As String = Setting & "(30, 1, 1, 1, 1, 2, 6, 12, '2026-01-02 03:04:05'), (30, 1, 2, 2, -1, 2, 6, 12, NULL), (30, 1, 100, 3, 2, 2, 6, 12, NULL), " &
             "(30, 2, 1, 3, 2, 9, 9, 9, NULL), (30, 2, 2, 3, 2, 9, 9, 9, NULL)"
    ''' <summary>
    ''' Callers append a shop ID and, when needed, an ORDER BY. Rows joins the columns with "|", so
    ''' "30|1|1|1|2|6|12" reads product, step, KDS, printer, delay, warning, critical.
    ''' </summary>
    Const Stored As String = "SELECT ProductID, KDSStep, KDSID, PrinterID, DelayMinute, WarningTime, CriticalTime FROM KDSProductSetting WHERE ShopID = "

    'Products 30 and 31 of department 20, ticked by product.
    Private Shared Function OpenWithProducts() As PageBrowser
        Dim page As New PageBrowser()
        ' Ticking the group and then the department posts each time, which loads the next list.
        ' The two products are ticked without posting and are sent by the caller's next Post.
        page.Tick("chkbProductGroup", "10")
        page.Tick("chkbProductDept", "20")
        page.Tick("chkbProduct", "30", False)
        page.Tick("chkbProduct", "31", False)
        Return page
    End Function

    <Fact>
    Public Sub OpenPage()
        ' This seeds one stored setting at step 4 and deletes KDS computers 2 and 3, leaving one.
        ' The asserts expect the step list to pick 4 and the per-step KDS count list to be absent.
        Seed(Setting & "(30, 1, 4, 1, 1, 0, 5, 15, NULL); DELETE FROM KDSComputer WHERE KDSID > 1;")
        Dim page As New PageBrowser()
        Assert.Contains(">Number of Steps<", page.Html)
        Assert.Contains(">Select Product Group<", page.Html)
        ' Shop S03 is marked deleted, so only S01 and S02 are listed, and the first one is
        ' selected.
        Assert.Matches("<option selected=""selected"" value=""1"">S01 : Main Shop</option>\s*<option value=""2"">S02 : Second Shop</option>\s*</select>", page.Html)
        Assert.Matches("value=""1"">1</option>\s*<option value=""2"">2</option>\s*<option selected=""selected"" value=""4"">4</option>\s*<option value=""6"">6</option>\s*<option value=""8"">8</option>", page.Html)
        Assert.False(page.Shows("cboKDSIDPerStep"))
        Assert.Equal({"optSetByProduct"}, page.Values("SetKDSBy"))
        Assert.Contains(">G1:Food<", page.Html)
        Assert.Contains(">G2:Drink<", page.Html)

        'A database that fails while the page loads is reported, not dropped.
        Run("RENAME TABLE KDSProductSetting TO KDSProductSettingAway")
        Try
            Assert.Matches("id=""dvErrorMsg""[^>]*>[^<]*KDSProductSetting' doesn't exist", New PageBrowser().Html)
        Finally
            Run("RENAME TABLE KDSProductSettingAway TO KDSProductSetting")
        End Try
    End Sub

    <Fact>
    Public Sub AccessDeniedWithoutSignIn()
        Seed()
        Dim page As New PageBrowser("/denied/settingKDS.aspx")
        Assert.Contains("Access Denied.", page.Html)
        Assert.DoesNotContain("Main Shop", page.Html)
        Assert.DoesNotContain("Food", page.Html)
    End Sub

    <Fact>
    Public Sub ChangeShopListsItsGroupsAndTicksAgain()
        Seed()
        Dim page As New PageBrowser()
        ' Both groups are ticked without posting, and then the shop is changed to 2.
        ' ProductGroupShop links shop 2 only to group 10, so Drink disappears, group 10 stays
        ' ticked, and its departments are listed.
        page.Tick("chkbProductGroup", "10", False)
        page.Tick("chkbProductGroup", "11", False)
        page.SetField("cboShopName", "2")
        page.Post("cboShopName")
        Assert.Contains(">G1:Food<", page.Html)
        Assert.DoesNotContain("Drink", page.Html)
        Assert.Equal({"10"}, page.Values("chkbProductGroup$0"))
        Assert.Contains(">D1:Noodle<", page.Html)
    End Sub

    <Fact>
    Public Sub TickingAListLoadsTheNext()
        ' Product 34 is seeded with Deleted = 1 in department 20, so it must not be listed beside
        ' 30 and 31.
        Seed("INSERT INTO Product VALUES (34, 20, 'P5', 'Old Dish', 1)")
        Dim page As New PageBrowser()
        ' Group 10 owns departments 20 and 21, and Coffee belongs to group 11. Department 20 then
        ' lists products 30 and 31 but not 32.
        page.Tick("chkbProductGroup", "10")
        Assert.Contains(">D2:Rice<", page.Html)
        Assert.DoesNotContain("Coffee", page.Html)
        page.Tick("chkbProductDept", "20")
        Assert.Contains(">P2:Tom Yum<", page.Html)
        Assert.DoesNotContain("Fried Rice", page.Html)
        Assert.DoesNotContain("Old Dish", page.Html)
        ' Select-all ticks every listed department, so the products of department 21 appear as
        ' well.
        page.SetField("chkSelAllProductDept", "on")
        page.Post("chkSelAllProductDept")
        Assert.Equal({"20"}, page.Values("chkbProductDept$0"))
        Assert.Equal({"21"}, page.Values("chkbProductDept$1"))
        Assert.Contains(">P3:Fried Rice<", page.Html)
        ' Selecting all groups adds group 11, which brings its department D3 into the list.
        page.SetField("chkSelAllProductGroup", "on")
        page.Post("chkSelAllProductGroup")
        Assert.Contains(">D3:Coffee<", page.Html)
    End Sub

    <Fact>
    Public Sub ChooseWhatToSetBy()
        Seed()
        Dim page As New PageBrowser()
        ' Each tuple holds the option to choose, the element IDs the page must render, and the IDs
        ' it must not render.
        Dim expected = {("optSetByProductGroup", {"pnlProductGroup"}, {"pnlProductDept", "pnlProduct", "lblSelectProductDept", "chkSelAllProduct"}),
                        ("optSetByProductDept", {"pnlProductGroup", "pnlProductDept", "chkSelAllProductDept"}, {"pnlProduct", "lblSelectProduct"}),
                        ("optSetByProduct", {"pnlProductGroup", "pnlProductDept", "pnlProduct", "lblSelectProduct"}, New String() {})}
        For Each choice In expected
            page.SetField("SetKDSBy", choice.Item1)
            page.Post(choice.Item1)
            Assert.All(choice.Item2, Sub(id) Assert.True(page.Shows(id), id))
            Assert.All(choice.Item3, Sub(id) Assert.False(page.Shows(id), id))
        Next
    End Sub

    <Fact>
    Public Sub DisplayDataByProductDeptAndGroup()
        Seed(Product30Settings)
        Dim page As New PageBrowser()
        ' With nothing ticked, displaying shows no save button.
        page.Post(button:="cmdDisplayData")
        Assert.False(page.Shows("cmdSaveData"))
        page = OpenWithProducts()
        page.SetField("cboKDSStep", "2")
        page.Post(button:="cmdDisplayData")
        Assert.True(page.Shows("cmdSaveData") And page.Shows("cmdSaveData2"))
        ' Product 30 takes its values from its shop 1 rows, while shop 2's delay of 9 is ignored.
        ' Product 31 has no settings, so it shows 0, 5 and 15, KDS -99 and printer -1. The summary
        ' comes from step 100 (KDS 3, printer 2).
        Assert.Equal({"30", "31"}, page.Values("hdKDSProductID"))
        Assert.Equal({"2", "0"}, page.Values("txtDelayTime"))
        Assert.Equal({"6", "5"}, page.Values("txtWarningTime"))
        Assert.Equal({"12", "15"}, page.Values("txtCriticalTime"))
        Assert.Equal({"1", "-99"}, page.Values("cboKDSID_Step1_0"))
        Assert.Equal({"1", "-1"}, page.Values("cboKDSPrinter_Step1_0"))
        Assert.Equal({"2026-01-02 03:04:05", ""}, page.Values("hdKDSInsertDate_Step1_0"))
        Assert.Equal({"2", "-99"}, page.Values("cboKDSID_Step2_0"))
        Assert.Equal({"3", "-99"}, page.Values("cboKDSID_Summary"))
        Assert.Equal({"2", "-1"}, page.Values("cboKDSPrinter_Summary"))

        page.SetField("SetKDSBy", "optSetByProductDept")
        page.Post("optSetByProductDept")
        page.Tick("chkbProductDept", "21", False)
        ' Setting by department gives one row each for departments 20 and 21. With two KDS per
        ' step, column _1 appears and reads -99 for both rows, because no product has a second KDS
        ' at step 1.
        page.SetField("cboKDSIDPerStep", "2")
        page.Post(button:="cmdDisplayData")
        Assert.Equal({"20", "21"}, page.Values("hdKDSProductID"))
        Assert.Contains(">D1<", page.Html)
        Assert.Equal({"1", "-99"}, page.Values("cboKDSID_Step1_0"))
        Assert.Equal({"-99", "-99"}, page.Values("cboKDSID_Step1_1"))

        page.SetField("SetKDSBy", "optSetByProductGroup")
        page.Post("optSetByProductGroup")
        ' Only group 10 is ticked, so a single row shows, and it carries product 30's summary KDS
        ' 3.
        page.Post(button:="cmdDisplayData")
        Assert.Equal({"10"}, page.Values("hdKDSProductID"))
        Assert.Equal({"3"}, page.Values("cboKDSID_Summary"))
    End Sub

    <Fact>
    Public Sub SaveByProduct()
        Seed(Product30Settings)
        Dim page As PageBrowser = OpenWithProducts()
        page.SetField("cboKDSStep", "2")
        page.Post(button:="cmdDisplayData")
        ' The values go to the rows in order: product 30 first, then 31. Product 30's delay is
        ' left empty.
        page.SetField("txtDelayTime", "", "3")
        page.SetField("cboKDSID_Step1_0", "1", "2")
        page.SetField("cboKDSPrinter_Step1_0", "1", "1")
        page.SetField("cboKDSID_Step2_0", "-99", "-99")
        page.SetField("cboKDSID_Summary", "3", "-99")
        page.Post(button:="cmdSaveData")
        Assert.Contains("Updated ", page.Html)
        ' The empty delay is saved and shown again as 0.
        Assert.Equal({"0", "3"}, page.Values("txtDelayTime"))
        ' Product 30 keeps step 1, drops step 2 (KDS -99) and stores its summary as step 100 with
        ' printer 2. Product 31 has no summary KDS, so it gets step 99 with KDS 0 and printer -1.
        ' Shop 2's two rows stay.
        Assert.Equal({"30|1|1|1|0|6|12", "30|100|3|2|0|6|12", "31|1|2|1|3|5|15", "31|99|0|-1|3|5|15"},
                     Rows(Stored & "1 ORDER BY ProductID, KDSStep"))
        Assert.Equal(2, Rows(Stored & "2").Length)
        ' Product 30 keeps the InsertDate carried by its hidden field, while the new row of
        ' product 31 gets the current time.
        Assert.Equal({"30|2026-01-02 03:04:05", "31|now"},
                     Rows("SELECT ProductID, IF(InsertDate > NOW() - INTERVAL 1 MINUTE, 'now', DATE_FORMAT(InsertDate, '%Y-%m-%d %T')) " &
                          "FROM KDSProductSetting WHERE ShopID = 1 AND KDSStep = 1 ORDER BY ProductID"))
    End Sub

    <Fact>
    Public Sub SaveOfOver300RowsGoesInSeveralInserts()
        ' The sequence table gives products 1000 to 1150, which is 151 products. With product 32,
        ' department 21 has 152 products, and step 1 plus step 99 makes 304 rows to insert.
        Seed("INSERT INTO Product SELECT seq, 21, CONCAT('M', seq), 'Many', 0 FROM seq_1000_to_1150;")
        Dim page As New PageBrowser()
        page.Tick("chkbProductGroup", "10")
        page.Tick("chkbProductDept", "21")
        page.SetField("chkSelAllProduct", "on")
        page.Post("chkSelAllProduct")
        page.Post(button:="cmdDisplayData")
        page.SetField("cboKDSID_Step1_0", Enumerable.Repeat("1", 152).ToArray())
        ' The second save button saves the same way as the first.
        page.Post(button:="cmdSaveData2")
        Assert.Equal({"152|152"}, Rows("SELECT SUM(KDSStep = 1), SUM(KDSStep = 99) FROM KDSProductSetting WHERE ShopID = 1"))
    End Sub

    <Fact>
    Public Sub SaveByDeptAndGroupWritesEachProductOfTheShop()
        ' Product 30 has rows in shops 1 and 2, and product 33, in department 22, has one row in
        ' shop 1.
        Seed(Setting & "(30, 1, 1, 1, 1, 0, 5, 15, NULL), (30, 2, 1, 1, 1, 0, 5, 15, NULL), (33, 1, 1, 1, 1, 0, 5, 15, NULL)")
        Dim page As New PageBrowser()
        page.SetField("SetKDSBy", "optSetByProductDept")
        page.Post("optSetByProductDept")
        page.Tick("chkbProductGroup", "10")
        page.Tick("chkbProductDept", "20", False)
        page.Post(button:="cmdDisplayData")
        page.SetField("txtDelayTime", "4")
        page.SetField("cboKDSID_Step1_0", "2")
        page.SetField("cboKDSPrinter_Step1_0", "2")
        page.Post(button:="cmdSaveData")
        ' Department 20's row is written to each of its products, 30 and 31, along with a step 99
        ' row for each. Product 33 is in another department and keeps its row.
        Assert.Equal({"30|1|2|2|4|5|15", "30|99|0|-1|4|5|15", "31|1|2|2|4|5|15", "31|99|0|-1|4|5|15", "33|1|1|1|0|5|15"},
                     Rows(Stored & "1 ORDER BY ProductID, KDSStep"))

        page.SetField("SetKDSBy", "optSetByProductGroup")
        page.Post("optSetByProductGroup")
        page.Post(button:="cmdDisplayData")
        page.SetField("cboKDSID_Step1_0", "3")
        page.Post(button:="cmdSaveData")
        ' Group 10 covers departments 20 and 21, so products 30, 31 and 32 get KDS 3. Product 33
        ' belongs to group 11 and keeps KDS 1, and shop 2 still holds its original row.
        Assert.Equal({"30|3", "31|3", "32|3", "33|1"}, Rows("SELECT ProductID, KDSID FROM KDSProductSetting WHERE ShopID = 1 AND KDSStep = 1 ORDER BY ProductID"))
        Assert.Equal({"30|1|1|1|0|5|15"}, Rows(Stored & "2"))
    End Sub

    <Fact>
    Public Sub FailedSaveIsRolledBack()
        Seed(Setting & "(30, 1, 1, 1, 1, 2, 6, 12, NULL)")
        Dim page As PageBrowser = OpenWithProducts()
        page.Post(button:="cmdDisplayData")
        ' Both rows claim product 30, so the save fails with a Duplicate error. The stored row
        ' surviving unchanged shows that nothing of the failed save was kept.
        page.SetField("hdKDSProductID", "30", "30")
        page.Post(button:="cmdSaveData")
        Assert.Matches("id=""dvErrorMsg""[^>]*>[^<]*Duplicate", page.Html)
        Assert.Equal({"30|1|1|1|2|6|12"}, Rows(Stored & "1"))
    End Sub
End Class
