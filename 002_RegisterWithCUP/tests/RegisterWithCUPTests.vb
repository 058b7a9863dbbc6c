''' <summary>
''' Runs the built RegisterWithCUP.exe under mono as a user does, with -s so that no message box
''' waits, each test on a fresh Mono registry written by stubs/installers.sh, and reads what it
''' prints and the features that the CUP stand-in keeps.
''' </summary>
Public Class RegisterWithCUPTests
    Implements IDisposable

    ''' <summary>
    ''' The version and quoted file URL are passed to stubs/installers.sh to install WAR; the
    ''' registration test expects "2.2.0" and the folder opt\Program Files\WAR to come back out of
    ''' this value.
    ''' </summary>
    Private Const War As String = "2.2.0 ""file:///opt/Program Files/WAR/WAR.dll"""

    ''' <summary>
    ''' Each instance gets its own random temporary folder, and Dispose deletes it with everything
    ''' in it, so no registry or feature file carries over between tests.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly features As String = Path.Combine(folder, "features")

    ''' <summary>
    ''' Runs a program inside the test folder with MONO_REGISTRY_PATH aimed at that folder's
    ''' registry, so mono reads only what installers.sh wrote there, and returns only standard
    ''' output.
    ''' </summary>
    Private Function Start(program As String, args As String) As String
        Dim info As New ProcessStartInfo(program, args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.WorkingDirectory = folder
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(folder, "registry")
        info.EnvironmentVariables("CUP_FEATURES") = features
        Using proc As Process = Process.Start(info)
            ' Reading to the end also waits for a CUP that the program started and left running.
            Dim output As String = proc.StandardOutput.ReadToEnd()
            ' Standard output is read before waiting, so the child never blocks on a full pipe
            ' while the test waits for it to exit.
            proc.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Climbs up from the test binaries until it reaches a folder holding stubs. With no arguments
    ''' the script leaves CUP installed but not WAR, as the problem test shows.
    ''' </summary>
    Private Sub Install(Optional args As String = "")
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root)
        Loop
        Start(Path.Combine(root, "stubs", "installers.sh"), args)
    End Sub

    Private Function Run(options As String) As String
        ' The executable path is quoted because the temporary and build paths may contain spaces.
        Return Start("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RegisterWithCUP.exe") & """ " & options)
    End Function

    Private Function Registered() As String
        ' A missing file and an emptied one both read as "", so either means nothing is
        ' registered.
        Return If(File.Exists(features), File.ReadAllText(features), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub HelpPrintsTheOptionsAndStartsNothing()
        Install(War)
        For Each helpOption As String In {"-h", "-?"}
            Dim output As String = Run(helpOption)
            Assert.Contains("-u  unregister", output)
            Assert.DoesNotContain("Using CUP", output)
        Next
        ' The feature file is still empty, which shows that neither help option reached CUP.
        Assert.Equal("", Registered())
    End Sub

    <Fact>
    Public Sub RegisterGivesCupWarsFolderAddressAndVersion()
        Install(War)
        Dim output As String = Run("-s")
        Assert.Contains("Registration with CUP succeeded", output)
        Assert.DoesNotContain("Checking for updates", output)
        ' Each registered feature is one line of tab-separated name, folder, update address and
        ' version, ended by a bare line feed.
        Assert.Equal(String.Join(vbTab, "EPA", "opt\Program Files\WAR", "www.updates.example:cup/epa", "2.2.0") & vbLf, Registered())
    End Sub

    <Fact>
    Public Sub UnregisterRemovesTheFeatureAndNeverChecksForUpdates()
        Install(War)
        Run("-s")
        Assert.Contains("Unregistration with CUP succeeded", Run("-s -u"))
        Assert.Equal("", Registered())
        ' -u must win whichever side of -i it stands, and it must never lead to an update check.
        For Each options As String In {"-s -u -i", "-s -i -u"}
            Run("-s")
            Dim output As String = Run(options)
            Assert.Contains("Unregistration with CUP succeeded", output)
            Assert.DoesNotContain("Checking for updates", output)
            Assert.Equal("", Registered())
        Next
    End Sub

    <Fact>
    Public Sub InstallRegistersAndChecksForUpdatesUnlessTheCocoInstallerRuns()
        Install(War)
        Dim output As String = Run("-s -i")
        Assert.Contains("Registration with CUP succeeded", output)
        Assert.Contains("Checking for updates...", output)
        Assert.Contains("CUP: checking for updates of:" & vbLf & "EPA", output)

        ' A copy of sleep under a COCOInstall_ name stays running for up to 60 seconds while the
        ' program runs; it is killed as soon as Run returns.
        Dim installer As String = Path.Combine(folder, "COCOInstall_test")
        File.Copy("/bin/sleep", installer)
        Dim info As New ProcessStartInfo(installer, "60")
        info.UseShellExecute = False
        Using coco As Process = Process.Start(info)
            output = Run("-s -i")
            coco.Kill()
        End Using
        Assert.Contains("Not checking for updates: COCO installer is running", output)
        Assert.DoesNotContain("Checking for updates...", output)
    End Sub

    <Fact>
    Public Sub EachProblemIsReportedAndRegistersNothing()
        ' Before any Install, the fresh registry has no CUP at all.
        Assert.Contains("CUP is not installed", Run("-s"))
        Install()
        Assert.Contains("WAR is not installed", Run("-s"))
        Install(War)
        Assert.Contains("Unknown command line option: x", Run("-s -x"))
        Assert.Equal("", Registered())

        ' The stand-in exits 1 for a feature that is not registered; CUP's exit code gives no reason.
        Assert.Contains("Failed to run CUP: " & vbLf, Run("-s -u"))

        ' Overwrites CUP's registry values with a path that does not exist in the test folder, so
        ' starting CUP fails rather than CUP returning an error code.
        File.WriteAllText(Path.Combine(folder, "registry", "LocalMachine", "software", "cup", "values.xml"),
            "<values><value name="""" type=""string"">" & Path.Combine(folder, "missing") & "</value></values>")
        ' Unlike the exit-code failure above, a failure to start CUP must print a reason after the
        ' colon.
        Assert.Matches("Failed to run CUP: \S", Run("-s"))
        Assert.Equal("", Registered())
    End Sub
End Class
