' Stand-in for the vendor's web services (jalberiows/api/crm, iclock, timesheet, inventory, cxml and
' sqlscript) and the map service (REST/v1/Locations), which can't be reached from here. It serves
' plain HTTP on port 80 and HTTPS on port 443 of the loopback addresses, IPv4 and IPv6.
' A GET answers with the reply file at the request's path in the data folder; where the path ends
' in '/', the first query value names the file in that folder. No such file gives 404. Each GET's
' URL is appended to requested.txt in the data folder.
' A POST answers 200 and appends its URL and body to posted.txt in the data folder.
' Arguments: data folder, certificate PEM file, key PEM file.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Http.Extensions

Module Program
    Private dataDir As String
    Private ReadOnly postLock As New Object

    Sub Main(args As String())
        dataDir = Path.GetFullPath(args(0))
        Dim certificate = X509Certificate2.CreateFromPemFile(args(1), args(2))
        Dim builder = WebApplication.CreateBuilder()
        builder.WebHost.ConfigureKestrel(Sub(kestrel)
                                             kestrel.ListenLocalhost(80)
                                             kestrel.ListenLocalhost(443, Sub(listen) listen.UseHttps(certificate))
                                         End Sub)
        Dim app = builder.Build()
        app.Run(AddressOf Answer)
        app.Run()
    End Sub

    Private Async Function Answer(context As HttpContext) As Task
        Dim request = context.Request
        If request.Method = "POST" Then
            Dim body = Await New StreamReader(request.Body).ReadToEndAsync()
            SyncLock postLock
                File.AppendAllText(Path.Combine(dataDir, "posted.txt"), request.GetDisplayUrl() & vbLf & body & vbLf)
            End SyncLock
            Return
        End If
        SyncLock postLock
            File.AppendAllText(Path.Combine(dataDir, "requested.txt"), request.GetDisplayUrl() & vbLf)
        End SyncLock
        Dim name = request.Path.Value.TrimStart("/"c)
        If name.EndsWith("/") AndAlso request.Query.Count > 0 Then name &= request.Query.First().Value.ToString()
        Dim reply = Path.GetFullPath(Path.Combine(dataDir, name))
        If reply.StartsWith(dataDir) AndAlso File.Exists(reply) Then
            Await context.Response.SendFileAsync(reply)
        Else
            context.Response.StatusCode = 404
        End If
    End Function
End Module
