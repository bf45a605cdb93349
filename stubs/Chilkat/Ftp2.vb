' Stand-in for the Chilkat FTP component (Chilkat.Ftp2), which no package registry serves.
' It holds only the members that frmServerInstaller calls and hands the FTP work on to FluentFTP.
Imports FluentFTP

Public Class PercentDoneEventArgs
    Inherits EventArgs
    Public Property PercentDone As Integer
End Class

''' <summary>
''' Unlike Chilkat's, these args carry no name or value, so OnProgressInfo only signals that a
''' transfer moved on.
''' </summary>
Public Class ProgressInfoEventArgs
    Inherits EventArgs
End Class

Public Class Ftp2
    Private client As FtpClient
    Private lastFileIndex As Integer
    Private lastBytes As Long
    Private doneBytes As Long

    Public Property EnableEvents As Boolean
    ''' <summary>
    ''' Stored but never read: nothing here raises Chilkat's AbortCheck event at this interval, so a
    ''' transfer can't be cancelled through it.
    ''' </summary>
    Public Property HeartbeatMs As Integer = 250
    Public Property Hostname As String = ""
    Public Property Username As String = ""
    Public Property Password As String = ""
    Public Property Passive As Boolean
    Public Property ConnectFailReason As Integer
    Public Property LastErrorText As String = ""
    ' Bytes received so far in the current GetFile or DownloadTree, over all its files.
    Public Property AsyncBytesReceived As Long

    Public Event OnPercentDone(sender As Object, args As PercentDoneEventArgs)
    Public Event OnProgressInfo(sender As Object, args As ProgressInfoEventArgs)

    Private Declare Function chmod Lib "libc" (path As String, mode As UInteger) As Integer

    ' The stand-in holds no unlock code and accepts none.
    Public Function UnlockComponent(unlockCode As String) As Boolean
        Return False
    End Function

    Public Function Connect() As Boolean
        Disconnect()
        If Hostname = "" Then
            ConnectFailReason = 1
            Return False
        End If
        Try
            client = New FtpClient(Hostname, Username, Password)
            client.Config.DataConnectionType = If(Passive, FtpDataConnectionType.AutoPassive, FtpDataConnectionType.AutoActive)
            client.Connect()
            ConnectFailReason = 0
            Return True
        Catch ex As Exception
            LastErrorText = ex.Message
            If TypeOf ex Is Exceptions.FtpAuthenticationException Then
                ConnectFailReason = 301
            ElseIf TypeOf ex Is Net.Sockets.SocketException AndAlso CType(ex, Net.Sockets.SocketException).SocketErrorCode = Net.Sockets.SocketError.HostNotFound Then
                ConnectFailReason = 2
            Else
                ConnectFailReason = 7
            End If
            Return False
        End Try
    End Function

    Public Function ChangeRemoteDir(remoteDir As String) As Boolean
        Try
            client.SetWorkingDirectory(remoteDir)
            Return True
        Catch ex As Exception
            LastErrorText = ex.Message
            Return False
        End Try
    End Function

    Public Function GetCurrentRemoteDir() As String
        Return client.GetWorkingDirectory()
    End Function

    Public Function GetFile(remoteFilename As String, localFilename As String) As Boolean
        StartTransfer()
        Try
            Dim status = client.DownloadFile(localFilename, remoteFilename, FtpLocalExists.Overwrite, FtpVerify.None, AddressOf Progress)
            LastErrorText = "GetFile " & remoteFilename & ": " & status.ToString()
            Return status = FtpStatus.Success
        Catch ex As Exception
            LastErrorText = ex.Message
            Return False
        End Try
    End Function

    ' Downloads the current remote directory, with everything under it, into localRoot. A file that
    ' the server lists as executable by its owner gets the listed permissions here too.
    Public Function DownloadTree(localRoot As String) As Boolean
        StartTransfer()
        Try
            Dim remoteRoot = client.GetWorkingDirectory()
            Dim results = client.DownloadDirectory(localRoot, remoteRoot, FtpFolderSyncMode.Update, FtpLocalExists.Overwrite, FtpVerify.None, Nothing, AddressOf Progress)
            Dim failed = results.Where(Function(r) r.IsFailed).ToList()
            If failed.Count = 0 Then
                For Each item In client.GetListing(remoteRoot, FtpListOption.Recursive Or FtpListOption.ForceList)
                    If item.Type = FtpObjectType.File AndAlso item.OwnerPermissions.HasFlag(FtpPermission.Execute) Then
                        chmod(results.First(Function(r) r.RemotePath = item.FullName).LocalPath, Convert.ToUInt32(item.Chmod.ToString(), 8))
                    End If
                Next
                Return True
            End If
            LastErrorText = String.Join(Environment.NewLine, failed.Select(Function(r) r.RemotePath & ": " & If(r.Exception?.Message, "failed")))
            Return False
        Catch ex As Exception
            LastErrorText = ex.Message
            Return False
        End Try
    End Function

    ' No session log is kept, so there is nothing to clear.
    Public Sub ClearSessionLog()
    End Sub

    Public Function Disconnect() As Boolean
        If client IsNot Nothing Then
            client.Dispose()
            client = Nothing
        End If
        Return True
    End Function

    Private Sub StartTransfer()
        AsyncBytesReceived = 0
        doneBytes = 0
        lastBytes = 0
        lastFileIndex = 0
    End Sub

    Private Sub Progress(p As FtpProgress)
        If Not EnableEvents Then Return
        If p.FileIndex <> lastFileIndex Then doneBytes += lastBytes
        lastFileIndex = p.FileIndex
        lastBytes = p.TransferredBytes
        AsyncBytesReceived = doneBytes + lastBytes
        Dim percent = (p.FileIndex * 100 + Math.Max(p.Progress, 0)) / Math.Max(p.FileCount, 1)
        RaiseEvent OnPercentDone(Me, New PercentDoneEventArgs With {.PercentDone = CInt(Math.Min(Math.Max(percent, 0), 100))})
        RaiseEvent OnProgressInfo(Me, New ProgressInfoEventArgs)
    End Sub
End Class
