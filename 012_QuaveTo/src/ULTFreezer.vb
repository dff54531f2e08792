' Polls serial-connected controllers through two U360 port objects and publishes their readings as
' server items through the inherited AddItem and SetItemValue. Start calls GetDevice to read
' devices and their loops from the XML configuration into the shared Devices list. It then calls
' BuidTags to give each loop, sub-item and units value an item number, opens the channel 1 port
' and starts a one-second timer. Each tick counts down the period of every active loop and calls
' RefreshTags, which queues the due loops and reads them in order through RefreshTagItem. Writes
' queued by WriteNewItem in SPUpdate are sent by UpdateSetpoints between those reads. The
' TagUpdate slots of each loop hold the timing state that all of these methods share.
Imports SybetraComm
Imports INIXMLReader
Imports System.IO
Imports NbsEventLogger
Imports System.Reflection

''' <summary>
''' The ProgId attribute sets the name under which COM clients create this class.
''' </summary>
<Runtime.InteropServices.ProgId("Quavovex.ULTFreezer.1")>
Public Class ULTFreezer
    Inherits GenericServer

    Public Structure LOOPSTRUCT
        ''' <summary>
        ''' One array of loop definitions per device slot; DeviceLoops holds these.
        ''' </summary>
        Dim Loops() As LOOPDEF
    End Structure

    Private Const OK = 0
    Private Const FAILED = 1
    ''' <summary>
    ''' ACTIVE loops are counted down by the timer and INACTIVE ones are not. GetDevice makes a loop
    ''' ACTIVE only when its configured period is above zero, and it makes every sub-item ACTIVE.
    ''' </summary>
    Private Const ACTIVE = 2
    Private Const INACTIVE = 3
    Private Const MAXCOMFAIL = 5
    ''' <summary>
    ''' Positions in each loop's TagUpdate array. TEMPREFRESHTIMER keeps the configured period in
    ''' timer ticks and SCANTIME the period now in force. REFRESHTIME is the countdown to the next
    ''' read. TAGREFRESH is -1 while the loop is due, TAGERROR is -1 from a failed read until the
    ''' countdown restarts, and TAGREFDONE is -1 once a read has been handled.
    ''' </summary>
    Private Const SCANTIME = 0
    Private Const REFRESHTIME = 1
    Private Const TAGREFRESH = 2
    Private Const TEMPREFRESHTIMER = 3
    Private Const TAGERROR = 4
    Private Const TAGREFDONE = 5
    ''' <summary>
    ''' Seeds TempSensErrTry of each device as GetDevice builds it.
    ''' </summary>
    Private Const MAXBADREADINGS = 3
    ''' <summary>
    ''' Channel numbers are the 1-based positions of port names in ComPortName. Channel 1 talks
    ''' through mChannel1 and channel 2 through mChannel2.
    ''' </summary>
    Private Const CHANNEL1 = 1
    Private Const CHANNEL2 = 2

    ''' <summary>
    ''' Shared by all instances and filled by GetDevice in configuration order. Its index is the
    ''' device number stored in DevHandle and in queued reads.
    ''' </summary>
    Private Shared Devices As New List(Of DEVICEDEF)
    ''' <summary>
    ''' Set while RefreshTags handles a queued read or a batch of writes, and cleared afterwards or
    ''' by its exception handlers.
    ''' </summary>
    Private Shared busy As Boolean = False
    ''' <summary>
    ''' Highest device index: the configured maxdevices minus one, so a setting of 2 gives indexes 0
    ''' and 1 and DEVICELIST keys "1" and "2".
    ''' </summary>
    Private Shared mMaxDevices As Integer = 1
    ''' <summary>
    ''' Replaced by the comtimeout setting. GetDevice applies it to channel 1, and BuidTags applies
    ''' it to channel 2 when that port is created.
    ''' </summary>
    Private mReadTimeout As Integer = 500
    ''' <summary>
    ''' Item cache indexed by item number, the same number BuidTags passes to AddItem.
    ''' RefreshTagItem stores each good reading here.
    ''' </summary>
    Private Shared Items() As ItemDef
    ''' <summary>
    ''' Starts with two entries. GetDevice resizes it to mMaxDevices + 1 entries when mMaxDevices is
    ''' above zero.
    ''' </summary>
    Private DeviceLoops(1) As LOOPSTRUCT
    ''' <summary>
    ''' BuidTags appends one entry for each Items slot, in the same order, so DevHandle.Item(n)
    ''' describes item n. Each entry holds the item's device, its position in that device's loop
    ''' list (Devloop), its channel and its ID.
    ''' </summary>
    Private DevHandle As New List(Of DEVICEHANDLE)
    Private mLogOption As Integer
    ''' <summary>
    ''' Elapsed fires on a timer thread. UpdateTimerElapsed turns the timer off while a read pass
    ''' runs, so the next tick comes one interval after the pass ends.
    ''' </summary>
    Private WithEvents UpdateTimer As New System.Timers.Timer
    ''' <summary>
    ''' Distinct port names in order of first use. It is a VB Collection, so its indexes start at 1
    ''' and double as channel numbers.
    ''' </summary>
    Private ComPortName As New Collection
    ''' <summary>
    ''' Pending writes, shared by all instances. WriteNewItem appends to it and RefreshTags takes
    ''' entries from the front.
    ''' </summary>
    Private Shared SPUpdate As New List(Of WRITEDATA)
    ''' <summary>
    ''' GetDevice appends this to the entry assembly's folder to form the configuration path.
    ''' </summary>
    Private sConfigFile As String = "\\FreezerOPC.xml"
    Private Shared mChannel1 As U360
    ''' <summary>
    ''' Stays Nothing unless BuidTags finds a second port name.
    ''' </summary>
    Private Shared mChannel2 As U360
    ''' <summary>
    ''' Created in New and started by Start; it runs a single RefreshTags pass.
    ''' </summary>
    Private Shared Channel1thread As Threading.Thread
    ''' <summary>
    ''' Queue of due reads, and also the object RefreshTags locks on, so building and draining the
    ''' queue happen under one lock.
    ''' </summary>
    Private Shared UpdateTags As New List(Of RefreshTagItem)

    ''' <summary>
    ''' Only the channel 1 port object is made here; Start gives it its port settings after
    ''' GetDevice has read them. A failure is logged, and the statements after it in the Try are not
    ''' run.
    ''' </summary>
    Public Sub New()
        ' initialize comm port objects
        CreateLogDir()
        ' Everything is logged until GetDevice replaces this level with the logoption setting.
        Logger.FilterLevel = NbsEventLogger.NBSEventLogger.LogType.ALL
        Try
            Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.NOTIFY, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "Nbs Freezer Opc object created.")
            mChannel1 = New U360(Logger)
            ' The timer is wired here but not started; Start enables it.
            AddHandler UpdateTimer.Elapsed, AddressOf UpdateTimerElapsed
            UpdateTimer.Interval = 1000
            ' The thread is only created here; Start launches it once the port is open.
            Channel1thread = New Threading.Thread(AddressOf Channel1Update)

        Catch ex As Exception
            Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "Nbs Freezer Opc.New: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns GetDevice's result, 0 when the configuration was read without error. Tags are built
    ''' only on 0, but the port is opened and polling starts whenever at least one device was read.
    ''' </summary>
    Public Function Start() As Integer
        ' start freezer communication
        Dim i As Integer = GetDevice()
        If i = 0 Then BuidTags()
        ' With no device read there is no port to open.
        If Devices.Count = 0 Then Return i

        ' The first device added to Devices also added the first name to ComPortName, so its port
        ' is the channel 1 port. Its baud rate applies to every unit on that port.
        mChannel1.PortName = Devices.Item(0).portname
        mChannel1.BaudRate = Devices.Item(0).baudrate
        mChannel1.ReadTimeout = mReadTimeout
        mChannel1.Dtr = True
        mChannel1.SetupPort()
        mChannel1.Open()
        ' The timer is enabled before the thread starts, so the two can both reach RefreshTags,
        ' where its lock orders them.
        UpdateTimer.Enabled = True
        ' The thread runs one RefreshTags pass alongside the timer. RefreshTags lets one of
        ' them at a time queue and drain.
        Channel1thread.Start()
        Return i
    End Function

    ''' <summary>
    ''' Closes whichever port objects exist, drops them and stops the timer. The device list, item
    ''' handles and thread are left as they are.
    ''' </summary>
    Public Sub Close()
        ' close freezer communication

        If mChannel1 IsNot Nothing Then mChannel1.Close()
        If mChannel2 IsNot Nothing Then mChannel2.Close()
        mChannel1 = Nothing
        mChannel2 = Nothing
        UpdateTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' All units on a channel share one port object, so DevAddress and Echo are set before each
    ''' Mode access to aim it at that unit.
    ''' </summary>
    Private Function SetToRemote() As Boolean
        ' set all devices to remote mode
        Dim i As Integer
        Dim port As U360

        For i = 0 To Devices.Count - 1
            ' Each unit is reached on the port of its channel.
            port = If(Devices.Item(i).channel = CHANNEL2, mChannel2, mChannel1)
            port.DevAddress = Devices.Item(i).ID
            port.Echo = Devices.Item(i).echo
            ' The current mode of each unit is saved so that RestoreLocalRemote can write it
            ' back.
            Devices.Item(i).LocalRemote = port.Mode

            port.Mode = 1
        Next i
    End Function

    ''' <summary>
    ''' Uses the LocalRemote values that SetToRemote saved, with the same device order and the same
    ''' choice of port.
    ''' </summary>
    Function RestoreLocalRemote() As Boolean
        ' restore local/remote mode
        Dim i As Integer
        Dim port As U360

        For i = 0 To Devices.Count - 1
            port = If(Devices.Item(i).channel = CHANNEL2, mChannel2, mChannel1)
            port.DevAddress = Devices.Item(i).ID
            port.Echo = Devices.Item(i).echo
            ' Writes back the mode saved by SetToRemote, one unit at a time, on its port.
            port.Mode = Devices.Item(i).LocalRemote
        Next
    End Function

    ''' <summary>
    ''' Reads the configuration file that sits beside the entry assembly and appends one DEVICEDEF
    ''' per listed device to Devices; nothing already in Devices or ComPortName is cleared. It
    ''' returns 0 on success. It returns nonzero when the file is missing, a required value is empty
    ''' or more than two ports are named, each case with a message box. An exception while reading
    ''' is only logged, so the result can still be 0 with the devices added before it.
    ''' </summary>
    Public Function GetDevice() As Integer
        ' read the device configuration from the FreezerOPC.xml file -
        ' build a collection of device data objects
        Dim XMLFILE As String = System.Environment.CurrentDirectory + sConfigFile
        Dim iListError As Integer = 0
        Dim tmp As Integer
        Dim i As Integer
        Dim j As Integer
        Dim sSection As String
        Dim sReply As String
        Dim sExists As Boolean
        Dim D As INIREADER
        Dim ob As DEVICEDEF
        Dim sTmp As String
        Dim argreg As System.Text.RegularExpressions.Regex
        Dim sSubItems As String
        Dim args() As String
        Dim ismadeup As Boolean
        Dim cntr As Integer
        Dim argadd As LOOPDEF
        Dim sublistcursor As Integer
        Dim subsublistcursor As Integer
        Dim subCMDs As Integer
        Dim subitem As Integer
        Dim subitemadd As LOOPDEF
        Dim comport As String
        Dim loopsadded As Integer
        Dim k As Integer

        Dim iComPort As Integer
        Dim battach As Boolean
        Dim pp As Integer

        Dim strLocation As String = ""
        strLocation = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location)
        Dim strXMLCfgFile As String = strLocation + sConfigFile


        ' The path built from the current directory is replaced here, so only the entry assembly's
        ' folder is searched.
        XMLFILE = strXMLCfgFile

        Dim strMsg As String = ""

        Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.NOTIFY, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "Configuration file: " + XMLFILE)


        iListError = 0
        strMsg = "GetDevice-1"

        strMsg = "GetDevice-2"
        sExists = File.Exists(XMLFILE)
        If sExists = True Then

            sTmp = ""
            comport = ""

            D = New INIREADER
            loopsadded = 0

            strMsg = "GetDevice-4"

            Try
                ' A non-numeric logoption throws before any device is read, and the catch below
                ' only logs it.
                mLogOption = Convert.ToInt32(D.GetXMLSection("SYSCONFIG", "logoption", strXMLCfgFile))
                strMsg = "GetDevice-4.1"
                Logger.FilterLevel = mLogOption
                ' The setting is converted for the subtraction, so a maxdevices of 4 gives 3 and
                ' device keys "1" to "4".
                mMaxDevices = Convert.ToInt32(D.GetXMLSection("DEVICELIST", "maxdevices", strXMLCfgFile) - 1)
                strMsg = "GetDevice-4.2"
                If mMaxDevices > 0 Then
                    ReDim Preserve DeviceLoops(mMaxDevices)

                    strMsg = "GetDevice-4.3"
                End If
                mReadTimeout = Convert.ToInt32(D.GetXMLSection("DEVICELIST", "comtimeout", strXMLCfgFile))
                strMsg = "GetDevice-4.4"
                ' Only the channel 1 port is set here, since mChannel2 does not exist until
                ' BuidTags.
                mChannel1.ReadTimeout = mReadTimeout

                For i = 0 To mMaxDevices
                    strMsg = "GetDevice-5.1." & i.ToString
                    ' The value under key i + 1 names the section that describes device i. An
                    ' empty value ends reading with an error, and "none" leaves that slot without
                    ' a device.
                    sSection = D.GetXMLSection("DEVICELIST", CStr(i + 1), strXMLCfgFile)
                    strMsg = "GetDevice-5.2." & i.ToString

                    If sSection = "" Then
                        iListError = &HC0040010
                        strMsg = "GetDevice-5.3." & i.ToString
                        GoTo idexit
                    End If

                    If sSection <> "none" Then

                        strMsg = "GetDevice-5.4." & i.ToString
                        ob = New DEVICEDEF
                        strMsg = "GetDevice-5.5." & i.ToString
                        ob.name = D.GetXMLSection(sSection, "name", XMLFILE)
                        strMsg = "GetDevice-5.6." & i.ToString
                        sReply = D.GetXMLSection(sSection, "id", XMLFILE)

                        If (sReply = "") Then
                            iListError = &HC0040010
                            strMsg = "GetDevice-5.7." & i.ToString
                            GoTo idexit
                        End If

                        ' CInt on a non-numeric id throws into the catch, which logs it and leaves
                        ' the devices read so far.
                        ob.ID = CInt(sReply)

                        ob.portname = D.GetXMLSection(sSection, "port", XMLFILE)
                        'fill up port names collection
                        If ComPortName.Count = 0 Then
                            ComPortName.Add(ob.portname)
                        Else
                            Dim count As Integer = 1
                            Dim bexists As Boolean = False

                            ' Linear search of the 1-based collection. On a match, count is set to
                            ' Count, so the increment that follows ends the loop.
                            While count < ComPortName.Count + 1
                                If ComPortName(count) = ob.portname Then
                                    bexists = True
                                    count = ComPortName.Count
                                End If

                                count = count + 1

                            End While

                            If bexists = False Then
                                ComPortName.Add(ob.portname)
                            End If
                        End If

                        If ob.portname = "" Then
                            iListError = &HC0040010
                            strMsg = "GetDevice-5.9." & i.ToString
                            GoTo idexit
                        End If

                        strMsg = "GetDevice-5.10." & i.ToString
                        ob.baudrate = D.GetXMLSection(sSection, "baud", XMLFILE)

                        If ob.baudrate = "" Then
                            iListError = &HC0040010
                            strMsg = "GetDevice-5.11." & i.ToString
                            GoTo idexit
                        End If

                        '' new line added to get echo value

                        strMsg = "GetDevice-5.11a." & i.ToString
                        ' echo is read without an emptiness check, unlike id, port, baud and
                        ' loopsperdevice.
                        ob.echo = D.GetXMLSection(sSection, "echo", XMLFILE)

                        strMsg = "GetDevice-5.12." & i.ToString
                        sReply = D.GetXMLSection(sSection, "loopsperdevice", XMLFILE)

                        If sReply = "" Then
                            iListError = &HC0040010
                            strMsg = "GetDevice-5.13." & i.ToString
                            GoTo idexit
                        End If

                        strMsg = "GetDevice-5.14." & i.ToString
                        ' loopsperdevice is the number of Loops entries to read. numloops starts
                        ' equal to it and is set to the full list length, sub-items included,
                        ' after the loop.
                        ob.loopsperdevice = CInt(sReply)
                        ob.numloops = CInt(sReply)

                        strMsg = "GetDevice-5.15." & i.ToString
                        ob.comfail = 0
                        ob.TempSensErrTry = MAXBADREADINGS
                        strMsg = "GetDevice-5.18." & i.ToString
                        ' Each Loops entry is comma separated: name, access option, period in
                        ' timer ticks, tag number, read-once flag and an optional units text that
                        ' sets UnitFlag. For example, "Temp,1,5,8,False,C" reads tag 8 every 5
                        ' ticks with units "C".
                        argreg = New System.Text.RegularExpressions.Regex(",")

                        For j = 1 To ob.numloops

                            sSubItems = D.GetXMLSection(sSection & "SubItems", CStr(j), XMLFILE)
                            subitem = 0

                            argadd = New LOOPDEF

                            strMsg = "GetDevice-5.24." & i.ToString & "." & j.ToString
                            sTmp = D.GetXMLSection(sSection & "Loops", CStr(j), XMLFILE)

                            ' Setting i to mMaxDevices stops any later device from being read. The
                            ' device is still added below with the loops read so far, and the
                            ' error code is returned.
                            If sTmp = "" Then
                                i = mMaxDevices
                                iListError = &HC0040010
                                strMsg = "GetDevice-5.25." & i.ToString & "." & j.ToString
                                Exit For
                            End If

                            strMsg = "GetDevice-5.26." & i.ToString & "." & j.ToString
                            args = argreg.Split(sTmp)
                            strMsg = "GetDevice-5.27." & i.ToString & "." & j.ToString
                            argadd.ID = ob.ID
                            argadd.name = args(0)
                            argadd.RWOption = CShort(args(1))
                            ' All three timing slots start at the configured period and TAGREFRESH
                            ' starts at -1, so every loop is queued on the first RefreshTags pass.
                            ' With a period of 5, the loop is then read every fifth tick.
                            argadd.TagUpdate(TEMPREFRESHTIMER) = args(2)
                            argadd.TagUpdate(SCANTIME) = argadd.TagUpdate(TEMPREFRESHTIMER)
                            argadd.TagUpdate(REFRESHTIME) = argadd.TagUpdate(SCANTIME)
                            argadd.TagUpdate(TAGREFRESH) = -1
                            argadd.TagUpdate(TAGERROR) = 0
                            argadd.Tag = CInt(args(3))

                            ' A loop with a period of zero or below is INACTIVE, so the timer
                            ' never marks it due again and it is read only on the first pass. A
                            ' negative period also clears ContinuesScan.
                            If argadd.TagUpdate(SCANTIME) > 0 Then
                                argadd.Status = ACTIVE
                            Else
                                argadd.Status = INACTIVE
                            End If

                            If argadd.TagUpdate(SCANTIME) < 0 Then
                                argadd.ContinuesScan = False
                            Else
                                argadd.ContinuesScan = True
                            End If

                            ' -1 means no published item. BuidTags replaces it for each loop it
                            ' registers with AddItem, and RefreshTagItem publishes only when it is
                            ' above -1.
                            argadd.Index = -1
                            argadd.ReadOnce = args(4)
                            argadd.LoopRead = False
                            If args.Length > 5 Then
                                argadd.UnitFlag = True
                                argadd.Units = args(5)
                            Else
                                argadd.UnitFlag = False
                            End If
                            ' A SubItems entry holds four fields per sub-item (name, access
                            ' option, period, tag), so 8 fields give 2 sub-items. The parent gets
                            ' tag -1, which matches no read case, and INACTIVE, so only its
                            ' sub-items carry readings.
                            If sSubItems <> "" Then
                                args = argreg.Split(sSubItems)
                                subitem = args.Length / 4
                                argadd.SubItems = subitem
                                argadd.Tag = -1
                                argadd.Status = INACTIVE
                            End If
                            ' Sub-items are appended right after their parent, so a loop A with
                            ' sub-items x and y followed by loop B gives the list A, x, y, B.
                            ' BuidTags depends on this order.
                            ob.loops.Add(argadd)
                            loopsadded = loopsadded + 1


                            If subitem > 0 Then
                                subsublistcursor = 0
                                ob.numloops = ob.numloops + subitem
                                For k = 0 To subitem - 1
                                    subitemadd = New LOOPDEF
                                    subitemadd.name = args((0 + subsublistcursor))
                                    subitemadd.RWOption = CShort(args((1 + subsublistcursor)))
                                    subitemadd.TagUpdate(TEMPREFRESHTIMER) = args((2 + subsublistcursor))
                                    subitemadd.TagUpdate(SCANTIME) = subitemadd.TagUpdate(TEMPREFRESHTIMER)
                                    subitemadd.TagUpdate(REFRESHTIME) = subitemadd.TagUpdate(SCANTIME)
                                    subitemadd.TagUpdate(TAGREFRESH) = -1
                                    subitemadd.TagUpdate(TAGERROR) = 0
                                    subitemadd.TagUpdate(REFRESHTIME) = subitemadd.ScanTime
                                    subitemadd.Tag = CInt(args((3 + subsublistcursor)))
                                    ' add subitems to the end of the loop list
                                    subitemadd.Status = ACTIVE
                                    subsublistcursor = subsublistcursor + 4
                                    ob.loops.Add(subitemadd)
                                    loopsadded = loopsadded + 1
                                Next k
                            End If
                        Next j
                        ' loopsadded counts every entry appended for this device, so it replaces
                        ' the running total built above.
                        ob.numloops = loopsadded

                        Devices.Add(ob)
                        loopsadded = 0
                    End If

                    strMsg = "GetDevice-5.31." & i.ToString
                Next i
            Catch ex As Exception
                Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "SybetraOPC.GetDevice: " & ex.Message())
            End Try
idexit:
        Else
            strMsg = "GetDevice-6"
            iListError = 1
        End If

        ' Only two port objects exist, so a third distinct port name is an error.
        If ComPortName.Count > 2 Then iListError = 1
        If iListError Then
            ' A missing file returns here, before any channel numbers are assigned.
            If sExists = False Then
                MsgBox("The controller configuration is missing, run the 'OPCSetupWizard' application to create the controller definition file.", MsgBoxStyle.Information, "Missing configuration file.")
                Return iListError
            End If

            If (ComPortName.Count > 2) Then
                MsgBox("An error occured while building the device list, units can be assigned to only 2 different comm ports.", _
                        MsgBoxStyle.Critical, "Number of comm ports used error.")
            Else
                MsgBox("An error occured while building the device list, definition file may be missing or corrupt.", _
                        MsgBoxStyle.Critical, "XML File read error")
            End If

            Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILE, _
                                "UltraOPC.XML Unable to locate XML file at : " + XMLFILE + " or file is corrupt.")
        End If

        ' Each device's channel becomes the position of its port in ComPortName. For example,
        ' devices on COM3, COM5 and COM3 get channels 1, 2 and 1.
        For i = 1 To ComPortName.Count
            For j = 0 To Devices.Count - 1
                If ComPortName(i) = Devices.Item(j).portname Then
                    Devices.Item(j).channel = i
                End If
            Next j
        Next i

        Return iListError
    End Function

    ''' <summary>
    ''' Gives each published value an item number, counteritems, which is at once the Items index,
    ''' the AddItem handle and the DevHandle position, so DevHandle must be empty on entry. A plain
    ''' loop yields one item, and a loop with units yields its value item followed by a units item.
    ''' A parent with sub-items yields a parent slot, one item per sub-item and, when it has units,
    ''' one shared units item. It must run after GetDevice, whose channel numbers it uses.
    ''' </summary>
    Public Sub BuidTags()
        Dim i As Integer
        Dim ii As Integer
        Dim device_ncmd As Integer = 0
        Dim j As Integer = 0

        ' This first pass only sizes Items. The count is never below the number of slots the
        ' second pass fills, and the upper bound of device_ncmd + 3 adds four spare entries.
        While j < Devices.Count
            For i = 0 To Devices.Item(j).loops.Count - 1
                If Devices.Item(j).loops.Item(i).SubItems Then
                    device_ncmd = device_ncmd + Devices.Item(j).loops.Item(i).SubItems
                Else
                    device_ncmd = device_ncmd + 1
                End If

                If Devices.Item(j).loops.Item(i).UnitFlag Then
                    device_ncmd = device_ncmd + 1
                End If
            Next i
            j = j + 1
        End While

        ReDim Items(device_ncmd + 3)

        j = 0
        Dim counteritems As Integer = 0

        Try
            While j < Devices.Count
                ' The sub-item branch moves i through the sub-items inside the body. For a parent
                ' at 0 with 2 sub-items, i ends at 3, the i - 1 below makes it 2 and Next gives 3,
                ' the next loop.
                For i = 0 To Devices.Item(j).numloops - 1
                    ii = i
                    Dim tmpitem As New DEVICEHANDLE

                    If Devices.Item(j).loops.Item(i).SubItems Then
                        Dim DEVName As String = Devices.Item(j).loops.Item(i).name
                        Dim k0 As Integer = 0
                        Dim firstsubitem As Integer = 0
                        Dim SubItms As Integer = Devices.Item(j).loops.Item(i).SubItems
                        ' The parent gets an Items slot and a DevHandle entry but no AddItem call,
                        ' and its Index stays -1, so nothing is ever published for it.
                        Items(counteritems) = New ItemDef(Devices.Item(j).loops.Item(i).name & _
                                                            "-" & j.ToString, "")

                        tmpitem.DeviceIndex = j

                        tmpitem.LoopIndex = counteritems
                        tmpitem.ID = Devices.Item(j).loops.Item(i).ID
                        tmpitem.LoopName = Devices.Item(j).loops.Item(i).name
                        tmpitem.channel = Devices.Item(j).channel
                        DevHandle.Add(tmpitem)
                        counteritems = counteritems + 1
                        firstsubitem = counteritems
                        i = i + 1

                        While k0 < SubItms
                            Dim tmpitms As New DEVICEHANDLE
                            Items(counteritems) = New ItemDef(Devices.Item(j).loops.Item(ii).name & _
                                                                "." & Devices.Item(j).loops.Item(i).name & _
                                                                "-" & j.ToString, "")

                            ' The item name joins device, parent and sub-item names with dots, and
                            ' the access option comes from the sub-item's own configuration.
                            AddItem(counteritems, Devices.Item(j).name & "." & DEVName & "." & _
                                    Devices.Item(j).loops.Item(i).name, _
                                    Devices.Item(j).loops.Item(i).RWOption, Items(counteritems).Value, _
                                    64, DateTime.Now, 1000)

                            Devices.Item(j).loops.Item(i).Index = counteritems

                            ' When the parent has units, all its sub-items share one units item
                            ' placed right after the last sub-item. A parent in slot 10 with
                            ' sub-items in slots 11 and 12 puts the units item in slot 13.
                            If Devices.Item(j).loops.Item(ii).UnitFlag Then

                                Devices.Item(j).loops.Item(i).UnitFlag = True
                                Devices.Item(j).loops.Item(i).UnitIndex = firstsubitem + SubItms
                                Devices.Item(j).loops.Item(i).Units = Devices.Item(j).loops(ii).Units
                            End If
                            tmpitms.Devloop = i
                            tmpitms.DeviceIndex = j
                            tmpitms.LoopIndex = counteritems
                            tmpitms.ID = Devices.Item(j).loops.Item(i).ID
                            tmpitms.LoopName = Devices.Item(j).loops.Item(i).name
                            tmpitms.channel = Devices.Item(j).channel
                            DevHandle.Add(tmpitms)
                            counteritems = counteritems + 1
                            i = i + 1
                            k0 = k0 + 1
                        End While

                        ' The shared units item is registered with access 1, and its Devloop
                        ' points at the parent loop.
                        If Devices.Item(j).loops.Item(ii).UnitFlag Then
                            Dim tmpitms As New DEVICEHANDLE
                            Items(counteritems) = New ItemDef(Devices.Item(j).loops.Item(ii).name & _
                                                                ".Units" & "-" & j.ToString, "")

                            AddItem(counteritems, Devices.Item(j).name & "." & DEVName & _
                                    ".Units", 1, Items(counteritems).Value, 64, DateTime.Now, 1000)

                            tmpitms.Devloop = ii
                            tmpitms.DeviceIndex = j
                            tmpitms.LoopIndex = counteritems
                            tmpitms.ID = Devices.Item(j).loops.Item(ii).ID
                            tmpitms.LoopName = ("Units")
                            tmpitms.channel = Devices.Item(j).channel
                            DevHandle.Add(tmpitms)
                            counteritems = counteritems + 1
                        End If
                        i = i - 1
                    Else
                        If Devices.Item(j).loops.Item(i).UnitFlag Then
                            Dim DEVName As String = Devices.Item(j).loops.Item(i).name
                            Dim tmpunitpv As New DEVICEHANDLE
                            Items(counteritems) = New ItemDef(Devices.Item(j).loops.Item(i).name & _
                                                            "-" & j.ToString, "")

                            ' A loop with write access is named ".SP" and keeps that access. Any
                            ' other loop is named ".PV" with access 1.
                            If Devices.Item(j).loops.Item(i).RWOption = OPCAccess.READWRITEABLE Then
                                AddItem(counteritems, Devices.Item(j).name & "." & DEVName & ".SP", OPCAccess.READWRITEABLE, Items(counteritems).Value, 64, DateTime.Now, 1000)
                            Else
                                AddItem(counteritems, Devices.Item(j).name & "." & DEVName & ".PV", 1, Items(counteritems).Value, 64, DateTime.Now, 1000)
                            End If

                            Devices.Item(j).loops.Item(i).Index = counteritems

                            tmpunitpv.Devloop = i
                            tmpunitpv.DeviceIndex = j
                            tmpunitpv.LoopIndex = counteritems
                            tmpunitpv.ID = Devices.Item(j).loops.Item(i).ID
                            tmpunitpv.LoopName = Devices.Item(j).loops.Item(i).name
                            tmpunitpv.channel = Devices.Item(j).channel
                            DevHandle.Add(tmpunitpv)
                            counteritems = counteritems + 1
                            ' Set after the increment, UnitIndex points at the units item filled
                            ' just below, right after the value item.
                            Devices.Item(j).loops.Item(i).UnitIndex = counteritems
                            Items(counteritems) = New ItemDef(DEVName & ".Units" & "-" & j.ToString, "")

                            AddItem(counteritems, Devices.Item(j).name & "." & DEVName & _
                                        ".Units", 1, Items(counteritems).Value, 64, DateTime.Now, 1000)

                            Dim tmpunit As New DEVICEHANDLE
                            tmpunit.Devloop = i
                            tmpunit.DeviceIndex = j
                            tmpunit.LoopIndex = counteritems
                            tmpunit.ID = Devices.Item(j).loops.Item(i).ID
                            tmpunit.LoopName = Devices.Item(j).loops.Item(i).name
                            tmpunit.channel = Devices.Item(j).channel
                            DevHandle.Add(tmpunit)
                            counteritems = counteritems + 1
                        Else
                            ' A plain loop is named device.loop. Its Index and its handle's
                            ' LoopIndex both end as the item number.
                            Items(counteritems) = New ItemDef(Devices.Item(j).loops.Item(i).name & "-" & j.ToString, "")
                            AddItem(counteritems, Devices.Item(j).name & "." & Devices.Item(j).loops.Item(i).name, _
                                    Devices.Item(j).loops.Item(i).RWOption, Items(counteritems).Value, _
                                    64, DateTime.Now, 1000)
                            Devices.Item(j).loops.Item(i).Index = i
                            Devices.Item(j).loops.Item(i).Index = counteritems
                            tmpitem.Devloop = i
                            tmpitem.DeviceIndex = j
                            tmpitem.LoopIndex = ii
                            tmpitem.LoopIndex = counteritems
                            tmpitem.ID = Devices.Item(j).loops.Item(i).ID
                            tmpitem.LoopName = Devices.Item(j).loops.Item(i).name
                            tmpitem.channel = Devices.Item(j).channel
                            DevHandle.Add(tmpitem)
                            counteritems = counteritems + 1

                        End If
                    End If
                Next i
                j = j + 1
            End While

            ' The second port object is created only when units use two distinct ports. It
            ' opens ComPortName(2) with the baud rate of its first unit.
            If ComPortName.Count > 1 Then
                mChannel2 = New U360(Logger)
                mChannel2.PortName = ComPortName(2)
                ' The baud rate comes from the first device on channel 2, and every unit on that
                ' port is reached at that rate.
                mChannel2.BaudRate = Devices.Find(Function(d) d.channel = CHANNEL2).baudrate
                mChannel2.ReadTimeout = mReadTimeout
                mChannel2.Dtr = True
                mChannel2.SetupPort()
                mChannel2.Open()
                Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.NOTIFY, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "Channel 2 comm object created.")
            End If
        Catch ex As Exception
            Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "SybetraOPC.BuidTags: " & ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Runs one read pass and ignores its result.
    ''' </summary>
    Private Sub Channel1Update()
        RefreshTags()
    End Sub

    ''' <summary>
    ''' For each ACTIVE loop with a positive period that is not already due, this lowers REFRESHTIME
    ''' by one. At zero it sets TAGREFRESH to -1 and reloads REFRESHTIME from SCANTIME. With a
    ''' period of 3 the countdown runs 2, 1, 0, so the loop is marked due every third tick.
    ''' Exceptions are logged, and if one is thrown before the timer is re-enabled the timer stays
    ''' off.
    ''' </summary>
    Public Sub UpdateTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim i As Integer = 0
        Dim j As Integer = 0

        Try
            While (i < Devices.Count)
                While (j < Devices.Item(i).numloops)
                    If Devices.Item(i).loops.Item(j).Status = ACTIVE Then
                        If Not Devices.Item(i).loops.Item(j).TagUpdate(TAGREFRESH) Then
                            If Devices.Item(i).loops.Item(j).TagUpdate(SCANTIME) > 0 Then
                                Devices.Item(i).loops.Item(j).TagUpdate(REFRESHTIME) = Devices.Item(i).loops.Item(j).TagUpdate(REFRESHTIME) - 1
                                If Devices.Item(i).loops.Item(j).TagUpdate(REFRESHTIME) <= 0 Then
                                    Devices.Item(i).loops.Item(j).TagUpdate(TAGREFRESH) = -1
                                    Devices.Item(i).loops.Item(j).TagUpdate(REFRESHTIME) = Devices.Item(i).loops.Item(j).TagUpdate(SCANTIME)
                                End If
                            End If
                        End If
                    End If
                    j = j + 1
                End While
                j = 0
                i = i + 1
            End While
            ' With the timer off during the pass, ticks cannot pile up behind a slow serial read.
            ' Re-enabling restarts the interval, so a cycle lasts one second plus the pass time.
            UpdateTimer.Enabled = False
            Channel1Update()
            UpdateTimer.Enabled = True
        Catch ex As Exception
            Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "SybetraOPC.UpdateTimerElapsed: " & ex.Message())
        End Try

    End Sub

    ''' <summary>
    ''' Queues each due loop, then reads the queue in order, and after each read sends every pending
    ''' write. It returns True when the last write handled failed or was refused for bad quality,
    ''' and False when no write was handled.
    ''' </summary>
    Private Function RefreshTags() As Boolean
        ' read all application tags
        Dim i As Integer
        Dim j As Integer
        Dim l_SPUpdate As Boolean = False

        i = 0
        j = 0

        ' One pass at a time: a caller that comes while another pass runs waits for it to end,
        ' then queues and drains its own.
        Threading.Monitor.Enter(UpdateTags)
        Try
            While i < Devices.Count
                While j < Devices.Item(i).numloops
                    ' Any loop with TAGREFRESH at -1 is taken, whatever its Status. Its flags are
                    ' cleared even when it is not queued, so a read-once loop already read stays
                    ' skipped until RefreshTagItem clears its LoopRead.
                    If Devices.Item(i).numloops > 0 And Devices.Item(i).loops.Item(j).TagUpdate(TAGREFRESH) = -1 Then
                        ' setup to read tag
                        Dim runtags As New RefreshTagItem
                        runtags.Channel = Devices.Item(i).channel
                        runtags.Device = i
                        runtags.LoopNum = j
                        runtags.Tag = Devices.Item(i).loops(j).Tag
                        If Devices.Item(i).loops(j).LoopRead = False Then
                            UpdateTags.Add(runtags)
                        End If
                        Devices.Item(i).loops.Item(j).TagUpdate(TAGREFRESH) = 0
                        Devices.Item(i).loops.Item(j).TagUpdate(TAGREFDONE) = 0
                    End If
                    j = j + 1
                End While

                j = 0
                i = i + 1
            End While

            ' busy is shared and set while an entry of the queue is being handled.
            If Not busy Then

                ' Writes are sent only inside this loop, after a read, so a queued write waits
                ' until at least one read is due. Each read entry is removed only after
                ' RefreshTagItem returns.
                While UpdateTags.Count > 0

                    busy = True
                    Me.RefreshTagItem(UpdateTags.Item(0).Channel, UpdateTags.Item(0).Device, UpdateTags.Item(0).LoopNum, UpdateTags.Item(0).Tag)
                    UpdateTags.RemoveAt(0)
                    busy = False
                    If busy = False Then
                        If SPUpdate.Count > 0 Then

                            ' Writes go out oldest first, with a 500 ms pause after each. An entry
                            ' with BAD quality, which WriteNewItem queues when a value cannot be
                            ' used, is logged and dropped without being sent.
                            While SPUpdate.Count > 0
                                Dim tmpchannel As Integer = SPUpdate.Item(0).channel
                                If SPUpdate.Item(0).Quality <> OPCQuality.BAD Then
                                    busy = True
                                    l_SPUpdate = UpdateSetpoints(SPUpdate.Item(0).index, SPUpdate.Item(0).value)

                                    Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.DETAIL, NbsEventLogger.NBSEventLogger.LogTargets.FILE, _
                                                                "AFSCom.RefreshTags: Port = " & mChannel1.PortName & ", ID = " & SPUpdate.Item(0).ID.ToString & ", Setpoint change request made.")

                                    If l_SPUpdate Then
                                        Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.DETAIL, NbsEventLogger.NBSEventLogger.LogTargets.FILE, _
                                                            "AFSCom.RefreshTags: Port = " & mChannel1.PortName & ", ID = " & SPUpdate.Item(0).ID.ToString & ", Setpoint change error.")

                                    End If
                                Else
                                    l_SPUpdate = True
                                    Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.DETAIL, NbsEventLogger.NBSEventLogger.LogTargets.FILE, _
                                                               "AFSCom.RefreshTags: Port = " & mChannel1.PortName & ", ID = " & SPUpdate.Item(0).ID.ToString & ", Setpoint change quality bad.")
                                End If
                                SPUpdate.RemoveAt(0)
                                Threading.Thread.Sleep(500)
                            End While

                            busy = False
                        End If
                    End If
                End While
            End If

        Catch ex1 As NullReferenceException
            ' A NullReferenceException raised in the pass itself is not logged; it only clears
            ' busy before the lock is released.
            busy = False
        Catch ex As Exception
            Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILE, _
                            "SybetraOPC.RefreshTag: " & ex.Message())
            busy = False
        Finally
            Threading.Monitor.Exit(UpdateTags)
        End Try

        ' Each write overwrites l_SPUpdate, so only the last write's outcome is returned.
        RefreshTags = l_SPUpdate

    End Function

    ''' <summary>
    ''' Maps an item number through DevHandle to its device and loop, then the loop's tag picks the
    ''' value to write. Tags 9, 11, 12 and 14 are the same tags RefreshTagItem reads back; 13 writes
    ''' the address and has no read case. It returns the port's ComError after the write, and True
    ''' for any other tag or on an exception, so True means failure.
    ''' </summary>
    Private Function UpdateSetpoints(ByVal iItemIndex As Integer, ByVal sValue As String) As Boolean
        Dim icmdtoupdate As Integer
        Dim idevicetoupdate As Integer
        Dim l_channel As Integer = CHANNEL1

        UpdateSetpoints = False

        Try
            'tag to get value
            idevicetoupdate = DevHandle.Item(iItemIndex).DeviceIndex
            ' The device's channel decides which port object is aimed at it and written.
            l_channel = Devices.Item(idevicetoupdate).channel

            If l_channel = CHANNEL1 Then
                mChannel1.DevAddress = Devices.Item(idevicetoupdate).ID
                mChannel1.Echo = Devices.Item(idevicetoupdate).echo
            Else
                mChannel2.DevAddress = Devices.Item(idevicetoupdate).ID
                mChannel2.Echo = Devices.Item(idevicetoupdate).echo
            End If

            'command to update
            icmdtoupdate = Devices.Item(idevicetoupdate).loops.Item(DevHandle.Item(iItemIndex).Devloop).Tag

            Select Case icmdtoupdate
                Case 9
                    If l_channel = CHANNEL1 Then
                        mChannel1.Setpoint = sValue
                        UpdateSetpoints = mChannel1.ComError
                    Else
                        mChannel2.Setpoint = sValue
                        UpdateSetpoints = mChannel2.ComError
                    End If

                Case 11
                    If l_channel = CHANNEL1 Then
                        mChannel1.AlarmHigh = sValue
                        UpdateSetpoints = mChannel1.ComError
                    Else
                        mChannel2.AlarmHigh = sValue
                        UpdateSetpoints = mChannel2.ComError
                    End If

                Case 12
                    If l_channel = CHANNEL1 Then
                        mChannel1.Mode = sValue
                        UpdateSetpoints = mChannel1.ComError
                    Else
                        mChannel2.Mode = sValue
                        UpdateSetpoints = mChannel2.ComError
                    End If
                Case 13
                    If l_channel = CHANNEL1 Then
                        ' The value is converted to Int16 first; a value out of range throws and
                        ' is reported as a failure.
                        mChannel1.Address = Convert.ToInt16(sValue)
                        UpdateSetpoints = mChannel1.ComError
                    Else
                        mChannel2.Address = Convert.ToInt16(sValue)
                        UpdateSetpoints = mChannel2.ComError
                    End If
                Case 14
                    If l_channel = CHANNEL1 Then
                        mChannel1.AlarmLow = sValue
                        UpdateSetpoints = mChannel1.ComError
                    Else
                        mChannel2.AlarmLow = sValue
                        UpdateSetpoints = mChannel2.ComError
                    End If
                Case Else
                    UpdateSetpoints = True
            End Select

        Catch ex As Exception

            Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "SybetraOPC.UpdateSetpoints: " & ex.Message)
            UpdateSetpoints = True
        End Try

    End Function

    ''' <summary>
    ''' Only queues the write; the device is written on a later read pass. The value is parsed as a
    ''' Double in the current culture and formatted with no decimals, so "21.6" queues "22". If the
    ''' value cannot be parsed or the handle is out of range, a BAD entry is queued and 1 is
    ''' returned; otherwise the result is 0.
    ''' </summary>
    Public Function WriteNewItem(ByVal itemHandle As Integer, ByVal itemValue As String) As Integer
        Dim cntr As Integer = 0
        WriteNewItem = 0
        Dim Ltagdata As New WRITEDATA
        Try
            Ltagdata.ID = DevHandle.Item(itemHandle).ID
            Dim atoi As Double = Convert.ToDouble(itemValue)
            Ltagdata.newval = True
            Ltagdata.index = itemHandle
            Ltagdata.value = String.Format("{0:0}", atoi)
            Ltagdata.Quality = OPCQuality.GOOD
            SPUpdate.Add(Ltagdata)
        Catch ex As Exception
            Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "AfsOPC.WriteNewItem: " & ex.Message & " Data: " & itemValue)
            Ltagdata.newval = True
            Ltagdata.Quality = OPCQuality.BAD
            SPUpdate.Add(Ltagdata)
            WriteNewItem = 1
        End Try
    End Function

    ''' <summary>
    ''' Aims the channel's port at the device and reads the value that the tag number selects. It
    ''' publishes the value or an error at the loop's Index, and the units at UnitIndex, then
    ''' updates the loop's timing slots.
    ''' </summary>
    Private Sub RefreshTagItem(ByVal curChannel As Integer, ByVal curDevice As Integer, ByVal curLoop As Integer, ByVal tag As Integer)
        ' read tag request
        Dim comerror As Boolean
        Dim value As String = ""
        Dim i As Integer

        ' mChannel2 is used only when it exists. Otherwise the device's address and echo go to
        ' mChannel1.
        If curChannel = CHANNEL2 AndAlso mChannel2 IsNot Nothing Then
            mChannel2.DevAddress = Devices.Item(curDevice).ID
            mChannel2.Echo = Devices.Item(curDevice).echo
        Else
            mChannel1.DevAddress = Devices.Item(curDevice).ID
            mChannel1.Echo = Devices.Item(curDevice).echo
        End If
        Dim strMsg As String = ""

        Try
            Select Case tag
                Case 1 ' model
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.ReadID()
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.ReadID()
                        comerror = mChannel2.COMError
                    End If
                Case 2 ' firmware
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.ReadFirmware()
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.ReadFirmware()
                        comerror = mChannel2.COMError
                    End If
                Case 3 ' serial number
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.ReadSerialNumber()
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.ReadSerialNumber()
                        comerror = mChannel2.COMError
                    End If
                Case 4 ' probe 2
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.ReadProbe2()
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.ReadProbe2()
                        comerror = mChannel2.COMError
                    End If

                Case 5
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.ReadProbe3()
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.ReadProbe3()
                        comerror = mChannel2.COMError
                    End If
                Case 6 ' fault
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.ReadFault()
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.ReadFault()
                        comerror = mChannel2.COMError
                    End If

                Case 8
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.ReadProcessVariable()
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.ReadProcessVariable()
                        comerror = mChannel2.COMError
                    End If

                    ' A failed process-variable read clears LoopRead on every read-once loop of
                    ' that device, so RefreshTags queues each of them again when it is next due.
                    ' Their countdowns restart from this loop's period.
                    If comerror = True Then
                        For i = 0 To Devices.Item(curDevice).loops.Count - 1
                            If Devices.Item(curDevice).loops.Item(i).ReadOnce = True Then
                                Devices.Item(curDevice).loops.Item(i).LoopRead = False
                                Devices.Item(curDevice).loops.Item(i).TagUpdate(REFRESHTIME) = Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(SCANTIME)
                                Devices.Item(curDevice).loops(i).TagUpdate(TAGREFDONE) = -1
                            End If
                        Next i
                    End If

                Case 9
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.Setpoint
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.Setpoint
                        comerror = mChannel2.COMError
                    End If

                Case 11 ' alarm high thresholds - 11

                    If curChannel = CHANNEL1 Then
                        value = mChannel1.AlarmHigh()
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.AlarmHigh()
                        comerror = mChannel2.COMError
                    End If

                Case 14 ' alarm low thresholds - 14
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.AlarmLow()
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.AlarmLow()
                        comerror = mChannel2.COMError
                    End If

                Case 12
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.Mode()
                        comerror = mChannel1.COMError

                    Else
                        value = mChannel2.Mode()
                        comerror = mChannel2.COMError
                    End If

                Case 16
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.AmbientTemperature
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.AmbientTemperature
                        comerror = mChannel2.COMError
                    End If

                Case 15
                    If curChannel = CHANNEL1 Then
                        value = mChannel1.DoorStatus()
                        comerror = mChannel1.COMError
                    Else
                        value = mChannel2.DoorStatus()
                        comerror = mChannel2.COMError
                    End If
                Case Else
                    strMsg = "None-1"
                    ' No read for this tag: its value is an error, not an empty good one.
                    comerror = True

            End Select

            ' Loops with Index -1, such as sub-item parents, are read but nothing is published for
            ' them and none of the flags below is touched.
            If Devices.Item(curDevice).loops.Item(curLoop).Index > -1 Then
                If comerror Then
                    SetItemValue(Devices.Item(curDevice).loops.Item(curLoop).Index, "-Err-", 24, DateTime.Now)
                    ' After an error the period grows by 60 ticks, so a loop set to 5 is next read
                    ' after 65 ticks.
                    Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(SCANTIME) = 60 + Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(TEMPREFRESHTIMER)
                    Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(TAGERROR) = -1
                    If Devices.Item(curDevice).loops.Item(curLoop).UnitFlag Then
                        SetItemValue(Devices.Item(curDevice).loops.Item(curLoop).UnitIndex, "-Err-", 24, DateTime.Now)
                    End If
                Else

                    SetItemValue(Devices.Item(curDevice).loops.Item(curLoop).Index, value, OPCQuality.GOOD, DateTime.Now)
                    ' Keeps the cache in step with what was just published.
                    Items(Devices.Item(curDevice).loops.Item(curLoop).Index).Value = value
                    If Devices.Item(curDevice).loops.Item(curLoop).UnitFlag Then
                        SetItemValue(Devices.Item(curDevice).loops.Item(curLoop).UnitIndex, Devices.Item(curDevice).loops.Item(curLoop).Units, OPCQuality.GOOD, DateTime.Now)
                    End If
                    ' After one good read, a read-once loop is skipped by RefreshTags until a
                    ' failed process-variable read clears LoopRead.
                    If Devices.Item(curDevice).loops.Item(curLoop).ReadOnce Then
                        Devices.Item(curDevice).loops.Item(curLoop).LoopRead = True
                    End If
                End If

                ' The period goes back to the configured value after every good read; after a
                ' failed one it stays lengthened.
                If Not comerror Then Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(SCANTIME) = Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(TEMPREFRESHTIMER)

                ' After a failed read the countdown restarts from the lengthened period.
                If Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(TAGERROR) Then
                    Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(REFRESHTIME) = Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(SCANTIME)
                    Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(TAGERROR) = 0
                End If
                ' Clears the due mark and records that this read has been handled.
                Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(TAGREFRESH) = 0
                Devices.Item(curDevice).loops.Item(curLoop).TagUpdate(TAGREFDONE) = -1

            End If

        Catch ex As Exception
            ' Flags after the point of failure keep their values. TAGREFRESH was already cleared
            ' when the loop was queued, so the loop waits for its next countdown.
            Logger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.ERR, NbsEventLogger.NBSEventLogger.LogTargets.FILE, "SybetraOPC.RefreshTagItem: Loop = " & curLoop.ToString & " Item index = " & tag.ToString & " " & ex.Message())
        End Try

    End Sub

End Class
