' Models one universal controller: its name, device ID, connection settings (Modbus ID, comm port,
' TCP port, IP address), a dictionary of named loops, and five built-in read-only items whose
' register mappings are fixed in the constructor. The configuration reader creates it, then fills
' loops and connection values as attributes arrive. Index properties map numbers to the shared
' UCDefines strings, which hold Nothing until InitStrings has run.
Option Explicit On
Option Strict On


Public Class clsUnivController

    Private msName As String = ""
    Private miDevID As Int32 = -1
    ''' <summary>
    ''' Modbus ID defaults to 1 and TCP port to -1 when the configuration gives none.
    ''' </summary>
    Private miModbusID As Int32 = 1
    ''' <summary>
    ''' Loops keyed by name with the default, case-sensitive comparer.
    ''' </summary>
    Private moOPCLoops As Dictionary(Of String, clsUCLoop)
    Private miTCPPort As Int32 = -1
    Private msIPAddr As String = ""
    Private moFirmwareType As clsUCOPCItem
    Private moFirmwareVersion As clsUCOPCItem
    Private moHasAgit As clsUCOPCItem
    Private moHasRH As clsUCOPCItem
    Private moO2Type As clsUCOPCItem
    Private msCommPort As String = ""


    ''' <summary>
    ''' Each built-in item is created with two registers, update rate 20 and Writeable False; only
    ''' the name, base register and data type differ.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal ID As Int32)

        msName = Name
        miDevID = ID
        moOPCLoops = New Dictionary(Of String, clsUCLoop)

        moFirmwareType = New clsUCOPCItem("Firmware Type")
        moFirmwareType.Writeable = False
        moFirmwareType.UpdateRate = 20
        moFirmwareType.NumRegisters = 2
        moFirmwareType.BaseRegister = 21334
        moFirmwareType.DataType = "FWTYPE"

        moFirmwareVersion = New clsUCOPCItem("Firmware Version")
        moFirmwareVersion.Writeable = False
        moFirmwareVersion.UpdateRate = 20
        moFirmwareVersion.NumRegisters = 2
        moFirmwareVersion.BaseRegister = 21330
        moFirmwareVersion.DataType = "FLOAT"

        moHasAgit = New clsUCOPCItem("Has Agitation")
        moHasAgit.Writeable = False
        moHasAgit.UpdateRate = 20
        moHasAgit.NumRegisters = 2
        moHasAgit.BaseRegister = 12650
        moHasAgit.DataType = "FLOAT"

        moHasRH = New clsUCOPCItem("Has Humidity")
        moHasRH.Writeable = False
        moHasRH.UpdateRate = 20
        moHasRH.NumRegisters = 2
        moHasRH.BaseRegister = 10270
        moHasRH.DataType = "FLOAT"

        moO2Type = New clsUCOPCItem("O2 Type")
        moO2Type.Writeable = False
        moO2Type.UpdateRate = 20
        moO2Type.NumRegisters = 2
        moO2Type.BaseRegister = 11480
        moO2Type.DataType = "FLOAT"
    End Sub

    ''' <summary>
    ''' A duplicate loop name is ignored, keeping the existing loop and its items.
    ''' </summary>
    Public Sub AddOPCLoop(ByVal LpName As String)
        If Not moOPCLoops.ContainsKey(LpName) Then
            Dim opcLoop As clsUCLoop = New clsUCLoop(LpName)
            moOPCLoops.Add(LpName, opcLoop)
        End If
    End Sub
    Public Sub RemoveLoop(ByVal LpName As String)
        If moOPCLoops.ContainsKey(LpName) Then
            moOPCLoops.Remove(LpName)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing for an unknown name; the reader relies on that to skip items whose loop is
    ''' missing.
    ''' </summary>
    Public Function GetLoopByName(ByVal LpName As String) As clsUCLoop
        If moOPCLoops.ContainsKey(LpName) Then _
            Return moOPCLoops(LpName)
        Return Nothing
    End Function
    Public ReadOnly Property Loops() As Dictionary(Of String, clsUCLoop)
        Get
            Return moOPCLoops
        End Get
    End Property

    Public ReadOnly Property ControllerName() As String
        Get
            Return msName
        End Get
    End Property
    Public ReadOnly Property ControllerID() As Int32
        Get
            Return miDevID
        End Get
    End Property
    Public ReadOnly Property FirmwareItem() As clsUCOPCItem
        Get
            Return moFirmwareType
        End Get
    End Property
    Public ReadOnly Property FirmwareVerItem() As clsUCOPCItem
        Get
            Return moFirmwareVersion
        End Get
    End Property
    Public ReadOnly Property HasAgitation() As clsUCOPCItem
        Get
            Return moHasAgit
        End Get
    End Property
    Public ReadOnly Property HasHumidity() As clsUCOPCItem
        Get
            Return moHasRH
        End Get
    End Property
    Public ReadOnly Property O2Type() As clsUCOPCItem
        Get
            Return moO2Type
        End Get
    End Property
    Public Property CommPort() As String
        Get
            Return msCommPort
        End Get
        Set(ByVal Value As String)
            msCommPort = Value
        End Set
    End Property
    Public Property TCPPort() As Int32
        Get
            Return miTCPPort
        End Get
        Set(ByVal Value As Int32)
            miTCPPort = Value
        End Set
    End Property
    Public Property IPAddress() As String
        Get
            Return msIPAddr
        End Get
        Set(ByVal Value As String)
            msIPAddr = Value
        End Set
    End Property
    Public Property ModbusID() As Int32
        Get
            Return miModbusID
        End Get
        Set(ByVal Value As Int32)
            miModbusID = Value
        End Set
    End Property

    ''' <summary>
    ''' Default property, so ctrl(3) gives CtrlModes(3), "Auto"; an index outside 0 to UBound, e.g.
    ''' 4 or -1, returns an empty string.
    ''' </summary>
    Default Public ReadOnly Property ControlModes(ByVal Index As Int32) As Object
        Get
            If Index >= 0 And Index <= UBound(CtrlModes) Then
                Return CtrlModes(Index)
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reads and writes the value of the built-in firmware-type item rather than a field of its
    ''' own; the getter converts whatever ItemValue holds with CStr.
    ''' </summary>
    Public Property FirmwareType() As String
        Get
            Return CStr(moFirmwareType.ItemValue)
        End Get
        Set(ByVal Value As String)
            moFirmwareType.ItemValue = Value
        End Set
    End Property
    ''' <summary>
    ''' Valid indices are 0 to 15, e.g. 2 gives "Agit"; others return an empty string.
    ''' </summary>
    Public ReadOnly Property LoopNames(ByVal Index As Int32) As Object
        Get
            If Index >= 0 And Index <= UBound(LpNames) Then
                Return LpNames(Index)
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Valid indices are 0 to 3, e.g. 1 gives "RPM"; others return an empty string.
    ''' </summary>
    Public ReadOnly Property Units(ByVal Index As Int32) As Object
        Get
            If Index >= 0 And Index <= UBound(LpUnits) Then
                Return LpUnits(Index)
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Case-insensitive reverse lookup, e.g. "auto" returns 3. An unmatched mode returns 0, the
    ''' index of "Off", so a bad name cannot be told apart from Off.
    ''' </summary>
    Public Function GetControlModeNumber(ByVal Mode As String) As Int32

        For i As Int32 = 0 To UBound(CtrlModes)
            If UCase(CtrlModes(i)) = UCase(Mode) Then _
                Return i

        Next

        Return 0

    End Function

End Class
