Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSDBSQLFront
    Public Class POSUtilSQL
        Public Shared Function GetCultureStringFromLanguage(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal intLangID As Integer) As String
            ' A LangID without a row makes Rows(0) throw rather than fall back to a default.
            Return objDB.List("SELECT CultureString FROM Languages WHERE LangID = @p0", objCnn, intLangID).Rows(0)("CultureString")
        End Function

        Public Shared Function GetServerCurrentDateTime(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection) As DateTime
            ' The value comes from the database server's clock, not the web server's.
            Return objDB.List("SELECT NOW()", objCnn).Rows(0)(0)
        End Function
    End Class
End Namespace
