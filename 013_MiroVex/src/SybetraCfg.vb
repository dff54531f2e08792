Imports System.IO.Ports
Imports UCConfigRdr
Imports TCPModbus

''' <summary>
''' What the setup program's forms share: the logger, the ports that the device list gives to
''' freezers and to universal controllers (the main window refills them from its list), the last
''' search port and address range, and the reads that tell a universal controller's type.
''' </summary>
Module SybetraCfg

    Public Logger As New QuavovexEventLogger.QUAVOVEXEventLogger(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "MiroVex.log"), "MiroVex ")

    Public ULTFreezerPorts As New List(Of String)
    Public UCPorts As New List(Of String)

    Public SearchCommIndex As Integer = 0
    Public SearchLowID As Integer = 1
    Public SearchHighID As Integer = 30

    ''' <summary>
    ''' The first device of the list with that name; devices named "none" are skipped.
    ''' </summary>
    Public Function GetControllerByName(ByVal dList As List(Of OpcDevice), ByVal Name As String) As OpcDevice
        For Each oDev As OpcDevice In dList
            If oDev.mName = Name And oDev.mDevName <> "none" Then
                Return oDev
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the firmware type, agitation, humidity and O2 flags of the controller at IPAddr
    ''' through 007's poller into Device. False when no controller of a known type answers.
    ''' </summary>
    Public Function GetUCTCPControllerInfo(ByVal IPAddr As String, ByVal DevID As Integer, ByVal ModbusID As Integer, ByVal TCPPort As Integer, ByVal Device As OpcDevice) As Boolean
        Dim oUC As New clsUnivController("UC" & DevID.ToString, DevID)
        oUC.IPAddress = IPAddr
        oUC.TCPPort = TCPPort
        oUC.ModbusID = ModbusID
        ' The poller reads all fixed items on its first cycle, the O2 type last.
        Dim oModbus As New clsUCTCPModbus(oUC)
        For i As Integer = 1 To 40
            If oUC.O2Type.Quality = clsUCOPCItem.OPCQuality.GOOD Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Read before the poller stops: it marks every item bad when it ends.
        Dim bFound As Boolean = oUC.FirmwareItem.Quality = clsUCOPCItem.OPCQuality.GOOD AndAlso oUC.FirmwareType <> "none"
        If bFound Then
            Device.mFirmware = oUC.FirmwareType
            Device.mHasAgit = CInt(oUC.HasAgitation.ItemValue)
            Device.mHasRH = CInt(oUC.HasHumidity.ItemValue)
            Device.mO2Type = CInt(oUC.O2Type.ItemValue)
        End If
        oModbus.Dispose()
        Return bFound
    End Function

    ''' <summary>
    ''' The same firmware type read over an RS485 port, as one Modbus RTU frame: the type's name,
    ''' or "none" when no controller of a known type answers at that ID.
    ''' </summary>
    Public Function GetUCControllerType(ByVal CommPort As String, ByVal ID As Integer) As String
        Dim oItem As clsUCOPCItem = New clsUnivController("UC", ID).FirmwareItem
        Dim bReq(7), bResp(8) As Byte, n As Integer
        bReq(0) = CByte(ID)
        bReq(1) = 3
        bReq(2) = CByte(oItem.BaseRegister \ 256)
        bReq(3) = CByte(oItem.BaseRegister Mod 256)
        bReq(5) = CByte(oItem.NumRegisters)
        n = CRC16(bReq, 6)
        bReq(6) = CByte(n And &HFF)
        bReq(7) = CByte(n \ 256)
        Try
            Using oPort As New SerialPort(CommPort, 19200, Parity.None, 8, StopBits.One)
                oPort.ReadTimeout = 500
                oPort.Open()
                oPort.Write(bReq, 0, 8)
                n = 0
                Do While n < 9
                    n += oPort.Read(bResp, n, 9 - n)
                Loop
            End Using
        Catch ex As Exception
            Return "none"
        End Try
        n = CRC16(bResp, 7)
        If bResp(0) <> ID Or bResp(1) <> 3 Or bResp(2) <> 4 Or bResp(7) <> (n And &HFF) Or bResp(8) <> n \ 256 Then
            Return "none"
        End If
        Select Case BitConverter.ToSingle(New Byte() {bResp(6), bResp(5), bResp(4), bResp(3)}, 0)
            Case 1
                Return "S41i"
            Case 10
                Return "CO170R"
            Case 20
                Return "CO170S"
        End Select
        Return "none"
    End Function

    ''' <summary>
    ''' CRC-16/MODBUS of the first Count bytes; the low byte is sent first.
    ''' </summary>
    Private Function CRC16(ByVal Data() As Byte, ByVal Count As Integer) As Integer
        Dim iCRC As Integer = &HFFFF
        For i As Integer = 0 To Count - 1
            iCRC = iCRC Xor Data(i)
            For b As Integer = 1 To 8
                If (iCRC And 1) <> 0 Then
                    iCRC = (iCRC >> 1) Xor &HA001
                Else
                    iCRC = iCRC >> 1
                End If
            Next
        Next
        Return iCRC
    End Function

End Module
