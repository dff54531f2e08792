' Drives a serial port for a byte-at-a-time protocol. Port settings are staged in a CommSettings
' object through the properties and copied onto the SerialPort by SetComm, which refuses to run
' while the port is open, so the order is: set properties, call SetComm, then Open. TxData sends
' either an address-prefixed ASCII frame, optionally checking each byte's echo, or raw bytes.
' RxData gathers bytes until a terminator, a size limit or an idle timeout. The I/O methods record
' failure in one shared flag, which most return as True and CommError exposes, and they log errors
' to the NbsEventLogger that was passed to or created by the constructor.
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Text

Public Class SybetraComm
  ''' <summary>
  ''' Milliseconds. The constructors set SerialPort.ReadTimeout to this value, and RxData counts its
  ''' idle time against it; RxData ignores the ReadTimeout property.
  ''' </summary>
  Private Const READTIMEOOUT As Integer = 500
  Private Rs232 As SerialPort
  Private mEcho As Boolean = False
  ''' <summary>
  ''' Failure flag shared by SetComm, Open, Close, both TxData overloads, RxData and ReadEcho; each
  ''' sets it from its own outcome, and CommError exposes the latest value.
  ''' </summary>
  Private mComError As Boolean = False
  ''' <summary>
  ''' Settings staged by the properties; they reach Rs232 only when SetComm runs.
  ''' </summary>
  Private strComm As CommSettings
  Private mRxTerminator As Terminators
  Private mTxTerminator As Terminators
  Private bRxData() As Byte
  ''' <summary>
  ''' Cached open state, refreshed only by the constructors, Open and Close; IsOpen returns this
  ''' rather than asking the port.
  ''' </summary>
  Private mIsOpen As Boolean
  Private mTimer As New System.Timers.Timer
  Private oLogger As NbsEventLogger.NBSEventLogger
  Private mModName As String
  Private mProcName As String = ""
  ''' <summary>
  ''' Each logging method pushes the caller's mProcName here, puts its own name in mProcName for log
  ''' text, and pops it back before returning. After a nested call such as TxData into ReadEcho, the
  ''' caller's name is therefore restored; every return path pops once.
  ''' </summary>
  Private sProcedures As New Stack(Of String)

  ''' <summary>
  ''' CR and LF hold their ASCII codes so RxData can compare them with received bytes; NONE is 0,
  ''' and CRLF is a marker that RxData turns into LF.
  ''' </summary>
  Enum Terminators
    CR = &HD
    LF = &HA
    NONE = &H0
    CRLF = &H1
  End Enum
  Public Sub New()
    mModName = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
    mProcName = System.Reflection.MethodBase.GetCurrentMethod().Name
    strComm = New CommSettings
    Try
      mTimer.Interval = 20
      Rs232 = New SerialPort()
      mIsOpen = Rs232.IsOpen
      strComm._PortName = "COM1"
      strComm._BaudRate = 19200
      strComm._DataBits = 8
      strComm._Parity = IO.Ports.Parity.None
      strComm._StopBits = IO.Ports.StopBits.One
      strComm._Rts = False
      strComm._Dtr = False
      strComm._IsOpen = mIsOpen
      mRxTerminator = Terminators.NONE
      mTxTerminator = Terminators.NONE
      ' SetComm copies the defaults while the port is still closed. It also copies
      ' strComm._ReadTimeout, still 0 here, onto the port, so the read timeout must be set after
      ' this call.
      SetComm()
      Rs232.ReadTimeout = READTIMEOOUT
      Dim sLogNameBase As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
      ' oLogger is always Nothing here, so this constructor always creates its own logger, named
      ' after the executing assembly, such as "SybetraComm.log".
      If oLogger Is Nothing Then
        oLogger = New NbsEventLogger.NBSEventLogger(sLogNameBase & ".log", "SybetraComm")
      End If
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & ":SybetraComm class created.")
    Catch ex As Exception
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & "." & ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' Uses the caller's logger when one is given; otherwise it creates a file logger named after the
  ''' executing assembly, as the parameterless constructor does.
  ''' </summary>
  Public Sub New(ByRef thisLogger As NbsEventLogger.NBSEventLogger)
    mModName = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
    mProcName = System.Reflection.MethodBase.GetCurrentMethod().Name
    strComm = New CommSettings
    Try
      mTimer.Interval = 20
      Rs232 = New SerialPort()
      mIsOpen = Rs232.IsOpen
      strComm._PortName = "COM1"
      strComm._BaudRate = 19200
      strComm._DataBits = 8
      strComm._Parity = IO.Ports.Parity.None
      strComm._StopBits = IO.Ports.StopBits.One
      strComm._Rts = False
      strComm._Dtr = False
      strComm._IsOpen = mIsOpen
      mRxTerminator = Terminators.NONE
      mTxTerminator = Terminators.NONE
      SetComm()
      Rs232.ReadTimeout = READTIMEOOUT
      Dim sLogNameBase As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
      If thisLogger Is Nothing Then
        oLogger = New NbsEventLogger.NBSEventLogger(sLogNameBase & ".log", "SybetraComm")
      Else
        oLogger = thisLogger
      End If
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & ":SybetraComm class created.")
    Catch ex As Exception
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & "." & ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' Returns True on failure. With the port open it changes nothing, shows a message box and logs
  ''' the refusal, so callers must Close first to change settings.
  ''' </summary>
  Public Function SetComm() As Boolean
    sProcedures.Push(mProcName)
    mProcName = System.Reflection.MethodBase.GetCurrentMethod().Name
    mComError = True
    Try
      If Rs232.IsOpen Then
        mComError = True
        MsgBox("Unable to set comm. parameters because comm. port is open.", MsgBoxStyle.Critical, "Setup comm. port error.")
        oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & ":Unable to set port parameters, port opened.")
        mProcName = sProcedures.Pop
        Return mComError
      End If
      Rs232.PortName = strComm._PortName
      Rs232.BaudRate = strComm._BaudRate
      Rs232.DataBits = strComm._DataBits
      Rs232.Parity = strComm._Parity
      Rs232.StopBits = strComm._StopBits
      ' The ReadTimeout property's value replaces the 500 ms set by the constructor; it is 0
      ' unless that property was assigned.
      Rs232.ReadTimeout = strComm._ReadTimeout
      Rs232.RtsEnable = strComm._Rts
      Rs232.DtrEnable = strComm._Dtr
      mComError = False
    Catch ex As Exception
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & ":Unable to set port." & ex.Message)
    End Try
    mProcName = sProcedures.Pop
    Return mComError
  End Function

  ''' <summary>
  ''' Returns True on failure. Only the port name is applied here, and it goes straight onto the
  ''' SerialPort without updating strComm._PortName. The PortName property therefore keeps its older
  ''' value, and a later SetComm puts that name back; other settings need SetComm before Open.
  ''' </summary>
  Public Function Open(ByVal Port As String) As Boolean
    sProcedures.Push(mProcName)
    mProcName = System.Reflection.MethodBase.GetCurrentMethod().Name
    mComError = False
    Try
      Rs232.PortName = Port
      Rs232.Open()
      ' Clearing both buffers right after opening means the first echo check or RxData sees only
      ' bytes that arrive after Open.
      Rs232.DiscardInBuffer()
      Rs232.DiscardOutBuffer()
      mIsOpen = Rs232.IsOpen
      strComm._IsOpen = mIsOpen
    Catch ex As Exception
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & ":Unable to open port. " & ex.Message)
      mComError = True
    End Try
    mProcName = sProcedures.Pop
    Return mComError
  End Function

  Public Function Close() As Boolean
    sProcedures.Push(mProcName)
    mProcName = System.Reflection.MethodBase.GetCurrentMethod().Name
    ' Stays True unless Rs232.Close returns normally.
    mComError = True
    Try
      Rs232.Close()
      mComError = False
      mIsOpen = Rs232.IsOpen
      strComm._IsOpen = mIsOpen
    Catch ex As Exception
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & ":An error occurred while attempting to close port. " & ex.Message)
    End Try
    mProcName = sProcedures.Pop
    Return mComError
  End Function

  ''' <summary>
  ''' Does nothing when the port is closed and swallows any exception, leaving CommError unchanged;
  ''' DiscardOutBuffer below follows the same rule.
  ''' </summary>
  Public Sub DiscardInBuffer()
    Try
      If Rs232.IsOpen Then
        Rs232.DiscardInBuffer()
      End If
    Catch ex As Exception
    End Try
  End Sub

  Public Sub DiscardOutBuffer()
    Try
      If Rs232.IsOpen Then
        Rs232.DiscardOutBuffer()
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Sends one frame: an address byte with bit 7 set, then Data as ASCII bytes. For Address 3 and
  ''' Data "AB" the bytes are &amp;H83, &amp;H41, &amp;H42. Returns True on failure; with the port
  ''' closed nothing is sent and the flag left by the previous operation is returned.
  ''' </summary>
  Public Function TxData(ByVal Address As Integer, _
                         ByVal Data As String) As Boolean
    sProcedures.Push(mProcName)
    mProcName = System.Reflection.MethodBase.GetCurrentMethod().Name
    If Rs232.IsOpen Then
      Dim str As New ASCIIEncoding
      ' Data must encode to at most 255 bytes and Address must fit in a byte, because CByte raises
      ' OverflowException otherwise and these lines sit outside the Try. An array declared with
      ' bound bytCount has bytCount + 1 slots: one for the address and bytCount for the text.
      Dim bytCount As Byte = CByte(str.GetByteCount(Data))
      Dim bAsciiData(bytCount) As Byte
      Dim bTxData(bytCount) As Byte
      Dim i As Integer = 0
      bTxData(0) = CByte(CByte(Address) Or &H80)
      bAsciiData = str.GetBytes(Data)
      For i = 0 To bytCount - 1
        bTxData(i + 1) = bAsciiData(i)
      Next
      mComError = False
      i = 0
      Try
        ' A byte is written only once the output buffer is empty, polling every 15 ms, so with
        ' Echo on each echo is read before the next byte goes out. ReadEcho clears mComError, so
        ' the error so far is read before it runs: one missing or wrong echo fails the frame.
        Do While i < bTxData.Length
          If Rs232.BytesToWrite = 0 Then
            ' RTS is raised before each byte and dropped only after the whole frame has been
            ' written.
            Rs232.RtsEnable = True
            Rs232.Write(bTxData, i, 1)
            If mEcho Then mComError = mComError Or ReadEcho(bTxData(i), 1)
            i += 1
          Else
            Threading.Thread.Sleep(15)
          End If
        Loop
        Rs232.RtsEnable = False
      Catch ex As Exception
        oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & ":Error occurred while attempting to send data as string. " & ex.Message)
        mComError = True
      End Try
    End If
    mProcName = sProcedures.Pop
    Return mComError
  End Function
  ''' <summary>
  ''' Writes Data unchanged, one byte per Write call, with no address byte, no echo check and no RTS
  ''' change. Returns True on failure, including when the port is closed; an empty array on an open
  ''' port writes nothing and returns False.
  ''' </summary>
  Public Function TxData(ByVal Data() As Byte) As Boolean
    sProcedures.Push(mProcName)
    mProcName = System.Reflection.MethodBase.GetCurrentMethod().Name
    mComError = True
    Dim bOneByte(1) As Byte
    Try
      If Rs232.IsOpen Then
        For i As Integer = 0 To Data.Length - 1
          bOneByte(0) = Data(i)
          Rs232.Write(bOneByte, 0, 1)
        Next
        mComError = False
      End If

    Catch ex As Exception
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & ":Error occurred while attempting to send data as bytes. " & ex.Message)
      mComError = True
    End Try
    mProcName = sProcedures.Pop
    Return mComError
  End Function

  ''' <summary>
  ''' Returns the received bytes as ASCII text, terminator included, or an empty string on failure,
  ''' which only CommError reveals. For example, a reply of "OK" followed by CR LF, with
  ''' RxTerminator set to CRLF, returns all four characters.
  ''' </summary>
  Public Function RxData() As String
    sProcedures.Push(mProcName)
    mProcName = System.Reflection.MethodBase.GetCurrentMethod().Name
    Dim bByteIn As Byte = 0
    Dim bytCntr As Integer = 0
    Dim i As Integer
    Dim bTerminator As Terminators
    Dim sReadBuffer As String = ""
    Dim readbuffer As New List(Of Byte)
    mComError = False
    ' The loop stops on a single byte, so CRLF is matched by its final LF, and the CR before it
    ' stays in the text.
    If RxTerminator = Terminators.CRLF Then
      bTerminator = Terminators.LF
    Else
      bTerminator = RxTerminator
    End If
    Try
      ' bByteIn starts at 0, the value of NONE. With RxTerminator set to NONE, the default, the
      ' loop never runs and an empty string is returned without reading.
      Do While Not (bByteIn = CByte(bTerminator)) And Not mComError
        If Rs232.BytesToRead > 0 Then
          bByteIn = CByte(Rs232.ReadByte)
          readbuffer.Add(bByteIn)
          bytCntr += 1

          'add some protection in case we do not get our terminator
          If bytCntr > 255 Then
            mComError = True
          End If
        Else
          System.Threading.Thread.Sleep(10)
          ' i adds up idle time across the whole read and is never reset when bytes arrive. After
          ' 51 empty 10 ms polls i is 510, above 500, so the read fails even if data had been
          ' flowing in between.
          i += 10
          If i > READTIMEOOUT Then
            mComError = True
            oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & ":Error occurred while receiving data. ")
          End If
        End If
      Loop
      Rs232.DiscardOutBuffer()
      ' On a size-limit or timeout failure, the bytes already collected are dropped and the empty
      ' string is kept.
      If Not mComError Then
        sReadBuffer = System.Text.Encoding.ASCII.GetString(readbuffer.ToArray)
      End If
    Catch ex As Exception
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & ":Error occurred while receiving data. " & ex.Message)
      mComError = True
      sReadBuffer = ""
    End Try
    mProcName = sProcedures.Pop
    Return sReadBuffer
  End Function

