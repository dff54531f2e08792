' Scans one serial port for controllers whose bus addresses fall in a chosen range, and adds each
' one that answers to a device list supplied by the caller. The caller sets DeviceList and
' ComObject before a search. The form lists the ports that open, checks the range, and
' cmdSearch_Click hands the work to SearchPort. SearchPort opens the U360 link and starts
' SearchItems on a worker thread, then polls on the UI thread with DoEvents, redrawing progress
' and hits until the worker sets the shared bSearchDone or the user presses Stop. SearchForCtrlrID
' probes each address, and a reply goes through ValidateFoundController's dialog before
' AddFoundController builds the device entry and its loop list.
Imports SybetraComm
Imports System.Threading
Imports QuavovexEventLogger
Imports QuavovexEventLogger.QUAVOVEXEventLogger
Imports IniXMLReader


Public Class frmSearch
    ''' <summary>
    ''' An ID reply equal to this marks a controller as having door and ambient probe inputs, which
    ''' adds two loops to its entry in AddFoundController.
    ''' </summary>
    Private Const OPTLOOPS As String = "A1880"
    ''' <summary>
    ''' True while idle and False while a search runs. Closing works only when it is True, and a
    ''' Stop click sets it back to True, which the SearchPort polling loop checks on each pass.
    ''' </summary>
    Private bAbort As Boolean = True
    Private InTimer As Boolean = False
    Private mCtrlr As OpcDevice
    Private mEcho As Boolean = False
    Private dList As List(Of OpcDevice)
    Private ComObj As U360
    Private mModName As String
    Private mProcName As String = Nothing
    ''' <summary>
    ''' mProcName names the running method for log and error messages. Each method pushes the
    ''' caller's name here on entry and pops it back on exit, so the two stay paired for each call.
    ''' </summary>
    Private sProcedures As New Stack(Of String)
    ''' <summary>
    ''' Shared between the UI polling loop and the worker thread. The worker sets it True after the
    ''' last address, which ends the loop.
    ''' </summary>
    Private Shared bSearchDone As Boolean
    Private Shared sPort As String
    ''' <summary>
    ''' Controllers that answered during this form's searches. The UI loop reads it for display, and
    ''' the worker reads it to skip addresses already found.
    ''' </summary>
    Private dFound As New List(Of OpcDevice)
    ''' <summary>
    ''' Count of addresses the worker has queried, which SearchPort draws as the progress bar value.
    ''' </summary>
    Private iProgress As Integer = 0
    Private mCommTries As Integer
    ''' <summary>
    ''' Inclusive address bounds for the worker. SearchPort puts them in low-to-high order before
    ''' the thread starts.
    ''' </summary>
    Private LID, HID As Integer
    Delegate Sub SetTextCallback(ByVal [text] As String)

    Private Sub frmSearch_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.Top = 160
        Me.Left = 180
        cmbPorts.Items.Clear()
        sProcedures.Push(mProcName)
        mProcName = System.Reflection.MethodInfo.GetCurrentMethod.Name
        ' Only ports that can be opened right now are listed; a busy or missing port throws on
        ' Open and is skipped without a message. The list is cleared and rebuilt each time the
        ' form is activated.
        For Each CommPort As String In My.Computer.Ports.SerialPortNames
            Try
                Dim ser As System.IO.Ports.SerialPort = New System.IO.Ports.SerialPort()
                ser.PortName = CommPort
                ser.Open()
                cmbPorts.Items.Add(CommPort)
                ser.Close()
                ser.Dispose()
            Catch ex As Exception

            End Try
        Next
        ' Flat buttons with a one-pixel item height hide the tab headers, so pages change only
        ' from code, as when a search switches to page 1.
        TabControl1.Appearance = TabAppearance.FlatButtons
        TabControl1.Multiline = False
        TabControl1.SizeMode = TabSizeMode.Fixed
        TabControl1.ItemSize = New System.Drawing.Size(0, 1)
        Label1.Text = My.Resources.SearchWelcome
        ' Restores the last chosen port when it still exists; otherwise the first port, if any, is
        ' chosen and the saved index reset to 0.
        If cmbPorts.Items.Count > SearchCommIndex Then
            cmbPorts.SelectedIndex = SearchCommIndex
        Else
            If cmbPorts.Items.Count > 0 Then cmbPorts.SelectedIndex = 0
            SearchCommIndex = 0
        End If
        ' The range boxes start from the saved bounds, which the LostFocus handlers keep within 1
        ' to 127.
        txtRngLow.Text = SearchLowID
        txtRngHigh.Text = SearchHighID
        mProcName = sProcedures.Pop
    End Sub
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Ctrl+Tab and Ctrl+Shift+Tab are swallowed so the keyboard cannot switch the hidden tab
        ' pages.
        If keyData = (Keys.Control Or Keys.Tab) OrElse keyData = (Keys.Control Or Keys.Shift Or Keys.Tab) Then
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function
    Private Sub frmSearch_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim CommPort As String
        mModName = System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name
        mProcName = System.Reflection.MethodInfo.GetCurrentMethod.Name
        ' Set once the window exists, as in frmWizard.
        Me.ControlBox = False
        ' Same open test as in Activated. Activated clears the combo and refills it, so the list
        ' shown comes from the last activation.
        For Each CommPort In My.Computer.Ports.SerialPortNames
            Try
                Dim ser As System.IO.Ports.SerialPort = New System.IO.Ports.SerialPort()
                ser.PortName = CommPort
                ser.Open()
                cmbPorts.Items.Add(CommPort)
                ser.Close()
                ser.Dispose()
            Catch ex As Exception

            End Try
        Next
        Logger.LogEvent(LogType.DebugMsg, 1, mModName & "." & mProcName & ":Search selected.")
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        sProcedures.Push(mProcName)
        mProcName = System.Reflection.MethodInfo.GetCurrentMethod.Name
        ' Closes only when no search is running; cmdClose is also disabled during a search.
        If bAbort Then
            Logger.LogEvent(LogType.DebugMsg, 1, mModName & "." & mProcName & ":Search closed.")
            Me.Close()
        End If
        mProcName = sProcedures.Pop
    End Sub

    Private Sub cmbPorts_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        SearchCommIndex = cmbPorts.SelectedIndex
    End Sub

    Private Sub txtRngHigh_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        sProcedures.Push(mProcName)
        mProcName = System.Reflection.MethodInfo.GetCurrentMethod.Name
        Try
            ' Numeric text is clamped to 1..127 and saved, so 200 becomes 127 and 0 becomes 1.
            ' Other text is replaced with the last saved value. A number too large for CInt throws
            ' and is logged, and the box keeps what was typed.
            If IsNumeric(txtRngHigh.Text) Then
                SearchHighID = CInt(txtRngHigh.Text)
                If SearchHighID < 1 Then SearchHighID = 1
                If SearchHighID > 127 Then SearchHighID = 127
            End If
            txtRngHigh.Text = SearchHighID
        Catch ex As Exception
            Logger.LogEvent(LogType.ErrorMsg, 1, mModName & "." & mProcName & ":" & ex.Message)
        End Try
        mProcName = sProcedures.Pop
    End Sub

    Private Sub txtRngLow_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        sProcedures.Push(mProcName)
        mProcName = System.Reflection.MethodInfo.GetCurrentMethod.Name
        Try
            ' Same clamping as the high bound: numeric text is limited to 1..127 and saved, and
            ' anything else is overwritten with the saved low bound.
            If IsNumeric(txtRngLow.Text) Then
                SearchLowID = CInt(txtRngLow.Text)
                If SearchLowID < 1 Then SearchLowID = 1
                If SearchLowID > 127 Then SearchLowID = 127
            End If
            txtRngLow.Text = SearchLowID
        Catch ex As Exception
            Logger.LogEvent(LogType.ErrorMsg, 1, mModName & "." & mProcName & ":" & ex.Message)
        End Try
        mProcName = sProcedures.Pop
    End Sub

    Private Sub cmdSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSearch.Click
        Dim sCount As Integer
        Try
            sProcedures.Push(mProcName)
            mProcName = System.Reflection.MethodInfo.GetCurrentMethod.Name
            ' The button caption doubles as the state: "Search" starts a scan, and any other
            ' caption, which is "Stop" during a scan, ends it. Because SearchPort pumps messages
            ' with DoEvents, a Stop click re-enters this handler while the first call is still
            ' inside SearchPort.
            If cmdSearch.Text = "Search" Then
                Try
                    ' Text that is empty or not a number throws here and lands in the catch, which
                    ' shows the same message.
                    ' Both bounds are checked, before the form switches to the running search.
                    Dim TestNum As Int16 = Convert.ToInt16(txtRngHigh.Text)
                    Dim TestLow As Int16 = Convert.ToInt16(txtRngLow.Text)
                    ' Either bound outside 1..127 rejects the request. The bounds may be given in
                    ' either order.
                    If TestNum < 1 Or TestNum > 127 Or TestLow < 1 Or TestLow > 127 Then
                        MsgBox("Invalide device address: Range = 1 to 127.", MsgBoxStyle.Exclamation)
                        txtRngHigh.Text = SearchHighID
                        txtRngLow.Text = SearchLowID
                        txtRngHigh.Focus()
                        mProcName = sProcedures.Pop
                        Exit Sub
                    End If
                Catch ex As Exception
                    MsgBox("Invalide device address: Range = 1 to 127.", MsgBoxStyle.Exclamation)
                    txtRngHigh.Text = SearchHighID
                    txtRngLow.Text = SearchLowID
                    txtRngHigh.Focus()
                    Logger.LogEvent(LogType.ErrorMsg, 1, mModName & "." & mProcName & ":" & ex.Message)
                    mProcName = sProcedures.Pop()
                    Exit Sub
                End Try

                TabControl1.SelectedIndex = 1
                bAbort = False
                cmdSearch.Text = "Stop"
                cmdClose.Enabled = False
                lblFound.Text = ""
                Cursor.Current = Cursors.WaitCursor 'set hourglass
                sCount = 1
                ' Number of addresses to probe, with the bounds in either order: low 10 and high 3
                ' give |3 - 10| + 1 = 8, which becomes the progress bar maximum.
                sCount = sCount * (Math.Abs(CInt(txtRngHigh.Text) - CInt(txtRngLow.Text)) + 1)

                ProgressBar1.Maximum = sCount
                ProgressBar1.Value = 0
                ProgressBar1.Refresh()
                lblStatus.Text = "Searching " & cmbPorts.SelectedItem & " ...."
                Me.Refresh()
                SearchPort(cmbPorts.SelectedItem)
                ' SearchPort sets bAbort back to False when it returns without error. So this
                ' branch runs after a finished search and after a stopped one, and in both cases
                ' it closes the form.
                If Not bAbort Then
                    lblStatus.Text = "Search Complete."
                    cmdSearch.Text = "Back"
                    cmdClose.Enabled = True
                    bAbort = True
                    Me.Close()
                End If
            Else
                ' Reached by re-entry from the SearchPort loop. Setting bAbort makes that loop end
                ' on its next pass.
                bAbort = True
                cmdSearch.Text = "Search"
                cmdClose.Enabled = True
            End If
            mProcName = sProcedures.Pop
        Catch ex As Exception

        End Try
    End Sub
    Private Sub SearchPort(ByVal Port As String)
        Try
            Dim bStat As Boolean
            Dim foundcnt As Integer = 0
            Dim t1 As New Thread(AddressOf SearchItems)
            Dim CommTries As Object
            Try
                sProcedures.Push(mProcName)
                mProcName = System.Reflection.MethodInfo.GetCurrentMethod.Name
            Catch ex As Exception
                MsgBox(ex.ToString & " " & ex.StackTrace)
            End Try
            ' Puts the bounds in ascending order for the worker: high 5 and low 20 give LID 5 and
            ' HID 20.
            If CInt(txtRngHigh.Text) >= CInt(txtRngLow.Text) Then
                HID = CInt(txtRngHigh.Text)
                LID = CInt(txtRngLow.Text)
            Else
                HID = CInt(txtRngLow.Text)
                LID = CInt(txtRngHigh.Text)
            End If

            ' The link is closed first so the new port name, DTR and echo settings take effect on
            ' the Open below.
            If ComObj.IsOpen Then
                ComObj.Close()
            End If
            ComObj.PortName = Port
            ComObj.Dtr = True
            ComObj.Echo = mEcho
            sPort = Port
            bStat = ComObj.Open
            ' If the port fails to open, the worker never starts and the method goes straight to
            ' cleanup.
            If ComObj.IsOpen Then
                t1.Start()
                My.Application.DoEvents()

                bSearchDone = False
                ' Runs on the UI thread while the worker probes. DoEvents keeps the form
                ' responsive so Stop can be clicked.
                Do Until bSearchDone
                    My.Application.DoEvents()
                    CommTries = ComObj.ComTries * (iProgress - 1) + ComObj.CommErrorTries
                    If CommTries < 1 Then CommTries = 1

                    ProgressBar1.Value = iProgress
                    ProgressBar1.Refresh()
                    Me.Refresh()
                    ' The hit list is rebuilt only when the number of found controllers changes,
                    ' with one line per controller showing its port and address.
                    If dFound.Count > 0 And dFound.Count <> foundcnt Then
                        foundcnt = dFound.Count()
                        lblFound.Text = ""
                        For cnt As Integer = 0 To dFound.Count - 1
                            lblFound.Text &= vbCrLf & "Found controller on " & dFound.Item(cnt).mPort & " with addr. of " & dFound.Item(cnt).mID
                        Next
                        Me.Refresh()
                    End If
                    If bAbort Then bSearchDone = True

                Loop

            End If
            ' Stops the worker when the loop ended by Stop rather than by the worker finishing.
            t1.Abort()
            If ComObj.IsOpen Then
                ComObj.Close()
            End If
            t1 = Nothing
            bAbort = False
            mProcName = sProcedures.Pop
        Catch ex As Exception
            MsgBox("Search error: " & ex.Message, MsgBoxStyle.Critical, mModName & "." & mProcName)
            If ComObj IsNot Nothing Then ComObj.Close()
            Logger.LogEvent(LogType.DebugMsg, 1, mModName & "." & mProcName & ":" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Worker-thread body. It walks LID to HID inclusive, skips any address already held by a
    ''' controller in dFound, and probes the rest one at a time. Finishing the range closes the port
    ''' and sets bSearchDone, which releases the UI loop.
    ''' </summary>
    Private Sub SearchItems()
        Try
            Dim chk As Boolean
            For lctr As Integer = LID To HID
                chk = False
                If dFound.Count > 0 Then
                    For pctr As Integer = 0 To dFound.Count - 1
                        If dFound.Item(pctr).mID = lctr Then chk = True
                    Next
                End If
                If Not chk Then
                    Call SearchForCtrlrID(lctr)
                End If
            Next
            ComObj.Close()
            bSearchDone = True
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Probes one address. It raises iProgress, sets the link's device address and reads the
    ''' firmware string, then the ID. A reply of three or more characters without a comm error
    ''' counts as a controller. A comm error or a short reply closes the port, waits 100 ms and
    ''' reopens it.
    ''' </summary>
    Private Sub SearchForCtrlrID(ByVal I As Integer)
        Try
            Dim mFirmware, mID As String
            Dim mDevice As Object
            Dim cnt As Integer
            iProgress += 1
            cnt = 0
            ' A hit sets cnt to 3 and a failure adds 1, so either outcome leaves cnt at 1 or more,
            ' and the loop makes one attempt per address.
            Do While cnt < 1
                My.Application.DoEvents()
                ComObj.DevAddress = I

                mFirmware = ComObj.ReadFirmware()
                If Not ComObj.ComError Then
                    mID = ComObj.ReadId()
                    ' The length test already rules out the empty string; firmware shorter than
                    ' three characters is treated as no reply.
                    If mFirmware <> "" And mFirmware.Length > 2 Then
                        mDevice = New OpcDevice(mFirmware)
                        If I <> 0 Then

                            mDevice.mPort = sPort
                            mDevice.mID = I
                            ' A controller that reports the OPTLOOPS ID gets the door and ambient
                            ' probe flags that AddFoundController reads.
                            If mID = OPTLOOPS Then
                                mDevice.mDoorStat = True
                                mDevice.mAmbientProbStat = True
                            End If
                            ' The dialog decides whether the controller goes into the device list,
                            ' but it is added to dFound either way, so later passes skip its
                            ' address.
                            ValidateFoundController(mDevice, mFirmware)
                            dFound.Add(mDevice)
                        End If
                        ' A unit answering at 0, the unconfigured address, is not listed, but its
                        ' address is done all the same.
                        cnt = 3
                    Else
                        cnt += 1
                        ComObj.Close()
                        System.Threading.Thread.Sleep(100)
                        ComObj.Open()
                    End If
                Else
                    cnt += 1
                    ComObj.Close()
                    System.Threading.Thread.Sleep(100)
                    ComObj.Open()
                End If
            Loop
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Shows dlgChgFrzAddr for a found controller with the device list, its address and its port,
    ''' so the user can keep or change the address. Cancel returns False and leaves the device list
    ''' untouched; otherwise it returns True after the address step. The caller does not use the
    ''' result.
    ''' </summary>
    Private Function ValidateFoundController(ByVal mDevice As OpcDevice, ByVal Firmware As String) As Boolean

        Dim dlg As New dlgChgFrzAddr
        dlg.DeviceList = dList
        dlg.FreezerAddress = CInt(mDevice.mID)
        dlg.Port = mDevice.mPort
        Dim res As DialogResult = dlg.ShowDialog()
        If res = Windows.Forms.DialogResult.Cancel Then
            dlg.Dispose()
            dlg = Nothing
            Return False
        End If

        ' The dialog's AddressChange chooses the path. An unchanged address goes straight to
        ' AddFoundController under the address that was probed.
        If dlg.AddressChange Then
            If Not ComObj.ChangeAddress(CShort(dlg.FreezerAddress)) Then
                mDevice.mID = CStr(dlg.FreezerAddress)
                Call AddFoundController(mDevice, Firmware)
            End If
        Else
            Call AddFoundController(mDevice, Firmware)
        End If
        dlg.Dispose()
        dlg = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Adds a found controller to dList. It is skipped when an entry whose name is not "none"
    ''' already has the same port and address, or when the list already holds 30 entries. The new
    ''' entry is a fresh OpcDevice keyed from the list size, carrying the firmware, address and echo
    ''' setting, plus a fixed set of Loops.
    ''' </summary>
    Private Sub AddFoundController(ByVal mDevice As OpcDevice, ByVal Firmware As String)
        Dim DevNum As Integer = 0
        Try
            sProcedures.Push(mProcName)
            mProcName = System.Reflection.MethodInfo.GetCurrentMethod.Name
        Catch ex As Exception
            MsgBox(ex.ToString & " " & ex.StackTrace)
        End Try
        Try
            For cnt As Integer = 0 To dList.Count - 1
                If dList.Item(cnt).mDevName <> "none" And dList.Item(cnt).mPort = mDevice.mPort And _
                    dList.Item(cnt).mID = mDevice.mID Then
                    'we already have this controller in our database.
                    mProcName = sProcedures.Pop
                    Exit Sub
                End If
            Next
            If dList.Count >= 30 Then
                'too many
                mProcName = sProcedures.Pop
                Exit Sub
            End If

            ' The display name comes from the address, so address 12 becomes "Freezer 12". The
            ' device key counts on from the list size, so a list of 4 yields "Dev5".
            Dim DevName As String = "Freezer " & mDevice.mID
            Dim cntr As Integer = 1
            Dim tDevice As Object = New OpcDevice("Dev" & (dList.Count + 1).ToString)
            tDevice.mPort = mDevice.mPort
            tDevice.mFirmware = Firmware
            tDevice.mID = mDevice.mID
            tDevice.mName = DevName
            tDevice.mEcho = mEcho
            ' ID, Version and Serial Num are ReadOnce loops on commands 1 to 3, read a single time
            ' rather than on every scan.
            Dim tlp As Loops
            tlp = New Loops 'need to create an instance of the Loops object
            tlp.Name = "ID"
            tlp.RW = 1
            tlp.ScanTime = 10
            tlp.Command = 1 'for future use
            tlp.Units = "" 'no units
            tlp.UnitFlag = False 'Units not used
            tlp.ReadOnce = True
            tDevice.devloops.add(tlp)

            tlp = New Loops 'need to create an instance of the Loops object
            tlp.Name = "Version"
            tlp.RW = 1
            tlp.ScanTime = 10
            tlp.Command = 2 'for future use
            tlp.Units = "" 'no units
            tlp.UnitFlag = False 'Units not used
            tlp.ReadOnce = True
            tDevice.devloops.add(tlp)

            tlp = New Loops 'need to create an instance of the Loops object
            tlp.Name = "Serial Num"
            tlp.RW = 1
            tlp.ScanTime = 10
            tlp.Command = 3 'for future use
            tlp.Units = "" 'no units
            tlp.UnitFlag = False 'Units not used
            tlp.ReadOnce = True
            tDevice.devloops.add(tlp)

            ' The sensor and alarm loops that follow are not ReadOnce and have their own ScanTime.
            ' Temp, Probe2, Probe3 and the two alarm limits carry degrees Celsius units.
            Dim sanum As String = ""
            tlp = New Loops 'need to create an instance of the Loops object
            tlp.Name = sanum & "Temp"
            tlp.RW = 3
            tlp.ScanTime = 0
            tlp.Command = 0 'for future use
            tlp.Units = Chr(176) & "C" 'degrees C 
            tlp.UnitFlag = True 'Units used
            tlp.ReadOnce = False
            tDevice.devloops.add(tlp)

            tlp = New Loops 'need to create an instance of the Loops object
            tlp.Name = sanum & "Probe2"
            tlp.RW = 1
            tlp.ScanTime = 4
            tlp.Command = 4 'for future use
            tlp.Units = Chr(176) & "C" 'degrees C 
            tlp.UnitFlag = True 'Units used
            tlp.ReadOnce = False
            tDevice.devloops.add(tlp)

            tlp = New Loops 'need to create an instance of the Loops object
            tlp.Name = sanum & "Probe3"
            tlp.RW = 1
            tlp.ScanTime = 4
            tlp.Command = 5 'for future use
            tlp.Units = Chr(176) & "C" 'degrees C 
            tlp.UnitFlag = True 'Units used
            tlp.ReadOnce = False
            tDevice.devloops.add(tlp)

            tlp = New Loops 'need to create an instance of the Loops object
            tlp.Name = sanum & "Fault"
            tlp.RW = 1
            tlp.ScanTime = 4
            tlp.Command = 6 'for future use
            tlp.Units = "" 'no units
            tlp.UnitFlag = False 'Units not used
            tlp.ReadOnce = False
            tDevice.devloops.add(tlp)

            tlp = New Loops 'need to create an instance of the Loops object
            tlp.Name = sanum & "AlrmHi"
            tlp.RW = 3
            tlp.ScanTime = 5
            tlp.Command = 11 'for future use
            tlp.Units = Chr(176) & "C"
            tlp.UnitFlag = True 'Units used
            tlp.ReadOnce = False
            tDevice.devloops.add(tlp)

            tlp = New Loops 'need to create an instance of the Loops object
            tlp.Name = sanum & "AlrmLo"
            tlp.RW = 3
            tlp.ScanTime = 5
            tlp.Command = 14 'for future use
            tlp.Units = Chr(176) & "C"
            tlp.UnitFlag = True 'Units used
            tlp.ReadOnce = False
            tDevice.devloops.add(tlp)

            tlp = New Loops 'need to create an instance of the Loops object
            tlp.Name = sanum & "Remote"
            tlp.RW = 3
            tlp.ScanTime = 10
            tlp.Command = 12 'for future use
            tlp.Units = "" 'no units
            tlp.UnitFlag = False 'Units not used
            tlp.ReadOnce = False
            tDevice.devloops.add(tlp)

            ' Door and Ambien loops exist only for controllers flagged from the OPTLOOPS ID, so
            ' such a device gets 12 loops and the others 10.
            If mDevice.mDoorStat Then
                tlp = New Loops 'need to create an instance of the Loops object
                tlp.Name = sanum & "Door"
                tlp.RW = 1
                tlp.ScanTime = 5
                tlp.Command = 15 'for future use
                tlp.Units = ""
                tlp.UnitFlag = False 'Units not used
                tlp.ReadOnce = False
                tDevice.devloops.add(tlp)

                tlp = New Loops 'need to create an instance of the Loops object
                tlp.Name = sanum & "Ambien"
                tlp.RW = 1
                tlp.ScanTime = 5
                tlp.Command = 16 'for future use
                tlp.Units = Chr(176) & "C"
                tlp.UnitFlag = True 'Units used
                tlp.ReadOnce = False
                tDevice.devloops.add(tlp)
            End If
            Dim Item As CommandIndex.CommandIndex = New CommandIndex.CommandIndex
            ' mloopcount is set after the last loop is added so it matches the final list, 10 or
            ' 12.
            tDevice.mloopcount = tDevice.devloops.count
            dList.Add(tDevice)
        Catch ex As Exception
            MsgBox(ex.ToString)
            Logger.LogEvent(LogType.ErrorMsg, 1, mModName & "." & mProcName & ":" & ex.Message)
        End Try
        Try
            mProcName = sProcedures.Pop
        Catch ex As Exception
            MsgBox(ex.ToString & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Must be set before a search, because AddFoundController and the address dialog read this
    ''' list and AddFoundController extends it. It is the same list object the caller passed in.
    ''' </summary>
    Public Property DeviceList() As List(Of OpcDevice)
        Get
            Return dList
        End Get
        Set(ByVal value As List(Of OpcDevice))
            dList = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before Search is pressed, because SearchPort reconfigures and opens this link
    ''' and the worker probes through it.
    ''' </summary>
    Public WriteOnly Property ComObject() As SybetraComm.U360
        Set(ByVal value As SybetraComm.U360)
            ComObj = value
        End Set
    End Property

    ''' <summary>
    ''' Echo setting that is applied to the link when a search starts and copied into each new
    ''' device entry. The checkbox below updates it.
    ''' </summary>
    Public Property Echo() As Boolean
        Get
            Return mEcho
        End Get
        Set(ByVal value As Boolean)
            mEcho = value
        End Set
    End Property

    ''' <summary>
    ''' A checkbox change takes effect at the next search, when SearchPort copies mEcho to the link.
    ''' </summary>
    Private Sub CheckEcho_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckEcho.CheckedChanged
        mEcho = CheckEcho.Checked
    End Sub

End Class
