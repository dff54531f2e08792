''' <summary>
''' Holds the settings for one device: an ID, a display name, a serial port name, an ID number and
''' up to four loop entries, each with a name, units and a flag for whether its setpoint may be
''' written. Loops are filled by index through AddLoop and read back through three indexed
''' properties. Those properties return an empty string or False for an index outside 0 to 3 or for
''' a slot never filled, so callers can probe all four slots without their own checks.
''' </summary>
Public Class clsDalnoVanConfig

    ' --------< clsDalnoVanLoopCfg >-------------------------------------------
    Private Class clsDalnoVanLoopCfg
        ''' <summary>
        ''' One loop entry, created only by AddLoop; the fields are public but the class is private,
        ''' so outside code sees them only through the outer indexed properties.
        ''' </summary>
        Public LpName As String = ""
        Public LpUnits As String = ""
        Public SPWriteable As Boolean = False

        ' --------------< clsDalnoVanLoopCfg.Class_Initialize >-----------------
        Public Sub New(ByVal Name As String, ByVal Units As String, ByVal Writeable As Boolean)
            LpName = Name
            LpUnits = Units
            SPWriteable = Writeable
        End Sub

    End Class

    ' --------< clsDalnoVanConfig data members >-------------------------------
    Private mDevID As String
    Private mName As String
    Private mCommPort As String
    Private mIDNum As Integer
    ''' <summary>
    ''' Four slots, indexes 0 to 3, each Nothing until AddLoop fills it.
    ''' </summary>
    Private mLoops(3) As clsDalnoVanLoopCfg

    ' --------------< clsDalnoVanConfig.AddLoop >-------------------------------------------
    Public Sub AddLoop(ByVal Index As Integer, ByVal Name As String, ByVal Units As String, ByVal Writeable As Boolean)

        ' initialize the loop configuration data
        If ((Index >= 0) And (Index < 4)) Then
            ' An index outside 0 to 3 is dropped without an error, and a second call with the same
            ' index replaces the earlier entry.
            mLoops(Index) = New clsDalnoVanLoopCfg(Name, Units, Writeable)
        End If

    End Sub

    ' --------------< clsDalnoVanConfig.LpName (get) >-------------------------------------------
    Default Public ReadOnly Property LpName(ByVal Index As Integer) As String
        Get
            ' This is the Default property, so cfg(2) reads loop 2's name. The range check runs
            ' first because mLoops(4) or mLoops(-1) would throw, and an unfilled slot gives an
            ' empty string, as it does in LpUnits and, as False, in SPWriteable.
            If ((Index >= 0) And (Index < 4)) Then
                If (mLoops(Index) IsNot Nothing) Then
                    Return mLoops(Index).LpName
                End If
            End If
            Return ""
        End Get
    End Property

    ' --------------< clsDalnoVanDevCfg.LpUnits (get) >-------------------------------------------
    Public ReadOnly Property LpUnits(ByVal Index As Integer) As String
        Get
            If ((Index >= 0) And (Index < 4)) Then
                If (mLoops(Index) IsNot Nothing) Then
                    Return mLoops(Index).LpUnits
                End If
            End If
            Return ""
        End Get
    End Property

    ' --------------< clsDalnoVanDevCfg.SPWriteable (get) >-------------------------------------------
    Public ReadOnly Property SPWriteable(ByVal Index As Integer) As Boolean
        Get
            If ((Index >= 0) And (Index < 4)) Then
                If (mLoops(Index) IsNot Nothing) Then
                    Return mLoops(Index).SPWriteable
                End If
            End If
            Return False
        End Get
    End Property

#Region " --------< Properties >-------------------------------------------"
    ' --------------< clsDalnoVanConfig.DevID Property >-------------------------------------------
    Public Property DevID() As String
        Get
            Return mDevID
        End Get
        Set(ByVal value As String)
            mDevID = value
        End Set
    End Property

    ' --------------< clsDalnoVanConfig.Name Property >-------------------------------------------
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    ' --------------< clsDalnoVanConfig.Port Property >-------------------------------------------
    Public Property Port() As String
        Get
            Return mCommPort
        End Get
        Set(ByVal value As String)
            mCommPort = value
        End Set
    End Property

#End Region

#Region " --------< Constructor >-------------------------------------------"
    ' --------------< clsDalnoVanConfig.Class_Initialize >-------------------------------------------
    Public Sub New(ByVal DevID As String)
        ' Name starts as a copy of the ID and does not follow later changes to DevID; the port
        ' stays empty until Port is set, and IDNum stays 0 until set.
        mDevID = DevID
        mName = DevID
        mCommPort = ""
    End Sub
#End Region

    ' --------------< clsDalnoVanConfig.IDNum Property >-------------------------------------------
    Public Property IDNum() As Integer
        Get
            Return mIDNum
        End Get
        Set(ByVal value As Integer)
            mIDNum = value
        End Set
    End Property

End Class
