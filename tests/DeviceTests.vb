Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Starts and stops the device stand-ins with stubs/devices/start.sh. Links and ports count from
''' DEVICES_TTY_BASE (/dev/ttyUSB0) and DEVICES_TCP_BASE (15020), so checkouts can test side by side.
''' The test process needs the LD_PRELOAD that start.sh prints.
''' </summary>
Friend Module StandIns
  ''' <summary>
  ''' The result is the offset plus DEVICES_TTY_BASE, or plus 0 when the variable is unset. For
  ''' example, Tty(1) is 1, which gives /dev/ttyUSB1.
  ''' </summary>
  Friend Function Tty(ByVal n As Integer) As Integer
    Return CInt(If(Environment.GetEnvironmentVariable("DEVICES_TTY_BASE"), "0")) + n
  End Function
  ''' <summary>
  ''' With DEVICES_TCP_BASE unset, Tcp(3) is 15020 + 3 = 15023.
  ''' </summary>
  Friend Function Tcp(ByVal n As Integer) As Integer
    Return CInt(If(Environment.GetEnvironmentVariable("DEVICES_TCP_BASE"), "15020")) + n
  End Function
  Friend Sub StartScript(ByVal args As String)
    Dim sDir As String = AppContext.BaseDirectory
    ' TrimEnd matters because Path.GetDirectoryName of a path ending in "/" returns the same
    ' folder. Without it the loop would never climb toward Suite.sln.
    Do Until File.Exists(Path.Combine(sDir, "Suite.sln"))
      sDir = Path.GetDirectoryName(sDir.TrimEnd("/"c))
    Loop
    Dim p As New Process
    p.StartInfo = New ProcessStartInfo("bash", Path.Combine(sDir, "stubs", "devices", "start.sh") & " " & args)
    p.StartInfo.UseShellExecute = False
    p.StartInfo.RedirectStandardOutput = True
    p.Start()
    ' Reading the output to its end before WaitForExit keeps the script from blocking on a full
    ' pipe. Any nonzero exit fails the calling test.
    p.StandardOutput.ReadToEnd()
    p.WaitForExit()
    Assert.Equal(0, p.ExitCode)
  End Sub
  ''' <summary>
  ''' The condition is tried up to 200 times, 100 ms apart, which is about 20 s. The result is True
  ''' as soon as it holds.
  ''' </summary>
  Friend Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
    For i As Integer = 1 To 200
      If condition() Then Return True
      Threading.Thread.Sleep(100)
    Next
    Return False
  End Function
End Module

Public Class FreezerTests
  Implements IDisposable
  Private ReadOnly mDevice As String = "freezer=" & Tty(0) & ":1/U360,2/A1880/echo,0/U360"
  Private ReadOnly oFreezer As New SybetraComm.U360

  Public Sub New()
    StartScript(mDevice)
    oFreezer.PortName = "/dev/ttyUSB" & Tty(0)
    ' Open returns False on success here; a True result makes the assertion show the LD_PRELOAD
    ' hint.
    Assert.False(oFreezer.Open(), "Opening the pty needs the LD_PRELOAD that stubs/devices/start.sh prints.")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    oFreezer.Close()
    StartScript("stop " & mDevice)
  End Sub

  <Fact>
  Public Sub U360_ReadsFirmwareAndTemperatureAndSetsSetpointWithEcho()
    oFreezer.DevAddress = 2
    oFreezer.Echo = True
    Assert.Equal("A1880", oFreezer.ReadID())
    Assert.Equal("V1.20", oFreezer.ReadFirmware())
    Assert.True(IsNumeric(oFreezer.ReadProcessVariable()))
    oFreezer.Setpoint = "-75"
    Assert.False(oFreezer.ComError)
    Assert.Equal("-75", oFreezer.Setpoint)
  End Sub

  <Fact>
  Public Sub U360_ChangesAddressOfUnconfiguredUnit_ComErrorWhenNoUnitAnswers()
    oFreezer.DevAddress = 0
    ' ChangeAddress also returns False on success. After the move, the unit answers at 5 and
    ' nothing answers at 0.
    Assert.False(oFreezer.ChangeAddress(5))
    oFreezer.DevAddress = 5
    Assert.Equal("U360", oFreezer.ReadID())
    oFreezer.DevAddress = 0
    Assert.Equal("", oFreezer.ReadFirmware())
    Assert.True(oFreezer.ComError)
    ' A read that gets no answer leaves "", sets ComError and leaves CommErrorTries equal to
    ' ComTries.
    Assert.Equal(oFreezer.ComTries, oFreezer.CommErrorTries)
  End Sub
