Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports srvsetup
Imports Xunit

''' <summary>
''' The installer form under Xvfb with the stand-ins running. The tests call the steps that the
''' Install button chains, short of the message boxes, which would wait for ever here.
''' </summary>
Public Class ServerInstallerTests
    Private Shared Function NewForm() As frmServerInstaller
        ' Show raises the form's Load event, so each test starts from a form in its loaded state.
        Dim form As New frmServerInstaller
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' SQL authentication with the same login as Stubs.ConnString, against SampleMIP, the MIP
    ''' database that ResetServer creates.
    ''' </summary>
    Private Shared Function OpenForm() As frmServerInstaller
        Dim form = NewForm()
        form.cbSQLServer.Text = "localhost"
        form.cbTrusted.Checked = False
        form.tbUserID.Text = "sa"
        form.tbPassword.Text = "stub"
        form.cbMIP.Text = "SampleMIP"
        Return form
    End Function

    Private Shared Function Run(form As frmServerInstaller, method As String, ParamArray args As Object()) As Object
        ' Reflection reaches the form's private steps. A wrong name makes GetMethod return Nothing
        ' and the test fail with NullReferenceException. An exception inside a step reaches the
        ' test wrapped in TargetInvocationException.
        Return GetType(frmServerInstaller).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(form, args)
    End Function

    Private Shared Sub Shell(command As String)
        ' The command is wrapped in double quotes for sh -c, so it may hold only single quotes.
        Process.Start("sh", "-c """ & command & """").WaitForExit()
    End Sub

    Private Shared Function Value(sql As String, database As String) As String
        ' Returns the first cell of the first row as text. It throws if the query returns no rows.
        Return Stubs.Query(sql, database).Rows(0)(0).ToString()
    End Function

    <Fact>
    Public Sub StartReadsTheVersionAndTheSavedServer()
        ' Mono finds the form's relative C:\ path as one file name in the current folder, and opens
        ' it only where the folders of the mapped path exist too.
        Directory.CreateDirectory("C:/Jalberio Share/Setup")
        ' Inside single quotes the backslashes stay literal, so the file name itself holds them,
        ' as Mono looks it up.
        Shell("echo SAVEDSERVER > 'C:\Jalberio Share\Setup\connection.ini'")
        Try
            Using form = NewForm()
                Assert.Equal("Jalberio Server - Version: 2026.12001", form.Text)
                Assert.Equal("SAVEDSERVER", form.cbSQLServer.Text)
                Assert.True(form.btnInstall.Enabled)
                ' The form is expected to load four images into its list.
                Assert.Equal(4, form.ImageList1.Images.Count)
                Assert.NotNull(form.PictureBox1.Image)
            End Using
        Finally
            ' This removes both the file with the backslashed name and the C: folder tree created
            ' above.
            Shell("rm -r 'C:\Jalberio Share\Setup\connection.ini' C:")
        End Try
    End Sub

    <Fact>
    Public Sub WindowsAuthenticationTogglesUserAndPassword()
        Using form = NewForm()
            form.cbTrusted.Checked = False
            ' With the check box cleared, both fields take input.
            Assert.True(form.tbUserID.Enabled AndAlso form.tbPassword.Enabled)
            form.cbTrusted.Checked = True
            Assert.False(form.tbUserID.Enabled OrElse form.tbPassword.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub MipListHoldsTheUserDatabases()
        Stubs.ResetServer()
        Using form = OpenForm()
            ' The DropDown handler is called directly, with the combo box as sender, to fill the
            ' list without opening it.
            Run(form, "cbMIP_DropDown", form.cbMIP, EventArgs.Empty)
            Assert.Contains("SampleMIP", form.cbMIP.Items.Cast(Of String))
            ' System databases such as master are left out of the list.
            Assert.DoesNotContain("master", form.cbMIP.Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Public Sub InstallOnANewServer()
        Stubs.ResetServer()
        ' Old share folders, shares.txt and the script log are removed first, so each assertion
        ' below sees only this run.
        If Directory.Exists(Stubs.Share) Then Directory.Delete(Stubs.Share, True)
        Dim sharePath = Path.Combine(Path.GetTempPath(), "srvsetup-share", "Jalberio Share")
        If Directory.Exists(sharePath) Then Directory.Delete(sharePath, True)
        File.Delete("shares.txt")
        File.Delete("scriptlog.txt")
        Using form = OpenForm()
            form.tbSharePath.Text = sharePath
            ' The three arguments come back in shares.txt below as one tab-separated line.
            Assert.True(form.CreateJalberioShare(form.tbSharePath.Text, "Jalberio Share", "Jalberio Share"))
            ' The connection string built for no database is handed to CreateSQLAccount, which
            ' creates the product's SQL login.
            Run(form, "CreateSQLAccount", Run(form, "ConnString", ""))
            Run(form, "Downloadupdates")
            ' The progress bar reaches 100 once the download step has finished.
            Assert.Equal(100, form.ProgressBar1.Value)
            ' The scripts step runs last, after the download.
            Run(form, "SQLScripts")
        End Using
        Assert.Equal("Jalberio Share" & vbTab & sharePath & vbTab & "Jalberio Share", File.ReadAllText("shares.txt").Trim())
        Assert.True(Directory.Exists(sharePath & "/Autoupdates/SQLScript"))
        ' The login is created as a sysadmin.
        Assert.Equal("1", Value("SELECT sysadmin FROM master.dbo.syslogins WHERE name = 'jalberiosysadmin'", ""))
        Assert.Equal(1, Stubs.Query("SELECT * FROM sys.databases WHERE name = 'MWFMAttachment'").Rows.Count)
        Dim info = Stubs.Query("SELECT db_Server, db_MIP, db_AM FROM tbl_TableInfo", "MWFMSys").Rows(0)
        Assert.Equal({"localhost", "SampleMIP", "MWFMData"}, info.ItemArray)
        Dim dictionary = Stubs.Query("SELECT sVersion, sBuild, oName, CompanyID, sSerialNo, sActivationCode FROM tbl_DataDictionary", "MWFMData").Rows(0)
        ' CompanyID comes back as an integer, while the version, build and other fields are
        ' strings.
        Assert.Equal({"2026", "12001", "Sample Organization", 101, "SN-0101", "SAMPLE-ACTIVATION-0101"}, dictionary.ItemArray)
        Assert.Equal("0", Value("SELECT COUNT(*) FROM tbl_Segments WHERE bActive <> 1", "MWFMData"))
        Assert.Equal("localhost", File.ReadAllText(Stubs.Share & "/Setup/connection.ini"))
        Assert.Contains("Product Activated", File.ReadAllText("scriptlog.txt"))
    End Sub

    <Fact>
    Public Sub UpgradeRunsTheScriptsOnEachRegisteredDatabase()
        Stubs.ResetServer()
        ' The upgrade reads its scripts from the share, so the version's share is copied there
        ' first.
        Stubs.CopyShare()
        Using form = OpenForm()
            form.InstallNewDB("2026.12001")
            ' Putting the version and relink flag back makes the upgrade redo its work, which the
            ' assertions below then check.
            Stubs.Query("UPDATE tbl_TableInfo SET RelinkSQLID = 1, dbVersion = '0'", "MWFMSys")
            Stubs.Query("UPDATE tbl_DataDictionary SET sVersion = '2025'", "MWFMData")
            form.UpgradeExistingJalberioDatabase("2026.12001")
        End Using
        ' After the upgrade the table holds the full version and RelinkSQLID is back to 0.
        Assert.Equal({"2026.12001", 0}, Stubs.Query("SELECT dbVersion, RelinkSQLID FROM tbl_TableInfo", "MWFMSys").Rows(0).ItemArray)
        Assert.Equal("2026", Value("SELECT sVersion FROM tbl_DataDictionary", "MWFMData"))
        ' A server that can't be reached is reported, in the script log and in a box answered here.
        File.Delete("scriptlog.txt")
        Using form = OpenForm(), answer As New Timer With {.Interval = 100, .Enabled = True}
            ' Every 100 ms the timer answers OK to any window other than the form. The message box
            ' that reports the failure would otherwise wait for ever. A Windows Forms timer ticks
            ' on the UI thread, so it also runs while the box's own message loop is going.
            AddHandler answer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot form).ToList().ForEach(Sub(box) box.DialogResult = DialogResult.OK)
            form.cbSQLServer.Text = "nohost.invalid"
            form.UpgradeExistingJalberioDatabase("2026.12001")
        End Using
        Assert.Contains("Unable to upgrade the Jalberio databases: ", File.ReadAllText("scriptlog.txt"))
    End Sub

    <Fact>
    Public Sub CompletedStartsTheDownloadedClientInstaller()
        If Directory.Exists(Stubs.Share) Then Directory.Delete(Stubs.Share, True)
        File.Delete("wssetup.txt")
        ' The form is not put in a Using block, because InstallWFMClient disposes of it, which the
        ' test asserts below.
        Dim form = OpenForm()
        ' The download puts the client installer in the share before the step that starts it.
        Run(form, "Downloadupdates")
        ' Answers Yes to the question and to any message box after it.
        Using answer As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler answer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot form).ToList().ForEach(Sub(box) box.DialogResult = DialogResult.Yes)
            Run(form, "InstallWFMClient")
        End Using
        Assert.True(form.IsDisposed)
        ' Waits up to 50 × 100 ms, about 5 seconds, for the started installer to write its file.
        For wait = 1 To 50
            If File.Exists("wssetup.txt") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal("wssetup.msi started with: SQLSERVERNAME=localhost", File.ReadAllText("wssetup.txt").Trim())
    End Sub

    <Fact>
    Public Sub ExitClosesTheWindow()
        Dim form = NewForm()
        form.btnClose.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub
End Class
