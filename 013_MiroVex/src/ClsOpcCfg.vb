' Two plain configuration holders for a controller device. ControlConfiguration keeps identity,
' protocol, port, status, version and a fixed table of 32 loop names, while clsExcellaConfig keeps
' only an ID string, a name, a port and a numeric ID. Both constructors copy the given identifier
' into the name, so a new object has a name before anything else is set.
Option Explicit On

Imports System

Public Class ControlConfiguration
#Region "Structures and Class instances"
    Private mDevId As String
    Private mDevName As String
    Private mName As String
    ''' <summary>
    ''' An upper bound of 31 gives 32 slots, indices 0 to 31; the constructor fills every slot with
    ''' "none", which LoopCount treats as empty.
    ''' </summary>
    Private mLpNames(31) As String
    Private mProtocol As String
    Private mCommPort As String
    Private mID As Integer
    Private mStatus As String
    Private mVersion As String
#End Region

#Region "Property members"

    Public Property Version() As String
        Get
            Version = mVersion
        End Get
        Set(ByVal Value As String)
            mVersion = Value
        End Set
    End Property

    Public Property DevName() As String
        Get
            DevName = mDevName
        End Get
        Set(ByVal Value As String)
            mDevName = Value
        End Set
    End Property

    Public Property DevID() As String
        Get
            DevID = mDevId
        End Get
        Set(ByVal Value As String)
            mDevId = Value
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

    Public Property Protocol() As String
        Get
            Protocol = mProtocol
        End Get
        Set(ByVal Value As String)
            mProtocol = Value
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

    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the default property, so config(i) reads or writes slot i; an index outside 0..31
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Default Public Property LpNames(ByVal Index As Integer) As String
        Get
            LpNames = mLpNames(Index)
        End Get
        Set(ByVal Value As String)
            mLpNames(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Counts slots whose name is not "none"; a slot set to Nothing or "" is counted too, since
    ''' either compares unequal to "none".
    ''' </summary>
    Public ReadOnly Property LoopCount() As Integer
        Get
            Dim i, cnt As Integer

            cnt = 0
            For i = 0 To 31
                If mLpNames(i) <> "none" Then
                    cnt += 1
                End If
            Next
            LoopCount = cnt
        End Get
    End Property

    Public Property Status() As String
        Get
            Status = mStatus
        End Get
        Set(ByVal Value As String)
            mStatus = Value
        End Set
    End Property

#End Region

#Region "Construction and destruction"
    Public Sub New(ByVal DevName As String, ByVal Protocol As String)
        mDevName = DevName
        mName = DevName
        ' -1 marks an ID that has not been assigned yet, and the status starts as InActive until a
        ' caller changes it.
        mID = -1
        mCommPort = ""
        mProtocol = Protocol
        mStatus = "InActive"
        Dim i As Integer
        For i = 0 To 31
            mLpNames(i) = "none"
        Next i
    End Sub
#End Region
End Class

Public Class clsExcellaConfig

#Region "Structures and Class instances"
    Private mDevID As String
    Private mName As String
    Private mCommPort As String
    Private mIDNum As Integer
#End Region

#Region "Property members"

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

    Public Property IDNum() As Integer
        Get
            IDNum = mIDNum
        End Get
        Set(ByVal Value As Integer)
            mIDNum = Value
        End Set
    End Property

#End Region
#Region "Constructor and destructor"
    ''' <summary>
    ''' IDNum is not set here, so it stays at the Integer default of 0.
    ''' </summary>
    Public Sub New(ByVal DevID As String)
        mDevID = DevID
        mName = DevID
        mCommPort = ""
    End Sub
#End Region

End Class
