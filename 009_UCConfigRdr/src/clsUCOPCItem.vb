' Two data classes: clsUCLoop is a named collection of clsUCOPCItem objects keyed by item name,
' and clsUCOPCItem holds one item's register mapping (base register, register count, data type,
' update rate, writeable flag) together with its live value, quality, timestamp and retry count.
' Loops create their items through AddUCItem, and callers then fetch an item by name and set its
' properties; nothing here reads registers or checks values.
Option Explicit On
Option Strict On

Public Class clsUCLoop
    Private msLpName As String = ""
    ''' <summary>
    ''' Keys use the default comparer, so item names are case-sensitive.
    ''' </summary>
    Private moOPCItems As Dictionary(Of String, clsUCOPCItem)

    Public Sub New(ByVal LpName As String)
        msLpName = LpName
        moOPCItems = New Dictionary(Of String, clsUCOPCItem)
    End Sub

    ''' <summary>
    ''' The live dictionary is returned, so callers can add or remove items directly, bypassing
    ''' AddUCItem.
    ''' </summary>
    Public ReadOnly Property UCItems() As Dictionary(Of String, clsUCOPCItem)
        Get
            Return moOPCItems
        End Get
    End Property

    ''' <summary>
    ''' A duplicate name is ignored and the existing item keeps its settings.
    ''' </summary>
    Public Sub AddUCItem(ByVal Name As String)
        If Not moOPCItems.ContainsKey(Name) Then
            Dim opcItem As clsUCOPCItem = New clsUCOPCItem(Name)
            moOPCItems.Add(Name, opcItem)
        End If
    End Sub
    ''' <summary>
    ''' Removing an absent name does nothing.
    ''' </summary>
    Public Sub RemoveUCItem(ByVal Name As String)
        If moOPCItems.ContainsKey(Name) Then
            moOPCItems.Remove(Name)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing when the name is absent.
    ''' </summary>
    Public Function GetUCItem(ByVal Name As String) As clsUCOPCItem
        If moOPCItems.ContainsKey(Name) Then
            Return moOPCItems(Name)
        End If
        Return Nothing

    End Function

    Public ReadOnly Property LoopName() As String
        Get
            Return msLpName
        End Get
    End Property
End Class


Public Class clsUCOPCItem

#Region "Enumerations"
    ''' <summary>
    ''' Short-backed quality codes; a new item starts as BAD.
    ''' </summary>
    Public Enum OPCQuality As Short
        BAD = 0
        UNCERTAIN = 64
        GOOD = 192
        CONFIG_ERROR = 4
        NOT_CONNECTED = 8
        DEVICE_FAILURE = 12
        SENSOR_FAILURE = 16
        LAST_KNOWN = 20
        COMM_FAILURE = 24
        OUT_OF_SERVICE = 28
        LAST_USABLE = 68
        SENSOR_CAL = 80
        EGU_EXCEEDED = 84
        SUB_NORMAL = 88
        LOCAL_OVERRIDE = 216
    End Enum
#End Region

#Region "Private Members"
    'private vars
    Private msName As String = ""
    Private mbWriteable As Boolean = False
    ''' <summary>
    ''' BaseRegister and UpdateRate start at -1 and NumRegisters at 0 until the configuration sets
    ''' them.
    ''' </summary>
    Private miBaseReg As Int32 = -1
    Private miNumRegs As Int32 = 0
    Private msDataType As String = ""
    Private miUpdateRate As Int32 = -1
    ''' <summary>
    ''' Holds a value of any type as Object; Nothing until assigned.
    ''' </summary>
    Private moValue As Object
    Private miQuality As OPCQuality = OPCQuality.BAD
    ''' <summary>
    ''' Holds the default Date value until a timestamp is assigned.
    ''' </summary>
    Private mdTimeStamp As Date
    ''' <summary>
    ''' Only stored here; no code in this class changes it.
    ''' </summary>
    Private miRetryCount As Int32 = 0


#End Region

#Region "Constructor|Destructor"
    Public Sub New(ByVal Name As String)
        msName = Name
    End Sub
#End Region

#Region "Public Interface"

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property
    Public Property Writeable() As Boolean
        Get
            Return mbWriteable
        End Get
        Set(ByVal Value As Boolean)
            mbWriteable = Value
        End Set
    End Property
    Public Property BaseRegister() As Int32
        Get
            Return miBaseReg
        End Get
        Set(ByVal Value As Int32)
            miBaseReg = Value
        End Set
    End Property
    Public Property NumRegisters() As Int32
        Get
            Return miNumRegs
        End Get
        Set(ByVal Value As Int32)
            miNumRegs = Value
        End Set
    End Property
    Public Property DataType() As String
        Get
            Return msDataType
        End Get
        Set(ByVal Value As String)
            msDataType = Value
        End Set
    End Property
    Public Property UpdateRate() As Int32
        Get
            Return miUpdateRate
        End Get
        Set(ByVal Value As Int32)
            miUpdateRate = Value
        End Set
    End Property
    Public Property ItemValue() As Object
        Get
            Return moValue
        End Get
        Set(ByVal Value As Object)
            moValue = Value
        End Set
    End Property
    Public Property Quality() As OPCQuality
        Get
            Return miQuality
        End Get
        Set(ByVal Value As OPCQuality)
            miQuality = Value
        End Set
    End Property
    Public Property TimeStamp() As DateTime
        Get
            Return mdTimeStamp
        End Get
        Set(ByVal Value As DateTime)
            mdTimeStamp = Value
        End Set
    End Property
    Public Property RetryCount() As Int32
        Get
            Return miRetryCount
        End Get
        Set(ByVal Value As Int32)
            miRetryCount = Value
        End Set
    End Property

#End Region

End Class
