' Stand-in for WMI's Win32_Share class (System.Management), which Mono does not implement and
' Windows file sharing, which can't be had here. It holds only what frmServerInstaller calls.
' Create answers 0 for a folder that exists, else 24 (unknown directory), and records each share
' it makes as a line in shares.txt in the current folder.
Imports System.IO

Public Class PropertyData
    Public Property Value As Object
End Class

Public Class ManagementBaseObject
    Public ReadOnly Property Properties As New Dictionary(Of String, PropertyData)(StringComparer.OrdinalIgnoreCase)

    Default Public Property Item(propertyName As String) As Object
        Get
            Return Properties(propertyName).Value
        End Get
        Set(value As Object)
            Properties(propertyName) = New PropertyData With {.Value = value}
        End Set
    End Property
End Class

Public Class ManagementClass
    Private ReadOnly className As String

    Public Sub New(path As String)
        className = path
    End Sub

    Public Function GetMethodParameters(methodName As String) As ManagementBaseObject
        Return New ManagementBaseObject
    End Function

    Public Function InvokeMethod(methodName As String, inParameters As ManagementBaseObject, options As Object) As ManagementBaseObject
        If className <> "Win32_Share" OrElse methodName <> "Create" Then
            Throw New NotSupportedException(className & "." & methodName)
        End If
        Dim result As New ManagementBaseObject
        If Directory.Exists(CStr(inParameters("Path"))) Then
            File.AppendAllText(Path.Combine(Environment.CurrentDirectory, "shares.txt"),
                               inParameters("Name") & vbTab & inParameters("Path") & vbTab & inParameters("Description") & Environment.NewLine)
            result("ReturnValue") = 0UI
        Else
            result("ReturnValue") = 24UI
        End If
        Return result
    End Function
End Class
