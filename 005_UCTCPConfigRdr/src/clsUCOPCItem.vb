'
' ************************************
Public Class clsUCOPCItem
    '
    ' Public quality values
    '
    Public Enum OPCQuality As Short
        ''' <summary>
        ''' Each value combines a major quality in the top two bits (0 bad, 64 uncertain, 192 good)
        ''' with a sub-status in steps of 4. For example, LOCAL_OVERRIDE 216 = 192 + 24, and masking
        ''' any value with 192 gives its major quality.
        ''' </summary>
        BAD = 0         'Item value may not be meaningful as the value is incorrect for reasons not listed below.
        UNCERTAIN = 64  'Item value is not a usable value for some reason not listed below.
        GOOD = 192      'Item value is a usable value.
        'Bad Qualities
        CONFIG_ERROR = 4 'There is a server specific problem with the configuration.
        NOT_CONNECTED = 8 'The input is required to be logically connected to something but is not.
        DEVICE_FAILURE = 12 'A device failure has been detected.
        SENSOR_FAILURE = 16 'A sensor failure has been detected.
        LAST_KNOWN = 20 'Communications have failed. However, last known value is available.
        COMM_FAILURE = 24 'Communications have failed. There is no last known value available.
        OUT_OF_SERVICE = 28 'The block is off scan or otherwise locked.
        'Uncertain Qualities
        LAST_USABLE = 68 'Whatever was writing this value has stopped doing so and returned to writing an Initial Value or EGU exceeded.
        SENSOR_CAL = 80 'This Output may be wrong. The Input is an uncertain or manually forced value.
        EGU_EXCEEDED = 84 'The value has "pegged" at one of the sensor limits.
        SUB_NORMAL = 88 'The value is derived from multiple sources and has less than the required number of Good sources.
        'Good Qualities
        LOCAL_OVERRIDE = 216 'The value has been overridden. Typically this means the input is disconnected and a manually entered value has been "forced".
    End Enum
    '
    Private msName As String = ""           ' Name of item
    Private mbWriteable As Boolean = False  ' True for writeable items
    ''' <summary>
    ''' -1 means no numeric BASEREG was read for this item.
    ''' </summary>
    Private miBaseReg As Integer = -1       ' Base register for read/write
    Private miNumRegs As Integer = 0        ' Number of registers
    Private msDataType As String = ""       ' Type of data
    ''' <summary>
    ''' -1 means no numeric UPDATERATE was read for this item.
    ''' </summary>
    Private miUpdateRate As Integer = -1    ' How often to update the value
    ''' <summary>
    ''' Holds whatever the caller stores. Nothing here converts it to match DataType.
    ''' </summary>
    Private moValue As Object               ' Value of the item
    ''' <summary>
    ''' Items start BAD. Setting ItemValue changes neither Quality nor TimeStamp, so callers must
    ''' update all three themselves.
    ''' </summary>
    Private miQuality As OPCQuality = OPCQuality.BAD  ' Quality of item
    ''' <summary>
    ''' Holds the default DateTime until a caller sets it.
    ''' </summary>
    Private mdTimeStamp As DateTime         ' Last update of value
    '
    '
    ' *****************************************************************************
    Public Sub New(ByVal Name As String)
        ' The name is the item's key in its loop and cannot change after construction.
        msName = Name
    End Sub
    '
    '
    ' *****************************************************************************
    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property
    '
    '
    ' *****************************************************************************
    Public Property Writeable() As Boolean
        Get
            Return mbWriteable
        End Get
        Set(ByVal value As Boolean)
            mbWriteable = value
        End Set
    End Property
    '
    '
    ' *****************************************************************************
    Public Property BaseRegister() As Integer
        Get
            Return miBaseReg
        End Get
        Set(ByVal value As Integer)
            miBaseReg = value
        End Set
    End Property
    '
    '
    ' *****************************************************************************
    Public Property NumRegisters() As Integer
        Get
            Return miNumRegs
        End Get
        Set(ByVal value As Integer)
            miNumRegs = value
        End Set
    End Property
    '
    '
    ' *****************************************************************************
    Public Property DataType() As String
        Get
            Return msDataType
        End Get
        Set(ByVal value As String)
            msDataType = value
        End Set
    End Property
    '
    '
    ' *****************************************************************************
    Public Property UpdateRate() As Integer
        Get
            Return miUpdateRate
        End Get
        Set(ByVal value As Integer)
            miUpdateRate = value
        End Set
    End Property
    '
    '
    ' *****************************************************************************
    Public Property ItemValue() As Object
        Get
            Return moValue
        End Get
        Set(ByVal value As Object)
            moValue = value
        End Set
    End Property
    '
    '
    ' *****************************************************************************
    Public Property Quality() As OPCQuality
        Get
            Return miQuality
        End Get
        Set(ByVal value As OPCQuality)
            miQuality = value
        End Set
    End Property
    '
    '
    ' *****************************************************************************
    Public Property TimeStamp() As DateTime
        Get
            Return mdTimeStamp
        End Get
        Set(ByVal value As DateTime)
            mdTimeStamp = value
        End Set
    End Property
End Class
