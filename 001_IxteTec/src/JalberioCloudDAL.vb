' Sends iclock requests to a fixed cloud host or to a host the caller names, and turns the replies
' into DataTables or success flags. Each method builds its own `UriBuilder` from the constants. It
' picks HTTPS at the default host or plain HTTP at pHost depending on whether pHost is empty, then
' makes one blocking `HttpClient` call. `GetData` deserializes a JSON reply into a `DataTable`.
' `PostData` serializes a table into a JSON body and writes failures through the `SharedLibrary`
' held in sl. `PostiClockCmd` carries all its arguments in the query.
Imports System
Imports System.XML
Imports System.Net.Http
Imports System.Data
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Text

''' <summary>
''' Uses the same endpoint rules as MCMSDAL but under jalberiows/api/iclock. A non-empty pHost means
''' plain HTTP on port 80 at that bare host name.
''' </summary>
Public Class JalberioCloudDAL
    Private Const _Host As String = "cloud.vendor.example"
    Private Const _Scheme As String = "https"
    Private Const _Path As String = "jalberiows"
    Private Const _Port As String = "443"
    Private Const _altScheme As String = "http"
    Private Const _altPort As String = "80"

    ''' <summary>
    ''' sl is read only by `PostData`, which uses it to log either the request URI and body or the
    ''' exception message.
    ''' </summary>
    Private sl As SharedLibrary = New SharedLibrary

    ''' <summary>
    ''' Returns a table only for a success status whose JSON reply holds at least one row. Every
    ''' other outcome, including a thrown exception, becomes Nothing.
    ''' </summary>
    Public Function GetData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal TaskId As String, Optional ByVal pHost As String = "") As DataTable
        Try
            Dim ub As New UriBuilder
            ' VB's `=` treats a Nothing string as equal to "", so a Nothing pHost also takes the
            ' default HTTPS branch.
            If pHost = "" Then
                ub.Scheme = _Scheme
                ub.Host = _Host
                ub.Port = _Port
                ub.Path = "jalberiows/api/iclock/" + TaskId
                ' Only MxDbName is escaped; NPSNumber goes into the query exactly as given.
                ub.Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&mxdbname=" + Uri.EscapeDataString(MxDbName)
            Else
                ub.Scheme = _altScheme
                ub.Host = pHost
                ub.Port = _altPort
                ub.Path = "jalberiows/api/iclock/" + TaskId
                ub.Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&mxdbname=" + Uri.EscapeDataString(MxDbName)
            End If
            Using client As New HttpClient()
                Using Response = client.GetAsync(ub.Uri)
                    ' `Wait` blocks the calling thread. A network failure surfaces here as an
                    ' `AggregateException`, which the `Catch` below turns into Nothing.
                    Response.Wait()
                    Dim result As HttpResponseMessage = Response.Result
                    If result.IsSuccessStatusCode Then
                        Using readTask = result.Content.ReadAsStringAsync()
                            readTask.Wait()
                            ' The reply must deserialize as a `DataTable`, which means a JSON
                            ' array of row objects. Anything else throws and falls to the `Catch`.
                            Using dt = DirectCast(JsonConvert.DeserializeObject(readTask.Result, GetType(DataTable)), DataTable)
                                ' An empty result is reported the same way as a failed call, so
                                ' callers cannot tell "no rows" from "request failed".
                                If dt.Rows.Count > 0 Then
                                    Return dt
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End If
                    ' This is reached when the response status is not a success.
                    Return Nothing
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The URI is built exactly as in `GetData`, and dt becomes the JSON body. Returns True only
    ''' for a success status.
    ''' </summary>
    Public Function PostData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal TaskId As String, ByVal dt As DataTable, Optional ByVal pHost As String = "") As Boolean
        Try
            Dim ub As New UriBuilder
            If pHost = "" Then
                ub.Scheme = _Scheme
                ub.Host = _Host
                ub.Port = _Port
                ub.Path = "jalberiows/api/iclock/" + TaskId
                ub.Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&mxdbname=" + Uri.EscapeDataString(MxDbName)
            Else
                ub.Scheme = _altScheme
                ub.Host = pHost
                ub.Port = _altPort
                ub.Path = "jalberiows/api/iclock/" + TaskId
                ub.Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&mxdbname=" + Uri.EscapeDataString(MxDbName)
            End If
            ' `Indented` only adds whitespace to the body. It does not change the field names or
            ' values sent.
            Dim jString = JsonConvert.SerializeObject(dt, Newtonsoft.Json.Formatting.Indented)
            Dim Postvalue = New StringContent(jString, Encoding.UTF8, "application/json")
            Using client As New HttpClient()
                Using Response = client.PostAsync(ub.Uri, Postvalue)
                    Response.Wait()
                    Dim result As HttpResponseMessage = Response.Result
                    If result.IsSuccessStatusCode Then
                        Return True
                    Else
                        ' A carriage return separates the logged request URI from the exact JSON
                        ' that was refused, so both reach the log together.
                        sl.ErrorLog(result.RequestMessage.RequestUri.ToString + vbCr + jString)
                        Return False
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' On an exception, only the message is logged, not the URI or the body.
            sl.ErrorLog(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends a command for one device. TaskId, SerialNo and Param are all caller-supplied, and the
    ''' outcome is reduced to a flag.
    ''' </summary>
    Public Function PostiClockCmd(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal TaskId As String, ByVal SerialNo As String, ByVal Param As String, Optional ByVal pHost As String = "") As Boolean
        Dim postString As String = ""
        Try
            Dim ub As New UriBuilder
            If pHost = "" Then
                ub.Scheme = _Scheme
                ub.Host = _Host
                ub.Port = _Port
                ub.Path = "jalberiows/api/iclock/" + TaskId
                ' SerialNo and Param are escaped, so an & or = in them stays part of the value
                ' sent.
                ub.Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&mxdbname=" + Uri.EscapeDataString(MxDbName) + "&serialno=" + Uri.EscapeDataString(SerialNo) + "&param=" + Uri.EscapeDataString(Param)
            Else
                ub.Scheme = _altScheme
                ub.Host = pHost
                ub.Port = _altPort
                ub.Path = "jalberiows/api/iclock/" + TaskId
                ub.Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&mxdbname=" + Uri.EscapeDataString(MxDbName) + "&serialno=" + Uri.EscapeDataString(SerialNo) + "&param=" + Uri.EscapeDataString(Param)
            End If
            ' postString is never filled, so the body is empty text labelled application/json;
            ' every argument travels in the query.
            Dim Postvalue = New StringContent(postString, Encoding.UTF8, "application/json")
            Using client As New HttpClient()
                Using Response = client.PostAsync(ub.Uri, Postvalue)
                    Response.Wait()
                    ' Unlike `PostData`, a failure here is not logged; the caller sees only False.
                    If Response.Result.IsSuccessStatusCode Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
