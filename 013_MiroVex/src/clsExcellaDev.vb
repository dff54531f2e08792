Imports System.Threading
Imports System.IO.Ports

''' <summary>
''' Talks to one incubator shaker over a serial port. A background thread polls values and sends
''' queued set-point commands.
''' </summary>
Public Class clsExcellaDev : Implements IDisposable

#Region "Class constant declarations"
    ''' <summary>
    ''' These constants index the six per-loop arrays and fix the order in which queued commands are
    ''' sent.
    ''' </summary>
    Private Const Speed As Integer = 0
    Private Const Temp As Integer = 1
    Private Const RelHum As Integer = 2
    Private Const CO2Pct As Integer = 3
    Private Const GroLamp As Integer = 4
    Private Const UVLamp As Integer = 5
#End Region

#Region "Class variable declarations"
    Private msCommPort As String
    Private moPort As SerialPort
    Private mCommPort As String
    Private mbSerialCommFlag As Boolean = False
    Private moCommThread As Thread
    ''' <summary>
    ''' Starts above 5 so Status reads BAD until the first good reply resets it to 0.
    ''' </summary>
    Private miRetries As Integer = 6
    Private mArPVs(5) As Single
    Private mArSPs(5) As Single
    Private mArCmds(5) As String
    Private mArLoops(5) As String
    Private mArUnits(5) As String
#End Region

#Region "Publicly accessible read-only properties"
    Public ReadOnly Property Port() As String
        Get
            Port = mCommPort
        End Get
    End Property

    Public ReadOnly Property Status() As String
        Get
            ' More than five failed exchanges since the last good reply marks the device BAD.
            If miRetries > 5 Then
                Status = "BAD"
            Else
                Status = "GOOD"
            End If
        End Get
    End Property
#End Region

#Region "Constructor"
    Public Sub New(ByVal CommPort As String)
        mCommPort = CommPort
        Dim lIdx As Integer
        For lIdx = 0 To 5
            mArCmds(lIdx) = ""
        Next lIdx
        'Fill the loop names and units arrays
        mArLoops(Speed) = "Speed"
        mArUnits(Speed) = "RPM"
        mArLoops(Temp) = "Temp"
        mArUnits(Temp) = "DegC"
        ' Humidity, CO2 and the lamps start unnamed. ParseSwitchReading may name the lamps later
        ' from the switch reply.
        mArLoops(RelHum) = ""
        mArUnits(RelHum) = ""
        mArLoops(CO2Pct) = ""
        mArUnits(CO2Pct) = ""
        mArLoops(GroLamp) = ""
        mArUnits(GroLamp) = ""
        mArLoops(UVLamp) = ""
        mArUnits(UVLamp) = ""
        'Attempt to open the serial port
        Try
            ' Uses 19200 baud, 8 data bits, no parity and one stop bit. Any exception leaves
            ' moPort Nothing, and no thread is started.
            moPort = New SerialPort(mCommPort, 19200, Parity.None, 8, StopBits.One)
            ' Mono's ReadExisting waits for data up to ReadTimeout; left infinite, the poll thread's
            ' first read would wait for ever on a silent line.
            moPort.ReadTimeout = 500
            moPort.Open()
            If moPort.IsOpen Then
                'Start-up the communication thread
                moCommThread = New Thread(AddressOf SerialCommThread)
                ' The flag must be true before Start, or the thread's loop would exit on its first
                ' check.
                mbSerialCommFlag = True
                moCommThread.Start()
            Else
                MsgBox("Unable to open the specified com port.", MsgBoxStyle.OkOnly, "ExcellaDev")
                moPort = Nothing
            End If
        Catch ex As Exception
            moPort = Nothing
        End Try
    End Sub
#End Region

#Region "Indexed properties"
    Default Public ReadOnly Property LpName(ByVal LpIndex As Integer) As String
        Get
            If LpIndex >= 0 And LpIndex < 6 Then
                LpName = mArLoops(LpIndex)
            Else
                LpName = ""
            End If
        End Get
    End Property

    Public ReadOnly Property PV(ByVal LpIndex As Integer) As Single
        Get
            If LpIndex >= 0 And LpIndex < 6 Then
                PV = mArPVs(LpIndex)
            Else
                PV = 0.0
            End If
        End Get
    End Property

    Public ReadOnly Property Units(ByVal LpIndex As Integer) As String
        Get
            If LpIndex >= 0 And LpIndex < 6 Then
                Units = mArUnits(LpIndex)
            Else
                Units = CStr(0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Setting only queues a command. mArSPs changes when the next RS poll reads the value back
    ''' from the device. A value equal to the current set point queues nothing and drops a command
    ''' of that loop not yet sent, and a newer value for the same loop overwrites one not yet sent.
    ''' </summary>
    Public Property SP(ByVal LpIndex As Integer) As Single
        Get
            If LpIndex >= 0 And LpIndex < 6 Then
                SP = mArSPs(LpIndex)
            Else
                SP = 0.0
            End If
        End Get
        Set(ByVal value As Single)
            If LpIndex >= 0 And LpIndex < 6 Then
                If mArSPs(LpIndex) <> value Then
                    Select Case LpIndex
                        Case Speed
                            ' Str puts a leading space before non-negative values and always uses
                            ' a period, so 37.5 gives "CT 37.5" plus a carriage return on any
                            ' regional setting.
                            mArCmds(LpIndex) = "CS" & Str(value) & Chr(13)
                        Case Temp
                            mArCmds(LpIndex) = "CT" & Str(value) & Chr(13)
                        Case RelHum
                            mArCmds(LpIndex) = "CH" & Str(value) & Chr(13)
                        Case CO2Pct
                            mArCmds(LpIndex) = "CC" & Str(value) & Chr(13)
                        Case GroLamp
                            mArCmds(LpIndex) = "CL" & Str(value) & Chr(13)
                        Case UVLamp
                            mArCmds(LpIndex) = "CU" & Str(value) & Chr(13)
                    End Select
                Else
                    mArCmds(LpIndex) = ""
                End If
            End If
        End Set
    End Property
