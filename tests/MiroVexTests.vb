Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' 013's setup program used as a person would: the main window's buttons, the wizard and the
''' search, against the device stand-ins (stubs/devices/start.sh, on /dev/ttyUSB30-33 and TCP 1001).
''' Needs a display with a window manager, and LD_PRELOAD as start.sh prints it (.ci/run).
''' </summary>
<CollectionDefinition("MiroVex", DisableParallelization:=True)>
Public Class MiroVexCollection
End Class

<Collection("MiroVex")>
Public Class MiroVexTests
    Implements IDisposable

    Private Const FREEZERS As String = "/dev/ttyUSB30"
    Private Const SHAKER As String = "/dev/ttyUSB31"
    Private Const INCUBATOR As String = "/dev/ttyUSB32"
    ''' <summary>
    ''' FreezerOPC.xml sits beside the MiroVex assembly. Start writes devices here, the main window
    ''' reads from here, and cmdSave writes back here.
    ''' </summary>
    Private ReadOnly mFile As String
    ''' <summary>The file of each kind of device, FreezerOPC.xml last.</summary>
    Private ReadOnly mFiles() As String
    ''' <summary>
    ''' The main window of the running test. Dispose closes it, and a test that reopens the window
    ''' disposes the old one first.
    ''' </summary>
    Private mMain As Form
    ''' <summary>
    ''' Holds the text of each message box that Answer closed, in the order the boxes appeared.
    ''' Tests index into it by that order.
    ''' </summary>
    Private ReadOnly mMessages As New List(Of String)

    Public Sub New()
        Devices("stop", "freezer=30", "shaker=31", "incubator=32", "uc=1001")
        ' Three freezer units share the freezers' port: U360s at addresses 1 and 0 and an A1880 at
        ' 5. The unit at 0 is the one the add test finds unconfigured, and the unit at 5 is the
        ' one the search test finds. The TCP controller is an S41i.
        Devices("freezer=30:1/U360/echo,0/U360/echo,5/A1880/echo", "shaker=31", "incubator=32", "uc=1001:S41i/1/1/0")
        ' FreezerOPC.xml is placed beside the assembly that holds ClassXml, which is where the
        ' program under test looks for it.
        mFile = Path.Combine(Path.GetDirectoryName(GetType(MiroVex.ClassXml).Assembly.Location), "FreezerOPC.xml")
        ' The files are listed by kind as Shaker, CO2Incubator, UnivCtrlrTCP, Freezer, so
        ' mFiles(2) is the TCP controller's file. Deleting all four gives each test a clean start.
        mFiles = {"Shaker", "CO2Incubator", "UnivCtrlrTCP", "Freezer"}.Select(Function(k) Path.Combine(Path.GetDirectoryName(mFile), k & "OPC.xml")).ToArray()
        Array.ForEach(mFiles, AddressOf File.Delete)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mMain IsNot Nothing Then mMain.Dispose()
        Array.ForEach(mFiles, AddressOf File.Delete)
        Devices("stop", "freezer=30", "shaker=31", "incubator=32", "uc=1001")
    End Sub

    Private Shared Sub Devices(ByVal ParamArray args() As String)
        ' The repository root is four folders up from the test output folder, where the stubs
        ' folder lives.
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim p As Process = Process.Start(New ProcessStartInfo("bash", Path.Combine(root, "stubs", "devices", "start.sh") & " " & String.Join(" ", args)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading the script's output to the end before waiting keeps a full output pipe from
        ' stalling the script.
        p.StandardOutput.ReadToEnd()
        p.WaitForExit()
    End Sub

    ''' <summary>A freezer at 1 on the freezers' port, as the file holds it.</summary>
    Private Shared Function Freezer(ByVal name As String, ByVal id As String) As MiroVex.OpcDevice
        ' The device is placed on the freezers' port with echo on, at the address given in id.
        Dim d As New MiroVex.OpcDevice(name) With {.mPort = FREEZERS, .mID = id, .mEcho = True}
        For Each lp As String In New String() {"ID", "Temp", "Probe2"}
            ' Each freezer gets the loops ID, Temp and Probe2, in that order, all with units C.
            ' UnitFlag is False only for ID.
            d.DevLoops.Add(New MiroVex.Loops With {.Name = lp, .RW = 1, .ScanTime = 4, .Command = 4, .Units = "C", .UnitFlag = lp <> "ID"})
        Next
        Return d
    End Function

    ''' <summary>Writes the devices to the file the program reads, and opens its main window.</summary>
    Private Function Start(ByVal ParamArray devs() As MiroVex.OpcDevice) As ListView
        ' With no devices the file is left as it is, so Start() reopens whatever the last cmdSave
        ' wrote.
        If devs.Length > 0 Then
            Dim x As New MiroVex.ClassXml With {.FileName = mFile}
            x.WriteQuavovexXmlFile(New List(Of MiroVex.OpcDevice)(devs))
        End If
        ' Showing the window and letting queued messages run lets the form load the file and fill
        ' lvDevices before the list is returned.
        mMain = New MiroVex.frmMain()
        mMain.Show()
        Application.DoEvents()
        Return Ctl(Of ListView)(mMain, "lvDevices")
    End Function

    Private Shared Function Ctl(Of T As Control)(ByVal f As Control, ByVal name As String) As T
        ' Searches all nested children and takes the first match. A missing name throws instead of
        ' returning Nothing.
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Forms are matched by type name, because the message box's form type is only known by name
    ''' here. Hidden forms are skipped, so a dialog that has been hidden counts as closed.
    ''' </summary>
    Private Shared Function Shown(ByVal typeName As String) As Form
        For Each f As Form In Application.OpenForms
            If f.GetType().Name = typeName AndAlso f.Visible Then Return f
        Next
        Return Nothing
    End Function

    Private Shared Sub Click(ByVal f As Form, ByVal button As String)
        Dim b As Button = Ctl(Of Button)(f, button)
        ' The click is posted instead of run at once. The step therefore returns and Press
        ' advances its counter before a modal box opened by the click starts its own message loop;
        ' run inline, the timer would call the same step again inside that loop.
        f.BeginInvoke(New Action(AddressOf b.PerformClick))
    End Sub

    ''' <summary>A step that acts on the form of that type once it is shown.</summary>
    Private Shared Function OnForm(ByVal typeName As String, ByVal act As Action(Of Form)) As Func(Of Boolean)
        ' Returning False while the form is not yet visible makes Press try the same step again on
        ' its next tick.
        Return Function()
                   Dim f As Form = Shown(typeName)
                   If f Is Nothing Then Return False
                   act(f)
                   Return True
               End Function
    End Function

    ''' <summary>A step that notes the text of the next message box and answers it.</summary>
    Private Function Answer(ByVal result As DialogResult) As Func(Of Boolean)
        Return OnForm("MessageBoxForm", Sub(f)
                                            ' The box's text is read by reflection from the
                                            ' private msgbox_text field of the box's form.
                                            mMessages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                            ' Setting DialogResult is posted, so the modal box
                                            ' closes after this tick returns and not in the middle
                                            ' of it.
                                            f.BeginInvoke(New Action(Sub() f.DialogResult = result))
                                        End Sub)
    End Function

    ''' <summary>
    ''' Clicks a main window button and plays the steps in order while its dialogs run; after 60 s
    ''' the dialogs still open are closed and the test fails.
    ''' </summary>
    Private Sub Press(ByVal button As String, ByVal ParamArray steps() As Func(Of Boolean))
        ' i counts the finished steps, and late records whether the 60-second deadline passed.
        Dim i As Integer = 0, ends As Date = Now.AddSeconds(60), late As Boolean = False
        ' A Windows Forms timer ticks on the UI thread, including inside the modal loops of
        ' dialogs opened by the click. That lets the steps act while PerformClick below is still
        ' blocked.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               ' At most one step runs per tick, and the counter moves on only
                               ' when the step reports that its form was there. Steps therefore
                               ' run strictly in the order given.
                               If i < steps.Length AndAlso steps(i)() Then i += 1
                               If Now > ends Then
                                   late = True
                                   ' Hiding every other visible form ends their modal loops, so
                                   ' the click returns and the test fails on late instead of
                                   ' hanging.
                                   For Each f As Form In Application.OpenForms
                                       If f IsNot mMain AndAlso f.Visible Then f.Hide()
                                   Next
                               End If
                           End Sub
        t.Start()
        ' PerformClick returns only when the button's handler has finished, including all the
        ' dialogs it ran. Every step happens inside this call.
        Ctl(Of Button)(mMain, button).PerformClick()
        t.Stop()
        t.Dispose()
        ' A count below steps.Length means some expected form never appeared before the click
        ' returned.
        Assert.Equal(steps.Length, i)
        Assert.False(late, "A dialog was still open after 60 s.")
    End Sub

    Private Shared Function Row(ByVal list As ListView, ByVal i As Integer) As String
        ' Joins the item text and its subitems with "|". A row whose third and fifth columns are
        ' empty reads, for example, "Dev1|/dev/ttyUSB30||1|".
        Return String.Join("|", list.Items(i).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
    End Function

    ''' <summary>Wizard steps: the device type, then the port page.</summary>
    Private Shared Function Choose(ByVal opt As String, ByVal port As String) As Func(Of Boolean)
        ' The step chooses the device kind on the first page and goes to the next page. It sets
        ' the port text only when a port is given, then posts Finish.
        Return OnForm("frmWizard", Sub(f)
                                       Ctl(Of RadioButton)(f, opt).Checked = True
                                       Ctl(Of Button)(f, "cmdNext").PerformClick()
                                       If port IsNot Nothing Then Ctl(Of ComboBox)(f, "cmbPort").Text = port
                                       Click(f, "cmdFinish")
                                   End Sub)
    End Function

    <Fact>
    Public Sub Start_ListsTheDevicesOfTheFile()
        ' The second row shows "Shaker 1", the mName set here, and not "Dev2", the name given to
        ' the constructor.
        Dim list As ListView = Start(Freezer("Dev1", "1"), New MiroVex.OpcDevice("Dev2") With {.mName = "Shaker 1", .mPort = SHAKER, .mID = "1"})
        Assert.Equal(2, list.Items.Count)
        Assert.Equal("Dev1|" & FREEZERS & "||1|", Row(list, 0))
        Assert.Equal("Shaker 1|" & SHAKER & "||1|", Row(list, 1))
    End Sub

    <Fact>
    Public Sub AddFreezer_UnconfiguredUnitGetsTheLowestFreeAddress()
        Dim list As ListView = Start(Freezer("Freezer 1", "1"))
        ' Freezer 1 already holds address 1, so the unit found at 0 is moved to the lowest free
        ' address, 2. The box that reports this is answered OK.
        Press("cmdAdd", Choose("optFreezer", FREEZERS), Answer(DialogResult.OK))
        Assert.Equal("Unconfigured freezer found, address set to 2.", mMessages(0))
        Assert.Equal("Freezer 2|" & FREEZERS & "||2|", Row(list, 1))
    End Sub

    <Fact>
    Public Sub AddShakerIncubatorAndController_EachKeepsItsKindAndAddressAfterSaveAndStart()
        Dim list As ListView = Start(Freezer("Freezer 1", "1"))
        ' The TCP controller is added through its IP address only. No port is chosen on its page.
        Dim addController As Func(Of Boolean) = OnForm("frmWizard", Sub(f)
                                                                        Ctl(Of RadioButton)(f, "optTCP").Checked = True
                                                                        Ctl(Of Button)(f, "cmdNext").PerformClick()
                                                                        Ctl(Of TextBox)(f, "txtIPAddr").Text = "127.0.0.1"
                                                                        Click(f, "cmdFinish")
                                                                    End Sub)
        Press("cmdAdd", Choose("optExcella", SHAKER))
        Press("cmdAdd", Choose("optDalnoVan", INCUBATOR))
        Press("cmdAdd", addController)
        ' For the freezer the third column is empty; every other device shows its kind there.
        Dim rows As String() = {"Freezer 1|" & FREEZERS & "||1|", "Shaker 1|" & SHAKER & "|Shaker|1|", "CO2Incubator 1|" & INCUBATOR & "|CO2Incubator|1|", "SFI_1|127.0.0.1|UnivCtrlrTCP|1|"}
        Assert.Equal(rows, Enumerable.Range(0, list.Items.Count).Select(Function(i) Row(list, i)))
        ' Saving, closing the window and reopening it from the written files checks that the kind
        ' and address of each device survive the round trip.
        Ctl(Of Button)(mMain, "cmdSave").PerformClick()
        mMain.Dispose()
        list = Start()
        Assert.Equal(rows, Enumerable.Range(0, list.Items.Count).Select(Function(i) Row(list, i)))
        ' A controller at that address is in the list: Finish leaves the wizard open.
        Press("cmdAdd", addController, OnForm("frmWizard", Sub(f) Click(f, "cmdCancel")))
        ' The cancelled add leaves the list at its four devices.
        Assert.Equal(4, list.Items.Count)
        Dim ini As New INIXMLReader.INIReader(mFile)
        ' FreezerOPC.xml lists only the freezer. The second slot holds "none" because the other
        ' devices are saved in their own kind's files.
        Assert.Equal({"Dev1", "none"}, {ini.GetXMLSection("DEVICELIST", "1"), ini.GetXMLSection("DEVICELIST", "2")})
        ' Temp, CO2, Agit and RH: the stand-in is an S41i with agitation and humidity, no O2.
        Dim back As New List(Of MiroVex.OpcDevice)
        ' mFiles(2) is UnivCtrlrTCPOPC.xml, which holds the single TCP controller.
        Dim x As New MiroVex.ClassXml With {.FileName = mFiles(2)}
        x.ReadQuavovexXml(back)
        Assert.Equal("Temp,CO2,Agit,RH", String.Join(",", back.Single().DevLoops.Select(Function(l) l.Name)))
        ' 012's driver starts on a copy of FreezerOPC.xml beside its host.
        Dim copy As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FreezerOPC.xml")
        File.Copy(mFile, copy, True)
        Dim waitFor As Func(Of String, Boolean) = Nothing
        Using host As Process = FreezerServerTests.StartHost(waitFor)
            Dim started As Boolean = waitFor("Start: 0")
            host.StandardInput.WriteLine()
            ' The host gets 10 s to exit before it is killed, and the copy is removed before the
            ' assertion. Cleanup therefore happens even when the driver failed to start.
            If Not host.WaitForExit(10000) Then host.Kill()
            File.Delete(copy)
            Assert.True(started)
        End Using
    End Sub

    <Fact>
    Public Sub Wizard_RefusesNoFreePortAUsedNameAndNoUnit()
        ' Every port is taken by controllers, and no freezer is unconfigured.
        Devices("stop", "freezer=30")
        ' Restarting the freezers without the unit at 0 leaves no unconfigured freezer for the
        ' wizard to find.
        Devices("freezer=30:1/U360/echo,5/A1880/echo")
        Dim devs As New List(Of MiroVex.OpcDevice) From {Freezer("Freezer 1", "1"), Freezer("Freezer 5", "5")}
        ' A UnivCtrlr485 entry is placed on every serial port name the system reports, so the
        ' wizard has no free port left to offer.
        For Each p As String In IO.Ports.SerialPort.GetPortNames()
            devs.Add(New MiroVex.OpcDevice("Dev") With {.mName = "UC " & p, .mPort = p, .mID = "9", .mType = "UnivCtrlr485"})
        Next
        Dim list As ListView = Start(devs.ToArray())
        ' Next on the first page brings up the no-port box at once, before any device kind is
        ' chosen.
        Press("cmdAdd", OnForm("frmWizard", Sub(f) Click(f, "cmdNext")), Answer(DialogResult.OK))
        Assert.Equal("There are no available Com Ports to add another unit.", mMessages(0))
        ' The box begins with the not-found text and ends in a question, answered No here.
        Press("cmdAdd", Choose("optFreezer", FREEZERS), Answer(DialogResult.No))
        Assert.StartsWith("Unable to locate an unconfigured freezer.", mMessages(1))
        ' Row 1 is "Freezer 5". The rename below gives it Freezer 1's name.
        list.Items(1).Selected = True
        Press("cmdEdit", OnForm("frmWizard", Sub(f)
                                                 Ctl(Of TextBox)(f, "txtCtrlName").Text = "Freezer 1"
                                                 Click(f, "cmdFinish")
                                             End Sub), Answer(DialogResult.OK), OnForm("frmWizard", Sub(f) Click(f, "cmdCancel")))
        Assert.Equal("The controller name already exists.  Please enter a unique name.", mMessages(2))
        Assert.Equal("Freezer 5", list.Items(1).Text)
        Assert.Equal(devs.Count, list.Items.Count)
    End Sub

    <Fact>
    Public Sub Wizard_UCSearchThatRunsThroughEndsTheWizard()
        Dim list As ListView = Start(Freezer("Freezer 1", "1"))
        ' The RS485 controller option, hidden on the first page; no controller answers on an
        ' unplugged port, so each of the 30 IDs reads as none.
        Press("cmdAdd", OnForm("frmWizard", Sub(f)
                                                 Ctl(Of RadioButton)(f, "optUC").Checked = True
                                                 Ctl(Of Button)(f, "cmdNext").PerformClick()
                                                 Ctl(Of ComboBox)(f, "cmbPort").Text = "/dev/ttyUSB39"
                                                 Ctl(Of Button)(f, "cmdNext").PerformClick()
                                                 Ctl(Of RadioButton)(f, "optUCSearch").Checked = True
                                                 Click(f, "cmdFinish")
                                             End Sub))
        ' When the search runs through without a find, the wizard closes and adds no device.
        Assert.Equal(1, list.Items.Count)
    End Sub

    <Fact>
    Public Sub Edit_RenamesAndSetsLoopNamesOfTheSelectedFreezer()
        Dim list As ListView = Start(Freezer("Freezer 1", "1"), Freezer("Freezer 2", "2"))
        list.Items(1).Selected = True
        ' The step writes a loop name and "F" into grid row 0, then posts Finish.
        Dim setGrid As Action(Of Form, String) = Sub(f, name)
                                                     Dim g As DataGridView = Ctl(Of DataGridView)(f, "DataGridView1")
                                                     g.Item(0, 0).Value = name
                                                     g.Item(1, 0).Value = "F"
                                                     Click(f, "cmdFinish")
                                                 End Sub
        ' Set to -1 so that, if the step never ran, the assertion on it fails.
        Dim backTo As Integer = -1
        Press("cmdEdit", OnForm("frmWizard", Sub(f)
                                                 Ctl(Of TextBox)(f, "txtCtrlName").Text = "Cold"
                                                 Ctl(Of Button)(f, "cmdNext").PerformClick()
                                                 ' Back from the loop grid to the name page, then on to the grid again.
                                                 Ctl(Of Button)(f, "cmdBack").PerformClick()
                                                 ' The tab index reached after Back is noted here and
                                                 ' expected to be 3.
                                                 backTo = Ctl(Of TabControl)(f, "TabControl1").SelectedIndex
                                                 Ctl(Of Button)(f, "cmdNext").PerformClick()
                                                 ' "Chamber10c" has 10 characters, one over the
                                                 ' limit, so Finish shows the length box and leaves
                                                 ' the wizard open for the next step.
                                                 setGrid(f, "Chamber10c")
                                             End Sub), Answer(DialogResult.OK), OnForm("frmWizard", Sub(f)
                                                                                                        ' A cleared name cell holds no value.
                                                                                                        Ctl(Of DataGridView)(f, "DataGridView1").Item(0, 1).Value = Nothing
                                                                                                        setGrid(f, "Chamber")
                                                                                                    End Sub))
        ' The test expects grid row 0 to be the Temp loop, DevLoops(1), and row 1 to be Probe2,
        ' DevLoops(2). The ID loop does not appear in the grid.
        Assert.Equal(3, backTo)
        Assert.Equal("Loop name cannot exceed 9 characters.", mMessages(0))
        Assert.Equal("Cold", list.Items(1).Text)
        Ctl(Of Button)(mMain, "cmdSave").PerformClick()
        Dim back As New List(Of MiroVex.OpcDevice)
        Dim x As New MiroVex.ClassXml With {.FileName = mFile}
        x.ReadQuavovexXml(back)
        ' Freezer 1 was not edited, so its Temp loop keeps name Temp and units C.
        Assert.Equal("Temp C", back(0).DevLoops(1).Name & " " & back(0).DevLoops(1).Units)
        Assert.Equal("Chamber F", back(1).DevLoops(1).Name & " " & back(1).DevLoops(1).Units)
        ' The cleared name cell is saved as an empty loop name.
        Assert.Equal("", back(1).DevLoops(2).Name)
    End Sub

    <Fact>
    Public Sub Search_FindsAConfiguredFreezerAndChangesItsAddress()
        Dim list As ListView = Start(Freezer("Freezer 1", "1"))
        Press("cmdSearch", OnForm("frmSearch", Sub(f)
                                                   Ctl(Of ComboBox)(f, "cmbPorts").SelectedItem = FREEZERS
                                                   ' The range 4 to 5 covers only the A1880 at address
                                                   ' 5. Freezer 1 at address 1 stays outside it.
                                                   Ctl(Of TextBox)(f, "txtRngLow").Text = "4"
                                                   Ctl(Of TextBox)(f, "txtRngHigh").Text = "5"
                                                   Click(f, "cmdSearch")
                                               End Sub), OnForm("dlgChgFrzAddr", Sub(f)
                                                                                     ' The found unit is moved from 5 to 6, and it is
                                                                                     ' listed as "Freezer 6" at that address.
                                                                                     Ctl(Of NumericUpDown)(f, "numAddress").Value = 6
                                                                                     Click(f, "OK_Button")
                                                                                 End Sub))
        Assert.Equal("Freezer 6|" & FREEZERS & "||6|", Row(list, 1))
        Ctl(Of Button)(mMain, "cmdSave").PerformClick()
        ' The file as 012's driver reads it: the A1880's door and ambient loops are there.
        Dim ini As New INIXMLReader.INIReader(mFile)
        Assert.Equal("Dev2", ini.GetXMLSection("DEVICELIST", "2"))
        Assert.Equal("6", ini.GetXMLSection("Dev2", "id"))
        ' The A1880 is saved with 12 loops, unlike the three of the freezers written by Freezer.
        Assert.Equal("12", ini.GetXMLSection("Dev2", "loopsperdevice"))
    End Sub

    <Fact>
    Public Sub Search_RefusesAnAddressOutside1To127AndAnEmptyBound()
        Start(Freezer("Freezer 1", "1"))
        ' The step sets only the low bound. The high bound is left as the dialog shows it.
        Dim range As Func(Of String, Func(Of Boolean)) = Function(low) OnForm("frmSearch", Sub(f)
                                                                                              Ctl(Of ComboBox)(f, "cmbPorts").SelectedItem = FREEZERS
                                                                                              Ctl(Of TextBox)(f, "txtRngLow").Text = low
                                                                                              Click(f, "cmdSearch")
                                                                                          End Sub)
        ' An empty bound and the value 128 are each refused with a box. The search dialog stays
        ' open between the two tries and is then closed.
        Press("cmdSearch", range(""), Answer(DialogResult.OK), range("128"), Answer(DialogResult.OK), OnForm("frmSearch", Sub(f) Click(f, "cmdClose")))
        ' Both refusals show the same text, and they are the only messages seen.
        Assert.Equal(Enumerable.Repeat("Invalide device address: Range = 1 to 127.", 2), mMessages)
    End Sub

    <Fact>
    Public Sub Shaker_StatusTurnsBadWhenItsPortFails()
        Using oShaker As New MiroVex.clsExcellaDev(SHAKER)
            Assert.True(WaitFor(Function() oShaker.Status = "GOOD"))
            ' The adapter is unplugged: writes to the port fail.
            Devices("stop", "shaker=31")
            Assert.True(WaitFor(Function() oShaker.Status = "BAD"))
        End Using
    End Sub

End Class
