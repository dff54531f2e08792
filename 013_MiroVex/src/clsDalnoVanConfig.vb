''' <summary>
''' Holds one device's configuration: an ID, a display name, a port string, a numeric ID and four
''' loop slots. Each slot records a name, units and whether its set point can be written. AddLoop
''' fills a slot, and the default indexer, LpUnits and SPWriteable read it back by the same index. A
''' slot that is out of range or not yet filled reads as an empty string or False instead of raising
''' an error, so callers can probe indices 0 to 3 without checks.
''' </summary>
Public Class clsDalnoVanConfig

    Private Class clsDalnoVanLoopCfg
        Public LpName As String = ""
        Public LpUnits As String = ""
        Public SPWriteable As Boolean = False

        Public Sub New(ByVal Name As String, ByVal Units As String, ByVal Writeable As Boolean)
            LpName = Name
            LpUnits = Units
            SPWriteable = Writeable
        End Sub
    End Class

#Region "Member variables"
    Private mDevID As String
    Private mName As String
    Private mCommPort As String
    Private mIDNum As Integer
    ''' <summary>
    ''' Declared with upper bound 3, so it has four slots (0 to 3), matching the Index &lt; 4 tests;
    ''' each slot is Nothing until AddLoop fills it.
    ''' </summary>
    Private mLoops(3) As clsDalnoVanLoopCfg
#End Region

#Region "Exposed methods"
    Public Sub AddLoop(ByVal Index As Integer, ByVal Name As String, ByVal Units As String, ByVal Writeable As Boolean)
        ' An index outside 0 to 3 is silently ignored, and calling again with the same index
        ' replaces that slot's entry.
        If Index >= 0 And Index < 4 Then
            mLoops(Index) = New clsDalnoVanLoopCfg(Name, Units, Writeable)
        End If
    End Sub
#End Region

#Region "Indexer method"
    Default ReadOnly Property LpName(ByVal Index As Integer) As String
        Get
            If Index >= 0 And Index < 4 Then
                ' A slot inside the range can still be Nothing if AddLoop was not called for it.
                If Not (mLoops(Index) Is Nothing) Then
                    LpName = mLoops(Index).LpName
                Else
                    LpName = ""
                End If
            Else
                LpName = ""
            End If
        End Get
    End Property
#End Region

#Region "Public properties"
    Public ReadOnly Property LpUnits(ByVal Index As Integer) As String
        Get
            If Index >= 0 And Index < 4 Then
                If Not (mLoops(Index) Is Nothing) Then
                    LpUnits = mLoops(Index).LpUnits
                Else
                    LpUnits = ""
                End If
            Else
                LpUnits = ""
            End If
        End Get
    End Property

    Public ReadOnly Property SPWriteable(ByVal Index As Integer) As Boolean
        Get
            If Index >= 0 And Index < 4 Then
                If Not (mLoops(Index) Is Nothing) Then
                    SPWriteable = mLoops(Index).SPWriteable
                Else
                    SPWriteable = False
                End If
            Else
                SPWriteable = False
            End If
        End Get
    End Property

    Public Property DevID() As String
        Get
            DevID = mDevID
        End Get
        Set(ByVal Value As String)
            mDevID = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    Public Property Port() As String
        Get
            Port = mCommPort
        End Get
        Set(ByVal Value As String)
            mCommPort = Value
        End Set
    End Property
#End Region

#Region "Constructor code"
    Public Sub New(ByVal DevID As String)
        mDevID = DevID
        ' The name starts as the device ID, so New("A") reads Name "A" until it is set.
        mName = DevID
        mCommPort = ""
    End Sub
#End Region

    ''' <summary>
    ''' The constructor does not set this, so it reads 0 until assigned.
    ''' </summary>
    Public Property IDNum() As Integer
        Get
            IDNum = mIDNum
        End Get
        Set(ByVal Value As Integer)
            mIDNum = Value
        End Set
    End Property
End Class
