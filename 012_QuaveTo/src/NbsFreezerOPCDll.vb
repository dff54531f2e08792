' Declares plain data holders for the server's devices, their loops, queued writes and tag refresh
' requests, plus a module that prepares logging. The classes have only public fields and no
' behaviour, so other code fills and reads them directly. CreateLogDir sets the shared Logger and
' must run before anything logs through it.
Imports NSSTSOPCServer.NSOPCItemsAndGroups

Public Class DEVICEHANDLE
    Public DeviceIndex As Integer
    Public ID As Integer
    Public LoopName As String
    Public LoopIndex As Integer
    Public Devloop As Integer
    Public Field As Integer
    Public Refresh As Boolean
    Public channel As Integer
End Class
Public Class LOOPDEF
    Public ID As Integer
    Public name As String
    Public LoopType As Integer
    Public Status As Integer
    ''' <summary>
    ''' VB array bounds are inclusive, so TagUpdate holds six elements, indexed 0 to 5.
    ''' </summary>
    Public TagUpdate(5) As Integer
    Public RWOption As OPCAccess
    Public Index As Integer
    Public Tag As Integer
    Public ScanTime As Integer
    Public SubItems As Integer
    Public ContinuesScan As Boolean 'false for scan complete
    Public UnitFlag As Boolean
    Public Units As String
    Public UnitIndex As Integer
    Public ReadOnce As Boolean 'used to read once in queued loops
    Public LoopRead As Boolean ' flag used for non-queued loops to keep track of reads
End Class
Public Class DEVICEDEF
    Public channel As Integer
    Public name As String
    Public ID As Integer
    Public numloops As Integer
    Public portname As String
    Public baudrate As String
    Public active As Boolean
    Public echo As Boolean
    Public comfail As Integer
    ''' <summary>
    ''' These UPDATE fields are not created here and stay Nothing until code assigns them.
    ''' </summary>
    Public temperature As UPDATE
    Public agitation As UPDATE
    Public motor As UPDATE
    Public loopsperdevice As Integer
    ''' <summary>
    ''' Starts as an empty list so callers can add loops without a null check.
    ''' </summary>
    Public loops As List(Of LOOPDEF) = New List(Of LOOPDEF)
    Public TempSensErrTry As Integer
    Public LocalRemote As Integer
End Class

Public Class UPDATE
    Public value As String
    Public update As Boolean
End Class

Public Class WRITEDATA
    Public newval As Boolean
    Public index As Integer
    Public value As String
    Public ID As String
    Public Quality As OPCQuality
    Public channel As Integer
    Public tries As Integer
End Class

Public Class RefreshTagItem
    Public Channel As Integer
    Public Device As Integer
    Public LoopNum As Integer
    Public Tag As Integer
End Class

Friend Module NBSFreezerOpcModule
    ''' <summary>
    ''' Stays Nothing until CreateLogDir runs.
    ''' </summary>
    Public Logger As NbsEventLogger.NBSEventLogger
    Public Sub CreateLogDir()
        ' Builds a folder path under the user's Documents folder, for example
        ' Documents\NbsFreezerOPC.
        Dim directoryPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\NbsFreezerOPC"
        If Not IO.Directory.Exists(directoryPath) Then
            IO.Directory.CreateDirectory(directoryPath)
        End If
        ' Each call replaces Logger with a new instance that writes to NbsFreezer.log inside that
        ' folder.
        Logger = New NbsEventLogger.NBSEventLogger(directoryPath & "\NbsFreezer.log", "Nbs Freezer Opc ")
    End Sub
End Module
