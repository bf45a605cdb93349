Module mod_Main

    Sub Main()

        ' The first element is the executable path, which is scanned like any other argument.
        Dim argcmd() As String = Environment.GetCommandLineArgs
        Dim server As String = Nothing
        Dim userid As String = Nothing
        Dim password As String = Nothing
        Dim InstallType As String = Nothing
        Dim mipdb As String = Nothing

        Dim ex As New cls_silentInstall

        ' A key can match anywhere in an argument, and a later match overwrites an earlier value.
        For Each argc As String In argcmd

            If argc.Contains("InstallType=") Then

                InstallType = argc.Replace("InstallType=", "")

            End If

            If argc.Contains("SQLServerName=") Then

                server = argc.Replace("SQLServerName=", "")

            End If

            If argc.Contains("UserID=") Then

                userid = argc.Replace("UserID=", "")

            End If
            If argc.Contains("Password=") Then

                password = argc.Replace("Password=", "")

            End If

            If argc.Contains("MIPDB=") Then

                mipdb = argc.Replace("MIPDB=", "")

            End If
        Next


        ' VB treats Nothing as "" here, so an empty SQLServerName= also gets only the usage
        ' message.
        If Not server = Nothing Then

            ex.InstallType = InstallType
            ex.sqlserver = server
            ex.userid = userid
            ex.password = password
            ex.MIPDB = mipdb

            ex.SilentInstall()


        Else
            ex.SilentInstallLog("ArgumentList InstallType=Upgrade SQLServerName=(local) UserID=XXXX Password=XXXX")

        End If


    End Sub

End Module
