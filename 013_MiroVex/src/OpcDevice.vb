''' <summary>
''' One device of the configuration: what the wizard and the search hand back and what ClassXml
''' reads and writes. The name starts equal to the device name given, as in ControlConfiguration.
''' </summary>
Public Class OpcDevice
    Public mDevName As String
    Public mName As String
    Public mPort As String = ""
    Public mBaudRate As String = ""
    Public mProtocol As String = ""
    Public mFirmware As String = ""
    Public mType As String = ""
    Public mIPAddr As String = ""
    Public mDevId As String = ""
    Public mID As String = ""
    Public mEcho As Boolean
    Public mDoorStat As Boolean
    Public mAmbientProbStat As Boolean
    Public mTCPPort As Integer
    Public mloopcount As Integer
    Public mHasAgit As Integer
    Public mHasRH As Integer
    Public mO2Type As Integer
    Public DevLoops As New List(Of Loops)

    Public Sub New(ByVal DevName As String)
        mDevName = DevName
        mName = DevName
    End Sub
End Class

''' <summary>
''' One loop of a device, as a line of the DevNLoops section: name, access (RW), scan time,
''' command, read once and, when UnitFlag is set, units.
''' </summary>
Public Class Loops
    Public Name As String = ""
    Public Units As String = ""
    Public RW As Integer
    Public ScanTime As Integer
    Public Command As Integer
    Public LpNumber As Integer
    Public ReadOnce As Boolean
    Public UnitFlag As Boolean
End Class
