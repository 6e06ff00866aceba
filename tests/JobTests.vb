''' <summary>
''' Drives MainApp.Main end to end against a file-based Mono registry and a PATH whose commands are
''' recorded in a journal file, then checks files, registry values and recorded commands. The shared
''' constructor builds that sandbox once. The instance constructor, which xUnit calls before each
''' test, resets the flags, RunOnce values, journal and data folder. The tests cover a first run
''' that cleans and schedules a RunOnce relaunch, and the relaunch, whose argument letters choose
''' what else is removed.
''' </summary>
Public Class JobTests

    Private Shared ReadOnly sWork As String = Path.Combine(Path.GetTempPath(), "infra_clean_job_test")
    Private Shared ReadOnly sJournal As String = Path.Combine(sWork, "journal.txt")
    ''' <summary>
    ''' The marker sits inside MainApp's data folder, so deleting dataDir in the instance
    ''' constructor also removes it.
    ''' </summary>
    Private Shared ReadOnly sMarker As String = Path.Combine(MainApp.dataDir, "wave_infra_clean_temp.txt")
    Private Shared ReadOnly sLog As String = Path.GetTempPath() & "infra_clean.log"

    ' One copy of stubs/registry a test run, the cmd.exe stand-in first on the PATH, and the app and
    ' system folders in the temp folder.
    Shared Sub New()
        ' Resolved four levels above the test assembly's folder, so it depends on where the tests
        ' are built.
        Dim sStubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
        If Directory.Exists(sWork) Then Directory.Delete(sWork, True)
        For Each sFile As String In Directory.GetFiles(Path.Combine(sStubs, "registry"), "*", SearchOption.AllDirectories)
            ' Keeps the path below stubs, e.g. stubs/registry/a becomes sWork/registry/a, the
            ' folder MONO_REGISTRY_PATH points at next.
            Dim sCopy As String = Path.Combine(sWork, sFile.Substring(sStubs.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(sCopy))
            File.Copy(sFile, sCopy)
        Next
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(sWork, "registry"))
        ' The colon is the Unix PATH separator, matching the Mono registry setting above.
        Environment.SetEnvironmentVariable("PATH", sStubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("INFRA_CLEAN_JOURNAL", sJournal)
        MainApp.appDir = Path.Combine(sWork, "app")
        MainApp.sysDir = Path.Combine(sWork, "sys")
    End Sub

    ' Main never clears its option flags, and each test starts with no RunOnce value, journal or
    ' data folder.
    Public Sub New()
        MainApp.silentRun = 0
        MainApp.removeData = 0
        MainApp.removeWave = 0
        MainApp.removeApp = 0
        ' Opened writable because values are deleted; RunOnce must start empty for the scheduling
        ' asserts to mean anything.
        Dim runOnce As Microsoft.Win32.RegistryKey = RunOnceKey(True)
        For Each sName As String In runOnce.GetValueNames()
            runOnce.DeleteValue(sName)
        Next
        runOnce.Close()
        File.Delete(sJournal)
        If Directory.Exists(MainApp.dataDir) Then Directory.Delete(MainApp.dataDir, True)
    End Sub

    Private Shared Function RunOnceKey(Optional ByVal bWritable As Boolean = False) As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce", bWritable)
    End Function

    ' What the first run leaves behind for the relaunch: the marker, the product's folders and DLLs.
    Private Shared Sub ArrangeAfterReboot()
        Directory.CreateDirectory(MainApp.dataDir)
        File.WriteAllText(sMarker, "AppRunStatus=YES")
        For Each sFolder As String In New String() {"common", "Authentication Manager", "Secure Storage Manager", "other"}
            Directory.CreateDirectory(Path.Combine(MainApp.appDir, sFolder))
        Next
        Directory.CreateDirectory(MainApp.sysDir)
        For Each sDll As String In New String() {"wavegina.dll", "wvauth.dll", "tcg15.dll", "tcg15.dll.bak", "TCGCSP.dll"}
            File.WriteAllText(Path.Combine(MainApp.sysDir, sDll), "x")
        Next
    End Sub

    <Fact>
    Public Sub RefusesToRunWithoutArgument()
        MainApp.Main(New String() {})
        Assert.EndsWith("use the argument -x" & vbCrLf, File.ReadAllText(sLog))
        Assert.False(File.Exists(sMarker))
        Assert.False(File.Exists(sJournal))
        Assert.Empty(RunOnceKey().GetValueNames())
    End Sub

    <Fact>
    Public Sub FirstRunCleansRegistryServiceAndPackageAndSchedulesRelaunch()
        MainApp.Main(New String() {"-sd"})
        Assert.True(File.Exists(sMarker))
        Dim lm As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        Assert.Equal(New String() {"msv1_0"}, lm.OpenSubKey("SYSTEM\ControlSet001\Control\Lsa").GetValue("Authentication Packages"))
        ' The key name as InfraCleanBeforeReboot gives it: Mono keeps the deletion in that unclosed key.
        Assert.Null(lm.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\Winlogon").GetValue("GinaDLL"))
        ' The first-run argument -sd is expected back as xSD after the quoted executable path.
        Assert.Equal("""" & Application.ExecutablePath & """ xSD", RunOnceKey().GetValue("wave_infra_clean_temp_run"))
        Dim sRun As String = File.ReadAllText(sJournal)
        For Each sLine As String In New String() {"biolsp-installer.exe -r wave", "net stop Wave UCSPlus", "sc.exe delete Wave UCSPlus", "msdtc.exe -uninstall", "msiexec /x {6b1e3c52-0f4a-4d8e-9c21-7a5d3e8f1b90} /qn"}
            Assert.Contains(sLine, sRun)
        Next
        ' Reinstalling msdtc belongs to the relaunch and is checked in the relaunch test.
        Assert.DoesNotContain("msdtc.exe -install", sRun)
    End Sub

    <Fact>
    Public Sub SecondLaunchBeforeRebootRunsNothing()
        ArrangeAfterReboot()
        ' A pending RunOnce value must make Main stop: no command recorded and the marker left in
        ' place.
        RunOnceKey(True).SetValue("wave_infra_clean_temp_run", "scheduled")
        MainApp.Main(New String() {"-sd"})
        Assert.False(File.Exists(sJournal))
        Assert.True(File.Exists(sMarker))
    End Sub

    <Fact>
    Public Sub RelaunchWithAllOptionsRemovesEverythingAndQueuesSelfRemoval()
        ArrangeAfterReboot()
        ' xSDAR carries every option letter, so everything the first run left behind is expected
        ' gone.
        MainApp.Main(New String() {"xSDAR"})
        Assert.False(Directory.Exists(MainApp.appDir))
        Assert.False(Directory.Exists(MainApp.dataDir))
        Assert.Empty(Directory.GetFiles(MainApp.sysDir))
        Dim sRun As String = File.ReadAllText(sJournal)
        ' The vbLf ending makes FlexLMNET match as a whole line rather than as the prefix of
        ' FlexLMNET.Resources.
        For Each sLine As String In New String() {"msdtc.exe -install", "gacutil /u FlexLMNET" & vbLf, "gacutil /u FlexLMNET.Resources", "gacutil /u Interop.FlexLMCOM", "gacutil /u Configuration"}
            Assert.Contains(sLine, sRun)
        Next
        ' Self-removal is queued as a RunOnce command that runs sysDir's cmd.exe to delete the
        ' quoted executable.
        Assert.Equal(MainApp.sysDir & "\cmd.exe /c del """ & Application.ExecutablePath & """", RunOnceKey().GetValue("wave_infra_clean_remove"))
    End Sub

    <Fact>
    Public Sub RelaunchWithoutOptionsRemovesOnlyTheThreeSubfolders()
        ArrangeAfterReboot()
        MainApp.Main(New String() {"xS"})
        ' Only common, Authentication Manager and Secure Storage Manager go; other survives and
        ' dataDir stays, yet the marker is removed.
        Assert.Equal(New String() {Path.Combine(MainApp.appDir, "other")}, Directory.GetDirectories(MainApp.appDir))
        Assert.True(Directory.Exists(MainApp.dataDir))
        Assert.False(File.Exists(sMarker))
        Assert.Empty(Directory.GetFiles(MainApp.sysDir))
        Assert.Null(RunOnceKey().GetValue("wave_infra_clean_remove"))
    End Sub

    <Fact>
    Public Sub MsiCleanLogsWhenNoProductHasTheName()
        ' No product has that DisplayName, so nothing reaches msiexec and no journal is written.
        routines_installer.MsiCleanByProductName("No Such Product")
        Assert.False(File.Exists(sJournal))
        Assert.EndsWith("No installed product named No Such Product" & vbCrLf, File.ReadAllText(sLog))
    End Sub

End Class
