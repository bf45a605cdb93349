' A thin front for `MCMSDAL`'s crm endpoints. Five reads each send a fixed task name to `GetData`
' and return its `DataTable`, and one write sends a single field update through `PostData`. One
' `MCMSDAL` instance, held in cls, serves all calls.
Imports System
Imports System.XML
Imports System.Net.Http
Imports System.Data
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class MCMS

    Private cls As MCMSDAL = New MCMSDAL

    Public Function GetCompanyInfo(ByVal CompanyID As Integer, ByVal NPSNumber As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, "CompanyInfo", pHost)
    End Function
    Public Function GetAllCompanyInfo(ByVal CompanyID As Integer, ByVal NPSNumber As String, Optional ByVal pHost As String = "") As DataTable
        ' The task sent is GetAllCustomerInfo, not the method's own name.
        Return cls.GetData(CompanyID, NPSNumber, "GetAllCustomerInfo", pHost)
    End Function
    Public Function GetDeviceList(ByVal CompanyID As Integer, ByVal NPSNumber As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, "DeviceList", pHost)
    End Function
    Public Function GetActivationCode(ByVal CompanyID As Integer, ByVal NPSNumber As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, "ActivationCode", pHost)
    End Function
    Public Function GetNewActivationCode(ByVal CompanyID As Integer, ByVal NPSNumber As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, "NewActivationCode", pHost)
    End Function
    Public Function PostDateUpgraded(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal dtmDate As String, Optional ByVal pHost As String = "") As Boolean
        ' Field id 32 is fixed here. dtmDate is passed through as a string, so the date format is
        ' whatever the caller supplies.
        Return cls.PostData(CompanyID, NPSNumber, 32, dtmDate, pHost)
    End Function

End Class
