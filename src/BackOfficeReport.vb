Imports System.Globalization
Imports System.IO
Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports BackOfficeClass.Configuration
Imports POSDBSQLFront

Namespace POSBackOfficeReport
    ''' <summary>
    ''' Shared helpers read the language XML, and the report method renders its query result as one
    ''' HTML table: a header of periods, one row per product and a footer of totals.
    ''' </summary>
    Public Class BackOfficeReport
        ' The texts of strID and intRecordType in the language file strFileName of strPath, in the file's order
        Public Shared Function GetLanguageDataTable(ByVal strPath As String, ByVal strFileName As String, ByVal strID As String, _
            ByVal intRecordType As Integer) As DataTable
            Dim dsLang As New DataSet
            ' ReadXml parses the whole file on every call, and only the first table it yields is
            ' filtered.
            dsLang.ReadXml(Path.Combine(strPath, strFileName))
            ' The filter compares ID and Type as text, so intRecordType is quoted as well. ToTable
            ' copies the matching rows into a new table in file order.
            Return New DataView(dsLang.Tables(0), "ID = '" & strID & "' AND Type = '" & intRecordType & "'", "", _
                DataViewRowState.CurrentRows).ToTable
        End Function

        ' Text intTextID of dtLang in column strColumnName, or strDefault where it is missing
        Public Shared Function GetLanguageText(ByVal dtLang As DataTable, ByVal intTextID As Integer, ByVal strColumnName As String, _
            ByVal strDefault As String) As String
            ' TextID is compared as text. Where several rows share it, only the first is used.
            Dim foundRows() As DataRow = dtLang.Select("TextID = '" & intTextID & "'")
            ' The default also covers a language without its own column, e.g. intLangID 3 when the
            ' file has no lang3 column.
            If foundRows.Length = 0 OrElse Not dtLang.Columns.Contains(strColumnName) OrElse IsDBNull(foundRows(0)(strColumnName)) Then
                Return strDefault
            End If
            Return foundRows(0)(strColumnName)
        End Function

        ' The quantities sold of the chosen products in the shops strShopID, per day of the month or per month of the year
        Public Function SaleByProductQty_MonthYear(ByVal objCnn As MySqlConnection, ByVal strHeaderColor As String, _
            ByVal strRowColor As String, ByVal intLangID As Integer, ByVal intMonth As Integer, ByVal intYear As Integer, _
            ByVal strShopID As String, ByVal strProductGroupID As String, ByVal strProductDeptID As String, _
            ByVal strProductID As String, ByVal bolByMonth As Boolean, ByVal strLangPath As String) As String
            Dim objDB As New CDBUtil
            ' Record 213 holds this report's texts. The column lang<intLangID> picks the language,
            ' so intLangID 1 reads column lang1.
            Dim dtLang As DataTable = GetLanguageDataTable(strLangPath, "Language01.xml", "213", LanguageRecordType.LANGUAGE_DATA)
            Dim strLangName As String = "lang" & intLangID
            ' The culture found for the language names the month headers and formats every
            ' quantity cell.
            Dim displayInvc As New CultureInfo(POSUtilSQL.GetCultureStringFromLanguage(objDB, objCnn, intLangID))
            ' The window starts on day 1 of intMonth, and its end is exclusive. A month outside 1
            ' to 12 makes this constructor throw.
            Dim dtmFrom As New Date(intYear, intMonth, 1)
            Dim dtmTo As Date = dtmFrom.AddYears(1)
            Dim strPeriod As String = "MONTH"
            Dim intPeriodCount As Integer = 12
            If bolByMonth Then
                ' Monthly example: intMonth 2 and intYear 2024 give 1 Feb to 1 Mar and 29 day
                ' columns.
                dtmTo = dtmFrom.AddMonths(1)
                strPeriod = "DAY"
                intPeriodCount = Date.DaysInMonth(intYear, intMonth)
            End If

            ' The ticked products; where none is ticked, those of the ticked depts; else those of the ticked groups
            Dim strFilterColumn As String = "d.ProductGroupID"
            Dim strFilterID As String = strProductGroupID
            ' A non-empty product list wins over depts, and depts win over groups, so only the
            ' narrowest ticked level filters.
            If strProductID <> "" Then
                strFilterColumn = "p.ProductID"
                strFilterID = strProductID
            ElseIf strProductDeptID <> "" Then
                strFilterColumn = "p.ProductDeptID"
                strFilterID = strProductDeptID
            End If
            ' The shop and date conditions sit in the LEFT JOIN, so a product without sales still
            ' returns one row, with null Period and Qty. Spaces are removed because FIND_IN_SET
            ' matches exact items of a comma list, e.g. "1, 2" becomes "1,2". strPeriod is only
            ' ever "MONTH" or "DAY". The ORDER BY keeps each product's rows adjacent, which the
            ' grouping loop below needs.
            Dim dtData As DataTable = objDB.List("SELECT p.ProductID, p.ProductCode, p.ProductName, " & strPeriod & _
                "(s.SaleDateTime) AS Period, SUM(s.Qty) AS Qty FROM Products p " & _
                "INNER JOIN ProductDept d ON d.ProductDeptID = p.ProductDeptID " & _
                "LEFT JOIN Sales s ON s.ProductID = p.ProductID AND FIND_IN_SET(s.ShopID, @p0) " & _
                "AND s.SaleDateTime >= @p1 AND s.SaleDateTime < @p2 " & _
                "WHERE p.Deleted = 0 AND FIND_IN_SET(" & strFilterColumn & ", @p3) " & _
                "GROUP BY p.ProductID, p.ProductCode, p.ProductName, Period ORDER BY p.ProductCode, p.ProductID", _
                objCnn, Replace(strShopID, " ", ""), dtmFrom, dtmTo, Replace(strFilterID, " ", ""))

            Dim strTotal As String = GetLanguageText(dtLang, 10, strLangName, "Total")
            Dim sbReport As New StringBuilder("<table border=""1"" cellspacing=""0"" cellpadding=""2""><tr bgcolor=""" & _
                strHeaderColor & """><td>" & GetLanguageText(dtLang, 8, strLangName, "Code") & "</td><td>" & _
                GetLanguageText(dtLang, 9, strLangName, "Name") & "</td>")
            Dim i As Integer
            ' The header shows day numbers 1 to n for a month, or the culture's abbreviated month
            ' names for a year.
            For i = 1 To intPeriodCount
                sbReport.Append("<td align=""center"">" & If(bolByMonth, CStr(i), displayInvc.DateTimeFormat.GetAbbreviatedMonthName(i)) & "</td>")
            Next
            sbReport.Append("<td align=""center"">" & strTotal & "</td></tr>")

            ' Index 0 of each array holds its total
            Dim decPeriodTotal(intPeriodCount) As Decimal
            i = 0
            ' Each pass consumes one run of rows with the same ProductID. Only the inner loop
            ' advances i.
            Do While i < dtData.Rows.Count
                Dim drProduct As DataRow = dtData.Rows(i)
                Dim decQty(intPeriodCount) As Decimal
                Do While i < dtData.Rows.Count AndAlso dtData.Rows(i)("ProductID") = drProduct("ProductID")
                    ' A null Period marks a product with no sales, and it stays all zeros. DAY()
                    ' and MONTH() are 1-based and index the array directly: a sale on the 5th
                    ' lands in decQty(5), the fifth period cell. Plain assignment suffices because
                    ' GROUP BY yields one row per product and period.
                    If Not IsDBNull(dtData.Rows(i)("Period")) Then
                        decQty(dtData.Rows(i)("Period")) = dtData.Rows(i)("Qty")
                        decQty(0) += dtData.Rows(i)("Qty")
                    End If
                    i += 1
                Loop
                ' The loop runs from 0, so the product totals also add up into the grand total.
                For j As Integer = 0 To intPeriodCount
                    decPeriodTotal(j) += decQty(j)
                Next
                ' Code and name are HTML-encoded. Every product that passes the filter gets a row,
                ' even with all zeros.
                sbReport.Append("<tr bgcolor=""" & strRowColor & """><td>" & HttpUtility.HtmlEncode(drProduct("ProductCode")) & _
                    "</td><td>" & HttpUtility.HtmlEncode(drProduct("ProductName")) & "</td>" & QtyCells(decQty, displayInvc) & "</tr>")
            Loop
            ' The footer label spans the code and name columns.
            sbReport.Append("<tr bgcolor=""" & strHeaderColor & """><td colspan=""2"">" & strTotal & "</td>" & _
                QtyCells(decPeriodTotal, displayInvc) & "</tr></table>")
            Return sbReport.ToString
        End Function

        ' A cell for each period, then one for the total at index 0
        Private Shared Function QtyCells(ByVal decQty() As Decimal, ByVal displayInvc As CultureInfo) As String
            Dim strCells As String = ""
            For i As Integer = 1 To decQty.Length - 1
                ' "#,##0.##" groups thousands and shows up to two decimals without trailing zeros:
                ' 1.5 gives "1.5", 0 gives "0", and in en-US 1234.5 gives "1,234.5".
                strCells &= "<td align=""right"">" & decQty(i).ToString("#,##0.##", displayInvc) & "</td>"
            Next
            Return strCells & "<td align=""right"">" & decQty(0).ToString("#,##0.##", displayInvc) & "</td>"
        End Function
    End Class

    ''' <summary>
    ''' Queries that feed the cascading shop, group, dept and product lists.
    ''' </summary>
    Public Class ReportShareSQL
        Public Shared Function ListProductGroupByGroupOfShop(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, _
            ByVal strShopID As String, ByVal bolShowDeleted As Boolean) As DataTable
            ' A group linked to several of the listed shops appears once because of DISTINCT. @p1
            ' true also returns deleted rows.
            Return objDB.List("SELECT DISTINCT g.ProductGroupID, g.ProductGroupCode, g.ProductGroupName FROM ProductGroup g " & _
                "INNER JOIN ProductGroupShop s ON s.ProductGroupID = g.ProductGroupID " & _
                "WHERE FIND_IN_SET(s.ProductLevelID, @p0) AND (@p1 OR g.Deleted = 0) ORDER BY g.ProductGroupCode", _
                objCnn, Replace(strShopID, " ", ""), bolShowDeleted)
        End Function

        Public Shared Function ListProductDeptByProductGroup(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, _
            ByVal strProductGroupID As String, ByVal bolShowDeleted As Boolean) As DataTable
            ' Takes a comma list of group IDs, spaces removed, as in the report query.
            Return objDB.List("SELECT ProductDeptID, ProductDeptCode, ProductDeptName FROM ProductDept " & _
                "WHERE FIND_IN_SET(ProductGroupID, @p0) AND (@p1 OR Deleted = 0) ORDER BY ProductDeptCode", _
                objCnn, Replace(strProductGroupID, " ", ""), bolShowDeleted)
        End Function

        Public Shared Function ListProductByProductDept(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, _
            ByVal strProductDeptID As String, ByVal bolShowDeleted As Boolean) As DataTable
            ' Takes a comma list of dept IDs, spaces removed, as in the report query.
            Return objDB.List("SELECT ProductID, ProductCode, ProductName FROM Products " & _
                "WHERE FIND_IN_SET(ProductDeptID, @p0) AND (@p1 OR Deleted = 0) ORDER BY ProductCode", _
                objCnn, Replace(strProductDeptID, " ", ""), bolShowDeleted)
        End Function
    End Class
End Namespace
