' The Windows 7 steps, called in main's order through the module's own members, against the
' stand-ins in stubs/ (on PATH). main itself takes the Vista branch here.
Public Class Windows7Tests
    Implements IDisposable

    ''' <summary>
    ''' Paths under Registry.LocalMachine use backslashes, unlike the file paths below.
    ''' </summary>
    Private Const NamespaceKey As String = "Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM"
    Private Const RunOnceKey As String = "Software\Microsoft\Windows\CurrentVersion\RunOnce"
    Private ReadOnly root As String = NewFolder()
    Private ReadOnly windir As String = root + "/win"
    Private ReadOnly oem As String = windir + "/Help/OEM/"

    Public Sub New()
        Environment.SetEnvironmentVariable("windir", windir)
        ' The module's own fields are set as well as the environment, so its members use this
        ' test's folders.
        SetField("windir", windir)
        SetField("OEMFolder", windir + "\Help\OEM\")
        ' The backups go where the program puts them, under a temporary appDataFolder.
        SetField("tempFolder", GetField("tempFolder").Replace(GetField("appDataFolder"), root + "\app"))
        SetField("appDataFolder", root + "\app")
        ' Both keys are created up front so each test starts with them present.
        Registry.LocalMachine.CreateSubKey(RunOnceKey).Close()
        Registry.LocalMachine.CreateSubKey(NamespaceKey).Close()
        WriteFile(oem + "en-US/Guide.h1s")
        WriteFile(oem + "en-US/Guide.h1k")
        WriteFile(oem + "en-US/readme.txt")
        WriteFile(oem + "Scripts/setup.cmd")
        WriteFile(oem + "Extras/logo.bmp")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' False lets Dispose succeed when a test has already deleted the namespace key.
        Registry.LocalMachine.DeleteSubKeyTree(NamespaceKey, False)
        Directory.Delete(root, True)
    End Sub

    Private Sub AssertInOEMFolder(ParamArray files() As String)
        For Each file As String In files
            Assert.True(System.IO.File.Exists(oem + file), file)
        Next
    End Sub

    <Fact>
    Public Sub RefreshReinstallsContentRestoresTheRestAndLeavesNoTrace()
        ' The & in the redirect checks that pageUrl comes back unchanged through HelpConfig.xml.
        Registry.LocalMachine.CreateSubKey(NamespaceKey + "\TopicProperties\mshelp://help/?id=home").SetValue("RedirectUrl", "http://oem.example/home?a=1&b=2")
        ' A saved state is set so closeSession can be seen to clear it.
        Registry.LocalMachine.CreateSubKey(NamespaceKey).SetValue("sessionStateStr", 1)
        CallMember("startSession")

        Assert.True(CallMember("backupOEMContent"))
        Dim helpConfig As String = System.IO.File.ReadAllText(windir + "/Help/HelpConfig.xml")
        Dim config As New Xml.XmlDocument
        config.LoadXml(helpConfig)
        Assert.Equal("http://oem.example/home?a=1&b=2", config.GetElementsByTagName("customization")(0).Attributes("pageUrl").Value)
        ' Backup writes HelpConfig.xml pointing content at the eHelpInstall copy under
        ' appDataFolder.
        Assert.Contains("<content path=""" + root + "\app\eHelpInstall\Content\", helpConfig)
        Assert.True(CallMember("removeFolder", oem, True))
        Assert.Empty(Directory.GetFileSystemEntries(oem))
        ' Disable then enable, in main's order, running whatever dism the PATH resolves to.
        Assert.True(CallMember("Dism", "disable"))
        Assert.True(CallMember("Dism", "enable"))
        Assert.True(CallMember("restoreBackedupFiles", False))
        CallMember("closeSession")

        ' Extras/logo.bmp isn't expected back here, while the rollback test checks that it
        ' returns.
        AssertInOEMFolder("en-US/Guide.h1s", "en-US/Guide.h1k", "en-US/readme.txt", "Scripts/setup.cmd")
        ' appDataFolder must end empty, so backups and the eHelpInstall copy are removed.
        Assert.Empty(Directory.GetFileSystemEntries(root + "/app"))
        Assert.False(System.IO.File.Exists(windir + "/Help/HelpConfig.xml"))
        Assert.Null(Registry.LocalMachine.OpenSubKey(NamespaceKey).GetValue("sessionStateStr"))
        Assert.Null(Registry.LocalMachine.OpenSubKey(RunOnceKey).GetValue("AlleDex"))
    End Sub

    <Fact>
    Public Sub RollbackAfterDismFailurePutsTheBackupBack()
        ' With no OEM subfolders nothing is backed up, and rollback has nothing to restore.
        Assert.True(CallMember("rollback"))

        Assert.True(CallMember("backupOEMContent"))
        Assert.True(CallMember("removeFolder", oem, True))
        ' With HelpConfig.xml gone, Dism enable is expected to fail, giving rollback a real backup
        ' to restore.
        System.IO.File.Delete(windir + "/Help/HelpConfig.xml")

        Assert.False(CallMember("Dism", "enable"))
        ' Rollback brings back every backed-up folder, Extras included.
        Assert.True(CallMember("rollback"))

        AssertInOEMFolder("en-US/Guide.h1s", "en-US/Guide.h1k", "en-US/readme.txt", "Scripts/setup.cmd", "Extras/logo.bmp")
    End Sub

    <Fact>
    Public Sub BackupFailsWhenTheKeyExportFailsOrNoFolderHoldsHelpContent()
        ' The first call has no key to export, and the second leaves only Scripts and Extras,
        ' neither holding .h1s content.
        Registry.LocalMachine.DeleteSubKeyTree(NamespaceKey)
        Assert.False(CallMember("backupOEMContent"))

        Registry.LocalMachine.CreateSubKey(NamespaceKey).Close()
        Directory.Delete(oem + "en-US", True)
        Assert.False(CallMember("backupOEMContent"))
    End Sub

    <Fact>
    Public Sub StartSessionRegistersRunOnceAndReturnsTheSavedState()
        ' -1 when sessionStateStr is absent, 3 when it is stored, and 0 once the namespace key
        ' itself is gone.
        Assert.Equal(-1, CallMember("startSession"))
        ' The RunOnce value is a command line carrying a RUNONCE argument.
        Assert.Contains(" RUNONCE ", Registry.LocalMachine.OpenSubKey(RunOnceKey).GetValue("AlleDex"))

        Registry.LocalMachine.CreateSubKey(NamespaceKey).SetValue("sessionStateStr", 3)
        Assert.Equal(3, CallMember("startSession"))

        Registry.LocalMachine.DeleteSubKeyTree(NamespaceKey)
        Assert.Equal(0, CallMember("startSession"))
    End Sub

    <Fact>
    Public Sub StopTrustedInstallerStopsTheServiceOrGivesUpAfterTheWait()
        System.IO.File.Copy("/bin/sleep", root + "/TrustedInstaller")
        Dim service As Process = Process.Start(root + "/TrustedInstaller", "60")
        ' A sleep copy named TrustedInstaller acts as the running service that must be stopped.
        Assert.True(CallMember("stopTrustedInstaller", 5))
        Assert.True(service.WaitForExit(5000))

        ' A net.exe that exits 2, placed first on PATH, makes the stop command fail, so the call
        ' gives up after a wait of 1 and the service keeps running.
        WriteFile(root + "/bin/net.exe", "#!/bin/sh" + vbLf + "exit 2" + vbLf)
        Shell("chmod +x " + root + "/bin/net.exe", AppWinStyle.Hide, True)
        Dim path As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", root + "/bin:" + path)
        service = Process.Start(root + "/TrustedInstaller", "60")
        Try
            Assert.False(CallMember("stopTrustedInstaller", 1))
            Assert.False(service.HasExited)
        Finally
            ' PATH is restored and the process killed even when an assertion fails, since the
            ' environment is shared with later tests.
            Environment.SetEnvironmentVariable("PATH", path)
            service.Kill()
        End Try
    End Sub
End Class
