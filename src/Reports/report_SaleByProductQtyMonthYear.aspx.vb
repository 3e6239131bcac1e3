Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports BackOfficeClass.Configuration
Imports BackOfficeSettingSQL.BackOfficeSettingWebUtil
Imports POSBackOfficeReport
Imports System.IO
Imports System.Globalization
Imports POSDBSQLFront

Public Class Reports_report_SaleByProductQtyMonthYear
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Control fields bound to the page markup. The three SelProduct*IDList hidden inputs hold
    ''' comma-and-space separated ID lists, such as "3, 7". Because they are posted back with the
    ''' form, a checkbox selection can be restored after its list has been rebound.
    ''' </summary>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents SelShopName As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents SelShopIDList As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents SelProductGroupIDList As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents SelProductDeptIDList As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents SelProductIDList As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblHeader As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cboShop As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents optMonthly As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboMonthlyMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMonthlyYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents optYearLy As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboYearlyYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblSelectProductGroup As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblSelectProductDept As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblSelectProduct As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkSelAllProductGroup As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkSelAllProductDept As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkSelAllProduct As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkbProductGroup As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents chkbProductDept As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents chkbProduct As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents cmdDisplayReport As Global.System.Web.UI.WebControls.Button
    Protected WithEvents tbCondition As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents HeaderResult As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents CreateReportDate As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdExportData As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents dvPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ResultData As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents showPage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents errorMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

#Region "Dim & Objects"
    ''' <summary>
    ''' One connection per request: Page_Load opens it and Page_Unload closes it. Every query and
    ''' the report call on this page go through objDB and objCnn.
    ''' </summary>
    Dim objDB As New CDBUtil
    Dim objCnn As New MySqlConnection
    ''' <summary>
    ''' invc is the invariant culture and only formats the export file name. displayInvc comes from
    ''' the session language and formats the dates shown in the report heading and creation time.
    ''' </summary>
    Dim invc As CultureInfo
    Dim displayInvc As CultureInfo
    Dim strCultureString As String
    Dim langID As Integer
    Dim getProp As New BackOfficeClass.Configuration.CPreferences
    Dim getInfo As New BackOfficeClass.Configuration.CCategory
    Dim Util As New POSMySQL.POSControl.UtilityFunction
    ''' <summary>
    ''' The language tables are rebuilt on every request: dtLangDefault in Page_Load, the other two
    ''' in SetLanguageDataTable.
    ''' </summary>
    Dim dtLangDefault As DataTable
    Dim dtSaleReportLangData As DataTable

    Dim dtLangData As DataTable
    ''' <summary>
    ''' All label and caption lookups in this class read the fixed "Lang2" column, whatever the
    ''' session LangID is. The report creation caption is the one exception; it builds its column
    ''' name from LangID.
    ''' </summary>
    Dim strLangColumnName As String = "Lang2"
    Dim FormatObject As New FormatClass
    ''' <summary>
    ''' Passed to all three list queries (groups, depts, products). Nothing in this class changes it
    ''' from False.
    ''' </summary>
    Dim bolDisplayDeletedProduct As Boolean = False


