' Looks up a place name for a longitude/latitude pair. It builds a REST location request, fetches
' it synchronously over HTTP and scans the XML reply for the first text inside a `Name` element.
' `GetData` blocks the calling thread on each async call with `Wait` until the reply arrives. If
' any step throws, or the reply is not a success, the result is Nothing.
Imports System
Imports System.XML
Imports System.Net.Http

Public Class GeoLocationDAL
    Private Const _Host As String = "dev.virtualearth.net"
    Private Const _Scheme As String = "http"
    Private Const _Path As String = "REST/v1/Locations/"
    Private Const _Port As String = "80"
    Private Const _BingKey As String = "YOUR_BING_MAPS_KEY"

    Private Const _format As String = "xml"

    ''' <summary>
    ''' The coordinates go into the path as iLong then iLat, joined by a comma. For example, iLong
    ''' 10.5 and iLat 20.25 give the path segment "10.5,20.25".
    ''' </summary>
    Public Function GetData(ByVal iLong As Decimal, ByVal iLat As Decimal) As String
        Dim address As String
        Try
            Dim ub As New UriBuilder()
            ' tagname holds the name of the most recently opened element, so that the text node
            ' after it can be matched to that element.
            Dim tagname As String = ""
            ub.Scheme = _Scheme
            ub.Host = _Host
            ub.Port = _Port
            ub.Path = _Path + iLong.ToString + "," + iLat.ToString()
            ' The query asks for the reply in the `_format` shape and passes `_BingKey` with every
            ' request.
            ub.Query = "o=" & _format & "&key=" & _BingKey

            Using client As New HttpClient()
                Using Response = client.GetAsync(ub.Uri)
                    Response.Wait()
                    Dim result As HttpResponseMessage = Response.Result
                    If result.IsSuccessStatusCode Then
                        Using readTask = result.Content.ReadAsStringAsync()
                            readTask.Wait()
                            Dim responseData = readTask.Result
                            ' DTD processing is ignored and whitespace nodes are dropped, so
                            ' whitespace between tags never reaches the `Select Case` as its own
                            ' node.
                            Dim reader As New XmlTextReader(New System.IO.StringReader(responseData)) With {
                                    .DtdProcessing = DtdProcessing.Ignore,
                                    .WhitespaceHandling = System.Xml.WhitespaceHandling.None
                                }

                            While (reader.Read())
                                Select Case reader.NodeType
                                    Case XmlNodeType.Element
                                        ' End elements are not handled, so tagname keeps the last
                                        ' opened element's name until another element opens.
                                        tagname = reader.Name
                                    Case XmlNodeType.Text
                                        If tagname = "Name" Then
                                            address = reader.Value
                                            ' The first `Name` text wins. Jumping out of the
                                            ' `Using` blocks still disposes the client, the
                                            ' response task and the read task before the `Return`.
                                            GoTo ExitFunction
                                        End If
                                End Select
                            End While
                        End Using
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Network, status and XML errors all end here. A caller therefore cannot tell a
            ' failure apart from a reply that holds no name.
            address = Nothing
        End Try
ExitFunction:
        Return address
    End Function


End Class