#Region "Echo modified"
  Private Function ReadEcho(ByVal Write_byte() As Byte) As Boolean
    sProcedures.Push(mProcName)
    mProcName = System.Reflection.MethodBase.GetCurrentMethod().Name
    Dim readbuffer(1) As Byte
    mComError = False
    Try
      Dim i As Integer = 0
      Do While (i < Write_byte.Length) And Not mComError
        readbuffer(0) = CByte(Rs232.ReadByte)
        If readbuffer(0) = Write_byte(i) Then
          mComError = False
          i += 1
        End If
      Loop
    Catch ex As Exception
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & ":Error occurred while trying to read echo. " & ex.Message)
      mComError = True
    End Try
    mProcName = sProcedures.Pop
    Return mComError
  End Function
  ''' <summary>
  ''' Consumes one received byte per byte sent, waiting up to the port's ReadTimeout; a timeout is
  ''' logged and returned as True, as is a byte that differs from the one sent.
  ''' </summary>
  Private Function ReadEcho(ByVal Write_byte As Byte, _
                            ByVal NumBytes As Integer) As Boolean
    sProcedures.Push(mProcName)
    mProcName = System.Reflection.MethodBase.GetCurrentMethod().Name
    mComError = False
    Try
      Dim readbuffer As Byte = CByte(Rs232.ReadByte)
      If readbuffer <> Write_byte Then
        mComError = True
      End If
    Catch ex As Exception
      oLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.TroubleShoot, NbsEventLogger.NBSEventLogger.LogTargets.File, mModName & "." & mProcName & ":Error occurred while trying to read echo. " & ex.Message)
      mComError = True
    End Try
    mProcName = sProcedures.Pop
    Return mComError
  End Function

