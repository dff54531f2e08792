'
' ********************************
Public Class clsUnivController
    Private msName As String = ""
    Private miDevID As Integer = -1
    ''' <summary>
    ''' Defaults to 1 unless the file gives MODBUSID for this device.
    ''' </summary>
    Private miModbusID As Integer = 1
    ''' <summary>
    ''' Loops keyed by exact loop name; AddOPCLoop creates them and GetLoopByName finds them while
    ''' clsCfgRdr reads the file.
    ''' </summary>
    Private moOPCLoops As Dictionary(Of String, clsUCLoop)
    ''' <summary>
    ''' Stays -1, and the address stays empty, until the configuration file gives TCPPORT or IPADDR
    ''' for this device.
    ''' </summary>
    Private miTCPPort As Integer = -1
    Private msIPAddr As String = ""
    ''' <summary>
    ''' Built in the constructor and kept outside the loops, so they are reached only through
    ''' FirmwareItem and FirmwareVerItem.
    ''' </summary>
    Private moFirmwareType As clsUCOPCItem
    Private moFirmwareVersion As clsUCOPCItem
    '
    ' *****************************************************************************
    Public Sub New(ByVal Name As String, ByVal ID As Integer)
        ' The ID is fixed here; clsCfgRdr also uses it as this controller's dictionary key.
        msName = Name
        miDevID = ID
        moOPCLoops = New Dictionary(Of String, clsUCLoop)
        '
        ' Add firmware item
        '
        moFirmwareType = New clsUCOPCItem("Firmware Type")
        moFirmwareType.Writeable = False
        moFirmwareType.UpdateRate = 20
        moFirmwareType.NumRegisters = 2
        ' Fixed register locations, two registers each, read-only with update rate 20; these are
        ' not taken from the configuration file.
        moFirmwareType.BaseRegister = 21334
        moFirmwareType.DataType = "FWTYPE"
        '
        ' Add firmware version item
        '
        moFirmwareVersion = New clsUCOPCItem("Firmware Version")
        moFirmwareVersion.Writeable = False
        moFirmwareVersion.UpdateRate = 20
        moFirmwareVersion.NumRegisters = 2
        moFirmwareVersion.BaseRegister = 21330
        moFirmwareVersion.DataType = "FLOAT"
    End Sub
    '
    '
    ' *****************************************************************************
    Public Sub AddOPCLoop(ByVal LpName As String)
        Dim oLoop As clsUCLoop
        ' A repeated name keeps the existing loop and its items.
        If Not moOPCLoops.ContainsKey(LpName) Then
            oLoop = New clsUCLoop(LpName)
            moOPCLoops.Add(LpName, oLoop)
        End If
    End Sub
    '
    '
    ' *****************************************************************************
    Public Sub RemoveLoop(ByVal LpName As String)
        ' Removing a name that is not present does nothing; a removed loop's items are no longer
        ' reachable through this controller.
        If moOPCLoops.ContainsKey(LpName) Then
            moOPCLoops.Remove(LpName)
        End If
    End Sub
    '
    '
    ' *****************************************************************************
    Public Function GetLoopByName(ByVal LpName As String) As clsUCLoop
        If moOPCLoops.ContainsKey(LpName) Then
            Return moOPCLoops(LpName)
        Else
            ' clsCfgRdr treats Nothing as no such loop and skips the attribute.
            Return Nothing
        End If
    End Function
    '
    ' ****************************************************************************************
    Public ReadOnly Property Loops() As Dictionary(Of String, clsUCLoop)
        Get
            Return moOPCLoops
        End Get
    End Property
    '
    '
    ' *****************************************************************************
    Public ReadOnly Property ControllerName() As String
        Get
            Return msName
        End Get
    End Property
    '
    '
    ' *****************************************************************************
    Public ReadOnly Property ControllerID() As Integer
        Get
            Return miDevID
        End Get
    End Property
    '
    '
    ' *****************************************************************************
    Public ReadOnly Property FirmwareItem() As clsUCOPCItem
        Get
            Return moFirmwareType
        End Get
    End Property
    '
    '
    ' *****************************************************************************
    Public ReadOnly Property FirmwareVerItem() As clsUCOPCItem
        Get
            Return moFirmwareVersion
        End Get
    End Property
    '
    '
    ' *****************************************************************************
    Public Property TCPPort() As Integer
        Get
            Return miTCPPort
        End Get
        Set(ByVal value As Integer)
            miTCPPort = value
        End Set
    End Property
    '
    '
    ' *****************************************************************************
    Public Property IPAddress() As String
        Get
            Return msIPAddr
        End Get
        Set(ByVal value As String)
            msIPAddr = value
        End Set
    End Property
    '
    '
    ' *****************************************************************************
    Public Property ModbusID() As Integer
        Get
            Return miModbusID
        End Get
        Set(ByVal value As Integer)
            miModbusID = value
        End Set
    End Property
    '
    '
    ' *****************************************************************************
    Default Public ReadOnly Property ControlModes(ByVal Index As Integer)
        Get
            ' Default property, so uc(2) returns entry 2 of the CtrlModes table ('Manual' once
            ' InitStrings has run); indexes outside 0 to 3 give an empty string.
            If (Index >= 0 And Index <= UBound(CtrlModes)) Then
                Return CtrlModes(Index)
            Else : Return ""
            End If
        End Get
    End Property
    '
    '
    ' *****************************************************************************
    Public Property FirmwareType() As String
        Get
            ' Returns the value held by the firmware type item; it is Nothing until set here or
            ' through FirmwareItem.
            Return moFirmwareType.ItemValue
        End Get
        Set(ByVal value As String)
            moFirmwareType.ItemValue = value
        End Set
    End Property
    '
    ' *****************************************************************************
    Public ReadOnly Property LoopNames(ByVal Index As Integer)
        Get
            ' Indexes 0 to 15 map to the LpNames table filled by InitStrings; for example 3 gives
            ' 'Humidity'. Other indexes give an empty string.
            If (Index >= 0 And Index <= UBound(LpNames)) Then
                Return LpNames(Index)
            Else
                Return ""
            End If
        End Get
    End Property
    '
    ' *****************************************************************************
    Public ReadOnly Property Units(ByVal Index As Integer)
        Get
            ' Indexes 0 to 3 follow the Units enum order, e.g. UN_RPM (1) gives 'RPM'; other
            ' indexes give an empty string.
            If (Index >= 0 And Index <= UBound(LpUnits)) Then
                Return LpUnits(Index)
            Else
                Return ""
            End If
        End Get
    End Property
    '
    ' *****************************************************************************
    Public Function GetControlModeNumber(ByVal Mode As String) As Integer
        Dim i As Integer

        ' Compares without case, so 'auto' returns 3.
        For i = 0 To UBound(CtrlModes)
            If UCase(CtrlModes(i)) = UCase(Mode) Then
                Return i
            End If
        Next
        ' No match returns 0, the same number as 'Off', so an unknown mode cannot be told apart
        ' from Off.
        Return 0
    End Function
End Class
