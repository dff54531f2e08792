' Reads an XML configuration file and builds a dictionary of controller objects keyed by device
' ID, each holding named loops that hold named register items. ReadCfgFile walks the document node
' by node and passes every attribute, with the name of the latest start element, to
' ProcessXmlAttr. That method keeps the current device ID, loop name and item name in fields
' between calls. Each attribute therefore lands on the controller, loop or item named by
' attributes read before it, so document order decides where data goes. Callers construct with a
' file path, call ReadCfgFile, then fetch results through GetUController or UControllers.
Imports System.Xml
Imports System.IO

'
'
' *****************************************************************************
Public Class clsCfgRdr
    ''' <summary>
    ''' Path given to the constructor; ReadCfgFile returns False at once when it is empty or names
    ''' no existing file.
    ''' </summary>
    Private msUCCfgFile As String = ""
    ''' <summary>
    ''' Controllers found in the file, keyed by their DEVICEID value; ReadCfgFile only adds to this
    ''' and never clears it, so a second read merges into the first.
    ''' </summary>
    Private moUControllers As Dictionary(Of Integer, clsUnivController)
    '
    ' Variables for reading XML file
    '
    Private miDevID As Integer = -1
    ''' <summary>
    ''' Name from the latest DEVICENAME attribute; it is cleared only at a DEVICE_CONFIG start, so
    ''' DEVICENAME must come before DEVICEID in the same block for a controller to be created.
    ''' </summary>
    Private msDevName As String = ""
    ''' <summary>
    ''' Latest LOOPNAME, used to find the loop that later OPCItem attributes belong to; cleared at
    ''' each OPCLoop start.
    ''' </summary>
    Private msLpName As String = ""
    ''' <summary>
    ''' Latest item NAME, used to find the item that BASEREG and the other item attributes update;
    ''' cleared at each OPCItem start, so those attributes must follow NAME in the same element.
    ''' </summary>
    Private msUCItem As String = ""
    Private miTCPPort As Integer = -1
    Private msIPAddr As String = ""
    ''' <summary>
    ''' Starts at 1 and is never reset, so it only mirrors the last MODBUSID read; a controller
    ''' without that attribute keeps its own default.
    ''' </summary>
    Private miModbusID As Integer = 1
    '
    '
    ' *****************************************************************************
    Public Sub New(ByVal CfgFile As String)
        msUCCfgFile = CfgFile
        moUControllers = New Dictionary(Of Integer, clsUnivController)
        ' Fills the shared name tables in UCDefines that clsUnivController's ControlModes,
        ' LoopNames and Units lookups index into.
        InitStrings()
    End Sub
    '
    '
    ' *****************************************************************************
    Public ReadOnly Property UCCfgFile() As String
        Get
            Return msUCCfgFile
        End Get
    End Property
    '
    '
    ' *****************************************************************************
    Public Function GetUController(ByVal DevID As Integer) As clsUnivController
        ' Returns Nothing for an ID not read from the file, so callers must test the result.
        If moUControllers.ContainsKey(DevID) Then
            Return moUControllers(DevID)
        Else
            Return Nothing
        End If
    End Function
    '
    ' *****************************************************************************
    Public ReadOnly Property UControllers() As Dictionary(Of Integer, clsUnivController)
        Get
            ' Returns the field itself, so changes made through it by callers affect later
            ' lookups.
            Return moUControllers
        End Get
    End Property
    '
    '
    ' *****************************************************************************
    Public Function ReadCfgFile() As Boolean
        Dim bOK As Boolean = False
        Dim bMoreData As Boolean = False
        Dim sItemName As String = ""
        Dim sAttrName As String
        Dim sAttrVal As String
        '
        ' Variables for parsing XML file
        '
        Dim oRdr As StreamReader
        Dim oXmlRdr As XmlTextReader
        Dim i As Integer
        '
        ' ****************************************************************************
        ' Open the configuration file
        '
        If msUCCfgFile = "" Then Return False
        If Not File.Exists(msUCCfgFile) Then Return False
        oRdr = New StreamReader(msUCCfgFile)
        '
        ' Create XML reader
        '
        oXmlRdr = New XmlTextReader(oRdr.BaseStream)
        ' With no resolver the reader does not fetch external DTDs or entities that the document
        ' refers to.
        oXmlRdr.XmlResolver = Nothing
        '
        ' ****************************************************************************
        ' Now process the XML document.
        '
        Do
            Try
                ' A read failure, such as malformed XML, ends the loop with EOF still False, so
                ' the method reports failure.
                bMoreData = oXmlRdr.Read()
            Catch ex As Exception
                bMoreData = False
            End Try
            '
            ' ****************************************************************************
            ' Check for success
            '
            If bMoreData Then
                ' Any exception while reading or handling a node ends the loop. This includes
                ' malformed XML and a non-numeric MODBUSID or TCPPORT, which CInt cannot convert.
                ' Controllers parsed before that point stay in the dictionary, and ReadCfgFile
                ' returns False.
                Try
                    '
                    ' ***********************************************************************
                    ' Check to see if the control has just read the start of a UC loop definition
                    '
                    If oXmlRdr.IsStartElement Then
                        ' IsStartElement first moves past comments, whitespace and similar
                        ' non-content nodes; the name kept here is then used for every attribute
                        ' read until the next start element.
                        sItemName = oXmlRdr.LocalName
                        ' Block starts clear the state that ties later attributes to a parent;
                        ' after a DEVICE_CONFIG start the ID is -1, so loops seen before the next
                        ' DEVICEID match no controller.
                        If sItemName = "DEVICE_CONFIG" Then
                            ' ***********************************************************************
                            ' Reset control variables
                            '
                            miDevID = -1
                            msDevName = ""
                        ElseIf sItemName = "OPCLoop" Then
                            msLpName = ""
                        ElseIf sItemName = "OPCItem" Then
                            msUCItem = ""
                        End If
                    End If
                    '
                    ' Process OPC item attributes
                    '
                    If oXmlRdr.HasAttributes Then
                        ' ***********************************************************************
                        ' There are attributes for the start of the loop element. Process each one.
                        '
                        For i = 0 To oXmlRdr.AttributeCount - 1
                            ' MoveToAttribute leaves the reader on an attribute; the next Read
                            ' still moves on to the node after the element.
                            oXmlRdr.MoveToAttribute(i)
                            sAttrName = oXmlRdr.Name
                            sAttrVal = oXmlRdr.Value
                            '
                            ' Add to details based on name and type
                            '
                            ProcessXmlAttr(sItemName, sAttrName, sAttrVal)
                        Next
                    End If
                Catch ex As Exception
                    ' ***********************************************************************
                    ' Bad document passed. We can ignore it.
                    '
                    bMoreData = False
                End Try
            End If
            '
            ' ****************************************************************************
            ' Retrieve the next file element
            '
        Loop While bMoreData
        ' The file was read whole only when the reader reached its end.
        bOK = oXmlRdr.EOF
        ' Closing the StreamReader also closes the stream the XML reader was built on.
        oRdr.Close()

        '
        ' ****************************************************************************
        '
        Return bOK
    End Function
    '
    '
    ' *****************************************************************************
    Private Sub ProcessXmlAttr(ByVal Item As String, ByVal Name As String, ByVal Val As String)
        Dim oLoop As clsUCLoop = Nothing
        Dim oItem As clsUCOPCItem = Nothing
        Dim oUC As clsUnivController

        ' Element and attribute names are matched without regard to case. Example: DEVITEM with
        ' DeviceName='R1', DeviceID='3', TCPPort='502' stores R1, then creates controller 3 named
        ' R1, then sets its port to 502.
        If UCase(Item) = "DEVITEM" Then
            '
            ' Parse device item attributes
            '
            If UCase(Name) = "DEVICENAME" Then
                msDevName = Val
            ElseIf UCase(Name) = "DEVICEID" Then
                ' A non-numeric DEVICEID keeps the previous ID (-1 after a DEVICE_CONFIG start),
                ' so following attributes go to whatever controller that ID names.
                If IsNumeric(Val) Then
                    miDevID = CInt(Val)
                    ' A repeated ID creates nothing, and the later port, address and Modbus ID
                    ' overwrite those of the controller already stored. An empty name also creates
                    ' nothing, so later attributes for this ID are dropped.
                    If Not moUControllers.ContainsKey(miDevID) And msDevName <> "" Then
                        oUC = New clsUnivController(msDevName, miDevID)
                        moUControllers.Add(miDevID, oUC)
                    End If
                End If
            ElseIf UCase(Name) = "MODBUSID" Then
                ' Applies only once DEVICEID has created or matched a controller, so attribute
                ' order within DEVITEM matters.
                miModbusID = CInt(val)
                If moUControllers.ContainsKey(miDevID) Then
                    moUControllers(miDevID).ModbusID = miModbusID
                End If
            ElseIf UCase(Name) = "TCPPORT" Then
                miTCPPort = CInt(Val)
                If moUControllers.ContainsKey(miDevID) Then
                    moUControllers(miDevID).TCPPort = miTCPPort
                End If
            ElseIf UCase(Name) = "IPADDR" Then
                msIPAddr = Val
                If moUControllers.ContainsKey(miDevID) Then
                    moUControllers(miDevID).IPAddress = msIPAddr
                End If
            End If
        ElseIf UCase(Item) = "OPCLOOP" Then
            '
            ' Parse loop definition
            '
            If UCase(Name) = "LOOPNAME" Then
                ' An empty name leaves msLpName as cleared at the OPCLoop start, so the loop's
                ' items find no loop and are dropped.
                If Val <> "" Then
                    msLpName = val
                    If moUControllers.ContainsKey(miDevID) Then
                        ' Loops attach to the controller from the most recent DEVICEID; a repeated
                        ' loop name reuses the existing loop.
                        moUControllers(miDevID).AddOPCLoop(msLpName)
                    End If
                End If
            End If
        ElseIf UCase(Item) = "OPCITEM" Then
            '
            ' Parse items within the OPC loop
            '
            If UCase(Name) = "NAME" And moUControllers.ContainsKey(miDevID) Then
                ' NAME adds the item only when the current loop exists; otherwise msUCItem stays
                ' empty and the item's other attributes find nothing.
                oLoop = moUControllers(miDevID).GetLoopByName(msLpName)
                If Not oLoop Is Nothing Then
                    msUCItem = Val
                    oLoop.AddUCItem(Val)
                End If
            ElseIf (UCase(Name) = "BASEREG" Or UCase(Name) = "NUMREGS" Or UCase(Name) = "DATATYPE" Or _
                    UCase(Name) = "UPDATERATE" Or UCase(Name) = "WRITEABLE") And moUControllers.ContainsKey(miDevID) Then
                ' These attributes update the item named by the last NAME; non-numeric BASEREG,
                ' NUMREGS or UPDATERATE values are skipped and leave the item's defaults of -1, 0
                ' and -1.
                oLoop = moUControllers(miDevID).GetLoopByName(msLpName)
                If Not oLoop Is Nothing Then
                    oItem = oLoop.GetUCItem(msUCItem)
                    If Not oItem Is Nothing Then
                        If UCase(Name) = "BASEREG" And IsNumeric(Val) Then
                            oItem.BaseRegister = CInt(Val)
                        ElseIf UCase(Name) = "NUMREGS" And IsNumeric(Val) Then
                            oItem.NumRegisters = CInt(Val)
                        ElseIf UCase(Name) = "DATATYPE" Then
                            oItem.DataType = Val
                        ElseIf UCase(Name) = "UPDATERATE" And IsNumeric(Val) Then
                            oItem.UpdateRate = CInt(Val)
                        ElseIf UCase(Name) = "WRITEABLE" Then
                            ' Only a case-insensitive 'true' gives True; any other text, such as
                            ' 'yes' or '1', gives False.
                            If UCase(Val) = "TRUE" Then
                                oItem.Writeable = True
                            Else
                                oItem.Writeable = False
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
End Class
