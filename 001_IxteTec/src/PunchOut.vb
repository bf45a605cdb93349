''' <summary>
''' Hands each cXML data request unchanged to a PunchOutDAL instance, which makes the web call and
''' returns a table or Nothing.
''' </summary>
Public Class PunchOut

    Private cls As New PunchOutDAL

    Public Function GetcXMLData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal UserEmail As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetcXMLData(CompanyID, NPSNumber, MxDbName, UserEmail, pHost)
    End Function

End Class
