' Polls a controller's Modbus registers over TCP on a background thread and sends it queued
' writes. The constructor reads host and port from the controller, fills the CRC tables and starts
' the thread. The thread reconnects in a loop and, while connected, runs cycles: it sends at most
' one queued write, then reads every item whose update rate matches the cycle counter.
' ReadItemValue and WriteItemValue build request frames, sign them with CalcCRC16, wait for the
' reply and check it. WriteUCItem fills the shared request dictionary under a lock, and Dispose
' sets the stop flag and waits for the thread.
Imports UCConfigRdr

Public Class clsUCTCPModbus
    Implements IDisposable
#Region "Variable Declarations"
    ''' <summary>
    ''' Replaced on every reconnect pass by the comm thread; read and sent on only by that thread
    ''' until Dispose closes it.
    ''' </summary>
    Private moSckt As System.Net.Sockets.Socket = Nothing      'Modbus

    Private miTCPPort As Integer
    Private msHostname As String
    Private moController As clsUnivController

    ''' <summary>
    ''' Starts True and is cleared just before the thread starts; the thread checks it in both its
    ''' inner and outer loop conditions.
    ''' </summary>
    Private mbStopThread As Boolean = True
    Private mtTCPThread As System.Threading.Thread
    ''' <summary>
    ''' HiCRC and LoCRC are 256-entry lookup tables indexed by one byte; InitializeCRCTables fills
    ''' them and CalcCRC16 reads them.
    ''' </summary>
    Private HiCRC(255) As Byte          'High byte of CRC
    Private LoCRC(255) As Byte          'Lower byte of CRC
    ''' <summary>
    ''' Pending writes keyed by "loop key.item key"; WriteUCItem adds to it and the comm thread
    ''' removes entries, both under a lock on this object.
    ''' </summary>
    Private moSetReqs As Dictionary(Of String, Object)

    Private Declare Sub CpySngToInt Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As UInt16, ByRef Source As Single, ByVal Length As Long)
    Private Declare Sub CpyIntToSng Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Single, ByRef Source As UInt16, ByVal Length As Long)
#End Region
#Region "Constructor"
    ''' <summary>
    ''' The thread starts inside the constructor, so the controller's loops, items and address must
    ''' already be set up when the object is built.
    ''' </summary>
    Public Sub New(ByVal Controller As clsUnivController)
        moController = Controller
        msHostname = moController.IPAddress
        miTCPPort = moController.TCPPort
        moSetReqs = New Dictionary(Of String, Object)

        ' Must run before the thread starts, since every frame the thread builds or checks uses
        ' the tables.
        InitializeCRCTables()

        ' The flag is cleared before Start so the thread's first loop check sees it as running.
        mtTCPThread = New Threading.Thread(AddressOf ModbusCommThread)
        mbStopThread = False
        mtTCPThread.Start()
    End Sub
#End Region
#Region "Properties"
    Public ReadOnly Property HostName() As String
        Get
            Return msHostname
        End Get
    End Property

    Public ReadOnly Property TCPPort() As Integer
        Get
            Return miTCPPort
        End Get
    End Property
