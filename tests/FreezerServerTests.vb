Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' 012's freezer OPC server driver, run by its example host (FreezerHost.exe) as an OPC server host
''' runs it, on the sample FreezerOPC.xml (freezer at address 1 on /dev/ttyUSB20) or on it with a
''' second freezer, polling the freezer stand-ins of stubs/devices (/dev/ttyUSB20, 21), started here.
''' The environment needs LD_PRELOAD as stubs/devices/start.sh prints it and a DISPLAY for the
''' driver's message box.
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

    ''' <summary>Starts the host; WaitFor waits up to 20 s for a line of its output holding text;
    ''' Output is its output so far (lock it to read).</summary>
    Friend Shared Function StartHost(ByRef WaitFor As Func(Of String, Boolean), Optional ByRef Output As List(Of String) = Nothing) As Process
        Dim lines As New List(Of String)
        Output = lines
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

    ''' <summary>The sample FreezerOPC.xml with a second freezer, Freezer 2, a copy of the first.</summary>
    Private Shared Function TwoFreezers() As XDocument
        Dim doc As XDocument = XDocument.Load(Path.Combine(Repository, "012_QuaveTo", "example", "FreezerOPC.xml"))
        For Each part As String In {"", "Loops", "SubItems"}
            doc.Root.Add(New XElement(doc.Root.Element("Dev1" & part)) With {.Name = "Dev2" & part})
        Next
        SetItem(doc, "DEVICELIST", "2", "Dev2")
        SetItem(doc, "Dev2", "name", "Freezer 2")
        Return doc
    End Function

    Private Shared Sub SetItem(ByVal doc As XDocument, ByVal section As String, ByVal key As String, ByVal value As String)
        doc.Root.Element(section).Elements("item").Single(Function(item) item.@key = key).@value = value
    End Sub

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
    Public Sub Polling_UnitOffAndMistypedValues_EachReplyGoesToItsOwnTag()
        Devices("freezer=20")
        ' No unit answers at Freezer 2's address, so each of its reads waits out its tries.
        Dim doc As XDocument = TwoFreezers()
        SetItem(doc, "Dev2", "id", "3")
        SetItem(doc, "Dev2", "loopsperdevice", "3")
        doc.Save(Path.Combine(Folder, "FreezerOPC.xml"))
        Dim waitFor As Func(Of String, Boolean) = Nothing, output As List(Of String) = Nothing
        Using host As Process = StartHost(waitFor, output)
            Try
                Assert.True(waitFor("Start: 0"))
                ' Mistyped values are dropped, half a second each, between the reads of Start's pass;
                ' the timer's pass comes meanwhile and must not read the port alongside it.
                For n As Integer = 1 To 3
                    host.StandardInput.WriteLine("Freezer 1.Temp.SP x")
                Next
                Assert.True(waitFor("Freezer 2.Serial Num = -Err- (quality 24)"))
                SyncLock output
                    Assert.DoesNotContain(output, Function(line) line IsNot Nothing AndAlso _
                        (line.Contains("Freezer 2.") AndAlso line.EndsWith("(quality 192)") OrElse line.Contains("Freezer 1.") AndAlso line.EndsWith("(quality 24)")))
                End SyncLock
            Finally
                host.StandardInput.WriteLine()
                host.WaitForExit()
                Devices("stop freezer=20")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Start_GroupedLoopWithUnitsThenASecondPort_PublishesTheUnitsAndOpensThePortAtItsBaudRate()
        Devices("freezer=20 freezer=21")
        ' Freezer 1 has one loop, a group with units; Freezer 2 reads its model on a second port.
        Dim doc As XDocument = TwoFreezers()
        SetItem(doc, "Dev1", "loopsperdevice", "1")
        SetItem(doc, "Dev1Loops", "1", "Temp,3,0,0,False,C")
        SetItem(doc, "Dev1SubItems", "1", "PV,1,2,8,SP,3,3,9")
        SetItem(doc, "Dev2", "port", "/dev/ttyUSB21")
        SetItem(doc, "Dev2", "loopsperdevice", "1")
        doc.Save(Path.Combine(Folder, "FreezerOPC.xml"))
        Dim waitFor As Func(Of String, Boolean) = Nothing
        Using host As Process = StartHost(waitFor)
            Try
                Assert.True(waitFor("Start: 0"))
                Assert.True(waitFor("Freezer 1.Temp.Units = C (quality 192)"))
                Assert.True(waitFor("Freezer 2.ID = U360 (quality 192)"))
                Using stty As Process = Run("stty", "-F /dev/ttyUSB21 speed")
                    Assert.Equal("9600", stty.StandardOutput.ReadToEnd().Trim())
                End Using
            Finally
                host.StandardInput.WriteLine()
                host.WaitForExit()
                Devices("stop freezer=20 freezer=21")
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
