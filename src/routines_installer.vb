''' <summary>
''' Helpers for uninstall cleanup. Each helper either runs a shell command through cmd.exe and waits
''' for it to finish, or deletes a file or folder if it is present. Every outcome is appended as a
''' line to infra_clean.log in the temp folder.
''' </summary>
Module routines_installer

    Public Sub LogIt(ByVal sText As String)
        File.AppendAllText(Path.GetTempPath() & "infra_clean.log", sText & vbCrLf)
    End Sub

    Public Sub RunCMD(ByVal sCommandLine As String)
        Dim info As New ProcessStartInfo("cmd.exe", "/c " & sCommandLine)
        info.UseShellExecute = False
        info.CreateNoWindow = True
        Dim proc As Process = Process.Start(info)
        ' Blocks until the command ends, so calls run in order; the exit code is only logged and
        ' never returned, so callers cannot react to a failure.
        proc.WaitForExit()
        LogIt("RunCMD: " & sCommandLine & " (exit code " & proc.ExitCode & ")")
    End Sub

    Public Sub DeleteDir(ByVal sPath As String)
        If Directory.Exists(sPath) Then
            Try
                ' Recursive delete; a folder that exists but cannot be removed is logged and
                ' skipped rather than stopping the cleanup.
                Directory.Delete(sPath, True)
                LogIt("Deleted folder " & sPath)
            Catch ex As Exception
                LogIt("Cannot delete folder " & sPath & ": " & ex.Message)
            End Try
        End If
    End Sub

    Public Sub DeleteFile(ByVal sPath As String)
        If File.Exists(sPath) Then
            Try
                File.Delete(sPath)
                LogIt("Deleted file " & sPath)
            Catch ex As Exception
                LogIt("Cannot delete file " & sPath & ": " & ex.Message)
            End Try
        End If
    End Sub

    Public Sub DeleteGACFile(ByVal sAssemblyName As String)
        RunCMD("gacutil /u " & sAssemblyName)
    End Sub

    Public Sub MsiCleanByProductName(ByVal sProductName As String)
        Dim bFound As Boolean = False
        Dim uninstallKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
        If Not uninstallKey Is Nothing Then
            ' Every subkey whose DisplayName matches is uninstalled, not just the first, and the
            ' subkey name itself is passed to msiexec as the product code.
            For Each sProductCode As String In uninstallKey.GetSubKeyNames()
                Dim productKey As Microsoft.Win32.RegistryKey = uninstallKey.OpenSubKey(sProductCode)
                If productKey.GetValue("DisplayName") = sProductName Then
                    bFound = True
                    RunCMD("msiexec /x " & sProductCode & " /qn")
                End If
                productKey.Close()
            Next
            uninstallKey.Close()
        End If
        If Not bFound Then
            LogIt("No installed product named " & sProductName)
        End If
    End Sub

End Module