#End Region
    ''' <summary>
    ''' Runs on every request, postbacks included, and before the control event handlers, so the
    ''' connection and language tables are ready for them. Access is granted when the user is
    ''' authenticated and the session flag for this report is set, or when the ForTestData app
    ''' setting is "1".
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If (User.Identity.IsAuthenticated And Session("Report_SaleProductQtyMonthYear")) Or _
       System.Configuration.ConfigurationManager.AppSettings("ForTestData") = "1" Then
            Try
                ' In test mode a StaffRole is forced, because LoadShopIntoCombo needs
                ' Session("StaffRole") to decide which shops to list.
                If System.Configuration.ConfigurationManager.AppSettings("ForTestData") = 1 Then
                    Session("StaffRole") = 1
                End If
                ' Defaults the language to 1 so that the culture lookup and the language column
                ' names always have a value.
                If Session("LangID") Is Nothing Then
                    Session("LangID") = 1
                End If
                ' If the connection or culture setup throws, the catch below writes the full
                ' exception text into errorMsg, and nothing else on the page is set up.
                objCnn = objDB.EstablishConnection
                langID = Session("LangID")
                strCultureString = POSDBSQLFront.POSUtilSQL.GetCultureStringFromLanguage(objDB, objCnn, langID)
                displayInvc = New CultureInfo(strCultureString)
                invc = CultureInfo.InvariantCulture
                dtLangDefault = getProp.GetLangData(999, LanguageRecordType.LANGUAGE_DATA, -1, Request)

                SetLanguageDataTable()

                ' Combos and lists are filled only on the first request. On a postback they keep
                ' what an earlier request put in them, and the cascade handlers refresh them.
                If Page.IsPostBack = False Then
                    SetTextInLabel()
                    InitialDateCombo()
                    LoadShopIntoCombo()


                    ' A fresh page shows no report and hides the print/export area until
                    ' cmdDisplayReport_Click succeeds.
                    HeaderResult.InnerHtml = ""
                    CreateReportDate.InnerHtml = ""
                    ResultData.InnerHtml = ""
                    dvPrint.Visible = False
                End If

                ' Copies the posted checkbox selections into the hidden lists before any change
                ' handler runs. When a handler then rebinds a list, it can re-check the same IDs.
                ' Example: groups 3 and 7 checked gives "3, " and "7, ", which joins to "3, 7, "
                ' and is trimmed to "3, 7".
                Dim i As Integer
                Dim strCriteria As String

                strCriteria = ""
                For i = 0 To chkbProductGroup.Items.Count - 1
                    If chkbProductGroup.Items(i).Selected = True Then
                        strCriteria = strCriteria & chkbProductGroup.Items(i).Value & ", "
                    End If
                Next
                If strCriteria <> "" Then
                    ' Mid keeps everything except the last two characters, which removes the
                    ' trailing ", ". The guard skips this when nothing is selected, since Len - 2
                    ' would be negative.
                    strCriteria = Mid(strCriteria, 1, Len(strCriteria) - 2)
                End If
                SelProductGroupIDList.Value = strCriteria

                strCriteria = ""
                For i = 0 To chkbProductDept.Items.Count - 1
                    If chkbProductDept.Items(i).Selected = True Then
                        strCriteria = strCriteria & chkbProductDept.Items(i).Value & ", "
                    End If
                Next
                If strCriteria <> "" Then
                    strCriteria = Mid(strCriteria, 1, Len(strCriteria) - 2)
                End If
                SelProductDeptIDList.Value = strCriteria

                strCriteria = ""
                For i = 0 To chkbProduct.Items.Count - 1
                    If chkbProduct.Items(i).Selected = True Then
                        strCriteria = strCriteria & chkbProduct.Items(i).Value & ", "
                    End If
                Next
                If strCriteria <> "" Then
                    strCriteria = Mid(strCriteria, 1, Len(strCriteria) - 2)
                End If
                SelProductIDList.Value = strCriteria
            Catch ex As Exception
                ' Shows the whole exception, including its stack, in the page's error area.
                errorMsg.InnerHtml = ex.ToString
            End Try
        Else
            ' Unauthorised requests get the whole page body hidden, with only the message shown.
            showPage.Visible = False
            errorMsg.InnerHtml = "Access Denied"
        End If
    End Sub

    ''' <summary>
    ''' Runs at the end of every request, so the connection from Page_Load never outlives the
    ''' request.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Fills the month combo and both year combos with the shared helpers, using the default
    ''' language table and the session culture string. The monthly and yearly report options read
    ''' these combos.
    ''' </summary>
    Private Sub InitialDateCombo()
        SetDisplayMonthCombo(cboMonthlyMonth, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboMonthlyYear, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboYearlyYear, dtLangDefault, langID, strCultureString)
    End Sub

    ''' <summary>
    ''' Loads two tables. dtLangData comes from Language01.xml under the application's physical
    ''' path, filtered by text ID 213, and supplies this page's labels. dtSaleReportLangData comes
    ''' from the preferences under row ID 6 and is read here only for the "All Shop" part of the
    ''' heading.
    ''' </summary>
    Private Sub SetLanguageDataTable()
        ' Set report language data
        Dim strAppPath As String = Request.PhysicalApplicationPath
        Dim strLangFile As String = "Language01.xml"
        Dim iLangTextID As Integer = 213

        Dim intLangDefRowID As Integer
        ' Repeats the Page_Load default so this method still works if it is called first.
        If Session("LangID") Is Nothing Then
            Session("LangID") = 1
        End If

        dtLangData = POSBackOfficeReport.BackOfficeReport.GetLanguageDataTable(strAppPath, strLangFile, CStr(iLangTextID), LanguageRecordType.LANGUAGE_DATA)

        intLangDefRowID = 6
        dtSaleReportLangData = getProp.GetLangData(intLangDefRowID, LanguageRecordType.LANGUAGE_DATA, -1, Request)
    End Sub

    ''' <summary>
    ''' Each caption is looked up by its numbered entry in dtLangData, with the English text passed
    ''' alongside. Entry 7 is shared by all three Select All checkboxes. Entry 1 is reused for the
    ''' report heading, and entry 4 names the All Shop item.
    ''' </summary>
    Private Sub SetTextInLabel()
        lblHeader.Text = BackOfficeReport.GetLanguageText(dtLangData, 1, strLangColumnName, "Sale by Product Qty.")
        cmdDisplayReport.Text = BackOfficeReport.GetLanguageText(dtLangData, 2, strLangColumnName, "Generate Report")
        cmdExportData.Text = BackOfficeReport.GetLanguageText(dtLangData, 3, strLangColumnName, "Export To Excel")
        lblSelectProductGroup.Text = BackOfficeReport.GetLanguageText(dtLangData, 5, strLangColumnName, "Select Group")
        chkSelAllProductGroup.Text = BackOfficeReport.GetLanguageText(dtLangData, 7, strLangColumnName, "Select All")
        lblSelectProductDept.Text = BackOfficeReport.GetLanguageText(dtLangData, 6, strLangColumnName, "Select Dept")
        chkSelAllProductDept.Text = BackOfficeReport.GetLanguageText(dtLangData, 7, strLangColumnName, "Select All")
        lblSelectProduct.Text = BackOfficeReport.GetLanguageText(dtLangData, 17, strLangColumnName, "Select Product")
        chkSelAllProduct.Text = BackOfficeReport.GetLanguageText(dtLangData, 7, strLangColumnName, "Select All")
    End Sub

    ''' <summary>
    ''' Lists the shops that the session StaffRole may access. An "All Shop" item with value 0 is
    ''' added only when there is more than one shop. Example: shops 5 and 9 give items 0, 5, 9, and
    ''' SelectedIndex 1 preselects shop 5 rather than All. With one shop, only that shop is listed,
    ''' at index 0. With no rows the combo stays empty and no groups are loaded.
    ''' </summary>
    Private Sub LoadShopIntoCombo()
        Dim dtShopData As DataTable
        Dim lstItem As ListItem
        Dim i As Integer

        cboShop.Items.Clear()
        dtShopData = getInfo.GetProductLevelAccess(-999, Session("StaffRole"), objCnn)
        If dtShopData.Rows.Count > 0 Then
            If dtShopData.Rows.Count > 1 Then
                lstItem = New ListItem
                lstItem.Text = BackOfficeReport.GetLanguageText(dtLangData, 4, strLangColumnName, "---- All Shop ----")
                lstItem.Value = 0
                cboShop.Items.Add(lstItem)
            End If

            For i = 0 To dtShopData.Rows.Count - 1
                lstItem = New ListItem
                lstItem.Text = dtShopData.Rows(i).Item("ProductLevelName")
                lstItem.Value = dtShopData.Rows(i).Item("ProductLevelID")
                cboShop.Items.Add(lstItem)
            Next

            If dtShopData.Rows.Count > 1 Then
                cboShop.SelectedIndex = 1
            Else
                cboShop.SelectedIndex = 0
            End If
            ' Setting SelectedIndex in code does not raise SelectedIndexChanged, so the groups for
            ' the preselected shop are loaded here explicitly.
            LoadProductGroupData()
        End If
    End Sub

    ''' <summary>
    ''' A shop change reloads the groups. That also empties the dept and product lists, unless the
    ''' previous group selection still matches.
    ''' </summary>
    Protected Sub cboShop_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboShop.SelectedIndexChanged
        LoadProductGroupData()
    End Sub

    ''' <summary>
    ''' Top of the group → dept → product cascade. It binds the groups of the chosen shop or shops,
    ''' clears the two lower levels, and then restores the earlier group selection from
    ''' SelProductGroupIDList.
    ''' </summary>
    Sub LoadProductGroupData()
        Dim dtData As DataTable
        Dim dtProductGroupData As New DataTable("ProductGroupData")
        dtProductGroupData.Columns.Add("ProductGroupName", GetType(String))
        dtProductGroupData.Columns.Add("ProductGroupID", GetType(Integer))

        Dim i, j, intMatchCount As Integer
        Dim drow As DataRow
        Dim strAryQuery() As String

        Dim strShopID As String
        ' Value 0 is the All Shop item, so the list is built from every other item starting at
        ' index 1. Example: items 0, 5, 9 give "5, 9". With a single shop there is no 0 item, and
        ' its own value is used.
        If cboShop.SelectedItem.Value = 0 Then
            'if select all product group level
            strShopID = ""
            For i = 1 To cboShop.Items.Count - 1
                strShopID = strShopID & cboShop.Items(i).Value & ", "
            Next
            If strShopID <> "" Then
                strShopID = Mid(strShopID, 1, Len(strShopID) - 2)
            End If
        Else
            strShopID = cboShop.SelectedItem.Value
        End If
        dtData = ReportShareSQL.ListProductGroupByGroupOfShop(objDB, objCnn, strShopID, bolDisplayDeletedProduct)
        For i = 0 To dtData.Rows.Count - 1
            drow = dtProductGroupData.NewRow
            ' Each checkbox shows "code:name" but carries only the numeric ID as its value. The
            ' cascade and the report use that value.
            drow("ProductGroupName") = dtData.Rows(i).Item("ProductGroupCode") & ":" & dtData.Rows(i).Item("ProductGroupName")
            drow("ProductGroupID") = dtData.Rows(i).Item("ProductGroupID")
            dtProductGroupData.Rows.Add(drow)
        Next i

        ' DataBind replaces every item, which drops whatever was checked before. That is why the
        ' selection is restored from the hidden list afterwards.
        chkbProductGroup.DataSource = dtProductGroupData
        chkbProductGroup.DataValueField = "ProductGroupID"
        chkbProductGroup.DataTextField = "ProductGroupName"
        chkbProductGroup.DataBind()
        chkSelAllProductGroup.Checked = False

        ' Dept and product lists are emptied here and refilled only through ShowProductDeptData,
        ' so they never show entries left over from another shop's groups.
        chkSelAllProductDept.Checked = False
        chkSelAllProduct.Checked = False
        chkbProductDept.Items.Clear()
        chkbProduct.Items.Clear()
        ' Splits the saved list on "," and trims each piece so it compares equal to an item value.
        ' Exit For stops at the first match for each ID, and IDs missing from the new list are
        ' ignored. Example: a saved "3, 7" against a shop that has only group 7 re-checks 7, sets
        ' intMatchCount to 1 and rebuilds the depts.
        If SelProductGroupIDList.Value <> "" Then
            strAryQuery = Split(SelProductGroupIDList.Value, ",")

            intMatchCount = 0

            For i = 0 To strAryQuery.Length - 1
                For j = 0 To chkbProductGroup.Items.Count - 1
                    If chkbProductGroup.Items(j).Value = Trim(strAryQuery(i)) Then
                        chkbProductGroup.Items(j).Selected = True
                        intMatchCount = intMatchCount + 1
                        Exit For
                    End If
                Next
            Next

            ' Depts are rebuilt only when at least one saved group is still present. Otherwise the
            ' lower levels stay empty.
            If intMatchCount > 0 Then
                ShowProductDeptData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets every group to match the Select All box, then rebuilds the depts for the new selection.
    ''' </summary>
    Sub chkSelAllProductGroup_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkSelAllProductGroup.CheckedChanged
        Dim i As Integer

        For i = 0 To chkbProductGroup.Items.Count - 1
            chkbProductGroup.Items(i).Selected = chkSelAllProductGroup.Checked
        Next
        ShowProductDeptData()
    End Sub

    Sub chkbProductGroup_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkbProductGroup.SelectedIndexChanged
        ShowProductDeptData()
    End Sub

    ''' <summary>
    ''' Rebuilds the product list from the checked depts and re-checks any product IDs saved in
    ''' SelProductIDList. It is the last level of the cascade, so it clears nothing further down.
    ''' </summary>
    Sub ShowProductData()
        Dim i, j As Integer
        Dim dtData As DataTable
        Dim dtProductData As New DataTable("ProductData")
        Dim drow As DataRow
        Dim intMatchCount As Integer
        Dim strAryQuery() As String

        Dim strProductDeptID As String

        strProductDeptID = ""
        For i = 0 To chkbProductDept.Items.Count - 1
            If chkbProductDept.Items(i).Selected = True Then
                strProductDeptID = strProductDeptID & chkbProductDept.Items(i).Value & ", "
            End If
        Next
        ' With no dept checked, "-1" is sent instead of an empty string, so the query always
        ' receives a non-empty ID list.
        If strProductDeptID = "" Then
            strProductDeptID = "-1"
        Else
            strProductDeptID = Mid(strProductDeptID, 1, Len(strProductDeptID) - 2)
        End If

        dtProductData.Columns.Add("ProductName", GetType(String))
        dtProductData.Columns.Add("ProductID", GetType(Integer))

        dtData = ReportShareSQL.ListProductByProductDept(objDB, objCnn, strProductDeptID, bolDisplayDeletedProduct)
        For i = 0 To dtData.Rows.Count - 1
            drow = dtProductData.NewRow
            drow("ProductName") = dtData.Rows(i).Item("ProductCode") & ":" & dtData.Rows(i).Item("ProductName")
            drow("ProductID") = dtData.Rows(i).Item("ProductID")
            dtProductData.Rows.Add(drow)
        Next i

        chkbProduct.DataSource = dtProductData
        chkbProduct.DataValueField = "ProductID"
        chkbProduct.DataTextField = "ProductName"
        chkbProduct.DataBind()
        chkSelAllProduct.Checked = False

        ' Restores the product selection with the same trim-and-match loop as the other levels. A
        ' saved product that is not under the checked depts stays unchecked.
        If SelProductIDList.Value <> "" Then
            strAryQuery = Split(SelProductIDList.Value, ",")

            intMatchCount = 0

            For i = 0 To strAryQuery.Length - 1
                For j = 0 To chkbProduct.Items.Count - 1
                    If chkbProduct.Items(j).Value = Trim(strAryQuery(i)) Then
                        chkbProduct.Items(j).Selected = True
                        intMatchCount = intMatchCount + 1
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Middle level of the cascade. It rebuilds depts from the checked groups ("-1" when none),
    ''' resets the product list and its Select All, then restores saved depts. The product list is
    ''' rebuilt only if at least one saved dept matched.
    ''' </summary>
    Sub ShowProductDeptData()
        Dim i, j As Integer
        Dim dtData As DataTable
        Dim dtProductDeptData As New DataTable("ProductDeptData")
        Dim drow As DataRow
        Dim strAryQuery() As String
        Dim intMatchCount As Integer

        Dim strProductGroupID As String
        strProductGroupID = ""
        For i = 0 To chkbProductGroup.Items.Count - 1
            If chkbProductGroup.Items(i).Selected = True Then
                strProductGroupID = strProductGroupID & chkbProductGroup.Items(i).Value & ", "
            End If
        Next
        If strProductGroupID = "" Then
            strProductGroupID = "-1"
        Else
            strProductGroupID = Mid(strProductGroupID, 1, Len(strProductGroupID) - 2)
        End If

        dtProductDeptData.Columns.Add("ProductDeptName", GetType(String))
        dtProductDeptData.Columns.Add("ProductDeptID", GetType(Integer))

        dtData = ReportShareSQL.ListProductDeptByProductGroup(objDB, objCnn, strProductGroupID, bolDisplayDeletedProduct)
        For i = 0 To dtData.Rows.Count - 1
            drow = dtProductDeptData.NewRow
            drow("ProductDeptName") = dtData.Rows(i).Item("ProductDeptCode") & ":" & dtData.Rows(i).Item("ProductDeptName")
            drow("ProductDeptID") = dtData.Rows(i).Item("ProductDeptID")
            dtProductDeptData.Rows.Add(drow)
        Next i

        chkbProductDept.DataSource = dtProductDeptData
        chkbProductDept.DataValueField = "ProductDeptID"
        chkbProductDept.DataTextField = "ProductDeptName"
        chkbProductDept.DataBind()
        chkSelAllProductDept.Checked = False
        chkSelAllProduct.Checked = False
        chkbProduct.Items.Clear()
        If SelProductDeptIDList.Value <> "" Then
            strAryQuery = Split(SelProductDeptIDList.Value, ",")

            intMatchCount = 0

            For i = 0 To strAryQuery.Length - 1
                For j = 0 To chkbProductDept.Items.Count - 1
                    If chkbProductDept.Items(j).Value = Trim(strAryQuery(i)) Then
                        chkbProductDept.Items(j).Selected = True
                        intMatchCount = intMatchCount + 1
                        Exit For
                    End If
                Next
            Next

            If intMatchCount > 0 Then
                ShowProductData()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies the dept Select All to every dept, then rebuilds products for the new dept
    ''' selection.
    ''' </summary>
    Sub CheckAllProductDept(ByVal sender As Object, ByVal e As EventArgs) Handles chkSelAllProductDept.CheckedChanged
        Dim i As Integer

        For i = 0 To chkbProductDept.Items.Count - 1
            chkbProductDept.Items(i).Selected = chkSelAllProductDept.Checked
        Next
        ShowProductData()
    End Sub

    Protected Sub chkbProductDept_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkbProductDept.SelectedIndexChanged
        ShowProductData()
    End Sub

    ''' <summary>
    ''' Products are the last level, so checking or unchecking all of them only changes their
    ''' selection and triggers no reload.
    ''' </summary>
    Protected Sub chkSelAllProduct_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSelAllProduct.CheckedChanged
        Dim i As Integer

        For i = 0 To chkbProduct.Items.Count - 1
            chkbProduct.Items(i).Selected = chkSelAllProduct.Checked
        Next
    End Sub

    ''' <summary>
    ''' Generates the report. It resolves the shop list, re-reads the three checkbox selections into
    ''' the hidden lists, works out the month/year period, calls SaleByProductQty_MonthYear, and
    ''' stores the combined HTML in Session("ReportResult") for export.
    ''' </summary>
    Protected Sub cmdDisplayReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDisplayReport.Click
        Dim g As Integer
        Dim strShopID As String = ""
        Dim strShopName As String = ""
        Dim bolByMonth As Boolean

        ' Cleared first, so a run that fails or is rejected leaves nothing from an earlier run for
        ' the export.
        Session("ReportResult") = ""

        'check all product condition
        Dim intYear As Integer
        Dim intMonth As Integer
        Dim dtmBuyDateFrom, dtmBuyDateTo As Date

        Try

            ' The same shop-list rule as LoadProductGroupData. A shop name is captured only for a
            ' single shop; it is HTML-encoded, and its trailing ", " is cut off when the heading
            ' is built.
            If cboShop.SelectedItem.Value = 0 Then
                'if select all product group level
                strShopID = ""
                For g = 1 To cboShop.Items.Count - 1
                    strShopID = strShopID & cboShop.Items(g).Value & ", "
                Next
                If strShopID <> "" Then
                    strShopID = Mid(strShopID, 1, Len(strShopID) - 2)
                End If
            Else
                strShopID = cboShop.SelectedItem.Value
                strShopName = Server.HtmlEncode(cboShop.SelectedItem.Text) & ", "
            End If

            SelProductGroupIDList.Value = ""
            For g = 0 To chkbProductGroup.Items.Count - 1
                If chkbProductGroup.Items(g).Selected = True Then
                    SelProductGroupIDList.Value = SelProductGroupIDList.Value & chkbProductGroup.Items(g).Value & ", "
                End If
            Next
            If SelProductGroupIDList.Value <> "" Then
                SelProductGroupIDList.Value = Mid(SelProductGroupIDList.Value, 1, Len(SelProductGroupIDList.Value) - 2)
            End If

            SelProductDeptIDList.Value = ""
            For g = 0 To chkbProductDept.Items.Count - 1
                If chkbProductDept.Items(g).Selected = True Then
                    SelProductDeptIDList.Value = SelProductDeptIDList.Value & chkbProductDept.Items(g).Value & ", "
                End If
            Next
            If SelProductDeptIDList.Value <> "" Then
                SelProductDeptIDList.Value = Mid(SelProductDeptIDList.Value, 1, Len(SelProductDeptIDList.Value) - 2)
            End If

            SelProductIDList.Value = ""
            For g = 0 To chkbProduct.Items.Count - 1
                If chkbProduct.Items(g).Selected = True Then
                    SelProductIDList.Value = SelProductIDList.Value & chkbProduct.Items(g).Value & ", "
                End If
            Next
            If SelProductIDList.Value <> "" Then
                SelProductIDList.Value = Mid(SelProductIDList.Value, 1, Len(SelProductIDList.Value) - 2)
            End If

            ' A selection at any one level is enough. For example, groups checked with no depts or
            ' products still produce a report, and the empty lists are passed on as empty strings.
            If SelProductGroupIDList.Value = "" And SelProductDeptIDList.Value = "" And SelProductIDList.Value = "" Then
                errorMsg.InnerHtml = "Please select product to view report."
                ResultData.InnerHtml = ""
                dvPrint.Visible = False
            Else
                errorMsg.InnerHtml = ""
                dvPrint.Visible = True
                Dim strCriteria As String = BackOfficeReport.GetLanguageText(dtLangData, 1, strLangColumnName, "Sale By Product Qty") & " "
                If cboShop.SelectedItem.Value = 0 Then
                    strCriteria = strCriteria & BackOfficeReport.GetLanguageText(dtSaleReportLangData, 70, strLangColumnName, "All Shop")
                ElseIf strShopName <> "" Then
                    strCriteria = strCriteria & Mid(strShopName, 1, Len(strShopName) - 2)
                End If

                ' When both query string dates are present they replace the combos. The month
                ' comes from the start date only in monthly mode; otherwise it is 1. The end date
                ' is used only in the heading text.
                If Not Request.QueryString("fromDate") Is Nothing And Not Request.QueryString("todate") Is Nothing Then
                    dtmBuyDateFrom = CDate(Request.QueryString("fromdate"))
                    dtmBuyDateTo = CDate(Request.QueryString("toDate"))
                    intMonth = If(optMonthly.Checked, dtmBuyDateFrom.Month, 1)
                    intYear = dtmBuyDateFrom.Year

                    strCriteria = strCriteria & "(" & dtmBuyDateFrom.ToString("dd MMMM yyyy", displayInvc) & "-" & dtmBuyDateTo.ToString("dd MMMM yyyy", displayInvc) & ")"
                Else
                    ' If neither option is checked, the period stays unset: intMonth and intYear
                    ' remain 0 and the heading gets no date part.
                    If optMonthly.Checked = True Then
                        Try
                            ' New Date throws when the selected values cannot form a date, for
                            ' example an empty selection. The handler focuses the combo, shows a
                            ' message and leaves before any report is built.
                            dtmBuyDateFrom = New Date(cboMonthlyYear.SelectedValue, cboMonthlyMonth.SelectedValue, 1)
                        Catch ex As Exception
                            cboMonthlyMonth.Focus()
                            errorMsg.InnerHtml = "Invalid Select Date"
                            Exit Sub
                        End Try
                        dtmBuyDateTo = dtmBuyDateFrom.AddMonths(1)
                        strCriteria = strCriteria & "(" & dtmBuyDateFrom.ToString("MMMM yyyy", displayInvc) & ")"
                        intMonth = cboMonthlyMonth.SelectedValue
                        intYear = cboMonthlyYear.SelectedValue
                    ElseIf optYearLy.Checked = True Then
                        Try
                            dtmBuyDateFrom = New Date(cboYearlyYear.SelectedValue, 1, 1)
                        Catch ex As Exception
                            cboYearlyYear.Focus()
                            errorMsg.InnerHtml = "Invalid Select Date"
                            Exit Sub
                        End Try
                        dtmBuyDateTo = dtmBuyDateFrom.AddYears(1)
                        strCriteria = strCriteria & "(" & dtmBuyDateFrom.ToString("yyyy", displayInvc) & ")"
                        intMonth = 1
                        intYear = cboYearlyYear.SelectedValue
                    End If

                End If
                HeaderResult.InnerHtml = strCriteria
                Dim strAppPath As String = Util.GetLangPath(Request.PhysicalApplicationPath)

                Dim objRpt As New BackOfficeReport

                ' Tells the report whether intMonth is meant to be used. In yearly mode the month
                ' is passed as 1 with bolByMonth False.
                If optMonthly.Checked = True Then
                    bolByMonth = True
                Else
                    bolByMonth = False
                End If

                ' The report receives only the month, the year and the flag, not the from/to
                ' dates. Those dates above only validate the choice and build the heading.
                ResultData.InnerHtml = objRpt.SaleByProductQty_MonthYear(objCnn, GrayBGColor(), _
                 AdminBGColor(), Session("LangID"), intMonth, intYear, strShopID, SelProductGroupIDList.Value, SelProductDeptIDList.Value, SelProductIDList.Value, bolByMonth, strAppPath)

                ' The creation caption reads dtLangDefault row 2 from the column "lang" plus the
                ' session LangID, for example "lang1". It is followed by the server's current
                ' time, formatted in the display culture.
                Dim strLangName As String = "lang" & Session("LangID").ToString
                Dim ReportCreateDate As DateTime = POSUtilSQL.GetServerCurrentDateTime(objDB, objCnn)
                CreateReportDate.InnerHtml = dtLangDefault.Rows(2).Item(strLangName) & " " & ReportCreateDate.ToString(FormatObject.FullDateTimeFormat, displayInvc)

                ' Wraps the heading, creation date and result in one table. cmdExportData_Click
                ' later sends this HTML as the Excel download.
                Session("ReportResult") = "<table><tr><td align=""center"">" & HeaderResult.InnerHtml & _
                        "</td></tr><tr><td align=""right"">" & CreateReportDate.InnerHtml & _
                        "</td></tr><tr><td>" & ResultData.InnerHtml & "</td></tr></table>"

                dvPrint.Visible = True

            End If
        Catch ex As Exception
            ' Only the encoded message is shown here, unlike the full exception text that
            ' Page_Load displays.
            errorMsg.InnerHtml = Server.HtmlEncode(ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Exports the last generated report stored in Session("ReportResult") as an .xls download. It
    ''' does not rerun the report, so nothing is exported until cmdDisplayReport_Click has
    ''' succeeded.
    ''' </summary>
    Protected Sub cmdExportData_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdExportData.Click
        Dim filename As String
        Dim stylesheet As String
        Dim ExportCharSet As String

        ' The timestamp uses yyyyMMdd_HHmmss with the invariant culture, so the digits stay
        ' Western whatever the display language.
        filename = "SaleByProductQty" & System.DateTime.Now.ToString("yyyyMMdd_HHmmss", invc) & ".xls"
        ' Takes the physical folder of this page, uppercases it, removes "REPORTS" and appends the
        ' stylesheet path. Example: "X:\APP\REPORTS" becomes "X:\APP\" followed by
        ' "StyleSheet\admin.css".
        stylesheet = Replace(UCase(Path.GetDirectoryName(Request.ServerVariables("PATH_TRANSLATED"))), UCase("Reports"), "") & "StyleSheet\admin.css"

        ExportCharSet = GetExportCharSetWhenExportToExcel()
        Util.ExportData(Session("ReportResult"), filename, stylesheet, ExportCharSet, -1)
    End Sub
End Class