#End Region

#Region "Class methods (public)"
    Public Sub CloseDevice()
        ' Clears the flag first so the thread leaves its loop. It then waits up to five seconds
        ' for the thread before the port is closed.
        mbSerialCommFlag = False
        If Not moCommThread Is Nothing Then
            moCommThread.Join(5000)
            moCommThread = Nothing
        End If
        If Not moPort Is Nothing Then
            moPort.Close()
            moPort = Nothing
        End If
    End Sub
#End Region

#Region "Class methods (private)"
    Private Sub SerialCommThread()
        Dim lsResp As String
        Dim lIdx As Integer

        'This thread takes care of handling the interface between the serial p
        'port and the incoming/outgoing commands.
        While mbSerialCommFlag
            Try
                'First look for an outgoing command then process incoming responses
                Try
                    ' Discards leftover bytes so the next read holds only the reply to the next
                    ' write.
                    lsResp = moPort.ReadExisting
                Catch ex As Exception
                End Try

                'First attempt to send any queued commands
                For lIdx = 0 To 5
                    If mArCmds(lIdx) <> "" Then
                        'Send this set point command to the Excella
                        moPort.Write(mArCmds(lIdx))
                        ' Waits 500 ms for the echo. The command is cleared only when the device
                        ' echoes it back exactly; otherwise it is sent again on the next pass.
                        Threading.Thread.Sleep(500)
                        Try
                            lsResp = moPort.ReadExisting
                            If lsResp = mArCmds(lIdx) Then
                                'Word to the wise check the system response for a
                                'successful change. Otherwise the SP value will not
                                'change in this module.
                                mArCmds(lIdx) = ""
                                miRetries = 0
                            Else
                                miRetries += 1
                            End If
                        Catch ex As Exception
                            miRetries += 1
                        End Try
                    End If
                Next lIdx
                ' Checked between steps so a stop request does not wait for a whole poll cycle.
                If Not mbSerialCommFlag Then
                    Exit Try
                End If

                'Request the 8-bit binary input state
                lsResp = ""
                moPort.Write("?F" & Chr(13))
                Threading.Thread.Sleep(100)
                Try
                    lsResp = moPort.ReadExisting
                    ' The reply must start with "?F" and be longer than four characters.
                    If (Len(lsResp) > 4) And _
                    (Left(lsResp, 2) = "?F") Then
                        miRetries = 0
                        ParseSwitchReading(lsResp)
                    Else
                        miRetries += 1
                    End If
                Catch ex As Exception
                    miRetries += 1
                End Try

                If Not mbSerialCommFlag Then
                    Exit Try
                End If

                'Request the process variable values
                lsResp = ""
                moPort.Write("RV" & Chr(13))
                Threading.Thread.Sleep(500)
                Try
                    lsResp = moPort.ReadExisting
                    If (Len(lsResp) > 4) And _
                    (Left(lsResp, 2) = "RV") Then
                        ' The exchange counts as failed when none of the six fields is numeric.
                        If ExtractDataFromString(lsResp, mArPVs) Then
                            miRetries = 0
                        Else
                            miRetries += 1
                        End If
                    Else
                        miRetries += 1
                    End If
                Catch ex As Exception
                    miRetries += 1
                End Try

                If Not mbSerialCommFlag Then
                    Exit Try
                End If

                'Request the set point values
                lsResp = ""
                moPort.Write("RS" & Chr(13))
                Threading.Thread.Sleep(500)
                Try
                    lsResp = moPort.ReadExisting
                    If (Len(lsResp) > 4) And _
                    (Left(lsResp, 2) = "RS") Then
                        If ExtractDataFromString(lsResp, mArSPs) Then
                            miRetries = 0
                        Else
                            miRetries += 1
                        End If
                        miRetries = 0
                    Else
                        miRetries += 1
                    End If
                Catch ex As Exception
                    miRetries += 1
                End Try
                If Not mbSerialCommFlag Then
                    Exit Try
                End If
            Catch ex As Exception
                ' A failed write (the adapter unplugged, say) is a failed exchange too; the pause
                ' keeps the loop from spinning on a dead port.
                miRetries += 1
                Threading.Thread.Sleep(500)
            End Try
        End While
    End Sub