#End Region
#Region "Methods"
    ''' <summary>
    ''' Only the latest value per key is kept. Several writes to the same item before the thread
    ''' sends them result in a single write of the last value. The queue is locked while the
    ''' thread sends from it, so a call may wait for one write's reply.
    ''' </summary>
    Public Sub WriteUCItem(ByVal UCItem As String, ByVal Value As Object)
        ' The comm thread splits the key at its first dot, e.g. "L1.SP" is loop "L1" and item
        ' "SP"; a key that doesn't resolve is later dropped without being sent.
        If Not moSetReqs Is Nothing Then
            SyncLock moSetReqs
                ' Replacing the value in place means only the latest value for a key is held until
                ' the thread sends it.
                If moSetReqs.ContainsKey(UCItem) Then
                    moSetReqs(UCItem) = Value
                Else
                    moSetReqs.Add(UCItem, Value)
                End If
            End SyncLock
        End If

    End Sub
    ''' <summary>
    ''' Runs until mbStopThread is set; each outer pass makes a new socket, connects, polls until
    ''' the link drops or an exception escapes, then pauses one second and tries again.
    ''' </summary>
    Private Sub ModbusCommThread()
        Dim oLoop As clsUCLoop = Nothing
        Dim iLoc As Integer
        Dim oItem As clsUCOPCItem = Nothing
        Dim iCycleCtr As Integer
        Dim oVal As Object
        Dim sKey As String

        ' The cycle counter keeps its value across reconnects and wraps from 59 to 0, so update
        ' rates are counted in poll cycles, not seconds.
        iCycleCtr = 0

        Do
            If Not moController Is Nothing Then

                ' A new socket is created on every pass, once the last one is closed. The inner loop
                ' ends on stop, disconnect or any exception, and after the one-second pause below
                ' the connection is tried again.
                If Not moSckt Is Nothing Then moSckt.Close()
                moSckt = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
                Try
                    moSckt.Connect(msHostname, miTCPPort)
                Catch ex As Exception
                    ' A failed connect marks every loop item and both firmware items BAD; the
                    ' inner loop below then doesn't run because the socket isn't connected.
                    For Each oLoop In moController.Loops.Values
                        For Each oItem In oLoop.UCItems.Values
                            oItem.Quality = clsUCOPCItem.OPCQuality.BAD
                        Next
                    Next
                    moController.FirmwareItem.Quality = clsUCOPCItem.OPCQuality.BAD
                    moController.FirmwareVerItem.Quality = clsUCOPCItem.OPCQuality.BAD
                End Try
                If Not moSckt Is Nothing Then
                    ' Short pause after connecting before the first request is sent.
                    System.Threading.Thread.Sleep(100)
                    Try
                        ' Any exception from a read, a write or an item with an update rate of
                        ' zero lands in the Catch below, which ends this inner loop and leads to a
                        ' reconnect.
                        Do While Not mbStopThread And moSckt.Connected

                            ' Holding the lock for the whole send and reply wait keeps WriteUCItem
                            ' from changing the entry being sent.
                            If Not moSetReqs Is Nothing Then
                                SyncLock moSetReqs
                                    If moSetReqs.Count > 0 Then
#Region "WriteItem"
                                        ' The scan stops at the first key that resolves to an
                                        ' item, so at most one write is sent per cycle; keys
                                        ' without a dot, starting with a dot, or whose loop or
                                        ' item lookup throws are passed over.
                                        For Each sReqKey As String In moSetReqs.Keys
                                            oLoop = Nothing
                                            oItem = Nothing
                                            sKey = sReqKey
                                            ' InStr is one-based and returns 0 when there is no
                                            ' dot, so only a dot after at least one character
                                            ' gives a loop key.
                                            iLoc = InStr(sReqKey, ".")
                                            If iLoc > 1 Then
                                                Try
                                                    oLoop = moController.Loops.Item(Left(sReqKey, iLoc - 1))
                                                    If Not oLoop Is Nothing Then
                                                        oItem = oLoop.UCItems.Item(Right(sReqKey, Len(sReqKey) - iLoc))
                                                        oVal = moSetReqs(sReqKey)
                                                        Exit For
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        Next
                                        ' The entry is removed only when WriteItemValue returns
                                        ' True; False keeps it for the next cycle. If Send throws,
                                        ' the exception leaves the SyncLock, the lock is released
                                        ' and the entry stays queued.
                                        If Not oItem Is Nothing Then
                                            If WriteItemValue(moController.ModbusID, oItem, oVal) Then
                                                moSetReqs.Remove(sKey)
                                            End If
                                        Else
                                            ' When no key resolved, sKey holds the last key
                                            ' scanned, so one unresolvable key is discarded per
                                            ' cycle.
                                            moSetReqs.Remove(sKey)
                                        End If
#End Region
                                    End If
                                End SyncLock
                            End If
                            ' The five controller-level items are read before the loop items, each
                            ' only when it is non-Nothing and its update rate divides the cycle
                            ' counter.
                            If Not moController.FirmwareItem Is Nothing Then
                                If iCycleCtr Mod moController.FirmwareItem.UpdateRate = 0 Then
                                    ReadItemValue(moController.ModbusID, moController.FirmwareItem)
                                End If
                            End If
                            If Not moController.FirmwareVerItem Is Nothing Then
                                If iCycleCtr Mod moController.FirmwareVerItem.UpdateRate = 0 Then
                                    ReadItemValue(moController.ModbusID, moController.FirmwareVerItem)
                                End If
                            End If
                            If Not moController.HasAgitation Is Nothing Then
                                If iCycleCtr Mod moController.HasAgitation.UpdateRate = 0 Then
                                    ReadItemValue(moController.ModbusID, moController.HasAgitation)
                                End If
                            End If
                            If Not moController.HasHumidity Is Nothing Then
                                If iCycleCtr Mod moController.HasHumidity.UpdateRate = 0 Then
                                    ReadItemValue(moController.ModbusID, moController.HasHumidity)
                                End If
                            End If
                            If Not moController.O2Type Is Nothing Then
                                If iCycleCtr Mod moController.O2Type.UpdateRate = 0 Then
                                    ReadItemValue(moController.ModbusID, moController.O2Type)
                                End If
                            End If
                            ' Every item of every loop is visited; e.g. an update rate of 5 reads
                            ' on cycles 0, 5 … 55, while 7 reads on 0, 7 … 56 and then again at 0,
                            ' a gap of four cycles.
                            If moController.Loops.Count > 0 Then
                                For Each sLoopKey As String In moController.Loops.Keys
                                    oLoop = moController.Loops.Item(sLoopKey)
                                    If oLoop.UCItems.Count > 0 Then
                                        For Each sItemKey As String In oLoop.UCItems.Keys
                                            oItem = oLoop.UCItems.Item(sItemKey)
                                            If iCycleCtr Mod oItem.UpdateRate = 0 Then
                                                ReadItemValue(moController.ModbusID, oItem)
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                            ' Cycles aren't timed; their length is set by the reply waits of the
                            ' reads and writes done in them.
                            iCycleCtr += 1
                            If iCycleCtr >= 60 Then
                                iCycleCtr = 0
                            End If
                        Loop
                    Catch ex As Exception
                    End Try
                ElseIf Not moController Is Nothing Then
                    For Each oLoop In moController.Loops.Values
                        For Each oItem In oLoop.UCItems.Values
                            oItem.Quality = clsUCOPCItem.OPCQuality.BAD
                        Next
                    Next
                    moController.FirmwareItem.Quality = clsUCOPCItem.OPCQuality.BAD
                    moController.FirmwareVerItem.Quality = clsUCOPCItem.OPCQuality.BAD
                End If
            End If
            ' One-second pause before the next reconnect attempt, and also the longest delay
            ' between setting the stop flag and the loop ending after a dropped link.
            System.Threading.Thread.Sleep(1000)
        Loop Until mbStopThread
        ' On shutdown every item is marked BAD so clients don't keep seeing the last good values
        ' as current.
        If Not moController Is Nothing Then
            For Each oLoop In moController.Loops.Values
                For Each oItem In oLoop.UCItems.Values
                    oItem.Quality = clsUCOPCItem.OPCQuality.BAD
                Next
            Next
            moController.FirmwareItem.Quality = clsUCOPCItem.OPCQuality.BAD
            moController.FirmwareVerItem.Quality = clsUCOPCItem.OPCQuality.BAD
        End If
        ' Dispose may also close the socket; both places check for Nothing first and set the field
        ' to Nothing afterwards.
        If Not moSckt Is Nothing Then
            moSckt.Close()
            moSckt = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sends a Modbus function 3 (read holding registers) request for the item's registers and, if
    ''' a complete and valid reply arrives, stores the decoded value with GOOD quality and a time
    ''' stamp; on any failure the item is left unchanged.
    ''' </summary>
    Private Sub ReadItemValue(ByVal ModID As Integer, ByVal Item As clsUCOPCItem)
        Dim bOK As Boolean
        Dim bResp(), bReq() As Byte
        Dim iBaseReg, iLen As Integer
        Dim bCRC() As Byte
        Dim iNumRegs As Integer
        Dim bFloatBytes(3) As Byte
        Dim fVal As Single
        Dim iWaitCycles As Integer
        ' The request is 8 bytes: unit ID, function code, start register, register count (both
        ' high byte first), then two CRC bytes.
        bReq = New Byte(7) {}
        bCRC = New Byte(1) {}
        iBaseReg = Item.BaseRegister
        iNumRegs = Item.NumRegisters
        bReq(0) = CByte(ModID)
        bReq(1) = 3
        ' Register numbers are split high byte first; e.g. base register 300 gives 1 and 44.
        bReq(2) = CByte(iBaseReg \ 256)
        bReq(3) = CByte(iBaseReg Mod 256)
        bReq(4) = CByte(iNumRegs \ 256)
        bReq(5) = CByte(iNumRegs Mod 256)
        CalcCRC16(bReq, 6, bCRC)
        bReq(6) = bCRC(0) ' low byte
        bReq(7) = bCRC(1) ' high byte
        ' E.g. two registers give 9 bytes: unit ID, function, byte count, four data bytes and two
        ' CRC bytes.
        iLen = 5 + iNumRegs * 2 'Messages are 5 header characters + 2 bytes for each integer value

        Try
            ' Bytes left over from an earlier request are drained so a late reply isn't read as
            ' the answer to this one.
            If moSckt.Available > 0 Then
                ReDim bResp(moSckt.Available)         'Read trash from pipe
                moSckt.Receive(bResp, UBound(bResp), System.Net.Sockets.SocketFlags.None)
            End If
            ' ReDim sizes the buffer to exactly iLen bytes, since the upper bound is iLen - 1.
            ReDim bResp(iLen - 1)
            moSckt.Send(bReq)
            iWaitCycles = 0
            ' Waits up to ten 50 ms steps, 500 ms in all, for the full reply to arrive.
            Do While moSckt.Available < iLen And iWaitCycles < 10
                iWaitCycles += 1
                System.Threading.Thread.Sleep(50)
            Loop
            ' A reply with fewer than iLen bytes leaves bOK False and is left in the socket; the
            ' next read drains it before sending.
            If moSckt.Available >= iLen Then
                moSckt.Receive(bResp, iLen, System.Net.Sockets.SocketFlags.None)
                bOK = True
            Else
                bOK = False
            End If
        Catch ex As Exception
        End Try
        Try
            If bOK Then
                ' The reply must echo the unit ID and the function code, and carry a byte count of
                ' two per register; any mismatch leaves the item unchanged.
                If bResp(0) <> ModID Then
                    Exit Sub
                End If
                If bResp(1) <> 3 Then
                    Exit Sub
                End If
                If bResp(2) <> iNumRegs * 2 Then
                    Exit Sub
                End If
                ' The CRC is recomputed over everything but the last two bytes and compared byte
                ' by byte in the order CalcCRC16 returns them.
                CalcCRC16(bResp, iLen - 2, bCRC)
                If bCRC(0) <> bResp(iLen - 2) Or bCRC(1) <> bResp(iLen - 1) Then
                    Exit Sub
                End If

                ' Quality and time stamp are set before the value is decoded, so a data type not
                ' listed below still marks the item GOOD without changing its value.
                Item.Quality = clsUCOPCItem.OPCQuality.GOOD
                Item.TimeStamp = Now
                Select Case UCase(Item.DataType)
                    Case "FLOAT"
                        ' The four data bytes arrive high byte first and are reversed for
                        ' BitConverter, which reads in the machine's byte order; the same decode
                        ' is used for FWTYPE.
                        bFloatBytes(0) = bResp(6)
                        bFloatBytes(1) = bResp(5)
                        bFloatBytes(2) = bResp(4)
                        bFloatBytes(3) = bResp(3)
                        fVal = BitConverter.ToSingle(bFloatBytes, 0)
                        Item.ItemValue = fVal
                    Case "BOOL"
                        ' Any non-zero bit in the first register reads as True.
                        If bResp(3) <> 0 Or bResp(4) <> 0 Then
                            Item.ItemValue = True
                        Else
                            Item.ItemValue = False
                        End If
                    Case "CMLOOKUP"
                        ' The low byte of the first register indexes the controller's control-mode
                        ' and units lookups; an index the lookup rejects throws and is swallowed,
                        ' leaving the value unchanged.
                        Item.ItemValue = moController.ControlModes(bResp(4))
                    Case "UNLOOKUP"
                        Item.ItemValue = moController.Units(bResp(4))
                    Case "FWTYPE"
                        bFloatBytes(0) = bResp(6)
                        bFloatBytes(1) = bResp(5)
                        bFloatBytes(2) = bResp(4)
                        bFloatBytes(3) = bResp(3)
                        fVal = BitConverter.ToSingle(bFloatBytes, 0)
                        ' Only the values 1, 10 and 20 map to a name; any other float gives
                        ' "none".
                        If fVal = 1 Then
                            Item.ItemValue = "S41i"
                        ElseIf fVal = 10 Then
                            Item.ItemValue = "CO170R"
                        ElseIf fVal = 20 Then
                            Item.ItemValue = "CO170S"
                        Else
                            Item.ItemValue = "none"
                        End If
                End Select

            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sends a Modbus function 16 (write multiple registers) request with the value encoded by the
    ''' item's data type; True tells the caller to drop the request, False to keep it queued.
    ''' </summary>
    Private Function WriteItemValue(ByVal ModID As Integer, ByVal Item As clsUCOPCItem, ByVal Value As Object) As Boolean
        Dim iBaseReg, iLen, iNumRegs, iWaitCycles As Integer
        Dim bCRC(1), bReq(), bResp() As Byte
        Dim bFloatBytes(3) As Byte
        Dim fVal As Single
        iBaseReg = Item.BaseRegister
        iNumRegs = Item.NumRegisters
        ' The frame is 7 header bytes, two data bytes per register and two CRC bytes; e.g. two
        ' registers give a 13-byte array with data at 7–10 and the CRC at 11 and 12.
        ReDim bReq(iNumRegs * 2 + 8)
        bReq(0) = CByte(ModID)
        bReq(1) = 16
        bReq(2) = CByte(iBaseReg \ 256)
        bReq(3) = CByte(iBaseReg Mod 256)
        bReq(4) = CByte(iNumRegs \ 256)
        bReq(5) = CByte(iNumRegs Mod 256)
        ' Byte count of the data that follows, two per register.
        bReq(6) = CByte(iNumRegs * 2)
        ' A value that can't be converted to the item's type is never sent: True drops the request.
        Try
            Select Case UCase(Item.DataType)
                Case "FLOAT"
                    fVal = CSng(Value)
                    ' GetBytes gives the float in the machine's byte order, and the bytes are
                    ' copied in reverse to send them high byte first.
                    bFloatBytes = BitConverter.GetBytes(fVal)
                    bReq(7) = bFloatBytes(3)
                    bReq(8) = bFloatBytes(2)
                    bReq(9) = bFloatBytes(1)
                    bReq(10) = bFloatBytes(0)
                Case "BOOL"
                    ' True is sent as all bits set in the first register, False as zero.
                    If CBool(Value) Then
                        bReq(7) = &HFF 'high byte
                        bReq(8) = &HFF 'low byte
                    Else
                        bReq(7) = 0 'high byte
                        bReq(8) = 0 'low byte
                    End If
                Case "CMLOOKUP"
                    bReq(7) = 0 'high byte (first register)
                    ' The controller maps the mode text to its number, which goes in the low byte
                    ' of the first register.
                    bReq(8) = CByte(moController.GetControlModeNumber(CStr(Value))) 'low byte
            End Select
        Catch ex As Exception
            Return True
        End Try

        ' The CRC covers everything before the two CRC bytes.
        CalcCRC16(bReq, iNumRegs * 2 + 7, bCRC)
        bReq(iNumRegs * 2 + 7) = bCRC(0)
        bReq(iNumRegs * 2 + 8) = bCRC(1)
        ' The reply to function 16 is a fixed 8 bytes: unit ID, function code, start register,
        ' register count and CRC.
        iLen = 8

        ReDim bResp(iLen - 1)
        iWaitCycles = 0
        moSckt.Send(bReq)
        Do While moSckt.Available < iLen And iWaitCycles < 10
            iWaitCycles += 1
            System.Threading.Thread.Sleep(50)
        Loop
        ' If some but fewer than eight bytes arrived after 500 ms, neither branch returns and the
        ' method reaches Return True, so that request is dropped.
        If moSckt.Available >= iLen Then
            moSckt.Receive(bResp, iLen, System.Net.Sockets.SocketFlags.None)
            If bResp(0) <> ModID Then
                Return False
            End If
            If bResp(1) <> 16 Then
                Return False
            End If
            CalcCRC16(bResp, iLen - 2, bCRC)
            If bCRC(0) <> bResp(iLen - 2) Or bCRC(1) <> bResp(iLen - 1) Then
                Return False
            End If
        ElseIf moSckt.Available = 0 Then
            ' No reply within the wait: the request stays queued and is sent again.
            Return False
        End If
        ' Reached on a checked reply or on a partial one; a Send or Receive that throws isn't
        ' caught here and goes to the comm thread's Catch.
        Return True
    End Function
    ''' <summary>
    ''' Table-driven CRC: both halves start at &amp;HFF and each byte is XORed with the high half to
    ''' pick one entry from each table. The result replaces the caller's array through ByRef, and
    ''' callers send bResult(0) before bResult(1).
    ''' </summary>
    Private Sub CalcCRC16(ByVal bArray() As Byte, ByVal Len As Integer, ByRef bResult() As Byte)

        Dim HiByte As Byte
        Dim LoByte As Byte
        Try
            'CRC 16 uses x^16 + x^15 + x^2 + 1 the bit pattern is 11000000000000101b
            'This uses the standard CRC shift method to calculate the CRC of len number of characters
            HiByte = &HFF
            LoByte = &HFF

            Dim i, Index As Integer

            ' If the array has fewer than Len bytes, the result is 0, 0, which won't match a real
            ' reply's CRC.
            If UBound(bArray) < Len - 1 Then
                bResult(0) = 0
                bResult(1) = 0
                Exit Sub
            End If
            ' Only the first Len bytes are used, so the same call covers a request without its CRC
            ' slots or a reply without its CRC.
            For i = 0 To Len - 1
                Index = HiByte Xor bArray(i)
                HiByte = LoByte Xor HiCRC(Index)
                LoByte = LoCRC(Index)
            Next
            ' A new two-byte array is made, so the caller's buffer needn't be allocated
            ' beforehand.
            ReDim bResult(1)
            bResult(0) = HiByte
            bResult(1) = LoByte
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fills the lookup tables that CalcCRC16 indexes; the constructor calls this before the comm
    ''' thread starts.
    ''' </summary>
    Private Sub InitializeCRCTables()

        Try
            HiCRC(0) = 0
            HiCRC(1) = 193
            HiCRC(2) = 129
            HiCRC(3) = 64
            HiCRC(4) = 1
            HiCRC(5) = 192
            HiCRC(6) = 128
            HiCRC(7) = 65
            HiCRC(8) = 1
            HiCRC(9) = 192
            HiCRC(10) = 128
            HiCRC(11) = 65
            HiCRC(12) = 0
            HiCRC(13) = 193
            HiCRC(14) = 129
            HiCRC(15) = 64
            HiCRC(16) = 1
            HiCRC(17) = 192
            HiCRC(18) = 128
            HiCRC(19) = 65
            HiCRC(20) = 0
            HiCRC(21) = 193
            HiCRC(22) = 129
            HiCRC(23) = 64
            HiCRC(24) = 0
            HiCRC(25) = 193
            HiCRC(26) = 129
            HiCRC(27) = 64
            HiCRC(28) = 1
            HiCRC(29) = 192
            HiCRC(30) = 128
            HiCRC(31) = 65
            HiCRC(32) = 1
            HiCRC(33) = 192
            HiCRC(34) = 128
            HiCRC(35) = 65
            HiCRC(36) = 0
            HiCRC(37) = 193
            HiCRC(38) = 129
            HiCRC(39) = 64
            HiCRC(40) = 0
            HiCRC(41) = 193
            HiCRC(42) = 129
            HiCRC(43) = 64
            HiCRC(44) = 1
            HiCRC(45) = 192
            HiCRC(46) = 128
            HiCRC(47) = 65
            HiCRC(48) = 0
            HiCRC(49) = 193
            HiCRC(50) = 129
            HiCRC(51) = 64
            HiCRC(52) = 1
            HiCRC(53) = 192
            HiCRC(54) = 128
            HiCRC(55) = 65
            HiCRC(56) = 1
            HiCRC(57) = 192
            HiCRC(58) = 128
            HiCRC(59) = 65
            HiCRC(60) = 0
            HiCRC(61) = 193
            HiCRC(62) = 129
            HiCRC(63) = 64
            HiCRC(64) = 1
            HiCRC(65) = 192
            HiCRC(66) = 128
            HiCRC(67) = 65
            HiCRC(68) = 0
            HiCRC(69) = 193
            HiCRC(70) = 129
            HiCRC(71) = 64
            HiCRC(72) = 0
            HiCRC(73) = 193
            HiCRC(74) = 129
            HiCRC(75) = 64
            HiCRC(76) = 1
            HiCRC(77) = 192
            HiCRC(78) = 128
            HiCRC(79) = 65
            HiCRC(80) = 0
            HiCRC(81) = 193
            HiCRC(82) = 129
            HiCRC(83) = 64
            HiCRC(84) = 1
            HiCRC(85) = 192
            HiCRC(86) = 128
            HiCRC(87) = 65
            HiCRC(88) = 1
            HiCRC(89) = 192
            HiCRC(90) = 128
            HiCRC(91) = 65
            HiCRC(92) = 0
            HiCRC(93) = 193
            HiCRC(94) = 129
            HiCRC(95) = 64
            HiCRC(96) = 0
            HiCRC(97) = 193
            HiCRC(98) = 129
            HiCRC(99) = 64
            HiCRC(100) = 1
            HiCRC(101) = 192
            HiCRC(102) = 128
            HiCRC(103) = 65
            HiCRC(104) = 1
            HiCRC(105) = 192
            HiCRC(106) = 128
            HiCRC(107) = 65
            HiCRC(108) = 0
            HiCRC(109) = 193
            HiCRC(110) = 129
            HiCRC(111) = 64
            HiCRC(112) = 1
            HiCRC(113) = 192
            HiCRC(114) = 128
            HiCRC(115) = 65
            HiCRC(116) = 0
            HiCRC(117) = 193
            HiCRC(118) = 129
            HiCRC(119) = 64
            HiCRC(120) = 0
            HiCRC(121) = 193
            HiCRC(122) = 129
            HiCRC(123) = 64
            HiCRC(124) = 1
            HiCRC(125) = 192
            HiCRC(126) = 128
            HiCRC(127) = 65
            HiCRC(128) = 1
            HiCRC(129) = 192
            HiCRC(130) = 128
            HiCRC(131) = 65
            HiCRC(132) = 0
            HiCRC(133) = 193
            HiCRC(134) = 129
            HiCRC(135) = 64
            HiCRC(136) = 0
            HiCRC(137) = 193
            HiCRC(138) = 129
            HiCRC(139) = 64
            HiCRC(140) = 1
            HiCRC(141) = 192
            HiCRC(142) = 128
            HiCRC(143) = 65
            HiCRC(144) = 0
            HiCRC(145) = 193
            HiCRC(146) = 129
            HiCRC(147) = 64
            HiCRC(148) = 1
            HiCRC(149) = 192
            HiCRC(150) = 128
            HiCRC(151) = 65
            HiCRC(152) = 1
            HiCRC(153) = 192
            HiCRC(154) = 128
            HiCRC(155) = 65
            HiCRC(156) = 0
            HiCRC(157) = 193
            HiCRC(158) = 129
            HiCRC(159) = 64
            HiCRC(160) = 0
            HiCRC(161) = 193
            HiCRC(162) = 129
            HiCRC(163) = 64
            HiCRC(164) = 1
            HiCRC(165) = 192
            HiCRC(166) = 128
            HiCRC(167) = 65
            HiCRC(168) = 1
            HiCRC(169) = 192
            HiCRC(170) = 128
            HiCRC(171) = 65
            HiCRC(172) = 0
            HiCRC(173) = 193
            HiCRC(174) = 129
            HiCRC(175) = 64
            HiCRC(176) = 1
            HiCRC(177) = 192
            HiCRC(178) = 128
            HiCRC(179) = 65
            HiCRC(180) = 0
            HiCRC(181) = 193
            HiCRC(182) = 129
            HiCRC(183) = 64
            HiCRC(184) = 0
            HiCRC(185) = 193
            HiCRC(186) = 129
            HiCRC(187) = 64
            HiCRC(188) = 1
            HiCRC(189) = 192
            HiCRC(190) = 128
            HiCRC(191) = 65
            HiCRC(192) = 0
            HiCRC(193) = 193
            HiCRC(194) = 129
            HiCRC(195) = 64
            HiCRC(196) = 1
            HiCRC(197) = 192
            HiCRC(198) = 128
            HiCRC(199) = 65
            HiCRC(200) = 1
            HiCRC(201) = 192
            HiCRC(202) = 128
            HiCRC(203) = 65
            HiCRC(204) = 0
            HiCRC(205) = 193
            HiCRC(206) = 129
            HiCRC(207) = 64
            HiCRC(208) = 1
            HiCRC(209) = 192
            HiCRC(210) = 128
            HiCRC(211) = 65
            HiCRC(212) = 0
            HiCRC(213) = 193
            HiCRC(214) = 129
            HiCRC(215) = 64
            HiCRC(216) = 0
            HiCRC(217) = 193
            HiCRC(218) = 129
            HiCRC(219) = 64
            HiCRC(220) = 1
            HiCRC(221) = 192
            HiCRC(222) = 128
            HiCRC(223) = 65
            HiCRC(224) = 1
            HiCRC(225) = 192
            HiCRC(226) = 128
            HiCRC(227) = 65
            HiCRC(228) = 0
            HiCRC(229) = 193
            HiCRC(230) = 129
            HiCRC(231) = 64
            HiCRC(232) = 0
            HiCRC(233) = 193
            HiCRC(234) = 129
            HiCRC(235) = 64
            HiCRC(236) = 1
            HiCRC(237) = 192
            HiCRC(238) = 128
            HiCRC(239) = 65
            HiCRC(240) = 0
            HiCRC(241) = 193
            HiCRC(242) = 129
            HiCRC(243) = 64
            HiCRC(244) = 1
            HiCRC(245) = 192
            HiCRC(246) = 128
            HiCRC(247) = 65
            HiCRC(248) = 1
            HiCRC(249) = 192
            HiCRC(250) = 128
            HiCRC(251) = 65
            HiCRC(252) = 0
            HiCRC(253) = 193
            HiCRC(254) = 129
            HiCRC(255) = 64
            LoCRC(0) = 0
            LoCRC(1) = 192
            LoCRC(2) = 193
            LoCRC(3) = 1
            LoCRC(4) = 195
            LoCRC(5) = 3
            LoCRC(6) = 2
            LoCRC(7) = 194
            LoCRC(8) = 198
            LoCRC(9) = 6
            LoCRC(10) = 7
            LoCRC(11) = 199
            LoCRC(12) = 5
            LoCRC(13) = 197
            LoCRC(14) = 196
            LoCRC(15) = 4
            LoCRC(16) = 204
            LoCRC(17) = 12
            LoCRC(18) = 13
            LoCRC(19) = 205
            LoCRC(20) = 15
            LoCRC(21) = 207
            LoCRC(22) = 206
            LoCRC(23) = 14
            LoCRC(24) = 10
            LoCRC(25) = 202
            LoCRC(26) = 203
            LoCRC(27) = 11
            LoCRC(28) = 201
            LoCRC(29) = 9
            LoCRC(30) = 8
            LoCRC(31) = 200
            LoCRC(32) = 216
            LoCRC(33) = 24
            LoCRC(34) = 25
            LoCRC(35) = 217
            LoCRC(36) = 27
            LoCRC(37) = 219
            LoCRC(38) = 218
            LoCRC(39) = 26
            LoCRC(40) = 30
            LoCRC(41) = 222
            LoCRC(42) = 223
            LoCRC(43) = 31
            LoCRC(44) = 221
            LoCRC(45) = 29
            LoCRC(46) = 28
            LoCRC(47) = 220
            LoCRC(48) = 20
            LoCRC(49) = 212
            LoCRC(50) = 213
            LoCRC(51) = 21
            LoCRC(52) = 215
            LoCRC(53) = 23
            LoCRC(54) = 22
            LoCRC(55) = 214
            LoCRC(56) = 210
            LoCRC(57) = 18
            LoCRC(58) = 19
            LoCRC(59) = 211
            LoCRC(60) = 17
            LoCRC(61) = 209
            LoCRC(62) = 208
            LoCRC(63) = 16
            LoCRC(64) = 240
            LoCRC(65) = 48
            LoCRC(66) = 49
            LoCRC(67) = 241
            LoCRC(68) = 51
            LoCRC(69) = 243
            LoCRC(70) = 242
            LoCRC(71) = 50
            LoCRC(72) = 54
            LoCRC(73) = 246
            LoCRC(74) = 247
            LoCRC(75) = 55
            LoCRC(76) = 245
            LoCRC(77) = 53
            LoCRC(78) = 52
            LoCRC(79) = 244
            LoCRC(80) = 60
            LoCRC(81) = 252
            LoCRC(82) = 253
            LoCRC(83) = 61
            LoCRC(84) = 255
            LoCRC(85) = 63
            LoCRC(86) = 62
            LoCRC(87) = 254
            LoCRC(88) = 250
            LoCRC(89) = 58
            LoCRC(90) = 59
            LoCRC(91) = 251
            LoCRC(92) = 57
            LoCRC(93) = 249
            LoCRC(94) = 248
            LoCRC(95) = 56
            LoCRC(96) = 40
            LoCRC(97) = 232
            LoCRC(98) = 233
            LoCRC(99) = 41
            LoCRC(100) = 235
            LoCRC(101) = 43
            LoCRC(102) = 42
            LoCRC(103) = 234
            LoCRC(104) = 238
            LoCRC(105) = 46
            LoCRC(106) = 47
            LoCRC(107) = 239
            LoCRC(108) = 45
            LoCRC(109) = 237
            LoCRC(110) = 236
            LoCRC(111) = 44
            LoCRC(112) = 228
            LoCRC(113) = 36
            LoCRC(114) = 37
            LoCRC(115) = 229
            LoCRC(116) = 39
            LoCRC(117) = 231
            LoCRC(118) = 230
            LoCRC(119) = 38
            LoCRC(120) = 34
            LoCRC(121) = 226
            LoCRC(122) = 227
            LoCRC(123) = 35
            LoCRC(124) = 225
            LoCRC(125) = 33
            LoCRC(126) = 32
            LoCRC(127) = 224
            LoCRC(128) = 160
            LoCRC(129) = 96
            LoCRC(130) = 97
            LoCRC(131) = 161
            LoCRC(132) = 99
            LoCRC(133) = 163
            LoCRC(134) = 162
            LoCRC(135) = 98
            LoCRC(136) = 102
            LoCRC(137) = 166
            LoCRC(138) = 167
            LoCRC(139) = 103
            LoCRC(140) = 165
            LoCRC(141) = 101
            LoCRC(142) = 100
            LoCRC(143) = 164
            LoCRC(144) = 108
            LoCRC(145) = 172
            LoCRC(146) = 173
            LoCRC(147) = 109
            LoCRC(148) = 175
            LoCRC(149) = 111
            LoCRC(150) = 110
            LoCRC(151) = 174
            LoCRC(152) = 170
            LoCRC(153) = 106
            LoCRC(154) = 107
            LoCRC(155) = 171
            LoCRC(156) = 105
            LoCRC(157) = 169
            LoCRC(158) = 168
            LoCRC(159) = 104
            LoCRC(160) = 120
            LoCRC(161) = 184
            LoCRC(162) = 185
            LoCRC(163) = 121
            LoCRC(164) = 187
            LoCRC(165) = 123
            LoCRC(166) = 122
            LoCRC(167) = 186
            LoCRC(168) = 190
            LoCRC(169) = 126
            LoCRC(170) = 127
            LoCRC(171) = 191
            LoCRC(172) = 125
            LoCRC(173) = 189
            LoCRC(174) = 188
            LoCRC(175) = 124
            LoCRC(176) = 180
            LoCRC(177) = 116
            LoCRC(178) = 117
            LoCRC(179) = 181
            LoCRC(180) = 119
            LoCRC(181) = 183
            LoCRC(182) = 182
            LoCRC(183) = 118
            LoCRC(184) = 114
            LoCRC(185) = 178
            LoCRC(186) = 179
            LoCRC(187) = 115
            LoCRC(188) = 177
            LoCRC(189) = 113
            LoCRC(190) = 112
            LoCRC(191) = 176
            LoCRC(192) = 80
            LoCRC(193) = 144
            LoCRC(194) = 145
            LoCRC(195) = 81
            LoCRC(196) = 147
            LoCRC(197) = 83
            LoCRC(198) = 82
            LoCRC(199) = 146
            LoCRC(200) = 150
            LoCRC(201) = 86
            LoCRC(202) = 87
            LoCRC(203) = 151
            LoCRC(204) = 85
            LoCRC(205) = 149
            LoCRC(206) = 148
            LoCRC(207) = 84
            LoCRC(208) = 156
            LoCRC(209) = 92
            LoCRC(210) = 93
            LoCRC(211) = 157
            LoCRC(212) = 95
            LoCRC(213) = 159
            LoCRC(214) = 158
            LoCRC(215) = 94
            LoCRC(216) = 90
            LoCRC(217) = 154
            LoCRC(218) = 155
            LoCRC(219) = 91
            LoCRC(220) = 153
            LoCRC(221) = 89
            LoCRC(222) = 88
            LoCRC(223) = 152
            LoCRC(224) = 136
            LoCRC(225) = 72
            LoCRC(226) = 73
            LoCRC(227) = 137
            LoCRC(228) = 75
            LoCRC(229) = 139
            LoCRC(230) = 138
            LoCRC(231) = 74
            LoCRC(232) = 78
            LoCRC(233) = 142
            LoCRC(234) = 143
            LoCRC(235) = 79
            LoCRC(236) = 141
            LoCRC(237) = 77
            LoCRC(238) = 76
            LoCRC(239) = 140
            LoCRC(240) = 68
            LoCRC(241) = 132
            LoCRC(242) = 133
            LoCRC(243) = 69
            LoCRC(244) = 135
            LoCRC(245) = 71
            LoCRC(246) = 70
            LoCRC(247) = 134
            LoCRC(248) = 130
            LoCRC(249) = 66
            LoCRC(250) = 67
            LoCRC(251) = 131
            LoCRC(252) = 65
            LoCRC(253) = 129
            LoCRC(254) = 128
            LoCRC(255) = 64
        Catch ex As Exception
        End Try
    End Sub

#End Region
#Region "Destructor"
    ''' <summary>
    ''' Makes a second Dispose call do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ''' <summary>
    ''' Stops the comm thread and closes the socket; the disposing argument doesn't change what is
    ''' done.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If Not mtTCPThread Is Nothing Then
                mbStopThread = True
                ' Waits up to five seconds, which covers the one-second reconnect pause and a 500
                ' ms reply wait; the socket is closed afterwards even if the thread is still
                ' running.
                mtTCPThread.Join(5000)
                If Not moSckt Is Nothing Then
                    moSckt.Close()
                    moSckt = Nothing
                End If

            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Finalization is suppressed because the public Dispose has already done all the cleanup.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
