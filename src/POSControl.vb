Imports System.Configuration
Imports System.IO
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Function EstablishConnection() As MySqlConnection
            ' The connection comes back open, and the caller owns it and must close it.
            Dim objCnn As New MySqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
            objCnn.Open()
            Return objCnn
        End Function

        ' Runs strSQL on objCnn, its values bound in order to @p0, @p1, ...
        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim objCmd As New MySqlCommand(strSQL, objCnn)
            Dim dtData As New DataTable
            ' Values bind by position, the first to @p0, so their order must match the
            ' placeholders. A query may reuse one placeholder, as the access query does with @p1.
            For i As Integer = 0 To values.Length - 1
                objCmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim objAdapter As New MySqlDataAdapter(objCmd)
            ' Fill opens a closed connection for the call and then closes it again. An open one is
            ' left open.
            objAdapter.Fill(dtData)
            Return dtData
        End Function
    End Class

    Public Class FormatClass
        Public ReadOnly Property FullDateTimeFormat() As String
            Get
                ' MMMM writes the month name in whichever culture the date is formatted with.
                Return "dd MMMM yyyy HH:mm:ss"
            End Get
        End Property
    End Class

    Public Class UtilityFunction
        ' The folder that holds the language data (Language01.xml): the web root
        Public Function GetLangPath(ByVal strAppPath As String) As String
            Return strAppPath
        End Function

        Public Sub ExportData(ByVal strHtml As String, ByVal strFileName As String, ByVal strStyleSheet As String, _
            ByVal strCharSet As String, ByVal intOption As Integer)
            Dim objResponse As HttpResponse = HttpContext.Current.Response
            Dim strStyle As String = ""
            ' The stylesheet is optional, and a missing file simply leaves out the style block.
            If File.Exists(strStyleSheet) Then
                strStyle = "<style>" & File.ReadAllText(strStyleSheet) & "</style>"
            End If
            ' Clear drops whatever was already buffered, so only the export document is sent.
            objResponse.Clear()
            objResponse.ContentType = "application/vnd.ms-excel"
            objResponse.Charset = strCharSet
            ' GetEncoding throws on an unknown charset name. The meta tag below repeats the
            ' charset so the spreadsheet reads the bytes the same way.
            objResponse.ContentEncoding = Text.Encoding.GetEncoding(strCharSet)
            objResponse.AddHeader("Content-Disposition", "attachment; filename=" & strFileName)
            objResponse.Write("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=" & strCharSet & """>" & _
                strStyle & "</head><body>" & strHtml & "</body></html>")
            ' End stops the request here, so no page markup such as view state follows the export.
            objResponse.End()
        End Sub
    End Class
End Namespace
