Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports SelLoops
Imports Xunit

''' <summary>
''' The SQL Server stand-in on port 14341 (tests/App.config points DbSetup at it) with a fresh data
''' folder, and a fresh OPC registration folder with the freezer server and two others.
''' </summary>
Public Class SelLoopsFixture
    Implements IDisposable

    Private ReadOnly miPid As Integer
    Private ReadOnly msRoot As String = Path.Combine(Path.GetTempPath(), "selloops-tests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The copy of the server list is placed beside the running executable, where the dialogs look
    ''' for it.
    ''' </summary>
    Private ReadOnly msServerList As String = Path.Combine(Application.StartupPath, "QUAVOVEXServerList.txt")

    ''' <summary>
    ''' As a class fixture it is built once and shared by every test in SelLoopsTests.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(msRoot, "opc"))
        ' Set in this process, so Register and the dialogs under test use the same registration
        ' folder.
        Environment.SetEnvironmentVariable("OPC_SERVER_FOLDER", Path.Combine(msRoot, "opc"))
        ' Frz1 has Temp and Door items plus a Firmware item that has no loop part, and only Frz1's
        ' Temp has a Shutdown item. Frz2 has only Temp PV, SP and Units.
        Register("Quavovex.ULTFreezer.1", "Frz1.Temp.PV", "Frz1.Temp.SP", "Frz1.Temp.OU", "Frz1.Temp.Mode", "Frz1.Temp.Units", "Frz1.Temp.Shutdown",
                 "Frz1.Door.PV", "Frz1.Door.Units", "Frz1.Firmware", "Frz2.Temp.PV", "Frz2.Temp.SP", "Frz2.Temp.Units")
        Register("Acme.OPC.1", "Dev1.Temp.PV", "Dev1.Temp.SP", "Dev1.Speed")
        ' Along with the freezer server, this gives three registered servers, which the Browse
        ' test expects in alphabetical order.
        Register("Other.OPC.1", "Dev9.Level.PV")
        ' The dialogs read the server list beside the exe that runs them: here the test host.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QUAVOVEXServerList.txt"), msServerList, True)

        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the output folder until it reaches the folder that holds the stubs.
        Do Until File.Exists(Path.Combine(sDir, "stubs", "sqlserver", "start.sh"))
            sDir = Path.GetDirectoryName(sDir)
        Loop
        ' The script path is quoted for spaces; the arguments are the port and the instance name.
        Dim oInfo As New ProcessStartInfo("bash", """" & Path.Combine(sDir, "stubs", "sqlserver", "start.sh") & """ 14341 SQLEXPRESS")
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        oInfo.EnvironmentVariables("SQLSTANDIN_DATA") = Path.Combine(msRoot, "data")
        oInfo.EnvironmentVariables("SQLSTANDIN_BROWSER_PORT") = "0"
        Using oProcess As Process = Process.Start(oInfo)
            ' The script prints "pid N" for the server it leaves running. Its output is read to
            ' the end before the wait, so the pipe cannot stall it.
            Dim oStarted As Match = Regex.Match(oProcess.StandardOutput.ReadToEnd(), "pid (\d+)")
            oProcess.WaitForExit()
            If oStarted.Success Then miPid = CInt(oStarted.Groups(1).Value)
        End Using
        ' The test host doesn't give DbSetup's settings this project's config file.
        Dim oSettings As Configuration.ApplicationSettingsBase = GetType(DbSetup.DatabaseSetup).Assembly.GetType("DbSetup.Properties.Settings").GetProperty("Default").GetValue(Nothing)
        oSettings("RecipeDatabaseConnectionString") = SelLoopsTests.DbSetupConnection()
    End Sub

    ''' <summary>
    ''' Writes one item id per line to the server's ".items" file, replacing any earlier
    ''' registration under that ProgID.
    ''' </summary>
    Public Shared Sub Register(ByVal ProgID As String, ParamArray ItemIDs As String())
        File.WriteAllLines(Path.Combine(Environment.GetEnvironmentVariable("OPC_SERVER_FOLDER"), ProgID & ".items"), ItemIDs)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If miPid > 0 Then Process.GetProcessById(miPid).Kill()
        File.Delete(msServerList)
        Directory.Delete(msRoot, True)
    End Sub
End Class

''' <summary>
''' The grid is edited with the mouse and keys of the display, which no other test's window may take.
''' </summary>
<CollectionDefinition("SelLoops", DisableParallelization:=True)>
Public Class SelLoopsCollection
End Class

''' <summary>
''' One test a job of frmSelLoops and frmAsgnEq, each on a dialog opened as the example opens it
''' and used through its controls, with the result read back from the database.
''' </summary>
<Collection("SelLoops")>
Public Class SelLoopsTests
    Implements IClassFixture(Of SelLoopsFixture), IDisposable

    ''' <summary>
    ''' Tree paths of the registered servers under the "Local Servers" root node, as Find splits
    ''' them on backslashes.
    ''' </summary>
    Private Const Freezer As String = "Local Servers\Quavovex.ULTFreezer.1"
    Private Const Acme As String = "Local Servers\Acme.OPC.1"
    ''' <summary>
    ''' Used only to read results back from the database after a dialog has written them.
    ''' </summary>
    Private ReadOnly moDB As New DbSetup.DatabaseSetup(Nothing)
    ''' <summary>
    ''' Holds the text of each message box moAnswer_Tick answered, in the order the boxes appeared.
    ''' </summary>
    Private ReadOnly moMessages As New List(Of String)
    ''' <summary>
    ''' The file the print and Save As dialogs are told to write to. The Print test sets it before
    ''' clicking.
    ''' </summary>
    Private msPrintFile As String
    ''' <summary>
    ''' Counts the ticks a Save As dialog has been shown. At 100 ms per tick, 20 ticks hold it about
    ''' two seconds before it is answered.
    ''' </summary>
    Private miSaveAsTicks As Integer
    ''' <summary>
    ''' Enabled from construction, so every test of this instance gets its boxes and print dialogs
    ''' answered. Dispose stops it after the test.
    ''' </summary>
    Private WithEvents moAnswer As New Timer With {.Interval = 100, .Enabled = True}

    <Fact>
    Public Sub Browse_ListsRegisteredServersAndTheirItems()
        Dim oForm As Form = Open("Recipe", "Browse")
        Dim tv As TreeView = Ctl(Of TreeView)(oForm, "tvOPC")
        Assert.Equal("Setup: Browse - Parameters", oForm.Text)
        ' Node 0 lists the registered servers sorted by name, and node 1 is expected to have no
        ' children.
        Assert.Equal({"Acme.OPC.1", "Other.OPC.1", "Quavovex.ULTFreezer.1"}, tv.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal(0, tv.Nodes(1).Nodes.Count)
        Expand(tv, Freezer)
        ' Controllers come from the first part of each item id, so the freezer server shows Frz1
        ' and Frz2.
        Assert.Equal({"Frz1", "Frz2"}, Find(tv, Freezer).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        ' Frz1.Firmware has no loop part, so only Temp and Door appear under Frz1.
        Assert.Equal({"Temp", "Door"}, Find(tv, Freezer & "\Frz1").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Expand(tv, Acme)
        ' Dev1.Speed has no loop part either, so Dev1's Temp holds just PV and SP.
        Assert.Equal({"PV", "SP"}, Find(tv, Acme & "\Dev1\Temp").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        oForm.Close()
    End Sub

    <Fact>
    Public Sub AddController_MakesEquipmentRowAndLoopsWithTags()
        Dim oForm As Form = Open("Recipe", "AddCtrl")
        AddController(oForm, "Frz1")
        ' Adding a controller makes exactly one Equipment row, named after the controller and
        ' carrying the server's ProgID.
        Dim oEquipment As DataRow = Rows("AddCtrl", "Equipment").Single()
        Assert.Equal("Frz1", oEquipment("EquipmentName"))
        Assert.Equal("Quavovex.ULTFreezer.1", oEquipment("OPCServer"))
        Dim oLoops As DataRow() = Rows("AddCtrl", "Loops")
        Assert.Equal({"Temp", "Door"}, oLoops.Select(Function(r) r("LoopName")))
        ' Each alias is the loop name, an underscore and the controller name.
        Assert.Equal({"Temp_Frz1", "Door_Frz1"}, oLoops.Select(Function(r) r("AliasName")))
        ' The OUT column holds the ".OU" item. Of Temp's items only Shutdown has no tag column
        ' here.
        Assert.Equal({"Frz1.Temp.PV", "Frz1.Temp.SP", "Frz1.Temp.OU", "Frz1.Temp.Mode", "Frz1.Temp.Units"},
                     {"PV", "SP", "OUT", "MODE", "UNITS"}.Select(Function(s) oLoops(0)("OPCServerTagID" & s)))
        ' Only Temp has a Shutdown item registered, and only Temp is expected to be shutdownable.
        Assert.Equal({True, False}, oLoops.Select(Function(r) CBool(r("LoopShutdownable"))))
        Assert.True(oLoops.All(Function(r) CInt(r("EquipmentID")) = CInt(oEquipment("EquipmentID"))))
        ' The grid shows the same two loops the database holds.
        Assert.Equal(2, GridRows(oForm).Count)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub AddThirdPartyLoop_TakesDroppedItemsAndRefusesMissingOrMixedOnes()
        Dim oForm As Form = Open("Recipe", "Add3rd")
        Dim tv As TreeView = Ctl(Of TreeView)(oForm, "tvOPC")
        Expand(tv, Acme)
        Expand(tv, "Local Servers\Other.OPC.1")
        Dim btnAdd As Button = Ctl(Of Button)(oForm, "btnAddItems")
        Click(tv, Acme & "\Dev1\Temp\PV")
        ' A mouse-down on a third-party item brings up the entry panel, GroupBox2.
        Assert.True(Ctl(Of GroupBox)(oForm, "GroupBox2").Visible)
        btnAdd.PerformClick()
        ' Adding with no name and no PV item refuses with a message.
        Assert.Equal({"A parameter needs a name and a PV item."}, moMessages)
        ' Drop reports True only when DragEnter accepted the text.
        Assert.True(Drop(Ctl(Of TextBox)(oForm, "txtPV"), Acme & "\Dev1\Temp\PV"))
        Click(tv, "Local Servers\Other.OPC.1\Dev9\Level\PV")
        ' An item from a second server is refused, and the SP box is left empty.
        Drop(Ctl(Of TextBox)(oForm, "txtSP"), "Local Servers\Other.OPC.1\Dev9\Level\PV")
        Assert.Equal("All items of a parameter must come from the same server.", moMessages.Last())
        Assert.Equal("", Ctl(Of TextBox)(oForm, "txtSP").Text)
        Click(tv, Acme & "\Dev1\Temp\SP")
        Drop(Ctl(Of TextBox)(oForm, "txtSP"), Acme & "\Dev1\Temp\SP")
        ' The loop name defaults to the PV item's id.
        Assert.Equal("Dev1.Temp.PV", Ctl(Of TextBox)(oForm, "txtLpName").Text)
        Ctl(Of TextBox)(oForm, "txtLpName").Text = "Dev1Temp"
        btnAdd.PerformClick()
        Dim oLoop As DataRow = Rows("Add3rd", "Loops").Single()
        ' The name typed in becomes both LoopName and AliasName, and the tag ids are stored
        ' without the server path.
        Assert.Equal({"Dev1Temp", "Dev1Temp", "Dev1.Temp.PV", "Dev1.Temp.SP"}, {oLoop("LoopName"), oLoop("AliasName"), oLoop("OPCServerTagIDPV"), oLoop("OPCServerTagIDSP")})
        Dim oEquipment As DataRow = Rows("Add3rd", "Equipment").Single()
        ' The equipment takes the first part of the item id as its name, and the server's ProgID.
        Assert.Equal({"Dev1", "Acme.OPC.1"}, {oEquipment("EquipmentName"), oEquipment("OPCServer")})
        ' The two refusals were the only messages; the successful add showed none.
        Assert.Equal(2, moMessages.Count)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub EditGrid_StoresAliasAndNumericSetpointAndRefusesText()
        Dim oForm As Form = Open("Recipe", "Edit")
        AddController(oForm, "Frz1")
        Dim dgv As DataGridView = Ctl(Of DataGridView)(oForm, "dgvLoops")
        ' Return commits the alias on row 1, the Door loop.
        EditCell(dgv, 1, "AliasName", "Chamber", "Return")
        ' Tab commits the numeric setpoint on row 0.
        EditCell(dgv, 0, "InitialSetpoint", "-80.5", "Tab")
        ' Text in a numeric cell is refused with a message. Single also shows that the earlier two
        ' edits showed none.
        EditCell(dgv, 0, "InitialSetpoint", "cold", "Tab")
        Assert.Contains("numeric", moMessages.Single())
        Dim oLoops As DataRow() = Rows("Edit", "Loops")
        Assert.Equal("Chamber", oLoops(1)("AliasName"))
        ' The refused text leaves the stored setpoint at -80.5, and the dialog stays open with
        ' both rows.
        Assert.Equal(-80.5F, CSng(oLoops(0)("InitialSetpoint")))
        Assert.True(CBool(oLoops(0)("LoopShutdownable")))
        Assert.True(oForm.Visible)
        Assert.Equal(2, GridRows(oForm).Count)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub RemoveFromRecipe_DeletesSelectedThenAllLoops()
        Dim oForm As Form = Open("Recipe", "Remove")
        AddController(oForm, "Frz1")
        Dim dgv As DataGridView = Ctl(Of DataGridView)(oForm, "dgvLoops")
        ' Only row 1, the Door loop, is selected before Remove.
        dgv.ClearSelection()
        dgv.Rows(1).Selected = True
        Ctl(Of Button)(oForm, "btnRemove").PerformClick()
        Assert.Equal({"Temp"}, Rows("Remove", "Loops").Select(Function(r) r("LoopName")))
        ' Frz2 brings a single loop, Temp, so two loops are present before Remove All.
        AddController(oForm, "Frz2")
        Assert.Equal(2, Rows("Remove", "Loops").Length)
        Ctl(Of Button)(oForm, "btnRmvAll").PerformClick()
        Assert.Empty(Rows("Remove", "Loops"))
        ' Each removal asks once, and moAnswer_Tick answers Yes.
        Assert.Equal({"Remove these parameters?", "Remove these parameters?"}, moMessages)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub RemoveFromRun_DeactivatesLoopAndTellsParent()
        Dim oForm As frmSelLoops = CType(Open("Batch", "RunRemove"), frmSelLoops)
        Dim oNotices As New List(Of ChildFormEventArgs)
        AddHandler oForm.ParentNotify, Sub(s, e) oNotices.Add(e)
        AddController(oForm, "Frz1")
        ' In a run, Remove All is disabled.
        Assert.False(Ctl(Of Button)(oForm, "btnRmvAll").Enabled)
        Dim dgv As DataGridView = Ctl(Of DataGridView)(oForm, "dgvLoops")
        dgv.ClearSelection()
        dgv.Rows(0).Selected = True
        Ctl(Of Button)(oForm, "btnRemove").PerformClick()
        Dim oAll As New DataTable
        ' The True argument returns both loops here, the removed one among them.
        moDB.GetDb(True, oAll, "RunRemove", "Loops")
        ' In a run the removed loop is kept and marked InActive. Its shutdown flag is unchanged.
        Assert.Equal({True, False}, oAll.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("InActive"))))
        Assert.Equal({True, False}, oAll.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("LoopShutdownable"))))
        ' Adding the controller and removing the loop each raise "Loops Table Changed". Between
        ' them comes "Deactivate Loop", which carries the LoopID in X and the batch name.
        Assert.Equal({"Loops Table Changed", "Deactivate Loop", "Loops Table Changed"}, oNotices.Select(Function(n) n.Message))
        Assert.Equal(CSng(oAll.Rows(0)("LoopID")), oNotices(1).X)
        Assert.Equal("RunRemove", oNotices(1).BatchName)
        Assert.Equal(1, GridRows(oForm).Count)
        ' Closing through btnCls sends "Loops Closing" as the last notice.
        Ctl(Of Button)(oForm, "btnCls").PerformClick()
        Assert.Equal("Loops Closing", oNotices.Last().Message)
    End Sub

    <Fact>
    Public Sub Copy_PutsTheDialogOnTheClipboard()
        Dim oForm As Form = Open("Recipe", "Copy")
        Clipboard.SetText("before")
        ' Setting text first makes sure no image is left on the clipboard from earlier.
        Assert.False(Clipboard.ContainsImage())
        Ctl(Of Button)(oForm, "btnCpy").PerformClick()
        ' Mono's X11 clipboard takes an image but can't give it back.
        Assert.True(Clipboard.ContainsImage())
        oForm.Close()
    End Sub

    <Fact>
    Public Sub Print_PrintsTheDialogToAFile()
        Dim oForm As Form = Open("Recipe", "Print")
        ' The timer hands this path to the print and Save As dialogs, and the file it names is
        ' checked for a PostScript header.
        msPrintFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ps")
        Ctl(Of Button)(oForm, "btnPrt").PerformClick()
        Assert.StartsWith("%!PS", File.ReadAllText(msPrintFile))
        File.Delete(msPrintFile)
        oForm.Close()
    End Sub

    <Fact>
    Public Sub RunClock_ShowsTimeSinceEftStartAndRunEnd()
        Dim oForm As Form = Open("Batch", "Clock")
        Dim lblEFT As ToolStripItem = Ctl(Of StatusStrip)(oForm, "StatusStrip1").Items("lblEFT")
        ' A fresh run started just now shows under ten seconds. The label text has two spaces
        ' after the colon.
        Pump(Function() lblEFT.Text.StartsWith("RUN TIME:  0:00:0"))
        oForm.Close()
        ' A start 3725 s ago is 1 h 2 min 5 s, so the label reads "1:02:0" plus a seconds digit of
        ' 5 to 9.
        Execute("Clock", "UPDATE EFT SET StartTime = @p", Now.AddSeconds(-3725))
        oForm = Open("Batch", "Clock")
        lblEFT = Ctl(Of StatusStrip)(oForm, "StatusStrip1").Items("lblEFT")
        Pump(Function() lblEFT.Text.StartsWith("RUN TIME:  1:02:0"))
        oForm.Close()
        ' Once an end time is set, the clock shows "Run Ended" and the dialog opens read-only,
        ' with the add button disabled.
        Execute("Clock", "UPDATE EFT SET EndTime = @p", Now)
        oForm = Open("Batch", "Clock")
        lblEFT = Ctl(Of StatusStrip)(oForm, "StatusStrip1").Items("lblEFT")
        Pump(Function() lblEFT.Text = "RUN TIME:  Run Ended")
        Assert.Equal("Run: Clock - Parameters (ReadOnly)", oForm.Text)
        Assert.False(Ctl(Of Button)(oForm, "btnAddQUAVOVEX").Enabled)
        oForm.Close()
        ' Without EFT rows: Load's one message, none from the clock's ticks after it.
        Execute("Clock", "DELETE FROM EFT WHERE EFTID > @p", 0)
        oForm = Open("Batch", "Clock")
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        ' Waiting 2.5 s gives the clock time to tick, so any message from its ticks would have
        ' shown up by then.
        Pump(Function() oWatch.ElapsedMilliseconds > 2500)
        Assert.StartsWith("Error in RefreshloopsGrid - GetStartEFT", moMessages.Single())
        oForm.Close()
    End Sub

    <Fact>
    Public Sub AssignEquipment_MovesLoopsToAnotherControllerOnClose()
        Dim oForm As Form = Open("Recipe", "Assign")
        AddController(oForm, "Frz1")
        ' Reopening the same recipe as AsgnEq lists the loops Frz1 already owns.
        oForm.Close()
        oForm = Open("AsgnEq", "Assign")
        Dim tv As TreeView = Ctl(Of TreeView)(oForm, "tvOPC")
        Expand(tv, Freezer)
        Click(tv, Freezer & "\Frz2")
        ' Double-clicking the selected Frz2 node assigns it to grid row 0, the Temp loop.
        RaiseEvent_(tv, "OnDoubleClick", EventArgs.Empty)
        Assert.Equal("Frz2", GridRows(oForm)(0).Cells("Equipment").Value)
        ' Clear empties the Equipment column of every row. Frz2 is then assigned to row 0 again.
        Ctl(Of Button)(oForm, "btnClear").PerformClick()
        Assert.True(GridRows(oForm).All(Function(r) r.Cells("Equipment").Value Is Nothing))
        RaiseEvent_(tv, "OnDoubleClick", EventArgs.Empty)
        ' Rows left without equipment are expected to keep their controller on Close.
        Ctl(Of Button)(oForm, "btnClose").PerformClick()
        Dim oLoops As DataRow() = Rows("Assign", "Loops")
        Dim oEquipment As DataRow() = Rows("Assign", "Equipment")
        Assert.Equal({"Frz1", "Frz2"}, oEquipment.Select(Function(r) r("EquipmentName")))
        ' Frz2 gets a new Equipment row, and Temp's loop is moved onto it while Door stays with
        ' Frz1.
        Assert.Equal({oEquipment(1)("EquipmentID"), oEquipment(0)("EquipmentID")}.Select(Function(v) CInt(v)), oLoops.Select(Function(r) CInt(r("EquipmentID"))))
        ' The move rewrites the moved loop's tag ids and alias for Frz2.
        Assert.Equal({"Frz2.Temp.PV", "Frz1.Door.PV"}, oLoops.Select(Function(r) r("OPCServerTagIDPV")))
        Assert.Equal({"Temp_Frz2", "Door_Frz1"}, oLoops.Select(Function(r) r("AliasName")))
    End Sub

    <Fact>
    Public Sub AssignEquipment_RecipeInUseOrARunClosesAfterItsMessage()
        Dim oForm As Form = Example.OpenDialog("AsgnEq", "InUse")
        ' The recipe is marked as used in a batch only after the dialog is built and before it is
        ' shown, so the refusal comes when it loads.
        Execute("RecipeDatabase", "UPDATE Recipe SET UsedInBatch = 1 WHERE RecipeName = @p", "InUse")
        oForm.Show()
        ' After its message the dialog closes itself, which Pump waits for.
        Pump(Function() oForm.IsDisposed)
        oForm = New frmAsgnEq("InUse", "Batch", Nothing)
        oForm.Show()
        Pump(Function() oForm.IsDisposed)
        ' The in-use refusal comes first, then the batch-kind refusal.
        Assert.Equal({"Equipment cannot be re-assigned for a setup that is in use.", "Assign equipment services are only available for recipes"}, moMessages)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the answering timer of this test's instance.
        moAnswer.Dispose()
    End Sub

    ' --- the dialogs as a user works them ---

    Private Function Open(ByVal Kind As String, ByVal Name As String) As Form
        ' Example.OpenDialog builds the dialog the way the example application opens it.
        Dim oForm As Form = Example.OpenDialog(Kind, Name)
        ' Mono cascades each new form further from the corner; Copy and Print capture the dialog
        ' from the screen, so it is kept whole on the display.
        oForm.StartPosition = FormStartPosition.Manual
        oForm.Show()
        Dim tv As TreeView = Ctl(Of TreeView)(oForm, "tvOPC")
        ' Loading is done once the tree has its two root nodes and the grid has an Equipment
        ' column.
        Pump(Function() tv.Nodes.Count = 2 AndAlso Ctl(Of DataGridView)(oForm, "dgvLoops").Columns.Contains("Equipment"))
        Return oForm
    End Function

    Private Sub AddController(ByVal oForm As Form, ByVal Controller As String)
        Dim tv As TreeView = Ctl(Of TreeView)(oForm, "tvOPC")
        ' Expands only while the two controllers are not yet listed, so a second call on the same
        ' dialog does not expand again.
        If Find(tv, Freezer).Nodes.Count < 2 Then Expand(tv, Freezer)
        Click(tv, Freezer & "\" & Controller)
        Ctl(Of Button)(oForm, "btnAddQUAVOVEX").PerformClick()
    End Sub

    Private Shared Function Ctl(Of T As Control)(ByVal oForm As Form, ByVal Name As String) As T
        ' Single throws when the name is missing or used by more than one control.
        Return CType(oForm.Controls.Find(Name, True).Single(), T)
    End Function

    Private Shared Function GridRows(ByVal oForm As Form) As List(Of DataGridViewRow)
        ' The grid's new-row placeholder is left out, so only real loops are counted.
        Return Ctl(Of DataGridView)(oForm, "dgvLoops").Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).ToList()
    End Function

    ''' <summary>
    ''' Each part of the path must match exactly one node's text at its level. A part that is
    ''' missing or repeated at that level throws.
    ''' </summary>
    Private Shared Function Find(ByVal tv As TreeView, ByVal FullPath As String) As TreeNode
        Dim oNodes As TreeNodeCollection = tv.Nodes
        Dim oNode As TreeNode = Nothing
        For Each sPart As String In Split(FullPath, "\")
            oNode = oNodes.Cast(Of TreeNode).Single(Function(n) n.Text = sPart)
            oNodes = oNode.Nodes
        Next
        Return oNode
    End Function

    Private Shared Sub Expand(ByVal tv As TreeView, ByVal FullPath As String)
        Find(tv, FullPath).Expand()
        ' Lets queued messages run so the nodes the expansion adds are present before the caller
        ' looks.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A left mouse-down on the node, as a click or the start of a drag gives.
    ''' </summary>
    Private Shared Sub Click(ByVal tv As TreeView, ByVal FullPath As String)
        Dim oNode As TreeNode = Find(tv, FullPath)
        ' Scrolling the node into view and processing messages gives its bounds real screen
        ' positions.
        oNode.EnsureVisible()
        Application.DoEvents()
        ' The point is 4 pixels in from the node's left edge, halfway down its height.
        Dim oPoint As Drawing.Point = oNode.Bounds.Location + New Drawing.Size(4, oNode.Bounds.Height \ 2)
        ' OnMouseDown is protected, so it is raised through reflection, with one click and no
        ' wheel movement.
        RaiseEvent_(tv, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, oPoint.X, oPoint.Y, 0))
    End Sub

    ''' <summary>
    ''' Drags the text over the control and drops it there when the control takes it.
    ''' </summary>
    Private Shared Function Drop(ByVal oTarget As Control, ByVal Text As String) As Boolean
        ' The drag offers Copy and starts with Effect None. Only a DragEnter handler that takes
        ' the text changes Effect.
        Dim oArgs As New DragEventArgs(New DataObject(DataFormats.Text, Text), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None)
        RaiseEvent_(oTarget, "OnDragEnter", oArgs)
        ' A target that left Effect at None refused the text, so no drop is raised.
        If oArgs.Effect = DragDropEffects.None Then Return False
        RaiseEvent_(oTarget, "OnDragDrop", oArgs)
        Return True
    End Function

    ''' <summary>
    ''' Clicks the cell, types the text and commits it with the key, on the display as a user does,
    ''' until the edit ends or a message answers it.
    ''' </summary>
    Private Sub EditCell(ByVal dgv As DataGridView, ByVal Row As Integer, ByVal Column As String, ByVal Text As String, ByVal Key As String)
        Dim oCell As Drawing.Rectangle = dgv.GetCellDisplayRectangle(dgv.Columns(Column).Index, Row, False)
        ' The cell's middle is turned into screen coordinates for xdotool.
        Dim oPoint As Drawing.Point = dgv.PointToScreen(oCell.Location + New Drawing.Size(oCell.Width \ 2, oCell.Height \ 2))
        ' The "--" keeps text such as "-80.5" from being read as an xdotool option.
        Process.Start("xdotool", String.Format("mousemove {0} {1} click 1 type -- {2}", oPoint.X, oPoint.Y, Text)).WaitForExit()
        ' Waits until the cell is in edit mode and its editor shows all the typed text.
        Pump(Function() dgv.IsCurrentCellInEditMode AndAlso dgv.EditingControl.Text = Text)
        Dim oKeys As New KeyPreprocessing
        ' The filter is in place only while the committing key is sent. It is removed once the
        ' edit ends.
        Application.AddMessageFilter(oKeys)
        Process.Start("xdotool", "key " & Key).WaitForExit()
        ' The message count before the key lets the wait also end when a refusal box has been
        ' answered.
        Dim iMessages As Integer = moMessages.Count
        Pump(Function() Not dgv.IsCurrentCellInEditMode OrElse moMessages.Count > iMessages)
        Application.RemoveMessageFilter(oKeys)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Hands a key to its control's key preprocessing, where Enter and Tab reach the grid, as the
    ''' program's message loop does and DoEvents does not.
    ''' </summary>
    Private Class KeyPreprocessing
        Implements IMessageFilter

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            ' The standard Windows message number for a key press.
            Const WM_KEYDOWN As Integer = &H100
            Dim oControl As Control = Control.FromHandle(m.HWnd)
            ' Returning True marks the message as handled, so it is not dispatched a second time.
            Return m.Msg = WM_KEYDOWN AndAlso oControl IsNot Nothing AndAlso oControl.PreProcessControlMessage(m) = PreProcessControlState.MessageProcessed
        End Function
    End Class

    Private Shared Sub RaiseEvent_(ByVal oControl As Control, ByVal Method As String, ByVal Args As EventArgs)
        ' Finds the protected On method on Control by name and calls it on the given control.
        GetType(Control).GetMethod(Method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oControl, {Args})
    End Sub

    Private Shared Sub Pump(ByVal Done As Func(Of Boolean))
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Do Until Done()
            ' Gives up after 15 s, pumping messages every 20 ms until then.
            If oWatch.ElapsedMilliseconds > 15000 Then Throw New TimeoutException()
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Answers the message boxes (Yes or OK, keeping their text) and the print dialogs (print to
    ''' msPrintFile) that the dialogs open.
    ''' </summary>
    Private Sub moAnswer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moAnswer.Tick
        ' A snapshot is taken because answering a box closes forms while the loop is running.
        For Each oOpen As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If oOpen.GetType().Name = "MessageBoxForm" Then
                moMessages.Add(CStr(oOpen.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oOpen)))
                ' Ordering by Text <> "Yes" puts the Yes button first, since False sorts before
                ' True. A box with no Yes gets its first button, such as OK.
                oOpen.Controls.Cast(Of Control).OfType(Of Button).OrderBy(Function(b) b.Text <> "Yes").First().PerformClick()
            ElseIf oOpen.Text = "Print" AndAlso oOpen.Visible Then
                ' The only check box in the print dialog's first control is checked, then OK is
                ' pressed.
                oOpen.Controls(0).Controls.OfType(Of CheckBox).Single().Checked = True
                oOpen.Controls.OfType(Of Button).Single(Function(b) b.Text = "OK").PerformClick()
            ElseIf oOpen.Text = "Save As" AndAlso oOpen.Visible Then
                ' Mono's file dialog deadlocks when closed while it still makes its thumbnails.
                miSaveAsTicks += 1
                ' The Save As dialog is left alone until it has been shown for 20 ticks.
                If miSaveAsTicks < 20 Then Continue For
                ' The first combo box that allows typing takes the file name.
                oOpen.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList).Text = msPrintFile
                oOpen.Controls.OfType(Of Button).Single(Function(b) b.Text = "Save").PerformClick()
            End If
        Next
    End Sub

    ' --- the database ---

    Private Function Rows(ByVal Recipe As String, ByVal Table As String) As DataRow()
        Dim oTable As New DataTable
        Dim arlRecipes As New ArrayList
        ' Reads every recipe, then picks the single one with this name. A missing or repeated name
        ' throws.
        moDB.GetDb(arlRecipes, "RecipeDatabase", "Recipe")
        moDB.GetDb(CInt(arlRecipes.Cast(Of DbSetup.Recipe).Single(Function(r) r.RecipeName = Recipe).RecipeID), oTable, "RecipeDatabase", Table)
        ' Rows are sorted by the table's id column: "Loops" gives "LoopID", while "Equipment" has
        ' no trailing s and gives "EquipmentID".
        Return oTable.Select("", Table.TrimEnd("s"c) & "ID")
    End Function

    Private Shared Sub Execute(ByVal Database As String, ByVal Sql As String, ByVal Value As Object)
        ' Starts from DbSetup's connection string, with only the database name swapped in.
        Dim oBuilder As New SqlClient.SqlConnectionStringBuilder(DbSetupConnection())
        oBuilder.InitialCatalog = Database
        Using oConn As New SqlClient.SqlConnection(oBuilder.ConnectionString)
            oConn.Open()
            Dim oCmd As New SqlClient.SqlCommand(Sql, oConn)
            ' Every statement passed in uses the single parameter @p.
            oCmd.Parameters.AddWithValue("@p", Value)
            oCmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Shared Function DbSetupConnection() As String
        ' Reads the connection string by the name DbSetup's setting uses, from the test project's
        ' own config file.
        Return Configuration.ConfigurationManager.ConnectionStrings("DbSetup.Properties.Settings.RecipeDatabaseConnectionString").ConnectionString
    End Function
End Class
