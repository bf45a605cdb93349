Imports System.IO
Imports Xunit

''' <summary>srvconsole.exe run as mod_Main starts it, against the SQL Server stand-in.</summary>
Public Class SilentInstallTests
    ' Runs the console in a folder of its own and returns its log, which it also prints.
    Private Shared Function RunConsole(ParamArray arguments As String()) As String
        ' A fresh temporary folder per run, so the log read back holds only this run.
        Dim folder = Path.Combine(Path.GetTempPath(), "srvconsole-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The arguments are joined with single spaces and not quoted, so no value may contain a
        ' space.
        Dim start As New ProcessStartInfo("mono", """" & GetType(srvconsole.cls_silentInstall).Assembly.Location & """ " & String.Join(" ", arguments)) With {
            .WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all lets Mono resolve the console's Windows-style paths on this file system.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using console = Process.Start(start)
            ' The output is read to the end before WaitForExit, so a full output pipe cannot hold
            ' the process up.
            Dim printed = console.StandardOutput.ReadToEnd()
            console.WaitForExit()
            Dim log = File.ReadAllText(Path.Combine(folder, "SilentInstallLog.txt"))
            ' Whatever the console prints must match its log file exactly.
            Assert.Equal(log, printed)
            Return log
        End Using
    End Function

    Private Shared Function Install(type As String) As String
        ' The same arguments serve both install types. Only InstallType changes.
        Return RunConsole("InstallType=" & type, "SQLServerName=localhost", "UserID=sa", "Password=stub", "MIPDB=SampleMIP")
    End Function

    <Fact>
    Public Sub NewInstallMakesTheDatabasesAndRegistersTheMipDatabase()
        Stubs.ResetServer()
        Stubs.CopyShare()
        Dim log = Install("New")
        For Each database In {"MWFMSys", "MWFMAttachment", "MWFMData"}
            Assert.Contains(database & " created.", log)
        Next
        ' After creating the databases, the new install runs the upgrade scripts on MWFMData. The
        ' test expects three of them, with none failing.
        Assert.Contains("SQL script completed for MWFMData action type is Upgrade. Total scripts executed - 3, failed - 0.", log)
        Assert.Equal({"localhost", "SampleMIP", "MWFMData"}, Stubs.Query("SELECT db_Server, db_MIP, db_AM FROM tbl_TableInfo", "MWFMSys").Rows(0).ItemArray)
        ' The data is expected to hold two active segments.
        Assert.Equal(2, Stubs.Query("SELECT * FROM tbl_Segments WHERE bActive = 1", "MWFMData").Rows.Count)
    End Sub

    <Fact>
    Public Sub UpgradeLogsAFailingStatementAndGoesOn()
        Stubs.ResetServer()
        Stubs.CopyShare()
        Install("New")
        ' An empty database is registered as a second entry, so the upgrade scripts fail on it
        ' while still running on MWFMData.
        Stubs.Query("CREATE DATABASE [MWFMData_Old]")
        Stubs.Query("INSERT INTO tbl_TableInfo (db_AM, RelinkSQLID) VALUES ('MWFMData_Old', 1)", "MWFMSys")
        ' Every registered entry is flagged for relinking and set back to version 0.
        Stubs.Query("UPDATE tbl_TableInfo SET RelinkSQLID = 1, dbVersion = '0'", "MWFMSys")
        Dim log = Install("Upgrade")
        Assert.Contains("SQL script reported errors for database MWFMData_Old action type is Upgrade", log)
        Assert.Contains("SQL script completed for MWFMData action type is Upgrade. Total scripts executed - 3, failed - 0.", log)
        Assert.Contains("RelinkSQLID reset for MWFMData_Old.", log)
        ' A failing database still has its flag cleared, so the sum over all entries is 0.
        Assert.Equal("0", Stubs.Query("SELECT SUM(RelinkSQLID) FROM tbl_TableInfo", "MWFMSys").Rows(0)(0).ToString())
        Assert.Equal("2026.12001", Stubs.Query("SELECT dbVersion FROM tbl_TableInfo WHERE db_AM = 'MWFMData'", "MWFMSys").Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub WithoutAServerOnlyTheUsageIsLogged()
        ' No SQLServerName is given, so the console logs only its usage line.
        Dim log = RunConsole("InstallType=Upgrade", "UserID=sa")
        Assert.Equal(1, log.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        ' The line shows the server defaulting to (local) and the user and password replaced by
        ' XXXX.
        Assert.Contains("ArgumentList InstallType=Upgrade SQLServerName=(local) UserID=XXXX Password=XXXX", log)
    End Sub
End Class
