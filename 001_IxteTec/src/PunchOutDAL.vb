Imports System.Net.Http
Imports Newtonsoft.Json       ' Needs to install nuget Newtonsoft.Json - latest version

Public Class PunchOutDAL

    ''' <summary>
    ''' Default endpoint parts, used only when no host is passed: https on port 443 under the
    ''' jalberiows path.
    ''' </summary>
    Private Const _Host As String = "api-host.example"
    Private Const _Scheme As String = "https"
    Private Const _Path As String = "jalberiows"
    Private Const _Port As String = "443"

    ''' <summary>
    ''' Used instead when a host is supplied, so that host is reached over plain http on port 80
    ''' with the same path.
    ''' </summary>
    Private Const _altScheme As String = "http"
    Private Const _altPort As String = "80"

    Private sl As New SharedLibrary

    ''' <summary>
    ''' Returns the table only when the call succeeds and yields at least one row; an empty table, a
    ''' non-success status and any exception all give Nothing.
    ''' </summary>
    Public Function GetcXMLData(ByVal CompanyID As Integer, ByVal NPSNumber As String, ByVal MxDbName As String, ByVal UserEmail As String, Optional ByVal phost As String = "") As DataTable

        Try
            ' Set url
            Dim builder As UriBuilder = New UriBuilder()
            ' An empty phost, the default, selects the fixed host; any other value changes only
            ' scheme, host and port.
            If phost = "" Then
                builder.Scheme = _Scheme
                builder.Host = _Host
                builder.Port = _Port
                builder.Path = _Path + "/api/cxml/"
                ' The database name and email are percent-encoded, e.g. a+b@x becomes a%2Bb%40x.
                builder.Query = "companyid=" + CompanyID.ToString() + "&" + "npsnumber=" + NPSNumber + "&" + "mxdbname=" + Uri.EscapeDataString(MxDbName) + "&" + "useremail=" + Uri.EscapeDataString(UserEmail)
            Else
                builder.Scheme = _altScheme
                builder.Host = phost
                builder.Port = _altPort
                builder.Path = _Path + "/api/cxml/"
                builder.Query = "companyid=" + CompanyID.ToString() + "&" + "npsnumber=" + NPSNumber + "&" + "mxdbname=" + Uri.EscapeDataString(MxDbName) + "&" + "useremail=" + Uri.EscapeDataString(UserEmail)
            End If

            Using client = New HttpClient()
                Using response = client.GetAsync(builder.Uri)
                    ' Blocks until the GET completes; a failure surfaces here as an exception
                    ' caught below.
                    response.Wait()
                    Dim result = response.Result
                    If result.IsSuccessStatusCode Then

                        Using data = result.Content.ReadAsStringAsync()
                            data.Wait()
                            ' Json.NET turns a JSON array of row objects into a DataTable.
                            Using dt = CType(JsonConvert.DeserializeObject(data.Result, GetType(DataTable)), DataTable)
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
            ' Only the message is logged; ErrorLog adds this method's name.
            sl.ErrorLog(ex.Message)
            Return Nothing
        End Try

    End Function

End Class