#End Region
#Region "Properties"
  ''' <summary>
  ''' When True, TxData(Address, Data) reads back and compares each byte it writes; the byte-array
  ''' overload ignores this setting.
  ''' </summary>
  Property Echo() As Boolean
    Get
      Return mEcho
    End Get
    Set(ByVal Value As Boolean)
      mEcho = Value
    End Set
  End Property

  ''' <summary>
  ''' Outcome of the last call that set the shared flag; True means that call failed.
  ''' </summary>
  ReadOnly Property CommError() As Boolean
    Get
      Return mComError
    End Get
  End Property

  ''' <summary>
  ''' Cached value set by the constructors, Open and Close, not read live from the port.
  ''' </summary>
  ReadOnly Property IsOpen() As Boolean
    Get
      Return mIsOpen
    End Get
  End Property
  ''' <summary>
  ''' This property and the settings properties below only stage values in strComm. They reach the
  ''' port at the next SetComm, which succeeds only while the port is closed.
  ''' </summary>
  Property PortName() As String
    Get
      Return strComm._PortName
    End Get
    Set(ByVal Value As String)
      strComm._PortName = Value
    End Set
  End Property
  Property Parity() As Parity
    Get
      Return strComm._Parity
    End Get
    Set(ByVal Value As Parity)
      strComm._Parity = Value
    End Set
  End Property
  Property BaudRate() As Integer
    Get
      Return strComm._BaudRate
    End Get
    Set(ByVal Value As Integer)
      strComm._BaudRate = Value
    End Set
  End Property
  Property DataBits() As Integer
    Get
      Return strComm._DataBits
    End Get
    Set(ByVal Value As Integer)
      strComm._DataBits = Value
    End Set
  End Property
  Property StopBits() As StopBits
    Get
      Return strComm._StopBits
    End Get
    Set(ByVal Value As StopBits)
      strComm._StopBits = Value
    End Set
  End Property
  ''' <summary>
  ''' Read by RxData on each call, so it can be changed while the port is open.
  ''' </summary>
  Property RxTerminator() As Terminators
    Get
      RxTerminator = mRxTerminator
    End Get
    Set(ByVal Value As Terminators)
      mRxTerminator = Value
    End Set
  End Property
  ''' <summary>
  ''' Stored only; neither TxData overload reads it.
  ''' </summary>
  Property TxTerminator() As Terminators
    Get
      TxTerminator = mTxTerminator
    End Get
    Set(ByVal Value As Terminators)
      mTxTerminator = Value
    End Set
  End Property
  ''' <summary>
  ''' Applied by SetComm as SerialPort.ReadTimeout, which bounds how long ReadEcho waits for each
  ''' echo; RxData uses its own fixed budget.
  ''' </summary>
  Property ReadTimeout() As Integer
    Get
      Return strComm._ReadTimeout
    End Get
    Set(ByVal Value As Integer)
      strComm._ReadTimeout = Value
    End Set
  End Property
  Property Rts() As Boolean
    Get
      Return strComm._Rts
    End Get
    Set(ByVal Value As Boolean)
      strComm._Rts = Value
    End Set
  End Property
  Property Dtr() As Boolean
    Get
      Return strComm._Dtr
    End Get
    Set(ByVal Value As Boolean)
      strComm._Dtr = Value
    End Set
  End Property

  ''' <summary>
  ''' Cts and Dsr are kept in strComm only: SetComm does not apply them, and nothing here reads the
  ''' port's lines into them.
  ''' </summary>
  Property Cts() As Boolean
    Get
      Return strComm._Cts
    End Get
    Set(ByVal Value As Boolean)
      strComm._Cts = Value
    End Set
  End Property
  Property Dsr() As Boolean
    Get
      Return strComm._Dsr
    End Get
    Set(ByVal Value As Boolean)
      strComm._Dsr = Value
    End Set
  End Property
#End Region
End Class
''' <summary>
''' Plain holder for one port's settings. SybetraComm owns one instance, fills it through its
''' properties, copies it onto the SerialPort in SetComm and mirrors the open state into _IsOpen;
''' _ReadTimeout stays 0 until set.
''' </summary>
Public Class CommSettings
  Public _PortName As String
  Public _BaudRate As Integer
  Public _DataBits As Integer
  Public _Parity As System.IO.Ports.Parity
  Public _StopBits As System.IO.Ports.StopBits
  Public _ReadTimeout As Integer
  Public _Rts As Boolean
  Public _Dtr As Boolean
  Public _Cts As Boolean
  Public _Dsr As Boolean
  Public _IsOpen As Boolean
End Class