#End Region

#Region "Class methods (private)"
    Private Function ExtractDataFromString(ByVal Str As String, _
    ByRef Dest() As Single) As Boolean
        Dim liIdx As Integer
        Dim liTabLoc As Integer
        Dim lbDataExists As Boolean = False
        Dim lsDatum As String
        Dim lsSubStr As String
        ' Drops the first three characters, the echoed command and one separator. For example,
        ' "RV" & vbTab & "150" & vbTab & "37.0" leaves "150" & vbTab & "37.0", giving Dest(0) =
        ' 150 and Dest(1) = 37.0.
        lsSubStr = Microsoft.VisualBasic.Right(Str, Len(Str) - 3)
        For liIdx = 0 To 5
            'Loop to find the tab characters then replace them and strip off
            lsDatum = ""
            liTabLoc = InStr(lsSubStr, vbTab)
            ' When no tab is found, or the field before the tab is empty, the whole remainder
            ' becomes this field and all later fields read as empty.
            If liTabLoc > 1 Then
                lsDatum = Left(lsSubStr, liTabLoc - 1)
                lsSubStr = Microsoft.VisualBasic.Right(lsSubStr, Len(lsSubStr) - liTabLoc)
            Else
                lsDatum = lsSubStr
                lsSubStr = ""
            End If
            ' A non-numeric field leaves the previous value in Dest, so a short reply updates only
            ' the fields it carries.
            If IsNumeric(lsDatum) Then
                'Assign parsed string value to destination array
                Dim mCinfo As New System.Globalization.CultureInfo("en-us")
                Dest(liIdx) = Convert.ToSingle(lsDatum, mCinfo)
                lbDataExists = True
            End If
        Next liIdx
        'Assign the return value and we're done...
        ExtractDataFromString = lbDataExists
    End Function

    ''' <summary>
    ''' Reads the decimal number starting at the fourth character. For example, "?F 192" gives 192,
    ''' which sets bits 64 and 128, so neither lamp is named.
    ''' </summary>
    Private Sub ParseSwitchReading(ByVal Resp As String)
        Dim liPos As Integer
        Dim lsSubStr As String
        Dim liRead8Bits As Integer
        lsSubStr = ""
        If Left(Resp, 2) = "?F" Then
            liPos = 4
            ' Mid past the end of the string returns "", which IsNumeric rejects, so the loop
            ' stops at the end.
            While IsNumeric(Mid(Resp, liPos, 1))
                lsSubStr &= Mid(Resp, liPos, 1)
                liPos += 1
            End While
            If IsNumeric(lsSubStr) Then
                liRead8Bits = CInt(lsSubStr)
                'Bit #6 (bit 64) is the grolamp state
                If (liRead8Bits And 64) = 0 Then
                    mArLoops(GroLamp) = "GrLamp"
                    mArUnits(GroLamp) = " "
                Else
                    'To un-configure the GRO lamp and UV lamp channels only set the
                    'mArLoops(Index of channel) value to zero length ("") string.
                    'BTW, There is no safety or any thing else like that here except
                    'valid system responses.
                End If
                'Bit #7 (bit 128) is the UV lamp state
                If (liRead8Bits And 128) = 0 Then
                    mArLoops(UVLamp) = "UVLamp"
                    mArUnits(UVLamp) = " "
                End If
            End If
        End If
    End Sub
#End Region

#Region "IDisposable support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Repeated calls do nothing more. CloseDevice runs only on an explicit Dispose, never from
        ' finalization.
        If Not Me.disposedValue Then
            If disposing Then
                CloseDevice()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
