' Reaches the crm section of the web service. `GetData` fetches a task's rows as a `DataTable`,
' and `PostData` updates one field by its id. Both build a URI from the constants, make one
' blocking `HttpClient` call and reduce the outcome to a table, Nothing or a flag. An empty pHost
' selects HTTPS on port 443 at the fixed host; any other value selects plain HTTP on port 80 at
' that host.
Imports System
Imports System.XML
Imports System.Net.Http
Imports System.Data
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO

Public Class MCMSDAL
    Private Const _Host As String = "crm.vendor.example"
    Private Const _Scheme As String = "https"
    Private Const _Path As String = "jalberiows"
    Private Const _Port As String = "443"
    Private Const _altScheme As String = "http"
    Private Const _altPort As String = "80"

    Public Function GetData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal TaskId As String, Optional ByVal pHost As String = "") As DataTable
        Try
            Dim ub As New UriBuilder

            If pHost = "" Then
                ub.Scheme = _Scheme
                ub.Host = _Host
                ub.Port = _Port
                ub.Path = "jalberiows/api/crm/" + TaskId
                ' No value in this query is escaped, so NPSNumber is sent exactly as given.
                ub.Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber
            Else
                ub.Scheme = _altScheme
                ub.Host = pHost
                ub.Port = _altPort
                ub.Path = "jalberiows/api/crm/" + TaskId
                ub.Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber
            End If
            Using client As New HttpClient()
                Using Response = client.GetAsync(ub.Uri)
                    Response.Wait()
                    Dim result As HttpResponseMessage = Response.Result
                    If result.IsSuccessStatusCode Then
                        Using readTask = result.Content.ReadAsStringAsync()
                            readTask.Wait()
                            Using dt = DirectCast(JsonConvert.DeserializeObject(readTask.Result, GetType(DataTable)), DataTable)
                                ' Zero rows returns Nothing, the same as a failed request.
                                If dt.Rows.Count > 0 Then
                                    Return dt
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End If
                    Return Nothing
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function PostData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal FieldID As Integer, ByVal FieldValue As String, Optional ByVal pHost As String = "") As Boolean
        Try
            Dim ub As New UriBuilder

            If pHost = "" Then
                ub.Scheme = _Scheme
                ub.Host = _Host
                ub.Port = _Port
                ' The path has no task segment; only fieldid in the query says which field is
                ' updated.
                ub.Path = "jalberiows/api/crm/"
                ' FieldValue goes into the query unencoded, so an & or = in it would change the
                ' parameters sent.
                ub.Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&fieldid=" + FieldID.ToString + "&fieldvalue=" + FieldValue
            Else
                ub.Scheme = _altScheme
                ub.Host = pHost
                ub.Port = _altPort
                ub.Path = "jalberiows/api/crm/"
                ub.Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&fieldid=" + FieldID.ToString + "&fieldvalue=" + FieldValue
            End If

            Using client As New HttpClient()
                ' Passing Nothing as content sends the POST with no body; fieldid and fieldvalue
                ' travel only in the query.
                Using Response = client.PostAsync(ub.Uri, Nothing)
                    Response.Wait()
                    Dim result As HttpResponseMessage = Response.Result
                    If result.IsSuccessStatusCode Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        Catch ex As HttpRequestException
            Return False
        Catch ex As AggregateException When TypeOf ex.InnerException Is HttpRequestException
            Return False
        End Try
    End Function

End Class
