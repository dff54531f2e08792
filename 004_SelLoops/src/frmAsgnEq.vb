' Lets the user bind a recipe's hardware loops to equipment found by browsing OPC servers. Load
' looks up the recipe, stops if it is in use, fills dgvLoops with the equipment-linked loops only,
' and builds the tvOPC tree of local and network servers. Expanding a server node connects the
' shared moOPC to that server and fills in its items. A double-click, or a drag from the tree onto
' the grid, hands the node from the last mouse-down to SelectEquipment, which finds or adds an
' equipment record and writes tag paths into matching rows, colouring them PaleGreen. On closing,
' only the green rows are written back, the parent is notified and the OPC connection is dropped.
Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Resources
Imports System.Threading
Imports OPC
Imports OPCDA
Imports OPCDA.NET
Imports QuavovexEventLogger

Public Class frmAsgnEq

    ''' <summary>
    ''' Raised once from FormClosing, after the assignments are saved, with the text "Loops Closing"
    ''' and BatchName set to the recipe name, so the parent can refresh its own view.
    ''' </summary>
    Public Event ParentNotify(ByVal Sender As Object, ByVal e As ChildFormEventArgs)
    Private msDBName As String
    Private msDBType As String
    ''' <summary>
    ''' Created in Load, not in the constructor, so every database call below depends on Load having
    ''' run first.
    ''' </summary>
    Private moDB As DbSetup.DatabaseSetup
    Private moErrLog As QuavovexEventLogger.QUAVOVEXEventLogger = Nothing
    ''' <summary>
    ''' The one OPC connection used by browsing. Each expand of a server node disconnects it and
    ''' reconnects to that server, so it is left pointing at whichever server was browsed last until
    ''' FormClosing disconnects it.
    ''' </summary>
    Private moOPC As OpcServer
    Private moItemTree As BrowseTree
    ''' <summary>
    ''' Node under the last mouse-down in tvOPC. MouseDown clears it for the two root nodes,
    ''' computer nodes and server nodes, so double-click, drag and drop only ever act on item nodes.
    ''' </summary>
    Private moDragNode As TreeNode
    Private msOPCServers As String
    ''' <summary>
    ''' Placeholder child text added under every server and computer node so the tree shows an
    ''' expand glyph. tvOPC_AfterExpand clears it when the real children are fetched.
    ''' </summary>
    Private msNoItems As String
    Private msBrowsing As String
    ''' <summary>
    ''' Found once in Load by recipe name. It is 0 when the name is not found, and it is also used
    ''' as the RecipeID of any equipment row added here.
    ''' </summary>
    Private miRecipeID As Integer
    Private mbQUAVOVEXServer As Boolean = False

    Public Sub New(ByVal DBName As String, ByVal DBType As String, ByVal ErrLog As QuavovexEventLogger.QUAVOVEXEventLogger)
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The name and type are kept before any checks, because Load tests msDBType again and
        ' closes the form when it is not "Recipe".
        msDBName = DBName
        msDBType = DBType
        moErrLog = ErrLog
        If msDBType <> "Recipe" Then
            ' The form closes in Load: closed before its handle exists, it would be disposed
            ' before the caller shows it.
            MsgBox("Assign equipment services are only available for recipes")
            Exit Sub
        End If

    End Sub

    Private Sub frmAsgnEq_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Saving comes before the parent is notified, so the parent reads the updated Loops rows.
        ' This also runs when Load closes the form early; then the grid holds no rows and nothing
        ' is written.
        SaveLoopAssignments()
        Dim EventInfo As New ChildFormEventArgs("Loops Closing")
        EventInfo.BatchName = msDBName
        RaiseEvent ParentNotify(Me, EventInfo)
        ' Disconnect errors are swallowed, because the form is closing anyway and the connection
        ' may already be broken.
        If Not moOPC Is Nothing Then
            Try
                moOPC.Disconnect()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub frmAsgnEq_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Strings are loaded before GroupBox1 is labelled. The "browsing" caption stays up while
        ' the slow server enumeration runs and is replaced by the servers caption at the end of
        ' BrowseServers.
        LocalizeForm()
        GroupBox1.Text = msBrowsing
        moDB = New DbSetup.DatabaseSetup(moErrLog)
        If moDB Is Nothing Then
            MsgBox("Create DBsetup failed")
        End If
        If msDBType = "Recipe" Then
            ' The recipe ID must be set before FillLoopsGrid, which loads loops by it. A recipe
            ' already used in a batch gets neither the grid nor the tree.
            miRecipeID = GetRecipeID()
            If GetRecipeInUse() Then
                MsgBox("Equipment cannot be re-assigned for a setup that is in use.")
                Me.Close()
                Return
            End If
        Else
            Me.Close()
            Return
        End If
        FillLoopsGrid()
        BrowseServers()
        ' Forces a repaint after the long BrowseServers call so the grid and tree appear together.
        Me.Refresh()
    End Sub

    Private Sub frmAsgnEq_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize, Me.Shown
        ' Placed again once shown, as in frmSelLoops.
        btnClose.Left = Me.Width - 150
        btnClose.Top = Me.Height - 55
    End Sub

    Private Sub LocalizeForm()

        ' Strings come from the "SelLoops.LangStrings" resources in the assembly that holds
        ' frmSelLoops. If the lookup throws, it is only logged, and the three captions are left
        ' unset.
        Dim MyResManager As New System.Resources.ResourceManager("SelLoops.LangStrings", GetType(frmSelLoops).Assembly)
        Try
            msOPCServers = MyResManager.GetString("strServerGrpBx")
            msBrowsing = MyResManager.GetString("strBrowsing")
            msNoItems = MyResManager.GetString("strNoItems")
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.LocalizeForm - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Scans every Recipe row for one whose RecipeName equals the form's name, and the first match
    ''' wins. On no match it shows a message and returns 0, and on an exception it logs and returns
    ''' 0.
    ''' </summary>
    Private Function GetRecipeID() As Integer

        Try
            Dim Recipes As ArrayList
            Dim SqlResults As DbSetup.SqlInformation
            Dim loop0 As Integer

            Recipes = New ArrayList
            SqlResults = moDB.GetDb(Recipes, "RecipeDatabase", "Recipe")
            For loop0 = 0 To Recipes.Count - 1
                If CType(Recipes.Item(loop0), DbSetup.Recipe).RecipeName = msDBName Then
                    Return CInt(CType(Recipes.Item(loop0), DbSetup.Recipe).RecipeID)
                End If
            Next
            MsgBox("Could Not find the specified setup.")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Could not find specified setup")
            Return 0
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.GetRecipeID - " & ex.ToString)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Uses the same name scan as GetRecipeID and returns the matching recipe's UsedInBatch flag.
    ''' When no name matches, the function ends without a Return and so gives False, and Load then
    ''' goes on.
    ''' </summary>
    Private Function GetRecipeInUse() As Boolean

        Try
            Dim Recipes As ArrayList
            Dim SqlResults As DbSetup.SqlInformation
            Dim loop0 As Integer

            Recipes = New ArrayList
            SqlResults = moDB.GetDb(Recipes, "RecipeDatabase", "Recipe")
            For loop0 = 0 To Recipes.Count - 1
                If CType(Recipes.Item(loop0), DbSetup.Recipe).RecipeName = msDBName Then
                    Return CType(Recipes.Item(loop0), DbSetup.Recipe).UsedInBatch
                End If
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.GetRecipeInUse - " & ex.ToString)
            Return False
        End Try

    End Function

    Private Sub FillLoopsGrid()

        ' Assignment only works on recipe loops. Any other type leaves the grid empty.
        If msDBType <> "Recipe" Then
            Exit Sub
        End If
        If moDB Is Nothing = False Then
            With dgvLoops
                Try
                    ' The data source and all columns are dropped first, so a refill from btnClear
                    ' starts clean. The unbound OPCServer and Equipment columns added below are
                    ' then rebuilt empty, which is what marks every row as unassigned again.
                    .DataSource = Nothing
                    .Columns.Clear()
                    Dim dtLoops As New DataTable
                    Dim SqlData As DbSetup.SqlInformation
                    SqlData = moDB.GetDb(miRecipeID, dtLoops, "RecipeDatabase", "Loops")
                    ' Only loops that already have an EquipmentID are shown. The hidden tag, state
                    ' and ID columns stay in the grid because SaveLoopAssignments reads them back
                    ' by name.
                    dtLoops = ShowOnlyHdwLoops(dtLoops)
                    .DataSource = dtLoops
                Catch ex As Exception
                    If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.RefreshloopsGrid set datasource - " & ex.ToString)
                End Try

                Try
                    Dim loop0 As Integer
                    For loop0 = 0 To .Columns.Count - 1
                        .Columns(loop0).Width = 86
                        ' Every column is locked first, and then only LoopName and AliasName are
                        ' reopened for editing. The two added columns are filled only by the
                        ' assignment code.
                        .Columns(loop0).ReadOnly = True
                    Next
                    .Columns("LoopID").Visible = False
                    .Columns("UserName").Visible = False
                    .Columns("EquipmentID").Visible = False
                    .Columns("OPCServerTagIDPV").Visible = False
                    .Columns("OPCServerTagIDSP").Visible = False
                    .Columns("OPCServerTagIDOUT").Visible = False
                    .Columns("OPCServerTagIDUNITS").Visible = False
                    .Columns("OPCServerTagIDMODE").Visible = False
                    .Columns("InitialSetpoint").Visible = False
                    .Columns("InActive").Visible = False
                    .Columns("LoopShutdown").Visible = False
                    .Columns("LoopShutdownable").Visible = False
                    .Columns("RecipeID").Visible = False
                    .Columns("LoopName").ReadOnly = False
                    .Columns("AliasName").ReadOnly = False

                    ' Unbound display column. It starts empty on every row, and
                    ' ChangeQUAVOVEXEquipment and Change3PEquipment treat an empty Equipment cell
                    ' as "not yet assigned".
                    .Columns.Add("OPCServer", "OPC Server")
                    .Columns("OPCServer").Width = 86
                    .Columns("OPCServer").ReadOnly = True

                    .Columns.Add("Equipment", "Equipment")
                    .Columns("Equipment").Width = 86
                    .Columns("Equipment").ReadOnly = True
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.RefreshloopsGrid set columns - " & ex.ToString)
                End Try
                ' Marks each named loop as waiting for assignment. Pink rows are not saved; only
                ' rows later turned PaleGreen are.
                Try
                    Dim MyRow As DataGridViewRow
                    For Each MyRow In .Rows
                        If MyRow.Cells("LoopName").Value <> "" Then
                            Dim LoopName As String
                            LoopName = CStr(MyRow.Cells("LoopName").Value)
                            ' An alias that already holds "LoopName_" is cut back to exactly
                            ' "LoopName_", so a later assignment can append the new controller
                            ' suffix. For example, "TIC101_07" becomes "TIC101_" and can then
                            ' become "TIC101_12".
                            If InStr(CStr(MyRow.Cells("AliasName").Value), LoopName & "_") > 0 Then
                                MyRow.Cells("AliasName").Value = LoopName & "_"
                            End If
                            MyRow.Cells("LoopName").Style.BackColor = Color.Pink
                            MyRow.Cells("Equipment").Style.BackColor = Color.Pink
                            MyRow.Cells("OPCServer").Style.BackColor = Color.Pink
                            MyRow.Cells("AliasName").Style.BackColor = Color.Pink
                        End If
                    Next
                Catch ex As Exception
                End Try

            End With
        End If

    End Sub

    ''' <summary>
    ''' Returns a table with the same schema that holds only the selected rows, or Nothing if
    ''' anything throws.
    ''' </summary>
    Private Function ShowOnlyHdwLoops(ByVal InTbl As DataTable) As DataTable

        'removes all loops that are not related to a specific piece of equipment
        'because of the nature of this form only hardware loops should be displayed and modified
        Dim retTbl As DataTable
        Dim HdwLoops() As DataRow
        Try
            ' Copy followed by Clear keeps the columns and drops the rows. ImportRow then adds
            ' only the rows chosen by the filter, keeping their values.
            retTbl = InTbl.Copy
            retTbl.Clear()
            HdwLoops = InTbl.Select("EquipmentID IS NOT NULL And EquipmentID > '0'")
            If HdwLoops.Length > 0 Then
                Dim loop0 As Integer
                For loop0 = 0 To HdwLoops.Length - 1
                    retTbl.ImportRow(HdwLoops(loop0))
                Next
            End If
            ShowOnlyHdwLoops = retTbl
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.ShowOnlyhdwLoops - " & ex.ToString)
            ShowOnlyHdwLoops = Nothing
        End Try

    End Function

    Private Sub BrowseServers()

        ' Builds the tree with two roots, "Local Servers" and "Network Servers". Each server or
        ' computer node gets a placeholder child and is filled only when expanded.
        Dim BrowseServer As New OPC.OpcServerBrowser
        Dim RegisteredServers() As String = Nothing
        Dim MyNode As TreeNode
        Dim mycompnode As TreeNode
        Dim Computers() As String
        Dim Loop0 As Integer

        Me.Cursor = Cursors.WaitCursor

        Try
            ' The server list is read a second time after a 100 ms pause, and only the second
            ' result is kept. Sorting makes the node order alphabetical.
            BrowseServer.GetServerList(RegisteredServers)
            Thread.Sleep(100)
            BrowseServer.GetServerList(RegisteredServers)
            Array.Sort(RegisteredServers)
            tvOPC.Nodes.Add("Local Servers")
            For Loop0 = 0 To UBound(RegisteredServers)
                MyNode = tvOPC.Nodes.Item(0).Nodes.Add(RegisteredServers(Loop0))
                MyNode.ImageIndex = 11
                MyNode.SelectedImageIndex = 11
                MyNode.Nodes.Add(msNoItems)
            Next

            ' The first local server is connected only to build a BrowseTree, whose ImageList the
            ' tree uses for the image indexes set on its nodes. Any exception in this block is
            ' logged and skips the rest, including the network computer list.
            moOPC = New OPCDA.NET.OpcServer
            moOPC.Connect(RegisteredServers(0))
            moItemTree = New BrowseTree(moOPC)
            tvOPC.ImageList = moItemTree.ImageList

            mycompnode = tvOPC.Nodes.Add("Network Servers")
            Computers = OPC.Common.ComApi.EnumComputers
            For Loop0 = 0 To UBound(Computers)
                MyNode = mycompnode.Nodes.Add(Computers(Loop0))
                MyNode.ImageIndex = 16
                MyNode.SelectedImageIndex = 16
                MyNode.Nodes.Add(msNoItems)
            Next
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseServers - " & ex.ToString)
        End Try

        Me.Cursor = Cursors.Arrow
        ' The wait cursor is restored and the first root is expanded even when browsing failed, so
        ' the form is always usable afterwards.
        If tvOPC.Nodes.Count > 0 Then tvOPC.Nodes.Item(0).Expand()
        GroupBox1.Text = msOPCServers

    End Sub

    Private Sub tvOPC_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvOPC.AfterExpand

        If e.Node Is Nothing Then
            Exit Sub
        End If
        Dim MyNodeText As String = e.Node.Text
        ' FullPath is compared with the root name plus the node's own text to find how deep the
        ' node is. "Local Servers\Srv" is a local server, so it is browsed; deeper item nodes
        ' match none of the branches and are left alone.
        If e.Node.FullPath = "Local Servers\" + MyNodeText Then
            If IsQUAVOVEXServer(MyNodeText) Then
                BrowseQUAVOVEXServer(MyNodeText, e.Node)
            Else
                BrowseOPCServer(MyNodeText, e.Node)
            End If
        ElseIf e.Node.FullPath = "Network Servers\" + MyNodeText Then
            Dim MyNode As TreeNode
            Try
                Dim MachineBrowser As OpcServerBrowser = New OpcServerBrowser(MyNodeText)
                Dim MachineServers() As String = Nothing
                MachineBrowser.GetServerList(MachineServers)
                Array.Sort(MachineServers)
                ' The old children, including the placeholder, are cleared only after the remote
                ' list was read, so a failed lookup leaves the node as it was.
                e.Node.Nodes.Clear()
                Dim Loop0 As Integer
                For Loop0 = 0 To UBound(MachineServers)
                    MyNode = e.Node.Nodes.Add(MachineServers(Loop0))
                    MyNode.ImageIndex = 11
                    MyNode.SelectedImageIndex = 11
                    MyNode.Nodes.Add(msNoItems)
                Next
            Catch ex As Exception
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.tvOPC_AfterExpand - " & ex.ToString)
            End Try
        ElseIf Strings.Left(e.Node.FullPath, 16) = "Network Servers\" Then
            Dim MyParent As TreeNode
            MyParent = e.Node.Parent
            If Not MyParent Is Nothing Then
                If MyParent.FullPath = "Network Servers\" + MyParent.Text Then
                    BrowseNetServer(MyParent.Text, MyNodeText, e.Node)
                End If
            End If
        End If

    End Sub

    Private Sub tvOPC_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvOPC.DoubleClick
        ' Double-clicking acts like a drop. It uses the node captured at mouse-down, not the node
        ' the click lands on.
        If moDragNode Is Nothing = False Then
            SelectEquipment(moDragNode)
        End If
    End Sub

    Private Sub tvOPC_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles tvOPC.ItemDrag
        If Not moDragNode Is Nothing Then
            ' Leaf items can always be dragged. A branch can be dragged only when its parent is an
            ' IsQUAVOVEXServer server, which makes it an equipment node.
            If moDragNode.GetNodeCount(False) = 0 Then
                ' The full path is passed as text only so that dgvLoops_DragEnter accepts the
                ' drag. The drop handler ignores this data and uses moDragNode.
                DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
            Else
                If IsQUAVOVEXServer(moDragNode.Parent.Text) Then
                    DoDragDrop(moDragNode.FullPath, DragDropEffects.Copy)
                End If
            End If
        End If
    End Sub

    Private Sub tvOPC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvOPC.MouseDown
        Dim Path As String
        Dim pLoc As Point
        Dim ServerLen As Integer
        Dim ServerName As String
        Try
            pLoc.X = e.X
            pLoc.Y = e.Y
            ' A click on empty space gives no node, so reading FullPath throws. The handler logs
            ' this, leaves moDragNode as Nothing and clears the QUAVOVEX flag.
            moDragNode = tvOPC.GetNodeAt(pLoc)
            tvOPC.SelectedNode = moDragNode
            Path = moDragNode.FullPath
            ServerName = GetServerFromFullPath(Path)
            ServerLen = Len(ServerName)
            ' A node whose path ends with its own server name is a server node, and it cannot be
            ' dragged. For the root nodes and computer nodes GetServerFromFullPath gives "", whose
            ' empty right-hand part always matches, so they are cleared too.
            If Strings.Right(Path, ServerLen) = ServerName Then
                moDragNode = Nothing
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.tvOPCMouseDown - " & ex.ToString)
            ServerName = ""
        End Try
        ' This flag is captured at mouse-down and read later by SelectEquipment. Network paths
        ' contain "\", so they always count as not being IsQUAVOVEXServer.
        If IsQUAVOVEXServer(ServerName) Then
            mbQUAVOVEXServer = True
        Else
            mbQUAVOVEXServer = False
        End If
        Me.Refresh()
    End Sub

    Private Function IsQUAVOVEXServer(ByVal Servername As String) As Boolean
        'looks for the server in QUAVOVEXServerList.txt
        'Usable names are Servername or Servername, Machine
        Dim Path As String

        Try
            ' An empty name is rejected before the list file is read, because an empty string is
            ' found in any text.
            If Servername = "" Then
                Return False
            End If
            If InStr(Servername, "\") > 0 Then
                'network computer
                Return False
            End If
            Path = Application.StartupPath
            ' The file is read again on every call, which happens on each mouse-down and each
            ' local expand, so edits to it take effect without a restart.
            Dim SR As New IO.StreamReader(Path & "\QUAVOVEXServerList.txt")
            Dim ServerList As String = UCase(SR.ReadToEnd)
            SR.Close()

            ' The match is a case-insensitive substring test against the whole of
            ' QUAVOVEXServerList.txt in the startup folder. A missing file is logged and counts as
            ' no match.
            If InStr(ServerList, UCase(Servername)) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.IsQUAVOVEXServer - " & ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Browses a local server in four steps: drop the current connection, connect, check status,
    ''' then build the item tree under Node. Each failure shows a message, logs the code and returns
    ''' with the cursor restored.
    ''' </summary>
    Private Sub BrowseOPCServer(ByVal Server As String, ByVal Node As TreeNode)

        Dim hr As Integer
        Dim ServerStatus As SERVERSTATUS = Nothing

        Me.Cursor = Cursors.WaitCursor
        Try
            If moOPC Is Nothing = False Then
                ' Only one connection is kept at a time, so the previous server is always dropped
                ' first, even when it is the same server.
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseOPCServer disconnecting - " & ex.ToString)
        End Try

        Try
            moOPC = New OpcServer
            hr = moOPC.Connect(Server)
            ' Connect reports failure through an HRESULT rather than an exception, so both paths
            ' are handled. moOPC is set back to Nothing so later code does not use a half-open
            ' connection.
            If HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at connection to server.", 0, "QUAVOVEX OPC Browser")
                If Not (moErrLog Is Nothing) Then
                    moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseOPCServer - " & hr.ToString)
                End If
                moOPC = Nothing
                Exit Sub
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message, 0, "QUAVOVEX OPC Browser")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseOPCServer connecting - " & ex.ToString)
            moOPC = Nothing
            Exit Sub
        End Try

        ' A status query confirms that the server answers before browsing. On failure the fresh
        ' connection is closed again.
        hr = moOPC.GetStatus(ServerStatus)
        If HRESULTS.Failed(hr) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & hr.ToString & " at GetStatus.", 0, "QUAVOVEX OPC Browser")
            If Not (moErrLog Is Nothing) Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseOPCServer get status - " & hr.ToString)
            End If
            moOPC.Disconnect()
            moOPC = Nothing
            Exit Sub
        End If

        Try
            ' Children, including the placeholder, are cleared before the tree is built. If
            ' CreateTree then fails, the node is left empty while moOPC stays connected.
            Node.Nodes.Clear()
            moItemTree = New BrowseTree(moOPC)
            hr = moItemTree.CreateTree()
            If HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at browsing the server.", 0, "QUAVOVEX OPC Browser")
                If Not (moErrLog Is Nothing) Then
                    moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseOPCServer refresh tree - " & hr.ToString)
                End If
                Exit Sub
            End If
            If Not moItemTree.Root Is Nothing Then
                ' The BrowseTree root nodes are attached as they are, so the whole server
                ' hierarchy, including leaf tags, appears under the server node.
                Node.Nodes.AddRange(moItemTree.Root)
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseOPCServer refresh tree - " & ex.ToString)
        End Try

        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Uses the same steps as BrowseOPCServer but connects to Server on the named remote Machine.
    ''' Nodes filled here always count as non-QUAVOVEX, because their server path contains a
    ''' backslash.
    ''' </summary>
    Private Sub BrowseNetServer(ByVal Machine As String, ByVal Server As String, ByVal Node As TreeNode)
        'Server contains only the server name

        Dim hr As Integer
        Dim ServerStatus As SERVERSTATUS = Nothing

        Me.Cursor = Cursors.WaitCursor
        Try
            If Not moOPC Is Nothing Then
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseNetServer disconnecting - " & ex.ToString)
        End Try

        Try
            moOPC = New OpcServer
            ' The machine and server are passed separately to Connect. The tree itself only stores
            ' "computer\server" through the node hierarchy.
            hr = moOPC.Connect(Machine, Server)
            If HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at connection to server.", 0, "QUAVOVEX net OPC Browser")
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseNetServer - " & hr.ToString)
                moOPC = Nothing
                Exit Sub
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message, 0, "QUAVOVEX net OPC Browser")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseNetServer connecting - " & ex.ToString)
            moOPC = Nothing
            Exit Sub
        End Try
        hr = moOPC.GetStatus(ServerStatus)
        If HRESULTS.Failed(hr) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & hr.ToString & " at GetStatus.", 0, "QUAVOVEX net OPC Browser")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseNetServer get status - " & hr.ToString)
            moOPC.Disconnect()
            moOPC = Nothing
            Exit Sub
        End If
        Try
            Node.Nodes.Clear()
            moItemTree = New BrowseTree(moOPC)
            hr = moItemTree.CreateTree()
            If HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at browsing the server.", 0, "QUAVOVEX net OPC Browser")
                If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseNetServer refresh tree - " & hr.ToString)
                Exit Sub
            End If
            If Not moItemTree.Root Is Nothing Then
                Node.Nodes.AddRange(moItemTree.Root)
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseNetServer refresh tree - " & ex.ToString)
        End Try

        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Connects like BrowseOPCServer, but rebuilds a reduced tree of server items and, under them,
    ''' equipment branches. This gives the shape that SelectEquipment and tvOPC_ItemDrag expect for
    ''' QUAVOVEX servers.
    ''' </summary>
    Private Sub BrowseQUAVOVEXServer(ByVal Server As String, ByVal Node As TreeNode)
        'Server contains only the server name

        Dim hr As Integer
        Dim ServerStatus As SERVERSTATUS = Nothing

        Me.Cursor = Cursors.WaitCursor
        Try
            If moOPC Is Nothing = False Then
                moOPC.Disconnect()
                moOPC = Nothing
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseQUAVOVEXServer disconnecting - " & ex.ToString)
        End Try

        Try
            moOPC = New OpcServer
            hr = moOPC.Connect(Server)
            If HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at connection to server.", 0, "QUAVOVEX OPC Browser")
                If Not (moErrLog Is Nothing) Then
                    moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseQUAVOVEXServer connecting - " & hr.ToString)
                End If
                moOPC = Nothing
                Exit Sub
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message, 0, "QUAVOVEX OPC Browser")
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseQUAVOVEXServer connecting - " & ex.ToString)
            moOPC = Nothing
            Exit Sub
        End Try

        hr = moOPC.GetStatus(ServerStatus)
        If HRESULTS.Failed(hr) Then
            Me.Cursor = Cursors.Arrow
            MsgBox("Error " & hr.ToString & " at GetStatus.", 0, "QUAVOVEX OPC Browser")
            If Not (moErrLog Is Nothing) Then
                moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseQUAVOVEXServer get status - " & hr.ToString)
            End If
            moOPC.Disconnect()
            moOPC = Nothing
            Exit Sub
        End If

        Try
            Node.Nodes.Clear()
            moItemTree = New BrowseTree(moOPC)
            hr = moItemTree.CreateTree()
            If HRESULTS.Failed(hr) Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Error " & hr.ToString & " at browsing the server.", 0, "QUAVOVEX OPC Browser")
                If Not (moErrLog Is Nothing) Then
                    moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseQUAVOVEXServer refresh tree - " & hr.ToString)
                End If
                Exit Sub
            End If
            If Not moItemTree.Root Is Nothing Then
                Dim ServerNode As TreeNode
                Dim CompNode As TreeNode
                Dim MyNode As TreeNode
                ' Only two levels are copied: each root item, then those of its children that have
                ' children of their own. Leaf tags are dropped because ChangeQUAVOVEXEquipment
                ' builds the PV, SP, OU, Mode and Units paths from the loop name.
                For Each ServerNode In moItemTree.Root
                    ' Root item names become the equipment nodes. Their branch children are added
                    ' as childless loop nodes, which makes them draggable leaves.
                    CompNode = Node.Nodes.Add(ServerNode.Text)
                    For Each MyNode In ServerNode.Nodes
                        If MyNode.Nodes.Count > 0 Then
                            Dim CtrlNode As TreeNode
                            CtrlNode = CompNode.Nodes.Add(MyNode.Text)
                            CtrlNode.ImageIndex = 24
                            CtrlNode.SelectedImageIndex = 28
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.BrowseQUAVOVEXServer refresh tree - " & ex.ToString)
        End Try

        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Extracts the server part of a tree path. "Local Servers\Srv\Ctl1\TIC" gives "Srv", and
    ''' "Network Servers\PC1\Srv\Ctl1" gives "PC1\Srv". A computer node alone, or a path under
    ''' neither root, gives "".
    ''' </summary>
    Private Function GetServerFromFullPath(ByVal Path As String) As String
        Dim ItemLoc As Integer
        Dim NewPath As String
        Dim Server As String
        Dim ComputerName As String
        Server = ""
        ComputerName = ""

        NewPath = Path

        Try
            If InStr(NewPath, "Local Servers\") = 1 Then
                ' 14 is the length of "Local Servers\", so only the text after the root is kept,
                ' for example "Srv\Ctl1\TIC".
                NewPath = Strings.Right(NewPath, Len(NewPath) - 14)
                ItemLoc = InStr(NewPath, "\")
                If ItemLoc > 1 Then
                    Server = Strings.Left(NewPath, ItemLoc - 1)
                Else
                    Server = NewPath
                End If
            ElseIf InStr(NewPath, "Network Servers\") = 1 Then
                ' 16 is the length of "Network Servers\". The computer name is then cut off before
                ' the server is read, and the two are joined back with a backslash.
                NewPath = Strings.Right(NewPath, Len(NewPath) - 16)
                ItemLoc = InStr(NewPath, "\")
                If ItemLoc > 1 Then
                    ComputerName = Strings.Left(NewPath, ItemLoc - 1)
                    NewPath = Strings.Right(NewPath, Len(NewPath) - ItemLoc)
                    ItemLoc = InStr(NewPath, "\")
                    If ItemLoc > 1 Then
                        Server = Strings.Left(NewPath, ItemLoc - 1)
                        Server = ComputerName + "\" + Server
                    Else
                        Server = ComputerName + "\" + NewPath
                    End If
                Else
                    Server = ""
                End If
            End If
            GetServerFromFullPath = Server
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.GetServerFromFullPath - " & ex.ToString)
            GetServerFromFullPath = ""
        End Try

    End Function

    ''' <summary>
    ''' Splits the node's item path into equipment and tag. For "Local Servers\Srv\Ctl1\TIC101" the
    ''' item is "Ctl1\TIC101", giving Equipment "Ctl1" and Tag "TIC101". The equipment record is
    ''' found or created before any grid row changes.
    ''' </summary>
    Private Sub SelectEquipment(ByVal Node As TreeNode)

        Dim EquipID As Integer
        Dim Equipment As String
        Dim Path As String
        Dim Server As String
        Dim Tag As String
        Dim ItemLoc As Integer

        Path = Node.FullPath
        Server = GetServerFromFullPath(Path)
        Tag = GetItemFromFullPath(Path)
        ItemLoc = InStr(Tag, "\")
        If ItemLoc > 1 Then
            Equipment = Strings.Left(Tag, ItemLoc - 1)
            Tag = Strings.Right(Tag, Len(Tag) - ItemLoc)
            EquipID = AddEquipToTable(Equipment, Server)
            ' A negative ID means the lookup or insert failed, so no row is touched.
            If EquipID >= 0 Then
                If mbQUAVOVEXServer Then
                    ChangeQUAVOVEXEquipment(Server, Tag, Equipment, EquipID)
                Else
                    ' For servers that are not IsQUAVOVEXServer, only leaf tags are assigned.
                    ' Deeper paths are joined with dots: "Ctl1\Area\TIC101" gives the tag
                    ' "Area.TIC101".
                    If Node.GetNodeCount(True) = 0 Then
                        Change3PEquipment(Server, Replace(Tag, "\", "."), Equipment, EquipID)
                    End If
                End If
            End If
        Else
            ' For an IsQUAVOVEXServer equipment node, each child loop node is assigned in turn to
            ' the same equipment.
            If mbQUAVOVEXServer Then
                ' With no backslash, the item is the equipment node itself, for example "Ctl1".
                ' Its name is used as the equipment, and every loop under it is offered to the
                ' grid.
                EquipID = AddEquipToTable(Tag, Server)
                If EquipID >= 0 Then
                    Dim loop0 As TreeNode
                    For Each loop0 In Node.Nodes
                        ChangeQUAVOVEXEquipment(Server, loop0.Text, Tag, EquipID)
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the first row whose LoopName equals LpName exactly and whose Equipment cell is still
    ''' empty, then stops. Grid rows with the same loop name are filled one per call, in grid order.
    ''' </summary>
    Private Sub ChangeQUAVOVEXEquipment(ByVal Server As String, ByVal LpName As String, ByVal Equipment As String, ByVal EqID As Integer)
        'will add quavovex loops using the standard format
        'will also attempt to add controller designator
        Dim loop0 As Integer
        For loop0 = 0 To dgvLoops.RowCount - 1
            If dgvLoops.Rows(loop0).Cells("LoopName").Value = LpName And _
                    dgvLoops.Rows(loop0).Cells("Equipment").Value = Nothing Then
                dgvLoops.Rows(loop0).Cells("OPCServer").Value = Server
                dgvLoops.Rows(loop0).Cells("Equipment").Value = Equipment
                dgvLoops.Rows(loop0).Cells("EquipmentID").Value = EqID
                ' Tags follow the fixed pattern equipment.loop.field. Equipment "Ctl1" and loop
                ' "TIC101" give "Ctl1.TIC101.PV", "Ctl1.TIC101.SP" and so on.
                dgvLoops.Rows(loop0).Cells("OPCServerTagIDPV").Value = Equipment + "." + LpName + ".PV"
                dgvLoops.Rows(loop0).Cells("OPCServerTagIDSP").Value = Equipment + "." + LpName + ".SP"
                dgvLoops.Rows(loop0).Cells("OPCServerTagIDOUT").Value = Equipment + "." + LpName + ".OU"
                dgvLoops.Rows(loop0).Cells("OPCServerTagIDMODE").Value = Equipment + "." + LpName + ".Mode"
                dgvLoops.Rows(loop0).Cells("OPCServerTagIDUNITS").Value = Equipment + "." + LpName + ".Units"
                ' Only an alias that ends with "_", which FillLoopsGrid sets up, gets the
                ' controller suffix. Equipment "QX_07" with loop "TIC101" gives "TIC101_07", while
                ' other aliases stay as the user typed them.
                If Strings.Right(dgvLoops.Rows(loop0).Cells("AliasName").Value, 1) = "_" Then
                    dgvLoops.Rows(loop0).Cells("AliasName").Value = LpName + "_" + GetControllerSuffix(Equipment)
                End If
                ' PaleGreen marks the row for saving in SaveLoopAssignments.
                dgvLoops.Rows(loop0).Cells("LoopName").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(loop0).Cells("AliasName").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(loop0).Cells("Equipment").Style.BackColor = Color.PaleGreen
                dgvLoops.Rows(loop0).Cells("OPCServer").Style.BackColor = Color.PaleGreen
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Assigns one tag at a time. A tag without a known field suffix is taken as the PV and claims
    ''' a free row. A tag ending in .SP, .OU, .Mode or .Units then fills that field on the row
    ''' already claimed for the same equipment and server. The PV tag must therefore be dropped
    ''' first.
    ''' </summary>
    Private Sub Change3PEquipment(ByVal Server As String, ByVal LpName As String, ByVal Equipment As String, ByVal EqID As Integer)
        'will add quavovex or 3p loops using the formats consistant with setpoint controller
        'will also attempt to add controller designator
        Dim loop0 As Integer
        Dim myLp As String
        If Strings.Right(LpName, 3) <> ".SP" And Strings.Right(LpName, 3) <> ".OU" And Strings.Right(LpName, 6) <> ".Units" And Strings.Right(LpName, 5) <> ".Mode" Then
            For loop0 = 0 To dgvLoops.RowCount - 1
                ' A row matches when its loop name occurs anywhere in the tag, so "Area.TIC101"
                ' matches the row "TIC101". The first free matching row in grid order is taken.
                If dgvLoops.Rows(loop0).Cells("LoopName").Value <> "" And _
                        InStr(LpName, dgvLoops.Rows(loop0).Cells("LoopName").Value) > 0 And _
                        dgvLoops.Rows(loop0).Cells("Equipment").Value = Nothing Then
                    dgvLoops.Rows(loop0).Cells("OPCServer").Value = Server
                    dgvLoops.Rows(loop0).Cells("Equipment").Value = Equipment
                    dgvLoops.Rows(loop0).Cells("EquipmentID").Value = EqID
                    ' The PV path is the equipment plus the dotted tag, for example
                    ' "Ctl1.Area.TIC101". The other four tags are blanked so that values from an
                    ' earlier assignment do not remain.
                    dgvLoops.Rows(loop0).Cells("OPCServerTagIDPV").Value = Equipment + "." + LpName
                    dgvLoops.Rows(loop0).Cells("OPCServerTagIDSP").Value = ""
                    dgvLoops.Rows(loop0).Cells("OPCServerTagIDOUT").Value = ""
                    dgvLoops.Rows(loop0).Cells("OPCServerTagIDMODE").Value = ""
                    dgvLoops.Rows(loop0).Cells("OPCServerTagIDUNITS").Value = ""
                    If Strings.Right(dgvLoops.Rows(loop0).Cells("AliasName").Value, 1) = "_" Then
                        dgvLoops.Rows(loop0).Cells("AliasName").Value = LpName + "_" + GetControllerSuffix(Equipment)
                    End If
                    dgvLoops.Rows(loop0).Cells("LoopName").Style.BackColor = Color.PaleGreen
                    dgvLoops.Rows(loop0).Cells("AliasName").Style.BackColor = Color.PaleGreen
                    dgvLoops.Rows(loop0).Cells("Equipment").Style.BackColor = Color.PaleGreen
                    dgvLoops.Rows(loop0).Cells("OPCServer").Style.BackColor = Color.PaleGreen
                    Exit Sub
                End If
            Next
        Else
            For loop0 = 0 To dgvLoops.RowCount - 1
                myLp = CStr(dgvLoops.Rows(loop0).Cells("LoopName").Value)
                ' The row must already carry this equipment and server, which is set only by a PV
                ' assignment. For example, "Area.TIC101.SP" sets SP to "Ctl1.Area.TIC101.SP" on
                ' the row claimed by "Area.TIC101".
                If InStr(LpName, myLp) > 0 And _
                            dgvLoops.Rows(loop0).Cells("Equipment").Value = Equipment And _
                            dgvLoops.Rows(loop0).Cells("OPCServer").Value = Server Then
                    If Strings.Right(LpName, 3) = ".SP" Then
                        dgvLoops.Rows(loop0).Cells("OPCServerTagIDSP").Value = Equipment & "." & LpName
                        Exit Sub
                    ElseIf Strings.Right(LpName, 3) = ".OU" Then
                        dgvLoops.Rows(loop0).Cells("OPCServerTagIDOUT").Value = Equipment & "." & LpName
                        Exit Sub
                    ElseIf Strings.Right(LpName, 5) = ".Mode" Then
                        dgvLoops.Rows(loop0).Cells("OPCServerTagIDMODE").Value = Equipment & "." & LpName
                        Exit Sub
                    ElseIf Strings.Right(LpName, 6) = ".Units" Then
                        dgvLoops.Rows(loop0).Cells("OPCServerTagIDUNITS").Value = Equipment & "." & LpName
                        Exit Sub
                    End If
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the path below the server node. "Local Servers\Srv\Ctl1\TIC" gives "Ctl1\TIC", and
    ''' "Network Servers\PC1\Srv\Ctl1\TIC" gives the same. A server node itself gives "".
    ''' </summary>
    Private Function GetItemFromFullPath(ByVal Path As String) As String
        Dim ItemLoc As Integer
        Dim NewPath As String
        Dim Item As String
        Item = ""

        'NewPath contains only the item
        NewPath = Path

        Try
            If InStr(NewPath, "Local Servers\") = 1 Then
                NewPath = Strings.Right(NewPath, Len(NewPath) - 14)
                ItemLoc = InStr(NewPath, "\")
                ' ItemLoc must fall inside the text. "Srv" has no backslash and gives "", and a
                ' trailing backslash leaves nothing to return.
                If ItemLoc > 1 And ItemLoc < Len(NewPath) Then
                    Item = Strings.Right(NewPath, Len(NewPath) - ItemLoc)
                End If
            ElseIf InStr(NewPath, "Network Servers\") = 1 Then
                NewPath = Strings.Right(NewPath, Len(NewPath) - 16)
                ItemLoc = InStr(NewPath, "\")
                ' The computer part is stripped first. If no backslash follows it, NewPath is left
                ' as it is and the second test below decides the result, so "Network
                ' Servers\PC1\Srv" gives "".
                If ItemLoc > 1 And ItemLoc < Len(NewPath) Then
                    NewPath = Strings.Right(NewPath, Len(NewPath) - ItemLoc)
                End If
                ItemLoc = InStr(NewPath, "\")
                If ItemLoc > 1 And ItemLoc < Len(NewPath) Then
                    Item = Strings.Right(NewPath, Len(NewPath) - ItemLoc)
                End If
            End If
            GetItemFromFullPath = Item
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.GetItemFromFullPath - " & ex.ToString)
            GetItemFromFullPath = ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the EquipmentID for the equipment and server pair, adding a row when none exists. It
    ''' returns -1 when the row is still not found after the insert, or when anything throws.
    ''' </summary>
    Private Function AddEquipToTable(ByVal Equipment As String, ByVal Server As String) As Integer
        'adds piece of equipment if it is not already present
        'both QUAVOVEX and 3P servers can be added, but this code assumes that the user 
        'selects only a 1 node item to add
        Try
            Dim SqlResult As DbSetup.SqlInformation
            Dim EqItems() As DataRow
            Dim EqTable As DataTable
            EqTable = New DataTable
            If msDBType = "Batch" Then
                SqlResult = moDB.GetDb(EqTable, msDBName, "Equipment")
            Else
                SqlResult = moDB.GetDb(miRecipeID, EqTable, "RecipeDatabase", "Equipment")
            End If
            ' Single quotes are doubled for the DataTable filter syntax, so a name such as "Ctl'1"
            ' is matched as written rather than breaking the expression.
            EqItems = EqTable.Select("EquipmentName = '" & Replace(Equipment, "'", "''") & "' And OPCServer = '" & Replace(Server, "'", "''") & "'")
            If EqItems.Length = 0 Then
                Dim EquipmentItem As New DbSetup.Equipment
                EquipmentItem.EquipmentName = Equipment
                EquipmentItem.OPCServerName = Server
                EquipmentItem.Description = "QUAVOVEX Controller"
                EquipmentItem.RecipeID = miRecipeID
                ' After the insert, the table is read again and the filter repeated, because the
                ' new EquipmentID is only known from the stored row.
                EqTable = New DataTable
                If msDBType = "Batch" Then
                    moDB.AddDb(EquipmentItem, msDBName, "Equipment")
                    SqlResult = moDB.GetDb(EqTable, msDBName, "Equipment")
                Else
                    moDB.AddDb(EquipmentItem, "RecipeDatabase", "Equipment")
                    SqlResult = moDB.GetDb(miRecipeID, EqTable, "RecipeDatabase", "Equipment")
                End If
                EqItems = EqTable.Select("EquipmentName = '" & Replace(Equipment, "'", "''") & "' And OPCServer = '" & Replace(Server, "'", "''") & "'")
            End If
            ' A non-zero Length converts to True, so any match returns the first row's ID.
            If EqItems.Length Then
                AddEquipToTable = CInt(EqItems(0)("EquipmentID"))
                Exit Function
            End If
            AddEquipToTable = -1
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmSelLoop.AddEquipToTable - " & ex.ToString)
            AddEquipToTable = -1
        End Try

    End Function

    ''' <summary>
    ''' Takes the text after the first underscore, or, when there is none, the text after the first
    ''' space; otherwise it returns the whole name. "QX_07_B" gives "07_B", "Ctl 3" gives "3" and
    ''' "Ctl1" gives "Ctl1".
    ''' </summary>
    Private Function GetControllerSuffix(ByVal Controller As String) As String
        Dim Loc As Integer
        Loc = InStr(Controller, "_")
        If Loc > 0 Then
            Return Strings.Right(Controller, Len(Controller) - Loc)
        Else
            Loc = InStr(Controller, " ")
            If Loc > 0 Then
                Return Strings.Right(Controller, Len(Controller) - Loc)
            Else
                Return Controller
            End If
        End If
    End Function

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ' Reloading from the database throws away every unsaved assignment. Rows turn pink again,
        ' so nothing from before the clear is saved on close.
        FillLoopsGrid()
    End Sub

    Private Sub dgvLoops_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvLoops.DragDrop
        ' The drop position and data are ignored. The row is chosen by loop name in the change
        ' routines, not by where the item was dropped.
        If moDragNode Is Nothing = False Then
            SelectEquipment(moDragNode)
        End If
    End Sub

    Private Sub dgvLoops_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvLoops.DragEnter
        Try
            If e.Data.GetDataPresent( _
            DataFormats.Text) Then
                ' Only text data is accepted, which is what tvOPC_ItemDrag sends. Other drags show
                ' no drop effect and never reach the drop handler.
                e.Effect = DragDropEffects.Copy
            End If
        Catch ex As Exception
            If Not moErrLog Is Nothing Then moErrLog.LogEvent(QuavovexEventLogger.QUAVOVEXEventLogger.LogType.ErrorMsg, QuavovexEventLogger.QUAVOVEXEventLogger.LogTargets.LogFileOnly, "Error in frmAsgnEq.DragEnterHandler - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each assigned row back as a full Loops record, copying the hidden columns too, so the
    ''' update carries over the fields this form does not edit.
    ''' </summary>
    Private Sub SaveLoopAssignments()
        Dim LoopItem As DbSetup.Loops
        Dim Loop0 As Integer
        Dim SqlResult As DbSetup.SqlInformation
        For Loop0 = 0 To dgvLoops.RowCount - 1
            ' The LoopName cell colour is the only record of which rows were assigned in this
            ' window. Only PaleGreen rows are saved, so changing the colours set in
            ' ChangeQUAVOVEXEquipment or Change3PEquipment stops those rows from being written.
            If dgvLoops.Rows(Loop0).Cells("LoopName").Style.BackColor = Color.PaleGreen Then
                ' Rows without a positive LoopID are skipped, because the update is keyed on
                ' LoopID.
                If dgvLoops.Rows(Loop0).Cells("LoopID").Value > 0 Then
                    Try
                        LoopItem = New DbSetup.Loops
                        LoopItem.LoopID = CType(dgvLoops.Rows(Loop0).Cells("LoopID").Value, Decimal)
                        LoopItem.RecipeID = CType(dgvLoops.Rows(Loop0).Cells("RecipeID").Value, Decimal)
                        LoopItem.LoopName = CType(dgvLoops.Rows(Loop0).Cells("LoopName").Value, String)
                        LoopItem.AliasName = CType(dgvLoops.Rows(Loop0).Cells("AliasName").Value, String)
                        LoopItem.EquipmentID = dgvLoops.Rows(Loop0).Cells("EquipmentID").Value
                        LoopItem.OPCServerTagMODE = CType(dgvLoops.Rows(Loop0).Cells("OPCServerTagIDMODE").Value, String)
                        LoopItem.OPCServerTagOUT = CType(dgvLoops.Rows(Loop0).Cells("OPCServerTagIDOUT").Value, String)
                        LoopItem.OPCServerTagPV = CType(dgvLoops.Rows(Loop0).Cells("OPCServerTagIDPV").Value, String)
                        LoopItem.OPCServerTagSP = CType(dgvLoops.Rows(Loop0).Cells("OPCServerTagIDSP").Value, String)
                        LoopItem.OPCServerTagUNITS = CType(dgvLoops.Rows(Loop0).Cells("OPCServerTagIDUNITS").Value, String)
                        LoopItem.InActive = CType(dgvLoops.Rows(Loop0).Cells("InActive").Value, Boolean)
                        ' A null InitialSetpoint is not copied, so the new Loops object keeps its
                        ' own default for that field.
                        If IsDBNull(dgvLoops.Rows(Loop0).Cells("InitialSetpoint").Value) = False Then
                            LoopItem.InitialSetpoint = dgvLoops.Rows(Loop0).Cells("InitialSetpoint").Value
                        End If
                        LoopItem.LoopShutdown = CType(dgvLoops.Rows(Loop0).Cells("LoopShutdown").Value, Boolean)
                        LoopItem.LoopShutdownable = CType(dgvLoops.Rows(Loop0).Cells("LoopShutdownable").Value, Boolean)
                        LoopItem.UserName = CType(dgvLoops.Rows(Loop0).Cells("UserName").Value, String)

                        ' Each row is updated on its own. A failure shows the exception and goes
                        ' on with the next row, so earlier rows stay saved.
                        SqlResult = moDB.UpdateDb(LoopItem, "RecipeDatabase", "Loops")
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                End If
            End If
        Next

    End Sub

End Class
