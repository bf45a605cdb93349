''' <summary>
''' Maps each script request to a numeric product id for SQLScriptDAL.GetSQLScripts, using 0 through
''' 6 for the create, upgrade and sample scripts the wrapper names describe. Only the two upgrade
''' methods forward a version string, defaulting to "N/A"; the others rely on the DAL's own "N/A"
''' default. Each method returns the DAL's script text, or Nothing when the DAL's request fails.
''' </summary>
Public Class SQLScript

    Private cls As New SQLScriptDAL

    Public Function GetScriptToCreateMWFMData(ByVal CompanyID As Integer) As String
        Return cls.GetSQLScripts(CompanyID, 0)
    End Function

    Public Function GetScriptToUpgradeMWFMData(ByVal CompanyID As Integer, Optional ByVal sversion As String = "N/A") As String
        Return cls.GetSQLScripts(CompanyID, 1, sversion)
    End Function

    Public Function GetScriptToUpgradeMWFMSys(ByVal CompanyID As Integer, Optional ByVal sversion As String = "N/A") As String
        Return cls.GetSQLScripts(CompanyID, 2, sversion)
    End Function

    Public Function GetScriptToCreateMWFMSysdb(ByVal CompanyID As Integer) As String
        Return cls.GetSQLScripts(CompanyID, 3)
    End Function

    Public Function GetScriptToCreateAttachmentdb(ByVal CompanyID As Integer) As String
        Return cls.GetSQLScripts(CompanyID, 4)
    End Function

    Public Function GetScriptToCreateSampleMWFMData(ByVal CompanyID As Integer) As String
        Return cls.GetSQLScripts(CompanyID, 5)
    End Function

    Public Function GetScriptToCreateSampleMWFMAttachment(ByVal CompanyID As Integer) As String
        Return cls.GetSQLScripts(CompanyID, 6)
    End Function

End Class
