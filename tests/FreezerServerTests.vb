Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' 012's freezer OPC server driver, run by its example host (FreezerHost.exe) as an OPC server host
''' runs it, on the sample FreezerOPC.xml (freezer at address 1 on /dev/ttyUSB20), polling the
''' freezer stand-in of stubs/devices, started fresh here. The environment needs LD_PRELOAD as
''' stubs/devices/start.sh prints it and a DISPLAY for the driver's message box.
''' </summary>
Public Class FreezerServerTests

    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Repository As String = Path.GetFullPath(Path.Combine(Folder, "..", "..", "..", ".."))
    Private Shared ReadOnly Registrations As String = Path.Combine(Path.GetTempPath(), "freezer-test-opcservers")

    Private Shared Function Run(ByVal program As String, ByVal arguments As String) As Process
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.EnvironmentVariables("OPC_SERVER_FOLDER") = Registrations
        Return Process.Start(info)
    End Function

    Private Shared Sub Devices(ByVal arguments As String)
        Using script As Process = Run("bash", Path.Combine(Repository, "stubs", "devices", "start.sh") & " " & arguments)
            script.StandardOutput.ReadToEnd()
            script.WaitForExit()
        End Using
    End Sub

    ''' <summary>Starts the host; WaitFor waits up to 20 s for a line of its output holding text.</summary>
    Friend Shared Function StartHost(ByRef WaitFor As Func(Of String, Boolean)) As Process
        Dim lines As New List(Of String)
        Dim host As Process = Run("mono", Path.Combine(Folder, "FreezerHost.exe"))
        AddHandler host.OutputDataReceived, Sub(sender, e)
                                                SyncLock lines
                                                    lines.Add(e.Data)
                                                End SyncLock
                                            End Sub
        host.BeginOutputReadLine()
        WaitFor = Function(text As String)
                      Dim deadline As DateTime = DateTime.Now.AddSeconds(20)
                      Do
                          SyncLock lines
                              If lines.Exists(Function(line) line IsNot Nothing AndAlso line.Contains(text)) Then Return True
                          End SyncLock
                          Thread.Sleep(100)
                      Loop While DateTime.Now < deadline
                      Return False
                  End Function
        Return host
    End Function

    <Fact>
    Public Sub Start_PublishesFreezerValuesAndTakesSetpoint()
        Devices("stop freezer=20")
        Devices("freezer=20")
        File.Copy(Path.Combine(Repository, "012_QuaveTo", "example", "FreezerOPC.xml"), Path.Combine(Folder, "FreezerOPC.xml"), True)
        Dim waitFor As Func(Of String, Boolean) = Nothing
        Using host As Process = StartHost(waitFor)
            Try
                Assert.True(waitFor("Start: 0"))
                Assert.Contains("Freezer 1.Temp.SP", File.ReadAllLines(Path.Combine(Registrations, "Quavovex.ULTFreezer.1.items")))
                Assert.True(waitFor("Freezer 1.ID = U360 (quality 192)"))
                Assert.True(waitFor("Freezer 1.Temp.SP = -80 (quality 192)"))
                host.StandardInput.WriteLine("Freezer 1.Temp.SP -75")
                Assert.True(waitFor("WriteNewItem: 0"))
                Assert.True(waitFor("Freezer 1.Temp.SP = -75 (quality 192)"))
            Finally
                host.StandardInput.WriteLine()
                host.WaitForExit()
                Devices("stop freezer=20")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithoutConfigurationFile_ReturnsErrorCode()
        File.Delete(Path.Combine(Folder, "FreezerOPC.xml"))
        Dim waitFor As Func(Of String, Boolean) = Nothing
        Using host As Process = StartHost(waitFor)
            ' Start tells of the missing file in a message box, closed here as a user would.
            Using box As Process = Run("xdotool", "search --sync --name ""Missing configuration file."" key --window %1 Return")
                If Not box.WaitForExit(20000) Then box.Kill()
            End Using
            Assert.True(waitFor("Start: 1"))
            host.StandardInput.WriteLine()
            host.WaitForExit()
        End Using
    End Sub
End Class
