Imports System
Imports System.XML
Imports System.Net.Http
Imports System.Data
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Text
Public Class MWFMDataDAL
    Private Const _Path As String = "jalberiows"

    Private Const _Scheme As String = "http"
    Private Const _Port As String = "80"

    Private Const _SSLScheme As String = "https"
    Private Const _SSLPort As String = "443"

    ''' <summary>
    ''' Returns a table only for a success status with at least one row. An empty reply, a failed
    ''' status and any exception all return Nothing.
    ''' </summary>
    Public Function TSGetData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal TaskId As String, ByVal Host As String) As DataTable
        Try
            Dim ub As New UriBuilder

            With ub
                If Host.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                    .Scheme = _Scheme
                    .Host = Replace(Host, "http://", "", Compare:=CompareMethod.Text)
                    .Port = _Port
                Else
                    .Scheme = _SSLScheme
                    .Host = Replace(Host, "https://", "", Compare:=CompareMethod.Text)
                    .Port = _SSLPort
                End If
                .Path = "jalberiows/api/timesheet/" + TaskId
                ' NPSNumber goes into the query unencoded, so an & or = in it would change the
                ' parameters sent; MxDbName is escaped.
                .Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&mxdbname=" + Uri.EscapeDataString(MxDbName)
            End With

            Using client As New HttpClient()
                Using Response = client.GetAsync(ub.Uri)
                    Response.Wait()
                    Dim result As HttpResponseMessage = Response.Result
                    If result.IsSuccessStatusCode Then
                        Using readTask = result.Content.ReadAsStringAsync()
                            readTask.Wait()
                            ' Deserialization fails for anything that is not a JSON array of row
                            ' objects, and the `Catch` turns that failure into Nothing.
                            Using dt = DirectCast(JsonConvert.DeserializeObject(readTask.Result, GetType(DataTable)), DataTable)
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

    ''' <summary>
    ''' The scheme is chosen from the Host prefix as in `TSGetData`. dt is serialized to an indented
    ''' JSON body, and True is returned only for a success status.
    ''' </summary>
    Public Function TSPostData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal TaskId As String, ByVal dt As DataTable, ByVal Host As String) As Boolean
        Try
            Dim ub As New UriBuilder

            Dim Postvalue As StringContent

            With ub
                If Host.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                    .Scheme = _Scheme
                    .Host = Replace(Host, "http://", "", Compare:=CompareMethod.Text)
                Else
                    .Scheme = _SSLScheme
                    .Host = Replace(Host, "https://", "", Compare:=CompareMethod.Text)
                End If
                .Path = "jalberiows/api/timesheet/" + TaskId
                .Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&mxdbname=" + Uri.EscapeDataString(MxDbName)
            End With
            ' `Indented` changes only the whitespace in the body, not the values sent.
            Dim jString = JsonConvert.SerializeObject(dt, Newtonsoft.Json.Formatting.Indented)
            Postvalue = New StringContent(jString, Encoding.UTF8, "application/json")

            Using client As New HttpClient()
                Using Response = client.PostAsync(ub.Uri, Postvalue)
                    Response.Wait()
                    ' The response body is not read; only the status code decides the result.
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

    ''' <summary>
    ''' The scheme is chosen as in `TSGetData`, but the path targets the inventory section, and
    ''' searchcode and stype are added to the query. Zero rows, a failed status or any exception
    ''' returns Nothing.
    ''' </summary>
    Public Function BCAGetData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal TaskId As String, ByVal Host As String, ByVal searchcode As String, ByVal stype As String) As DataTable
        Try
            Dim ub As New UriBuilder

            With ub
                If Host.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                    .Scheme = _Scheme
                    .Host = Replace(Host, "http://", "", Compare:=CompareMethod.Text)
                    .Port = _Port
                Else
                    .Scheme = _SSLScheme
                    .Host = Replace(Host, "https://", "", Compare:=CompareMethod.Text)
                    .Port = _SSLPort
                End If
                .Path = "jalberiows/api/inventory/" + TaskId
                ' searchcode may hold a barcode, asset or badge value and is escaped, so an & or =
                ' in it stays part of the value sent.
                .Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&mxdbname=" + Uri.EscapeDataString(MxDbName) + "&searchcode=" + Uri.EscapeDataString(searchcode) + "&stype=" + stype
            End With

            Using client As New HttpClient()
                Using Response = client.GetAsync(ub.Uri)
                    Response.Wait()
                    Dim result As HttpResponseMessage = Response.Result
                    If result.IsSuccessStatusCode Then
                        Using readTask = result.Content.ReadAsStringAsync()
                            readTask.Wait()
                            Using dt = DirectCast(JsonConvert.DeserializeObject(readTask.Result, GetType(DataTable)), DataTable)
                                ' A lookup that matches nothing returns Nothing, the same as a
                                ' failed request.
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

    ''' <summary>
    ''' Posts dt as a JSON body to an inventory task. There is no search code in the query, and only
    ''' the status code decides the returned flag.
    ''' </summary>
    Public Function BCAPostData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal TaskId As String, ByVal dt As DataTable, ByVal Host As String) As Boolean
        Try
            Dim ub As New UriBuilder

            Dim Postvalue As StringContent

            With ub
                If Host.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                    .Scheme = _Scheme
                    .Host = Replace(Host, "http://", "", Compare:=CompareMethod.Text)
                    .Port = _Port
                Else
                    .Scheme = _SSLScheme
                    .Host = Replace(Host, "https://", "", Compare:=CompareMethod.Text)
                    .Port = _SSLPort
                End If
                .Path = "jalberiows/api/inventory/" + TaskId
                .Query = "companyid=" + CompanyID.ToString + "&npsnumber=" + NPSNumber + "&mxdbname=" + Uri.EscapeDataString(MxDbName)
            End With

            ' dt is serialized before the client is created, so a serialization error reaches the
            ' `Catch` without any request being sent.
            Dim jString = JsonConvert.SerializeObject(dt, Newtonsoft.Json.Formatting.Indented)
            Postvalue = New StringContent(jString, Encoding.UTF8, "application/json")

            Using client As New HttpClient()
                Using Response = client.PostAsync(ub.Uri, Postvalue)
                    Response.Wait()
                    ' The result depends only on the status; the response body is never read.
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
