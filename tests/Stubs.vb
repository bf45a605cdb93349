Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

' The installer and console tests share the SQL Server stand-in and the Jalberio Share.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests need of the running stand-ins (bash stubs/start).</summary>
Friend Module Stubs
    Public ReadOnly State As String = If(Environment.GetEnvironmentVariable("BACKEND_STUBS"), "/tmp/backend-stubs")
    Public ReadOnly Web As String = Path.Combine(State, "web")
    Public ReadOnly Share As String = "/Jalberio Share"

    ' Writes a reply file for the web services stand-in.
    Public Sub Reply(requestPath As String, content As String)
        Dim file = Path.Combine(Web, requestPath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, content)
    End Sub

    Public Function Posted() As String
        Return IO.File.ReadAllText(Path.Combine(Web, "posted.txt"))
    End Function

    Public Function Requested() As String
        Return IO.File.ReadAllText(Path.Combine(Web, "requested.txt"))
    End Function

    Public Function ConnString(Optional database As String = "") As String
        Return New SqlConnectionStringBuilder With {.DataSource = "localhost", .UserID = "sa", .Password = "stub", .InitialCatalog = database}.ConnectionString
    End Function

    Public Function Query(sql As String, Optional database As String = "", Optional parameter As SqlParameter = Nothing) As DataTable
        Dim table As New DataTable
        Using adapter As New SqlDataAdapter(sql, ConnString(database))
            If parameter IsNot Nothing Then adapter.SelectCommand.Parameters.Add(parameter)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    ' A server with none of the product's databases and a sample MIP database (a Sage org).
    Public Sub ResetServer()
        SqlConnection.ClearAllPools()
        For Each name In {"MWFMSys", "MWFMAttachment", "MWFMData", "MWFMData_Old", "SampleMIP"}
            Query("IF EXISTS (SELECT * FROM sys.databases WHERE name = @name) DROP DATABASE [" & name & "]", "", New SqlParameter("@name", name))
        Next
        Query("CREATE DATABASE [SampleMIP]")
        Query("CREATE TABLE tblOrgInfo (sOrgID NVARCHAR(20), sOrgName NVARCHAR(100), dtmFYEnd DATETIME)", "SampleMIP")
        Query("INSERT INTO tblOrgInfo (sOrgID, sOrgName, dtmFYEnd) VALUES ('44-1234-0000', 'Sample Organization', '2026-06-30')", "SampleMIP")
    End Sub

    ' The version's share as the installer downloads it, for the steps that read its scripts.
    Public Sub CopyShare()
        Dim source = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/ftp/workflowmodulesupgrade/2026.12001/JalberioShare"))
        For Each file In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim target = Share & file.Substring(source.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target, True)
        Next
    End Sub
End Module
