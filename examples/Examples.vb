''' <summary>
''' Short examples of the driver libraries, run against the stand-ins in stubs/devices (README):
'''   Examples.exe freezer PORT ADDRESS [echo]  002 through U360: firmware, temperature, setpoint
'''   Examples.exe incubator PORT          006: readings, then a temperature setpoint
'''   Examples.exe uc CONFIG DEVICEID [LOOP.ITEM VALUE]  009 reads the config, 007 writes, polls
'''   Examples.exe uctcp CONFIG            005 reads a config of the IPADDR form: controllers, loops, items
''' </summary>
Module Examples
  ''' <summary>
  ''' The first argument picks one of four demos, and each demo returns its own exit code. Any other
  ''' first argument falls out of the Select and returns 2. args(0) is read before any check, so at
  ''' least one argument is needed.
  ''' </summary>
  Function Main(ByVal args() As String) As Integer
    Select Case args(0)
      Case "freezer"
        Dim oFreezer As New SybetraComm.U360
        oFreezer.PortName = args(1)
        oFreezer.DevAddress = CInt(args(2))
        ' AndAlso keeps args(3) from being read when only three arguments are given. Echo is on
        ' only when the fourth argument is exactly "echo".
        oFreezer.Echo = args.Length > 3 AndAlso args(3) = "echo"
        ' PortName, DevAddress and Echo are all assigned before Open, and Close comes after the
        ' last read.
        oFreezer.Open()
        Console.WriteLine("Model {0}, firmware {1}, temperature {2}", oFreezer.ReadID, oFreezer.ReadFirmware, oFreezer.ReadProcessVariable)
        oFreezer.Setpoint = "-75"
        Console.WriteLine("Setpoint {0}, comm error {1}", oFreezer.Setpoint, oFreezer.ComError)
        oFreezer.Close()
        ' The exit code is 1 when ComError is set after Close, otherwise 0.
        Return If(oFreezer.ComError, 1, 0)
      Case "incubator"
        Dim oIncubator As New LorneRio.clsZalraNoDev(args(1))
        ' A fixed 4 s pause comes before the first reading. The incubator tests instead poll with
        ' WaitFor until Status is GOOD.
        Threading.Thread.Sleep(4000)
        For i As Integer = 0 To 3
          ' The default indexer gives a loop's name; the tests find "CO2" at index 1. So index 0
          ' is the temperature loop that SP(0) sets below.
          Console.WriteLine("{0}: {1} {2}, setpoint {3}", oIncubator(i), oIncubator.PV(i), oIncubator.Units(i), oIncubator.SP(i))
        Next
        oIncubator.SP(0) = 36.5F
        Threading.Thread.Sleep(4000)
        Console.WriteLine("Firmware {0}, status {1}, temperature setpoint {2}", oIncubator.Firmware, oIncubator.Status, oIncubator.SP(0))
        oIncubator.Dispose()
        ' The exit code comes from Status as it stands after Dispose: 0 only for "GOOD".
        Return If(oIncubator.Status = "GOOD", 0, 1)
      Case "uc"
        Dim oReader As New UCConfigRdr.clsCfgRdr(args(1))
        oReader.ReadCfgFile()
        ' args(2) is the DEVICEID attribute of the config, not the MODBUSID; the config tests look
        ' up DEVICEID 3 and get MODBUSID 7.
        Dim oController As UCConfigRdr.clsUnivController = oReader.GetUController(CInt(args(2)))
        Dim oPoller As New TCPModbus.clsUCTCPModbus(oController)
        ' A write happens only when both LOOP.ITEM and VALUE are given. The item is named in
        ' "Loop.Item" form, as in "Temp.SP".
        If args.Length > 4 Then oPoller.WriteUCItem(args(3), CSng(args(4)))
        Threading.Thread.Sleep(2000)
        Console.WriteLine("{0}: firmware {1} {2}", oController.ControllerName, oController.FirmwareType, oController.FirmwareVerItem.ItemValue)
        For Each oLoop As UCConfigRdr.clsUCLoop In oController.Loops.Values
          For Each oItem As UCConfigRdr.clsUCOPCItem In oLoop.UCItems.Values
            Console.WriteLine("{0}.{1} = {2}", oLoop.LoopName, oItem.Name, oItem.ItemValue)
          Next
        Next
        oPoller.Dispose()
        Return 0
      Case "uctcp"
        Dim oTCPReader As New UCTCPConfigRdr.clsCfgRdr(args(1))
        ' Only this case checks ReadCfgFile. The tests show it returns False for a missing file,
        ' malformed XML or a non-numeric port, and here that gives exit code 1.
        If Not oTCPReader.ReadCfgFile() Then
          Console.WriteLine("Can't read {0}", args(1))
          Return 1
        End If
        For Each oUC As UCTCPConfigRdr.clsUnivController In oTCPReader.UControllers.Values
          Console.WriteLine("{0}: id {1}, Modbus id {2}, {3}:{4}", oUC.ControllerName, oUC.ControllerID, oUC.ModbusID, oUC.IPAddress, oUC.TCPPort)
          For Each oLoop As UCTCPConfigRdr.clsUCLoop In oUC.Loops.Values
            For Each oItem As UCTCPConfigRdr.clsUCOPCItem In oLoop.UCItems.Values
              Console.WriteLine("  {0}.{1}: register {2}, {3} {4}, writeable {5}", oLoop.LoopName, oItem.Name, oItem.BaseRegister, oItem.NumRegisters, oItem.DataType, oItem.Writeable)
            Next
          Next
        Next
        Return 0
    End Select
    Return 2
  End Function
End Module
