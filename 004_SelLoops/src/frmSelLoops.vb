' Lets the user choose process loops for a batch run or a recipe by browsing OPC servers in a
' tree, writing the choices into the Loops and Equipment tables through DatabaseSetup, and showing
' them in an editable grid. Load sets the mode and lock state. A timer started on activation does
' the one-shot browse and grid fill and, for batches, redraws the run time from the last EFT row.
' Nodes of servers listed in QUAVOVEXServerList.txt are added whole by click or drag; other
' servers need their items dragged into the text boxes, all from one server. Table changes are
' reported through ParentNotify.
Imports OPCDA.NET
Imports QuavovexEventLogger.QUAVOVEXEventLogger
Imports System.Threading
Imports DbSetup
Imports System.Reflection
Imports System.Drawing.Printing


''' <summary>
''' Both constructors store the database name and type. The code tests msDBType for the exact
''' strings "Batch" and "Recipe", and a type other than these goes down the batch path in Load but
''' down the recipe path in RefreshloopsGrid and the table writers.
''' </summary>
Public Class frmSelLoops
    ''' <summary>
    ''' Raised with "Loops Closing", "Loops Table Changed", "Loops Table Edit" and "Deactivate
    ''' Loop". BatchName always carries msDBName, and X carries the LoopID only for "Deactivate
    ''' Loop".
    ''' </summary>
    Public Event ParentNotify(ByVal Sender As Object, ByVal e As ChildFormEventArgs)

    ''' <summary>
    ''' The single open OPC connection. BrowseServers opens it on the first listed server, each
    ''' Browse method disconnects and replaces it, and FormClosing disconnects it. A failed connect
    ''' leaves it Nothing.
    ''' </summary>
    Private moOPC As OPCDA.NET.OpcServer
    ''' <summary>
    ''' Browse tree of the server connected last. BrowseServers takes its ImageList for tvOPC, and
    ''' the item drop handlers pass moDragNode to its ItemName, so they use whichever server was
    ''' expanded most recently.
    ''' </summary>
    Private moItemTree As OPCDA.NET.BrowseTree
    ''' <summary>
    ''' One-shot requests for Timer1_Tick: while a flag is True, the next tick clears it and runs
    ''' BrowseServers or RefreshloopsGrid. Load sets both flags, and btnAsEq_Click sets the refresh
    ''' flag again after the equipment dialog closes.
    ''' </summary>
    Private mbBrowseFlag As Boolean
    Private mbRefLpsFlag As Boolean
    ''' <summary>
    ''' True while RefreshloopsGrid rebinds and fills the grid, so CellValueChanged does not write
    ''' those programmatic changes back to the database.
    ''' </summary>
    Private mbRefLpsBusy As Boolean
    ''' <summary>
    ''' Set by ItemDrag when a branch node of a non-QUAVOVEX server is dragged. The item text boxes
    ''' and the grid then refuse the drop, and only txtLpName accepts it.
    ''' </summary>
    Private mbLpNameFlag As Boolean
    ''' <summary>
    ''' Node under the mouse at the last MouseDown. It is Nothing when the click was on a root,
    ''' machine or server node or missed all nodes, and every add path starts from it.
    ''' </summary>
    Private moDragNode As System.Windows.Forms.TreeNode
    ''' <summary>
    ''' Batch or recipe name. It picks the data source for batches, is matched against RecipeName
    ''' for recipes, and travels as BatchName in every ParentNotify.
    ''' </summary>
    Private msDBName As String
    Private msDBType As String
    Private moDB As DatabaseSetup
    ''' <summary>
    ''' Recipe key: looked up by name in Load for recipes, and 0 for batches. It is stamped on new
    ''' loop and equipment rows and passed to GetDb to scope the recipe tables.
    ''' </summary>
    Private miRecipeID As Integer = 0
    ''' <summary>
    ''' May be Nothing when the two-argument constructor is used; every logging call checks it
    ''' first.
    ''' </summary>
    Private moErrLog As QuavovexEventLogger.QUAVOVEXEventLogger
    ''' <summary>
    ''' Localized texts read by LocalizeForm, which Load calls before any of them is used.
    ''' </summary>
    Private msBrowsing As String
    Private msOPCServers As String
    Private msNoItems As String
    Private msCantDrop As String
    Private msConfirmRmv As String
    Private msWarnRmvLoop As String
    Private msMinReq As String
    Private msSameSvr As String
    ''' <summary>
    ''' Most drag, drop and delete handlers return early while this is True; the edit buttons are
    ''' disabled instead.
    ''' </summary>
    Private mbReadOnly As Boolean = False
    ''' <summary>
    ''' Set in Load when the recipe is already used in a batch; it keeps ReadOnlyMode from being
    ''' switched off.
    ''' </summary>
    Private mbRecipeInUse As Boolean = False
    ''' <summary>
    ''' Setting True disables the edit buttons and the grid. Setting False re-enables them only when
    ''' the recipe is not in use and the batch has not ended, so a caller cannot unlock either case.
    ''' </summary>
    Public Property ReadOnlyMode() As Boolean
        Get
            Return mbReadOnly
        End Get
        Set(ByVal Value As Boolean)
            ' When the value equals the current one nothing changes, but the title is still
            ' rebuilt below.
            If Value <> mbReadOnly Then
                If Value = True Then
                    mbReadOnly = True
                    btnAddItems.Enabled = False
                    btnAddQUAVOVEX.Enabled = False
                    btnRemove.Enabled = False
                    btnRmvAll.Enabled = False
                    btnAsEq.Enabled = False
                    dgvLoops.ReadOnly = True
                Else
                    If mbRecipeInUse = False And mbBatchEnded = False Then
                        mbReadOnly = False
                        btnAddItems.Enabled = True
                        btnAddQUAVOVEX.Enabled = True
                        btnRemove.Enabled = True
                        btnRmvAll.Enabled = True
                        btnAsEq.Enabled = True
                        dgvLoops.ReadOnly = False
                    End If
                End If
            End If
            SetFormTitle()
        End Set
    End Property

    Public ReadOnly Property Revision() As String
        Get
            Return VersionTracking.RevisionString
        End Get
    End Property

    ''' <summary>
    ''' Set by the table writers when they add, update, deactivate or delete a row. The caller that
    ''' started the change raises one "Loops Table Changed" and clears it.
    ''' </summary>
    Private mbLoopChanged As Boolean
    ''' <summary>
    ''' Counts timer ticks so the run-time label is redrawn on every second tick rather than on
    ''' every tick.
    ''' </summary>
    Private miTimerCount As Integer = 0
    ''' <summary>
    ''' Start of the current EFT period. For batches it is read again from the database before each
    ''' redraw; for recipes it is Now and never shown.
    ''' </summary>
    Private mdBatchStartTime As DateTime
    ''' <summary>
    ''' True when the last EFT row has an EndTime later than 1 Jan 1800. The label then reads Run
    ''' Ended and editing stays locked.
    ''' </summary>
    Private mbBatchEnded As Boolean = False
    Private mbDecHrs As Boolean = False
    ''' <summary>
    ''' Chooses the run-time format in Timer1_Tick: False gives h:mm:ss, and True gives decimal
    ''' hours.
    ''' </summary>
    Public Property DisplayDecimalEFT() As Boolean
        Get
            Return mbDecHrs
        End Get
        Set(ByVal Value As Boolean)
            mbDecHrs = Value
        End Set
    End Property
    ''' <summary>
    ''' Screen capture shared by btnCpy_Click, btnPrt_Click and PD_PrintPage.
    ''' </summary>
    Private memImage As Bitmap
    Private PPD As PrintDialog
    ''' <summary>
    ''' Declared WithEvents, so each PrintDocument assigned in btnPrt_Click is wired to PD_PrintPage
    ''' automatically.
    ''' </summary>
    Private WithEvents PD As System.Drawing.Printing.PrintDocument

    ''' <summary>
    ''' Builds the caption from mode, name and lock state. For example, a read-only batch named R12
    ''' gives "Run: R12 - Parameters (ReadOnly)". Any type other than "Batch" is shown as Setup.
    ''' </summary>
    Private Sub SetFormTitle()
        Dim sTitle As String
        If msDBType = "Batch" Then
            sTitle = "Run: " & msDBName
        Else
            sTitle = "Setup: " & msDBName
        End If
        sTitle &= " - Parameters"

        If mbReadOnly = True Then sTitle &= " (ReadOnly)"

        Me.Text = sTitle
    End Sub

    ''' <summary>
    ''' Starts the timer that does the first browse and grid fill, so that work happens only after
    ''' the form has been activated.
    ''' </summary>
    Private Sub frmSelLoops_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' (Replaces the On Open code of Access form LoopSetup module)
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Tells the parent first, so it hears of the close even when the disconnect below fails;
    ''' disconnect errors are swallowed.
    ''' </summary>
    Private Sub frmSelLoops_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim oRefEv As ChildFormEventArgs = New ChildFormEventArgs("Loops Closing")
        oRefEv.BatchName = msDBName
        RaiseEvent ParentNotify(Me, oRefEv)

        If Not moOPC Is Nothing Then
            Try
                'does garbage clean up disconnect or will it just terminate itself
                moOPC.Disconnect()
            Catch exc As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Order matters here. LocalizeForm must run before msBrowsing is shown, and moDB must exist
    ''' before the recipe lookups and the EFT read below. Recipes lock when already used in a batch.
    ''' Batches lock when their last EFT row has ended, and they always lose equipment reassignment
    ''' and Remove All.
    ''' </summary>
    Private Sub frmSelLoops_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' (Replaces the AfterInsert code of Access form LoopSetup module)
        LocalizeForm()
        mbBrowseFlag = True
        mbRefLpsFlag = True
        Me.GroupBox1.Text = msBrowsing
        GroupBox2.Visible = False

        Me.moDB = New DatabaseSetup(Me.moErrLog)
        If moDB Is Nothing Then MsgBox("Create DBsetup failed")

        If msDBType = "Recipe" Then
            ' GetRecipeID returns 0 when no recipe has this name.
            miRecipeID = GetRecipeID()
            If GetRecipeInUse() = True Then
                mbRecipeInUse = True
                mbReadOnly = True
                Me.btnAddItems.Enabled = False
                Me.btnAddQUAVOVEX.Enabled = False
                Me.btnRemove.Enabled = False
                Me.btnRmvAll.Enabled = False
                Me.dgvLoops.ReadOnly = True
                btnAsEq.Enabled = False
            End If
            ' Recipes have no run clock; the timer draws run time only for batches.
            mdBatchStartTime = Now
        Else 'Batch
            btnAsEq.Enabled = False
            btnRmvAll.Enabled = False
            miRecipeID = 0
            ' Initial value only; Timer1_Tick reads it again before each redraw.
            mdBatchStartTime = GetLastEFTReset()
            Try
                Dim sql As DbSetup.SqlInformation
                Dim oEFT As DataTable = New DataTable
                sql = Me.moDB.GetDb(False, oEFT, msDBName, "EFT")
                ' The last row is the current EFT period. An EFT table with no rows makes Rows(-1)
                ' throw, which lands in the Catch and shows the message box.
                Dim oCurrentEFTRow As DataRow = oEFT.Rows(oEFT.Rows.Count - 1)
                If IsDate(oCurrentEFTRow.Item("EndTime")) Then
                    ' Only an EndTime later than 1 Jan 1800 marks the run ended. An earlier date
                    ' or a non-date value leaves the batch editable.
                    If oCurrentEFTRow.Item("EndTime") > CDate("1/1/1800") Then
                        mbBatchEnded = True
                        mbReadOnly = True
                        Me.btnAddItems.Enabled = False
                        Me.btnAddQUAVOVEX.Enabled = False
                        Me.btnRemove.Enabled = False
                        Me.btnRmvAll.Enabled = False
                        Me.dgvLoops.ReadOnly = True
                    End If
                End If
            Catch ex As Exception
                MsgBox("Error in RefreshloopsGrid - GetStartEFT - " & ex.ToString)
            End Try
        End If

        ' Runs after the lock decision, so (ReadOnly) appears in the caption when either lock
        ' applied.
        SetFormTitle()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the StartTime of the last EFT row. It returns Now when that value is missing (as
    ''' when the table has no rows), not a date, or unreadable, which makes the run time show zero.
    ''' </summary>
    Private Function GetLastEFTReset() As DateTime
        If moDB Is Nothing Then Return Now

        Dim CurEfT As DataRow
        Dim EFTTbl As DataTable
        Dim sql As DbSetup.SqlInformation
        Dim dEFTStartTime As Date
        Try
            EFTTbl = New DataTable()
            sql = Me.moDB.GetDb(False, EFTTbl, msDBName, "EFT")
            ' The timer calls this every second: a run without EFT rows shows no message.
            If EFTTbl.Rows.Count = 0 Then Return Now
            ' The last row returned is taken as the current period, so the displayed run time
            ' counts from its StartTime.
            CurEfT = EFTTbl.Rows(EFTTbl.Rows.Count - 1)
            If Not IsDate(CurEfT.Item("StartTime")) Then
                dEFTStartTime = Now
            Else
                dEFTStartTime = CDate(CurEfT.Item("StartTime"))
            End If

        Catch ex As Exception
            MsgBox("Error in ReadLastEFTTReset")
            dEFTStartTime = Now
        End Try


        Return dEFTStartTime
    End Function


    ''' <summary>
    ''' Builds the two root branches of tvOPC: Local Servers from the local server list, and Network
    ''' Servers from the enumerated computers. It also opens moOPC and moItemTree on the first local
    ''' server to take the browse tree's ImageList. Any exception, including a failed connect, skips
    ''' the remaining steps, so the network branch is then not added and only a log entry records
    ''' the error.
    ''' </summary>
    Private Sub BrowseServers()

        Dim sTempNode As System.Windows.Forms.TreeNode
        Dim i As Integer
        Dim sTemp As System.Windows.Forms.TreeNode
        Dim sServers As String()
        Dim sMachines As String()

        Dim OpcServerBrowser As OPC.OpcServerBrowser = New OPC.OpcServerBrowser
        sServers = Nothing
        Me.Cursor = Cursors.WaitCursor

        Try

            ' Sleep a little bit before checking for the servers. 
            ' Local servers are slow to register when starting up. 
            System.Threading.Thread.Sleep(100)
            ' sServers is filled by reference. The sort orders the nodes alphabetically and also
            ' decides which server ends up in sServers(0) below.
            OpcServerBrowser.GetServerList(sServers)
            ' sort the list to be user friendly 
            Array.Sort(sServers)

            ' Show the local servers. 
            Me.tvOPC.Nodes.Add("Local Servers")

            ' The same six names are hidden under Network Servers in tvOPC_AfterExpand. UCase
            ' makes the comparison case-insensitive.
            For i = 0 To UBound(sServers)
                'Don't show the quavovex servers, except the niagra servers
                If (UCase(sServers(i)) <> "QUAVOVEX.AFS.1" And
                    UCase(sServers(i)) <> "QUAVOVEX.MODBUS.1" And
                    UCase(sServers(i)) <> "QUAVOVEX.MULTILOOPCTRLR.1" And
                    UCase(sServers(i)) <> "BIOFLOPRO.AB.1" And
                    UCase(sServers(i)) <> "QUAVOVEX.TCPMODBUS.1" And
                    UCase(sServers(i)) <> "QUAVOVEX.BF110.1") Then

                    ' Nodes(0) is Local Servers, added just above.
                    sTempNode = Me.tvOPC.Nodes(0).Nodes.Add(sServers(i))
                    sTempNode.ImageIndex = 11
                    sTempNode.SelectedImageIndex = 11

                    ' A placeholder child gives the node an expand button. Expanding it fires
                    ' tvOPC_AfterExpand, whose browse clears the placeholder and adds the real
                    ' items.
                    sTempNode.Nodes.Add(msNoItems)

                End If
            Next

            ' Leave one local server connects. This will be used later to 
            ' populate topics in the tree view 
            moOPC = New OPCDA.NET.OpcServer
            ' Connects to the first server in sorted order, which may be one of the hidden names.
            ' This connection is replaced as soon as the user expands a server.
            moOPC.Connect(sServers(0))
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)

            ' Assign image list from the BrowseTree object to the TreeView 
            tvOPC.ImageList = moItemTree.ImageList

            ' Add remote servers 
            sTemp = tvOPC.Nodes.Add("Network Servers")
            ' Each computer gets a placeholder child like the servers above, so expanding it lists
            ' that machine's OPC servers.
            sMachines = OPC.Common.ComApi.EnumComputers()

            For i = 0 To UBound(sMachines)
                sTempNode = sTemp.Nodes.Add(sMachines(i))
                sTempNode.ImageIndex = 16
                sTempNode.SelectedImageIndex = 16


                sTempNode.Nodes.Add(msNoItems)
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseServers - " & ex.ToString)
        End Try

        Me.Cursor = Cursors.Arrow

        ' Opens Local Servers; the network branch stays collapsed until the user expands it.
        If tvOPC.Nodes.Count > 0 Then tvOPC.Nodes(0).Expand()
        Me.GroupBox1.Text = msOPCServers
    End Sub


    ''' <summary>
    ''' Fills a local server node with that server's items. It drops the old connection, connects,
    ''' confirms with GetStatus, then builds an OPCDA.NET.BrowseTree and appends its root nodes
    ''' under Node. Any failure before the tree step shows a message box, logs, resets the cursor
    ''' and leaves moOPC Nothing, so the node keeps its previous children. Each expansion repeats
    ''' the whole sequence and rebuilds the branch.
    ''' </summary>
    Private Sub BrowseOPCServer(ByVal Server As String, ByVal Node As System.Windows.Forms.TreeNode)
        Dim hr As Integer
        Dim status As OPCDA.SERVERSTATUS
        status = Nothing

        Me.Cursor = Cursors.WaitCursor
        ' Do we need to disconnect the previous server?
        Try

            ' Disconnect errors are only logged; the new connection is attempted regardless.
            If Not moOPC Is Nothing Then
                'does garbage clean up disconnect or will it just terminate itself
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseOPCServer disconnecting - " & ex.ToString)
        End Try
        Try
            moOPC = New OPCDA.NET.OpcServer
            ' Connect to the selected OPC server 
            hr = moOPC.Connect(Server)

            ' OPC calls report failure through the returned HRESULT rather than by throwing, so it
            ' is tested here and again after GetStatus and CreateTree.
            If OPC.HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at connection to server.", , "QUAVOVEX OPC Browser")
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseOPCServer - " & hr.ToString)
                moOPC = Nothing
                Return
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message, , "QUAVOVEX OPC Browser")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseOPCServer connecting - " & ex.ToString)
            moOPC = Nothing
            Return
        End Try
        ' Get the status and check if the server is running to avoid receiving a bunch 
        ' of false errors while browsing 
        hr = moOPC.GetStatus(status)

        ' On failure the new connection is closed again, so no unchecked connection stays in
        ' moOPC.
        If OPC.HRESULTS.Failed(hr) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & hr.ToString & " at GetStatus.", , "QUAVOVEX OPC Browser")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseOPCServer get status - " & hr.ToString)
            moOPC.Disconnect()
            moOPC = Nothing
            Return
        End If

        ' From here on a failure leaves the node emptied, since its children are cleared before
        ' the tree is built, and moOPC stays connected.
        Try
            ' Remove previous items 
            Node.Nodes.Clear()


            ' Create new BrowseTree 
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)

            ' Let the items to be populated within the class implementation 
            Threading.Thread.Sleep(500) ' Sleep a little bit. 
            ' The first tree is discarded after the pause; only the second one is filled and used.
            moItemTree = Nothing

            moItemTree = New OPCDA.NET.BrowseTree(moOPC)

            ' Populate the tree with items 
            hr = moItemTree.CreateTree()

            ' A failed CreateTree leaves Node with no children, not even the placeholder.
            If OPC.HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at browsing the server.", , "QUAVOVEX OPC Browser")
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseOPCServer refresh tree - " & hr.ToString)
                Return
            End If

            If Not moItemTree.Root Is Nothing Then
                ' Root holds the browse tree's top-level nodes, which become children of the
                ' expanded server node.
                Node.Nodes.AddRange(moItemTree.Root)
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseOPCServer refresh tree - " & ex.ToString)
        End Try
        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Same sequence as BrowseOPCServer for a server on another computer, connecting by machine and
    ''' server name. Node is the server node below its machine in the network branch.
    ''' </summary>
    Private Sub BrowseNetServer(ByVal Machine As String, ByVal Server As String, ByVal Node As System.Windows.Forms.TreeNode)

        Dim hr As Integer
        Dim status As OPCDA.SERVERSTATUS
        status = Nothing

        Me.Cursor = Cursors.WaitCursor
        ' Do we need to disconnect the previous server?
        Try

            If Not moOPC Is Nothing Then
                'does garbage clean up disconnect or will it just terminate itself
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseNetServer disconnecting - " & ex.ToString)
        End Try
        Try
            moOPC = New OPCDA.NET.OpcServer
            ' Connect to the selected OPC server 
            hr = moOPC.Connect(Machine, Server)

            If OPC.HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at connection to server.", , "QUAVOVEX net OPC Browser")
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseNetServer - " & hr.ToString)
                moOPC = Nothing
                Return
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message, , "QUAVOVEX net OPC Browser")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseNetServer connecting - " & ex.ToString)
            moOPC = Nothing
            Return
        End Try
        ' Get the status and check if the server is running to avoid receiving a bunch 
        ' of false errors while browsing 
        hr = moOPC.GetStatus(status)

        If OPC.HRESULTS.Failed(hr) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & hr.ToString & " at GetStatus.", , "QUAVOVEX net OPC Browser")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseNetServer get status - " & hr.ToString)
            moOPC.Disconnect()
            moOPC = Nothing
            Return
        End If

        Try
            ' Remove previous items 
            Node.Nodes.Clear()

            ' Create new BrowseTree 
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)

            ' Let the items to be populated within the class implementation 
            Threading.Thread.Sleep(500) ' Sleep a little bit. 
            moItemTree = Nothing

            moItemTree = New OPCDA.NET.BrowseTree(moOPC)

            ' Populate the tree with items 
            hr = moItemTree.CreateTree()

            If OPC.HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at browsing the server.", , "QUAVOVEX net OPC Browser")
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseNetServer refresh tree - " & hr.ToString)
                Return
            End If
            If Not moItemTree.Root Is Nothing Then
                Node.Nodes.AddRange(moItemTree.Root)
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseNetServer refresh tree - " & ex.ToString)
        End Try
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Uses the same connect, status check and tree build as BrowseOPCServer but copies only two
    ''' levels from the browse tree. Each top-level node becomes a controller node under Node, and
    ''' each of its children that has children of its own becomes a loop node. Loop nodes are added
    ''' without their children, so they are leaves. Their Tag records whether a child named Shutdown
    ''' was found, and AddQUAVOVEXLoop passes that Tag on to the loop row.
    ''' </summary>
    Private Sub BrowseQUAVOVEXServer(ByVal Server As String, ByVal Node As System.Windows.Forms.TreeNode)
        ' Browse an QUAVOVEX server
        Dim hr As Integer
        Dim eChild As System.Windows.Forms.TreeNode
        Dim eSub As System.Windows.Forms.TreeNode
        Dim eTag As System.Windows.Forms.TreeNode
        Dim eShtDn As System.Windows.Forms.TreeNode
        Dim eSub1 As System.Windows.Forms.TreeNode
        Dim status As OPCDA.SERVERSTATUS
        status = Nothing

        Me.Cursor = Cursors.WaitCursor
        ' Do we need to disconnect the previous server?
        Try

            If Not moOPC Is Nothing Then
                'does garbage clean up disconnect or will it just terminate itself
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseQUAVOVEXServer disconnecting - " & ex.ToString)
        End Try
        Try
            moOPC = New OPCDA.NET.OpcServer
            ' Connect to the selected OPC server 
            hr = moOPC.Connect(Server)

            If OPC.HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at connection to server.", , "QUAVOVEX OPC Browser")
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseQUAVOVEXServer connecting - " & hr.ToString)
                moOPC = Nothing
                Return
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message, , "QUAVOVEX OPC Browser")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseQUAVOVEXServer connecting - " & ex.ToString)
            moOPC = Nothing
            Return
        End Try
        ' Get the status and check if the server is running to avoid receiving a bunch 
        ' of false errors while browsing 
        hr = moOPC.GetStatus(status)

        If OPC.HRESULTS.Failed(hr) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & hr.ToString & " at GetStatus.", , "QUAVOVEX OPC Browser")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseQUAVOVEXServer get status - " & hr.ToString)
            moOPC.Disconnect()
            moOPC = Nothing
            Return
        End If

        Try
            ' Remove previous items 
            Node.Nodes.Clear()

            ' Create new BrowseTree 
            moItemTree = New OPCDA.NET.BrowseTree(moOPC)

            ' Let the items to be populated within the class implementation 
            Threading.Thread.Sleep(500) ' Sleep a little bit. 
            moItemTree = Nothing

            moItemTree = New OPCDA.NET.BrowseTree(moOPC)

            ' Populate the tree with items 
            hr = moItemTree.CreateTree()

            If OPC.HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at browsing the server.", , "QUAVOVEX OPC Browser")
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseQUAVOVEXServer refresh tree - " & hr.ToString)
                Return
            End If
            If Not moItemTree.Root Is Nothing Then
                eShtDn = Nothing
                ' Example: a root node Ctrl1 with children Loop2 (holding PV, SP and Shutdown) and
                ' Info (no children) yields Ctrl1 with one leaf, Loop2, tagged ShutDnOK; Info is
                ' dropped.
                For Each eChild In moItemTree.Root
                    eSub = Node.Nodes.Add(eChild.Text)
                    For Each eTag In eChild.Nodes
                        If eTag.Nodes.Count > 0 Then
                            eShtDn = eSub.Nodes.Add(eTag.Text)
                            eShtDn.ImageIndex = 24
                            eShtDn.SelectedImageIndex = 28
                            ' Default tag, replaced below only when a child's text equals
                            ' Shutdown.
                            eShtDn.Tag = "NoShutDn"
                            For Each eSub1 In eTag.Nodes
                                If eSub1.Text = "Shutdown" Then
                                    eShtDn.Tag = "ShutDnOK"
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.BrowseQUAVOVEXServer refresh tree - " & ex.ToString)
        End Try
        Me.Cursor = Cursors.Arrow

    End Sub


    ''' <summary>
    ''' Does the form's deferred work. It runs the one-shot browse and grid refresh requested by the
    ''' flags and, for batches, redraws the run-time label on every second tick. When both flags are
    ''' set, as on the first tick after Load, the browse runs before the refresh.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' (Replaces the AfterInsert code of Access form LoopSetup module)

        If mbBrowseFlag Then
            mbBrowseFlag = False
            BrowseServers()
        End If

        If mbRefLpsFlag Then
            mbRefLpsFlag = False
            RefreshloopsGrid()
        End If
        miTimerCount += 1
        ' Resets the counter, so the label work below runs on ticks 2, 4, 6 and so on.
        If miTimerCount >= 2 Then
            miTimerCount = 0

            If Me.msDBType = "Batch" Then
                If mbBatchEnded Then
                    lblEFT.Text = "RUN TIME:  Run Ended"
                Else
                    ' Re-read on each redraw, so an EFT reset written elsewhere restarts the
                    ' displayed clock.
                    mdBatchStartTime = GetLastEFTReset()

                    If Not mbDecHrs Then
                        Dim TotalSecs As Long
                        ' Example: 3725 seconds since StartTime gives TotMins 62 and Secs 5, then
                        ' Hrs 1 and Mins 2, shown as 1:02:05. Hours are not capped at 24.
                        TotalSecs = DateDiff(DateInterval.Second, mdBatchStartTime, Now)
                        Dim TotMins As Long = TotalSecs \ 60
                        Dim Secs As Long = TotalSecs Mod 60
                        Dim Hrs As Long = TotMins \ 60
                        Dim Mins As Long = TotMins Mod 60

                        lblEFT.Text = "RUN TIME:  " & Format(Hrs, "###0") & ":" & Format(Mins, "00") & ":" & Format(Secs, "00")
                    Else
                        Dim dTotRunTimeHrs As Single
                        ' Example: 3725 seconds / 3600 = 1.0347 hours, shown as 1.035 with the
                        ' ###0.000 format.
                        dTotRunTimeHrs = DateDiff(DateInterval.Second, mdBatchStartTime, Now) / 3600

                        lblEFT.Text = "RUN TIME:  " & Format(dTotRunTimeHrs, "###0.000")
                    End If
                End If
            End If

        End If


    End Sub

    ''' <summary>
    ''' Rebinds dgvLoops from the Loops table of the current batch or recipe and keeps only rows
    ''' with equipment. It sets column visibility and editability and adds two unbound columns,
    ''' Equipment and OPC Server, filled from the Equipment table by EquipmentID. Each of the three
    ''' stages has its own Try, so a failure in one still lets the later ones run. Callers run it
    ''' after every table change, and Timer1_Tick runs it when mbRefLpsFlag is set.
    ''' </summary>
    Private Sub RefreshloopsGrid()
        ' Refresh grid information

        Dim arrRows() As DataRow

        'Exit if moDB doesn't point to a database object 
        If moDB Is Nothing Then Return

        Dim iEqID As Integer

        ' Guards CellValueChanged, which fires while the cells are filled below and would
        ' otherwise write every row back.
        mbRefLpsBusy = True


        'Set DataGridView datasource
        With dgvLoops
            Try
                ' Clearing the source and the columns first drops the unbound columns added last
                ' time, so they are not duplicated.
                .DataSource = Nothing
                .Columns.Clear()

                'Set properties for loop grid
                Dim tblLoops As DataTable
                Dim sql As DbSetup.SqlInformation

                tblLoops = New DataTable
                If Me.msDBType = "Batch" Then
                    sql = Me.moDB.GetDb(False, tblLoops, msDBName, "Loops")
                Else
                    sql = Me.moDB.GetDb(miRecipeID, tblLoops, "RecipeDatabase", "Loops")
                End If

                ' Rows without a positive EquipmentID are hidden from the grid but stay in the
                ' database.
                tblLoops = ShowOnlyHdwLoops(tblLoops)
                .DataSource = tblLoops
            Catch ex As Exception
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.RefreshloopsGrid set datasource - " & ex.ToString)
            End Try

            ' All columns start read-only. Only AliasName and InitialSetpoint are opened for
            ' editing, and a read-only recipe closes them again.
            Try
                'Set column format for each column
                For intColNum As Integer = 0 To .Columns.Count - 1
                    ' Every bound column starts at width 86 and read-only; the named columns below
                    ' override that.
                    .Columns.Item(intColNum).Width = 86
                    .Columns.Item(intColNum).ReadOnly = True
                Next

                ' These column names must exist in the bound table. A missing name throws, the
                ' rest of this block is skipped, and the exception text is shown.
                .Columns.Item("LoopName").HeaderText = "Parameter"
                .Columns.Item("LoopID").Visible = False
                .Columns.Item("UserName").Visible = False
                .Columns.Item("EquipmentID").Visible = False
                .Columns.Item("OPCServerTagIDPV").Visible = False
                .Columns.Item("OPCServerTagIDSP").Visible = False
                .Columns.Item("OPCServerTagIDOUT").Visible = False
                .Columns.Item("OPCServerTagIDUNITS").Visible = False
                .Columns.Item("OPCServerTagIDMODE").Visible = False
                .Columns.Item("InActive").Visible = False
                .Columns.Item("AliasName").ReadOnly = False
                .Columns.Item("InitialSetpoint").ReadOnly = False
                .Columns.Item("LoopName").Width = 110
                .Columns.Item("AliasName").Width = 110
                .Columns.Item("LoopShutdown").Visible = False
                .Columns.Item("LoopShutdownable").Visible = False
                ' RecipeID exists only in recipe tables, so it is touched only in recipe mode.
                If Me.msDBType = "Recipe" Then
                    .Columns.Item("RecipeID").Visible = False
                    If mbReadOnly Then
                        .Columns.Item("AliasName").ReadOnly = True
                        .Columns.Item("InitialSetpoint").ReadOnly = True
                    End If
                End If
                ' Unbound columns, added after binding so they sit at the right. Their cells are
                ' filled in the next stage.
                .Columns.Add("OPCServer", "OPC Server")
                .Columns.Item("OPCServer").Width = 105
                .Columns.Item("OPCServer").ReadOnly = True
                .Columns.Add("Equipment", "Equipment")
                .Columns.Item("Equipment").Width = 105
                .Columns.Item("Equipment").ReadOnly = True

            Catch ex As Exception
                MsgBox(ex.ToString)
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.RefreshloopsGrid set columns - " & ex.ToString)
            End Try

            Try
                Dim tblEquipment As DataTable
                Dim sql As DbSetup.SqlInformation
                tblEquipment = New DataTable
                If Me.msDBType = "Batch" Then
                    ' Batch Equipment is read through the overload without the leading Boolean
                    ' that is used for Loops.
                    sql = Me.moDB.GetDb(tblEquipment, msDBName, "Equipment")
                Else
                    sql = Me.moDB.GetDb(miRecipeID, tblEquipment, "RecipeDatabase", "Equipment")
                End If

                For Each oRow As DataGridViewRow In .Rows
                    'Search for Equipment ID in Equipment table to fill OPC Server reference
                    iEqID = CInt(oRow.Cells("EquipmentID").Value)

                    ' EquipmentID is compared as a quoted literal, for example EquipmentID = '7'.
                    ' When no equipment row matches, both added cells stay empty.
                    arrRows = tblEquipment.Select("EquipmentID = '" & iEqID & "'")
                    If arrRows.Length <> 0 Then
                        oRow.Cells("Equipment").Value = arrRows(0).Item("EquipmentName")
                        oRow.Cells("OPCServer").Value = arrRows(0).Item("OPCServer")
                    End If
                Next
            Catch ex As Exception
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.RefreshloopsGrid fill fields - " & ex.ToString)
            End Try
        End With

        mbRefLpsBusy = False
    End Sub
    ''' <summary>
    ''' If the path below the server contains a backslash, the node is a single loop under a
    ''' controller. Otherwise the node is the controller, and every child node is added as a loop.
    ''' The shutdown tag comes from the node built by BrowseQUAVOVEXServer.
    ''' </summary>
    Private Sub AddQUAVOVEXLoop(ByVal Node As System.Windows.Forms.TreeNode)
        Dim sNodeText As String = ""
        Dim sNodeText2 As String = ""
        Dim sTopic As String
        Dim sEquipment As String
        Dim iEqID As Integer
        Dim iLoc As Integer
        Dim sEqipServer As String
        Dim sLoops As System.Windows.Forms.TreeNode
        Dim oRefEv As ChildFormEventArgs
        Try
            sTopic = Node.FullPath
            sEquipment = GetItemFromFullPath(sTopic)
            sEqipServer = GetServerFromFullPath(sTopic)

            ' Example: FullPath Local Servers\Srv1\Ctrl1\Loop2 gives sEquipment Ctrl1\Loop2 and
            ' server Srv1. The backslash at position 6 splits it into controller Ctrl1 and loop
            ' Loop2.
            iLoc = InStr(sEquipment, "\")
            If iLoc > 1 Then
                'Clicked on a loop on OPC server 
                'Get/Make equipment in Equipment Table
                sNodeText = Microsoft.VisualBasic.Left(sEquipment, iLoc - 1)
                sNodeText2 = Microsoft.VisualBasic.Right(sEquipment, Len(sEquipment) - iLoc)
                iEqID = AddEquipToTable(sNodeText, sEqipServer)
                ' AddEquipToTable returns -1 on failure, and the loop is then not written.
                If iEqID >= 0 Then
                    'Create QUAVOVEX loops
                    AddQUAVOVEXLpToTable(sNodeText2, sNodeText, iEqID, CStr(Node.Tag))
                End If
            Else
                'Clicked on a Controller on OPC server
                'Get/Make equipment in Equipment Table
                iEqID = AddEquipToTable(sEquipment, sEqipServer)
                'Create QUAVOVEX loops
                If iEqID >= 0 Then
                    ' Each child of the controller node is a loop leaf built by
                    ' BrowseQUAVOVEXServer, and its own Tag supplies the shutdown flag.
                    For Each sLoops In Node.Nodes
                        AddQUAVOVEXLpToTable(sLoops.Text, sEquipment, iEqID, CStr(sLoops.Tag))
                    Next
                End If
            End If
            ' One notice covers all loops written by this call.
            If mbLoopChanged Then
                mbLoopChanged = False
                oRefEv = New ChildFormEventArgs("Loops Table Changed")
                oRefEv.BatchName = msDBName
                RaiseEvent ParentNotify(Me, oRefEv)
            End If

        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.AddQUAVOVEXLoop - " & ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Writes one loop of a QUAVOVEX controller, deriving its five OPC item names from the
    ''' controller and loop names. It looks the loop up by name and EquipmentID. A new loop is added
    ''' with a generated alias. For a batch, an existing loop is rewritten with its LoopID, UserName
    ''' and AliasName kept and InActive False, which reactivates a removed loop. For a recipe, an
    ''' existing match is left unchanged and mbLoopChanged is not set.
    ''' </summary>
    Private Sub AddQUAVOVEXLpToTable(ByVal LpName As String, ByVal EqName As String, ByVal EqID As Integer, ByVal ShtDn As String)
        '  Add the loop to the Access 97 loop table if needed
        Dim s97Loop As DbSetup.Loops
        Dim row() As DataRow
        Try
            Dim tblLoops As DataTable
            Dim sql As DbSetup.SqlInformation

            tblLoops = New DataTable
            If Me.msDBType = "Batch" Then
                sql = Me.moDB.GetDb(True, tblLoops, msDBName, "Loops")
            Else
                sql = Me.moDB.GetDb(miRecipeID, tblLoops, "RecipeDatabase", "Loops")
            End If
            ' The name is quoted with doubled apostrophes, so a loop name like Tank's does not
            ' break the filter expression.
            row = tblLoops.Select("LoopName = '" & Replace(LpName, "'", "''") & "' And EquipmentID = '" & EqID & "'")

            s97Loop = New DbSetup.Loops
            s97Loop.LoopName = LpName
            ' Example: EqName Ctrl1 and LpName Loop2 give Ctrl1.Loop2.PV, .SP, .OU, .Mode and
            ' .Units.
            s97Loop.OPCServerTagPV = EqName & "." & LpName & ".PV"
            s97Loop.OPCServerTagSP = EqName & "." & LpName & ".SP"
            s97Loop.OPCServerTagOUT = EqName & "." & LpName & ".OU"
            s97Loop.OPCServerTagMODE = EqName & "." & LpName & ".Mode"
            s97Loop.OPCServerTagUNITS = EqName & "." & LpName & ".Units"
            s97Loop.EquipmentID = EqID
            s97Loop.RecipeID = miRecipeID
            s97Loop.LoopShutdown = False
            ' Only the exact tag ShutDnOK marks the loop shutdownable. NoShutDn, and the empty
            ' string from a node without a tag, both give False.
            If ShtDn = "ShutDnOK" Then
                s97Loop.LoopShutdownable = True
            Else
                s97Loop.LoopShutdownable = False
            End If
            s97Loop.InActive = False
            Try
                If row.Length = 0 Then
                    'Loop does not exist in database yet
                    s97Loop.AliasName = LpName & "_" & GetControllerSuffix(EqName)
                    ' Alias example: loop Temp on controller Reactor_3 becomes Temp_R3 through
                    ' GetControllerSuffix.
                    If Me.msDBType = "Batch" Then
                        sql = Me.moDB.AddDb(s97Loop, msDBName, "Loops")
                    Else
                        sql = Me.moDB.AddDb(s97Loop, "RecipeDatabase", "Loops")
                    End If
                    mbLoopChanged = True
                Else
                    'loop with this name already exists, update the record
                    If Me.msDBType = "Batch" Then
                        ' The stored row keeps its key and user-edited names. The tag names,
                        ' equipment and shutdown fields are refreshed from the server tree.
                        s97Loop.LoopID = CDec(row(0).Item("LoopID"))
                        s97Loop.UserName = CStr(row(0).Item("Username"))
                        s97Loop.AliasName = CStr(row(0).Item("AliasName"))
                        Me.moDB.UpdateDb(s97Loop, msDBName, "Loops")
                        mbLoopChanged = True
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.ToString, , "BioCommand")
            End Try

        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.AddQUAVOVEXLpToTable - " & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Shortens a controller name to its first character plus everything after the first
    ''' underscore, or after the first space when there is no underscore; otherwise it returns the
    ''' full name. Examples: Ctrl_3 gives C3, Reactor A gives RA, and Fermenter gives Fermenter.
    ''' </summary>
    Private Function GetControllerSuffix(ByVal Controller As String) As String
        Dim iPos As Integer
        iPos = InStr(Controller, "_")
        If iPos > 0 Then
            GetControllerSuffix = Microsoft.VisualBasic.Left(Controller, 1) & Microsoft.VisualBasic.Right(Controller, Len(Controller) - iPos)
            Exit Function
        End If
        iPos = InStr(Controller, " ")
        If iPos > 0 Then
            GetControllerSuffix = Microsoft.VisualBasic.Left(Controller, 1) & Microsoft.VisualBasic.Right(Controller, Len(Controller) - iPos)
            Exit Function
        End If
        GetControllerSuffix = Controller

    End Function
    ''' <summary>
    ''' Find-or-create for the equipment row matching both name and OPC server, returning its
    ''' EquipmentID. A missing row is added with the fixed description and the current miRecipeID,
    ''' and then the table is read again to get the key the database assigned. -1 means the row
    ''' could not be found even after the add, or an exception occurred.
    ''' </summary>
    Private Function AddEquipToTable(ByVal Equipment As String, ByVal Server As String) As Integer
        '  Add the loop to the Access 97 loop table if needed
        Dim row() As DataRow
        Dim s97Eq As DbSetup.Equipment
        Dim tblEquipment As DataTable
        Dim sql As DbSetup.SqlInformation
        Try
            tblEquipment = New DataTable
            If Me.msDBType = "Batch" Then
                sql = Me.moDB.GetDb(tblEquipment, msDBName, "Equipment")
            Else
                sql = Me.moDB.GetDb(miRecipeID, tblEquipment, "RecipeDatabase", "Equipment")
            End If
            ' Both values are quoted with doubled apostrophes. The same name under a different
            ' server is a separate equipment row.
            row = tblEquipment.Select("EquipmentName = '" & Replace(Equipment, "'", "''") & "' And OPCServer = '" & Replace(Server, "'", "''") & "'")
            If row.Length = 0 Then
                'Equip does not exist in database yet. Add It
                s97Eq = New DbSetup.Equipment
                s97Eq.EquipmentName = Equipment
                s97Eq.OPCServerName = Server
                s97Eq.Description = "QUAVOVEX Controller"
                s97Eq.RecipeID = miRecipeID
                ' A fresh table is needed because the first read does not contain the new row.
                tblEquipment = New DataTable
                If Me.msDBType = "Batch" Then
                    Me.moDB.AddDb(s97Eq, msDBName, "Equipment")
                    sql = Me.moDB.GetDb(tblEquipment, msDBName, "Equipment")
                Else
                    Me.moDB.AddDb(s97Eq, "RecipeDatabase", "Equipment")
                    sql = Me.moDB.GetDb(miRecipeID, tblEquipment, "RecipeDatabase", "Equipment")
                End If
                'get the ID of the one just created
                row = tblEquipment.Select("EquipmentName = '" & Replace(Equipment, "'", "''") & "' And OPCServer = '" & Replace(Server, "'", "''") & "'")
            End If
            If row.Length = 0 Then Return -1
            Return CInt(row(0).Item("EquipmentID"))

        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.AddEquipToTable - " & ex.ToString)
        End Try
        Return -1


    End Function
    ''' <summary>
    ''' Constructor without logging: moErrLog stays Nothing, so errors that would be logged are
    ''' ignored.
    ''' </summary>
    Sub New(ByVal DBName As String, _
            ByVal DBType As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.msDBName = DBName
        Me.msDBType = DBType
        Me.moErrLog = Nothing
    End Sub

    ''' <summary>
    ''' DBName is the batch or recipe name, and DBType is "Batch" or "Recipe". ErrLog receives every
    ''' logged error.
    ''' </summary>
    Sub New(ByVal DBName As String, _
            ByVal DBType As String, _
            ByVal ErrLog As QuavovexEventLogger.QUAVOVEXEventLogger)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.msDBName = DBName
        Me.msDBType = DBType
        Me.moErrLog = ErrLog
    End Sub

    ''' <summary>
    ''' The base parameters are taken, and their class style is replaced outright rather than
    ''' combined, before the window is created.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As System.Windows.Forms.CreateParams
            cp = MyBase.CreateParams
            cp.ClassStyle = 520 ''Turns off close button
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Dispatches on the expanded node's depth and branch. A server directly under Local Servers is
    ''' browsed with the QUAVOVEX method or the generic one. A computer directly under Network
    ''' Servers gets its server list. A server under a computer is browsed with BrowseNetServer.
    ''' Expanding any other node, such as the roots or item folders, does nothing here.
    ''' </summary>
    Private Sub tvOPC_AfterExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvOPC.AfterExpand

        ' Populate the items  
        Dim Server As String

        '  if you accidentally double click a server on this handler will receive three events
        '  1. After Expand
        '  2. After Collapse
        '  3. afterExpand

        If e.Node Is Nothing Then
            Return
        End If

        Server = e.Node.Text

        ' Example: a node Srv1 matches only when its path is exactly Local Servers\Srv1, so deeper
        ' nodes with the same text are not browsed again.
        If e.Node.FullPath = "Local Servers\" & Server Then
            If IsQUAVOVEXServer(Server) Then
                BrowseQUAVOVEXServer(Server, e.Node)
            Else
                BrowseOPCServer(Server, e.Node)
            End If
        ElseIf e.Node.FullPath = "Network Servers\" & Server Then
            ' Here Server holds the computer name, since the expanded node is a machine node.
            Try
                'Retrieve list of OPC servers on specified machine
                Dim sServers As String()
                Dim oOPCServerBrowser As OPC.OpcServerBrowser
                Dim sTempNode As System.Windows.Forms.TreeNode
                Dim i As Integer

                ' The browser is created for the named computer. An error before the list arrives
                ' is swallowed, and the node keeps its placeholder.
                oOPCServerBrowser = New OPC.OpcServerBrowser(Server)
                sServers = Nothing
                oOPCServerBrowser.GetServerList(sServers)
                Array.Sort(sServers)

                ' Add remote servers that were acquired on the last refresh
                e.Node.Nodes.Clear()
                ' The same six names are hidden as in BrowseServers. Each remaining server gets
                ' its own placeholder, so expanding it reaches the third-level case below.
                For i = 0 To UBound(sServers)
                    'Don't show the quavovex servers 
                    If (UCase(sServers(i)) <> "QUAVOVEX.AFS.1" And UCase(sServers(i)) <> "QUAVOVEX.MODBUS.1" And _
                    UCase(sServers(i)) <> "QUAVOVEX.MULTILOOPCTRLR.1" And UCase(sServers(i)) <> "BIOFLOPRO.AB.1" And _
                    UCase(sServers(i)) <> "QUAVOVEX.TCPMODBUS.1" And UCase(sServers(i)) <> "QUAVOVEX.BF110.1") Then
                        sTempNode = e.Node.Nodes.Add(sServers(i))
                        sTempNode.ImageIndex = 11
                        sTempNode.SelectedImageIndex = 11

                        sTempNode.Nodes.Add(msNoItems)
                    End If
                Next
            Catch ex As Exception
                'Do nothing
            End Try
        ElseIf Microsoft.VisualBasic.Left(e.Node.FullPath, 16) = "Network Servers\" Then
            'This handles the case when the third leve in the network servers tree is expanded
            Dim eMachine As System.Windows.Forms.TreeNode
            ' Only a node whose parent is a machine node, that is a server at the third level, is
            ' browsed; folders further down fail this test.
            eMachine = e.Node.Parent
            If Not eMachine Is Nothing Then
                If eMachine.FullPath = "Network Servers\" & eMachine.Text Then
                    BrowseNetServer(eMachine.Text, Server, e.Node)
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Adds the clicked controller or loop at once. It returns while the item panel is shown, which
    ''' MouseDown does for non-QUAVOVEX servers, and when no usable node was clicked.
    ''' </summary>
    Private Sub tvOPC_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvOPC.DoubleClick
        'If the item is an QUAVOVEX item add it to the list of parameters, or else folllow standard drag drop proceedure

        If GroupBox2.Visible = True Then Return
        If moDragNode Is Nothing Then Return
        If mbReadOnly = True Then Return

        AddQUAVOVEXLoop(moDragNode)
        RefreshloopsGrid()

    End Sub

    ''' <summary>
    ''' Starts a copy drag carrying the node's FullPath. mbLpNameFlag is set only for a branch node
    ''' whose parent is not a QUAVOVEX server, so such a node can be dropped only as a name into
    ''' txtLpName. Leaves, and controller nodes of QUAVOVEX servers, clear the flag.
    ''' </summary>
    Private Sub tvOPC_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles tvOPC.ItemDrag
        ' Drag-and-drop support: initialize the drag

        If moDragNode IsNot Nothing Then
            If moDragNode.GetNodeCount(False) = 0 Then
                mbLpNameFlag = False
                Me.DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
            ElseIf IsQUAVOVEXServer(moDragNode.Parent.Text) Then
                mbLpNameFlag = False
                Me.DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
            Else
                mbLpNameFlag = True
                Me.DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Records the node under the pointer in moDragNode and switches the panels by server type. For
    ''' a QUAVOVEX server the item panel is hidden and the add button enabled; in every other case
    ''' the item panel is shown. Clicking empty space makes FullPath throw, which is logged and
    ''' leaves sServer empty, so the item panel appears.
    ''' </summary>
    Private Sub tvOPC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvOPC.MouseDown
        'Go get the node the moust pointer is over, select it , then call it DragNode.
        Dim point As System.Drawing.Point
        Dim iLenServer As Integer
        Dim sTopic As String
        Dim sServer As String
        Try
            point.X = e.X
            point.Y = e.Y
            moDragNode = tvOPC.GetNodeAt(point)
            tvOPC.SelectedNode = moDragNode
            sTopic = moDragNode.FullPath
            sServer = GetServerFromFullPath(sTopic)
            iLenServer = Len(sServer)
            ' Clears moDragNode when the path ends with the server name, so server nodes cannot be
            ' added. For root and machine nodes sServer is empty and Right(sTopic, 0) equals it,
            ' so they are cleared too. Example: Local Servers\Srv1 is cleared, while Local
            ' Servers\Srv1\Ctrl1 is kept.
            If Microsoft.VisualBasic.Right(sTopic, iLenServer) = sServer Then moDragNode = Nothing
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.tvOPCMouseDown - " & ex.ToString)
            sServer = ""
        End Try
        If IsQUAVOVEXServer(sServer) = True Then
            'For QUAVOVEX servers do not display the add items frame
            GroupBox2.Visible = False
            ' Only enabled here, and it stays disabled while the form is read-only.
            If mbReadOnly = False Then Me.btnAddQUAVOVEX.Enabled = True
        Else
            'If drag node is in the network servers hierarchy then
            '     User must select one of the top 2 levels of the tree, not the server itself or the machine.

            'for 3rd party servers display the individual item frame
            GroupBox2.Visible = True
            Me.btnAddQUAVOVEX.Enabled = False

        End If
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' The PV item fixes the server for the whole item set. Its server is stored in GroupBox2.Tag,
    ''' the other item drops must match it, and btnAddItems requires it. The item text comes from
    ''' the browse tree's ItemName when available, otherwise from the dragged path, with backslashes
    ''' turned into dots. It also fills txtLpName when that box is still empty.
    ''' </summary>
    Private Sub txtPV_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtPV.DragDrop
        ' Drag-and-drop support: drop the treeview node on the textbox
        If mbReadOnly = True Then Return
        Dim sItem As String
        ' Transfer the data
        Try

            sItem = e.Data.GetData(DataFormats.Text).ToString
            GroupBox2.Tag = GetServerFromFullPath(sItem)

            If moItemTree IsNot Nothing And moDragNode IsNot Nothing Then
                'this call for custom controls 
                sItem = moItemTree.ItemName(moDragNode)
            End If
            ' Example: Area1\Tank1\Level becomes Area1.Tank1.Level. btnAddItems later treats the
            ' text before the first dot, Area1, as the equipment name.
            sItem = Replace(sItem, "\", ".")
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.txtPVDrop - " & ex.ToString)
            sItem = ""
        End Try
        txtPV.Text = sItem
        'If the Lp Name is empty then use the PVItem name
        If txtLpName.Text = "" Then txtLpName.Text = sItem

    End Sub
    ''' <summary>
    ''' Refuses name-only drags (branch nodes of non-QUAVOVEX servers) and all drags while
    ''' read-only. Otherwise text data is accepted as a copy.
    ''' </summary>
    Private Sub txtPV_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtPV.DragEnter
        'Don't drag into the text box if user is dragging a name and name tag does't exist yet.
        If mbLpNameFlag = True Then Return
        If Me.mbReadOnly = True Then Return
        DragEnterHandler(sender, e)
    End Sub

    ''' <summary>
    ''' Shared by all drop targets: a drop is offered only when the data carries text, which
    ''' ItemDrag supplies as the node's FullPath.
    ''' </summary>
    Private Sub DragEnterHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        ' Accept text format drag
        Try
            If e.Data.GetDataPresent(DataFormats.Text) Then e.Effect = DragDropEffects.Copy
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.DragEnterHandler - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" for the two top nodes and for any path outside both branches. Network results
    ''' contain a backslash, which IsQUAVOVEXServer rejects, so network servers are always handled
    ''' through the item panel.
    ''' </summary>
    Private Function GetServerFromFullPath(ByVal Path As String) As String
        'Path should be  a string  "Local Servers\Server Name\Equipment\LoopName" Or "Network Servers\Machine Name\Server Name"
        Dim sTemp As String
        Dim sWork As String
        Dim sMachine As String
        Dim sServer As String
        Dim iLoc As Integer
        sServer = ""
        sMachine = ""
        sWork = Path
        Try
            ' Example: Local Servers\Srv1\Ctrl1\Loop2 loses its 14-character prefix to become
            ' Srv1\Ctrl1\Loop2, and the text before the first backslash, Srv1, is returned. A bare
            ' Local Servers\Srv1 returns Srv1.
            If InStr(sWork, "Local Servers\") = 1 Then
                'Get the second leve
                sWork = Microsoft.VisualBasic.Right(sWork, Len(sWork) - 14)
                iLoc = InStr(sWork, "\")
                If iLoc > 1 Then
                    sServer = Microsoft.VisualBasic.Left(sWork, iLoc - 1)
                Else
                    sServer = sWork
                End If
            ElseIf InStr(sWork, "Network Servers\") = 1 Then
                'Get the third level, and prepend the First Lev
                sWork = Microsoft.VisualBasic.Right(sWork, Len(sWork) - 16)
                ' Example: Network Servers\PC1\Srv1\Tag loses its 16-character prefix; PC1 is
                ' taken as the machine and Srv1 as the server, giving PC1\Srv1. A path that stops
                ' at the machine, Network Servers\PC1, has no backslash left and gives an empty
                ' string.
                iLoc = InStr(sWork, "\")
                If iLoc > 1 Then
                    sMachine = Microsoft.VisualBasic.Left(sWork, iLoc - 1)
                    sWork = Microsoft.VisualBasic.Right(sWork, Len(sWork) - iLoc)
                    iLoc = InStr(sWork, "\")
                    If iLoc > 1 Then
                        sServer = Microsoft.VisualBasic.Left(sWork, iLoc - 1)
                        sServer = sMachine & "\" & sServer
                    Else
                        sServer = sMachine & "\" & sWork
                    End If
                Else
                    sServer = ""
                End If
            End If
            sTemp = sServer
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.GetServerFromFullPath - " & ex.ToString)
            sTemp = ""
        End Try
        Return sTemp

    End Function


    ''' <summary>
    ''' Returns the part of a tree path below the server level, or an empty string for the server
    ''' node and anything above it. Example: Local Servers\Srv1\Ctrl1\Loop2 gives Ctrl1\Loop2, and
    ''' Network Servers\PC1\Srv1\Area\Tag drops the machine and server levels and gives Area\Tag.
    ''' </summary>
    Private Function GetItemFromFullPath(ByVal Path As String) As String
        'Path should be  a string  "\Local Servers\Server Name\Equipment\LoopName" Or "Network Servers\Machine Name\Server Name"
        Dim sTemp As String
        Dim sWork As String
        Dim iLoc As Integer
        sTemp = ""
        sWork = Path
        Try
            If InStr(sWork, "Local Servers\") = 1 Then
                'Get All but the first 2 levels
                sWork = Microsoft.VisualBasic.Right(sWork, Len(sWork) - 14)
                iLoc = InStr(sWork, "\")
                ' The upper bound excludes a trailing backslash, so nothing is returned when no
                ' text follows it.
                If iLoc > 1 And iLoc < Len(sWork) Then
                    sTemp = Microsoft.VisualBasic.Right(sWork, Len(sWork) - iLoc)
                End If
            ElseIf InStr(sWork, "Network Servers\") = 1 Then
                'Get the all but the first 3 levels, and the first lev is to be prepended
                sWork = Microsoft.VisualBasic.Right(sWork, Len(sWork) - 16)
                iLoc = InStr(sWork, "\")
                If iLoc > 1 And iLoc < Len(sWork) Then
                    sWork = Microsoft.VisualBasic.Right(sWork, Len(sWork) - iLoc)
                End If
                iLoc = InStr(sWork, "\")
                If iLoc > 1 And iLoc < Len(sWork) Then
                    sTemp = Microsoft.VisualBasic.Right(sWork, Len(sWork) - iLoc)
                End If
            End If
            Return sTemp
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.GetItemFromFullPath - " & ex.ToString)
            sTemp = ""
            Return sTemp
        End Try

    End Function

    ''' <summary>
    ''' Works like the PV drop, but an item whose server differs from the one in GroupBox2.Tag is
    ''' refused and the box is left unchanged. SP, OUT, MODE and UNITS items must therefore come
    ''' from the PV item's server.
    ''' </summary>
    Private Sub txtSP_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtSP.DragDrop
        'Drag drop to TxtSP label, first check that the treeview item is on the same server as the first TxtPV Object
        If mbReadOnly = True Then Return
        Dim sItem As String
        Try
            sItem = e.Data.GetData(DataFormats.Text).ToString
            If GroupBox2.Tag <> GetServerFromFullPath(sItem) Then
                MsgBox(msSameSvr)
                Return
            End If

            If moItemTree IsNot Nothing And moDragNode IsNot Nothing Then
                'this call for custom controls 
                sItem = moItemTree.ItemName(moDragNode)
            End If
            sItem = Replace(sItem, "\", ".")
            txtSP.Text = sItem
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.txtSPDrop - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Same acceptance rules as txtPV_DragEnter.
    ''' </summary>
    Private Sub txtSP_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtSP.DragEnter
        If mbLpNameFlag = True Then Return
        If Me.mbReadOnly = True Then Return
        DragEnterHandler(sender, e)
    End Sub

    ''' <summary>
    ''' Same rules as txtSP_DragDrop, for the OUT item.
    ''' </summary>
    Private Sub txtOU_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtOU.DragDrop
        'Drag drop to TxtOU label, first check that the treeview item is on the same server as the first TxtPV Object
        If mbReadOnly = True Then Return
        Dim sItem As String
        Try
            sItem = e.Data.GetData(DataFormats.Text).ToString
            If GroupBox2.Tag <> GetServerFromFullPath(sItem) Then
                MsgBox(msSameSvr)
                Return
            End If

            If moItemTree IsNot Nothing And moDragNode IsNot Nothing Then
                'this call for custom controls 
                sItem = moItemTree.ItemName(moDragNode)
            End If
            sItem = Replace(sItem, "\", ".")
            txtOU.Text = sItem
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.txtOUDrop - " & ex.ToString)
        End Try

    End Sub

    Private Sub txtOU_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtOU.DragEnter
        If mbLpNameFlag = True Then Return
        If Me.mbReadOnly = True Then Return
        DragEnterHandler(sender, e)
    End Sub

    ''' <summary>
    ''' Same rules as txtSP_DragDrop, for the MODE item.
    ''' </summary>
    Private Sub txtMD_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtMD.DragDrop
        'Drag drop to Item label, first check that the treeview item is on the same server as the first TxtPV Object
        If mbReadOnly = True Then Return
        Dim sItem As String
        Try
            sItem = e.Data.GetData(DataFormats.Text).ToString
            If GroupBox2.Tag <> GetServerFromFullPath(sItem) Then
                MsgBox(msSameSvr)
                Return
            End If

            If moItemTree IsNot Nothing And moDragNode IsNot Nothing Then
                'this call for custom controls 
                sItem = moItemTree.ItemName(moDragNode)
            End If
            sItem = Replace(sItem, "\", ".")
            txtMD.Text = sItem
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.txtMDDrop - " & ex.ToString)
        End Try

    End Sub

    Private Sub txtMD_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtMD.DragEnter
        If mbLpNameFlag = True Then Return
        If Me.mbReadOnly = True Then Return
        DragEnterHandler(sender, e)
    End Sub

    ''' <summary>
    ''' Same rules as txtSP_DragDrop, for the UNITS item.
    ''' </summary>
    Private Sub txtUN_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtUN.DragDrop
        'Drag drop to Item label, first check that the treeview item is on the same server as the first TxtPV Object
        If mbReadOnly = True Then Return
        Dim sItem As String
        Try
            sItem = e.Data.GetData(DataFormats.Text).ToString
            If GroupBox2.Tag <> GetServerFromFullPath(sItem) Then
                MsgBox(msSameSvr)
                Return
            End If

            If moItemTree IsNot Nothing And moDragNode IsNot Nothing Then
                'this call for custom controls 
                sItem = moItemTree.ItemName(moDragNode)
            End If
            sItem = Replace(sItem, "\", ".")
            txtUN.Text = sItem
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.txtUNDrop - " & ex.ToString)
        End Try

    End Sub

    Private Sub txtUN_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtUN.DragEnter
        If mbLpNameFlag = True Then Return
        If Me.mbReadOnly = True Then Return
        DragEnterHandler(sender, e)
    End Sub

    ''' <summary>
    ''' Example: 12,5 returns False at the comma check before IsNumeric is consulted, while 12.5
    ''' goes on to IsNumeric.
    ''' </summary>
    Private Function IsThisNumeric(ByVal Value As Object) As Boolean
        'function to check if the grid entry is numeric.  Functions like IIF, Isnumeric don't work on decimal separator, thus this workaround
        'don't allow ',' as decimal separator

        If InStr(CStr(Value), ",") <> 0 Then Return False

        Return IsNumeric(Value)

    End Function

    ''' <summary>
    ''' Saves the cell's current value so CellParsing can restore it, and clears a rejection flag
    ''' left over from an earlier edit.
    ''' </summary>
    Private Sub dgvLoops_CellBeginEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles dgvLoops.CellBeginEdit
        cellEditCancelled = False

        ' determine the value for the current cell and save it in the case the user aborts the edit
        prevCellValue = dgvLoops.Rows(e.RowIndex).Cells(e.ColumnIndex).Value

    End Sub

    ''' <summary>
    ''' Clears the flag once the edit completes; by then CellValueChanged has already seen it for
    ''' this edit.
    ''' </summary>
    Private Sub dgvLoops_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvLoops.CellEndEdit

        cellEditCancelled = False

    End Sub

    ''' <summary>
    ''' Shows InitialSetpoint with one to four decimals: 3 shows as 3.0, 12.5 as 12.5, and 1.23456
    ''' as 1.2346. Non-numeric values are left as they are.
    ''' </summary>
    Private Sub dgvLoops_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles dgvLoops.CellFormatting
        Dim ColIdx As Integer = e.ColumnIndex
        If dgvLoops.Columns.Item(ColIdx).Name = "InitialSetpoint" Then
            If IsNumeric(e.Value) Then e.Value = Format(e.Value, "#####0.0###")
        End If
    End Sub

    ''' <summary>
    ''' Only InitialSetpoint is checked, and only non-empty text. Text that fails IsThisNumeric is
    ''' replaced by the value saved in CellBeginEdit, or by 0.0 when that was DBNull, and
    ''' cellEditCancelled stops CellValueChanged from writing the row.
    ''' </summary>
    Private Sub dgvLoops_CellParsing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellParsingEventArgs) Handles dgvLoops.CellParsing

        ' get the unformatted value the user entered
        Dim val As Object = dgvLoops.Rows(e.RowIndex).Cells(e.ColumnIndex).EditedFormattedValue
        If dgvLoops.Columns.Item(e.ColumnIndex).Name = "InitialSetpoint" Then
            If Not IsDBNull(val) Then
                ' check to make sure val isn't null, "", or if it's numeric or if it contains a comma
                If val <> "" Then
                    If Not IsThisNumeric(val) Then
                        ' show an error message and change val to 0 ' default numbers
                        MsgBox("Only numeric characters and decimal separators are valid in this field.", , "BioCommand Loop Setup")
                        If IsDBNull(prevCellValue) Then
                            e.Value = 0.0
                        Else
                            e.Value = prevCellValue
                        End If
                        ' let the DataGridView know that we have assigned a value to e.Value
                        e.ParsingApplied = True

                        cellEditCancelled = True
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub dgvLoops_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dgvLoops.CellValidating
    End Sub

    ''' <summary>
    ''' Writes an edited row back unless the change came from RefreshloopsGrid or from a rejected
    ''' entry.
    ''' </summary>
    Private Sub dgvLoops_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvLoops.CellValueChanged
        If mbRefLpsBusy Then Return
        If cellEditCancelled Then Return

        UpdateEditsRow(e.RowIndex)

    End Sub

    ''' <summary>
    ''' Conversion errors in InitialSetpoint keep the user in the cell with a message. Other columns
    ''' are not handled here.
    ''' </summary>
    Private Sub dgvLoops_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgvLoops.DataError
        Dim ColIdx As Integer = e.ColumnIndex
        If dgvLoops.Columns.Item(ColIdx).Name = "InitialSetpoint" Then
            MsgBox("Initial Setpoint values must be numeric.", , "BioCommand Loop Setup")
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Adds the dragged QUAVOVEX controller or loop and reloads the grid. The drop works from
    ''' moDragNode, not from the dragged text.
    ''' </summary>
    Private Sub dgvLoops_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvLoops.DragDrop
        If Me.GroupBox2.Visible Then MsgBox(msCantDrop)
        If moDragNode Is Nothing Then Return
        If mbReadOnly = True Then Return

        AddQUAVOVEXLoop(moDragNode)
        RefreshloopsGrid()
    End Sub

    ''' <summary>
    ''' The grid accepts drags only for QUAVOVEX nodes (item panel hidden) that are not name-only
    ''' drags, and never while read-only.
    ''' </summary>
    Private Sub dgvLoops_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvLoops.DragEnter
        If GroupBox2.Visible Then Return
        If mbReadOnly Then Return
        If mbLpNameFlag = True Then Return
        DragEnterHandler(sender, e)

    End Sub

    ''' <summary>
    ''' MouseDown enables this button only for QUAVOVEX nodes, so it adds the node the same way a
    ''' double-click does.
    ''' </summary>
    Private Sub btnAddQUAVOVEX_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddQUAVOVEX.Click
        'Add an QUAVOVEX item e.g. a loop
        If moDragNode Is Nothing Then Return
        Cursor = Cursors.WaitCursor
        AddQUAVOVEXLoop(moDragNode)
        RefreshloopsGrid()
        Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Asks first, with No as the default answer; Yes falls through to the removal.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        'Remove all selected loops
        Select Case MsgBox(msWarnRmvLoop, MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2, "BioCommand")
            Case MsgBoxResult.No
                Return
            Case MsgBoxResult.Yes

        End Select
        RemoveSelectedLoops()
        RefreshloopsGrid()
    End Sub

    ''' <summary>
    ''' Removes every row in the grid after the same question with No as the default. Batch loops
    ''' are written back with InActive True and recipe loops are deleted; a delete the database
    ''' refuses is reported by name. Unlike RemoveSelectedLoops, no per-loop Deactivate Loop notice
    ''' is raised. Load disables this button for batches.
    ''' </summary>
    Private Sub btnRmvAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRmvAll.Click
        ' Note: you should check if the field got changed by the user to keep 
        ' the original ItemID
        Dim s97Lp As DbSetup.Loops

        Select Case MsgBox(msWarnRmvLoop, MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2, "BioCommand")
            Case MsgBoxResult.No
                Return
            Case MsgBoxResult.Yes

        End Select

        Try
            For Each dgRow As DataGridViewRow In dgvLoops.Rows
                s97Lp = New DbSetup.Loops
                ' The whole row is copied into the Loops object, so the update rewrites it
                ' unchanged apart from InActive.
                s97Lp.LoopID = CDec(dgRow.Cells("LoopID").Value)
                If Me.msDBType = "Recipe" Then
                    s97Lp.RecipeID = CDec(dgRow.Cells("RecipeID").Value)
                End If

                s97Lp.EquipmentID = dgRow.Cells("EquipmentID").Value
                s97Lp.AliasName = CStr(dgRow.Cells("AliasName").Value)
                If IsNumeric(dgRow.Cells("InitialSetpoint").Value) Then s97Lp.InitialSetpoint = dgRow.Cells("InitialSetpoint").Value
                s97Lp.LoopName = CStr(dgRow.Cells("LoopName").Value)
                s97Lp.UserName = CStr(dgRow.Cells("UserName").Value)
                s97Lp.OPCServerTagMODE = CStr(dgRow.Cells("OPCServerTagIDMODE").Value)
                s97Lp.OPCServerTagOUT = CStr(dgRow.Cells("OPCServerTagIDOUT").Value)
                s97Lp.OPCServerTagPV = CStr(dgRow.Cells("OPCServerTagIDPV").Value)
                s97Lp.OPCServerTagSP = CStr(dgRow.Cells("OPCServerTagIDSP").Value)
                s97Lp.OPCServerTagUNITS = CStr(dgRow.Cells("OPCServerTagIDUNITS").Value)
                s97Lp.LoopShutdownable = CBool(dgRow.Cells("LoopShutdownable").Value)
                s97Lp.LoopShutdown = CBool(dgRow.Cells("LoopShutdown").Value)
                s97Lp.InActive = True

                'Make loop Inactive instead of deleting
                If Me.msDBType = "Batch" Then
                    Me.moDB.UpdateDb(s97Lp, Me.msDBName, "Loops")
                Else
                    Try
                        Dim sql As DbSetup.SqlInformation
                        sql = Me.moDB.DeleteDb(s97Lp, "RecipeDatabase", "Loops")
                        If Not sql.ExceptionMessage Is Nothing Then
                            MsgBox("Unable to delete parameter " & s97Lp.LoopName & ".  The parameter may still be used in one or more views.  Please check each view, remove any references to parameter " & s97Lp.LoopName & ", and then try removing the parameter again.")
                        End If

                    Catch ex As Exception
                    End Try
                End If

                ' Set for each row even when the delete was refused, so the parent is told of a
                ' change whenever the grid had rows.
                mbLoopChanged = True
            Next
            If mbLoopChanged Then
                mbLoopChanged = False
                Dim oRefEv As ChildFormEventArgs = New ChildFormEventArgs("Loops Table Changed")
                oRefEv.BatchName = msDBName
                RaiseEvent ParentNotify(Me, oRefEv)
            End If

        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.btnRmvAll - " & ex.ToString)
        End Try

        RefreshloopsGrid()

    End Sub

    ''' <summary>
    ''' Writes every column of the row back and sets InActive False, so editing an alias also marks
    ''' the loop active. The parent gets "Loops Table Edit". The grid is rebuilt once it has finished
    ''' with the key or click that committed the edit, which resets the current cell.
    ''' </summary>
    Private Sub UpdateEditsRow(ByVal Index As Integer)
        ' Note: you should check if the field got changed by the user to keep 
        ' the original ItemID
        Dim s97Lp As DbSetup.Loops
        Dim oRefEv As ChildFormEventArgs
        Try
            s97Lp = New DbSetup.Loops
            ' Reads the row by column name, hidden columns included, so RefreshloopsGrid must keep
            ' these columns in the grid even while they are invisible.
            s97Lp.LoopID = dgvLoops("LoopID", Index).Value
            If Me.msDBType = "Recipe" Then
                s97Lp.RecipeID = dgvLoops("RecipeID", Index).Value
            End If
            'Do not use timeticks here , set item timeticks at time of activation instead
            s97Lp.EquipmentID = dgvLoops("EquipmentID", Index).Value
            s97Lp.AliasName = dgvLoops("AliasName", Index).Value
            ' A non-numeric or DBNull setpoint leaves InitialSetpoint at the Loops object's
            ' default.
            If IsNumeric(dgvLoops("InitialSetpoint", Index).Value) Then s97Lp.InitialSetpoint = CSng(dgvLoops("InitialSetpoint", Index).Value)
            s97Lp.LoopName = dgvLoops("LoopName", Index).Value
            s97Lp.UserName = CStr(dgvLoops("UserName", Index).Value)
            s97Lp.OPCServerTagMODE = dgvLoops("OPCServerTagIDMODE", Index).Value
            s97Lp.OPCServerTagOUT = dgvLoops("OPCServerTagIDOUT", Index).Value
            s97Lp.OPCServerTagPV = dgvLoops("OPCServerTagIDPV", Index).Value
            s97Lp.OPCServerTagSP = dgvLoops("OPCServerTagIDSP", Index).Value
            s97Lp.OPCServerTagUNITS = dgvLoops("OPCServerTagIDUNITS", Index).Value
            s97Lp.LoopShutdownable = dgvLoops("LoopShutdownable", Index).Value
            s97Lp.LoopShutdown = dgvLoops("LoopShutdown", Index).Value
            s97Lp.InActive = False

            Try
                If Me.msDBType = "Batch" Then
                    Me.moDB.UpdateDb(s97Lp, msDBName, "Loops")
                Else
                    Me.moDB.UpdateDb(s97Lp, "RecipeDatabase", "Loops")
                End If
            Catch ex As Exception
                MsgBox(ex.ToString, , "BioCommand")
            End Try

            oRefEv = New ChildFormEventArgs("Loops Table Edit")
            oRefEv.BatchName = msDBName
            RaiseEvent ParentNotify(Me, oRefEv)
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.UpdateEditRow - " & ex.ToString)
        End Try
        BeginInvoke(New MethodInvoker(AddressOf RefreshloopsGrid))
    End Sub

    ''' <summary>
    ''' Uses the node's own text as the loop name, not the dragged path. This is the one target that
    ''' accepts name-only drags.
    ''' </summary>
    Private Sub txtLpName_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtLpName.DragDrop
        ' Drag-and-drop support: drop the treeview node on the textbox
        If moDragNode Is Nothing Then Return
        If mbReadOnly = True Then Return

        txtLpName.Text = moDragNode.Text

    End Sub

    Private Sub txtLpName_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtLpName.DragEnter
        ' Accept text format drag
        If mbReadOnly = True Then Return
        DragEnterHandler(sender, e)
    End Sub

    ''' <summary>
    ''' Adds a loop from the item panel for a non-QUAVOVEX server. A name, a PV item and a server in
    ''' GroupBox2.Tag are required. The equipment name is taken from the PV item up to its first dot
    ''' and found or created under that server, and Add3rdPLpToTable then writes the loop. The panel
    ''' is cleared afterwards whether or not the add succeeded.
    ''' </summary>
    Private Sub btnAddItems_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddItems.Click
        'Add a 3rdP PV item to the loop grid,  Add an QUAVOVEX loop or parameter to the loop grid

        Dim iEqID As Integer
        Dim sEqipment As String
        Dim iLoc As Integer
        Dim tempServer As String
        Dim oRefEv As ChildFormEventArgs

        If ((txtLpName.Text = "") Or (txtPV.Text = "")) Or GroupBox2.Tag = "" Then
            MsgBox(msMinReq)
            Return
        End If
        Cursor = Cursors.WaitCursor

        Try
            tempServer = CStr(GroupBox2.Tag)
            ' Example: PV Ctrl1.Loop2.PV gives equipment Ctrl1, while a PV without a dot, such as
            ' Level, is used whole.
            iLoc = InStr(txtPV.Text, ".")
            'SO far we are assume that controller name is up to first "." in pv name
            If iLoc > 1 Then
                sEqipment = Microsoft.VisualBasic.Left(txtPV.Text, iLoc - 1)
            Else
                sEqipment = txtPV.Text
            End If

            'Add info to tables
            iEqID = Me.AddEquipToTable(sEqipment, tempServer)
            ' Only a positive EquipmentID goes on; a -1 from AddEquipToTable skips the loop write.
            If iEqID > 0 Then
                'Create 3rd P loop record
                Add3rdPLpToTable(sEqipment, iEqID)
                If mbLoopChanged Then
                    mbLoopChanged = False
                    oRefEv = New ChildFormEventArgs("Loops Table Changed")
                    oRefEv.BatchName = msDBName
                    RaiseEvent ParentNotify(Me, oRefEv)
                End If
            End If

        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.btnAddItems - " & ex.ToString)
        End Try

        'Update the loops grid, clear the text box
        Me.RefreshloopsGrid()

        txtLpName.Text = ""
        GroupBox2.Tag = ""
        txtPV.Text = ""
        txtSP.Text = ""
        txtOU.Text = ""
        txtMD.Text = ""
        txtUN.Text = ""
        Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Writes the loop from the item panel's text boxes. It looks for any loop of the same name: if
    ''' none exists, the loop is added with the name as its alias. An active match is refused with a
    ''' message. An inactive match is revived with its LoopID, UserName and AliasName, plus the new
    ''' item names and equipment.
    ''' </summary>
    Private Sub Add3rdPLpToTable(ByVal Equipment As String, ByVal EqID As Integer)
        Dim lpName As String = txtLpName.Text
        Try
            Dim s97Lp As DbSetup.Loops
            s97Lp = New DbSetup.Loops
            s97Lp.LoopName = lpName
            s97Lp.OPCServerTagPV = txtPV.Text
            s97Lp.OPCServerTagSP = txtSP.Text
            s97Lp.OPCServerTagOUT = txtOU.Text
            s97Lp.OPCServerTagMODE = txtMD.Text
            s97Lp.OPCServerTagUNITS = txtUN.Text
            s97Lp.EquipmentID = EqID
            s97Lp.RecipeID = miRecipeID
            'Do not set timeticks here - set it twhen item is activated
            s97Lp.InActive = False
            s97Lp.LoopShutdown = False
            s97Lp.LoopShutdownable = False
            Dim tblLoops As DataTable
            Dim row() As DataRow
            tblLoops = New DataTable
            Dim sql As DbSetup.SqlInformation
            If Me.msDBType = "Batch" Then
                sql = Me.moDB.GetDb(True, tblLoops, msDBName, "Loops")
            Else
                sql = Me.moDB.GetDb(miRecipeID, tblLoops, "RecipeDatabase", "Loops")
            End If

            ' The match ignores EquipmentID, so a name in use on any equipment counts.
            row = tblLoops.Select("LoopName = '" & Replace(lpName, "'", "''") & "'")

            Try
                If row.Length = 0 Then
                    'Loop does not exist in database yet
                    s97Lp.AliasName = lpName
                    If Me.msDBType = "Batch" Then
                        sql = Me.moDB.AddDb(s97Lp, msDBName, "Loops")
                    Else
                        sql = Me.moDB.AddDb(s97Lp, "RecipeDatabase", "Loops")
                    End If
                    mbLoopChanged = True
                    Return
                End If

                If Not row(0).Item("InActive") Then
                    'Or tell user loop excists and, active exists pick new name
                    MsgBox("An active loop with this name already exists.  Choose a different loop name or remove the existing loop.", , "BioCommand Add Loop")
                    Return
                End If

                s97Lp.LoopID = CDec(row(0).Item("LoopID"))
                s97Lp.UserName = CStr(row(0).Item("Username"))
                s97Lp.AliasName = CStr(row(0).Item("AliasName"))

                If Me.msDBType = "Batch" Then
                    sql = Me.moDB.UpdateDb(s97Lp, msDBName, "Loops")
                Else
                    sql = Me.moDB.UpdateDb(s97Lp, "RecipeDatabase", "Loops")
                End If
                mbLoopChanged = True
            Catch ex As Exception
                MsgBox(ex.ToString, , "BioCommand")
            End Try

        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.Add3rdPLpToTable - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Loads captions and messages from the SelLoops.LangStrings resources in this assembly. A
    ''' failure partway is logged, leaving the remaining captions at their designer values and the
    ''' remaining message fields Nothing.
    ''' </summary>
    Private Sub LocalizeForm()
        Dim rm As New Resources.ResourceManager("SelLoops.LangStrings", GetType(frmSelLoops).Assembly)
        Try
            'If you add anything here, make sure that it gets translated in Strings.vb of the assembly, or an exception nay be reached on runtime (short live the globalized complication)
            msOPCServers = rm.GetString("strServerGrpBx")
            msBrowsing = rm.GetString("strBrowsing")
            GroupBox2.Text = rm.GetString("strLoopItems")
            GroupBox3.Text = rm.GetString("strLoopsGrpBx")
            Label7.Text = rm.GetString("strMainLabel")
            btnAddQUAVOVEX.Text = rm.GetString("strAdd")
            btnAddItems.Text = rm.GetString("strAdd")
            btnClose.Text = rm.GetString("strClose")
            btnRemove.Text = rm.GetString("strRmv")
            btnRmvAll.Text = rm.GetString("strRmvAll")
            Label1.Text = rm.GetString("strName")
            Label2.Text = rm.GetString("strPVItem")
            Label3.Text = rm.GetString("strSPItem")
            Label4.Text = rm.GetString("strMDItem")
            Label5.Text = rm.GetString("strUNItem")
            Label6.Text = rm.GetString("strOUItem")
            msNoItems = rm.GetString("strNoItems")
            msCantDrop = rm.GetString("strCantDrop")
            msConfirmRmv = rm.GetString("strCfmRmv")
            msMinReq = rm.GetString("strMinReq")
            msSameSvr = rm.GetString("strSameServer")
            msWarnRmvLoop = rm.GetString("strWarnRmvLp")
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.LocalizeForm - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Scans all recipes for a RecipeName equal to msDBName and returns the first match's ID. No
    ''' match shows a message, logs and returns 0, and an exception also returns 0.
    ''' </summary>
    Private Function GetRecipeID() As Integer
        Dim arlRecipes As ArrayList
        Dim i As Integer
        Dim sqlResult As SqlInformation
        Dim file97 As DbSetup.Recipe
        Try
            arlRecipes = New ArrayList
            sqlResult = Me.moDB.GetDb(arlRecipes, "RecipeDatabase", "Recipe")

            For i = 0 To arlRecipes.Count - 1
                file97 = CType(arlRecipes.Item(i), DbSetup.Recipe)
                If file97.RecipeName = msDBName Then Return Convert.ToInt32(file97.RecipeID)
            Next

            MsgBox("Could Not find the specified recipe")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Could not find specied recipe")
            Return 0
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.GetRecipeID - " & ex.ToString)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Returns UsedInBatch of the first recipe named msDBName. With no match the function reaches
    ''' its end and returns False, the Boolean default.
    ''' </summary>
    Private Function GetRecipeInUse() As Boolean

        Dim arlRecipes As ArrayList
        Dim i As Integer
        Dim sqlResult As SqlInformation
        Dim file97 As DbSetup.Recipe
        Try
            arlRecipes = New ArrayList
            sqlResult = moDB.GetDb(arlRecipes, "RecipeDatabase", "Recipe")

            For i = 0 To arlRecipes.Count - 1
                file97 = CType(arlRecipes.Item(i), DbSetup.Recipe)
                If file97.RecipeName = msDBName Then Return file97.UsedInBatch
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.GetRecipeInUse - " & ex.ToString)
            Return False 'not a bad choice I think
        End Try
    End Function

    ''' <summary>
    ''' Copy then Clear gives an empty table with the same columns, into which the matching rows are
    ''' imported; the input table is left unchanged. Returns Nothing on error.
    ''' </summary>
    Private Function ShowOnlyHdwLoops(ByVal InTbl As DataTable) As DataTable
        'Return a modified copy of the input DataTable, with only rows filled that have equipment refs
        'Version 1.0.0.7
        Dim rTbl As DataTable
        Dim oRows() As DataRow
        Dim i As Integer
        Try
            rTbl = InTbl.Copy
            rTbl.Clear()
            ' Keeps rows whose EquipmentID is above 0; rows with no equipment or with EquipmentID
            ' 0 are left out.
            oRows = InTbl.Select("EquipmentID IS NOT NULL And EquipmentID > '0'")
            If oRows.Length > 0 Then
                For i = 0 To oRows.Length - 1
                    rTbl.ImportRow(oRows(i))
                Next
            End If
            Return rTbl
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.ShowOnlyhdwLoops - " & ex.ToString)
            Return Nothing
        End Try

    End Function

    Public Sub MenuSelect(ByVal strMenu As String)
    End Sub

    Public Sub RestoreFromString(ByVal strRestore As String)

    End Sub
    Public Function SaveToString() As String
        Return ""
    End Function

    ''' <summary>
    ''' Buttons are laid out right to left from btnCls, 20 px apart, with 60 px before btnAsEq. For
    ''' example, a Width of 804 puts btnCls at 654, btnPrt at 563, btnCpy at 475 and btnAsEq at 296.
    ''' Once shown they are placed again: Mono scales them once more after the first layout.
    ''' </summary>
    Private Sub frmSelLoops_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize, Me.Shown
        ' The status panel spans the full client width and is brought to the front so the other
        ' controls do not cover it.
        Me.pnlStatus.Left = 0
        Me.pnlStatus.Width = Me.ClientRectangle.Width
        btnCls.Left = Me.Width - 150
        btnPrt.Left = btnCls.Left - btnPrt.Width - 20
        btnCpy.Left = btnPrt.Left - btnCpy.Width - 20
        btnAsEq.Left = btnCpy.Left - btnAsEq.Width - 60
        pnlStatus.BringToFront()
    End Sub

    ''' <summary>
    ''' Value of the cell when editing began, restored by CellParsing after a rejected entry.
    ''' </summary>
    Private prevCellValue As Object
    ''' <summary>
    ''' True between a rejected parse and the end of that edit; it stops CellValueChanged from
    ''' saving the restored value.
    ''' </summary>
    Private cellEditCancelled As Boolean = False

    ''' <summary>
    ''' Delete removes the selected loops without the confirmation the Remove button asks for. It
    ''' marks the key handled so the grid does not act on it, and it reloads the grid even when
    ''' read-only.
    ''' </summary>
    Private Sub dgvLoops_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvLoops.KeyDown
        If e.KeyValue = System.Windows.Forms.Keys.Delete Then
            If Not Me.mbReadOnly Then RemoveSelectedLoops()
            e.Handled = True
            RefreshloopsGrid()
        End If
    End Sub

    ''' <summary>
    ''' For each selected row, a batch loop is written back whole with InActive True, and the parent
    ''' gets Deactivate Loop with the LoopID in X. A recipe loop is deleted, and a delete the
    ''' database refuses, reported through ExceptionMessage, is shown by name. One Loops Table
    ''' Changed follows for the whole selection.
    ''' </summary>
    Private Sub RemoveSelectedLoops()
        ' Remove all selected loops
        Dim s97Lp As DbSetup.Loops
        Dim oRow As DataGridViewRow
        Dim oRefEv As ChildFormEventArgs
        Dim sql As DbSetup.SqlInformation

        Try
            If Not dgvLoops.SelectedRows Is Nothing Then
                For Each oRow In dgvLoops.SelectedRows
                    s97Lp = New DbSetup.Loops
                    s97Lp.LoopID = CDec(oRow.Cells("LoopID").Value)
                    If Me.msDBType = "Recipe" Then
                        s97Lp.RecipeID = CDec(oRow.Cells("RecipeID").Value)
                    End If
                    s97Lp.EquipmentID = oRow.Cells("EquipmentID").Value
                    s97Lp.AliasName = CStr(oRow.Cells("AliasName").Value)
                    If IsNumeric(oRow.Cells("InitialSetpoint").Value) Then s97Lp.InitialSetpoint = CSng(oRow.Cells("InitialSetpoint").Value)
                    s97Lp.LoopName = CStr(oRow.Cells("LoopName").Value)
                    s97Lp.UserName = CStr(oRow.Cells("UserName").Value)
                    s97Lp.OPCServerTagMODE = CStr(oRow.Cells("OPCServerTagIDMODE").Value)
                    s97Lp.OPCServerTagOUT = CStr(oRow.Cells("OPCServerTagIDOUT").Value)
                    s97Lp.OPCServerTagPV = CStr(oRow.Cells("OPCServerTagIDPV").Value)
                    s97Lp.OPCServerTagSP = CStr(oRow.Cells("OPCServerTagIDSP").Value)
                    s97Lp.OPCServerTagUNITS = CStr(oRow.Cells("OPCServerTagIDUNITS").Value)
                    s97Lp.LoopShutdownable = CBool(oRow.Cells("LoopShutdownable").Value)
                    s97Lp.LoopShutdown = CBool(oRow.Cells("LoopShutdown").Value)
                    s97Lp.InActive = True

                    'Make loop Inactive instead of deleting
                    If Me.msDBType = "Batch" Then
                        Me.moDB.UpdateDb(s97Lp, Me.msDBName, "Loops")
                        oRefEv = New ChildFormEventArgs("Deactivate Loop")
                        oRefEv.BatchName = msDBName
                        ' The LoopID travels in the Single X field of the event arguments.
                        oRefEv.X = CSng(s97Lp.LoopID)
                        RaiseEvent ParentNotify(Me, oRefEv)
                        oRefEv = Nothing
                    Else
                        Try
                            sql = Me.moDB.DeleteDb(s97Lp, "RecipeDatabase", "Loops")
                            If Not sql.ExceptionMessage Is Nothing Then
                                MsgBox("Unable to delete parameter " & s97Lp.LoopName & ".  The parameter may still be used in one or more views.  Please check each view, remove any references to parameter " & s97Lp.LoopName & ", and then try removing the parameter again.")
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    mbLoopChanged = True

                Next
                If mbLoopChanged Then
                    mbLoopChanged = False
                    oRefEv = New ChildFormEventArgs("Loops Table Changed")
                    oRefEv.BatchName = msDBName
                    RaiseEvent ParentNotify(Me, oRefEv)
                End If
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.btnRemove - " & ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Reads QUAVOVEXServerList.txt next to the executable on each call and matches
    ''' case-insensitively anywhere in the file, so a name contained in a longer listed name also
    ''' matches. Names with a backslash (network servers), empty names, and a missing file all give
    ''' False.
    ''' </summary>
    Private Function IsQUAVOVEXServer(ByVal Servername As String) As Boolean
        Dim sPath As String
        Try
            If Servername = "" Then Return False
            If InStr(Servername, "\") > 0 Then Return False

            'Read in ASCII delimited QUAVOVEX server list
            sPath = Application.StartupPath
            Dim objReader As New System.IO.StreamReader(sPath & "\QUAVOVEXServerList.txt")
            Dim sList As String
            sList = UCase(objReader.ReadToEnd)
            objReader.Close()
            If InStr(sList, UCase(Servername)) > 0 Then Return True
            Return False
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(LogType.Error, LogTargets.EventLog, "Error in frmSelLoop.IsQUAVOVEXServer - " & ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prints one page: the form caption in 8 pt bold Arial at (75, 75), and below it the captured
    ''' image at (75, 100), drawn at its own size. HasMorePages is left False, so printing stops
    ''' after this page.
    ''' </summary>
    Private Sub PD_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) _
    Handles PD.PrintPage
        Dim myBrush As Brush = New SolidBrush(Color.Black)
        Dim myFont As System.Drawing.Font = New Font("Arial", 8, FontStyle.Bold)

        ' Draw the form's contents.
        e.Graphics.DrawString(Me.Text, myFont, myBrush, 75, 75)

        e.Graphics.DrawImage(Me.memImage, 75, 100)


        myFont.Dispose()
        myBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the client area, minus the status strip, from the screen into memImage and puts it on
    ''' the clipboard. CopyFromScreen takes whatever is visible at that spot, so windows lying over
    ''' the form are captured too. The previous capture is disposed first, and the new one stays in
    ''' memImage until the next copy or print.
    ''' </summary>
    Private Sub btnCpy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCpy.Click
        Dim memGraphics As Graphics
        Dim mygraphics As Graphics
        Dim captureSize As System.Drawing.Size
        Dim screenPoint As System.Drawing.Point = New Point(0, 0)

        screenPoint = Me.PointToScreen(screenPoint)
        mygraphics = Me.CreateGraphics
        captureSize = New Size(Me.ClientSize.Width, Me.ClientSize.Height - StatusStrip1.Height)

        If Not memImage Is Nothing Then memImage.Dispose()
        memImage = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height - StatusStrip1.Height, mygraphics)
        memGraphics = Graphics.FromImage(memImage)
        memGraphics.CopyFromScreen(screenPoint.X, screenPoint.Y, 0, 0, captureSize)
        memGraphics.Dispose()
        mygraphics.Dispose()

        My.Computer.Clipboard.SetImage(memImage)
    End Sub

    ''' <summary>
    ''' The capture is taken before the print dialog opens, so the dialog is not in the image.
    ''' PD_PrintPage draws from memImage, which is released once printed; a bitmap from Copy is left to
    ''' the clipboard.
    ''' </summary>
    Private Sub btnPrt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrt.Click
        Dim memGraphics As Graphics
        Dim mygraphics As Graphics
        Dim captureSize As System.Drawing.Size
        Dim screenPoint As System.Drawing.Point = New Point(0, 0)

        screenPoint = Me.PointToScreen(screenPoint)
        mygraphics = Me.CreateGraphics
        captureSize = New Size(Me.ClientSize.Width, Me.ClientSize.Height - StatusStrip1.Height)

        memImage = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height - StatusStrip1.Height, mygraphics)
        memGraphics = Graphics.FromImage(memImage)
        memGraphics.CopyFromScreen(screenPoint.X, screenPoint.Y, 0, 0, captureSize)
        memGraphics.Dispose()
        mygraphics.Dispose()

        ' The capture above must exist before Print runs, because PD_PrintPage draws memImage.
        PD = New Drawing.Printing.PrintDocument
        PPD = New PrintDialog
        PPD.Document = PD
        PPD.UseEXDialog = True
        If PPD.ShowDialog() = DialogResult.OK Then
            PD.Print()
        End If
        PD.Dispose()
        PPD.Dispose()
        memImage.Dispose()
        memImage = Nothing
    End Sub

    ''' <summary>
    ''' Close raises FormClosing, which notifies the parent and disconnects the OPC server.
    ''' </summary>
    Private Sub btnCls_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCls.Click
        'Done on CLose
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the equipment reassignment dialog modally for this recipe. Afterwards mbRefLpsFlag
    ''' makes the next timer tick reload the grid, so reassigned loops show their new equipment.
    ''' </summary>
    Private Sub btnAsEq_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAsEq.Click
        'Call form for Bulk assignment of loops to equipment
        If Me.msDBType <> "Recipe" Or Me.mbReadOnly = True Then
            MsgBox("Equipment may only be reassigned on Recipes.")
            Return
        End If

        Dim oFrm As frmAsgnEq
        oFrm = New frmAsgnEq(Me.msDBName, "Recipe", Me.moErrLog)
        oFrm.ShowDialog()
        mbRefLpsFlag = True
        Return

    End Sub

End Class
