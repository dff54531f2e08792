''' <summary>
''' Ultra-low freezer driver, built on SybetraComm. Several units share one line; each answers only
''' frames sent to its address (1 to 127; an unconfigured unit answers at 0). A unit set to echo
''' sends back every byte of a frame addressed to it before its reply.
''' Frame: address Or &amp;H80, a two-letter command, an optional value, CR. Reply: text, CR.
''' Every command answers the item's value (after a write, the value now held); "?" means refused.
'''   ID  model (an A1880 also has the door switch and the ambient probe)
'''   VR  firmware version        SN  serial number
'''   PV  temperature (probe 1)   P2  probe 2       P3  probe 3
'''   FL  fault code (0 none, 1 above alarm high, 2 below alarm low)
'''   SP  setpoint                AH  alarm high    AL  alarm low      (SPn, AHn, ALn write n)
'''   MD  mode, 0 local 1 remote (MDn writes n)
'''   ADn new address n; the unit answers n, then only at n
'''   AT  ambient temperature     DS  door, 0 closed 1 open            (A1880 only)
''' Each exchange is tried up to ComTries times; ComError is True when every try failed.
''' </summary>
Public Class U360
  Inherits SybetraComm
  Private Const TRIES As Integer = 3
  Private mDevAddress As Integer = 0
  Private mComError As Boolean = False
  Private mErrorTries As Integer = 0

  Public Sub New()
    MyBase.New()
    RxTerminator = Terminators.CR
    ReadTimeout = 500
  End Sub
  Public Sub New(ByRef thisLogger As NbsEventLogger.NBSEventLogger)
    MyBase.New(thisLogger)
    RxTerminator = Terminators.CR
    ReadTimeout = 500
  End Sub

  ''' <summary>
  ''' Applies the staged settings; the port must be closed. Returns True on failure.
  ''' </summary>
  Public Function SetupPort() As Boolean
    Return SetComm()
  End Function

  ''' <summary>
  ''' Opens PortName. Returns True on failure, also left in ComError.
  ''' </summary>
  Public Overloads Function Open() As Boolean
    mComError = MyBase.Open(PortName)
    Return mComError
  End Function

  ''' <summary>
  ''' Sends Command to DevAddress and returns the reply without its CR, or "" after every try
  ''' failed.
  ''' </summary>
  Private Function Exchange(ByVal Command As String) As String
    Dim sReply As String = ""
    mComError = True
    mErrorTries = 0
    Do While mComError And mErrorTries < TRIES
      DiscardInBuffer()
      If Not TxData(mDevAddress, Command & vbCr) Then
        sReply = RxData().TrimEnd(Chr(13), Chr(10))
        mComError = CommError Or sReply = "" Or sReply = "?"
      End If
      If mComError Then mErrorTries += 1
    Loop
    If mComError Then Return ""
    Return sReply
  End Function

  ''' <summary>
  ''' Gives the unit at DevAddress the address NewAddress and addresses it there from then on.
  ''' Returns False when done, True when every try failed.
  ''' </summary>
  Public Function ChangeAddress(ByVal NewAddress As Int16) As Boolean
    If Exchange("AD" & NewAddress.ToString) = NewAddress.ToString Then
      mDevAddress = NewAddress
    Else
      mComError = True
    End If
    Return mComError
  End Function

  Public Function ReadID() As String
    Return Exchange("ID")
  End Function
  Public Function ReadFirmware() As String
    Return Exchange("VR")
  End Function
  Public Function ReadSerialNumber() As String
    Return Exchange("SN")
  End Function
  Public Function ReadProcessVariable() As String
    Return Exchange("PV")
  End Function
  Public Function ReadProbe2() As String
    Return Exchange("P2")
  End Function
  Public Function ReadProbe3() As String
    Return Exchange("P3")
  End Function
  Public Function ReadFault() As String
    Return Exchange("FL")
  End Function

#Region "Properties"
  Public ReadOnly Property AmbientTemperature() As String
    Get
      Return Exchange("AT")
    End Get
  End Property
  Public ReadOnly Property DoorStatus() As String
    Get
      Return Exchange("DS")
    End Get
  End Property
  Public Property Setpoint() As String
    Get
      Return Exchange("SP")
    End Get
    Set(ByVal Value As String)
      Exchange("SP" & Value)
    End Set
  End Property
  Public Property AlarmHigh() As String
    Get
      Return Exchange("AH")
    End Get
    Set(ByVal Value As String)
      Exchange("AH" & Value)
    End Set
  End Property
  Public Property AlarmLow() As String
    Get
      Return Exchange("AL")
    End Get
    Set(ByVal Value As String)
      Exchange("AL" & Value)
    End Set
  End Property
  Public Property Mode() As String
    Get
      Return Exchange("MD")
    End Get
    Set(ByVal Value As String)
      Exchange("MD" & Value)
    End Set
  End Property
  Public WriteOnly Property Address() As Int16
    Set(ByVal Value As Int16)
      ChangeAddress(Value)
    End Set
  End Property
  Public Property DevAddress() As Integer
    Get
      Return mDevAddress
    End Get
    Set(ByVal Value As Integer)
      mDevAddress = Value
    End Set
  End Property
  ''' <summary>
  ''' True when every try of the last exchange failed, or the last Open failed.
  ''' </summary>
  Public ReadOnly Property ComError() As Boolean
    Get
      Return mComError
    End Get
  End Property
  Public ReadOnly Property ComTries() As Integer
    Get
      Return TRIES
    End Get
  End Property
  ''' <summary>
  ''' Failed tries of the last exchange.
  ''' </summary>
  Public ReadOnly Property CommErrorTries() As Integer
    Get
      Return mErrorTries
    End Get
  End Property
#End Region
End Class
