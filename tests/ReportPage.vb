Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' The report page as a browser holds it: its last HTML and the form fields it would post back, with its session cookie.
Public Class ReportPage
    Public Shared ReadOnly Url As String = If(Environment.GetEnvironmentVariable("REPORT_URL"),
        "http://127.0.0.1:8080/Reports/report_SaleByProductQtyMonthYear.aspx")
    Private ReadOnly client As New HttpClient()
    Public ReadOnly Fields As New Dictionary(Of String, String)
    Public Html As String
    Public LastResponse As HttpResponseMessage
    Private ReadOnly pageUrl As String

    ' Opens the page, with query the query string that another page links it with.
    Public Sub New(Optional query As String = "")
        pageUrl = Url & query
        Load(client.GetAsync(pageUrl).Result)
    End Sub

    ' Posts the form back as __doPostBack(target) would, with "name=value" changes; a value of Nothing leaves the field out.
    Public Function Post(target As String, ParamArray changes() As String) As ReportPage
        Fields("__EVENTTARGET") = target
        For Each change In changes
            Dim parts = change.Split("="c, 2)
            Fields(parts(0)) = parts(1)
        Next
        Load(client.PostAsync(pageUrl, New FormUrlEncodedContent(Fields)).Result)
        Return Me
    End Function

    ' Ticks (or unticks) the check box with this id or label, and returns its name, the target of its postback.
    Public Function Tick(idOrLabel As String, Optional ticked As Boolean = True) As String
        For Each box As Match In Regex.Matches(Html, "<input ([^>]*type=""checkbox""[^>]*)/><label for=""[^""]*"">([^<]*)</label>")
            Dim attrs = Attributes(box.Groups(1).Value)
            If attrs("id") = idOrLabel OrElse box.Groups(2).Value = idOrLabel Then
                If ticked Then Fields(attrs("name")) = If(attrs.GetValueOrDefault("value"), "on") Else Fields.Remove(attrs("name"))
                Return attrs("name")
            End If
        Next
        Throw New ArgumentException("no check box " & idOrLabel)
    End Function

    ' The cells after code and name of the report's row of productCode, Nothing where it has no row.
    Public Function ReportRow(productCode As String) As String()
        Dim row = Regex.Match(Html, "<tr bgcolor=""[^""]*""><td>" & productCode & "</td><td>[^<]*</td>(.*?)</tr>")
        If Not row.Success Then Return Nothing
        Return Regex.Matches(row.Groups(1).Value, "<td[^>]*>([^<]*)</td>").Select(Function(c) c.Groups(1).Value).ToArray()
    End Function

    Private Sub Load(response As HttpResponseMessage)
        LastResponse = response
        Html = response.Content.ReadAsStringAsync().Result
        Fields.Clear()
        For Each tag As Match In Regex.Matches(Html, "<input ([^>]*)>")
            Dim attrs = Attributes(tag.Groups(1).Value)
            Dim type = attrs("type")
            If type = "hidden" OrElse (type <> "submit" AndAlso attrs.ContainsKey("checked")) Then
                Fields(attrs("name")) = If(attrs.GetValueOrDefault("value"), If(type = "hidden", "", "on"))
            End If
        Next
        For Each list As Match In Regex.Matches(Html, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim chosen = Regex.Match(list.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not chosen.Success Then chosen = Regex.Match(list.Groups(2).Value, "<option value=""([^""]*)""")
            If chosen.Success Then Fields(list.Groups(1).Value) = WebUtility.HtmlDecode(chosen.Groups(1).Value)
        Next
    End Sub

    Private Shared Function Attributes(tag As String) As Dictionary(Of String, String)
        Return Regex.Matches(tag, "(\w+)=""([^""]*)""").ToDictionary(Function(a) a.Groups(1).Value,
            Function(a) WebUtility.HtmlDecode(a.Groups(2).Value))
    End Function
End Class