End Class

Public Class IncubatorTests
  Implements IDisposable
  ''' <summary>
  ''' Tty(1) keeps this class off the freezer's tty, so the two classes can run at once.
  ''' </summary>
  Private ReadOnly mDevice As String = "incubator=" & Tty(1)

  Public Sub New()
    StartScript(mDevice)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    StartScript("stop " & mDevice)
  End Sub

  <Fact>
  Public Sub ZalraNoDev_ReadsTheIncubatorAndSetsAnAcknowledgedSetpoint()
    Using oIncubator As New LorneRio.clsZalraNoDev("/dev/ttyUSB" & Tty(1))
      Assert.True(WaitFor(Function() oIncubator.Status = "GOOD" And oIncubator.SPWriteable(1)))
      Assert.Equal("CO2", oIncubator(1))
      Assert.StartsWith("CO", oIncubator.Firmware)
      Assert.True(oIncubator.PV(0) > 0)
      oIncubator.SP(1) = 7.5F
      Assert.True(WaitFor(Function() oIncubator.SP(1) = 7.5F))
      Assert.Equal("GOOD", oIncubator.Status)
    End Using
  End Sub

  ''' <summary>
  ''' Commands go out in loop order, so once the temperature setpoint set last is reported, the CO2
  ''' command set before it has been sent too. A pass starts with a read that waits its 1 s timeout,
  ''' then a command waits 500 ms for its OK.
  ''' </summary>
  <Fact>
  Public Sub ZalraNoDev_SendsTheLatestSetpointOfALoop()
    Using oIncubator As New LorneRio.clsZalraNoDev("/dev/ttyUSB" & Tty(1))
      Assert.True(WaitFor(Function() oIncubator.SPWriteable(0) And oIncubator.SPWriteable(1)))
      ' CO2 is set to 7.5 and back before the temperature setpoint. Once 36.5 shows, CO2 must
      ' still show its first value, so only a loop's latest setpoint counts.
      Dim fCO2 As Single = oIncubator.SP(1)
      oIncubator.SP(1) = 7.5F
      oIncubator.SP(1) = fCO2
      oIncubator.SP(0) = 36.5F
      Assert.True(WaitFor(Function() oIncubator.SP(0) = 36.5F))
      Assert.Equal(fCO2, oIncubator.SP(1))
      oIncubator.SP(1) = 6.0F
      ' 1250 ms lies between the 1 s read timeout and the 1.5 s by which a command's 500 ms OK
      ' wait ends. 6.5 is set during that pass and must still end up as the setpoint.
      Threading.Thread.Sleep(1250)
      oIncubator.SP(1) = 6.5F
      Assert.True(WaitFor(Function() oIncubator.SP(1) = 6.5F))
    End Using
  End Sub

  <Fact>
  Public Sub ZalraNoDev_StatusGoesBadWhenThePortFails()
    Using oIncubator As New LorneRio.clsZalraNoDev("/dev/ttyUSB" & Tty(1))
      Assert.True(WaitFor(Function() oIncubator.Status = "GOOD"))
      StartScript("stop " & mDevice)
      Assert.True(WaitFor(Function() oIncubator.Status = "BAD"))
    End Using
  End Sub

  ''' <summary>
  ''' The incubator sends no echo; its reply to the frame starts with CR, the frame's last byte.
  ''' </summary>
  <Fact>
  Public Sub SybetraComm_BytesWrittenSucceedAndMissingEchoesFail()
    Dim oComm As New SybetraComm.SybetraComm
    ' Like TxData, Open returns False for success and True for failure.
    Assert.False(oComm.Open("/dev/ttyUSB" & Tty(1)))
    Try
      Assert.False(oComm.TxData(New Byte() {AscW("V"c), 13}))
      ' With LF as terminator, the reply is read through LF, so the expected text ends with CR and
      ' LF.
      oComm.RxTerminator = SybetraComm.SybetraComm.Terminators.LF
      Assert.Equal("CO170R V2.05" & vbCrLf, oComm.RxData())
      oComm.Echo = True
      ' With Echo on, TxData waits for the frame to come back. The incubator sends no echo, so
      ' this must report failure.
      Assert.True(oComm.TxData(1, "V" & vbCr))
    Finally
      oComm.Close()
    End Try
  End Sub
End Class

''' <summary>
''' These tests run apart from every other test. The descriptor count in the unreachable-controller
''' test relies on that.
''' </summary>
<CollectionDefinition("Controller", DisableParallelization:=True)>
Public Class ControllerCollection
End Class

<Collection("Controller")>
Public Class ControllerTests
  Private Shared Function Config(ByVal port As Integer) As String
    Dim sPath As String = Path.GetTempFileName()
    File.WriteAllText(sPath, _
      "<DEVICE_CONFIG><DEVITEM DEVICENAME=""UC1"" DEVICEID=""1"" MODBUSID=""1"" TCPPORT=""" & port & """ IPADDRESS=""127.0.0.1""/>" & _
      "<OPCLoop LOOPNAME=""Temp""><OPCItem NAME=""PV"" BASEREG=""100"" NUMREGS=""2"" DATATYPE=""FLOAT"" UPDATERATE=""1""/>" & _
      "<OPCItem NAME=""SP"" BASEREG=""102"" NUMREGS=""2"" DATATYPE=""FLOAT"" UPDATERATE=""1"" WRITEABLE=""TRUE""/></OPCLoop></DEVICE_CONFIG>")
    Return sPath
  End Function

  Private Shared Function Controller(ByVal port As Integer) As UCConfigRdr.clsUnivController
    Dim oReader As New UCConfigRdr.clsCfgRdr(Config(port))
    Assert.True(oReader.ReadCfgFile())
    Return oReader.GetUController(1)
  End Function

  <Fact>
  Public Sub UCTCPModbus_ReadsFirmwareAndLoopItemAndWritesSetpoint()
    Dim oController As UCConfigRdr.clsUnivController = Controller(Tcp(0))
    Dim mDevice As String = "uc=" & Tcp(0) & ":" & Config(Tcp(0))
    StartScript(mDevice)
    Try
      Using oPoller As New TCPModbus.clsUCTCPModbus(oController)
        oPoller.WriteUCItem("Temp.SP", 42.5F)
        Dim oPV As UCConfigRdr.clsUCOPCItem = oController.GetLoopByName("Temp").GetUCItem("PV")
        ' CStr compares the polled setpoint as text, "42.5".
        Assert.True(WaitFor(Function() CStr(oController.GetLoopByName("Temp").GetUCItem("SP").ItemValue) = "42.5"))
        Assert.Equal("CO170R", oController.FirmwareType)
        ' 192 is OPCQuality.GOOD. The test expects PV to pass 40 after the 42.5 setpoint is
        ' written.
        Assert.True(WaitFor(Function() oPV.Quality = 192 AndAlso CSng(oPV.ItemValue) > 40))
      End Using
    Finally
      StartScript("stop " & mDevice)
    End Try
  End Sub

  ''' <summary>
  ''' A controller of the test's own that answers every read with 2.5, but the firmware type with
  ''' a wrong CRC and the humidity flag (read before the O2 type) not at all.
  ''' </summary>
  <Fact>
  Public Sub UCTCPModbus_ReplyWithBadCrcOrNoReplyLeavesItemBad()
    Dim oListener As New TcpListener(IPAddress.Loopback, Tcp(1))
    oListener.Start()
    Dim oController As UCConfigRdr.clsUnivController = Controller(Tcp(1))
    Dim tServer As New Threading.Thread(
      Sub()
        Try
          Using oClient As TcpClient = oListener.AcceptTcpClient(), oStream As NetworkStream = oClient.GetStream()
            Dim bReq(7) As Byte
            Do While oStream.Read(bReq, 0, 8) = 8
              ' The register is bytes 2 and 3, high byte first; for example, bytes 40 and 30 give
              ' 40 × 256 + 30 = 10270. That register gets no reply at all.
              Dim iReg As Integer = bReq(2) * 256 + bReq(3)
              If iReg = 10270 Then Continue Do
              ' Every answered read gets four data bytes, which the test reads back as 2.5 in
              ' FirmwareVerItem.
              Dim bResp() As Byte = {1, 3, 4, &H40, &H20, 0, 0, 0, 0}
              Dim iCrc As Integer = Crc16(bResp, 7)
              bResp(7) = CByte(iCrc And &HFF)
              bResp(8) = CByte(iCrc >> 8)
              ' For register 21334, flipping the CRC's high byte makes that one reply fail its
              ' check.
              If iReg = 21334 Then bResp(8) = CByte(bResp(8) Xor &HFF)
              oStream.Write(bResp, 0, 9)
            Loop
          End Using
        Catch ex As Exception
        End Try
      End Sub)
    tServer.Start()
    Try
      Using oPoller As New TCPModbus.clsUCTCPModbus(oController)
        ' O2Type reaching GOOD shows the poll went on past the unanswered read.
        Assert.True(WaitFor(Function() oController.O2Type.Quality = 192))
        Assert.Equal(2.5F, CSng(oController.FirmwareVerItem.ItemValue))
        Assert.NotEqual(192, CInt(oController.FirmwareItem.Quality))
        Assert.NotEqual(192, CInt(oController.HasHumidity.Quality))
      End Using
    Finally
      ' Stopping the listener, or the poller closing its socket, throws in the server thread. The
      ' empty Catch lets that just end the thread.
      oListener.Stop()
    End Try
  End Sub

  <Fact>
  Public Sub UCTCPModbus_WriteOfAValueThatIsNoNumberIsDropped()
    Dim oController As UCConfigRdr.clsUnivController = Controller(Tcp(2))
    Dim mDevice As String = "uc=" & Tcp(2) & ":" & Config(Tcp(2))
    StartScript(mDevice)
    Try
      Using oPoller As New TCPModbus.clsUCTCPModbus(oController)
        ' "warm" is no number; PV must still reach GOOD, so the write is dropped without stopping
        ' the poll.
        oPoller.WriteUCItem("Temp.SP", "warm")
        Dim oPV As UCConfigRdr.clsUCOPCItem = oController.GetLoopByName("Temp").GetUCItem("PV")
        Assert.True(WaitFor(Function() oPV.Quality = 192))
      End Using
    Finally
      StartScript("stop " & mDevice)
    End Try
  End Sub

  ''' <summary>
  ''' Writes of items the controller lacks, from another thread, while the poll thread goes
  ''' through the queue, against a controller of the test's own that counts its connections.
  ''' </summary>
  <Fact>
  Public Sub UCTCPModbus_WritesFromAnotherThreadKeepTheConnection()
    Dim oListener As New TcpListener(IPAddress.Loopback, Tcp(3))
    oListener.Start()
    Dim iConnections As Integer = 0
    Dim tServer As New Threading.Thread(
      Sub()
        Try
          Do
            ' Each accepted client is answered by Answer on the thread pool, and each acceptance
            ' is counted.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Answer, oListener.AcceptTcpClient())
            iConnections += 1
          Loop
        Catch ex As Exception
        End Try
      End Sub)
    tServer.Start()
    Try
      Using oPoller As New TCPModbus.clsUCTCPModbus(Controller(Tcp(3)))
        Dim dEnd As Date = Now.AddSeconds(3)
        Dim i As Integer = 0
        Do While Now < dEnd
          ' i Mod 10 cycles through Setpoint0 to Setpoint9, names the config lacks, for 3 s.
          oPoller.WriteUCItem("Temp.Setpoint" & i Mod 10, i)
          i += 1
        Loop
        ' All those writes must have gone through the one connection made at start.
        Assert.Equal(1, iConnections)
      End Using
    Finally
      oListener.Stop()
    End Try
  End Sub

  ''' <summary>
  ''' Nothing listens on Tcp(1) outside the test above that uses it; the tests of this class run
  ''' apart from other tests, which open files and sockets of their own.
  ''' </summary>
  <Fact>
  Public Sub UCTCPModbus_UnreachableControllerLeavesNoSocketsOpen()
    ' The count is taken from the entries of /proc/self/fd for this process. After 4.5 s against
    ' the unanswered Tcp(1) and Dispose, at most one descriptor more is allowed.
    Dim iOpen As Integer = Directory.GetFileSystemEntries("/proc/self/fd").Length
    Using oPoller As New TCPModbus.clsUCTCPModbus(Controller(Tcp(1)))
      Threading.Thread.Sleep(4500)
    End Using
    Assert.InRange(Directory.GetFileSystemEntries("/proc/self/fd").Length, 0, iOpen + 1)
  End Sub

  ''' <summary>
  ''' Answers each read with 2.5 and each write as done, until the client closes.
  ''' </summary>
  Private Shared Sub Answer(ByVal oClient As Object)
    Try
      Using oTcp As TcpClient = oClient, oStream As NetworkStream = oTcp.GetStream()
        Dim bReq(12) As Byte
        ' Each request's first 8 bytes are read first. A read reply echoes the address, then gives
        ' function 3 and 4 data bytes, for 9 bytes in all.
        Do While oStream.Read(bReq, 0, 8) = 8
          Dim bResp() As Byte = {bReq(0), 3, 4, &H40, &H20, 0, 0, 0, 0}
          If bReq(1) = 16 Then
            ' For a function-16 write, byte 6 is the data byte count, and that count plus one more
            ' byte completes the frame. For two registers this is 4 + 1 = 5 more, 13 bytes in all,
            ' which just fits bReq. The reply echoes the register and quantity.
            oStream.Read(bReq, 8, bReq(6) + 1)
            bResp = New Byte() {bReq(0), 16, bReq(2), bReq(3), bReq(4), bReq(5), 0, 0}
          End If
          Dim iCrc As Integer = Crc16(bResp, bResp.Length - 2)
          bResp(bResp.Length - 2) = CByte(iCrc And &HFF)
          bResp(bResp.Length - 1) = CByte(iCrc >> 8)
          oStream.Write(bResp, 0, bResp.Length)
        Loop
      End Using
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' This is the Modbus CRC-16: the start value is FFFF and the reflected polynomial is A001.
  ''' Callers store the result low byte first.
  ''' </summary>
  Private Shared Function Crc16(ByVal bData() As Byte, ByVal iLen As Integer) As Integer
    Dim iCrc As Integer = &HFFFF
    For i As Integer = 0 To iLen - 1
      iCrc = iCrc Xor bData(i)
      For j As Integer = 1 To 8
        iCrc = If((iCrc And 1) = 1, (iCrc >> 1) Xor &HA001, iCrc >> 1)
      Next
    Next
    Return iCrc
  End Function
End Class
