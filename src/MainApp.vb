' A command-line cleanup utility that works in two phases on either side of a reboot. Main reads
' mode letters from the first argument into the shared switches. It then uses a marker file in the
' common application data folder and a RunOnce registry value to decide which phase this run is.
' The first phase writes the marker, runs InfraCleanBeforeReboot, registers this executable in
' RunOnce with the same letters, removes an installed MSI product and asks for a reboot. When the
' rerun finds the marker but no RunOnce value, InfraCleanAfterReboot deletes folders, files and
' GAC assemblies, and finally the marker.
Imports System.IO
Imports System.Windows.Forms

Public Class MainApp

    Public Shared progDir As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
    Public Shared sysDir As String = System.Environment.GetFolderPath(Environment.SpecialFolder.System)
    Public Shared allUser As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Public Shared appDir As String = progDir & "\BelnoDex Corp"
    Public Shared dataDir As String = allUser & "\BelnoDex Corp"
    ''' <summary>
    ''' Each switch is set to 1 by Main. silentRun affects only Main. The other three are read by
    ''' InfraCleanAfterReboot on the run after the reboot.
    ''' </summary>
    Public Shared silentRun As Integer = 0
    Public Shared removeData As Integer = 0
    Public Shared removeWave As Integer = 0
    Public Shared removeApp As Integer = 0

    <STAThread()> _
    Public Shared Sub Main(ByVal args As String())
        ' Collects the letters to pass to the rerun. For example, args(0) "-sd" yields "xSD" and
        ' then " xSD", which is appended after the quoted path in RunOnce. Because it starts with
        ' "x" it is never empty, so it always gets the separating space.
        Dim sExecuteAgainArg As String = "x"

        routines_installer.LogIt(vbCrLf & "*** Logging starts ***")
        If args.Length < 1 Then
            routines_installer.LogIt("This utility cannot run without argument. For regular operation, use the argument -x")
            Exit Sub
        End If
        If args.Length > 0 Then
            ' Only args(0) is checked, case-insensitively, for a letter anywhere in it, so order
            ' does not matter. "-x" contains none of S, D, A or R and selects the default mode.
            If InStr(UCase(args(0)), "S") Then
                silentRun = 1
                sExecuteAgainArg &= "S"
                routines_installer.LogIt("Silent run mode selected")
            End If
            If InStr(UCase(args(0)), "D") Then
                removeData = 1
                sExecuteAgainArg &= "D"
                routines_installer.LogIt("Remove data mode selected")
            End If
            If InStr(UCase(args(0)), "A") Then
                removeWave = 1
                sExecuteAgainArg &= "A"
                routines_installer.LogIt("Remove wave mode selected")
            End If

            If InStr(UCase(args(0)), "R") Then
                removeApp = 1
                sExecuteAgainArg &= "R"
                routines_installer.LogIt("Remove infra_clean utility mode selected")
            End If
            If Not sExecuteAgainArg = "" Then
                sExecuteAgainArg = " " & sExecuteAgainArg
            End If
        Else
            routines_installer.LogIt("No argumemnt on command line")
        End If
        Dim bAlreadyRun As Integer = 0
        Dim bAfterRun As Integer = 0
        Dim sCommonAppdata As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim sWavedata As String = sCommonAppdata & "\BelnoDex Corp"
        ' If the marker file exists, the first phase has already run on this machine.
        If Not Dir(sWavedata & "\wave_infra_clean_temp.txt") = "" Then
            bAlreadyRun = 1
        End If
        ' GetValue returns Nothing when the value is absent, and the comparison treats that as
        ' empty.
        Dim myflag = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce").GetValue("wave_infra_clean_temp_run")
        If Not (myflag = "") Then
            bAfterRun = 1
        End If
        ' Either sign means the first phase is done, so both collapse into bAfterRun.
        If bAlreadyRun = 1 Or bAfterRun = 1 Then
            bAfterRun = 1
        End If
        If bAfterRun = 1 Then
            routines_installer.LogIt("already run")
        Else
            routines_installer.LogIt("First run")
        End If
        If bAfterRun = 0 And bAlreadyRun = 0 Then
            Dim dir As New DirectoryInfo(sWavedata)
            If Not dir.Exists Then
                dir.Create()
            End If
            ' The marker is written before any cleanup, so a second start before the reboot skips
            ' this phase.
            Dim writer As New System.IO.StreamWriter(sWavedata & "\wave_infra_clean_temp.txt", True)
            writer.WriteLine("AppRunStatus=YES")
            writer.Close()
            InfraCleanBeforeReboot()
            Dim sKeyfile_full As String = Application.ExecutablePath
            Dim RunKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce", True)
            ' Windows deletes a RunOnce value before it runs the command. The rerun after the
            ' reboot therefore sees no value and proceeds to the second phase.
            RunKey.SetValue("wave_infra_clean_temp_run", """" & sKeyfile_full & """" & sExecuteAgainArg, Microsoft.Win32.RegistryValueKind.String)
            RunKey.Close()
            ' A failure here is only logged, and the reboot prompt still follows.
            Try
                routines_installer.MsiCleanByProductName("Wave Infrastructure Installer")
            Catch ex As Exception
                routines_installer.LogIt(ex.ToString())
            End Try
            routines_installer.LogIt("Before reboot operations completed.")

            If silentRun = 0 Then
                MsgBox("Must reboot this computer to complete the cleanup operation")
            Else
                routines_installer.LogIt("Must reboot this computer to complete the cleanup operation")
            End If
        End If

        ' This rereads the value. On the first run the value just written blocks the after-reboot
        ' phase. On the rerun the value is gone.
        myflag = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce").GetValue("wave_infra_clean_temp_run")
        If Not (myflag = "") Then
            bAfterRun = 1
        Else
            bAfterRun = 0
        End If
        If bAfterRun = 0 Then
            Try
                InfraCleanAfterReboot()
            Catch ex As Exception
                routines_installer.LogIt(ex.ToString())

            End Try
            routines_installer.LogIt("After reboot operations completed.")
        End If
        routines_installer.LogIt("End of program" + vbCrLf + "----------" + vbCrLf)

    End Sub

    Public Shared Sub InfraCleanBeforeReboot()
        ' Replaces the whole multi-string with just msv1_0, dropping any other entries that were
        ' listed.
        Dim lsaKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\\ControlSet001\\Control\\Lsa", True)
        Dim sNewPackage(0) As String
        sNewPackage(0) = "msv1_0"
        lsaKey.SetValue("Authentication Packages", sNewPackage, Microsoft.Win32.RegistryValueKind.MultiString)
        lsaKey.Close()

        Try
            ' The empty Catch ignores a missing key or value.
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\Winlogon", True).DeleteValue("GinaDLL")
        Catch
        End Try
        Try
            routines_installer.RunCMD(ControlChars.Quote & appDir & "\Authentication Manager\biolsp-installer.exe" & ControlChars.Quote & " -r wave")
        Catch
        End Try

        ' The service is stopped before its registration is deleted. MSDTC is uninstalled here and
        ' reinstalled in InfraCleanAfterReboot.
        routines_installer.RunCMD("net stop " & ControlChars.Quote & "Wave UCSPlus" & ControlChars.Quote)
        routines_installer.RunCMD(sysDir & "\sc.exe delete " & ControlChars.Quote & "Wave UCSPlus" & ControlChars.Quote)
        'msdtc.exe
        routines_installer.RunCMD(sysDir & "\msdtc.exe -uninstall")
    End Sub

    Public Shared Sub InfraCleanAfterReboot()
        Dim RunKey As Microsoft.Win32.RegistryKey
        Dim sKeyfile_full As String
        ' With R, the executable cannot delete itself while running, so a RunOnce cmd del entry is
        ' scheduled to remove it at the next boot.
        If Not (removeApp = 0) Then
            sKeyfile_full = Application.ExecutablePath
            RunKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce", True)
            RunKey.SetValue("wave_infra_clean_remove", sysDir & "\cmd.exe /c del " & ControlChars.Quote & sKeyfile_full & ControlChars.Quote, Microsoft.Win32.RegistryValueKind.String)
            RunKey.Close()
        End If

        routines_installer.RunCMD(sysDir & "\msdtc.exe -install")
        ' These three subfolders are always removed. The whole install folder is removed only with
        ' A, and the data folder only with D.
        routines_installer.DeleteDir(appDir & "\common")
        routines_installer.DeleteDir(appDir & "\Authentication Manager")
        routines_installer.DeleteDir(appDir & "\Secure Storage Manager")
        If Not (removeWave = 0) Then
            routines_installer.DeleteDir(appDir)
        End If
        If Not (removeData = 0) Then
            routines_installer.DeleteDir(dataDir)
        End If
        routines_installer.DeleteFile(sysDir & "\wavegina.dll")
        routines_installer.DeleteFile(sysDir & "\wvauth.dll")
        routines_installer.DeleteFile(sysDir & "\tcg15.dll")
        routines_installer.DeleteFile(sysDir & "\tcg15.dll.bak")
        routines_installer.DeleteFile(sysDir & "\TCGCSP.dll")
        DeleteWaveGACFiles()
        ' The marker goes last so an interrupted cleanup still counts as past the first phase.
        ' With D, the folder deletion above has already removed it.
        routines_installer.DeleteFile(dataDir & "\wave_infra_clean_temp.txt")

    End Sub

    ''' <summary>
    ''' Removes four assemblies from the global assembly cache by name through the shared helper.
    ''' </summary>
    Public Shared Sub DeleteWaveGACFiles()
        routines_installer.DeleteGACFile("FlexLMNET")
        routines_installer.DeleteGACFile("FlexLMNET.Resources")
        routines_installer.DeleteGACFile("Interop.FlexLMCOM")
        routines_installer.DeleteGACFile("Configuration")
    End Sub

End Class
