Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Database and script-log helpers shared by the installer form and the silent installer. It shows
''' no window: RunQuery and RunQueryReturnDataTable pass errors on to the caller, and the Boolean
''' checks log them in scriptlog.txt.
''' </summary>
Public Class cls_Common

    Public Function RunQueryReturnDataTable(query As String, connString As String) As DataTable
        Dim dt As New DataTable
        Using adapter As New SqlDataAdapter(query, connString)
            adapter.Fill(dt)
        End Using
        Return dt
    End Function

    Public Sub RunQuery(query As String, connString As String, ParamArray parameters As SqlParameter())
        Using con As New SqlConnection(connString)
            Using cmd As New SqlCommand(query, con)
                cmd.Parameters.AddRange(parameters)
                con.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function CheckIfJalberioDBInstalled(databaseName As String, serverConnString As String) As Boolean
        Try
            Using con As New SqlConnection(serverConnString)
                Using cmd As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name = @name", con)
                    cmd.Parameters.AddWithValue("@name", databaseName)
                    con.Open()
                    Return CInt(cmd.ExecuteScalar()) > 0
                End Using
            End Using
        Catch ex As Exception
            ScriptLog("Unable to look for database " & databaseName & ": " & ex.Message)
            Return False
        End Try
    End Function

    Public Function CreateNewDatabase(databaseName As String, serverConnString As String) As Boolean
        Try
            RunQuery("CREATE DATABASE [" & databaseName.Replace("]", "]]") & "]", serverConnString)
            Return True
        Catch ex As Exception
            ScriptLog("Unable to create database " & databaseName & ": " & ex.Message)
            Return False
        End Try
    End Function

    ' Assumes the MWFMData scripts define tbl_Segments and that a new database starts with every segment active.
    Public Sub UpdateSegments(connString As String)
        RunQuery("UPDATE tbl_Segments SET bActive = 1", connString)
    End Sub

    Public Sub ScriptLog(msg As String)
        Try
            File.AppendAllText(ScriptLogPath(), "Date/Time:" & Date.Now & " - " & msg & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DeleteScriptLog()
        File.Delete(ScriptLogPath())
    End Sub

    Private Function ScriptLogPath() As String
        Return System.Environment.CurrentDirectory + "\" + "scriptlog" + ".txt"
    End Function

End Class
