''' <summary>
''' Reads key=value settings from the command line and copies them onto a cls_silentInstall before
''' running its SilentInstall, or logs a usage line when no server name is given.
''' </summary>
Module mod_Main

    Sub Main()

        Dim argcmd() As String = Environment.GetCommandLineArgs
        Dim server As String = Nothing
        Dim userid As String = Nothing
        Dim password As String = Nothing
        Dim InstallType As String = Nothing
        Dim mipdb As String = Nothing

        Dim installer As New cls_silentInstall

        ' The array includes the executable path; a key matches anywhere in an argument, and a
        ' later match overwrites an earlier one.
        For Each arg As String In argcmd

            If arg.Contains("InstallType=") Then

                InstallType = arg.Replace("InstallType=", "")

            End If

            If arg.Contains("SQLServerName=") Then

                server = arg.Replace("SQLServerName=", "")

            End If

            If arg.Contains("UserID=") Then

                userid = arg.Replace("UserID=", "")

            End If
            If arg.Contains("Password=") Then

                password = arg.Replace("Password=", "")

            End If

            If arg.Contains("MIPDB=") Then

                mipdb = arg.Replace("MIPDB=", "")

            End If
        Next


        ' Visual Basic treats an empty string as equal to Nothing, so "SQLServerName=" with no
        ' value also logs usage.
        If Not server = Nothing Then

            installer.InstallType = InstallType
            installer.sqlserver = server
            installer.userid = userid
            installer.password = password
            installer.MIPDB = mipdb

            installer.SilentInstall()


        Else
            installer.SilentInstallLog("ArgumentList InstallType=Upgrade SQLServerName=(local) UserID=XXXX Password=XXXX")

        End If


    End Sub

End Module
