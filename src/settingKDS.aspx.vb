Imports POSMySQL.POSControl.CDBUtil
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Data
Imports System.Text
Imports System.Configuration
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports BackOfficeSettingSQL
Imports POSDBSQLFront
Imports POSBackOfficeReport
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil

''' <summary>
''' Web page for the per-product KDS settings of one shop. Each request opens a connection in
''' Page_Load and loads the language table. The shop combo feeds cascading check lists: product
''' groups, then departments, then products. DisplayKDSProductSetting renders an editable HTML table
''' and records the settings it used in hidden fields. On save, SaveData reads the posted form
''' through PrepareKDSProductSettingForUpdate. It then replaces the stored rows inside one
''' transaction and redraws the table from the database.
''' </summary>
Public Class Preferences_settingKDS
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents dvAccessDenied As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Hidden inputs that survive postbacks. SelShopID holds the shop the table was drawn for. The
    ''' three Sel...IDList fields hold comma-separated IDs that the Load...ToCheckBoxList methods
    ''' re-check after rebinding their lists. This code only reads the ID lists and never writes
    ''' them.
    ''' </summary>
    Protected WithEvents SelShopID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents SelProductGroupIDList As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents SelProductDeptIDList As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents SelProductIDList As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' These three hidden fields store the step count, the KDS-per-step count and the selection
    ''' mode that were used to draw the table. SaveData parses the posted form with these values
    ''' rather than the combos, so the field names it builds match the inputs that were actually
    ''' rendered.
    ''' </summary>
    Protected WithEvents selKDSStep As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents selKDSPerStep As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents selSetKDSBy As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblHeader As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblShopName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cboShopName As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblKDSStep As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cboKDSStep As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblKDSPerStep As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cboKDSIDPerStep As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblSetKDSBy As Global.System.Web.UI.WebControls.Label
    Protected WithEvents optSetByProductGroup As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents optSetByProductDept As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents optSetByProduct As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents lblSelectProductGroup As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkSelAllProductGroup As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkbProductGroup As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents pnlProductGroup As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tbProductGroup As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblSelectProductDept As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkSelAllProductDept As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkbProductDept As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents pnlProductDept As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tbProductDept As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblSelectProduct As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkSelAllProduct As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkbProduct As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents pnlProduct As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tbProduct As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents cmdDisplayData As Global.System.Web.UI.WebControls.Button
    Protected WithEvents cmdSaveData As Global.System.Web.UI.WebControls.Button
    Protected WithEvents dvUpdateText As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents dvDisplaySetting As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdSaveData2 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents mainForm As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents dvErrorMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents showContent As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' The connection is assigned in Page_Load on every request and closed in Page_Unload. Every
    ''' data method on the page takes dbUtil and objCnn, so none of them can run before Page_Load
    ''' has opened it.
    ''' </summary>
    Dim dbUtil As New CDBUtil
    Dim objCnn As New MySqlConnection

    ''' <summary>
    ''' staffID is set to 1 and is not changed anywhere in this class.
    ''' </summary>
    Dim staffID As Integer = 1
    ''' <summary>
    ''' The language table is refilled on each request by SetLanguageDataTable. Every caption lookup
    ''' reads the column named in strLangColumnName, and the English text passed with each lookup is
    ''' the fallback.
    ''' </summary>
    Dim dtLangData As DataTable
    Dim strLangColumnName As String = "Lang2"
    Dim FormatObject As New FormatClass


    ''' <summary>
    ''' Selection-mode codes. DisplayKDSProductSetting writes one of them into selSetKDSBy as text,
    ''' and later Select Case statements compare that text back against these integers.
    ''' </summary>
    Const SETKDSBY_PRODUCTGROUP As Integer = 1
    Const SETKDSBY_PRODUCTDEPT As Integer = 2
    Const SETKDSBY_PRODUCT As Integer = 3

    ''' <summary>
    ''' One rendered table row as posted back: the product (or group/dept) ID, its three time values
    ''' and one entry per step. The step entries include the summary entry, which uses step 99 or
    ''' 100.
    ''' </summary>
    Private Class UpdateKDSProductSetting_Data
        Public ProductID As Integer
        Public DelayTime As Integer
        Public WarningTime As Integer
        Public CriticalTime As Integer
        Public KDSStepDataList As List(Of UpdateKDSStepSetting_Data)

        ''' <summary>
        ''' The constructor creates the step list, so callers can add to KDSStepDataList without a
        ''' null check.
        ''' </summary>
        Public Sub New()
            KDSStepDataList = New List(Of UpdateKDSStepSetting_Data)
        End Sub

        Public Shared Function NewKDSProductData(ByVal productID As Integer, ByVal delayTime As Integer, ByVal warningTime As Integer, ByVal criticalTime As Integer) As UpdateKDSProductSetting_Data
            Dim kdsData As New UpdateKDSProductSetting_Data
            kdsData.ProductID = productID
            kdsData.DelayTime = delayTime
            kdsData.WarningTime = warningTime
            kdsData.CriticalTime = criticalTime

            Return kdsData
        End Function
    End Class
    ''' <summary>
    ''' One step column of a row. It holds the distinct KDS choices made in that step's slots.
    ''' </summary>
    Private Class UpdateKDSStepSetting_Data
        Public KDSStep As Integer
        Public KDSIDDetailList As List(Of UpdateKDSID_Data)

        Public Sub New()
            KDSIDDetailList = New List(Of UpdateKDSID_Data)
        End Sub

        Public Shared Function NewKDSStepData(ByVal kdsStep As Integer) As UpdateKDSStepSetting_Data
            Dim kdsData As New UpdateKDSStepSetting_Data
            kdsData.KDSStep = kdsStep

            Return kdsData
        End Function
    End Class
    ''' <summary>
    ''' A single KDS assignment: the KDS ID, the printer and the original insert date. An empty
    ''' InsertDate means the assignment is new and will take the server time when it is saved.
    ''' KDSComment is always created empty here.
    ''' </summary>
    Private Class UpdateKDSID_Data
        Public KDSID As Integer
        Public KDSPrinterID As Integer
        Public InsertDate As String
        Public KDSComment As String

        Public Shared Function NewKDSIDData(ByVal kdsID As Integer, ByVal kdsPrinterID As Integer, ByVal insertDate As String) As UpdateKDSID_Data
            Dim kdsIDData As New UpdateKDSID_Data
            kdsIDData.KDSID = kdsID
            kdsIDData.KDSPrinterID = kdsPrinterID
            kdsIDData.InsertDate = insertDate
            kdsIDData.KDSComment = ""

            Return kdsIDData
        End Function
        ''' <summary>
        ''' Appends a new entry only when no entry with the same KDSID is already in the list. If
        ''' two slots of one step pick the same KDS, only the first slot's printer and insert date
        ''' are kept. For example, with slots (5, printer 2) and (5, printer 3), the list ends with
        ''' a single entry (5, 2).
        ''' </summary>
        Public Shared Sub AddNewKDSIDDataOnly(ByRef kdsIDList As List(Of UpdateKDSID_Data), ByVal kdsID As Integer, ByVal kdsPrinterID As Integer, ByVal insertDate As String)
            Dim foundData As Boolean = False
            Dim kdsIDData As UpdateKDSID_Data
            For Each kdsIDData In kdsIDList
                If kdsIDData.KDSID = kdsID Then
                    foundData = True
                    Exit For
                End If
            Next

            If foundData = False Then
                kdsIDList.Add(NewKDSIDData(kdsID, kdsPrinterID, insertDate))
            End If
        End Sub
    End Class

    Protected Sub Page_Load(ByVal sender As Object, _
    ByVal e As System.EventArgs) Handles Me.Load

        ' The page body is built only when this combined condition holds, or when the ForTestData
        ' application setting is "1". Otherwise the only thing set is the access-denied text.
        If (User.Identity.IsAuthenticated <= 0 And Session("KDSSetting")) Or System.Configuration.ConfigurationManager.AppSettings("ForTestData") = "1" Then

            Try
                ' The connection and language table are set up on every request, postbacks
                ' included. Button and list events run after Load and use both of them; for
                ' example, the column headers in DisplayKDSProductSetting need dtLangData.
                objCnn = dbUtil.EstablishConnection()
                SetLanguageDataTable()

                ' Combos and check lists are filled only on the first request. On postbacks they
                ' keep their items and selections through view state, so refilling them here would
                ' discard what the user picked.
                If Not Page.IsPostBack Then
                    SetTextInLabel()

                    dvUpdateText.InnerHtml = ""
                    dvErrorMsg.InnerHtml = ""
                    LoadShopIntoCombo()
                    LoadKDSStepAndKDSIDPerStepInCombo()

                    ' By-product mode is the default. ClearDisplayDataSection hides both Save
                    ' buttons and zeroes the hidden settings until the user asks for a display.
                    optSetByProduct.Checked = True
                    ClearDisplayDataSection()
                End If

            Catch ex As Exception
                ' Any failure during setup shows the full exception text in the error area instead
                ' of breaking the page.
                dvErrorMsg.InnerHtml = ex.ToString
            End Try
        Else
            dvAccessDenied.InnerText = "Access Denied."
        End If

    End Sub
    Protected Sub Page_Unload(ByVal sender As Object, _
    ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub
    ''' <summary>
    ''' Loads the language data table for this page. It also sets Session LangID to 1 on first use,
    ''' so the session value always exists for later requests.
    ''' </summary>
    Private Sub SetLanguageDataTable()

        Dim strLangNo As String
        Dim LangNo As Integer
        Dim applicationPath As String = Request.PhysicalApplicationPath
        Dim langFilename As String = "Language09.xml"

        'Language
        LangNo = 9017

        If Session("LangID") Is Nothing Then
            Session("LangID") = 1
        End If
        strLangNo = "lang" & Session("LangID").ToString

        ' The language file name, LangNo and the final 1 are passed through unchanged. The
        ' resulting table is what every GetLanguageText lookup reads.
        dtLangData = BackOfficeReport.GetLanguageDataTable(applicationPath, _
                                                    langFilename, LangNo, _
                                                    1)

    End Sub

    ''' <summary>
    ''' Empties the settings table and hides both Save buttons. It also sets the hidden step,
    ''' per-step and mode values to 0, so the step loops in PrepareKDSProductSettingForUpdate run
    ''' zero times if nothing has been displayed.
    ''' </summary>
    Private Sub ClearDisplayDataSection()
        dvDisplaySetting.InnerHtml = ""
        cmdSaveData.Visible = False
        cmdSaveData2.Visible = False
        selKDSStep.Value = 0
        selKDSPerStep.Value = 0
        selSetKDSBy.Value = 0
    End Sub

    ''' <summary>
    ''' Each option shows "code : name" and carries ProductLevelID as its value. That value later
    ''' becomes SelShopID and is passed to the group and setting queries.
    ''' </summary>
    Private Sub LoadShopIntoCombo()
        Dim shopDt As DataTable = POSUtilSQL.ListAllShop(dbUtil, objCnn, True)
        Dim listItem As ListItem

        cboShopName.Items.Clear()

        For i As Integer = 0 To shopDt.Rows.Count - 1
            listItem = New ListItem
            listItem.Text = shopDt.Rows(i)("ProductLevelCode") & " : " & shopDt.Rows(i)("ProductLevelName")
            listItem.Value = shopDt.Rows(i)("ProductLevelID")
            cboShopName.Items.Add(listItem)
        Next

        ' Groups are loaded only when at least one shop exists, because
        ' LoadProductGroupToCheckBoxList reads cboShopName.SelectedItem, which has no item to
        ' return on an empty list.
        If cboShopName.Items.Count > 0 Then
            LoadProductGroupToCheckBoxList()
        End If
    End Sub
    ''' <summary>
    ''' Fills the two layout combos and preselects values that match what is already stored, so
    ''' redisplaying existing settings shows all of their columns.
    ''' </summary>
    Private Sub LoadKDSStepAndKDSIDPerStepInCombo()
        Dim maxKDSStep, value, i As Integer
        Dim listItem As ListItem
        Dim selStep, selKDSID As Integer

        cboKDSStep.Items.Clear()
        maxKDSStep = KDSSettingSQL.GetMaxKDSStepData(dbUtil, objCnn)
        selStep = 0

        ' The step options are 1, 2, 4, 6 and 8 (the first pass gives 1, later passes give 2*i).
        ' The option equal to the stored maximum step is preselected. If the maximum is, say, 3,
        ' nothing matches and the index stays 0, which selects 1.
        For i = 0 To 4
            If i = 0 Then
                value = 1
            Else
                value = 2 * i
            End If

            listItem = New ListItem
            listItem.Text = value
            listItem.Value = value
            cboKDSStep.Items.Add(listItem)

            If value = maxKDSStep Then
                selStep = i
            End If
        Next

        cboKDSStep.SelectedIndex = selStep

        cboKDSIDPerStep.Items.Clear()
        ' maxKDSStep is reused here for a different count: the number of KDS per step the query
        ' returns. The options run from 1 up to that count, and the option equal to selKDSID is
        ' preselected. For example, a count of 3 with selKDSID 2 gives options 1, 2, 3 with index
        ' 1 selected.
        maxKDSStep = KDSSettingSQL.GetMaxNumberKDSIn1Step(dbUtil, objCnn, selKDSID)
        selStep = 0

        For i = 0 To maxKDSStep - 1
            value = i + 1

            listItem = New ListItem
            listItem.Text = value
            listItem.Value = value
            cboKDSIDPerStep.Items.Add(listItem)

            If value = selKDSID Then
                selStep = i
            End If
        Next

        cboKDSIDPerStep.SelectedIndex = selStep

        ' With only one possible KDS per step there is nothing to choose, so the label and combo
        ' are hidden. The single value still posts and is used as selKDSPerStep.
        If cboKDSIDPerStep.Items.Count = 1 Then
            lblKDSPerStep.Visible = False
            cboKDSIDPerStep.Visible = False
        End If


    End Sub

    ''' <summary>
    ''' Builds the HTML settings table for the checked items in the active mode. It also records the
    ''' shop, step count, per-step count and mode in hidden fields so that SaveData can read the
    ''' posted table with the same shape.
    ''' </summary>
    Private Sub DisplayKDSProductSetting()
        Dim kdsStep As Integer
        Dim dtKDSSetting As DataTable
        ' The printer and KDS lists are read once and reused for every select element in the
        ' table.
        Dim dtPrinter As DataTable = KDSSettingSQL.ListAllPrinter(dbUtil, objCnn)
        Dim dtKDS As DataTable = KDSSettingSQL.ListAllComputerKDSID(dbUtil, objCnn)
        Dim i, selectBy, rowNo As Integer
        Dim strProductID, sButtonString As String
        Dim sRowString As String
        Dim kdsRowData() As DataRow
        Dim kdsID, printerID As Integer
        Dim kdsInsertDate As String

        Dim stb As New StringBuilder

        Dim t As Integer

        dvErrorMsg.InnerHtml = ""
        dvUpdateText.InnerHtml = ""

        SelShopID.Value = cboShopName.SelectedValue
        strProductID = ""

        ' Only the check list for the active mode is read. For example, checking values 3 and 7
        ' gives "3, 7, ", which is trimmed below to "3, 7".
        If optSetByProductGroup.Checked Then
            selectBy = SETKDSBY_PRODUCTGROUP
            For i = 0 To chkbProductGroup.Items.Count - 1
                If chkbProductGroup.Items(i).Selected Then
                    strProductID = strProductID & chkbProductGroup.Items(i).Value & ", "
                End If
            Next
        ElseIf optSetByProductDept.Checked Then
            selectBy = SETKDSBY_PRODUCTDEPT
            For i = 0 To chkbProductDept.Items.Count - 1
                If chkbProductDept.Items(i).Selected Then
                    strProductID = strProductID & chkbProductDept.Items(i).Value & ", "
                End If
            Next
        Else
            selectBy = SETKDSBY_PRODUCT
            For i = 0 To chkbProduct.Items.Count - 1
                If chkbProduct.Items(i).Selected Then
                    strProductID = strProductID & chkbProduct.Items(i).Value & ", "
                End If
            Next
        End If

        ' Mid drops the trailing ", ". When nothing is checked, "-1" is used instead, so the query
        ' always gets a non-empty ID list.
        If strProductID <> "" Then
            strProductID = Mid(strProductID, 1, Len(strProductID) - 2)
        Else
            strProductID = "-1"
        End If

        selSetKDSBy.Value = selectBy
        selKDSStep.Value = cboKDSStep.SelectedValue
        selKDSPerStep.Value = cboKDSIDPerStep.SelectedValue
        SelShopID.Value = cboShopName.SelectedValue

        ' The mode is read back from the hidden field as text and compared with the integer
        ' constants. Any value other than 1 or 2 falls through to the by-product query.
        Select Case selSetKDSBy.Value
            Case SETKDSBY_PRODUCTGROUP
                dtKDSSetting = KDSSettingSQL.GetKDSProductSettingByProductGroup(dbUtil, objCnn, CInt(SelShopID.Value), strProductID)
            Case SETKDSBY_PRODUCTDEPT
                dtKDSSetting = KDSSettingSQL.GetKDSProductSettingByProductDept(dbUtil, objCnn, CInt(SelShopID.Value), strProductID)
            Case Else
                dtKDSSetting = KDSSettingSQL.GetKDSProductSettingByProduct(dbUtil, objCnn, CInt(SelShopID.Value), strProductID)
        End Select


        stb.Append("<table id=""DisplayTable"" class=""blue"" width=""80%""> ")

        stb.Append("<thead><tr>")

        stb.Append("<th align=""center"" width=""5%"">#</th>")

        sButtonString = BackOfficeReport.GetLanguageText(dtLangData, 4, strLangColumnName, "Code")
        stb.Append("<th align=""center"" width=""8%"" >" & sButtonString & "</th>")
        sButtonString = BackOfficeReport.GetLanguageText(dtLangData, 5, strLangColumnName, "Product Name")
        stb.Append("<th align=""center"" width=""20%"">" & sButtonString & "</th>")

        sButtonString = BackOfficeReport.GetLanguageText(dtLangData, 6, strLangColumnName, "Delay Time (Min.)")
        stb.Append("<th align=""center"" width=""8%"">" & sButtonString & "</th>")

        sButtonString = BackOfficeReport.GetLanguageText(dtLangData, 7, strLangColumnName, "Warning Time (Min.)")
        stb.Append("<th align=""center"" width=""8%"">" & sButtonString & "</th>")

        sButtonString = BackOfficeReport.GetLanguageText(dtLangData, 8, strLangColumnName, "Critical Time (Min.)")
        stb.Append("<th align=""center"" width=""8%"">" & sButtonString & "</th>")

        ' One header per step, taken from the step count just stored. It must match the step loop
        ' further down so the columns line up.
        For i = 0 To selKDSStep.Value - 1
            sButtonString = BackOfficeReport.GetLanguageText(dtLangData, 9, strLangColumnName, "Step ") & (i + 1)
            stb.Append("<th align=""center"" >" & sButtonString & "</th>")
        Next

        sButtonString = BackOfficeReport.GetLanguageText(dtLangData, 10, strLangColumnName, "Summary")
        stb.Append("<th align=""center"" >" & sButtonString & "</th>")

        stb.Append("</tr></thead>")

        ' The result can hold several rows per product, one for each step and KDS. AlreadyProcess
        ' marks rows already drawn. Only a row whose flag is still 0 starts a new table row, and
        ' the step and summary cells below set the flag on every row they use, so each product
        ' appears once.
        For i = 0 To dtKDSSetting.Rows.Count - 1
            If dtKDSSetting.Rows(i)("AlreadyProcess") = 0 Then
                rowNo = rowNo + 1
                ' Every row's hidden ID input uses the same name, hdKDSProductID. The browser
                ' therefore posts one comma-joined list in row order. SaveData and
                ' PrepareKDSProductSettingForUpdate depend on index i in that list lining up with
                ' the same index in every other shared-name input.
                sButtonString = "<tr><td align=""center"">" & rowNo & ".<input type=""hidden"" id=""hdKDSProductID_" & i _
                                                            & """ name=""hdKDSProductID"" " _
                                & " value=""" & dtKDSSetting.Rows(i)("ProductID") & """ /></td>"
                stb.Append(sButtonString)

                ' Null code or name values are replaced with "" in the table itself before they
                ' are concatenated into HTML.
                If IsDBNull(dtKDSSetting.Rows(i)("ProductCode")) Then
                    dtKDSSetting.Rows(i)("ProductCode") = ""
                End If
                If IsDBNull(dtKDSSetting.Rows(i)("ProductName")) Then
                    dtKDSSetting.Rows(i)("ProductName") = ""
                End If

                sButtonString = dtKDSSetting.Rows(i)("ProductCode")
                stb.Append("<td align=""left"" >" & sButtonString & "</td>")
                sButtonString = dtKDSSetting.Rows(i)("ProductName")
                stb.Append("<td align=""left"" >" & sButtonString & "</td>")
                ' Products without stored times show delay 0, warning 5 and critical 15.
                If IsDBNull(dtKDSSetting.Rows(i)("DelayMinute")) Then
                    dtKDSSetting.Rows(i)("DelayMinute") = 0
                End If
                If IsDBNull(dtKDSSetting.Rows(i)("WarningTime")) Then
                    dtKDSSetting.Rows(i)("WarningTime") = 5
                End If
                If IsDBNull(dtKDSSetting.Rows(i)("CriticalTime")) Then
                    dtKDSSetting.Rows(i)("CriticalTime") = 15
                End If


                ' The three time boxes share their names across rows for the same reason as
                ' hdKDSProductID. Their ids use the loop index i, which can skip numbers when rows
                ' are passed over.
                sButtonString = "<td align=""center"">" _
                                & "<input type=""text"" id=""txtDelayTime" & i _
                                        & """ name=""txtDelayTime"" " _
                                        & " value=""" & dtKDSSetting.Rows(i)("DelayMinute") _
                                        & """ style=""width: 50px;text-align:center;"" />" _
                                & "</td>"
                stb.Append(sButtonString)
                sButtonString = "<td align=""center"">" _
                                    & "<input type=""text"" id=""txtWarningTime" & i _
                                        & """ name=""txtWarningTime"" " _
                                        & " value=""" & dtKDSSetting.Rows(i)("WarningTime") _
                                        & """ style=""width: 50px;text-align:center;"" />" _
                                & "</td>"
                stb.Append(sButtonString)
                sButtonString = "<td align=""center"">" _
                                 & "<input type=""text"" id=""txtCriticalTime" & i _
                                        & """ name=""txtCriticalTime"" " _
                                        & " value=""" & dtKDSSetting.Rows(i)("CriticalTime") _
                                        & """ style=""width: 50px;text-align:center;"" />" _
                                & "</td>"
                stb.Append(sButtonString)

                ' One cell per step. DataTable.Select picks this product's unprocessed rows for
                ' that step, and each row fills one KDS slot.
                For t = 0 To selKDSStep.Value - 1
                    kdsStep = t + 1
                    kdsRowData = dtKDSSetting.Select("ProductID = " & dtKDSSetting.Rows(i)("ProductID") _
                                                    & " AND KDSStep = " & kdsStep _
                                                    & " AND AlreadyProcess = 0 ")

                    stb.Append("<td align=""center"" valign=""top"" >")

                    ' A slot with no matching row gets KDS -1 and printer -1. In the KDS select,
                    ' -1 matches no option, so the first option (No KDS) shows. In the printer
                    ' select, -1 selects the printer row whose ID is -1, if the list has one.
                    ' Matching rows beyond the per-step count are not drawn.
                    For j As Integer = 0 To selKDSPerStep.Value - 1
                        If (kdsRowData.Length = 0) Or (j >= kdsRowData.Length) Then
                            kdsID = -1
                            printerID = -1
                            kdsInsertDate = ""
                        Else
                            kdsID = kdsRowData(j)("KDSID")
                            printerID = kdsRowData(j)("PrinterID")
                            If IsDBNull(kdsRowData(j)("InsertDate")) Then
                                kdsInsertDate = ""
                            Else
                                kdsInsertDate = FormatDateTimeForMySQL(kdsRowData(j)("InsertDate"))
                            End If
                        End If

                        If j > 0 Then
                            sRowString = "<br><hr>"
                        Else
                            sRowString = ""
                        End If


                        ' The select names depend only on step and slot, for example
                        ' cboKDSID_Step2_0, so every product row posts into the same name. With
                        ' two rows the post could be "cboKDSID_Step2_0=5,-99", one value per row
                        ' in order.
                        sRowString = sRowString & CreateSelectElementForKDSID("cboKDSID_Step" & kdsStep & "_" & j, dtKDS, kdsID) _
                                                & "<br>" _
                                                & CreateSelectElementForKDSPrinter("cboKDSPrinter_Step" & kdsStep & "_" & j, dtPrinter, printerID)
                        stb.Append(sRowString)
                        ' The original insert date travels with each slot, so a saved assignment
                        ' keeps its first insert time. An empty value tells SaveData to use the
                        ' server time instead.
                        sRowString = "<input type=""hidden"" id=""hdKDSInsertDate_" & kdsStep _
                                                    & """ name=""hdKDSInsertDate_Step" & kdsStep & "_" & j & """ " _
                                                    & " value=""" & kdsInsertDate & """ />"
                        stb.Append(sRowString)

                    Next
                    stb.Append("</td>")


                    ' Every row found for this step is marked as processed, including any beyond
                    ' the per-step count, so none of them later starts a separate table row.
                    For j As Integer = 0 To kdsRowData.Length - 1
                        kdsRowData(j)("AlreadyProcess") = 1
                    Next

                Next

                'Summary cell
                '------------------------------------------------------------
                kdsRowData = dtKDSSetting.Select("ProductID = " & dtKDSSetting.Rows(i)("ProductID") & " AND KDSStep IN (99,100) AND AlreadyProcess = 0 ")
                ' Summary assignments are stored as step 99 (no KDS) or step 100 (a KDS chosen).
                ' Only the first such row is shown, but all of them are marked as processed.
                If kdsRowData.Length = 0 Then
                    kdsID = -1
                    printerID = -1
                    kdsInsertDate = ""
                Else
                    kdsID = kdsRowData(0)("KDSID")
                    printerID = kdsRowData(0)("PrinterID")
                    For j As Integer = 0 To kdsRowData.Length - 1
                        kdsRowData(j)("AlreadyProcess") = 1
                    Next

                    If IsDBNull(kdsRowData(0)("InsertDate")) Then
                        kdsInsertDate = ""
                    Else
                        kdsInsertDate = FormatDateTimeForMySQL(kdsRowData(0)("InsertDate"))
                    End If
                End If
                ' The summary select names carry no row index, so they also post one comma-joined
                ' value per row in the same order as hdKDSProductID.
                sRowString = CreateSelectElementForKDSID("cboKDSID_Summary", dtKDS, kdsID) _
                                                & "<br>" _
                                                & CreateSelectElementForKDSPrinter("cboKDSPrinter_Summary", dtPrinter, printerID)
                stb.Append("<td align=""center"" valign=""center"" >" & sRowString & "</td>")

                sRowString = "<input type=""hidden"" id=""hdKDSInsertDate_Summary" & i _
                                                    & """ name=""hdKDSInsertDate_Summary"" " _
                                                    & " value=""" & kdsInsertDate & """ />"
                stb.Append(sRowString)
                '---------------------------------------------------------------
                stb.Append("</tr>")
            End If

        Next

        stb.Append("</table> ")

        dvDisplaySetting.InnerHtml = stb.ToString

        ' The Save buttons are shown whenever the query returned any rows, and hidden when it
        ' returned none.
        If dtKDSSetting.Rows.Count = 0 Then
            cmdSaveData.Visible = False
            cmdSaveData2.Visible = False
        Else
            cmdSaveData.Visible = True
            cmdSaveData2.Visible = True
        End If

    End Sub
    ''' <summary>
    ''' Builds a printer dropdown. Only rows whose PrinterID is -1 or positive become options. The
    ''' option equal to selPrinter is marked selected; with no match, the browser shows the first
    ''' listed printer.
    ''' </summary>
    Private Function CreateSelectElementForKDSPrinter(ByVal selectControlName As String, ByVal dtPrinter As DataTable, ByVal selPrinter As Integer) As String

        Dim stb As New StringBuilder
        Dim sRowString, sSelected, printerName As String
        Dim i As Integer
        Dim prtID As Object

        stb.Append("<select name='" & selectControlName & "' style=""width: 100px;"">")
        For i = 0 To dtPrinter.Rows.Count - 1
            prtID = dtPrinter.Rows(i)("PrinterID")
            If prtID = -1 OrElse prtID > 0 Then

                printerName = dtPrinter.Rows(i)("PrinterName")


                If selPrinter = dtPrinter.Rows(i)("PrinterID") Then
                    sSelected = "selected"
                Else
                    sSelected = ""
                End If

                sRowString = "<option value='" & dtPrinter.Rows(i)("PrinterID") & "' " & sSelected & " >" & printerName & "</option>"
                stb.Append(sRowString)
            End If

        Next
        stb.Append("</select>")

        CreateSelectElementForKDSPrinter = stb.ToString

    End Function
    ''' <summary>
    ''' Builds a KDS dropdown that starts with a "No KDS" option valued -99. Because that option
    ''' comes first, it is what shows when selKDSID matches no KDSID.
    ''' PrepareKDSProductSettingForUpdate treats -99 as 0.
    ''' </summary>
    Private Function CreateSelectElementForKDSID(ByVal selectControlName As String, ByVal dtKDS As DataTable, ByVal selKDSID As Integer) As String

        Dim stb As New StringBuilder
        Dim sRowString, sSelected, computerName As String
        Dim i As Integer

        stb.Append("<select name='" & selectControlName & "' style=""width: 100px;"">")

        stb.Append("<option value='-99'>No KDS</option>")

        For i = 0 To dtKDS.Rows.Count - 1
            computerName = dtKDS.Rows(i)("ComputerName")

            If selKDSID = dtKDS.Rows(i)("KDSID") Then
                sSelected = "selected"
            Else
                sSelected = ""
            End If

            sRowString = "<option value='" & dtKDS.Rows(i)("KDSID") & "' " & sSelected & " >" & computerName & "</option>"

            stb.Append(sRowString)
        Next
        stb.Append("</select>")

        CreateSelectElementForKDSID = stb.ToString


    End Function

    ''' <summary>
    ''' Sets every caption on the page from the language table. Each lookup takes a text index and
    ''' an English fallback; the three Save/Select All pairs reuse the same index.
    ''' </summary>
    Private Sub SetTextInLabel()
        lblHeader.Text = BackOfficeReport.GetLanguageText(dtLangData, 1, strLangColumnName, "KDS Setting")

        cmdSaveData.Text = BackOfficeReport.GetLanguageText(dtLangData, 2, strLangColumnName, "Save")
        cmdSaveData2.Text = BackOfficeReport.GetLanguageText(dtLangData, 2, strLangColumnName, "Save")
        cmdDisplayData.Text = BackOfficeReport.GetLanguageText(dtLangData, 3, strLangColumnName, "Display Data")
        lblShopName.Text = BackOfficeReport.GetLanguageText(dtLangData, 11, strLangColumnName, "Shop Name")
        lblKDSStep.Text = BackOfficeReport.GetLanguageText(dtLangData, 12, strLangColumnName, "Number Of Step")
        lblKDSPerStep.Text = BackOfficeReport.GetLanguageText(dtLangData, 13, strLangColumnName, "Number Of KDS/ Step")
        lblSetKDSBy.Text = BackOfficeReport.GetLanguageText(dtLangData, 14, strLangColumnName, "Setting KDS By")

        optSetByProductGroup.Text = BackOfficeReport.GetLanguageText(dtLangData, 15, strLangColumnName, "Product Group")
        optSetByProductDept.Text = BackOfficeReport.GetLanguageText(dtLangData, 16, strLangColumnName, "Product Dept")
        optSetByProduct.Text = BackOfficeReport.GetLanguageText(dtLangData, 17, strLangColumnName, "Product")

        lblSelectProductGroup.Text = BackOfficeReport.GetLanguageText(dtLangData, 18, strLangColumnName, "Select Group")
        lblSelectProductDept.Text = BackOfficeReport.GetLanguageText(dtLangData, 19, strLangColumnName, "Select Dept")
        lblSelectProduct.Text = BackOfficeReport.GetLanguageText(dtLangData, 20, strLangColumnName, "Select Product")

        chkSelAllProductGroup.Text = BackOfficeReport.GetLanguageText(dtLangData, 21, strLangColumnName, "Select All")
        chkSelAllProductDept.Text = BackOfficeReport.GetLanguageText(dtLangData, 21, strLangColumnName, "Select All")
        chkSelAllProduct.Text = BackOfficeReport.GetLanguageText(dtLangData, 21, strLangColumnName, "Select All")

    End Sub

    ''' <summary>
    ''' Turns the posted table into one UpdateKDSProductSetting_Data per entry in
    ''' updateKDSProductID. Each shared-name form field is split on commas, and position i is taken
    ''' as belonging to row i. The list is rebuilt from empty, and the function returns True
    ''' whenever it completes.
    ''' </summary>
    Private Function PrepareKDSProductSettingForUpdate(ByVal updateKDSProductID() As String, ByRef updateKDSProductList As List(Of UpdateKDSProductSetting_Data)) As Boolean
        Dim updateKDSData As UpdateKDSProductSetting_Data
        Dim updateKDSStepData As UpdateKDSStepSetting_Data
        Dim fieldSuffix, delayValueArr() As String
        Dim kdsStepNo As Integer
        Dim value As String
        Dim kdsIDArr, kDSPrinterArr, kDSIDInsertDateArr, criticalTimeArr, warningTimeArr As String()
        Dim cboKDSID_SummaryArr, cboKDSPrinter_SummaryArr, hdKDSInsertDate_SummaryArr As String()
        Dim i, j As Integer

        updateKDSProductList = New List(Of UpdateKDSProductSetting_Data)

        If Request.Form("txtDelayTime") Is Nothing Then
            value = ""
        Else
            value = Request.Form("txtDelayTime")
        End If
        ' A missing field becomes "", and splitting "" gives a one-element array holding "". The
        ' numeric checks below then turn that entry into a default value.
        delayValueArr = Split(value, ",", , CompareMethod.Binary)

        If Request.Form("txtWarningTime") Is Nothing Then
            value = ""
        Else
            value = Request.Form("txtWarningTime")
        End If
        warningTimeArr = Split(value, ",", , CompareMethod.Binary)

        If Request.Form("txtCriticalTime") Is Nothing Then
            value = ""
        Else
            value = Request.Form("txtCriticalTime")
        End If
        criticalTimeArr = Split(value, ",", , CompareMethod.Binary)

        If Request.Form("cboKDSID_Summary") Is Nothing Then
            value = ""
        Else
            value = Request.Form("cboKDSID_Summary")
        End If
        cboKDSID_SummaryArr = Split(value, ",", , CompareMethod.Binary)

        If Request.Form("cboKDSPrinter_Summary") Is Nothing Then
            value = ""
        Else
            value = Request.Form("cboKDSPrinter_Summary")
        End If
        cboKDSPrinter_SummaryArr = Split(value, ",", , CompareMethod.Binary)

        If Request.Form("hdKDSInsertDate_Summary") Is Nothing Then
            value = ""
        Else
            value = Request.Form("hdKDSInsertDate_Summary")
        End If
        hdKDSInsertDate_SummaryArr = Split(value, ",", , CompareMethod.Binary)

        ' Times that are not numeric become 0 before conversion. For example, a delay box left as
        ' "abc" is saved as 0 minutes.
        For i = 0 To updateKDSProductID.Length - 1
            If Not IsNumeric(delayValueArr(i)) Then
                delayValueArr(i) = 0
            End If
            If Not IsNumeric(warningTimeArr(i)) Then
                warningTimeArr(i) = 0
            End If
            If Not IsNumeric(criticalTimeArr(i)) Then
                criticalTimeArr(i) = 0
            End If

            updateKDSData = UpdateKDSProductSetting_Data.NewKDSProductData(CInt(updateKDSProductID(i)), CInt(delayValueArr(i)), CInt(warningTimeArr(i)), CInt(criticalTimeArr(i)))

            updateKDSProductList.Add(updateKDSData)

            '-Start- for other Step 
            For j = 0 To selKDSStep.Value - 1
                kdsStepNo = j + 1
                updateKDSStepData = UpdateKDSStepSetting_Data.NewKDSStepData(kdsStepNo)
                updateKDSData.KDSStepDataList.Add(updateKDSStepData)

                For k As Integer = 0 To selKDSPerStep.Value - 1
                    fieldSuffix = j + 1 & "_" & k

                    If Request.Form("cboKDSID_Step" & fieldSuffix) Is Nothing Then
                        value = ""
                    Else
                        value = Request.Form("cboKDSID_Step" & fieldSuffix)
                    End If
                    kdsIDArr = Split(value, ",", , CompareMethod.Binary)

                    If Request.Form("cboKDSPrinter_Step" & fieldSuffix) Is Nothing Then
                        value = ""
                    Else
                        value = Request.Form("cboKDSPrinter_Step" & fieldSuffix)
                    End If
                    kDSPrinterArr = Split(value, ",", , CompareMethod.Binary)

                    If Request.Form("hdKDSInsertDate_Step" & fieldSuffix) Is Nothing Then
                        value = ""
                    Else
                        value = Request.Form("hdKDSInsertDate_Step" & fieldSuffix)
                    End If
                    kDSIDInsertDateArr = Split(value, ",", , CompareMethod.Binary)

                    '---------------------------- Update Data ------------------------
                    If Not IsNumeric(kdsIDArr(i)) Then
                        kdsIDArr(i) = 0
                    ElseIf CInt(kdsIDArr(i)) = -99 Then
                        kdsIDArr(i) = 0
                    End If
                    If Not IsNumeric(kDSPrinterArr(i)) Then
                        kDSPrinterArr(i) = -1
                    End If

                    If kdsIDArr(i) <> 0 Then
                        UpdateKDSID_Data.AddNewKDSIDDataOnly(updateKDSStepData.KDSIDDetailList, _
                                                             kdsIDArr(i), kDSPrinterArr(i), kDSIDInsertDateArr(i))
                    End If
                Next

            Next

            '-Start- for Summary
            If Not IsNumeric(cboKDSID_SummaryArr(i)) Then
                cboKDSID_SummaryArr(i) = 0
            ElseIf CInt(cboKDSID_SummaryArr(i)) = -99 Then
                cboKDSID_SummaryArr(i) = 0
            End If
            If Not IsNumeric(cboKDSPrinter_SummaryArr(i)) Then
                cboKDSPrinter_SummaryArr(i) = -1
            End If

            If CInt(cboKDSID_SummaryArr(i)) <= 0 Then
                kdsStepNo = 99
            Else
                kdsStepNo = 100
            End If

            updateKDSStepData = UpdateKDSStepSetting_Data.NewKDSStepData(kdsStepNo)
            updateKDSData.KDSStepDataList.Add(updateKDSStepData)

            updateKDSStepData.KDSIDDetailList.Add(UpdateKDSID_Data.NewKDSIDData(CInt(cboKDSID_SummaryArr(i)), _
                                                                    CInt(cboKDSPrinter_SummaryArr(i)), _
                                                                    hdKDSInsertDate_SummaryArr(i)))
            '-End- for Summary
        Next

        Return True

    End Function
    ''' <summary>
    ''' Saves the posted table. It normalizes the posted IDs, builds the update list, and deletes
    ''' the existing settings for those IDs in the current shop and mode. It then inserts the new
    ''' rows in batches inside one serializable transaction and redraws the table from the database.
    ''' </summary>
    Private Sub SaveData()

        Dim dtProductValidForUpdate As DataTable
        Dim i, k, j As Integer
        Dim sInsertDate, kdsInsertDate, strProductID As String
        Dim stb As New StringBuilder
        Dim tempValue As String
        Dim updateKDSProductID() As String
        Dim transaction As MySqlTransaction
        Dim productValid() As DataRow
        Dim updateKDSProductList As List(Of UpdateKDSProductSetting_Data)
        Dim updateKDSData As UpdateKDSProductSetting_Data
        Dim updateKDSStepData As UpdateKDSStepSetting_Data

        dvUpdateText.InnerText = ""
        dvErrorMsg.InnerHtml = ""


        If Request.Form("hdKDSProductID") Is Nothing Then
            tempValue = ""
        Else
            tempValue = Request.Form("hdKDSProductID")
        End If

        ' Each posted ID goes through CInt and back to text before being joined with "," into the
        ' SQL ID list. For example, " 12" becomes "12".
        updateKDSProductID = Split(tempValue, ",", , CompareMethod.Binary)

        For i = 0 To updateKDSProductID.Length - 1
            updateKDSProductID(i) = CInt(updateKDSProductID(i)).ToString()
        Next
        strProductID = String.Join(",", updateKDSProductID)

        updateKDSProductList = New List(Of UpdateKDSProductSetting_Data)

        Call PrepareKDSProductSettingForUpdate(updateKDSProductID, updateKDSProductList)

        ' In group or dept mode the posted IDs are group or dept IDs. This query supplies the
        ' products under each of them, matched below by ForGroupID, and every setting is repeated
        ' for each of those products. In product mode the list is left empty and each posted ID is
        ' used directly.
        Select Case selSetKDSBy.Value
            Case SETKDSBY_PRODUCTGROUP, SETKDSBY_PRODUCTDEPT
                dtProductValidForUpdate = KDSSettingSQL.ListProductIDForKDSSetting(dbUtil, objCnn, CInt(selSetKDSBy.Value), strProductID)
            Case Else
                dtProductValidForUpdate = New DataTable
        End Select

        Dim curDateValue As Date
        ' One server timestamp is taken for the whole save. It is passed as the insert time of
        ' every row, and it also replaces any slot whose original insert date is empty.
        curDateValue = POSUtilSQL.GetServerCurrentDateTime(dbUtil, objCnn)

        sInsertDate = FormatDateTimeForMySQL(curDateValue)


        stb = New StringBuilder
        ' The delete and all batched inserts share this transaction, so a failure anywhere rolls
        ' back to the settings that were stored before.
        transaction = objCnn.BeginTransaction(IsolationLevel.Serializable)

        Dim isFinalQuery As Boolean

        Try
            BackOfficeSettingSQL.KDSSettingSQL.DeleteKDSProductSetting(dbUtil, objCnn, transaction, CInt(SelShopID.Value), CInt(selSetKDSBy.Value), strProductID)

            ' The loop runs once more than the list length. That extra pass only flushes what is
            ' left in the buffer. A flush happens at the start of a pass when j, the number of
            ' buffered value strings, has passed 300. The check is made only between entries, so
            ' one entry that expands to many products can push a batch well past 300. For example,
            ' if j reaches 305 during entry 12, the flush happens before entry 12's values are
            ' added.
            For i = 0 To updateKDSProductList.Count
                If i = 0 Then
                    isFinalQuery = False
                ElseIf i = updateKDSProductList.Count Then
                    isFinalQuery = True
                ElseIf j > 300 Then
                    isFinalQuery = True
                Else
                    isFinalQuery = False
                End If

                If isFinalQuery Then
                    strProductID = stb.ToString

                    If strProductID <> "" Then
                        ' The value strings were joined with ", ", so Mid removes the final
                        ' separator before the batch is sent as one insert.
                        strProductID = Mid(strProductID, 1, Len(strProductID) - 2)
                        KDSSettingSQL.InsertKDSProductSetting(dbUtil, objCnn, transaction, strProductID)
                    End If

                    stb = New StringBuilder
                    j = 0
                End If

                If i = updateKDSProductList.Count Then
                    Exit For '--End ; this point is only for finalizing data.
                End If

                Select Case selSetKDSBy.Value
                    Case SETKDSBY_PRODUCTGROUP, SETKDSBY_PRODUCTDEPT
                        productValid = dtProductValidForUpdate.Select("ForGroupID = " & updateKDSProductID(i))
                    Case Else
                        productValid = New DataRow() {}
                End Select

                updateKDSData = updateKDSProductList.Item(i)

                For k = 0 To updateKDSData.KDSStepDataList.Count - 1
                    updateKDSStepData = updateKDSProductList.Item(i).KDSStepDataList.Item(k)

                    For t As Integer = 0 To updateKDSStepData.KDSIDDetailList.Count - 1
                        ' A slot that already had a stored insert date keeps it; a new slot gets
                        ' the current server time.
                        If updateKDSStepData.KDSIDDetailList(t).InsertDate = "" Then
                            kdsInsertDate = sInsertDate
                        Else
                            kdsInsertDate = updateKDSStepData.KDSIDDetailList(t).InsertDate
                        End If

                        Select Case selSetKDSBy.Value
                            Case SETKDSBY_PRODUCTGROUP, SETKDSBY_PRODUCTDEPT
                                For t2 As Integer = 0 To productValid.Length - 1
                                    stb.Append(BackOfficeSettingSQL.KDSSettingSQL.StringForAddKDSProductSetting( _
                                                 productValid(t2)("ProductID"), CInt(SelShopID.Value), _
                                                 updateKDSStepData.KDSStep, updateKDSStepData.KDSIDDetailList(t).KDSID, updateKDSStepData.KDSIDDetailList(t).KDSPrinterID, _
                                                 updateKDSData.DelayTime, updateKDSData.WarningTime, updateKDSData.CriticalTime, _
                                                 updateKDSStepData.KDSIDDetailList(t).KDSComment, _
                                                 sInsertDate, kdsInsertDate _
                                           ) & ", ")

                                    j = j + 1
                                Next
                            Case Else
                                stb.Append(BackOfficeSettingSQL.KDSSettingSQL.StringForAddKDSProductSetting( _
                                              updateKDSData.ProductID, CInt(SelShopID.Value), _
                                         updateKDSStepData.KDSStep, updateKDSStepData.KDSIDDetailList(t).KDSID, updateKDSStepData.KDSIDDetailList(t).KDSPrinterID, _
                                              updateKDSData.DelayTime, updateKDSData.WarningTime, updateKDSData.CriticalTime, _
                                              updateKDSStepData.KDSIDDetailList(t).KDSComment, _
                                              sInsertDate, kdsInsertDate _
                                        ) & ", ")
                                j = j + 1
                        End Select
                    Next
                Next
            Next
            ' Commit happens only after the final pass has flushed the last batch.
            transaction.Commit()

        Catch ex As Exception
            ' On failure the transaction is rolled back and the exception text is shown. The
            ' method returns without redrawing, so the table keeps the values the user submitted.
            transaction.Rollback()
            dvErrorMsg.InnerHtml = ex.ToString
            Exit Sub
        End Try

        ' The table is redrawn from the database so the page shows what was actually stored. The
        ' redraw reads the current combos and check lists, not the hidden fields.
        DisplayKDSProductSetting()

        ' The "F" format prints the full date and time pattern of the current culture.
        dvUpdateText.InnerHtml = "Updated " & curDateValue.ToString("F") & "<hr size=""0"">"


    End Sub
    ''' <summary>
    ''' Returns the array element at index when it exists and is numeric, converting the text to
    ''' Integer. Otherwise it returns defaultValue. For example, {"5","x"} with index 1 and default
    ''' 0 gives 0, and index 3 also gives 0.
    ''' </summary>
    Private Function GetIntValueFromArrayString(ByVal strData() As String, ByVal index As Integer, ByVal defaultValue As Integer) As Integer

        If strData.Length > index Then
            If IsNumeric(strData(index)) Then
                Return strData(index)
            Else
                Return defaultValue
            End If
        Else
            Return defaultValue
        End If

    End Function
    ''' <summary>
    ''' Both Save buttons run the same save, and they are shown or hidden together.
    ''' </summary>
    Protected Sub cmdSaveData_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSaveData.Click
        SaveData()
    End Sub
    Protected Sub cmdSaveData2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSaveData2.Click
        SaveData()
    End Sub
    ''' <summary>
    ''' Changing the shop rebinds the group list. That resets the department and product lists, and
    ''' the cascade then restores any selections found in the hidden ID lists.
    ''' </summary>
    Protected Sub cboShopName_SelectedIndexChanged(ByVal sender As Object, _
                     ByVal e As EventArgs) _
             Handles cboShopName.SelectedIndexChanged
        LoadProductGroupToCheckBoxList()
    End Sub

    ''' <summary>
    ''' Rebinds the group check list for the selected shop, with items shown as "code:name". The
    ''' department and product lists and all Select All boxes are cleared because their contents
    ''' depend on which groups are checked.
    ''' </summary>
    Private Sub LoadProductGroupToCheckBoxList()
        Dim productGroupShop As String
        Dim productGroupList, productGroupDt As DataTable
        Dim productGroupDr As DataRow
        Dim i, t As Integer
        Dim selectedArr() As String

        productGroupList = New DataTable("ProductGroupData")
        productGroupList.Columns.Add("ProductGroupName", GetType(String))
        productGroupList.Columns.Add("ProductGroupID", GetType(Integer))

        productGroupShop = cboShopName.SelectedItem.Value
        productGroupDt = ReportShareSQL.ListProductGroupByGroupOfShop(dbUtil, objCnn, productGroupShop, False)

        For i = 0 To productGroupDt.Rows.Count - 1
            productGroupDr = productGroupList.NewRow
            productGroupDr("ProductGroupName") = productGroupDt.Rows(i)("ProductGroupCode") & ":" & productGroupDt.Rows(i)("ProductGroupName")
            productGroupDr("ProductGroupID") = productGroupDt.Rows(i)("ProductGroupID")
            productGroupList.Rows.Add(productGroupDr)
        Next

        chkbProductGroup.DataSource = productGroupList
        chkbProductGroup.DataValueField = "ProductGroupID"
        chkbProductGroup.DataTextField = "ProductGroupName"
        chkbProductGroup.DataBind()

        chkSelAllProductGroup.Checked = False
        chkSelAllProductDept.Checked = False
        chkSelAllProduct.Checked = False
        chkbProductDept.Items.Clear()
        chkbProduct.Items.Clear()

        ' Groups whose IDs are in SelProductGroupIDList are checked again; Trim allows spaces
        ' after the commas. Departments are reloaded only when at least one group was restored, so
        ' the cascade stops at the first level with nothing selected.
        If SelProductGroupIDList.Value <> "" Then
            selectedArr = Split(SelProductGroupIDList.Value, ",", , CompareMethod.Binary)
            t = 0

            For i = 0 To selectedArr.Length - 1
                For k As Integer = 0 To chkbProductGroup.Items.Count - 1
                    If chkbProductGroup.Items(k).Value = Trim(selectedArr(i)) Then
                        chkbProductGroup.Items(k).Selected = True
                        t = t + 1
                        Exit For
                    End If

                Next
            Next

            If t > 0 Then
                LoadProductDeptToCheckBoxList()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebinds the department list from the checked groups, sending "-1" when none are checked. It
    ''' clears the product list, because rebinding departments drops their checks except those
    ''' restored from SelProductDeptIDList.
    ''' </summary>
    Private Sub LoadProductDeptToCheckBoxList()
        Dim strProductGroupID As String
        Dim productDeptList, productDeptDt As DataTable
        Dim productDeptDr As DataRow
        Dim i, k, t As Integer
        Dim selectedArr() As String

        strProductGroupID = ""
        For i = 0 To chkbProductGroup.Items.Count - 1
            If chkbProductGroup.Items(i).Selected Then
                strProductGroupID = strProductGroupID & chkbProductGroup.Items(i).Value & ", "
            End If
        Next
        If strProductGroupID = "" Then
            strProductGroupID = "-1"
        Else
            strProductGroupID = Mid(strProductGroupID, 1, Len(strProductGroupID) - 2)
        End If

        productDeptList = New DataTable("ProductDeptData")
        productDeptList.Columns.Add("ProductDeptName", GetType(String))
        productDeptList.Columns.Add("ProductDeptID", GetType(Integer))

        productDeptDt = ReportShareSQL.ListProductDeptByProductGroup(dbUtil, objCnn, strProductGroupID, False)


        For i = 0 To productDeptDt.Rows.Count - 1
            productDeptDr = productDeptList.NewRow
            productDeptDr("ProductDeptName") = productDeptDt.Rows(i)("ProductDeptCode") & ":" & productDeptDt.Rows(i)("ProductDeptName")
            productDeptDr("ProductDeptID") = productDeptDt.Rows(i)("ProductDeptID")
            productDeptList.Rows.Add(productDeptDr)
        Next

        chkbProductDept.DataSource = productDeptList
        chkbProductDept.DataValueField = "ProductDeptID"
        chkbProductDept.DataTextField = "ProductDeptName"
        chkbProductDept.DataBind()

        chkSelAllProductDept.Checked = False
        chkSelAllProduct.Checked = False
        chkbProduct.Items.Clear()

        ' Same restore step as for groups. When at least one department is re-checked, the product
        ' list is rebuilt from those departments.
        If SelProductDeptIDList.Value <> "" Then
            selectedArr = Split(SelProductDeptIDList.Value, ",", , CompareMethod.Binary)
            t = 0

            For i = 0 To selectedArr.Length - 1
                For k = 0 To chkbProductDept.Items.Count - 1
                    If chkbProductDept.Items(k).Value = Trim(selectedArr(i)) Then
                        chkbProductDept.Items(k).Selected = True
                        t = t + 1
                        Exit For
                    End If

                Next
            Next

            If t > 0 Then
                LoadProductToCheckBoxList()
            End If
        End If


    End Sub
    ''' <summary>
    ''' Rebinds the product list from the checked departments, sending "-1" when none are checked.
    ''' It then re-checks IDs found in SelProductIDList; this is the last level of the cascade.
    ''' </summary>
    Private Sub LoadProductToCheckBoxList()
        Dim strProductDeptID As String
        Dim productList, productDt As DataTable
        Dim productDr As DataRow
        Dim i, k, t As Integer
        Dim selectedArr() As String

        strProductDeptID = ""
        For i = 0 To chkbProductDept.Items.Count - 1
            If chkbProductDept.Items(i).Selected Then
                strProductDeptID = strProductDeptID & chkbProductDept.Items(i).Value & ", "
            End If
        Next
        If strProductDeptID = "" Then
            strProductDeptID = "-1"
        Else
            strProductDeptID = Mid(strProductDeptID, 1, Len(strProductDeptID) - 2)
        End If

        productList = New DataTable("ProductData")
        productList.Columns.Add("ProductName", GetType(String))
        productList.Columns.Add("ProductID", GetType(Integer))

        productDt = ReportShareSQL.ListProductByProductDept(dbUtil, objCnn, strProductDeptID, False)

        For i = 0 To productDt.Rows.Count - 1
            productDr = productList.NewRow
            productDr("ProductName") = productDt.Rows(i)("ProductCode") & ":" & productDt.Rows(i)("ProductName")
            productDr("ProductID") = productDt.Rows(i)("ProductID")
            productList.Rows.Add(productDr)
        Next

        chkbProduct.DataSource = productList
        chkbProduct.DataValueField = "ProductID"
        chkbProduct.DataTextField = "ProductName"
        chkbProduct.DataBind()

        chkSelAllProduct.Checked = False

        If SelProductIDList.Value <> "" Then
            selectedArr = Split(SelProductIDList.Value, ",", , CompareMethod.Binary)
            t = 0

            For i = 0 To selectedArr.Length - 1
                For k = 0 To chkbProduct.Items.Count - 1
                    If chkbProduct.Items(k).Value = Trim(selectedArr(i)) Then
                        chkbProduct.Items(k).Selected = True
                        t = t + 1
                        Exit For
                    End If

                Next
            Next

        End If
    End Sub

    ''' <summary>
    ''' Sets every group to the Select All state, then rebuilds the departments. Turning it off
    ''' therefore leaves the department list built from "-1".
    ''' </summary>
    Protected Sub chkSelAllProductGroup_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
    Handles chkSelAllProductGroup.CheckedChanged
        Dim i As Integer

        For i = 0 To chkbProductGroup.Items.Count - 1
            chkbProductGroup.Items(i).Selected = chkSelAllProductGroup.Checked
        Next

        LoadProductDeptToCheckBoxList()
    End Sub
    ''' <summary>
    ''' Sets every department to the Select All state, then rebuilds the product list from the
    ''' result.
    ''' </summary>
    Protected Sub chkSelAllProductDept_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
    Handles chkSelAllProductDept.CheckedChanged
        Dim i As Integer

        For i = 0 To chkbProductDept.Items.Count - 1
            chkbProductDept.Items(i).Selected = chkSelAllProductDept.Checked
        Next

        LoadProductToCheckBoxList()
    End Sub
    ''' <summary>
    ''' Product is the last level, so checking or clearing all products changes nothing else.
    ''' </summary>
    Protected Sub chkSelAllProduct_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
   Handles chkSelAllProduct.CheckedChanged
        Dim i As Integer

        For i = 0 To chkbProduct.Items.Count - 1
            chkbProduct.Items(i).Selected = chkSelAllProduct.Checked
        Next


    End Sub
    ''' <summary>
    ''' Any change in the group checks rebuilds the department list, and through it the product
    ''' list. The next Display reads whatever those lists hold at that point.
    ''' </summary>
    Protected Sub chkbProductGroup_SelectedIndexChanged(ByVal sender As Object, _
                ByVal e As EventArgs) _
           Handles chkbProductGroup.SelectedIndexChanged

        LoadProductDeptToCheckBoxList()

    End Sub
    Protected Sub chkbProductDept_SelectedIndexChanged(ByVal sender As Object, _
               ByVal e As EventArgs) _
          Handles chkbProductDept.SelectedIndexChanged

        LoadProductToCheckBoxList()

    End Sub

    ''' <summary>
    ''' The three mode options share one handler body that only changes which selection levels are
    ''' visible. The hidden lists keep their state, and DisplayKDSProductSetting reads only the list
    ''' for the checked mode.
    ''' </summary>
    Protected Sub optSetByProductGroup_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
           Handles optSetByProductGroup.CheckedChanged

        DisplaySetProductCheckBoxList()

    End Sub
    Protected Sub optSetByProductDept_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
   Handles optSetByProductDept.CheckedChanged

        DisplaySetProductCheckBoxList()

    End Sub
    Protected Sub optSetByProduct_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
    Handles optSetByProduct.CheckedChanged

        DisplaySetProductCheckBoxList()

    End Sub

    ''' <summary>
    ''' Group mode shows only the group level, dept mode shows groups and departments, and product
    ''' mode shows all three levels, since each lower level is chosen through the ones above it.
    ''' </summary>
    Private Sub DisplaySetProductCheckBoxList()
        If optSetByProductGroup.Checked Then
            chkbProductGroup.Visible = True
            chkbProductDept.Visible = False
            chkbProduct.Visible = False

            pnlProductGroup.Visible = True
            pnlProductDept.Visible = False
            pnlProduct.Visible = False

            lblSelectProductGroup.Visible = True
            lblSelectProductDept.Visible = False
            lblSelectProduct.Visible = False

            chkSelAllProductGroup.Visible = True
            chkSelAllProductDept.Visible = False
            chkSelAllProduct.Visible = False

        ElseIf optSetByProductDept.Checked Then

            chkbProductGroup.Visible = True
            chkbProductDept.Visible = True
            chkbProduct.Visible = False

            pnlProductGroup.Visible = True
            pnlProductDept.Visible = True
            pnlProduct.Visible = False

            lblSelectProductGroup.Visible = True
            lblSelectProductDept.Visible = True
            lblSelectProduct.Visible = False

            chkSelAllProductGroup.Visible = True
            chkSelAllProductDept.Visible = True
            chkSelAllProduct.Visible = False
        Else
            chkbProductGroup.Visible = True
            chkbProductDept.Visible = True
            chkbProduct.Visible = True

            pnlProductGroup.Visible = True
            pnlProductDept.Visible = True
            pnlProduct.Visible = True


            lblSelectProductGroup.Visible = True
            lblSelectProductDept.Visible = True
            lblSelectProduct.Visible = True

            chkSelAllProductGroup.Visible = True
            chkSelAllProductDept.Visible = True
            chkSelAllProduct.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Display reads the current combos and checked items. Any unsaved edits in the table are
    ''' replaced by the stored settings.
    ''' </summary>
    Protected Sub cmdDisplayData_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDisplayData.Click

        DisplayKDSProductSetting()
    End Sub
End Class
