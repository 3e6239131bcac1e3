Imports System.Configuration
Imports System.Globalization
Imports System.Web.UI.WebControls

Namespace BackOfficeSettingSQL
    Public Module BackOfficeSettingWebUtil
        ' The 12 months, named in strCultureString, the current one selected
        Public Sub SetDisplayMonthCombo(ByVal cboMonth As DropDownList, ByVal dtLangDefault As DataTable, ByVal intLangID As Integer, _
            ByVal strCultureString As String)
            Dim displayInvc As New CultureInfo(strCultureString)
            cboMonth.Items.Clear()
            For i As Integer = 1 To 12
                ' The item value is the month number 1 to 12, so other code can read it as an
                ' integer.
                cboMonth.Items.Add(New ListItem(displayInvc.DateTimeFormat.GetMonthName(i), i))
            Next
            ' This matches because the values are month numbers.
            cboMonth.SelectedValue = Date.Today.Month
        End Sub

        ' The last ten years and this one, shown in strCultureString's calendar, this one selected
        Public Sub SetDisplayYearCombo(ByVal cboYear As DropDownList, ByVal dtLangDefault As DataTable, ByVal intLangID As Integer, _
            ByVal strCultureString As String)
            Dim displayInvc As New CultureInfo(strCultureString)
            cboYear.Items.Clear()
            ' Step -1 lists the newest year first, 11 items in all, e.g. 2025 down to 2015. The
            ' text follows the culture's calendar, while the value stays the Gregorian year. With
            ' nothing selected, the first item shows.
            For i As Integer = Date.Today.Year To Date.Today.Year - 10 Step -1
                cboYear.Items.Add(New ListItem(New Date(i, 1, 1).ToString("yyyy", displayInvc), i))
            Next
        End Sub

        Public Function GrayBGColor() As String
            Return "#D3D3D3"
        End Function

        Public Function AdminBGColor() As String
            Return "#F5F5F5"
        End Function

        Public Function GetExportCharSetWhenExportToExcel() As String
            ' This is Nothing when the setting is absent.
            Return ConfigurationManager.AppSettings("ExportCharSet")
        End Function
    End Module
End Namespace
