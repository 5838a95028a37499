' The Vista job through the real start: the built AlleDex.exe under mono, with its own windir
' and registry folders.
Public Class VistaTests
    ''' <summary>
    ''' Each test instance gets its own random temp tree for windir and the registry store, so tests
    ''' don't see each other's keys.
    ''' </summary>
    Private ReadOnly root As String = NewFolder()
    Private ReadOnly oem As String = root + "/win/Help/OEM/"
    ''' <summary>
    ''' Under mono's file registry each key is a folder with its values in values.xml, which is why
    ''' Titles reads a file.
    ''' </summary>
    Private ReadOnly namespaceKey As String = root + "/reg/LocalMachine/software/microsoft/assistance/client/1.0/namespaces/oem/"

    Private Function RunAlleDex() As Integer
        ' The path is quoted so a Location with spaces stays a single argument.
        Dim info As New ProcessStartInfo("mono", """" + Program.Location + """")
        info.UseShellExecute = False
        ' windir and MONO_REGISTRY_PATH point the child at this test's folders instead of the
        ' machine's.
        info.EnvironmentVariables("windir") = root + "/win"
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = root + "/reg"
        Using proc As Process = Process.Start(info)
            ' A hang fails here after 60 seconds instead of blocking the run.
            Assert.True(proc.WaitForExit(60000))
            Return proc.ExitCode
        End Using
    End Function

    Private Function Titles(ByVal locale As String) As String
        Return System.IO.File.ReadAllText(namespaceKey + locale + "/titles/values.xml")
    End Function

    <Fact>
    Public Sub ClosesTheHelpViewerAndWritesEachLocalesHelpTitles()
        WriteFile(oem + "en-US/Guide.v2.h1s")
        WriteFile(oem + "en-US/readme.txt")
        WriteFile(oem + "de-DE/Hilfe.h1s")
        WriteFile(oem + "Scripts/Setup.h1s")
        ' A copy of sleep named HelpPane gives the program a running process by that name, and the
        ' test later expects it to exit within 5 seconds.
        System.IO.File.Copy("/bin/sleep", root + "/HelpPane")
        Dim viewer As Process = Process.Start(root + "/HelpPane", "60")

        Assert.Equal(0, RunAlleDex())

        Assert.True(viewer.WaitForExit(5000))
        ' Titles drop only the last extension (Guide.v2.h1s gives Guide.v2), and readme.txt gets
        ' no entry.
        Assert.Contains("name=""Guide.v2""", Titles("en-us"))
        Assert.DoesNotContain("readme", Titles("en-us"))
        Assert.Contains("name=""Hilfe""", Titles("de-de"))
        ' Scripts holds an .h1s file but gets no key, so only the two locale folders appear.
        Assert.Equal({"de-de", "en-us"}, Directory.GetDirectories(namespaceKey).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub KeyThatCannotBeCreatedFailsWithMinus3AndLogsItWhenDebugIsOn()
        WriteFile(oem + "en-US/Guide.h1s")
        WriteFile(oem + "de-DE/Hilfe.h1s")
        WriteFile(namespaceKey + "values.xml", "<values><value name=""debug"" type=""string"">True</value></values>")
        ' A file where the en-us key's folder should be, so the key cannot be created.
        WriteFile(namespaceKey + "en-us")
        Dim log As String = "/usr/share/AlleDex/AlleDex/logs/AlleDex.log"
        ' Only text written after this offset counts, since the log path is shared and may already
        ' hold lines from earlier runs.
        Dim logged As Long = If(System.IO.File.Exists(log), New FileInfo(log).Length, 0)

        ' 253 is -3 seen as an exit byte: 256 - 3.
        Assert.Equal(253, RunAlleDex())

        ' de-de is still written although en-us fails.
        Assert.Contains("name=""Hilfe""", Titles("de-de"))
        Assert.Contains("updateVistaContent failed, returning -3", System.IO.File.ReadAllText(log).Substring(logged))
    End Sub
End Class
