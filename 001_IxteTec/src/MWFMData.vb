' Gives named operations for the timesheet and inventory endpoints of `MWFMDataDAL`. Each maps to
' a task name and, for inventory lookups, to a fixed or caller-given search code and search type.
' Host is required on every call, and the data layer reads the scheme from its prefix. Reads
' return the DAL's `DataTable`. The two posts convert the DAL's Boolean result to a String, so
' callers receive "True" or "False".
Imports System
Imports System.XML
Imports System.Net.Http
Imports System.Data
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class MWFMData

    Private cls As MWFMDataDAL = New MWFMDataDAL

    Public Function TSH_GetClockUsers(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal Host As String) As DataTable
        ' This reads from the timesheet section with task GetTCUsers.
        Return cls.TSGetData(CompanyID, NPSNumber, MxDbName, "GetTCUsers", Host)
    End Function

    Public Function TSH_PostClockData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal dt As DataTable, ByVal Host As String) As String
        ' dt is sent as the JSON body to PostClockData. The Boolean outcome becomes the text
        ' "True" or "False".
        Return cls.TSPostData(CompanyID, NPSNumber, MxDbName, "PostClockData", dt, Host)
    End Function

    Public Function BCA_GetInventoryItemInfo(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal Host As String, ByVal ItemNo As String) As DataTable
        'searchcode = BarcodeNo, stype = I (InvChart), L (Location), A (Asset) 
        Return cls.BCAGetData(CompanyID, NPSNumber, MxDbName, "ItemInfo", Host, ItemNo, "N/A")
    End Function

    Public Function BCA_GetRecPickInfo(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal Host As String, ByVal BadgeID As String, ByVal sType As String) As DataTable
        'searchcode = BarcodeNo, stype = I (InvChart), L (Location), A (Asset) 
        Return cls.BCAGetData(CompanyID, NPSNumber, MxDbName, "RecPickInfo", Host, BadgeID, sType)
    End Function

    Public Function BCA_GetDefaultInvLocation(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal Host As String) As DataTable
        'searchcode = BarcodeNo, stype = I (InvChart), L (Location), A (Asset) 
        Return cls.BCAGetData(CompanyID, NPSNumber, MxDbName, "ValidateItem", Host, "N/A", "L")
    End Function

    Public Function BCA_GetListOfAssetLocations(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal Host As String) As DataTable
        'searchcode = BarcodeNo, stype = I (InvChart), L (Location), A (Asset) 
        Return cls.BCAGetData(CompanyID, NPSNumber, MxDbName, "ValidateItem", Host, "N/A", "AL")
    End Function

    Public Function BCA_GetListOfAssetUsers(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal Host As String) As DataTable
        'searchcode = BarcodeNo, stype = I (InvChart), L (Location), A (Asset) 
        Return cls.BCAGetData(CompanyID, NPSNumber, MxDbName, "ValidateItem", Host, "N/A", "AU")
    End Function

    Public Function BCA_GetListOfAssetConditions(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal Host As String) As DataTable
        'searchcode = BarcodeNo, stype = I (InvChart), L (Location), A (Asset) 
        Return cls.BCAGetData(CompanyID, NPSNumber, MxDbName, "ValidateItem", Host, "N/A", "AC")
    End Function

    Public Function BCA_ValidateBarcodeNo(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal Host As String, ByVal BarcodeNo As String) As DataTable
        'searchcode = BarcodeNo, stype = I (InvChart), L (Location), A (Asset) 
        Return cls.BCAGetData(CompanyID, NPSNumber, MxDbName, "ValidateItem", Host, BarcodeNo, "I")
    End Function

    Public Function BCA_ValidateAssetNo(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal Host As String, ByVal AssetNo As String) As DataTable
        'searchcode = BarcodeNo, stype = I (InvChart), L (Location), A (Asset) 
        Return cls.BCAGetData(CompanyID, NPSNumber, MxDbName, "ValidateItem", Host, AssetNo, "A")
    End Function

    Public Function BCA_PostBarcodeAppTransactions(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal dt As DataTable, ByVal Host As String) As String
        ' The transactions in dt go to PostBarcodeTrans as a JSON body. The Boolean outcome
        ' reaches the caller as "True" or "False".
        Return cls.BCAPostData(CompanyID, NPSNumber, MxDbName, "PostBarcodeTrans", dt, Host)
    End Function

End Class
