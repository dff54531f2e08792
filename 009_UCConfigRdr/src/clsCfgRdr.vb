' Reads an XML configuration file into a dictionary of universal controllers keyed by device ID,
' each holding named loops of register-mapped items. ReadCfgFile walks every node with a
' forward-only reader, remembers the last start element's name, and resets context fields when a
' device, loop or item element opens. It then passes each attribute to ProcessXmlAttr. That method
' uses the shared context (device ID, device name, loop name, item name) to pick the object an
' attribute belongs to, so element and attribute order in the file matters.
Option Explicit On
Option Strict On

Imports System
Imports System.IO
Imports System.Xml

Public Class clsCfgRdr
    Private msUCCfgFile As String = ""                                              'UC config file
    Private moUControllers As Dictionary(Of Int32, clsUnivController)        'UC collection
    ''' <summary>
    ''' Current device context; reset to -1 at each DEVICE_CONFIG start, so attributes met before a
    ''' numeric DeviceID update no controller.
    ''' </summary>
    Private miDevID As Int32 = -1
    Private msDevName As String = ""
    ''' <summary>
    ''' OPCItem attributes look up the loop by msLpName and the item by msUCItem.
    ''' </summary>
    Private msLpName As String = ""
    Private msUCItem As String = ""
    Private miTCPPort As Int32 = -1
    Private msIPAddr As String = ""
    ''' <summary>
    ''' Last parsed connection values; copied to the current controller when it exists, otherwise
    ''' only kept here.
    ''' </summary>
    Private miModbusID As Int32 = 1
    Private msCommPort As String = ""

    ''' <summary>
    ''' Calling InitStrings refills the shared UCDefines arrays that clsUnivController's index
    ''' properties read, so a reader must be constructed before those properties return names.
    ''' </summary>
    Public Sub New(ByVal CfgFile As String)

        'initializes the config file to read
        msUCCfgFile = CfgFile
        moUControllers = New Dictionary(Of Int32, clsUnivController)

        'initialize the data in UCDefines
        InitStrings()
    End Sub

    Public ReadOnly Property UCCfgFile() As String
        Get
            Return msUCCfgFile
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no controller was built for DevID.
    ''' </summary>
    Public Function GetUController(ByVal DevID As Int32) As clsUnivController
        If moUControllers.ContainsKey(DevID) Then _
            Return moUControllers(DevID)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the live dictionary, so changes by callers alter this reader's controllers.
    ''' </summary>
    Public ReadOnly Property UControllers() As Dictionary(Of Int32, clsUnivController)
        Get
            Return moUControllers
        End Get
    End Property

    ''' <summary>
    ''' Returns False for an empty path, a missing file or a parse exception; otherwise True. A
    ''' parse exception ends the loop, keeping the controllers built so far.
    ''' </summary>
    Public Function ReadCfgFile() As Boolean

        Dim sAttrs As String
        Dim sAttrData As String
        Dim bMoreData As Boolean = False
        Dim sNode As String = ""

        If msUCCfgFile = "" Then Return False

        'does the config file exist?
        If Not File.Exists(msUCCfgFile) Then Return False

        'if we're here the config file exists and we should be good to go

        'read the config file
        Dim fsReader As New StreamReader(msUCCfgFile)
        Dim xtReader As New XmlTextReader(fsReader.BaseStream)
        ' With no resolver the reader does not fetch external entities or DTDs referenced by the
        ' file.
        xtReader.XmlResolver = Nothing

        Do
            Try
                bMoreData = xtReader.Read()
                If bMoreData Then
                    Try
                        ' IsStartElement first moves to the next content node, skipping
                        ' whitespace, comments and the XML declaration.
                        If xtReader.IsStartElement Then
                            sNode = xtReader.LocalName
                            If sNode = "DEVICE_CONFIG" Then
                                'reset device stuff
                                miDevID = -1
                                msDevName = ""
                            ElseIf sNode = "OPCLoop" Then
                                'reset OPC Loop (LoopName)
                                msLpName = ""
                            ElseIf sNode = "OPCItem" Then
                                'reset UC Item
                                msUCItem = ""
                            End If

                        End If

                        If xtReader.HasAttributes Then
                            For i As Int32 = 0 To xtReader.AttributeCount - 1
                                xtReader.MoveToAttribute(i)
                                sAttrs = xtReader.Name
                                sAttrData = xtReader.Value
                                ' Attributes are handed over in document order, so DeviceName must
                                ' come before DeviceID and an item's Name before its BaseReg.
                                ProcessXmlAttr(sNode, sAttrs, sAttrData)
                            Next
                        End If
                    Catch ex As Exception
                        ' An exception thrown by ProcessXmlAttr, such as CInt on a non-numeric
                        ' ModbusID, also ends the loop here.
                        bMoreData = False
                    End Try
                End If
            Catch ex As Exception
                bMoreData = False
            End Try
        Loop Until bMoreData = False

        ' Closing the StreamReader also closes the base stream the XmlTextReader reads from.
        fsReader.Close()
        fsReader.Dispose()

        'the file was read successfully only when the reader reached its end
        Return xtReader.EOF
    End Function
    ''' <summary>
    ''' Routes one attribute by the element it came from; element and attribute names are compared
    ''' case-insensitively, unlike the exact-case resets in ReadCfgFile.
    ''' </summary>
    Private Sub ProcessXmlAttr(ByVal Item As String, ByVal Name As String, ByVal Val As String)

        Dim uC As clsUnivController
        Dim uLp As clsUCLoop = Nothing
        Dim uItem As clsUCOPCItem = Nothing

        If UCase(Item) = "DEVITEM" Then

            'get the device specific information
            If UCase(Name) = "DEVICENAME" Then
                msDevName = Val
            ElseIf UCase(Name) = "DEVICEID" Then
                If IsNumeric(Val) Then
                    miDevID = CInt(Val)
                    ' A controller is created only if DeviceName was already seen; a repeated ID
                    ' keeps the first controller, and later attributes update it.
                    If Not moUControllers.ContainsKey(miDevID) And msDevName <> "" Then
                        'create a new universal controller
                        uC = New clsUnivController(msDevName, miDevID)
                        Call moUControllers.Add(miDevID, uC)
                    End If
                End If
            ElseIf UCase(Name) = "MODBUSID" Then
                ' Unlike DeviceID, no IsNumeric check precedes CInt, so a non-numeric value throws
                ' and ends ReadCfgFile with False; the same holds for TCPPort.
                miModbusID = CInt(Val)
                If moUControllers.ContainsKey(miDevID) Then
                    moUControllers(miDevID).ModbusID = miModbusID
                End If
            ElseIf UCase(Name) = "COMMPORT" Then
                msCommPort = Val
                If moUControllers.ContainsKey(miDevID) Then
                    moUControllers(miDevID).CommPort = msCommPort
                End If
            ElseIf UCase(Name) = "TCPPORT" Then
                miTCPPort = CInt(Val)
                If moUControllers.ContainsKey(miDevID) Then
                    moUControllers(miDevID).TCPPort = miTCPPort
                End If
            ElseIf UCase(Name) = "IPADDRESS" Then
                msIPAddr = Val
                If moUControllers.ContainsKey(miDevID) Then
                    moUControllers(miDevID).IPAddress = msIPAddr
                End If
            End If

        ElseIf UCase(Item) = "OPCLOOP" Then
            If UCase(Name) = "LOOPNAME" Then
                ' An empty LoopName leaves msLpName empty after the OPCLoop reset, so the
                ' following items find no loop and are skipped.
                If Val <> "" Then
                    msLpName = Val
                    If moUControllers.ContainsKey(miDevID) Then
                        moUControllers(miDevID).AddOPCLoop(msLpName)
                    End If
                End If
            End If

        ElseIf UCase(Item) = "OPCITEM" Then
            If UCase(Name) = "NAME" And moUControllers.ContainsKey(miDevID) Then
                uLp = moUControllers(miDevID).GetLoopByName(msLpName)
                If uLp IsNot Nothing Then
                    ' If the name already exists, AddUCItem keeps the old item and the following
                    ' attributes overwrite its settings.
                    msUCItem = Val
                    uLp.AddUCItem(Val)
                End If
            ElseIf (UCase(Name) = "BASEREG" Or UCase(Name) = "NUMREGS" Or _
                    UCase(Name) = "DATATYPE" Or UCase(Name) = "UPDATERATE" Or _
                    UCase(Name) = "WRITEABLE") And moUControllers.ContainsKey(miDevID) Then
                uLp = moUControllers(miDevID).GetLoopByName(msLpName)
                If uLp IsNot Nothing Then
                    uItem = uLp.GetUCItem(msUCItem)
                    If uItem IsNot Nothing Then
                        ' Non-numeric BaseReg, NumRegs or UpdateRate values are silently ignored,
                        ' leaving the item's defaults.
                        If UCase(Name) = "BASEREG" And IsNumeric(Val) Then
                            uItem.BaseRegister = CInt(Val)
                        ElseIf UCase(Name) = "NUMREGS" And IsNumeric(Val) Then
                            uItem.NumRegisters = CInt(Val)
                        ElseIf UCase(Name) = "DATATYPE" Then
                            uItem.DataType = Val
                        ElseIf UCase(Name) = "UPDATERATE" And IsNumeric(Val) Then
                            uItem.UpdateRate = CInt(Val)
                        ElseIf UCase(Name) = "WRITEABLE" Then
                            ' Any value other than TRUE in any case, e.g. "yes", sets Writeable to
                            ' False.
                            If UCase(Val) = "TRUE" Then
                                uItem.Writeable = True
                            Else
                                uItem.Writeable = False
                            End If
                        End If
                    End If

                End If
            End If

        End If

    End Sub

End Class
