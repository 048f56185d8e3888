' Converts an input presentation file into an output file through a COM automation object, with
' retry and cleanup. Main reads the two paths and any trailing slash options into a hashtable,
' then makes up to RETRY+1 passes. Each pass creates the object (up to 10 tries, 1 s apart), sets
' two registry values, calls CreateOfflinePresentation into the output directory, moves the result
' to the output path and removes the values. Any final failure removes the values and returns exit
' code 1. The Finally block kills POWERPNT processes, runs garbage collection and, if _holddisplay
' was set, waits for a key.
Imports System.IO
Imports Microsoft.Win32

Module Module1
    ''' <summary>
    ''' Set only by WriteToConsole when asked to hold, and read in Main's Finally block to decide
    ''' whether to pause.
    ''' </summary>
    Dim _holddisplay As Boolean = False
    ''' <summary>
    ''' The exit code is 1 after an error, else 0.
    ''' </summary>
    Function Main(ByVal CmdArgs() As String) As Integer
        Dim syntax As String = "Syntax: DPGEN.EXE inputfile.ppt outputfile.ppt [/CONTINUEAFTERERROR] [/RETRY n]"
        Dim InputFile As String = ""
        Dim OutputFile As String = ""
        Dim OutputDir As String = ""
        Dim Options As New Hashtable
        Dim DP As Object
        Dim Splits() As String
        Dim cnt As Integer = 0
        Dim Retry As Integer = 0
        Dim attempt As Integer
        Try
            ' With no arguments the syntax is printed with hold set, and Main still returns 0.
            If UBound(CmdArgs) = -1 Then
                WriteToConsole(syntax, True)
                Exit Function
            End If

            InputFile = CmdArgs(0)
            ' With a single argument this read throws, and the outer Catch reports it with exit
            ' code 1.
            OutputFile = CmdArgs(1)
            If UBound(CmdArgs) > 1 Then
                Dim s As String
                Dim k As Integer
                Dim Splits2() As String
                s = ""
                ' For example, "/retry 2 /killgraphs" builds " /RETRY 2 /KILLGRAPHS", which splits
                ' on "/" into "", "RETRY 2 " and "KILLGRAPHS".
                For k = LBound(CmdArgs) + 2 To UBound(CmdArgs)
                    s = s + " " + CmdArgs(k).ToUpper
                Next
                Splits = s.Split("/"c)
                For k = LBound(Splits) To UBound(Splits)
                    If Splits(k) <> "" Then
                        Splits(k) = Splits(k).Trim(" ")
                        ' A bare option maps to itself, while "RETRY 2" maps RETRY to "2".
                        ' Hashtable.Add throws on a duplicate key, so a repeated option ends the
                        ' run as an error.
                        If Not Splits(k).Contains(" ") Then
                            Options.Add(Splits(k), Splits(k))
                        Else
                            Splits2 = Splits(k).Split(" "c)
                            Options.Add(Splits2(0), Splits2(1))
                        End If

                    End If
                Next
            End If
            If Options.Contains("RETRY") Then
                ' A value of n gives n+1 passes of the loop below, with cnt running from 0 to n.
                Retry = CInt(Options("RETRY").ToString)

            End If
            For cnt = 0 To Retry
                Try
                    OutputDir = Path.GetDirectoryName(OutputFile)

                    ' Removing an existing target first keeps the later File.Move from failing
                    ' because the file already exists.
                    If File.Exists(OutputFile) Then File.Delete(OutputFile)

                    WriteToConsole("Calling DP11ENT", False)
                    attempt = 0
                    Do
                        Try
                            DP = CreateObject("DP11ENT.Application")
                            WriteToConsole("DP instance created " & attempt, False)
                            Exit Do
                        Catch ex As Exception
                            ' On the tenth failed creation the error is rethrown to this pass's
                            ' Catch.
                            attempt += 1
                            WriteToConsole("error on creating instance " & ex.Message, False)
                            If attempt = 10 Then
                                Throw New System.Exception(ex.Message)
                            End If
                            WriteToConsole("Sleeping for 1 sec", False)
                            System.Threading.Thread.Sleep(1000)
                        End Try
                    Loop
                    SetSDKRegistry()
                    ' The returned temporary path in OutputDir is renamed to OutputFile, between
                    ' setting and removing the registry values.
                    Dim Tmp As String = DP.CreateOfflinePresentation(InputFile, OutputDir)
                    File.Move(Tmp, OutputFile)
                    RemoveSDKRegistry()
                    DP = Nothing

                    ' Both branches leave the retry loop, so a failure while killing GRAPH
                    ' processes does not start another pass.
                    Try
                        If Options.Contains("KILLGRAPHS") Then
                            Dim p As System.Diagnostics.Process
                            For Each p In System.Diagnostics.Process.GetProcesses()
                                If p.ProcessName = "GRAPH" Then p.Kill()
                            Next
                        End If
                        Exit For
                    Catch ex As Exception
                        Exit For
                    End Try

                Catch ex As Exception
                    ' Only the last pass rethrows to the outer handler; earlier failures are
                    ' logged and the loop runs again.
                    If cnt = Retry Then
                        Throw New System.Exception(ex.Message)
                    Else
                        WriteToConsole("Error occured: " & ex.Message, False)
                        WriteToConsole("Retrying", False)
                    End If

                End Try
            Next
            WriteToConsole("Presentation " & OutputFile & " successfully generated!", False)
        Catch ex As Exception
            Main = 1
            RemoveSDKRegistry()

            ' The display is held for a keypress unless CONTINUEAFTERERROR was given.
            WriteToConsole("Error: " & ex.Message, Not Options.Contains("CONTINUEAFTERERROR"))
        Finally
            ' This block runs after success, after an error and after the early no-arguments
            ' return.
            DP = Nothing
            KillPowerPoint()
            ' Repeated collect-and-finalize passes let objects freed during one pass's finalizers
            ' be collected in the next.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            If _holddisplay Then
                WriteToConsole("Hit any key to quit.", False)
                Console.ReadKey()
            End If
        End Try

    End Function
    Private Sub KillPowerPoint()
        Try
            Dim p As System.Diagnostics.Process
            ' Errors from listing or killing processes are swallowed, so this call from Finally
            ' never throws.
            For Each p In System.Diagnostics.Process.GetProcesses()
                If p.ProcessName = "POWERPNT" Then
                    Try
                        p.Kill()
                    Catch e As Exception

                    End Try
                End If
            Next
        Catch e As Exception

        End Try
    End Sub
    Private Sub WriteToConsole(ByVal s As String, ByVal HoldDisplay As Boolean)
        If HoldDisplay Then
            _holddisplay = True
        End If
        Console.WriteLine(Now.ToString & "    " & s)

    End Sub
    Private Sub SetSDKRegistry()
        ' If the key is missing, rk is Nothing and each following call fails silently.
        On Error Resume Next
        Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\PresentationPoint\DataPoint ENT 1.1", True)
        rk.SetValue("SDKActive", "1")
        rk.SetValue("HideProgressMeterOpen", "1")
        rk.Close()
    End Sub
    Private Sub RemoveSDKRegistry()
        On Error Resume Next
        Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\PresentationPoint\DataPoint ENT 1.1", True)
        ' This also runs on the error path, where the values may not exist yet; such errors are
        ' ignored.
        rk.DeleteValue("SDKActive")
        rk.DeleteValue("HideProgressMeterOpen")
        rk.Close()

    End Sub
End Module
