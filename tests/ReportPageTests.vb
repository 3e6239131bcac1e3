Imports System.Text.RegularExpressions
Imports Xunit

' Drives the running site over HTTP, on the rows of tests/data.sql.
Public Class ReportPageTests
    <Fact>
    Public Sub OpenPage_ShowsTextsMonthsShopsOfTheRoleAndTheFirstShopsGroups()
        ' The page opens with no query string, so it shows its monthly and shop defaults.
        Dim html = New ReportPage().Html
        Assert.Contains(">Sale by Product Qty</span>", html)
        Assert.Contains("value=""Generate Report""", html)
        ' The page falls back to its built-in text when the language file has no such entry.
        Assert.Contains(">Select Product</span>", html)   ' text 17 is missing: the code's default
        Dim months = Regex.Match(html, "<select name=""cboMonthlyMonth"".*?</select>", RegexOptions.Singleline).Value
        ' The month combo lists exactly twelve months.
        Assert.Equal(12, Regex.Matches(months, "<option").Count)
        Assert.Contains(">March</option>", html)
        Assert.Contains("<option value=""0"">---- All Shop ----</option>", html)
        Assert.Contains("<option selected=""selected"" value=""1"">Shop A</option>", html)
        Assert.Contains(">Shop B</option>", html)
        ' The list holds only the shops granted to the role.
        Assert.DoesNotContain("Shop C", html)
        Assert.Contains(">G1:Drinks</label>", html)
        Assert.Contains(">G2:Food</label>", html)
        Assert.DoesNotContain("Old Drinks", html)
    End Sub

    <Fact>
    Public Sub NarrowProducts_GroupsListTheirDeptsAndDeptsTheirProducts()
        Dim page As New ReportPage()
        ' Tick returns the box's name, which becomes __EVENTTARGET, as an auto-postback check box
        ' would send.
        page.Post(page.Tick("G1:Drinks"))
        Assert.Contains(">D1:Coffee</label>", page.Html)
        Assert.Contains(">D2:Tea</label>", page.Html)
        Assert.DoesNotContain("Old Coffee", page.Html)
        Assert.DoesNotContain("Bakery", page.Html)
        page.Post(page.Tick("D1:Coffee"))
        Assert.Contains(">P1:Latte</label>", page.Html)
        Assert.Contains(">P2:Mocha</label>", page.Html)
        Assert.DoesNotContain("Old Latte", page.Html)
        Assert.DoesNotContain("Green Tea", page.Html)
        page.Post(page.Tick("chkSelAllProduct"))
        ' Select-all ticks every listed product, here both boxes of D1.
        Assert.Equal({"chkbProduct$0", "chkbProduct$1"}, page.Fields.Keys.Where(Function(k) k.StartsWith("chkbProduct$")))
    End Sub

    <Fact>
    Public Sub NarrowProducts_SelectAllGroupsAndDeptsListTheirChildren()
        Dim page As New ReportPage()
        page.Post(page.Tick("chkSelAllProductGroup"))
        Assert.Contains(">D4:Bakery</label>", page.Html)
        page.Post(page.Tick("chkSelAllProductDept"))
        Assert.Contains(">P4:Green Tea</label>", page.Html)
        Assert.Contains(">P5:Bread</label>", page.Html)
    End Sub

    <Fact>
    Public Sub ShopChoice_ListsTheGroupsOfThoseShopsOnce()
        Dim page As New ReportPage()
        ' Posting cboShop as the target replays the combo's auto postback with the new value.
        page.Post("cboShop", "cboShop=2")
        Assert.Contains(">G1:Drinks</label>", page.Html)
        Assert.DoesNotContain("G2:Food", page.Html)
        page.Post("cboShop", "cboShop=0")
        ' G1 belongs to both shops, yet DISTINCT lists it once.
        Assert.Single(Regex.Matches(page.Html, ">G1:Drinks</label>"))
        Assert.Contains(">G2:Food</label>", page.Html)
        Assert.DoesNotContain("Toys", page.Html)
    End Sub

    ' Ticks each box in turn through its postback, then generates the report with these field changes.
    Private Shared Function Generate(boxes() As String, ParamArray changes() As String) As ReportPage
        Return Generate(New ReportPage(), boxes, changes)
    End Function

    ''' <summary>
    ''' Each box is ticked through its own postback, so the lists below it refill before the next
    ''' tick.
    ''' </summary>
    Private Shared Function Generate(page As ReportPage, boxes() As String, ParamArray changes() As String) As ReportPage
        For Each box In boxes
            page.Post(page.Tick(box))
        Next
        ' The empty target and the button's name=value pair are what a submit button posts.
        Return page.Post("", changes.Append("cmdDisplayReport=Generate Report").ToArray())
    End Function

    <Fact>
    Public Sub MonthlyReport_SumsTheTickedProductPerDayInTheChosenShops()
        Dim page = Generate({"G1:Drinks", "D1:Coffee", "P1:Latte"}, "cboShop=0", "cboMonthlyMonth=3", "cboMonthlyYear=2025")
        Assert.Contains(">Sale by Product Qty All Shops(March 2025)</div>", page.Html)
        Assert.Matches("<div id=""CreateReportDate"">Report Date: \d\d \w+ \d{4} \d\d:\d\d:\d\d</div>", page.Html)
        Dim latte = page.ReportRow("P1")
        ' The 32 cells are March's 31 days plus the total.
        Assert.Equal(32, latte.Length)
        ' Index 4 is day 5 and index 19 is day 20, and the total at index 31 is 3 + 4 = 7.
        Assert.Equal({"3", "4", "7"}, {latte(4), latte(19), latte(31)})
        ' Of 32 cells, the two days with sales and the total are non-zero, which leaves 29.
        Assert.Equal(29, latte.Count(Function(c) c = "0"))
        ' An unticked product gets no row when a product is ticked.
        Assert.Null(page.ReportRow("P2"))
    End Sub

    <Fact>
    Public Sub YearlyReport_SumsTheTickedProductPerMonthInTheSelectedShop()
        Dim page = Generate({"G1:Drinks", "D1:Coffee", "P1:Latte"}, "ReportType=optYearLy", "cboYearlyYear=2025")
        Assert.Contains(">Sale by Product Qty Shop A(2025)</div>", page.Html)
        ' Twelve month cells plus the total: 3 + 5 = 8.
        Assert.Equal({"0", "0", "3", "5", "0", "0", "0", "0", "0", "0", "0", "0", "8"}, page.ReportRow("P1"))
    End Sub

    <Fact>
    Public Sub Report_ForTheDatesOfTheQuery_SumsTheirMonthElseShowsTheDateError()
        ' The query's dates win over the April 2026 combo choice.
        Dim page = Generate(New ReportPage("?fromDate=2025-03-01&toDate=2025-03-31"), {"G1:Drinks", "D1:Coffee", "P1:Latte"},
            "cboMonthlyMonth=4", "cboMonthlyYear=2026")
        Assert.Contains(">Sale by Product Qty Shop A(01 March 2025-31 March 2025)</div>", page.Html)
        Assert.Equal(32, page.ReportRow("P1").Length)
        ' Day 5 holds the month's only sale, so the total equals it.
        Assert.Equal({"3", "3"}, {page.ReportRow("P1")(4), page.ReportRow("P1").Last()})
        ' 30 February is not a date, so the page shows the conversion message.
        page = Generate(New ReportPage("?fromDate=2025-02-30&toDate=2025-03-31"), {"G1:Drinks"})
        Assert.Contains(">Conversion from string &quot;2025-02-30&quot; to type &#39;Date&#39; is not valid.</div>", page.Html)
    End Sub

    <Fact>
    Public Sub Report_WithNothingTicked_AsksForProducts()
        Dim page = Generate({})
        Assert.Contains(">Please select product to view report.</div>", page.Html)
        Assert.DoesNotContain("<table border", page.Html)
    End Sub

    <Fact>
    Public Sub Report_CountsTickedProductsElseThoseOfTickedDeptsElseOfTickedGroups()
        Dim byGroup = Generate({"G1:Drinks"}, "cboMonthlyMonth=3", "cboMonthlyYear=2025")
        Assert.Equal({"P1", "P2", "P4"}, {"P1", "P2", "P3", "P4", "P5"}.Where(Function(c) byGroup.ReportRow(c) IsNot Nothing))
        ' QtyCells drops trailing zeros, so a total of 1.5 shows as "1.5".
        Assert.Equal("1.5", byGroup.ReportRow("P4").Last())
        Dim byDept = Generate({"G1:Drinks", "D1:Coffee"}, "cboMonthlyMonth=3", "cboMonthlyYear=2025")
        Assert.Equal({"P1", "P2"}, {"P1", "P2", "P3", "P4", "P5"}.Where(Function(c) byDept.ReportRow(c) IsNot Nothing))
    End Sub

    <Fact>
    Public Sub Export_DownloadsTheGeneratedReportAsAnExcelFile()
        ' The export posts back with the generated page's fields.
        Dim page = Generate({"G1:Drinks", "D1:Coffee", "P1:Latte"}, "cboMonthlyMonth=3", "cboMonthlyYear=2025").Post("cmdExportData")
        Assert.Equal("application/vnd.ms-excel", page.LastResponse.Content.Headers.ContentType.MediaType)
        ' This charset is the one ExportData sets on the response.
        Assert.Equal("utf-8", page.LastResponse.Content.Headers.ContentType.CharSet)
        ' The file name carries a digit stamp in the form 8 digits, underscore, 6 digits.
        Assert.Matches("^attachment; filename=SaleByProductQty\d{8}_\d{6}\.xls$", page.LastResponse.Content.Headers.ContentDisposition.ToString())
        Assert.Contains(">Sale by Product Qty Shop A(March 2025)</td>", page.Html)
        Assert.Equal("3", page.ReportRow("P1").Last())
        ' The response is ended after the export, so no page fields follow.
        Assert.DoesNotContain("__VIEWSTATE", page.Html)
    End Sub
End Class
