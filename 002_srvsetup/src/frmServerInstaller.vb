Imports Chilkat
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO

Public Class frmServerInstaller
    ''' <summary>
    ''' Maximum assigned to ProgressBar1 when installation starts; it matches the 1 to 100 values
    ''' reported by the background worker and the PercentDone values from the FTP events.
    ''' </summary>
    Dim pMax As Integer = 100
    Dim chilkatLicense As String = "<chilkat-unlock-code>"
    ''' <summary>
    ''' Declared WithEvents so the OnPercentDone and OnProgressInfo handlers below are wired to it;
    ''' FetchLatestVersion and Downloadupdates reuse this one object, and each configures, connects
    ''' and disconnects it in its own Finally block.
    ''' </summary>
    WithEvents ftpObj As New Chilkat.Ftp2
    ''' <summary>
    ''' Reset to 0 at the start of each download and overwritten by ftp_OnProgressInfo with the byte
    ''' count reported by the FTP object.
    ''' </summary>
    Dim RunningBytesTotal As Double
    ''' <summary>
    ''' Shared helper used for script logging, query execution and database existence checks
    ''' throughout the install sequence.
    ''' </summary>
    Dim cls As New cls_Common
    ''' <summary>
    ''' Filled by FetchLatestVersion from the first line of UpdateInfo.txt with the "Version: "
    ''' prefix removed; it later forms the remote download folder and is split into version and
    ''' build in InstallNewDB, so it must be set before installation can proceed.
    ''' </summary>
    Dim curVersion As String = ""
    ''' <summary>
    ''' Connection file whose first line holds the SQL Server name; fetchSQLServer reads it at load
    ''' and UpdateINIFile rewrites it after the database step.
    ''' </summary>
    Dim defaultConnIniFileLoc As String = "C:\Jalberio Share\Setup\connection.ini"
    ''' <summary>
    ''' Fetches the current version first because the install path depends on curVersion; if that
    ''' fails the Install button stays disabled for this session.
    ''' </summary>
    Private Sub frmServerInstaller_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        If FetchLatestVersion() = False Then
            btnInstall.Enabled = False
        End If

        ' Prefills the server box from a previous installation only when the default connection
        ' file exists; otherwise the user must type or pick a server.
        If File.Exists(defaultConnIniFileLoc) Then
            fetchSQLServer()
        End If
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub
    ''' <summary>
    ''' Reads only the first line of the connection file; an empty file makes ReadLine return
    ''' Nothing, so the server box keeps whatever it already held.
    ''' </summary>
    Private Sub fetchSQLServer()
        Using MyReader As New System.IO.StreamReader(defaultConnIniFileLoc)
            Dim sqlServer As String = MyReader.ReadLine()
            If (sqlServer IsNot Nothing) Then
                cbSQLServer.Text = sqlServer
            End If
        End Using
    End Sub
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Builds the connection string from the current form fields on every call, so later steps use
    ''' whatever server and credentials are on screen at that moment; with no DatabaseName no
    ''' InitialCatalog is set and the login's default database applies, while ConnString("MWFMData")
    ''' targets that catalog.
    ''' </summary>
    Private Function ConnString(Optional DatabaseName As String = "") As String
        Dim sConn As New SqlConnectionStringBuilder()

        If cbTrusted.Checked = True Then
            sConn.DataSource = cbSQLServer.Text
            sConn.IntegratedSecurity = True
        Else
            sConn.DataSource = cbSQLServer.Text
            sConn.UserID = tbUserID.Text
            sConn.Password = tbPassword.Text
        End If

        If DatabaseName <> "" Then
            sConn.InitialCatalog = DatabaseName
        End If

        ConnString = sConn.ConnectionString
    End Function
    ''' <summary>
    ''' Windows authentication ignores the user ID and password, so those boxes are disabled while
    ''' it is checked; ConnString reads them only in the unchecked case.
    ''' </summary>
    Private Sub cbTrusted_CheckedChanged(sender As Object, e As EventArgs) Handles cbTrusted.CheckedChanged
        If cbTrusted.Checked = True Then
            tbUserID.Enabled = False
            tbPassword.Enabled = False
        Else
            tbUserID.Enabled = True
            tbPassword.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the server list on every drop-down from the servers announced on the network, which
    ''' can take several seconds, hence the wait cursor.
    ''' </summary>
    Private Sub cbSQLServer_DropDown(sender As Object, e As EventArgs) Handles cbSQLServer.DropDown
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            cbSQLServer.Items.Clear()
            Dim SQLServerDataTable As DataTable

            Try
                SQLServerDataTable = System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources

                If SQLServerDataTable.Rows.Count > 0 Then
                    For Each SQLServer As DataRow In SQLServerDataTable.Rows
                        ' Column 0 is the server name and column 1 the instance name; a default
                        ' instance yields just "SRV01" while a named one yields
                        ' "SRV01\SQLEXPRESS".
                        If SQLServer(1).ToString = "" Then
                            cbSQLServer.Items.Add(SQLServer(0).ToString)
                        Else
                            cbSQLServer.Items.Add(SQLServer(0).ToString + "\" + SQLServer(1).ToString)
                        End If
                    Next
                End If
            Catch ex As Exception
                ' Enumeration errors are handled here so the cursor reset below still runs.
                MessageBox.Show(ex.Message)
            End Try

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text)
        End Try
    End Sub
    ''' <summary>
    ''' Lists databases on the chosen server using the connection with no catalog; database_id
    ''' greater than 4 leaves out the four system databases (master, tempdb, model, msdb).
    ''' </summary>
    Private Sub cbMIP_DropDown(sender As Object, e As EventArgs) Handles cbMIP.DropDown
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            cbMIP.Items.Clear()
            Dim qry As String = "Select Name FROM sys.databases WHERE database_id>4"
            Dim commonHelper As New cls_Common

            Dim mipDataTable As DataTable = commonHelper.RunQueryReturnDataTable(qry, ConnString())
            If mipDataTable.Rows.Count > 0 Then
                For Each mipServer As DataRow In mipDataTable.Rows
                    cbMIP.Items.Add(mipServer(0).ToString)
                Next
            End If
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Catch ex As Exception
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            MessageBox.Show(ex.Message, Me.Text)
        End Try
    End Sub
    ''' <summary>
    ''' Treats the buttons in Panel1 as step indicators: only the one whose Tag equals tagID is
    ''' enabled and its caption becomes the progress label; the progress bar restarts at 0, and the
    ''' byte counter is shown only for step 2, the download.
    ''' </summary>
    Private Sub buttonStatus(tagID As Integer)
        For Each btn In Panel1.Controls
            If btn.GetType() Is GetType(Button) Then
                Dim newBtn = CType(btn, Button)
                If newBtn.Tag = tagID Then
                    newBtn.Enabled = True
                    lblProgress.Text = newBtn.Text
                Else
                    newBtn.Enabled = False
                End If
            End If
        Next
        ProgressBar1.Value = 0
        If tagID = 2 Then
            lblBytes.Visible = True
        Else
            lblBytes.Visible = False
        End If
    End Sub
    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click
        ' Any server name containing "(local)" is rejected; the name typed here is later written
        ' to the connection file and passed to the client installer.
        If cbSQLServer.Text.Contains("(local)") Then
            MessageBox.Show("Please enter the SQL Server name, (local) is not allowed.", Me.Text)
            Exit Sub
        End If

        If cbMIP.Text = "" Then
            MessageBox.Show("Please select an MIP database name", Me.Text)
            Exit Sub
        End If

        ' Disabling Install here prevents a second run while the background worker and the
        ' following steps are in progress.
        ProgressBar1.Maximum = pMax
        btnInstall.Enabled = False

        buttonStatus(1)

        '#START Create Jalberio Share
        If CreateJalberioShare(tbSharePath.Text, "Jalberio Share", "Jalberio Share") = True Then

            '#START Create SQL Account
            CreateSQLAccount(ConnString())

            ' Clears the script log before any SQL scripts run so it only contains entries from
            ' this installation.
            cls.DeleteScriptLog()
            '#START DownloadUpdates
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Reports progress 1 through 100 with a 10 ms pause between each, so the bar fills in about
    ''' one second; RunWorkerCompleted then drives the remaining steps.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        '-- This Sub is where the background thread runs -- It does that work and reports progress
        For iCount = 1 To 100
            BackgroundWorker1.ReportProgress(iCount)
            System.Threading.Thread.Sleep(10)
        Next
    End Sub
    ''' <summary>
    ''' Raised on the UI thread, so the progress bar can be set directly.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        ProgressBar1.Value = e.ProgressPercentage
    End Sub
    ''' <summary>
    ''' Runs on the UI thread, so the download, scripts and client install all execute synchronously
    ''' there; the order matters because SQLScripts reads script files placed in the share folder by
    ''' the download, and the application exits afterwards whatever the outcome of each step.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        buttonStatus(2)
        If cbSkipFTP.Checked = False Then
            Downloadupdates()
        End If

        ' Blocks the UI thread for one second between the download and the script step.
        System.Threading.Thread.Sleep(1000)
        buttonStatus(3)
        SQLScripts()
        buttonStatus(4)
        InstallWFMClient()
        Application.Exit()
    End Sub
    ''' <summary>
    ''' Sends one batch to the server with no catalog; in T-SQL the If without BEGIN/END guards only
    ''' the sp_addlogin statement, so the sysadmin role call runs every time the batch executes.
    ''' </summary>
    Private Sub CreateSQLAccount(SQLConn As String)
        Try
            Dim Pass As String = "<sql-account-password>"
            Dim login As String = "jalberiosysadmin"
            Dim SQL As String
            SQL = "If not Exists (select loginname from master.dbo.syslogins where name = '" & login & "' )"
            SQL &= "exec sp_addlogin '" & login & "','" & Pass & "'  "
            SQL &= "exec sp_addsrvrolemember @loginame = '" & login & "',@rolename = 'sysadmin'  "

            Using cnSQL As New SqlConnection(SQLConn)
                Dim sqlCmd As SqlCommand
                sqlCmd = cnSQL.CreateCommand
                cnSQL.Open()
                sqlCmd.CommandText = SQL
                sqlCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            MessageBox.Show("Create SQL Account: " + ex.Message, Me.Text)
        End Try
    End Sub
    ''' <summary>
    ''' Creates the folder tree and the network share only when FolderPath does not exist yet; an
    ''' existing folder returns True without creating subfolders or a share.
    ''' </summary>
    Function CreateJalberioShare(FolderPath As String, ShareName As String, Description As String) As Boolean
        Try
            If Not Directory.Exists(FolderPath) Then
                Directory.CreateDirectory(FolderPath)
                Directory.CreateDirectory(FolderPath + "\Attachments")
                Directory.CreateDirectory(FolderPath + "\Autoupdates")
                Directory.CreateDirectory(FolderPath + "\Autoupdates\Patch")
                Directory.CreateDirectory(FolderPath + "\Autoupdates\SQLScript")
                Directory.CreateDirectory(FolderPath + "\Backup")
                Directory.CreateDirectory(FolderPath + "\Imports")
                Directory.CreateDirectory(FolderPath + "\Setup")
                Dim WMIClass As New System.Management.ManagementClass("Win32_Share")
                Dim WMIParam As System.Management.ManagementBaseObject = WMIClass.GetMethodParameters("Create")
                WMIParam("Description") = Description
                WMIParam("Name") = ShareName
                WMIParam("Path") = FolderPath
                ' Type 0 is a disk drive share in Win32_Share, and a ReturnValue of 0 from Create
                ' means success; any other value shows the message and returns False.
                WMIParam("Type") = 0

                If CUInt(WMIClass.InvokeMethod("Create", WMIParam, Nothing).Properties("ReturnValue").Value) <> 0 Then
                    MessageBox.Show("Unable to Share the Jalberio Share folder, possible solution is to re-run as administrator or a Jalberio Share name already exist, remove Jalberio Share name and try again.")
                    Return False
                Else
                    Return True
                End If
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Downloads the version folder for curVersion into the share folder at the root of the drive
    ''' holding this executable, which is where the later steps look for scripts and the client
    ''' installer.
    ''' </summary>
    Private Sub Downloadupdates()
        RunningBytesTotal = 0

        Try
            Dim hostname As String = "downloads.example"
            Dim userName As String = "ftp_guest"
            Dim password As String = "<ftp-password>"

            ftpObj.UnlockComponent(chilkatLicense)

            ' Setting EnableEvents = true causes events (callbacks, VB-style events, or async task completion)
            ' to be enabled.  (The default value of EnableEvents is false when the ChilkatFtp object 
            ' is instantiated in the main foreground thread.)
            ftpObj.EnableEvents = True

            ' Sets the internal heartbeat to 1 tick per 100 milliseconds.
            ' By default, the HeartbeatMs property is set to 250 (4 ticks per second).  Each time a heartbeat occurs,
            ' a background thread fires an event to the main foreground thread, which may be a callback,
            ' VB-event, or task-completion, making it possible to monitor the progress of any FTP operation.
            ftpObj.HeartbeatMs = 100

            ' Set some properties to indicate what server we're connecting to, and how
            ' we will login.
            ftpObj.Hostname = hostname
            ftpObj.Username = userName
            ftpObj.Password = password

            ftpObj.Passive = True

            ' Connect and login to the FTP server.
            If (ftpObj.Connect() <> True) Then
                Dim message As String = Nothing
                Dim strReason = ftpObj.ConnectFailReason
                Select Case strReason
                    Case 1
                        message = "Empty hostname"
                    Case 2
                        message = "DNS Lookkup Failed"
                    Case 3
                        message = "DNS Timeout"
                    Case 4
                        message = "Aborted by application"
                    Case 5
                        message = "Internal failure"
                    Case 6
                        message = "Connect Timed Out"
                    Case 7
                        message = "Connect Rejected (or failed for some other reason)"
                    Case 100
                        message = "SSL: Internal channel error"
                    Case 101
                        message = "SSL: Failed to create credentials"
                    Case 102
                        message = "SSL: Failed to send initial message to proxy"
                    Case 103
                        message = "SSL: Handshake failed"
                    Case 104
                        message = "SSL: Failed to obtain remote certificate"
                    Case 300
                        message = "Asynch op in progress"
                    Case 301
                        message = "login failure"
                    Case Else
                        message = ftpObj.LastErrorText
                End Select
                MessageBox.Show("DownloadUpdates: " & message, Me.Text)
                ' Exit Sub still runs the Finally block, so the session log is cleared and the
                ' connection closed on every path.
                Exit Sub
            End If

            ftpObj.ChangeRemoteDir("/workflowmodulesupgrade/" & curVersion & "/JalberioShare")
            ' The return value of ChangeRemoteDir is not used; comparing the resulting remote
            ' directory to the target confirms the folder for curVersion exists on the server.
            If (ftpObj.GetCurrentRemoteDir() = "/workflowmodulesupgrade/" & curVersion & "/JalberioShare") Then
                ' For an executable at D:\Apps\setup.exe this gives "D:\", so files land under the
                ' share folder on drive D.
                Dim rootDriveStr As String = Path.GetPathRoot(Application.ExecutablePath)

                'Start downloading all the files
                Dim localUpgradeRootLoc As String = rootDriveStr & "Jalberio Share"
                ' DownloadTree copies the whole remote subtree recursively into the local folder.
                If ftpObj.DownloadTree(localUpgradeRootLoc) <> True Then
                    MessageBox.Show(ftpObj.LastErrorText, Me.Text)
                    Exit Sub
                End If
            Else
                MessageBox.Show("Remote Directory Not Found.", Me.Text)
            End If
        Catch ex As Exception
            MessageBox.Show("DownloadUpdates: " + ex.Message, Me.Text)
        Finally
            ftpObj.ClearSessionLog()
            ftpObj.Disconnect()
        End Try
    End Sub
    ''' <summary>
    ''' Fired through the heartbeat set in Downloadupdates; DoEvents lets the form repaint because
    ''' the download blocks the UI thread.
    ''' </summary>
    Private Sub ftp_OnPercentDone(sender As Object, args As PercentDoneEventArgs) Handles ftpObj.OnPercentDone
        ProgressBar1.Value = args.PercentDone
        Application.DoEvents()
    End Sub
    Private Sub ftp_OnProgressInfo(sender As Object, args As ProgressInfoEventArgs) Handles ftpObj.OnProgressInfo
        ' Replaces the total rather than adding to it, since AsyncBytesReceived already holds the
        ' running count.
        RunningBytesTotal = ftpObj.AsyncBytesReceived
        lblBytes.Text = "Bytes/Received: " & FormatNumber(RunningBytesTotal, 0)
    End Sub
    ''' <summary>
    ''' If MWFMsys already exists the user must confirm an upgrade, and cancelling also skips the
    ''' connection file update; otherwise new databases are created and activation codes refreshed.
    ''' </summary>
    Private Sub SQLScripts()
        lblProgress.Text = lblProgress.Text + " for " + curVersion

        If cls.CheckIfJalberioDBInstalled("MWFMsys", ConnString()) = True Then
            Dim result As DialogResult = MessageBox.Show("Another Jalberio database is installed on your server, Jalberio will upgrade to " + curVersion + ".", Me.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Information)
            If result = DialogResult.OK Then
                UpgradeExistingJalberioDatabase(curVersion)
            Else
                Exit Sub
            End If
        Else
            InstallNewDB(curVersion)
            setNewActivationCode()
        End If

        UpdateINIFile(cbSQLServer.Text)
    End Sub
    ''' <summary>
    ''' Aborts when the share folder exists on more than one drive, because ExecuteSQLScripts takes
    ''' scripts from the first drive it finds them on.
    ''' </summary>
    Sub UpgradeExistingJalberioDatabase(sVersion As String)
        'need to check if multiple Jalberio share folder exist and alert user to remove it and re-run the setup
        If MultipleJalberioShareFolderExist() = True Then
            MessageBox.Show("Multiple Jalberio Share folder exists, please remove and re-run the installer.", Me.Text)
            Exit Sub
        End If
        Try
            Using sqlMasterCon As New SqlConnection(ConnString("MWFMSys"))
                ' Only registered databases that still exist on the server as user databases are
                ' upgraded.
                Using sqlCmd As New SqlCommand("Select db_AM,dbVersion from tbl_TableInfo WHERE db_AM IN (Select Name FROM sys.databases WHERE database_id>4)", sqlMasterCon)
                    sqlMasterCon.Open()
                    Dim myReader As SqlDataReader = sqlCmd.ExecuteReader(CommandBehavior.Default)
                    If myReader.HasRows Then
                        ' The system database is upgraded once before the registered databases are
                        ' processed.
                        ExecuteSQLScripts("MWFMSys", "Upgrade")
                        Do While myReader.Read()
                            Try
                                ' Each registered database is upgraded in its own Try, so one
                                ' failure is reported and the loop moves on; ExecuteSQLScripts
                                ' picks MWFMData.sql for names containing "MWFMData" and
                                ' MWFMSys.sql for any other name.
                                ExecuteSQLScripts(myReader(0).ToString, "Upgrade")
                                ' RelinkSQLID is reset to 0 for each database whose upgrade call
                                ' returned without throwing.
                                cls.RunQuery("UPDATE tbl_TableInfo SET RelinkSQLID=0 WHERE db_AM='" & myReader(0).ToString.Replace("'", "''") & "'", ConnString("MWFMSys"))
                            Catch ex2 As Exception
                                MessageBox.Show(myReader(0).ToString & ": " + ex2.Message, Me.Text)
                            End Try
                        Loop
                    End If
                End Using
            End Using
        Catch ex As Exception
            cls.ScriptLog("Unable to upgrade the Jalberio databases: " & ex.Message)
            MessageBox.Show("Unable to upgrade the Jalberio databases: " + ex.Message, Me.Text)
        End Try
    End Sub
    ''' <summary>
    ''' For each registered user database, reads the first tbl_DataDictionary row whose activation
    ''' code has a dash after its first character and passes its CompanyID and Org_ID on; every
    ''' exception here is swallowed, so this step never interrupts the install.
    ''' </summary>
    Private Sub setNewActivationCode()
        Try
            Using sqlMasterCon As New SqlConnection(ConnString("MWFMSys"))
                Using sqlCmd As New SqlCommand("Select db_AM from tbl_TableInfo WHERE db_AM IN (Select Name FROM sys.databases WHERE database_id>4)", sqlMasterCon)
                    sqlMasterCon.Open()
                    Dim myReader As SqlDataReader = sqlCmd.ExecuteReader(CommandBehavior.Default)
                    If myReader.HasRows() Then
                        Do While myReader.Read
                            Using sqlDataCon As New SqlConnection(ConnString(myReader(0).ToString))
                                Using sqlCmd2 As New SqlCommand("Select CompanyID, Org_ID from tbl_DataDictionary as dd Where CHARINDEX('-',sActivationCode)>1", sqlDataCon)
                                    sqlDataCon.Open()
                                    Dim myReader2 As SqlDataReader = sqlCmd2.ExecuteReader(CommandBehavior.Default)
                                    If myReader2.HasRows() Then
                                        myReader2.Read()
                                        GetMCMSCompanyInfo(myReader2(0), myReader2(1).ToString, myReader(0).ToString)
                                    End If
                                End Using
                            End Using
                        Loop
                    End If
                End Using
            End Using
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Requests a new activation code first and only logs when none comes back, then fetches the
    ''' company record; the databases are changed only when exactly one record is returned.
    ''' </summary>
    Private Sub GetMCMSCompanyInfo(CompanyID As Integer, NPSNumber As String, dbname As String)
        Dim companydt As DataTable = Nothing
        Dim mcmsapi As New IxteTec.MCMS

        ' Not inside the Try below, so an exception here propagates to setNewActivationCode, which
        ' swallows it.
        companydt = mcmsapi.GetNewActivationCode(CompanyID, NPSNumber, "")

        If companydt Is Nothing OrElse companydt.Rows.Count = 0 Then
            cls.ScriptLog("Unable to acquire activation code for CompanyID - " & CompanyID & " and NPSNumber - " & NPSNumber)
        End If

        Try
            companydt = mcmsapi.GetCompanyInfo(CompanyID, NPSNumber, "")
            If companydt Is Nothing Then
                Exit Sub
            End If
            If companydt.Rows.Count = 1 Then
                For Each row As DataRow In companydt.Rows
                    Dim query As String
                    ' The Update has no WHERE clause, so every row of tbl_DataDictionary in dbname
                    ' receives the returned CompanyID, serial number and activation code.
                    query = "Update tbl_DataDictionary Set CompanyID=" & row.Item("CompanyID") & ", sSerialNo='" & row.Item("SerialNo").ToString.Replace("'", "''") & "', sActivationCode='" & row.Item("ActivationCode").ToString.Replace("'", "''") & "' "
                    cls.RunQuery(query, ConnString(dbname))
                Next
                cls.ScriptLog("Product Activated")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles three databases, creating each only when it is missing; the system database gets
    ''' both script sets and a tbl_TableInfo row registering MWFMData with the chosen server and MIP
    ''' names and version '0'.
    ''' </summary>
    Sub InstallNewDB(sVersion As String)
        Dim serverConnString As String = ConnString()
        Dim sqlQuery As String
        Dim DatabaseName As String = "MWFMSys"

        If cls.CheckIfJalberioDBInstalled(DatabaseName, serverConnString) = False Then
            If cls.CreateNewDatabase(DatabaseName, serverConnString) = True Then
                ExecuteSQLScripts(DatabaseName, "New")
                ExecuteSQLScripts(DatabaseName, "Upgrade")
                sqlQuery = "INSERT INTO tbl_TableInfo (db_Server, db_MIP, db_AM, db_Type, dbVersion, feVersion, updType, RelinkSQLID, tcVersion) "
                sqlQuery &= "VALUES ('" & cbSQLServer.Text.Replace("'", "''") & "', '" & cbMIP.Text.Replace("'", "''") & "','MWFMData',1,'0','0','N/A',0,0)"
                cls.RunQuery(sqlQuery, ConnString(DatabaseName))
            End If
        End If

        ' The attachment database receives only its creation script.
        DatabaseName = "MWFMAttachment"
        If cls.CheckIfJalberioDBInstalled(DatabaseName, serverConnString) = False Then
            If (cls.CreateNewDatabase(DatabaseName, serverConnString) = True) Then
                ExecuteSQLScripts(DatabaseName, "New")
            End If
        End If

        DatabaseName = "MWFMData"
        ' An existing data database ends the method, so version stamping, segment updates and
        ' organization import run only for a newly created one.
        If cls.CheckIfJalberioDBInstalled(DatabaseName, serverConnString) = True Then
            Exit Sub
        End If

        If cls.CreateNewDatabase(DatabaseName, serverConnString) = True Then
            ExecuteSQLScripts(DatabaseName, "New")
            ExecuteSQLScripts(DatabaseName, "Upgrade")
            ' sVersion must be at least 10 characters or Substring throws; for "9.10.11223" the
            ' version is "9.10" and the build "11223", the fifth character being skipped.
            cls.RunQuery("UPDATE tbl_DataDictionary SET sVersion='" & sVersion.Substring(0, 4).Replace("'", "''") & "', sBuild='" & sVersion.Substring(5, 5).Replace("'", "''") & "'", ConnString(DatabaseName))
            cls.UpdateSegments(ConnString(DatabaseName))
            ' Copies organization details from the database chosen in the MIP box into MWFMData.
            UpdateSageOrgIDandName(cbMIP.Text)
        End If
    End Sub
    ''' <summary>
    ''' Overwrites the connection file on every drive that already has one, because the StreamWriter
    ''' truncates before writing; if none exists a new file is written only on the first drive whose
    ''' Setup folder holds wssetup.msi, and nothing is written if neither is found.
    ''' </summary>
    Sub UpdateINIFile(serverName As String)
        Dim drives As String()
        Dim iniFileLoc As String
        Dim fileExist As Boolean = False

        Try

            'assign drives array
            drives = System.IO.Directory.GetLogicalDrives()
            For Each d As String In drives
                iniFileLoc = d + "Jalberio Share\Setup\connection.ini"
                If System.IO.File.Exists(iniFileLoc) Then
                    Using sw As New StreamWriter(iniFileLoc)
                        sw.Write(serverName)
                    End Using
                    fileExist = True
                End If
            Next

            'After completing the ini file replacement, write a new file on the drive, if found.
            If fileExist = False Then
                For Each d As String In drives
                    iniFileLoc = d + "Jalberio Share\Setup\wssetup.msi"
                    If System.IO.File.Exists(iniFileLoc) Then
                        System.IO.File.WriteAllText(d + "Jalberio Share\Setup\connection.ini", serverName)
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text)
        End Try
    End Sub
    ''' <summary>
    ''' Counts the drives whose root contains the share folder; an exception shows a message and the
    ''' function then returns the default False.
    ''' </summary>
    Private Function MultipleJalberioShareFolderExist() As Boolean
        Try
            Dim foundCount As Integer
            For Each drive As String In System.IO.Directory.GetLogicalDrives()

                If System.IO.Directory.Exists(drive + "Jalberio Share") Then
                    foundCount += 1
                End If
            Next
            If foundCount > 1 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text)
        End Try
    End Function
    ''' <summary>
    ''' Scans logical drives in order and uses only the first drive on which the chosen script
    ''' exists, returning right after it; no script on any drive, or an unknown ActionType that
    ''' leaves the file name empty, also ends in the default False.
    ''' </summary>
    Private Function ExecuteSQLScripts(dbName As String, ActionType As String) As Boolean
        Dim sqlFileName As String = ""
        Dim ScriptContents As String = ""
        Dim totalScripts As Integer

        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            For Each sqlDrive As String In System.IO.Directory.GetLogicalDrives()
                Select Case ActionType
                    Case "New"
                        sqlFileName = sqlDrive & "Jalberio Share\Autoupdates\SQLScript\" & dbName & "_CreateDatabase.sql"
                    Case "Upgrade"
                        If dbName.Contains("MWFMData") Then
                            sqlFileName = sqlDrive & "Jalberio Share\Autoupdates\SQLScript\MWFMData.sql"
                        Else
                            sqlFileName = sqlDrive & "Jalberio Share\Autoupdates\SQLScript\MWFMSys.sql"
                        End If
                End Select

                If File.Exists(sqlFileName) Then
                    Dim sr As New StreamReader(sqlFileName)
                    ScriptContents = sr.ReadToEnd()
                    sr.Close()
                    If ScriptContents <> "" Then
                        ' GO is a batch separator and not T-SQL, so the script is split on lines
                        ' that consist only of GO in any case, and each batch is sent on its own.
                        Dim statements() As String =
                                      System.Text.RegularExpressions.Regex.Split(ScriptContents,
                                      "^\s*GO\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
                                      System.Text.RegularExpressions.RegexOptions.Multiline)
                        For Each statement As String In statements
                            ' The count includes blank batches that are skipped, so the logged
                            ' total can exceed the number of batches actually sent.
                            totalScripts += 1
                            If (statement.Trim() <> "") Then
                                ' processscript catches its own errors, so a failing batch does
                                ' not stop the remaining ones and this method still returns True.
                                processscript(statement, dbName, ActionType)
                            End If
                        Next
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                        cls.ScriptLog("SQL script completed for " & dbName & " action type is " & ActionType & ". Total scripts executed - " & totalScripts & ".")
                        Return True
                    Else
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text)
        End Try
    End Function
    ''' <summary>
    ''' Opens a new connection to the target database for each batch; a failure logs the full batch
    ''' text and shows a message box per failing batch.
    ''' </summary>
    Private Sub processscript(sqlscript As String, dbName As String, ActionType As String)
        Try
            Using con = New SqlConnection(ConnString(dbName))
                Using cmd = New SqlCommand(sqlscript, con)
                    cmd.Connection.Open()
                    cmd.ExecuteNonQuery()
                    cmd.Connection.Close()
                End Using
            End Using
        Catch ex2 As Exception
            cls.ScriptLog("SQL script reported errors for database " & dbName & " action type is " & ActionType & " SQLScript - " & sqlscript)
            MessageBox.Show("Error occurred when applying script to " & dbName & ". Please review the scriptlog.txt file when setup is completed.", Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first row of tblOrgInfo from the chosen database; if there are no rows the read of
    ''' column 0 throws and the catch shows the error.
    ''' </summary>
    Sub UpdateSageOrgIDandName(MIPdb As String)
        Dim sSQL As String = "SELECT sOrgID, sOrgName, dtmFYEnd FROM tblOrgInfo"
        Dim finalOrgFormat As String
        Try
            Using con = New SqlConnection(ConnString(MIPdb))
                Using cmd = New SqlCommand(sSQL, con)
                    con.Open()
                    Using myReader = cmd.ExecuteReader()
                        myReader.Read()
                        'Start to reformat the Org ID from Sage to Jalberio. Jalberio standard is to start with three digits, then the Sage stripped (44-1234-0000) to (44-0000) is (440000)
                        'Alternatively, (44-1234-1225) strips the first four digits to (12251225). The final format will be ###XXXX where ### is the state code then the rest can be whatever.
                        If (Mid(CType(myReader(0), String), 7, 4) = "0000" Or Mid(CType(myReader(0), String), 7, 4) = "1234") Then
                            finalOrgFormat = Strings.Left(myReader(0).ToString, 3) & Strings.Right(myReader(0).ToString, 5)
                        Else
                            finalOrgFormat = Strings.Left(myReader(0).ToString, 3) & Mid(myReader(0).ToString, 6, 5)
                        End If

                        ' Plug the FYend and the ORG name into tbl_datadictionary 
                        cls.RunQuery("UPDATE tbl_DataDictionary SET Org_Id ='" & finalOrgFormat.Replace("'", "''") & "', oName = '" & myReader(1).ToString.Replace("'", "''") & "', fyend='" & myReader(2) & "'", ConnString("MWFMData"))
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("Error occured while getting Sage organization ID: " + ex.Message, Me.Text)
        End Try
    End Sub
    ''' <summary>
    ''' After the user agrees, launches the first wssetup.msi found in a Setup folder under the
    ''' share folder on any drive, passing the server name as a quoted SQLSERVERNAME property, and
    ''' closes the form without waiting for the installer.
    ''' </summary>
    Private Sub InstallWFMClient()
        Dim wsInstallArguments As String = String.Format("SQLSERVERNAME=""{0}""", cbSQLServer.Text)
        Dim validFoundInstaller As String

        Dim result As DialogResult = MessageBox.Show("Install Workflow Modules Client Application Now?", "Jalberio, Inc.", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = DialogResult.No Then
            Exit Sub
        End If

        For Each wsDrive As String In System.IO.Directory.GetLogicalDrives()
            validFoundInstaller = wsDrive & "Jalberio Share\Setup\wssetup.msi"
            Try
                If IO.File.Exists(validFoundInstaller) Then
                    Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo()
                    psi.FileName = validFoundInstaller
                    psi.Arguments = wsInstallArguments
                    psi.UseShellExecute = True
                    psi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal
                    System.Diagnostics.Process.Start(psi)
                    ' Closing here ends the form before RunWorkerCompleted calls Application.Exit.
                    Me.Close()
                    Exit Sub
                End If
            Catch ex As Exception
                MessageBox.Show(validFoundInstaller & ": " + ex.Message, Me.Text)
                Exit Sub
            End Try
        Next
        ' Reached only when no drive has the installer; the message shows the path tried on the
        ' last drive.
        MessageBox.Show("Unable to find the workstation installer: " & validFoundInstaller)
    End Sub

    ''' <summary>
    ''' Connects to the FTP server, downloads UpdateInfo.txt beside the executable and takes its
    ''' first line as the version; the full line becomes the window title, while curVersion keeps
    ''' only the part after "Version: ".
    ''' </summary>
    Private Function FetchLatestVersion() As Boolean
        Try
            Dim hostname As String = "downloads.example"
            Dim userName As String = "ftp_guest"
            Dim password As String = "<ftp-password>"

            ftpObj.UnlockComponent(chilkatLicense)
            ftpObj.EnableEvents = True
            ftpObj.HeartbeatMs = 100
            ftpObj.Hostname = hostname
            ftpObj.Username = userName
            ftpObj.Password = password
            ftpObj.Passive = True

            If (ftpObj.Connect() <> True) Then
                Dim failReason = ftpObj.ConnectFailReason
                ' Only the numeric fail reason is shown here, unlike the text mapping in
                ' Downloadupdates.
                MessageBox.Show("Unable to connect: " & failReason, Me.Text)
                Return False
            End If

            ' The result of ChangeRemoteDir is not checked; if the folder is missing, the GetFile
            ' call below fails and its error is shown.
            ftpObj.ChangeRemoteDir("/workflowmodulesupgrade/common/")
            Dim localUpgradeFileLoc As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\UpdateInfo.txt"
            If ftpObj.GetFile("UpdateInfo.txt", localUpgradeFileLoc) <> True Then
                MessageBox.Show(ftpObj.LastErrorText, Me.Text)
                Return False
            Else
                Dim myReader As StreamReader = File.OpenText(localUpgradeFileLoc)
                curVersion = myReader.ReadLine
                myReader.Close()
                Me.Text = "Jalberio Server - " & curVersion
                curVersion = curVersion.Replace("Version: ", "")
                ' Resets the bar, which the heartbeat events may have moved during the transfer.
                ProgressBar1.Value = 0
                Return True
            End If
        Catch ex As Exception
            MessageBox.Show("Download failed: " + ex.Message, Me.Text)
            Return False
        Finally
            ftpObj.ClearSessionLog()
            ftpObj.Disconnect()
        End Try
    End Function
End Class
