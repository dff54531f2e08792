' Stand-in for the OPC DA client library that 004_SelLoops calls (namespaces OPC, OPC.Common,
' OPCDA, OPCDA.NET), which can't be had. There is no COM here: the OPC servers of this machine
' are registered in a folder, named by the environment variable OPC_SERVER_FOLDER (default
' <temp>/opcservers), one file <ProgID>.items per running server, one dotted item ID a line
' (Ctrl.Loop.PV). Only the members that 004 calls are here.
Imports System.IO
Imports System.Windows.Forms

Namespace OPC

    ''' <summary>
    ''' Lists the OPC servers registered on this machine. There is no network here, so another
    ''' machine's list can't be read.
    ''' </summary>
    Public Class OpcServerBrowser
        Private msMachine As String

        Public Sub New()
            msMachine = ""
        End Sub

        Public Sub New(ByVal Machine As String)
            msMachine = Machine
        End Sub

        ''' <summary>
        ''' The ProgIDs of the registration files present; an empty array when there are none.
        ''' </summary>
        Public Sub GetServerList(ByRef Servers As String())
            If Not ServerFolder.IsLocal(msMachine) Then Throw New IOException("Machine " & msMachine & " can't be reached.")
            Servers = ServerFolder.ServerList()
        End Sub
    End Class

    Public Class HRESULTS
        Public Const S_OK As Integer = 0
        Public Const E_FAIL As Integer = &H80004005
        ''' <summary>CO_E_CLASSSTRING: no server is registered under that ProgID.</summary>
        Public Const CO_E_CLASSSTRING As Integer = &H800401F3
        ''' <summary>RPC_S_SERVER_UNAVAILABLE: the machine can't be reached.</summary>
        Public Const RPC_S_SERVER_UNAVAILABLE As Integer = &H800706BA

        Public Shared Function Failed(ByVal hr As Integer) As Boolean
            Return hr < 0
        End Function
    End Class

    ''' <summary>
    ''' The registration folder.
    ''' </summary>
    Friend Module ServerFolder
        Friend Const Extension As String = ".items"

        Friend Function Folder() As String
            Dim sFolder As String = Environment.GetEnvironmentVariable("OPC_SERVER_FOLDER")
            If String.IsNullOrEmpty(sFolder) Then sFolder = Path.Combine(Path.GetTempPath(), "opcservers")
            Return sFolder
        End Function

        Friend Function IsLocal(ByVal Machine As String) As Boolean
            Return String.IsNullOrEmpty(Machine) OrElse String.Compare(Machine, "localhost", True) = 0 _
                OrElse String.Compare(Machine, Environment.MachineName, True) = 0
        End Function

        Friend Function ServerList() As String()
            If Not Directory.Exists(Folder()) Then Return New String() {}
            Dim sFiles As String() = Directory.GetFiles(Folder(), "*" & Extension)
            For i As Integer = 0 To sFiles.Length - 1
                sFiles(i) = Path.GetFileNameWithoutExtension(sFiles(i))
            Next
            Return sFiles
        End Function

        Friend Function ItemFile(ByVal ProgID As String) As String
            Return Path.Combine(Folder(), ProgID & Extension)
        End Function
    End Module

End Namespace

Namespace OPC.Common

    Public Class ComApi
        ''' <summary>
        ''' The other computers of the network: none, as there is no network here.
        ''' </summary>
        Public Shared Function EnumComputers() As String()
            Return New String() {}
        End Function
    End Class

End Namespace

Namespace OPCDA

    Public Class SERVERSTATUS
    End Class

End Namespace

Namespace OPCDA.NET

    ''' <summary>
    ''' A connection to one registered server.
    ''' </summary>
    Public Class OpcServer
        Friend msProgID As String

        Public Function Connect(ByVal ProgID As String) As Integer
            msProgID = Nothing
            If String.IsNullOrEmpty(ProgID) OrElse Not File.Exists(OPC.ServerFolder.ItemFile(ProgID)) Then Return OPC.HRESULTS.CO_E_CLASSSTRING
            msProgID = ProgID
            Return OPC.HRESULTS.S_OK
        End Function

        Public Function Connect(ByVal Machine As String, ByVal ProgID As String) As Integer
            If Not OPC.ServerFolder.IsLocal(Machine) Then Return OPC.HRESULTS.RPC_S_SERVER_UNAVAILABLE
            Return Connect(ProgID)
        End Function

        Public Sub Disconnect()
            msProgID = Nothing
        End Sub

        ''' <summary>
        ''' Fails when not connected or when the server has closed (its registration is gone).
        ''' </summary>
        Public Function GetStatus(ByRef Status As OPCDA.SERVERSTATUS) As Integer
            If msProgID Is Nothing OrElse Not File.Exists(OPC.ServerFolder.ItemFile(msProgID)) Then Return OPC.HRESULTS.E_FAIL
            Status = New OPCDA.SERVERSTATUS
            Return OPC.HRESULTS.S_OK
        End Function

        ''' <summary>
        ''' The item IDs the server serves now, in the order it registered them.
        ''' </summary>
        Friend Function ItemIDs() As String()
            Return File.ReadAllLines(OPC.ServerFolder.ItemFile(msProgID), System.Text.Encoding.UTF8)
        End Function
    End Class

    ''' <summary>
    ''' The item tree of a connected server: one node a dotted level, each node named by its item
    ''' ID (Ctrl, Ctrl.Loop, Ctrl.Loop.PV).
    ''' </summary>
    Public Class BrowseTree
        Private Const ImageCount As Integer = 29
        Private moServer As OpcServer
        Private moRoot As TreeNode()
        Private moImages As ImageList

        Public Sub New(ByVal Server As OpcServer)
            moServer = Server
            moImages = New ImageList
            For i As Integer = 1 To ImageCount
                moImages.Images.Add(New System.Drawing.Bitmap(16, 16))
            Next
        End Sub

        ''' <summary>
        ''' Builds fresh nodes from the server's item IDs into Root.
        ''' </summary>
        Public Function CreateTree() As Integer
            Dim oTop As New TreeNode
            Dim oNode As TreeNode
            Dim sPath As String
            Try
                For Each sItem As String In moServer.ItemIDs()
                    If sItem.Trim() = "" Then Continue For
                    oNode = oTop
                    sPath = ""
                    For Each sPart As String In sItem.Trim().Split("."c)
                        sPath = If(sPath = "", sPart, sPath & "." & sPart)
                        If Not oNode.Nodes.ContainsKey(sPath) Then oNode.Nodes.Add(sPath, sPart)
                        oNode = oNode.Nodes(sPath)
                    Next
                Next
            Catch ex As Exception
                Return OPC.HRESULTS.E_FAIL
            End Try
            Dim oRoot(oTop.Nodes.Count - 1) As TreeNode
            oTop.Nodes.CopyTo(oRoot, 0)
            oTop.Nodes.Clear()
            moRoot = oRoot
            Return OPC.HRESULTS.S_OK
        End Function

        Public ReadOnly Property Root() As TreeNode()
            Get
                Return moRoot
            End Get
        End Property

        Public ReadOnly Property ImageList() As ImageList
            Get
                Return moImages
            End Get
        End Property

        ''' <summary>
        ''' The item ID of a node of this tree.
        ''' </summary>
        Public Function ItemName(ByVal Node As TreeNode) As String
            Return Node.Name
        End Function
    End Class

End Namespace
