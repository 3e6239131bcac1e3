Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSBackOfficeReport

Namespace BackOfficeClass.Configuration
    ' The type of a record of the language file (attribute Type of its texts)
    Public Enum LanguageRecordType
        LANGUAGE_DATA = 1
    End Enum

    Public Class CPreferences
        ' The texts of intID in the web root's language file, one row a text with its columns lang1, lang2, ...
        Public Function GetLangData(ByVal intID As Integer, ByVal recordType As LanguageRecordType, ByVal intOption As Integer, _
            ByVal objRequest As HttpRequest) As DataTable
            Return BackOfficeReport.GetLanguageDataTable(objRequest.PhysicalApplicationPath, "Language01.xml", CStr(intID), recordType)
        End Function
    End Class

    Public Class CCategory
        ' The shops (product levels) that intStaffRoleID may see; intProductLevelID -999 is all of them
        Public Function GetProductLevelAccess(ByVal intProductLevelID As Integer, ByVal intStaffRoleID As Integer, _
            ByVal objCnn As MySqlConnection) As DataTable
            Return New CDBUtil().List("SELECT s.ProductLevelID, s.ProductLevelName FROM ProductLevel s " & _
                "INNER JOIN StaffRoleAccess a ON a.ProductLevelID = s.ProductLevelID " & _
                "WHERE a.StaffRoleID = @p0 AND (@p1 = -999 OR s.ProductLevelID = @p1) ORDER BY s.ProductLevelID", _
                objCnn, intStaffRoleID, intProductLevelID)
        End Function
    End Class
End Namespace
