' A tabbed, step-by-step dialog that adds a device to a device list supplied by the caller. It
' handles a freezer, a shaker or CO2 incubator, a serial Universal Controller found by ID or by
' scanning IDs 1 to 30, or a Universal Controller reached by IP address, and it also edits the
' loop names and units of a listed freezer. The caller sets DeviceList1, the controller reference
' and EditStep before showing the form, because Load reads them, and reads Cancel, Search and
' Device after the form hides itself. Next and Back move between tab pages by keeping mStep equal
' to mEditStep minus one, while Finish acts on mEditStep. Each Add helper copies the shared mCtrlr
' into a new OpcDevice and appends it to dList1, which a background scan thread also writes to
' while a timer reports its progress.
Imports System.Threading

Public Class frmWizard

    ''' <summary>
    ''' Inclusive bounds that UpdateID checks before asking a freezer to change its address, so 0 or
    ''' 128 draws a range message instead of a device call.
    ''' </summary>
    Const MINID As Integer = 1
    Const MAXID As Integer = 127

    ''' <summary>
    ''' Holds the device being added or edited. The add paths overwrite its fields and pass it to
    ''' the Add helpers, which copy those fields into a fresh OpcDevice, and the caller reads it
    ''' back through Device.
    ''' </summary>
    Private mCtrlr As New OpcDevice("none")
    ''' <summary>
    ''' dList1 is the caller's own list: entries are appended to it in place and searched for names,
    ''' IDs, ports and IP addresses, and an entry whose mDevName is "none" counts as a free slot.
    ''' </summary>
    Private dList1 As List(Of OpcDevice), dlist2 As List(Of OpcDevice)
    ''' <summary>
    ''' Numbers the wizard page from 1 and tells cmdFinish what to do: 2 adds by serial port, 3 adds
    ''' a Universal Controller by ID or by scan, 5 saves loop names, 6 adds by IP address.
    ''' </summary>
    Private mEditStep As Integer = 1
    Private mDevType As String = "none"
    ''' <summary>
    ''' Index into dList1 of the device whose loops the grid page shows and saves.
    ''' </summary>
    Private mSelDevice As Integer
    Private mPort As String
    ''' <summary>
    ''' mCancel starts True, so hiding the form without reaching the end of Finish, or without a
    ''' scan that runs through, reports Cancel to the caller.
    ''' </summary>
    Private mCancel As Boolean = True, mSearch As Boolean = False
    ''' <summary>
    ''' Set only by UpdateID, on the branch that records a new freezer address.
    ''' </summary>
    Private mAddressChanged As Boolean = False, mAddress As String
    ''' <summary>
    ''' Zero-based TabControl1 page index; Next and Back select their action on it, and every move
    ''' keeps it at mEditStep minus one.
    ''' </summary>
    Private mStep As Integer = 0

    ''' <summary>
    ''' Each handler pushes the caller's mProcName onto sProcedures, sets its own name and pops the
    ''' old one at the end, so after a nested call such as cmdFinish into AddFoundController, later
    ''' log lines carry cmdFinish's name again.
    ''' </summary>
    Private mModName As String, mProcName As String = Nothing, sProcedures As New Stack(Of String)

    ''' <summary>
    ''' mbSearch is the flag shared between the UI thread and SearchThread: True while a scan runs,
    ''' cleared by Cancel to stop it or by the thread when done. miSearchID holds the ID being
    ''' probed, for Timer1_Tick to show.
    ''' </summary>
    Private mbSearch As Boolean = False, moSearchThrd As Threading.Thread, miSearchID As Integer = 1

    ''' <summary>
    ''' Sets the same field as the Device property; if it is given Nothing, Load hides the form at
    ''' once.
    ''' </summary>
    Public Sub SetCtrlrRef(ByVal Ref As OpcDevice)
        mCtrlr = Ref
    End Sub

    Public ReadOnly Property Cancel() As Boolean
        Get
            Return mCancel
        End Get
    End Property

    ''' <summary>
    ''' True only when no unconfigured freezer answered and the user chose Yes to look for
    ''' configured ones; Finish still closes the wizard.
    ''' </summary>
    Public ReadOnly Property Search() As Boolean
        Get
            Return mSearch
        End Get
    End Property

    ''' <summary>
    ''' Setting DevType checks the matching option button, which decides the branch that Next and
    ''' Finish take.
    ''' </summary>
    Public Property DevType() As String
        Get
            Return mDevType
        End Get
        Set(ByVal Value As String)
            mDevType = Value
            ' The comparison ignores case. Any value other than EXCELLA or ZALRANO selects the
            ' freezer option.
            If UCase(DevType) = "EXCELLA" Then
                optExcella.Checked = True
            ElseIf UCase(DevType) = "ZALRANO" Then
                optDalnoVan.Checked = True
            Else
                optFreezer.Checked = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lines the page and the buttons up with mEditStep, then fills the port list and preselects
    ''' the port the device already uses.
    ''' </summary>
    Private Sub frmWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        mModName = Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name
        mProcName = Reflection.MethodInfo.GetCurrentMethod.Name
        ' Set once the window exists: Mono sizes a window made without a control box as if it had
        ' no title bar, and takes the title bar from its client area.
        Me.ControlBox = False

        If mCtrlr Is Nothing Then       'this should not happen
            Me.Hide()
            Exit Sub
        End If

        Me.Top = 160
        Me.Left = 180
        ' The tab strip is flattened to fixed one-pixel-high items, so only the wizard's own
        ' buttons change pages.
        Me.TabControl1.Appearance = TabAppearance.FlatButtons
        Me.TabControl1.Multiline = False
        Me.TabControl1.SizeMode = TabSizeMode.Fixed
        Me.TabControl1.ItemSize = New Size(0, 1)        'hide tab labels
        Me.Refresh()                    ' needed to display the containing page correctly

        ' The page follows the entry step; EditStep 4, for example, opens tab index 3.
        mStep = mEditStep - 1

        Me.TabControl1.SelectedIndex = mStep

        ' Only steps 1, 3 and 4 set the buttons here; any other entry step keeps the states set in
        ' the designer.
        Select Case mEditStep           'enable/disable control buttons
            Case 1
                Me.cmdNext.Visible = True
                Me.cmdBack.Visible = False
                Me.cmdBack.Enabled = False
                Me.cmdNext.Enabled = True
                Me.cmdFinish.Enabled = False
            Case 3
                Me.cmdNext.Enabled = True
                Me.cmdFinish.Enabled = True
            Case 4
                Me.cmdBack.Enabled = True
                Me.cmdNext.Visible = True
                Me.cmdBack.Enabled = False
                ' Next leads a freezer on to its loop names and units.
                Me.cmdNext.Enabled = optFreezer.Checked
                Me.cmdFinish.Enabled = True
                ' Only the edit step loads the device's current name; at other steps Finish checks
                ' whatever txtCtrlName holds against dList1.
                Me.txtCtrlName.Text = mCtrlr.mName
        End Select

        ' The stored port is preselected only if FillPortsComboBox listed it. A port that failed
        ' to open, or one held in the freezer or UC port lists, leaves the selection empty.
        mPort = mCtrlr.mPort
        Me.txtID.Text = mCtrlr.mID
        FillPortsComboBox()
        cmbPort.SelectedIndex = -1              'selec none
        For i As Integer = 0 To cmbPort.Items.Count - 1        ' assert com port
            If cmbPort.Items(i) = mPort Then
                cmbPort.SelectedIndex = i   'set new selected item
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lists each serial port that is in neither SybetraCfg.ULTFreezerPorts nor SybetraCfg.UCPorts
    ''' and that can be opened and closed right now. A port that throws on Open, such as one already
    ''' in use, is left out with no message.
    ''' </summary>
    Private Sub FillPortsComboBox()
        cmbPort.Items.Clear()               'start with no items
        Dim strName As String
        For Each strName In My.Computer.Ports.SerialPortNames
            If Not SybetraCfg.ULTFreezerPorts.Contains(strName) And Not SybetraCfg.UCPorts.Contains(strName) Then
                Try
                    Dim oSerPort As New System.IO.Ports.SerialPort
                    oSerPort.PortName = strName
                    oSerPort.Open()
                    oSerPort.Close()
                    oSerPort.Dispose()
                    cmbPort.Items.Add(strName)   'put in list if exists
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Process commandkeys
    ''' </summary>
    ''' <param name="msg">The Message</param>
    ''' <param name="keyData">The Keys</param>
    ''' <returns>value of base.processscmdkey</returns>
    ''' <remarks>Overrides and implements method defined in the parent.  Intercepts certain key sequences, otherwise passes through
    ''' to parent.</remarks>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' Ctrl+Tab and Ctrl+Shift+Tab would switch TabControl1 pages directly, bypassing the
        ' button logic that keeps mStep, mEditStep and the buttons in step; returning True
        ' swallows them.
        Select Case keyData         ' disable ctrl-tab, ctrl-shift-tab
            Case Keys.Control Or Keys.Tab, Keys.Control Or Keys.Shift Or Keys.Tab
                Return True         'return "keystroke handled"
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)  'let parent handle it
    End Function

    ''' <summary>
    ''' During a scan, clearing mbSearch stops SearchThread before its next ID. Join waits at most
    ''' five seconds, so a probe still in progress can outlast the wait, and mCancel is not touched
    ''' on this path.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        sProcedures.Push(mProcName)
        mProcName = Reflection.MethodInfo.GetCurrentMethod.Name
        If mbSearch Then
            mbSearch = False
            moSearchThrd.Join(5000)
            Me.Hide()
            Exit Sub
        Else
            mCancel = True
            Me.Hide()

            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Info, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File, mModName + "." + mProcName + ":Closed.")
        End If
        mProcName = sProcedures.Pop
    End Sub

    ''' <summary>
    ''' Acts on the page shown (mStep) rather than on mEditStep. From the first page it picks the
    ''' next page from the chosen device option, from the port page only a Universal Controller
    ''' moves on, and from step 4's page a freezer moves to the loop grid. Exceptions are logged and
    ''' nothing else is done.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        Dim strName As String, sName2 As String
        sProcedures.Push(mProcName)
        mProcName = Reflection.MethodInfo.GetCurrentMethod.Name

        Try

            Select Case mStep
                Case 0       'Has to be Typ or Firmware page so enable back button
                    If optExcella.Checked Then
                        ' With an empty port list the user is told and the form hides, reporting
                        ' Cancel.
                        If cmbPort.Items.Count = 0 Then
                            MsgBox("There are no available Com Ports to add another unit.", MsgBoxStyle.OkOnly, "SFI OPC Server Configuration")
                            mCancel = True
                            Me.Hide()
                        End If
                        mEditStep = 2
                        Label5.Text = "Shaker"
                        cmdBack.Visible = True
                        cmdBack.Enabled = True
                        cmdNext.Enabled = False
                        cmdFinish.Enabled = True
                        chkEcho.Visible = False
                    ElseIf optDalnoVan.Checked Then
                        If cmbPort.Items.Count = 0 Then
                            MsgBox("There are no available Com Ports to add another unit.", MsgBoxStyle.OkOnly, "SFI OPC Server Configuration")
                            mCancel = True
                            Me.Hide()
                        End If
                        mEditStep = 2
                        Label5.Text = "CO2Incubator"
                        cmdBack.Visible = True
                        cmdBack.Enabled = True
                        cmdNext.Enabled = False
                        cmdFinish.Enabled = True
                        chkEcho.Visible = False
                    ElseIf optFreezer.Checked Then
                        ' Freezer ports that FillPortsComboBox left out are appended here, so the
                        ' freezer choice offers the free ports plus every configured freezer port,
                        ' whether or not it opens.
                        For Each strName In SybetraCfg.ULTFreezerPorts
                            cmbPort.Items.Add(strName)
                        Next
                        If cmbPort.Items.Count = 0 Then
                            MsgBox("There are no available Com Ports to add another unit.", MsgBoxStyle.OkOnly, "SFI OPC Server Configuration")
                            mCancel = True
                            Me.Hide()
                        End If
                        mEditStep = 2
                        Label5.Text = "ULT Freezer"
                        cmdBack.Visible = True
                        cmdBack.Enabled = True
                        cmdNext.Enabled = False
                        cmdFinish.Enabled = True
                        chkEcho.Checked = True
                        chkEcho.Visible = False
                    ElseIf optUC.Checked = True Then
                        ' As for freezers, the configured UC ports are appended to the free ports
                        ' before the empty check.
                        For Each sName2 In SybetraCfg.UCPorts
                            cmbPort.Items.Add(sName2)
                        Next
                        If cmbPort.Items.Count = 0 Then
                            MsgBox("There are no available Com Ports to add another unit.", MsgBoxStyle.OkOnly, "UC OPC Server Configuration")
                            mCancel = True
                            Me.Hide()
                        End If
                        mEditStep = 2
                        Label5.Text = "Universal Controller"
                        cmdBack.Visible = True
                        cmdBack.Enabled = True
                        cmdNext.Enabled = True
                        cmdFinish.Enabled = False
                        chkEcho.Checked = True
                        chkEcho.Visible = False
                        ' Preselects find-by-ID and clears the ID that Load copied from the
                        ' current device, so the user has to type one.
                        optUCFind.Checked = True
                        txtID.Text = ""

                    ElseIf optTCP.Checked = True Then
                        ' The IP path skips the port page and goes to step 6, tab index 5; Finish
                        ' stays disabled until txtIPAddr_TextChanged sees text.
                        mEditStep = 6
                        Label5.Text = "Universal Controller"
                        cmdBack.Visible = True
                        cmdBack.Enabled = True
                        cmdNext.Enabled = False
                        cmdFinish.Visible = True
                        cmdFinish.Enabled = False

                        txtIPAddr.Text = ""

                    End If
                    mStep = mEditStep - 1
                    TabControl1.SelectedIndex = mStep

                ' From the port page only a Universal Controller goes on, to step 3. For the other
                ' types nothing happens here, and Finish on this page completes the add with
                ' mEditStep still 2.
                Case 1
                    If optUC.Checked = True Then
                        cmdNext.Enabled = False
                        cmdFinish.Enabled = True
                        mEditStep = 3
                        mStep = mEditStep - 1
                        TabControl1.SelectedIndex = mStep
                        Exit Select
                    End If

                Case 2          'Port Page takes step 3
                    Exit Select

                Case 3          ' terminate on Add
                    ' From step 4's page (index 3) a freezer moves to the grid, step 5; other
                    ' device types stay on the page.
                    If optFreezer.Checked Then
                        mEditStep = 5   ' go to variables datagrid page
                        mStep = 4
                        Me.TabControl1.SelectedIndex = mStep
                        Me.cmdNext.Enabled = False
                        Me.cmdBack.Enabled = True
                        Me.cmdFinish.Enabled = True
                        Me.cmdCancel.Focus()
                        Dim iRowCount As Integer
                        iRowCount = 0
                        ' Back from the grid leaves its rows; they are filled again here.
                        DataGridView1.Rows.Clear()
                        ' Only loops with UnitFlag set get a row, and column 2 keeps each loop's
                        ' index in DevLoops so Finish can write the edits back. For a freezer
                        ' built by AddFoundController, the rows are Temp, Probe2, Probe3, AlrmHi
                        ' and AlrmLo with indexes 3, 4, 5, 7 and 8, plus Ambien at 11 when door
                        ' status was set.
                        For ii As Integer = 0 To dList1(mSelDevice).DevLoops.Count - 1
                            If dList1(mSelDevice).DevLoops(ii).UnitFlag Then
                                DataGridView1.Rows.Add()
                                DataGridView1.Item(0, iRowCount).Value = dList1(mSelDevice).DevLoops(ii).Name    'dList1(i) is controller object - has reference to controller loops
                                DataGridView1.Item(1, iRowCount).Value = dList1(mSelDevice).DevLoops(ii).Units
                                DataGridView1.Item(2, iRowCount).Value = ii.ToString
                                iRowCount = iRowCount + 1
                            End If
                        Next
                        ' Selecting and then deselecting the first cell leaves no cell
                        ' highlighted. With no rows, Item(0, 0) throws and the Catch logs it,
                        ' after the page has already changed.
                        DataGridView1.Item(0, 0).Selected = True
                        DataGridView1.Item(0, 0).Selected = False
                        Exit Select

                    End If
                ' On the grid page, Next only keeps mStep at 4.
                Case 4           ' terminate if cancel
                    mStep = 4
                    Exit Select

                ' From the IP page, Next moves to step 3, tab index 2, and enables Finish.
                Case 5
                    If optTCP.Checked = True Then

                        cmdNext.Enabled = False
                        cmdFinish.Enabled = True
                        mEditStep = 3
                        mStep = mEditStep - 1
                        TabControl1.SelectedIndex = mStep

                    End If

            End Select

        Catch ex As Exception
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Info, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File, mModName + "." + mProcName + ":" + ex.Message)
        End Try

        mProcName = sProcedures.Pop

    End Sub

    ''' <summary>
    ''' First requires that the name in txtCtrlName is unchanged or unused in dList1, and stores it
    ''' in mCtrlr; then it acts on mEditStep. Each branch that runs to the end clears mCancel and
    ''' hides the form, even when no device was found. Input errors and the start of a scan return
    ''' with the form still open.
    ''' </summary>
    Private Sub cmdFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFinish.Click

        Dim iNewID As Integer, sNewName As String = "", bMatchFound As Boolean
        sProcedures.Push(mProcName)
        mProcName = Reflection.MethodInfo.GetCurrentMethod.Name
        iNewID = 1
        sNewName = Me.txtCtrlName.Text

        ' A name equal to the device's own name passes, so editing without renaming works.
        ' GetControllerByName returning Nothing means no entry in dList1 has the name.
        If sNewName = mCtrlr.mName Or SybetraCfg.GetControllerByName(dList1, sNewName) Is Nothing Then       'valid new name
            mCtrlr.mName = sNewName
            Select Case mEditStep
                Case 2               'Add
                    If optFreezer.Checked Then      'need to do id verification
                        Dim iNewaddress, ii As Integer
                        Dim sVersion As String
                        Dim bError As Boolean

                        Dim oFreezer As New SybetraComm.U360  'create a comm object
                        ' The freezer is first addressed as 0, and its port and Echo setting are
                        ' taken from the form before Open.
                        mCtrlr.mID = 0      'freezers are uncconfigured at this point
                        mCtrlr.mPort = Me.cmbPort.Text
                        mCtrlr.mEcho = Me.chkEcho.Checked
                        iNewaddress = 1          'set new address to 1, search for free address
                        oFreezer.DevAddress = mCtrlr.mID
                        If oFreezer.IsOpen Then
                            oFreezer.Close()
                        End If
                        oFreezer.Echo = mCtrlr.mEcho
                        oFreezer.PortName = mCtrlr.mPort
                        oFreezer.Open()
                        bError = oFreezer.ComError
                        sVersion = oFreezer.ReadFirmware
                        ' A reply counts as a freezer only if there is no ComError and the
                        ' firmware string is longer than two characters.
                        If Not oFreezer.ComError And sVersion.Length > 2 Then          'found a freezer
                            'now verify it's a different freezer
                            ii = 0
                            ' Finds the lowest address that no dList1 entry of any type uses,
                            ' scanning again from the start after each clash. With IDs 1, 2 and 4
                            ' in the list, 1 clashes at once, then 2 clashes, and then 3 passes
                            ' the whole list, so the address is 3.
                            Do Until ii >= dList1.Count
                                If dList1(ii).mID <> iNewaddress Then       'it's the wrong address
                                    ii = ii + 1
                                Else
                                    iNewaddress = iNewaddress + 1
                                    ii = 0
                                End If
                            Loop
                            ' A False result from ChangeAddress is the branch that reports the new
                            ' address, stores it and adds the device; UpdateID reads the result
                            ' the same way.
                            If Not oFreezer.ChangeAddress(iNewaddress) Then
                                MsgBox("Unconfigured freezer found, address set to " & iNewaddress.ToString + ".", MsgBoxStyle.Information)
                                mCtrlr.mID = iNewaddress
                                AddFoundController(mCtrlr, sVersion)
                            End If
                        Else
                            'ask if want search for configured
                            If MsgBox("Unable to locate an unconfigured freezer.  Would you like to search for configured freezers?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "QUAVOVEX SFI Wizard") = MsgBoxResult.Yes Then
                                ' Yes only sets Search for the caller to read; this branch adds
                                ' nothing to dList1.
                                mSearch = True
                            End If
                        End If
                        oFreezer.Close()
                        oFreezer = Nothing
                    ElseIf optExcella.Checked Then
                        Dim oExcella As New clsExcellaDev(Me.cmbPort.Text)
                        mCtrlr.mPort = cmbPort.Text
                        mCtrlr.mID = 0  ' mID is unconfigured as it is newly added
                        ' The status is read after a two-second pause that blocks the UI thread.
                        System.Threading.Thread.Sleep(2000)
                        If oExcella.Status = "GOOD" Then
                            Dim jj, ii As Integer
                            'now verify it's a different shaker (check names)
                            'ONLY ONE SHAKER PER PORT AND BYPASS VERSION CHECK
                            jj = 0
                            ii = 1
                            ' Picks the lowest ID not held by a device whose type is SHAKER, in
                            ' any case; a device of another type with the same ID does not count.
                            ' With a freezer at 1 and shakers at 1 and 2, ID 1 is bumped by the
                            ' first shaker, 2 by the second, and 3 is used.
                            Do Until jj >= dList1.Count
                                If dList1(jj).mID <> ii Then       'it's the wrong address
                                    jj = jj + 1
                                ElseIf UCase(dList1(jj).mType) = "SHAKER" Then
                                    ii = ii + 1
                                    jj = 0
                                Else
                                    jj = jj + 1
                                End If
                            Loop
                            'assumes one shaker per port
                            mCtrlr.mID = ii
                            AddFoundExcella(mCtrlr, "Shaker")

                        Else
                            MsgBox("Unable to locate new controller.", MsgBoxStyle.Exclamation)
                        End If
                        oExcella.Dispose()
                        oExcella = Nothing

                    ElseIf optDalnoVan.Checked Then
                        Dim oDALNOVAN As New clsZalraNoDev(Me.cmbPort.Text)
                        mCtrlr.mPort = cmbPort.Text
                        mCtrlr.mID = 0  ' mID is unconfigured as it is newly added
                        System.Threading.Thread.Sleep(2000)
                        If oDALNOVAN.Status = "GOOD" Then
                            Dim jj, ii As Integer
                            jj = 0
                            ii = 1
                            ' Same search as the shaker branch, counting only CO2INCUBATOR
                            ' devices.
                            Do Until jj >= dList1.Count
                                If dList1(jj).mID <> ii Then       'it's the wrong address
                                    jj = jj + 1
                                ElseIf UCase(dList1(jj).mType) = "CO2INCUBATOR" Then
                                    ii = ii + 1
                                    jj = 0
                                Else
                                    jj = jj + 1
                                End If
                            Loop
                            mCtrlr.mID = ii
                            AddFoundExcella(mCtrlr, "CO2Incubator")
                        Else
                            MsgBox("Unable to locate new controller.", MsgBoxStyle.Exclamation)
                        End If
                        oDALNOVAN.Dispose()
                        oDALNOVAN = Nothing
                    End If

                Case 3
                    If optUC.Checked Then
                        If optUCFind.Checked Then        'finding specified controller
                            If Not IsNumeric(txtID.Text) Then
                                MsgBox("The Universal Controller ID must be a number from 1 to 30.", , "UC OPC Server Configuration")
                                Exit Sub        'abort finish, allow changes
                            End If
                            Dim iNewID1 As Integer
                            iNewID1 = txtID.Text
                            ' Both bounds are inclusive, so IDs 1 and 30 are accepted and 0 or 31
                            ' is refused.
                            If (iNewID1 < 1) Or (iNewID1 > 30) Then
                                MsgBox("The Universal Controller ID must be a number from 1 to 30.", , "UC OPC Server Configuration")
                                Exit Sub        'abort finish, allow changes
                            End If
                            ' GetUCControllerType probes the chosen port for that ID. Both Nothing
                            ' and "none" are treated as not found, and the form still hides
                            ' afterwards.
                            Dim sCtrlType As String = SybetraCfg.GetUCControllerType(cmbPort.Text, iNewID1)

                            If sCtrlType IsNot Nothing And sCtrlType <> "none" Then      'found the specified controller
                                mCtrlr.mPort = Me.cmbPort.Text
                                mCtrlr.mID = iNewID1
                                ' A serial controller gets an empty IP address and TCP port 0, so
                                ' AddFoundUC names it "SFI_" with no suffix.
                                mCtrlr.mIPAddr = ""
                                mCtrlr.mTCPPort = 0
                                mCtrlr.mFirmware = sCtrlType
                                mCtrlr.mType = "UnivCtrlr485"
                                AddFoundUC(mCtrlr)        'adds it to list 1
                            Else
                                MsgBox("Unable to locate new controller.", MsgBoxStyle.Exclamation)
                            End If

                        Else                'searching for all controllers
                            ' The search runs on a worker thread, with only Cancel left enabled.
                            ' Exit Sub keeps the form open while it runs; Timer1_Tick ends the
                            ' wizard as Finish does once the search is over.
                            mbSearch = True
                            Me.cmdFinish.Enabled = False
                            Me.cmdNext.Enabled = False
                            Me.cmdBack.Enabled = False
                            Me.cmdCancel.Enabled = True
                            ' The port is passed as the thread argument, so the scan keeps the
                            ' port chosen at its start even if the combo box changes.
                            moSearchThrd = New Thread(New ParameterizedThreadStart(AddressOf SearchThread))

                            moSearchThrd.Start(cmbPort.Text)

                            Me.lblSrchStatus.Text = "Searching for Controller ID 1 ..."
                            Me.lblSrchStatus.Visible = True
                            Me.Timer1.Enabled = True        'start periodic display update
                            Exit Sub

                        End If
                    End If
                Case 5
                    Dim strName As String
                    ' Every name is checked before any is saved, so one name longer than nine
                    ' characters leaves all loops unchanged and becomes the current cell for
                    ' editing.
                    For ii As Integer = 0 To DataGridView1.Rows.Count - 1
                        DataGridView1.CurrentCell = DataGridView1.Item(0, ii)
                        ' A cleared cell, with no value, reads as an empty name.
                        strName = DataGridView1.CurrentCell.Value & ""
                        If strName.Length > 9 Then
                            MsgBox("Loop name cannot exceed 9 characters.", MsgBoxStyle.Information)
                            Me.DataGridView1.CurrentCell.Selected = False
                            Me.DataGridView1.Rows(ii).Cells(0).Selected = True
                            Me.DataGridView1.CurrentCell = Me.DataGridView1.SelectedCells(0)
                            Exit Sub
                        End If
                    Next
                    'if every entry is OK, transfer updated values
                    For ii As Integer = 0 To DataGridView1.RowCount - 1
                        ' Column 2 holds the DevLoops index saved when the grid was filled, so row
                        ' order does not have to match loop order. A cleared name or unit is saved
                        ' as an empty string.
                        dList1(mSelDevice).DevLoops(DataGridView1.Item(2, ii).Value).Name = DataGridView1.Item(0, ii).Value & ""
                        dList1(mSelDevice).DevLoops(DataGridView1.Item(2, ii).Value).Units = DataGridView1.Item(1, ii).Value & ""
                    Next

                Case 6
                    If optTCP.Checked Then
                        Dim ii, jj, iNewid2 As Integer

                        'Check if address entered is already defined

                        For ii = 0 To dList1.Count - 1

                            ' An IP address already used by an occupied entry ends Finish with no
                            ' message and leaves the form open.
                            If dList1(ii).mDevName <> "none" And (dList1(ii).mIPAddr = txtIPAddr.Text) Then
                                Exit Sub
                            End If
                        Next

                        '  Loop through to find free slot

                        iNewid2 = -1
                        ' The device takes the first slot whose mDevName is "none", otherwise the
                        ' next index. With four entries and entry 1 marked "none" the slot is 1;
                        ' with all four in use it is 4. At 30 entries with no free slot, the add
                        ' is refused.
                        For jj = 0 To dList1.Count - 1

                            If dList1(jj).mDevName = "none" Then
                                iNewid2 = jj
                                Exit For
                            End If

                        Next

                        If iNewid2 < 0 Then
                            'there are no 'none' controllers
                            If dList1.Count >= 30 Then
                                MsgBox("Maximum allowable devices exceeded - cannot add new controller.", MsgBoxStyle.Information)
                                Exit Sub
                            Else
                                iNewid2 = dList1.Count
                            End If
                        End If

                        ' Called with the IP address, the slot, ID 1, TCP port 1001 and mCtrlr. On
                        ' True, the lines that follow set mCtrlr's port, ID, slot, address and
                        ' type before the add.
                        If SybetraCfg.GetUCTCPControllerInfo(txtIPAddr.Text, iNewid2, 1, 1001, mCtrlr) Then

                            mCtrlr.mPort = ""
                            mCtrlr.mID = 1      'mID is unconfigured as it is newly added
                            mCtrlr.mDevId = iNewid2
                            mCtrlr.mIPAddr = txtIPAddr.Text
                            mCtrlr.mTCPPort = 1001
                            mCtrlr.mType = "UnivCtrlrTCP"

                            AddFoundUC(mCtrlr)        'adds it to list 1

                        Else
                            MsgBox("Unable to locate new controller.", MsgBoxStyle.Exclamation)

                        End If

                    End If

            End Select
            ' Reached for every mEditStep once the name is accepted, so Cancel reads False even
            ' when nothing was added.
            mCancel = False

            Me.Hide()
        Else        ' name exists, prompt for new name
            MsgBox("The controller name already exists.  Please enter a unique name.", MsgBoxStyle.Exclamation)
            Me.txtCtrlName.SelectAll()
            Me.txtCtrlName.Focus()
        End If

        mProcName = sProcedures.Pop


    End Sub


    ''' <summary>
    ''' Maps the page shown to the step to return to: the port page goes to the type page, the UC
    ''' page to the port page, the grid to step 4 and the IP page to the type page. On other pages
    ''' mEditStep stays the same and the page is reset from it.
    ''' </summary>
    Private Sub cmdBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        sProcedures.Push(mProcName)
        mProcName = Reflection.MethodInfo.GetCurrentMethod.Name

        Try

            Select Case mStep

                Case (1)
                    Me.cmdBack.Enabled = False
                    Me.cmdNext.Enabled = True
                    Me.cmdFinish.Enabled = False

                    mEditStep = 1


                Case (2)
                    Me.cmdNext.Enabled = True
                    Me.cmdFinish.Enabled = False
                    mEditStep = 2

                Case (4)

                    ' Back from the grid also restores Next's caption.
                    Me.cmdNext.Text = "Next"
                    Me.cmdNext.Enabled = True
                    Me.cmdFinish.Enabled = True
                    Me.cmdBack.Enabled = False

                    mEditStep = 4
                Case (5)
                    Me.cmdBack.Enabled = False
                    Me.cmdNext.Enabled = True
                    Me.cmdFinish.Enabled = False
                    mEditStep = 1

            End Select

            mStep = mEditStep - 1
            Me.TabControl1.SelectedIndex = mStep

        Catch ex As Exception
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Info, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File, mModName + "." + mProcName + ":" + ex.Message)
        End Try

        mProcName = sProcedures.Pop

    End Sub


    ''' <summary>
    ''' Asks the freezer at the current address to take sNewId as its new address. An empty string
    ''' or the current address does nothing, a value outside MINID to MAXID gets a message, and text
    ''' that is not a number or overflows Int16, such as 40000, throws and is caught with no
    ''' message.
    ''' </summary>
    Private Sub UpdateID(ByVal sNewId As String)
        Dim bValidAddress As Boolean = False
        sProcedures.Push(mProcName)
        mProcName = Reflection.MethodInfo.GetCurrentMethod.Name

        If sNewId = "" Then         'no change clicked
            bValidAddress = True
        End If

        If Not bValidAddress Then    'valid change, keep going
            Dim oFreezer As SybetraComm.U360
            Dim iNewAdd As Integer
            Try
                ' On the branch that records the change, mCtrlr.mID takes the new value as text
                ' and AddressChanged becomes True.
                iNewAdd = Convert.ToInt16(sNewId)
                If iNewAdd = Convert.ToInt16(mCtrlr.mID) Then
                    bValidAddress = True
                    Exit Try
                End If
                If (iNewAdd < MINID) Or (iNewAdd > MAXID) Then
                    MsgBox("Range error: Valid ID range is " + MINID.ToString + " to " + MAXID.ToString + ".", MsgBoxStyle.Information)
                    SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Info, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File, mModName + "." + mProcName + ":Invalid address, value = " + iNewAdd.ToString)
                Else
                    oFreezer = New SybetraComm.U360
                    oFreezer.PortName = mCtrlr.mPort
                    oFreezer.DevAddress = mCtrlr.mID
                    oFreezer.Echo = mCtrlr.mEcho
                    If Not oFreezer.IsOpen Then oFreezer.Open()
                    bValidAddress = oFreezer.ChangeAddress(iNewAdd)
                    If bValidAddress Then
                        MsgBox("Error: Unable to change controller id.", MsgBoxStyle.Critical)
                        SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Info, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File, mModName + "." + mProcName + ":Unable to change controller address, value = " + iNewAdd.ToString)
                    Else
                        MsgBox("Controller id was changed succesfully.", MsgBoxStyle.Information)
                        SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Info, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File, mModName + "." + mProcName + ":Controller address changed to " + iNewAdd.ToString)
                        mCtrlr.mID = iNewAdd.ToString
                        mAddressChanged = True
                    End If
                    oFreezer.Close()
                    oFreezer = Nothing
                End If
            Catch ex As Exception
                bValidAddress = True
            End Try
        End If

        mProcName = sProcedures.Pop

    End Sub    ' UpdateID

    ''' <summary>
    ''' Must be set before Finish or the freezer grid page runs, since both index or search dList1
    ''' directly.
    ''' </summary>
    Public WriteOnly Property DeviceList1() As List(Of OpcDevice)
        Set(ByVal Value As List(Of OpcDevice))
            dList1 = Value
        End Set
    End Property

    Public WriteOnly Property DeviceList2() As List(Of OpcDevice)
        Set(ByVal Value As List(Of OpcDevice))
            dlist2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Used only as an index into dList1 for the loop grid, so it must be a valid index there.
    ''' </summary>
    Public WriteOnly Property SelectedDevice() As Integer
        Set(ByVal Value As Integer)
            mSelDevice = Value

        End Set
    End Property

    ''' <summary>
    ''' Load reads this to choose the opening page, so it has to be set before the form is first
    ''' shown.
    ''' </summary>
    Public WriteOnly Property EditStep() As Integer
        Set(ByVal Value As Integer)
            mEditStep = Value
        End Set
    End Property

    Public Property Device() As OpcDevice
        Get
            Return mCtrlr
        End Get
        Set(ByVal Value As OpcDevice)
            mCtrlr = Value
        End Set
    End Property

    Public ReadOnly Property AddressChanged() As Boolean
        Get
            Return mAddressChanged
        End Get

    End Property

    Public ReadOnly Property Address() As String
        Get
            Return mAddress
        End Get

    End Property

    ''' <summary>
    ''' Builds a freezer entry with a fixed set of loops and appends it to dList1. It returns
    ''' without adding when an occupied entry has the same port and ID or the list already holds 30
    ''' entries, and any exception is logged at Debug level.
    ''' </summary>
    Private Sub AddFoundController(ByVal mDevice As OpcDevice, ByVal Firmware As String)

        Dim iNewId As Integer = 0
        sProcedures.Push(mProcName)
        mProcName = Reflection.MethodInfo.GetCurrentMethod.Name

        Try

            For ii As Integer = 0 To dList1.Count - 1
                If (dList1(ii).mDevName <> "none") And (dList1(ii).mPort = mDevice.mPort) And (dList1(ii).mID = mDevice.mID) Then
                    Exit Sub
                End If
            Next

            If dList1.Count >= 30 Then
                Exit Sub
            End If

            ' now populate new entry
            Dim newDev As Object, newLoop As Loops, sName As String
            Dim sDevName As String = "Freezer " + mDevice.mID
            iNewId = 1
            ' The entry is built with "Dev" plus the list length plus one, so with four entries it
            ' gets "Dev5".
            newDev = New OpcDevice("Dev" + CStr(dList1.Count + 1))  ' able to view created object, use this form for UC too
            newDev.mPort = mDevice.mPort
            newDev.mFirmware = Firmware
            newDev.mID = mDevice.mID
            newDev.mName = sDevName
            newDev.mEcho = mDevice.mEcho
            ' Add loop collection to freezer device
            'Type status
            newLoop = New Loops
            ' The first three loops have ReadOnce set and UnitFlag clear, so they never appear in
            ' the loop-name grid.
            newLoop.Name = "ID"
            newLoop.RW = 1
            newLoop.ScanTime = 10
            newLoop.Command = 1
            newLoop.Units = ""
            newLoop.UnitFlag = False
            newLoop.ReadOnce = True

            newDev.devloops.add(newLoop)
            'version
            newLoop = New Loops
            newLoop.Name = "Version"
            newLoop.RW = 1
            newLoop.ScanTime = 10
            newLoop.Command = 2
            newLoop.Units = ""
            newLoop.UnitFlag = False
            newLoop.ReadOnce = True

            newDev.devloops.add(newLoop)
            'Serial Num
            newLoop = New Loops
            newLoop.Name = "Serial Num"
            newLoop.RW = 1
            newLoop.ScanTime = 10
            newLoop.Command = 3
            newLoop.Units = ""
            newLoop.UnitFlag = False
            newLoop.ReadOnce = True

            newDev.devloops.add(newLoop)

            'temperature obj
            sName = ""
            ' sName stays empty, so each loop name is the bare text such as "Temp".
            newLoop = New Loops
            newLoop.Name = sName + "Temp"
            newLoop.RW = 3
            newLoop.ScanTime = 0
            newLoop.Command = 0
            newLoop.Units = Chr(176) + "C"
            newLoop.UnitFlag = True
            newLoop.ReadOnce = False

            newDev.Devloops.add(newLoop)
            'Probe2-alternate temperature obj
            newLoop = New Loops
            newLoop.Name = sName + "Probe2"
            newLoop.RW = 1
            newLoop.ScanTime = 4
            newLoop.Command = 4
            newLoop.Units = Chr(176) + "C"
            newLoop.UnitFlag = True
            newLoop.ReadOnce = False

            newDev.Devloops.add(newLoop)
            'Probe3-alternate temperature obj
            newLoop = New Loops
            newLoop.Name = sName + "Probe3"
            newLoop.RW = 1
            newLoop.ScanTime = 4
            newLoop.Command = 5
            newLoop.Units = Chr(176) + "C"
            newLoop.UnitFlag = True
            newLoop.ReadOnce = False

            newDev.Devloops.add(newLoop)

            'fault
            newLoop = New Loops
            newLoop.Name = sName + "Fault"
            newLoop.RW = 1
            newLoop.ScanTime = 4
            newLoop.Command = 6
            newLoop.Units = ""
            newLoop.UnitFlag = False
            newLoop.ReadOnce = False

            newDev.Devloops.add(newLoop)
            'AlrmHi
            newLoop = New Loops
            newLoop.Name = sName + "AlrmHi"
            newLoop.RW = 3
            newLoop.ScanTime = 5
            newLoop.Command = 11
            newLoop.Units = Chr(176) + "C"
            newLoop.UnitFlag = True
            newLoop.ReadOnce = False
            newDev.Devloops.add(newLoop)
            'AlrmLo
            newLoop = New Loops
            newLoop.Name = sName + "AlrmLo"
            newLoop.RW = 3
            newLoop.ScanTime = 5
            newLoop.Command = 14
            newLoop.Units = Chr(176) + "C"
            newLoop.UnitFlag = True
            newLoop.ReadOnce = False

            newDev.Devloops.add(newLoop)
            'Remote
            newLoop = New Loops
            newLoop.Name = sName + "Remote"
            newLoop.RW = 3
            newLoop.ScanTime = 10
            newLoop.Command = 12
            newLoop.Units = ""
            newLoop.UnitFlag = False
            newLoop.ReadOnce = False

            newDev.Devloops.add(newLoop)

            'Door
            If mDevice.mDoorStat Then
                ' Door and Ambien are added only when mDoorStat is set on the found device, which
                ' gives 12 loops instead of 10; mloopcount records whichever count results.
                newLoop = New Loops
                newLoop.Name = sName + "Door"
                newLoop.RW = 1
                newLoop.ScanTime = 5
                newLoop.Command = 15
                newLoop.Units = ""
                newLoop.UnitFlag = False
                newLoop.ReadOnce = False
                newDev.Devloops.add(newLoop)

                'Ambient Temp
                newLoop = New Loops
                newLoop.Name = sName + "Ambien"
                newLoop.RW = 1
                newLoop.ScanTime = 5
                newLoop.Command = 16
                newLoop.Units = Chr(176) + "C"
                newLoop.UnitFlag = True
                newLoop.ReadOnce = False
                newDev.Devloops.add(newLoop)
            End If
            Dim newCmdIndex As New CommandIndex.CommandIndex
            ' Add loop count to freezer device
            newDev.mloopcount = newDev.DevLoops.Count
            ' add to dlist1 here, check to prevent >30 devices
            dList1.Add(newDev)

        Catch ex As Exception
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Debug, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File, mModName + "." + mProcName + ":" + ex.Message)
        End Try
        mProcName = sProcedures.Pop

    End Sub

    ''' <summary>
    ''' Copies a found Universal Controller from mDevice into a new OpcDevice, adds loops according
    ''' to its firmware and appends it to dList1. Exceptions are logged at Debug level.
    ''' </summary>
    Private Sub AddFoundUC(ByVal mDevice As OpcDevice)

        Dim ii As Integer, NewDev As OpcDevice

        sProcedures.Push(mProcName)
        mProcName = Reflection.MethodInfo.GetCurrentMethod.Name

        Try

            ' Duplicates are matched by port and ID for "UnivCtrlr485" and by IP address for
            ' "UnivCtrlrTCP"; any other mType, such as the one SearchThread sets, skips both
            ' checks.
            For ii = 0 To dList1.Count - 1       'check if already present
                If mDevice.mType = "UnivCtrlr485" Then
                    If (dList1(ii).mDevName <> "none") And (dList1(ii).mPort = mDevice.mPort) And (dList1(ii).mID = mDevice.mID) Then
                        Exit Sub
                    End If
                ElseIf mDevice.mType = "UnivCtrlrTCP" Then

                    If (dList1(ii).mDevName <> "none") And (dList1(ii).mIPAddr = mDevice.mIPAddr) Then
                        Exit Sub
                    End If

                End If
            Next
            Dim sName As String = ""    'prepare mDevice in case nameless

            ' A slot is picked here only when optUC is chosen, the same way cmdFinish picks one
            ' for IP devices, which arrive with mDevId already set.
            If optUC.Checked Then     'getting a controller by ID
                'find empty slot
                ii = -1
                For jj As Integer = 0 To dList1.Count - 1
                    If dList1(jj).mDevName = "none" Then
                        ii = jj
                        Exit For
                    End If
                Next
                If ii < 0 Then
                    'there are no 'none' controllers
                    If dList1.Count >= 30 Then
                        MsgBox("Maximum allowable devices exceeded - cannot add new controller.", MsgBoxStyle.Information)
                        Exit Sub
                    Else
                        ii = dList1.Count
                    End If
                End If

                mDevice.mDevId = CStr(ii)  'at least temporarily
            End If
            Dim IPAddr As String = mDevice.mIPAddr
            ' Strips everything up to each dot in turn and keeps the last part, so "a.b.c" gives
            ' "c" and the name becomes "SFI_c". An address with no dots is kept whole, and an
            ' empty one gives "SFI_".
            Do
                ii = InStr(IPAddr, ".")
                If ii > 0 Then
                    IPAddr = Microsoft.VisualBasic.Right(IPAddr, Len(IPAddr) - ii)
                End If
            Loop Until ii <= 0

            sName = "SFI_" + IPAddr

            ' Built with "Dev" plus mDevId, so slot 2 gives "Dev2".
            NewDev = New OpcDevice("Dev" + mDevice.mDevId)
            NewDev.mPort = mDevice.mPort
            NewDev.mFirmware = mDevice.mFirmware
            NewDev.mHasAgit = mDevice.mHasAgit
            NewDev.mHasRH = mDevice.mHasRH
            NewDev.mO2Type = mDevice.mO2Type
            NewDev.mID = mDevice.mID
            NewDev.mDevId = mDevice.mDevId
            NewDev.mIPAddr = mDevice.mIPAddr
            NewDev.mTCPPort = mDevice.mTCPPort
            NewDev.mName = sName
            NewDev.mType = mDevice.mType
            Dim iCntr As Integer
            Dim objTemp As Loops
            Dim objAgit As Loops
            Dim objRH As Loops
            Dim objO2 As Loops

            ' Only firmware "S41i" gets loops; the other listed types and any unknown firmware are
            ' added with none, so mLoopcount is 0 for them.
            Select Case NewDev.mFirmware

                Case "S41i"                  'now add the Loops objects
                    ' LpNumber counts up from 0 in the order the loops are added. With no
                    ' agitation, RH present and mO2Type 2, the loops are Temp 0, CO2 1, RH 2 and
                    ' O2 3, and O2 gets RW 1.
                    iCntr = 0

                    'temperature obj
                    objTemp = New Loops
                    objTemp.Name = "Temp"
                    objTemp.RW = 1
                    objTemp.Units = "DegC"
                    objTemp.LpNumber = iCntr
                    NewDev.DevLoops.Add(objTemp)
                    iCntr = iCntr + 1

                    'CO2
                    Dim objCO2 As Loops
                    objCO2 = New Loops
                    objCO2.Name = "CO2"
                    objCO2.RW = 1
                    objCO2.Units = "%CO2"
                    objCO2.LpNumber = iCntr
                    NewDev.DevLoops.Add(objCO2)
                    iCntr = iCntr + 1

                    'Agitation 
                    If NewDev.mHasAgit > 0 Then
                        objAgit = New Loops
                        objAgit.Name = "Agit"
                        objAgit.RW = 1
                        objAgit.Units = "RPM"
                        objAgit.LpNumber = iCntr
                        NewDev.DevLoops.Add(objAgit)
                        iCntr = iCntr + 1
                    End If
                    'Relative Humidity
                    If NewDev.mHasRH > 0 Then
                        objRH = New Loops
                        objRH.Name = "RH"
                        objRH.RW = 0
                        objRH.Units = "%RH"
                        objRH.LpNumber = iCntr
                        NewDev.DevLoops.Add(objRH)
                        iCntr = iCntr + 1
                    End If
                    'O2 
                    If NewDev.mO2Type > 0 Then
                        objO2 = New Loops
                        objO2.Name = "O2"
                        ' mO2Type 2 gives O2 RW 1, and any other positive value gives RW 0.
                        If NewDev.mO2Type = 2 Then
                            objO2.RW = 1
                        Else
                            objO2.RW = 0
                        End If
                        objO2.Units = "%O2"
                        objO2.LpNumber = iCntr
                        NewDev.DevLoops.Add(objO2)
                        iCntr = iCntr + 1
                    End If

                Case "CO170R"             ' may not have separate handling later on

                Case "CO170S"              ' may not have separate handling later on

                Case "UCFreezer"

                Case Else

            End Select
            '' need to insert each device into list1 can't have more than 30 devices
            NewDev.mLoopcount = NewDev.DevLoops.Count
            dList1.Add(NewDev)
        Catch ex As Exception
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Debug, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File, mModName + "." + mProcName + ":" + ex.Message)
        End Try
        mProcName = sProcedures.Pop

    End Sub

    ''' <summary>
    ''' Appends an entry without loops, built from DevType and the ID, such as "Shaker 2", with
    ''' mDevId set to "Dev" plus the ID and both mFirmware and mType set to DevType. It returns
    ''' without adding when an occupied entry has the same port and ID or the list holds 30 entries.
    ''' </summary>
    Private Sub AddFoundExcella(ByVal mDevice As OpcDevice, ByVal DevType As String)
        sProcedures.Push(mProcName)
        mProcName = Reflection.MethodInfo.GetCurrentMethod.Name
        Try

            For ii As Integer = 0 To dList1.Count - 1
                If (dList1(ii).mDevName <> "none") And (dList1(ii).mPort = mDevice.mPort) And (dList1(ii).mID = mDevice.mID) Then
                    Exit Sub
                End If
            Next

            If dList1.Count >= 30 Then
                Exit Sub
            End If

            Dim NewDev As New OpcDevice(DevType + " " + CStr(mDevice.mID))

            NewDev.mDevId = "Dev" + mDevice.mID
            NewDev.mPort = mDevice.mPort
            NewDev.mFirmware = DevType
            NewDev.mID = mDevice.mID
            NewDev.mType = DevType

            '' need to insert each device into list1 can't have more than 30 devices
            dList1.Add(NewDev)
        Catch ex As Exception
            SybetraCfg.Logger.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.Debug, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.File, mModName + "." + mProcName + ":" + ex.Message)
        End Try
        mProcName = sProcedures.Pop

    End Sub

    ''' <summary>
    ''' Choosing find-by-ID enables txtID again; choosing scan clears and disables it, and cmdFinish
    ''' picks its path from optUCFind.
    ''' </summary>
    Private Sub optUCFind_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optUCFind.CheckedChanged
        If optUCFind.Checked = True Then
            txtID.Enabled = True
        End If
    End Sub

    Private Sub optUCSearch_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optUCSearch.CheckedChanged
        If optUCSearch.Checked = True Then
            txtID.Text = ""
            txtID.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread started by cmdFinish, probing IDs 1 to 30 on the given port and
    ''' asking about each controller found. A Yes copies the result into mCtrlr and calls
    ''' AddFoundUC, which copies it again, so reusing mCtrlr for later IDs leaves earlier entries
    ''' intact.
    ''' </summary>
    Private Sub SearchThread(ByVal CPort As Object)
        Dim ii As Integer = 1, sCtrlrType As String, bAdd As MsgBoxResult
        'if searching for a controller, find it and ask to add it
        'loop through all 30 possible IDs and get back types that are not 'NONE' and ask if to add
        Do
            If Not mbSearch Then Exit Do

            ' Set before the probe, so Timer1_Tick shows the ID now being tried.
            miSearchID = ii
            sCtrlrType = SybetraCfg.GetUCControllerType(CPort, ii)

            ' A Nothing result is skipped the same way as "none".
            If sCtrlrType IsNot Nothing Then

                If sCtrlrType <> "none" Then      'found the specified controller
                    bAdd = MsgBox("Found controller type " + sCtrlrType + ", ID = " + CStr(ii) + ".  Add?", MsgBoxStyle.YesNo, "Search UC")
                    If bAdd = MsgBoxResult.Yes Then
                        mCtrlr.mPort = CPort
                        mCtrlr.mID = ii
                        mCtrlr.mFirmware = sCtrlrType
                        mCtrlr.mType = "UnivCtrlr"
                        AddFoundUC(mCtrlr)        'adds it to list 1

                    End If

                End If
            End If
            ii = ii + 1
        Loop Until ii > 30
        'entire thread done 
        ' A search that ran through, not cancelled, finishes the wizard.
        If mbSearch Then mCancel = False
        ' mCancel is set before mbSearch is cleared, so by the time Timer1_Tick sees the scan over
        ' and hides the form, Cancel already reads False.
        mbSearch = False
    End Sub

    ''' <summary>
    ''' Runs on the UI thread while a scan is on, refreshing the label from miSearchID and closing
    ''' the form once mbSearch is cleared.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Me.lblSrchStatus.Text = "Searching for Controller ID " + CStr(miSearchID) + " ..."
        ' The search is over: the timer stops and the wizard closes.
        If Not mbSearch Then
            Timer1.Enabled = False
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Finish is enabled by the first typed character and is not disabled when the box is cleared
    ''' again; cmdFinish checks the address only against dList1.
    ''' </summary>
    Private Sub txtIPAddr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtIPAddr.TextChanged
        If Me.txtIPAddr.Text <> "" Then
            Me.cmdFinish.Enabled = True
        End If
    End Sub

End Class
