' Talks over a serial port to an instrument that reports up to four control loops (temperature,
' CO2, O2 and RH) and keeps its latest readings for callers. The constructor opens the port at
' 19200 baud, 8 data bits, no parity and one stop bit, then starts a background thread that
' repeats a poll pass until CloseDevice clears the run flag. Each pass sends setpoint commands
' queued by SP Set, asks for a version line with V and a status report with S, and parses the
' status text into per-loop names, units, actual values and setpoints. Callers read those arrays
' through the indexed properties from their own thread while the poll thread writes them.
' CloseDevice, also run by Dispose, stops the thread and closes the port.
Imports System
Imports System.IO.Ports
Imports System.Threading

Public Class clsZalraNoDev
    Implements IDisposable

    ' --------< clsGLX190Dev data members >-------------------------------
    Private Const Temp As Integer = 0
    Private Const PctCO2 As Integer = 1
    Private Const PctO2 As Integer = 2
    Private Const RelHum As Integer = 3

    Private moPort As SerialPort
    Private mCommPort As String
    Private mbSerialCommFlag As Boolean = False
    Private moCommThread As Thread
    ''' <summary>
    ''' Counts failed exchanges since the last good one; starting above 5 makes Status read BAD
    ''' until the poll thread gets its first good reply and resets it to 0.
    ''' </summary>
    Private miRetries As Integer = 6
    ''' <summary>
    ''' Latest actual values, one per loop, in the slots ExtractDataFromStatus assigns: 0
    ''' temperature, 1 CO2, 2 O2, 3 RH; mArSPs holds the setpoints the device reports, which SP Set
    ''' does not change.
    ''' </summary>
    Private mArPVs(3) As Single
    Private mArSPs(3) As Single
    ''' <summary>
    ''' Holds one pending command per loop, with an empty string meaning nothing to send. SP Set
    ''' fills an entry and the poll thread clears it once the device answers OK to it, unless a
    ''' new Set has replaced it meanwhile.
    ''' </summary>
    Private mArCmds(3) As String
    ''' <summary>
    ''' Loop names and units stay empty until a status report contains that loop's label, and then
    ''' keep their value even if later reports omit it.
    ''' </summary>
    Private mArLoops(3) As String
    Private mArUnits(3) As String
    ''' <summary>
    ''' Set True the first time a report shows a Setpoint field for the loop and never set back to
    ''' False, so one such report enables SP reads and writes for the life of the object.
    ''' </summary>
    Private mbSettable(3) As Boolean
    ''' <summary>
    ''' Command prefixes for setpoint writes, filled by the parser: PT, PC and PO for loops 0 to 2,
    ''' while slot 3 stays empty.
    ''' </summary>
    Private msSPCmds(3) As String
    Private mbLpActive(3) As Boolean
    Private mFirmware As String = ""
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' --------------< clsGLX190Dev.Port Property >-------------------------------------------
    Public ReadOnly Property Port() As String
        Get
            Return mCommPort
        End Get
    End Property

    ' --------------< clsGLX190Dev.Status >-------------------------------------------
    Public ReadOnly Property Status() As String
        Get
            ' Any single good exchange resets the count to 0, so Status returns to GOOD at once
            ' after a bad spell.
            If (miRetries > 5) Then
                Return "BAD"
            End If

            Return "GOOD"

        End Get
    End Property


    ' --------------< clsGLX190Dev.Class_Initialize >-------------------------------------------
    Public Sub New(ByVal CommPort As String)
        Dim i As Integer

        mCommPort = CommPort
        For i = 0 To 3
            mArCmds(i) = ""
        Next i

        For i = 0 To 3
            mbSettable(i) = False
            mbLpActive(i) = False
            msSPCmds(i) = ""
            mArLoops(i) = ""
            mArUnits(i) = ""
        Next i

        Try
            ' If setting up or opening the port throws, for example for an unknown or busy port,
            ' the catch below leaves moPort Nothing and no thread starts; the object still exists,
            ' readings stay at their defaults and Status stays BAD.
            moPort = New SerialPort(mCommPort, 19200, Parity.None, 8, StopBits.One)
            ' Mono's ReadExisting waits for data up to ReadTimeout; left infinite, the poll thread's
            ' first read would wait for ever on a silent device.
            moPort.ReadTimeout = 1000
            moPort.Open()

            If (moPort.IsOpen) Then
                moCommThread = New Thread(AddressOf SerialCommThread)
                ' The flag is set before Start so the thread's loop condition holds on its first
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

    ' --------------< clsGLX190Dev.LpName (get) >-------------------------------------------
    Default Public ReadOnly Property LpName(ByVal LpIndex As Integer) As String
        Get
            If ((LpIndex >= 0) And (LpIndex < 4)) Then
                Return mArLoops(LpIndex)
            End If
            Return ""
        End Get
    End Property

    ' --------------< clsGLX190Dev.PV (get) >-------------------------------------------
    Public ReadOnly Property PV(ByVal LpIndex As Integer) As Single
        Get
            If ((LpIndex >= 0) And (LpIndex < 4)) Then
                Return mArPVs(LpIndex)
            End If
            Return 0
        End Get
    End Property

    ' --------------< clsGLX190Dev.Units (get) >-------------------------------------------
    Public ReadOnly Property Units(ByVal LpIndex As Integer) As String
        Get
            If ((LpIndex >= 0) And (LpIndex < 4)) Then
                Return mArUnits(LpIndex)
            End If
            ' For an index outside 0 to 3 the Integer 0 is converted, so this returns the text 0
            ' rather than the empty string LpName returns.
            Return 0
        End Get
    End Property

    ' --------------< clsGLX190Dev.Firmware Property >-------------------------------------------
    Public ReadOnly Property Firmware() As String
        Get
            Return mFirmware

        End Get
    End Property

    ' --------------< clsGLX190Dev.SP property (get/set) >-------------------------------------------
    Public Property SP(ByVal LpIndex As Integer) As Single
        Get
            ' Reads 0 until a status report has shown a Setpoint field for the loop, as mbSettable
            ' gates both reading and writing.
            If ((LpIndex >= 0) And (LpIndex < 4)) Then
                If (mbSettable(LpIndex)) Then
                    Return mArSPs(LpIndex)
                End If
            End If
            Return 0
        End Get
        Set(ByVal value As Single)
            ' Out-of-range indexes and loops not yet known to be settable are ignored without
            ' error; the setter only queues command text and never changes mArSPs, which follows
            ' the next status report.
            If ((LpIndex >= 0) And (LpIndex < 4)) Then
                If (mbSettable(LpIndex)) Then
                    ' Only the latest value per loop is kept, and a new Set overwrites an unsent
                    ' command, even with the setpoint the device reports; with none pending, that
                    ' setpoint is not sent again. RH never gets a prefix, so its setpoint is never
                    ' sent. Str puts a leading space before a positive number and always uses a "."
                    ' decimal point. For example, 37.5 on loop 0 becomes "PT 37.5" followed by CR.
                    If ((mArSPs(LpIndex) <> value Or mArCmds(LpIndex) <> "") And (msSPCmds(LpIndex) <> "")) Then
                        mArCmds(LpIndex) = msSPCmds(LpIndex) & Str(value) & Chr(&HD)
                    End If
                End If
            End If
        End Set
    End Property

    ' --------------< clsGLX190Dev.SPWriteable (get) >-------------------------------------------
    Public ReadOnly Property SPWriteable(ByVal LpIndex As Integer) As Boolean
        Get
            If ((LpIndex >= 0) And (LpIndex < 4)) Then
                Return mbSettable(LpIndex)
            End If
            Return False
        End Get
    End Property


    ' --------------< clsGLX190Dev.CloseDevice >-------------------------------------------
    Public Sub CloseDevice()

        ' Clearing the flag first lets the poll thread leave its loop at its next check, and a
        ' pass already under way skips its V and S requests.
        mbSerialCommFlag = False
        If moCommThread IsNot Nothing Then
            ' Join gives up after five seconds whether or not the thread has ended, and the port
            ' is closed either way; a second call finds both references Nothing and does nothing.
            moCommThread.Join(5000)
            moCommThread = Nothing
        End If
        If moPort IsNot Nothing Then
            moPort.Close()
            moPort = Nothing
        End If


    End Sub

    ' --------------< ThreadProc >-------------------------------------------
    Private Sub SerialCommThread()


        Dim Str As String
        Dim i As Integer

        ' Each pass runs in a fixed order: drain stale input, send queued commands, request V,
        ' then request S, with a 500 ms wait after each write before reading; a good reply resets
        ' miRetries to 0 and a bad or missing one adds 1.
        Do While mbSerialCommFlag

            ' Any exception, such as a write to a port that has gone, counts as a failed exchange
            ' and pauses the pass, so that polling continues for as long as the flag is set.
            Try

                ' clear out any unexpected characters that might be waiting. The important thing here
                ' is to dump the string in /Str/, otherwise, /Str/ may get processed by mistake again.
                Try
                    Str = moPort.ReadExisting()
                    ' The timeouts are applied again on each pass, so the reads and writes below
                    ' give up after one second rather than blocking; a timeout on this drain read
                    ' when nothing is waiting is ignored.
                    moPort.ReadTimeout = 1000
                    moPort.WriteTimeout = 1000
                Catch ex As Exception
                End Try

                ' if there is a command waiting to be sent, send it first
                For i = 0 To 3
                    ' Reading the slot once means the write and the later compare use the same
                    ' text, even if SP Set replaces the entry while this command waits.
                    Dim sCmd As String = mArCmds(i)
                    If (sCmd <> "") Then
                        moPort.Write(sCmd)
                        System.Threading.Thread.Sleep(500)

                        Try
                            Str = moPort.ReadExisting()

                            ' InStr counts from 1 and returns 0 when the text is absent, so this
                            ' test needs OK after at least one other character; a reply that
                            ' starts with OK counts as a failure and the command is sent again on
                            ' the next pass.
                            If (InStr(Str, "OK") > 1) Then
                                ' A command set while this one waited for its OK stays queued.
                                Interlocked.CompareExchange(Of String)(mArCmds(i), "", sCmd)
                                miRetries = 0
                            Else
                                miRetries += 1
                            End If

                        Catch ex As Exception
                            miRetries += 1
                        End Try
                    End If
                Next i

                ' request and extract data from the version and status report
                If (mbSerialCommFlag) Then
                    Str = ""
                    moPort.Write("V" & Chr(&HD))
                    System.Threading.Thread.Sleep(500)
                    Try
                        ' Reads up to three CR-terminated lines and keeps the first non-empty one;
                        ' ReadTo drops the CR, so a reply that begins with a bare CR gives an
                        ' empty first line that is skipped. A line that does not end within the
                        ' one-second timeout throws and counts as a failure.
                        For i = 0 To 2
                            If (Str = "") And (i < 3) Then
                                Str = moPort.ReadTo(Chr(&HD))
                            End If
                        Next i
                        ' Firmware changes only when the line begins with CO; any other line keeps
                        ' the previous value and counts as a failure.
                        If (Left(Str, 2) = "CO") Then
                            mFirmware = Str
                            miRetries = 0
                        Else
                            miRetries += 1
                        End If
                        ' Discards the rest of the V reply so it is not read as part of the S
                        ' reply.
                        moPort.ReadExisting()
                    Catch ex As Exception
                        miRetries += 1
                    End Try
                End If


                If (mbSerialCommFlag) Then
                    Str = ""
                    moPort.Write("S" & Chr(&HD))
                    System.Threading.Thread.Sleep(500)
                    Try
                        ' The reply is whatever has arrived when ReadExisting runs after the 500
                        ' ms wait; text arriving later is not parsed on this pass and is thrown
                        ' away by the next pass's drain.
                        Str = moPort.ReadExisting()

                        If (Str <> "") Then
                            ' A True result only means at least one section label was found, not
                            ' that any number parsed.
                            If (ExtractDataFromStatus(Str) = True) Then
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
                End If


            Catch ex As Exception
                ' After CloseDevice sets moPort to Nothing, a pass still running fails on its next
                ' port call and lands here, and the loop then ends on the cleared flag.
                miRetries += 1
                System.Threading.Thread.Sleep(500)
            End Try

        Loop

    End Sub

    ' -------------------------------< GetTestResponse >-------------------------------------------------

    Private Function GetTestResponse() As String
        Dim Str As String = vbCr & vbLf & "Galaxy 170 R S"


        Str &= "erial 19625: AA1"
        Str &= "908991337 BA0206"
        Str &= "091629" & vbCr & vbLf & "(c) New "
        Str &= "Brunswick 1998-2"
        Str &= "009" & vbCr & vbLf & vbCr & vbLf & Chr(7) & vbCr & vbLf & "Date T"
        Str &= "ime   18/06/201"
        Str &= "0 19:11:44" & vbCr & vbLf & "Temp"
        Str &= "erature:Actual "
        Str &= "35.0" & Chr(176) & " Setpoint 3"
        Str &= "5.0" & Chr(176) & vbCr & vbLf & "CO2:      "
        Str &= "   Actual  0.0% "
        Str &= "Setpoint  0.0%" & vbCr & vbLf
        Str &= "O2:          Act"
        Str &= "ual 19.3% Setpoi"
        Str &= "nt  1.0%" & vbCr & vbLf & Chr(7)

        Return Str

    End Function

    ' ---------------------------------< ExtractDataFromStatus >--------------------------------------------
    ' returns True if some data was extracted successfully

    Private Function ExtractDataFromStatus(ByVal Str As String) As Boolean

        ' Looks for each of the four section labels anywhere in the reply and always stores that
        ' section's data in the same slot, whatever order the report uses. A section missing from
        ' this reply, or a number that does not parse, leaves that slot's earlier values in place.
        Dim iLp As Integer
        Dim locI As Integer
        Dim locJ As Integer
        Dim locIJ As Integer
        Dim posTemp As Integer
        Dim posPctCO2 As Integer
        Dim posPctO2 As Integer
        Dim posRelHum As Integer
        Dim locStr As String
        Dim tmpStr As String
        Dim ExtractWasSuccessful As Boolean = False

        iLp = 0
        tmpStr = Str

        posTemp = InStr(Str, "Temperature:")
        If (posTemp > 0) Then

            ExtractWasSuccessful = True

            ' load temperature information
            mArLoops(iLp) = "Temp"
            mArUnits(iLp) = "DegC"
            msSPCmds(iLp) = "PT"

            ' convert to get only data in the Temperature section and extract the PV
            locJ = InStr(posTemp, Str, vbCr)
            ' A section with no CR after it runs to the end of the string.
            If (locJ = 0) Then locJ = Len(Str)

            If (locJ > 0) Then

                ' The search for Setpoint runs to the end of the reply, so the test below also
                ' rejects a match on a later line, and it requires at least one character after
                ' the label and its space.
                locI = InStr(posTemp, Str, "Setpoint")
                If ((locI > 0) And (locI < (locJ - 9))) Then
                    mbSettable(iLp) = True
                    ' The setpoint is the text between the label's space and the CR, minus one
                    ' final character; for Actual 5.0% Setpoint 5.2% followed by CR, the slice is
                    ' 5.2% and the result is 5.2.
                    locStr = Mid(Str, locI + 9, (locJ - locI - 9))
                    locStr = Left(locStr, Len(locStr) - 1)

                    If (IsNumeric(locStr)) Then
                        Dim info As New System.Globalization.CultureInfo("en-us")
                        ' Parsing with the en-US culture reads a dot as the decimal point whatever
                        ' culture the machine uses.
                        mArSPs(iLp) = Convert.ToSingle(locStr, info)
                    End If
                Else
                    ' With no Setpoint on this line, the Actual value runs to the end of the line
                    ' instead.
                    locI = locJ
                End If

                locIJ = InStr(posTemp, Str, "Actual")
                ' The Actual slice runs from after Actual and its space to the start of Setpoint;
                ' in the example it is 5.0% with a trailing space, so the space is cut, then the %
                ' because it is not a digit, leaving 5.0.
                If ((locIJ > 0) And (locIJ < (locI - 7))) Then
                    mbLpActive(iLp) = True
                    locStr = Mid(Str, locIJ + 7, (locI - locIJ - 7))
                    locStr = Left(locStr, Len(locStr) - 1)
                    If (Not IsNumeric(Right(locStr, 1))) Then
                        locStr = Left(locStr, Len(locStr) - 1)
                    End If
                    If (IsNumeric(locStr)) Then
                        Dim info As New System.Globalization.CultureInfo("en-us")
                        mArPVs(iLp) = Convert.ToSingle(locStr, info)
                    End If
                End If
            End If
        End If

        ' parse /PctCO2/ information

        iLp += 1
        locI = InStr(Str, "CO2:")
        posPctCO2 = locI
        If (locI > 0) Then
            ExtractWasSuccessful = True

            mArLoops(iLp) = "CO2"
            mArUnits(iLp) = "%"
            msSPCmds(iLp) = "PC"

            locJ = InStr(posPctCO2, Str, vbCr)
            If (locJ = 0) Then locJ = Len(Str)

            If (locJ > 0) Then

                locI = InStr(posPctCO2, Str, "Setpoint")
                If ((locI > 0) And (locI < (locJ - 9))) Then
                    mbSettable(iLp) = True
                    locStr = Mid(Str, locI + 9, (locJ - locI - 9))
                    locStr = Left(locStr, Len(locStr) - 1)
                    If (IsNumeric(locStr)) Then
                        Dim info As New System.Globalization.CultureInfo("en-us")
                        mArSPs(iLp) = Convert.ToSingle(locStr, info)
                    End If
                Else
                    locI = locJ
                End If

                locIJ = InStr(posPctCO2, Str, "Actual")
                If ((locIJ > 0) And (locIJ < (locI - 7))) Then
                    mbLpActive(iLp) = True
                    locStr = Mid(Str, locIJ + 7, (locI - locIJ - 7))
                    locStr = Left(locStr, Len(locStr) - 1)
                    If (Not IsNumeric(Right(locStr, 1))) Then
                        locStr = Left(locStr, Len(locStr) - 1)
                    End If
                    If (IsNumeric(locStr)) Then
                        Dim info As New System.Globalization.CultureInfo("en-us")
                        mArPVs(iLp) = Convert.ToSingle(locStr, info)
                    End If
                End If
            End If

            ' remove the CO2 portion of the string since the "O2" loop actually does
            ' not appear until after the carriage return

            tmpStr = Left(Str, posPctCO2 - 1)
            tmpStr &= Right(Str, Len(Str) - (posPctCO2 + 4))
        End If

        ' parse O2 information

        iLp += 1
        ' This search runs on tmpStr, from which the CO2 step cut five characters starting at the
        ' C of CO2:, so it cannot match the O2: inside CO2:. Positions found here refer to tmpStr,
        ' and without a CO2 section tmpStr equals Str.
        locI = InStr(tmpStr, "O2:")
        posPctO2 = locI
        If (locI > 0) Then
            ExtractWasSuccessful = True
            mArLoops(iLp) = "O2"
            mArUnits(iLp) = "%"
            msSPCmds(iLp) = "PO"

            locJ = InStr(posPctO2, tmpStr, vbCr)
            If (locJ = 0) Then locJ = Len(Str)

            If (locJ > 0) Then

                locI = InStr(posPctO2, tmpStr, "Setpoint")
                If ((locI > 0) And (locI < (locJ - 9))) Then
                    mbSettable(iLp) = True
                    locStr = Mid(tmpStr, locI + 9, (locJ - locI - 9))
                    locStr = Left(locStr, Len(locStr) - 1)

                    If (IsNumeric(locStr)) Then
                        Dim info As New System.Globalization.CultureInfo("en-us")
                        mArSPs(iLp) = Convert.ToSingle(locStr, info)
                    End If
                Else
                    locI = locJ
                End If

                locIJ = InStr(posPctO2, tmpStr, "Actual")
                If ((locIJ > 0) And (locIJ < (locI - 7))) Then
                    mbLpActive(iLp) = True
                    locStr = Mid(tmpStr, locIJ + 7, (locI - locIJ - 7))
                    locStr = Left(locStr, Len(locStr) - 1)
                    If (Not IsNumeric(Right(locStr, 1))) Then
                        locStr = Left(locStr, Len(locStr) - 1)
                    End If
                    If (IsNumeric(locStr)) Then
                        Dim info As New System.Globalization.CultureInfo("en-us")
                        mArPVs(iLp) = Convert.ToSingle(locStr, info)
                    End If
                End If
            End If
        End If

        ' parse RH information
        iLp += 1
        posRelHum = InStr(Str, "RH:")
        If (posRelHum > 0) Then
            ExtractWasSuccessful = True
            mArLoops(iLp) = "RH"
            mArUnits(iLp) = "%"

            locJ = InStr(posRelHum, Str, vbCr)
            If (locJ = 0) Then locJ = Len(Str)

            If (locJ > 0) Then

                locI = InStr(posRelHum, Str, "Setpoint")
                If ((locI > 0) And (locI < (locJ - 9))) Then
                    mbSettable(iLp) = True
                    locStr = Mid(Str, locI + 9, (locJ - locI - 9))
                    locStr = Left(locStr, Len(locStr) - 1)
                    If (IsNumeric(locStr)) Then
                        Dim info As New System.Globalization.CultureInfo("en-us")
                        mArSPs(iLp) = Convert.ToSingle(locStr, info)
                    End If
                Else
                    locI = locJ
                End If

                locIJ = InStr(posRelHum, Str, "Actual")
                If ((locIJ > 0) And (locIJ < (locI - 7))) Then
                    mbLpActive(iLp) = True
                    locStr = Mid(Str, locIJ + 7, (locI - locIJ - 7))
                    locStr = Left(locStr, Len(locStr) - 1)
                    If (Not IsNumeric(Right(locStr, 1))) Then
                        locStr = Left(locStr, Len(locStr) - 1)
                    End If
                    If (IsNumeric(locStr)) Then
                        Dim info As New System.Globalization.CultureInfo("en-us")
                        mArPVs(iLp) = Convert.ToSingle(locStr, info)
                    End If
                End If
            End If
        End If

        ExtractDataFromStatus = ExtractWasSuccessful

    End Function

  ' ------------------------------------< Dispose >--------------------------------------------
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes repeat calls do nothing; with disposing False it is still set, but
        ' CloseDevice is not run, so the thread and port are left as they are.
        If Not Me.disposedValue Then
            If disposing Then
                ' insert code to free managed resources.
                CloseDevice()
            End If

            ' insert code to free unmanaged resources.
        End If
        Me.disposedValue = True
    End Sub

    ' ------------------------------------< Dispose >-------------------------------------------- 
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


End Class
