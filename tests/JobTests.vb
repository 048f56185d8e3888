' Each test starts the built DPGEN.exe under mono, with the stand-in server beside it, in a temp
' folder of its own, and a registry of its own there.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own random temp folder,
    ''' holding the input, the output and the registry it uses.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Follows the per-key folder layout under MONO_REGISTRY_PATH, so this file holds the values of
    ''' LocalMachine\software\presentationpoint\datapoint ent 1.1 for the run.
    ''' </summary>
    Private ReadOnly KeyValues As String = Path.Combine(Dir, "registry", "LocalMachine", "software", "presentationpoint", "datapoint ent 1.1", "values.xml")
    ''' <summary>
    ''' Holds the sleep copies so that Dispose can end any the test under run left running.
    ''' </summary>
    Private ReadOnly Started As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Still-running copies are killed before the folder they run from is deleted.
        For Each p As Process In Started
            If Not p.HasExited Then p.Kill()
        Next
        Directory.Delete(Dir, True)
    End Sub

    Private Function Start(ByVal args As String) As Process
        ' Only the DPGEN.exe path, found beside the test assembly, is quoted; args goes through as
        ' typed, so each space splits another argument.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DPGEN.exe") & """ " & args)
        info.WorkingDirectory = Dir
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        ' Keeps DPGEN's registry reads and writes inside the test folder instead of the user's own
        ' registry.
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Dir, "registry")
        Dim p As Process = Process.Start(info)
        ' Closed at once, so DPGEN has no console input to wait on when it asks for a key.
        p.StandardInput.Close()
        Return p
    End Function

    Private Function Run(ByVal args As String, ByRef output As String) As Integer
        Using p As Process = Start(args)
            ' Output is read to the end before waiting, since a full output pipe would stall a
            ' child that is still writing.
            output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Private Sub WriteFile(ByVal name As String, ByVal text As String)
        ' Written beside, then moved, so that a running DPGEN never reads it half written.
        File.WriteAllText(Path.Combine(Dir, "new"), text)
        ' File.Move throws if the target exists, so each name can be written only once per test.
        File.Move(Path.Combine(Dir, "new"), Path.Combine(Dir, name))
    End Sub

    Private Sub SeedRegistryKey()
        Directory.CreateDirectory(Path.GetDirectoryName(KeyValues))
        ' Seeds the two values that a finished run should remove; a test then checks that neither
        ' name is left in the file.
        File.WriteAllText(KeyValues, "<values><value name=""SDKActive"" type=""string"">0</value><value name=""HideProgressMeterOpen"" type=""string"">0</value></values>")
    End Sub

    Private Function StartCopyOfSleep(ByVal name As String) As Process
        ' The copy carries the process name DPGEN looks for, and a 60 second sleep outlives the
        ' test.
        File.Copy("/bin/sleep", Path.Combine(Dir, name))
        Dim p As Process = Process.Start(Path.Combine(Dir, name), "60")
        Started.Add(p)
        Return p
    End Function

    <Fact>
    Public Sub Generate_ReplacesOutputWithOfflineCopyAndClearsRegistry()
        SeedRegistryKey()
        WriteFile("in.ppt", "slides")
        Directory.CreateDirectory(Path.Combine(Dir, "out"))
        WriteFile("out/out.ppt", "old")
        Dim output As String = Nothing
        Assert.Equal(0, Run("in.ppt out/out.ppt", output))
        Assert.Contains("Presentation out/out.ppt successfully generated!", output)
        ' One file left in out, holding "slides", shows the random-named offline copy replaced the
        ' old output rather than sitting beside it.
        Assert.Equal({Path.Combine(Dir, "out", "out.ppt")}, Directory.GetFiles(Path.Combine(Dir, "out")))
        Assert.Equal("slides", File.ReadAllText(Path.Combine(Dir, "out", "out.ppt")))
        Assert.DoesNotContain("SDKActive", File.ReadAllText(KeyValues))
        Assert.DoesNotContain("HideProgressMeterOpen", File.ReadAllText(KeyValues))
    End Sub

    <Fact>
    Public Sub Syntax_PrintedWithNoArguments()
        Dim output As String = Nothing
        Assert.Equal(0, Run("", output))
        Assert.Contains("Syntax: DPGEN.EXE inputfile.ppt outputfile.ppt", output)
        Assert.Contains("Hit any key to quit.", output)
    End Sub

    <Fact>
    Public Sub Errors_MissingInputFailsAfterRetriesWithoutWaiting()
        SeedRegistryKey()
        Dim output As String = Nothing
        ' With /RETRY 1 the missing input fails twice, giving one Retrying line, and
        ' /CONTINUEAFTERERROR ends the run without waiting for a key.
        Assert.Equal(1, Run("missing.ppt out.ppt /RETRY 1 /CONTINUEAFTERERROR", output))
        Assert.Single(Regex.Matches(output, "Error occured: Could not find file .*\n.*Retrying"))
        Assert.Matches("Error: Could not find file .*missing.ppt", output)
        Assert.DoesNotContain("Hit any key", output)
        Assert.DoesNotContain("SDKActive", File.ReadAllText(KeyValues))
    End Sub

    ''' <summary>
    ''' Cases are a missing output file, a count that is not a number, and the same switch given
    ''' twice in different case.
    ''' </summary>
    <Theory>
    <InlineData("in.ppt")>
    <InlineData("in.ppt out.ppt /RETRY x")>
    <InlineData("in.ppt out.ppt /retry 1 /RETRY 2")>
    Public Sub Errors_BadArgumentsFailAndWaitForKey(ByVal args As String)
        WriteFile("in.ppt", "slides")
        Dim output As String = Nothing
        Assert.Equal(1, Run(args, output))
        Assert.Contains("Error: ", output)
        Assert.Contains("Hit any key to quit.", output)
        Assert.False(File.Exists(Path.Combine(Dir, "out.ppt")))
    End Sub

    <Fact>
    Public Sub Retry_LaterAttemptGenerates()
        Using p As Process = Start("in.ppt out.ppt /RETRY 1000")
            ' Blocks until the first failed attempt is reported; the input is only created after
            ' that, so success must come from a retry.
            Do Until p.StandardOutput.ReadLine().Contains("Retrying")
            Loop
            WriteFile("in.ppt", "slides")
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Assert.Contains("Presentation out.ppt successfully generated!", output)
            Assert.Equal("slides", File.ReadAllText(Path.Combine(Dir, "out.ppt")))
        End Using
    End Sub

    <Fact>
    Public Sub KillGraphs_EndsGraphOnlyWhenAsked()
        Dim graph As Process = StartCopyOfSleep("GRAPH")
        WriteFile("in.ppt", "slides")
        Dim output As String = Nothing
        Assert.Equal(0, Run("in.ppt out.ppt", output))
        Assert.False(graph.HasExited)
        ' The first run has left GRAPH running, so only /killgraphs ends it here.
        Assert.Equal(0, Run("in.ppt out.ppt /killgraphs", output))
        Assert.True(graph.WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub EveryRun_EndsPowerPoint()
        Dim powerpnt As Process = StartCopyOfSleep("POWERPNT")
        Dim output As String = Nothing
        ' Even a run with no arguments, which prints only the syntax, ends POWERPNT.
        Run("", output)
        Assert.True(powerpnt.WaitForExit(5000))
    End Sub
End Class
