Imports System.Net.Http
Imports Newtonsoft.Json       ' Needs to install nuget Newtonsoft.Json - latest version

Public Class SQLScriptDAL

    ''' <summary>
    ''' Fixed endpoint; unlike the punch-out client there is no alternative host.
    ''' </summary>
    Private Const _Host As String = "api-host.example"
    Private Const _Scheme As String = "https"
    Private Const _Path As String = "jalberiows"
    Private Const _Port As String = "443"

    Private sl As New SharedLibrary

    ''' <summary>
    ''' Returns the response body as raw text on success, or Nothing on a non-success status or any
    ''' exception.
    ''' </summary>
    Public Function GetSQLScripts(ByVal CompanyID As Integer, ByVal productid As Integer, Optional ByVal sversion As String = "N/A") As String

        Try
            ' Set url
            Dim builder As UriBuilder = New UriBuilder()
            builder.Scheme = _Scheme
            builder.Host = _Host
            builder.Port = _Port
            builder.Path = _Path + "/api/sqlscript/"
            ' Only productid and sversion are sent, e.g. productid=3&sversion=N/A for product 3
            ' with the default version.
            builder.Query = "productid=" + productid.ToString() + "&" + "sversion=" + sversion

            Using client = New HttpClient()
                Using response = client.GetAsync(builder.Uri)
                    ' Waits synchronously for the response; errors arrive as exceptions handled by
                    ' the Catch.
                    response.Wait()
                    Dim result = response.Result
                    If result.IsSuccessStatusCode Then

                        Using data = result.Content.ReadAsStringAsync()
                            data.Wait()
                            Return data.Result

                        End Using

                    End If
                    Return Nothing
                End Using
            End Using

        Catch ex As Exception
            ' Failures are logged by message and reach the caller only as Nothing.
            sl.ErrorLog(ex.Message)
            Return Nothing
        End Try

    End Function

End Class
