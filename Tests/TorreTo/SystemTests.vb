Imports Microsoft.Win32
Imports TT = TorreTo.TorreTo

Public Class SystemTests

    <Fact>
    Public Sub RegistryAndEnvironmentReadWhatMonoKeeps()
        ' Mono keeps HKEY_CURRENT_USER in files; the Windows HARDWARE keys are not there.
        Dim keyPath = "Software\TorreToTests\" & Guid.NewGuid().ToString("N")
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath)
            key.SetValue("Port", 8021)
        End Using
        Try
            ' The stored integer comes back as a value equal to 8021. A missing value name and a
            ' missing key both give Nothing.
            Assert.Equal(8021, TT.Registry.GetRegKey(RegistryHive.CurrentUser, keyPath, "Port"))
            Assert.Null(TT.Registry.GetRegKey(RegistryHive.CurrentUser, keyPath, "None"))
            Assert.Null(TT.Registry.GetRegKey(RegistryHive.CurrentUser, keyPath & "\missing", "Port"))
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(keyPath)
        End Try

        Assert.Null(TT.Environment.CPUModel)
        Assert.Equal("Unknown OS", TT.Environment.OSName)
    End Sub

    <Fact>
    Public Sub UtilitiesRunProgramsAndMakeObjectsFromAssemblies()
        Dim marker = Path.Combine(NewDir(), "ran")
        ' True is passed, and the marker is checked right after the call, so the command must have
        ' finished before Shell returned.
        Assert.True(TT.Utilities.Utilities.Shell("/bin/sh", "-c ""touch " & marker & """", True))
        Assert.True(File.Exists(marker))
        ' A program that does not exist gives False.
        Assert.False(TT.Utilities.Utilities.Shell(marker & ".missing", ""))

        Dim library = GetType(TT.Log).Assembly.Location
        ' GetObject makes an instance of the named type from the assembly at the given path.
        Assert.Equal("TorreTo.TorreTo.Utilities.UpdateObject", TT.Utilities.Utilities.GetObject("TorreTo.TorreTo.Utilities.UpdateObject", library).GetType().FullName)
        File.WriteAllText(marker, "made")
        ' The type name is all lower case and is still found; the array is passed on as
        ' constructor arguments, so Text opens the marker file.
        Assert.Equal("made", TT.Utilities.Utilities.GetObject("torreto.torreto.file.text", library, {marker}).Read())
        ' A type name that is not in the assembly gives Nothing.
        Assert.Null(TT.Utilities.Utilities.GetObject("No.Such.Type", library))
        ' The test expects False for the name of its own process.
        Assert.False(TT.Utilities.Utilities.PrevInstance(Process.GetCurrentProcess().ProcessName))
    End Sub

End Class
