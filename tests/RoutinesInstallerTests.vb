<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the module helpers on real temp-folder paths; parallel runs are off because both test
''' classes write the same infra_clean.log.
''' </summary>
Public Class RoutinesInstallerTests

    Private ReadOnly sWork As String = Path.Combine(Path.GetTempPath(), "infra_clean_module_test")

    <Fact>
    Public Sub DeleteDirRemovesWhatIsThereAndSkipsWhatIsNot()
        Directory.CreateDirectory(Path.Combine(sWork, "sub"))
        File.WriteAllText(Path.Combine(sWork, "sub", "a.dll"), "x")
        routines_installer.DeleteDir(sWork)
        Assert.False(Directory.Exists(sWork))
        ' The second call on the removed folder must be a no-op, not an exception.
        routines_installer.DeleteDir(sWork)
    End Sub

    <Fact>
    Public Sub DeleteFileRemovesWhatIsThereAndSkipsWhatIsNot()
        Directory.CreateDirectory(sWork)
        Dim sFile As String = Path.Combine(sWork, "a.dll")
        File.WriteAllText(sFile, "x")
        routines_installer.DeleteFile(sFile)
        Assert.False(File.Exists(sFile))
        routines_installer.DeleteFile(sFile)
    End Sub

    <Fact>
    Public Sub LogItAppends()
        Dim sLog As String = Path.GetTempPath() & "infra_clean.log"
        routines_installer.LogIt("first line")
        routines_installer.LogIt("second line")
        ' EndsWith because the log is never truncated and keeps lines from earlier runs.
        Assert.EndsWith("first line" & vbCrLf & "second line" & vbCrLf, File.ReadAllText(sLog))
    End Sub

End Class
