' Reads and writes an XML device configuration file for a list of OpcDevice objects, using the
' path and mode set through FileName and Mode. ReadQuavovexXml walks the DEVICELIST section to
' find each device's section and its companion Loops section, and appends those devices and their
' loops to the caller's list. WriteQuavovexXmlFile writes a DEVICE_TABLE document made of a
' SYSCONFIG block, then the DEVICELIST, then sections for each device, with every value stored as
' an item element that has key and value attributes. The writer methods share a stack of procedure
' names so that logged errors name the module and the method that failed.
Option Explicit On


Imports System
Imports System.IO
Imports System.Xml
Imports System.Collections


Public Class ClassXml
#Region "Ini File variables"
    ''' <summary>
    ''' Index into a device's loop list whose SubItems entry gets the fixed PV/SP string; 3 is the
    ''' fourth loop, which is written under key 4.
    ''' </summary>
    Private Const TEMPERATURE As Integer = 3
    Private sFileName As String
    Private sMode As String 'EXCELLA/AFS
    Private sDataStr As String
#End Region

#Region "Excella Specific variables"
    ''' <summary>
    ''' Scratch holder for the loop being parsed; a fresh instance is created for each loop, so the
    ''' entries added to DevLoops are distinct objects.
    ''' </summary>
    Private dLoop As Loops
#End Region

#Region "AFS specific variables"
    Private AFSnt As Xml.NameTable
#End Region

    Private MODnt As Xml.NameTable
    Private MODnsmgr As XmlNamespaceManager

#Region "Procedure Stack variables"

    Private mModName As String
    Private mProcName As String = Nothing
    ''' <summary>
    ''' mProcName holds the running method's name for log messages; each writer method pushes the
    ''' caller's name on entry and pops it on every exit, so the caller's name is restored when it
    ''' returns.
    ''' </summary>
    Private sProcedures As New Stack(Of String)

#End Region

#Region "Module procedures"

#Region "QUAVOVEX Generic Settings XML Read/Write"

    ''' <summary>
    ''' Appends devices from the file to dList rather than replacing what is there. Keys
    ''' 1..maxdevices of DEVICELIST name the device sections, and entries reading "none" are
    ''' skipped. Each loop line is "name,RW,ScanTime,Command,ReadOnce[,Units]", the same order
    ''' WriteDevConfig writes. If the file does not exist, the method returns and leaves dList
    ''' unchanged.
    ''' </summary>
    Public Sub ReadQuavovexXml(ByRef dList As List(Of OpcDevice))

        Dim i, j, n As Integer
        Dim Ndevices, NLoops As Integer
        Dim Section As String
        Dim IniReader As INIXMLReader.INIReader
        Dim lText As String
        Dim sTmpDev As OpcDevice

        'Init the variables
        Ndevices = 0 : NLoops = 0 : sTmpDev = Nothing

        If File.Exists(sFileName) Then
            'If not then corrupt file
            IniReader = New INIXMLReader.INIReader(sFileName)
        Else
            Exit Sub
        End If

        ' i is the index of the device just added, so starting before the first new entry makes
        ' the first increment land on it.
        i = dList.Count - 1

        ' Any failure below, such as a non-numeric count or a missing loop field, ends reading at
        ' that point; devices already appended stay in dList, and the last one may have only part
        ' of its fields or loops.
        Try

            Section = IniReader.GetXMLSection("DEVICELIST", "maxdevices")
            Ndevices = CInt(Section)
            For n = 0 To Ndevices - 1
                lText = IniReader.GetXMLSection("DEVICELIST", (n + 1).ToString)
                If lText <> "none" Then
                    sTmpDev = New OpcDevice(lText)
                    dList.Add(Item:=sTmpDev)
                    'i has to be zero based.
                    i += 1
                    dList(i).mName = IniReader.GetXMLSection(lText, "name")
                    dList(i).mID = IniReader.GetXMLSection(lText, "id")
                    dList(i).mPort = IniReader.GetXMLSection(lText, "port")
                    dList(i).mBaudRate = IniReader.GetXMLSection(lText, "baud")
                    dList(i).mIPAddr = IniReader.GetXMLSection(lText, "ipaddr")
                    Try
                        ' A missing or unparsable echo value falls back to False instead of
                        ' abandoning the device.
                        dList(i).mEcho = Convert.ToBoolean(IniReader.GetXMLSection(lText, "echo"))
                    Catch ex As Exception
                        dList(i).mEcho = False
                    End Try

                    NLoops = CInt(IniReader.GetXMLSection(lText, "loopsperdevice"))
                    ' Protocol comes from the current Mode, not from the file.
                    dList(i).mProtocol = Me.sMode

                    If NLoops > 0 Then
                        For j = 1 To NLoops ' Need to populate the loops in the devices
                            dLoop = New Loops
                            dLoop.Name = IniReader.GetXMLSection(lText & "Loops", j.ToString)
                            Dim sLine() As String
                            ' Example: "Temp,1,500,8,False,C" gives Name Temp, RW 1, ScanTime 500,
                            ' Command 8, ReadOnce False and Units C with UnitFlag True; with only
                            ' five fields, UnitFlag is False. A line with fewer than five fields
                            ' throws and ends the whole read through the outer Catch.
                            sLine = dLoop.Name.Split(CChar(","))
                            dLoop.Name = sLine(0)
                            dLoop.RW = CInt(sLine(1))
                            dLoop.ScanTime = CInt(sLine(2))
                            dLoop.Command = CInt(sLine(3))
                            dLoop.ReadOnce = Convert.ToBoolean(sLine(4))
                            If sLine.Length > 5 Then
                                dLoop.Units = sLine(5)
                                dLoop.UnitFlag = True
                            Else
                                dLoop.Units = ""
                                dLoop.UnitFlag = False
                            End If
                            dList(i).DevLoops.Add(dLoop)
                        Next
                    End If
                End If
            Next

        Catch tEx As Exception

        End Try

    End Sub
