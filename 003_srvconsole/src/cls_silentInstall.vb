Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The installer form's database steps without a window. InstallType=Upgrade upgrades an existing
''' install; any other type makes a new one, without the version update that needs the FTP version.
''' It connects to sqlserver with SQL authentication and logs each step through SilentInstallLog.
''' </summary>
Public Class cls_silentInstall
    ''' <summary>
    ''' Compared case-sensitively with "Upgrade", so "upgrade", an empty value or Nothing all lead
    ''' to a new install.
    ''' </summary>
    Public Property InstallType As String
    Public Property sqlserver As String
    Public Property userid As String
    Public Property password As String
    Public Property MIPDB As String

    Private cls As New cls_Common

    Public Sub SilentInstall()
        SilentInstallLog("Silent install started: InstallType=" & InstallType & " SQLServerName=" & sqlserver & " MIPDB=" & MIPDB)
        ' An exception that escapes a step ends the remaining steps, for example a failed INSERT
        ' into tbl_TableInfo or a missing MWFMSys during an upgrade. Databases made before it
        ' stay, and the failure reaches only the log, never the caller.
        Try
            If InstallType = "Upgrade" Then
                UpgradeExistingJalberioDatabase()
            Else
                InstallNewDB()
            End If
            SilentInstallLog("Silent install completed.")
        Catch ex As Exception
            SilentInstallLog("Silent install failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each line goes to the console first, so it is still seen when SilentInstallLog.txt in the
    ''' current directory can't be written; a failed write is swallowed and the install carries on.
    ''' </summary>
    Public Sub SilentInstallLog(msg As String)
        Dim line As String = "Date/Time:" & Date.Now & " - " & msg
        Console.WriteLine(line)
        Try
            File.AppendAllText(System.Environment.CurrentDirectory + "\" + "SilentInstallLog" + ".txt", line & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' With no DatabaseName, no InitialCatalog is set, so the existence checks and CREATE DATABASE
    ''' run in the login's default database. The string is rebuilt on each call from the current
    ''' property values.
    ''' </summary>
    Private Function ConnString(Optional DatabaseName As String = "") As String
        Dim sConn As New SqlConnectionStringBuilder()
        sConn.DataSource = sqlserver
        sConn.UserID = If(userid, "")
        sConn.Password = If(password, "")
        If DatabaseName <> "" Then
            sConn.InitialCatalog = DatabaseName
        End If
        Return sConn.ConnectionString
    End Function

    ''' <summary>
    ''' MWFMSys, MWFMAttachment and MWFMData are handled in that order, and each block runs only
    ''' when CreateDatabase has just made its database, so a rerun leaves existing databases and
    ''' their scripts alone. A Nothing MIPDB is registered as an empty string.
    ''' </summary>
    Private Sub InstallNewDB()
        If CreateDatabase("MWFMSys") Then
            ExecuteSQLScripts("MWFMSys", "New")
            ExecuteSQLScripts("MWFMSys", "Upgrade")
            cls.RunQuery("INSERT INTO tbl_TableInfo (db_Server, db_MIP, db_AM, db_Type, dbVersion, feVersion, updType, RelinkSQLID, tcVersion) " &
                         "VALUES (@server, @mip, 'MWFMData', 1, '0', '0', 'N/A', 0, 0)", ConnString("MWFMSys"),
                         New SqlParameter("@server", sqlserver), New SqlParameter("@mip", If(MIPDB, "")))
            SilentInstallLog("MWFMSys registers MWFMData for " & sqlserver & " and MIP database " & MIPDB & ".")
        End If

        If CreateDatabase("MWFMAttachment") Then
            ExecuteSQLScripts("MWFMAttachment", "New")
        End If

        If CreateDatabase("MWFMData") Then
            ExecuteSQLScripts("MWFMData", "New")
            ExecuteSQLScripts("MWFMData", "Upgrade")
            cls.UpdateSegments(ConnString("MWFMData"))
            SilentInstallLog("Segments updated.")
        End If
    End Sub

    ''' <summary>
    ''' Gives True only when the database was absent and is now created. If the existence check
    ''' itself fails, CheckIfJalberioDBInstalled logs to scriptlog.txt and answers False, so
    ''' creation is still tried.
    ''' </summary>
    Private Function CreateDatabase(DatabaseName As String) As Boolean
        If cls.CheckIfJalberioDBInstalled(DatabaseName, ConnString()) Then
            SilentInstallLog(DatabaseName & " is already installed.")
            Return False
        End If
        If cls.CreateNewDatabase(DatabaseName, ConnString()) = False Then
            SilentInstallLog("Unable to create " & DatabaseName & ", see scriptlog.txt.")
            Return False
        End If
        SilentInstallLog(DatabaseName & " created.")
        Return True
    End Function

    Private Sub UpgradeExistingJalberioDatabase()
        ' database_id>4 leaves out the system databases, so only registered names that still exist
        ' as user databases are upgraded; a row whose database was dropped falls out here.
        Dim registered As DataTable = cls.RunQueryReturnDataTable("Select db_AM from tbl_TableInfo WHERE db_AM IN (Select Name FROM sys.databases WHERE database_id>4)", ConnString("MWFMSys"))
        If registered.Rows.Count = 0 Then
            SilentInstallLog("MWFMSys registers no database to upgrade.")
            Exit Sub
        End If
        ' MWFMSys is upgraded once, ahead of every registered database; a failed RelinkSQLID reset
        ' is logged and the loop moves on to the next name.
        ExecuteSQLScripts("MWFMSys", "Upgrade")
        For Each row As DataRow In registered.Rows
            Dim dbName As String = row(0).ToString
            ExecuteSQLScripts(dbName, "Upgrade")
            Try
                cls.RunQuery("UPDATE tbl_TableInfo SET RelinkSQLID=0 WHERE db_AM=@db", ConnString("MWFMSys"), New SqlParameter("@db", dbName))
                SilentInstallLog("RelinkSQLID reset for " & dbName & ".")
            Catch ex As Exception
                SilentInstallLog(dbName & ": " & ex.Message)
            End Try
        Next
    End Sub

    ' Runs the script from the Jalberio Share as the form does, statement by statement between GO
    ' lines; a failing statement is logged and the rest still run.
    Private Sub ExecuteSQLScripts(dbName As String, ActionType As String)
        ' New uses the database name plus _CreateDatabase.sql, e.g.
        ' MWFMAttachment_CreateDatabase.sql. Upgrade picks by a case-sensitive name test, so
        ' MWFMData2 runs MWFMData.sql while MWFMSys or any other name runs MWFMSys.sql.
        Dim scriptName As String = dbName & "_CreateDatabase.sql"
        If ActionType = "Upgrade" Then
            scriptName = If(dbName.Contains("MWFMData"), "MWFMData.sql", "MWFMSys.sql")
        End If
        ' Drives are tried in the order GetLogicalDrives gives them, and only the first drive that
        ' holds the script is used.
        For Each sqlDrive As String In Directory.GetLogicalDrives()
            Dim sqlFileName As String = sqlDrive & "Jalberio Share\Autoupdates\SQLScript\" & scriptName
            If File.Exists(sqlFileName) Then
                ' A separator is a line holding only GO in any case, so "CREATE TABLE t(x int)", a
                ' line "go", a line "GO" and "SELECT 1" give two statements once blank pieces are
                ' dropped; a line such as "GO 5" stays inside a statement.
                Dim statements = Regex.Split(File.ReadAllText(sqlFileName), "^\s*GO\s*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Where(Function(s) s.Trim() <> "").ToList()
                Dim failed As Integer = 0
                For Each statement In statements
                    Try
                        cls.RunQuery(statement, ConnString(dbName))
                    Catch ex As Exception
                        failed += 1
                        SilentInstallLog("SQL script reported errors for database " & dbName & " action type is " & ActionType & ": " & ex.Message & " SQLScript - " & statement.Trim())
                    End Try
                Next
                SilentInstallLog("SQL script completed for " & dbName & " action type is " & ActionType & ". Total scripts executed - " & statements.Count & ", failed - " & failed & ".")
                Exit Sub
            End If
        Next
        ' A missing script is only logged, so the caller goes on as if it had run.
        SilentInstallLog("SQL script " & scriptName & " not found in the Jalberio Share.")
    End Sub
End Class
