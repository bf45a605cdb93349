' Stand-in for Microsoft SQL Server, which can't be had on these machines. It listens on loopback
' port 1433 (IPv4 and IPv6), speaks enough TDS 7.4 for Mono's SqlClient (PRELOGIN without
' encryption, LOGIN7 for any SQL login, SQL batches and sp_executesql calls) and runs each
' statement on SQLite, one file per database in the data folder named on its command line.
' It carries only the T-SQL that the installers, their tests and the sample scripts send: CREATE and
' DROP DATABASE, sys.databases, master.dbo.syslogins, sp_addlogin, sp_addsrvrolemember,
' IF [NOT] EXISTS (...) ahead of a statement, CHARINDEX, and names written with dbo. or in [brackets].
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Public DataDir As String

    Sub Main(args As String())
        DataDir = Path.GetFullPath(If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "backend-stubs", "sql")))
        Directory.CreateDirectory(DataDir)
        Using master As New SqliteConnection("Data Source=" & DatabaseFile("master"))
            master.Open()
            Using cmd = master.CreateCommand()
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS databases (database_id INTEGER PRIMARY KEY, name TEXT COLLATE NOCASE UNIQUE);" &
                    "INSERT OR IGNORE INTO databases VALUES (1, 'master'), (2, 'tempdb'), (3, 'model'), (4, 'msdb');" &
                    "CREATE TABLE IF NOT EXISTS syslogins (name TEXT COLLATE NOCASE UNIQUE, loginname TEXT, password TEXT, sysadmin INTEGER DEFAULT 0)"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        For Each address In {IPAddress.Loopback, IPAddress.IPv6Loopback}
            Dim listener As New TcpListener(address, 1433)
            listener.Start()
            Call New Thread(Sub()
                                Do
                                    Dim client = listener.AcceptTcpClient()
                                    Call New Thread(AddressOf New Session(client).Run) With {.IsBackground = True}.Start()
                                Loop
                            End Sub).Start()
        Next
        Console.WriteLine("SQL Server stand-in on port 1433, databases in " & DataDir)
    End Sub

    Public Function DatabaseFile(name As String) As String
        Return Path.Combine(DataDir, name.ToLowerInvariant() & ".db")
    End Function
End Module