#End Region '"QUAVOVEX Generic Settings XML Read/Write"

#Region "AFS XML read/write"

    ''' <summary>
    ''' Order matters here: WriteDevList renames each kept device to Dev1, Dev2 and so on before
    ''' WriteDevConfig uses mDevName as its section names, so the list entries and the sections
    ''' agree. Errors during writing are logged, and the writer is closed either way.
    ''' </summary>
    Public Sub WriteQuavovexXmlFile(ByRef dList As List(Of OpcDevice))

        sProcedures.Push(mProcName)
        mProcName = System.Reflection.MethodBase.GetCurrentMethod.Name

        Dim strExeFile As String
        Dim iPos As Integer
        Dim iPos1 As Object

        Dim writer As XmlTextWriter
        If Not File.Exists(FileName) Then
            'File does not exist so create it.
            strExeFile = ""
            ' Finds the last backslash so the directory part can be created first; for
            ' "C:\cfg\dev.xml", InStr returns 3, then 7, then 0, so iPos1 is 7 and strExeFile is
            ' "C:\cfg\".
            iPos = InStr(sFileName, "\")
            iPos1 = 1
            While (iPos > 0)
                iPos1 = iPos
                iPos = InStr(iPos1 + 1, sFileName, "\")
            End While
            strExeFile = Left(sFileName, CInt(iPos1))
            Directory.CreateDirectory(strExeFile)
        End If

        Try
            ' Create an XmlTextWriter using a FileStream.
            writer = New XmlTextWriter(sFileName, System.Text.Encoding.UTF8)
        Catch Ex As Exception
            MsgBox(Ex.ToString)
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, _
                                    QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.All, _
                                    mModName & "." & mProcName & ":" & Ex.Message)
            ' The stack is popped on this early exit as well; otherwise mProcName would keep this
            ' method's name.
            mProcName = sProcedures.Pop
            Exit Sub
        End Try

        ' Write indented xml to make it easy to read.
        writer.Formatting = Formatting.Indented
        Try
            'First Open Overall
            writer.WriteStartDocument()
            writer.WriteStartElement("DEVICE_TABLE")

            'Now write out SysConfig QUAVOVEX specific
            WriteSysCfg(writer)

            'Now write out Devicelist
            WriteDevList(writer, dList)

            'Now add the Device configurations
            For i As Integer = 0 To dList.Count - 1
                ' Devices still named "none" after WriteDevList get no sections.
                If dList(i).mDevName <> "none" Then
                    WriteDevConfig(writer, dList(i))
                End If
            Next
            'Then close down overall sections and end
            writer.WriteEndElement()
            writer.WriteEndDocument()
        Catch Ex As Exception
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, _
                                    QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.All, _
                                    mModName & "." & mProcName & ":" & Ex.Message)
        End Try
        writer.Close()

        mProcName = sProcedures.Pop

    End Sub ' WriteQuavovexXmlFile
    Private Sub WriteSysCfg(ByVal writer As XmlTextWriter)
        sProcedures.Push(mProcName)
        mProcName = System.Reflection.MethodBase.GetCurrentMethod.Name

        Try
            'Write out the system configuration section.
            writer.WriteStartElement("SYSCONFIG")
            writer.WriteComment("Wizard generated configuration file.")
            ' Now is turned into text by the implicit conversion to the String parameter, so its
            ' format depends on the current culture.
            Me.AddXMLItem(writer, "date", Now)
            Me.AddXMLItem(writer, "version", My.Application.Info.Version.ToString)
            writer.WriteComment("debug logger option settings")
            writer.WriteComment("NONE=0,CRITICAL=1,ERR=2,WARNING=4,INFO=8,DEBUG=16,OTHER=32,ALL=255")
            ' By the mapping in the comment above, 2 selects ERR logging.
            Me.AddXMLItem(writer, "logoption", "2")
            writer.WriteEndElement()

        Catch Ex As Exception
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, _
                                    QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.All, _
                                    mModName & "." & mProcName & ":" & Ex.Message)
        End Try
        mProcName = sProcedures.Pop()
    End Sub 'WriteSysCfg
    ''' <summary>
    ''' Writes one item element with key and value attributes; every setting in the file takes this
    ''' shape.
    ''' </summary>
    Private Sub AddXMLItem(ByVal writer As XmlTextWriter, ByVal key As String, ByVal value As String)
        sProcedures.Push(mProcName)
        mProcName = System.Reflection.MethodBase.GetCurrentMethod.Name

        Try
            writer.WriteStartElement("item")
            writer.WriteAttributeString("key", key)
            writer.WriteAttributeString("value", value)
            writer.WriteEndElement()
        Catch Ex As Exception
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, _
                                    QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.All, _
                                    mModName & "." & mProcName & ":" & Ex.Message)
        End Try
        mProcName = sProcedures.Pop()
    End Sub 'AddXMLItem 

    ''' <summary>
    ''' Writes three sibling sections for each device, named mDevName, mDevName &amp; "Loops" and
    ''' mDevName &amp; "SubItems"; the first two are the names ReadQuavovexXml looks up. Baud is
    ''' always written as 9600 whatever mBaudRate holds, and ipaddr is written only when it is
    ''' non-empty.
    ''' </summary>
    Private Sub WriteDevConfig(ByVal writer As XmlTextWriter, ByVal Device As OpcDevice)

        sProcedures.Push(mProcName)
        mProcName = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim i, j, num As Integer
        Dim lp As String
        Try

            'Write out the configuration for the current device.
            writer.WriteStartElement(Device.mDevName)
            writer.WriteComment("Device definition")
            AddXMLItem(writer, "name", Device.mName)
            AddXMLItem(writer, "id", Device.mID)
            AddXMLItem(writer, "port", Device.mPort)
            ' A controller on TCP has no port but an IP address.
            If Device.mIPAddr <> "" Then AddXMLItem(writer, "ipaddr", Device.mIPAddr)
            ' Changed so that the baudrat for all devices is fixed
            AddXMLItem(writer, "baud", "9600")
            AddXMLItem(writer, "echo", CStr(Device.mEcho))
            AddXMLItem(writer, "loopsperdevice", CStr(Device.DevLoops.Count))
            writer.WriteEndElement()


            writer.WriteStartElement(Device.mDevName & "Loops")
            writer.WriteComment("Names of available loops")
            writer.WriteComment("Value = Loop name,R/W,Scan time,Index (0=submenu)")
            ' Loop keys count only loops not named "none", so the keys stay contiguous: loops A,
            ' none, B are written as 1=A and 2=B.
            num = 1
            For j = 0 To Device.DevLoops.Count - 1
                If Device.DevLoops(j).Name <> "none" Then
                    If (Device.mID < 10) Then
                        lp = "0" & CStr(Device.mID)
                    Else
                        lp = CStr(Device.mID)
                    End If
                    If Device.DevLoops(j).UnitFlag Then
                        ' CStr of ReadOnce yields True or False, which Convert.ToBoolean reads
                        ' back on load.
                        AddXMLItem(writer, CStr(num), Device.DevLoops(j).Name & "," & CStr(Device.DevLoops(j).RW) & "," & CStr(Device.DevLoops(j).ScanTime) & "," & CStr(Device.DevLoops(j).Command) & "," & CStr(Device.DevLoops(j).ReadOnce) & "," & Device.DevLoops(j).Units)
                    Else
                        AddXMLItem(writer, CStr(num), Device.DevLoops(j).Name & "," & CStr(Device.DevLoops(j).RW) & "," & CStr(Device.DevLoops(j).ScanTime) & "," & CStr(Device.DevLoops(j).Command) & "," & CStr(Device.DevLoops(j).ReadOnce))
                    End If
                    num += 1
                End If
            Next
            writer.WriteEndElement()
            writer.WriteStartElement(Device.mDevName & "SubItems")
            writer.WriteComment("Loop sub items")
            ' Unlike the Loops section, SubItems keys use the raw list index plus one, so in the
            ' A, none, B example they are 1 and 3.
            For j = 0 To Device.DevLoops.Count - 1
                If Device.DevLoops(j).Name <> "none" Then
                    If j = TEMPERATURE Then
                        AddXMLItem(writer, CStr(j + 1), "PV,1,2,8,SP,3,3,9")
                    Else
                        AddXMLItem(writer, CStr(j + 1), "")
                    End If
                End If
            Next
            writer.WriteEndElement()

        Catch Ex As Exception
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, _
                                    QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.All, _
                                    mModName & "." & mProcName & ":" & Ex.Message)
        End Try
        mProcName = sProcedures.Pop()
    End Sub 'WriteDevConfig

    ''' <summary>
    ''' Renames each device not named "none" to Dev1, Dev2 and so on in list order, changing the
    ''' OpcDevice objects themselves, and lists those names under keys 1..n. maxD is 60 when Mode is
    ''' ALL and 30 otherwise.
    ''' </summary>
    Private Sub WriteDevList(ByVal writer As XmlTextWriter, ByRef dList As List(Of OpcDevice))
        Dim nDevices As Integer = 0
        sProcedures.Push(mProcName)
        mProcName = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim maxD As Integer
        If (sMode = "ALL") Then
            maxD = 60
        Else
            maxD = 30
        End If

        Try
            writer.WriteStartElement("DEVICELIST")

            writer.WriteComment("Contains current defined devices")
            writer.WriteComment("Assign name of device configuration data, none if not defined")

            Dim i As Integer
            For i = 0 To dList.Count - 1
                If dList(i).mDevName <> "none" Then 'Done this way incase need to ref the device name info
                    dList(i).mDevName = "Dev" & dList(i).mDevName
                    nDevices += 1
                    dList(i).mDevName = "Dev" & nDevices.ToString()
                    AddXMLItem(writer, CStr(nDevices), dList(i).mDevName)
                End If
            Next
            ' Pads up to key maxD (30, or 60 in mode ALL) with "none" so every key the reader asks
            ' for exists. For example, with 4 devices, keys 5..30 are "none".
            If nDevices < maxD Then
                For i = nDevices To maxD - 1
                    AddXMLItem(writer, CStr(i + 1), "none")
                Next
            End If

            writer.WriteComment("Serial communicaion receive timeout")
            AddXMLItem(writer, "comtimeout", "1000")
            writer.WriteComment("Maximum number of devices")
            ' maxdevices is always maxD, even when more devices than that were listed; for
            ' example, 35 devices in a non-ALL mode write keys 1..35 but maxdevices 30, so a later
            ' read stops at key 30.
            AddXMLItem(writer, "maxdevices", CStr(maxD))
            writer.WriteEndElement()
        Catch Ex As Exception
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.LogError, _
                                    QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.All, _
                                    mModName & "." & mProcName & ":" & Ex.Message)
        End Try
        mProcName = sProcedures.Pop()
    End Sub 'WriteDevList

#End Region

#Region "Generic Configuration Read/Write"
#End Region


#End Region

#Region "Properties"

    'Get and set the mode to write the XML for either the AFS of the Excella Instruments
    Public Property FileName() As String
        Get
            FileName = sFileName
        End Get
        Set(ByVal Value As String)
            sFileName = Value
        End Set
    End Property

    Public Property Mode() As String
        Get
            Mode = sMode
        End Get
        Set(ByVal Value As String)
            sMode = Value
        End Set
    End Property

    Public ReadOnly Property DataString() As String
        Get
            DataString = sDataStr
        End Get
    End Property

#End Region

#Region "Construction and destruction"
    ''' <summary>
    ''' Records the class name once for the module part of log messages; mProcName starts out as the
    ''' constructor's name.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        mModName = System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name
        mProcName = System.Reflection.MethodBase.GetCurrentMethod.Name

    End Sub
#End Region

End Class
