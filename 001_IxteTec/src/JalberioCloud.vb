' Exposes one method per iclock task. Each read passes its fixed task name to
' `JalberioCloudDAL.GetData`, and each write goes to `PostData` or `PostiClockCmd`. The company
' ID, NPS number, database name and optional host pass through unchanged. One `JalberioCloudDAL`
' instance, held in cls, serves every call. What each method returns is exactly what the data
' layer returned.
Imports System
Imports System.XML
Imports System.Net.Http
Imports System.Data
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Wrapper over JalberioCloudDAL for the iclock API, where each method fixes the TaskId sent in the
''' path. A non-empty pHost switches to plain HTTP on port 80 at that host. Reads return Nothing for
''' a failed call or an empty result.
''' </summary>
Public Class JalberioCloud

    ''' <summary>
    ''' cls is created once with the wrapper and reused by every method; nothing here replaces it.
    ''' </summary>
    Private cls As JalberioCloudDAL = New JalberioCloudDAL

    'SELECT
    Public Function GetExecutionLogSize(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As Object
        ' The return type is `Object`, so the `DataTable` from `GetData` reaches the caller
        ' untyped and must be cast before its rows can be read.
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetExecutionLogSize", pHost)
    End Function
    Public Function GetOffLineClocks(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        ' GetOffLineClocks and the two company lookups below share the same query parameters; only
        ' the task name in the path differs.
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetOffLineClocks", pHost)
    End Function
    Public Function GetCompaniesWithOfflineClocks(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetCompaniesWithOfflineClocks", pHost)
    End Function
    Public Function GetPushCompaniesWithWebAPI(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetPushCompaniesWithWebAPI", pHost)
    End Function
    Public Function DatabaseName(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        ' The public name drops the Get prefix, but the task sent is GetDatabaseName. Renaming the
        ' method does not change what the server receives, and a server-side rename must change
        ' this string.
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetDatabaseName", pHost)
    End Function
    Public Function DeviceList(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        ' The DeviceList, CompanyUsers, AttendanceLog and ExecutionLog methods follow the same
        ' pattern: their public name lacks the Get prefix that the task string carries.
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetDeviceList", pHost)
    End Function
    Public Function CompanyUsers(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetCompanyUsers", pHost)
    End Function
    Public Function AttendanceLog(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetAttendanceLog", pHost)
    End Function
    Public Function GetPendingAttLog(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        ' GetPendingAttLog keeps the same name as its task and takes no date or filter argument.
        ' Any selection of pending records rests on the server side.
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetPendingAttLog", pHost)
    End Function
    Public Function ExecutionLog(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetExecutionLog", pHost)
    End Function

    'POST
    Public Function PostNewUsers(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, dt As DataTable, Optional ByVal pHost As String = "") As Boolean
        ' `PostData` serializes dt to JSON and sends it as the request body. The result is True
        ' only when the response status is a success.
        Return cls.PostData(CompanyID, NPSNumber, MxDbName, "PostNewUsers", dt, pHost)
    End Function
    Public Function PostNewDevices(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, dt As DataTable, Optional ByVal pHost As String = "") As Boolean
        ' This uses the same path as PostNewUsers. Only the task name differs, so the shape of dt
        ' is whatever the PostNewDevices endpoint expects.
        Return cls.PostData(CompanyID, NPSNumber, MxDbName, "PostNewDevices", dt, pHost)
    End Function
    Public Function PostiClockCmd(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal TaskId As String, ByVal SerialNo As String, ByVal Param As String, Optional ByVal pHost As String = "") As Boolean
        ' Unlike every other method here, the caller chooses TaskId. SerialNo and Param travel
        ' escaped in the query string rather than in a body.
        Return cls.PostiClockCmd(CompanyID, NPSNumber, MxDbName, TaskId, SerialNo, Param, pHost)
    End Function

    'iCLOCK Add-ons
    Public Function CommandList(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        ' The add-on lookups below use the same `GetData` route as the reads above, each with its
        ' own task name.
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetCommandList", pHost)
    End Function
    Public Function SetOptionsList(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetSetOptionsList", pHost)
    End Function
    Public Function CommandDataList(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetCommandDataList", pHost)
    End Function
    Public Function LookupValues(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, Optional ByVal pHost As String = "") As DataTable
        ' LookupValues sends task GetLookupValues with no extra filter, so the whole set comes
        ' back in one table.
        Return cls.GetData(CompanyID, NPSNumber, MxDbName, "GetLookupValues", pHost)
    End Function


End Class
