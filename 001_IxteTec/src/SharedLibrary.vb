Imports System.IO
Imports System.Reflection

Public Class SharedLibrary
    ''' <summary>
    ''' Appends one line per call to ErrorLog.txt in the process's current directory, creating the
    ''' file on first use; any error while writing is silently dropped.
    ''' </summary>
    Public Sub ErrorLog(ByVal msg As String)

        Dim trace As StackTrace = New StackTrace()
        ' Frame 1 is the caller, so the log names the method that reported the error, e.g.
        ' GetSQLScripts.
        Dim method As MethodBase = trace.GetFrame(1).GetMethod()

        Try
            Dim FullPath As String = System.Environment.CurrentDirectory + "\" + "ErrorLog" + ".txt"

            If Not File.Exists(FullPath) Then
                ' Create a file to write to.
                Using sw As StreamWriter = File.CreateText(FullPath)
                    sw.WriteLine("Method Name: " & method.Name & " - " & "Date/Time:" & Date.Now & " - " & msg)
                End Using
            Else
                Using sa As StreamWriter = File.AppendText(FullPath)
                    sa.WriteLine("Method Name: " & method.Name & " - " & "Date/Time:" & Date.Now & " - " & msg)
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
