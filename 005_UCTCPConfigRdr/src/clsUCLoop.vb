'
' *****************************************************************************
Public Class clsUCLoop
    Private msLpName As String = ""
    ''' <summary>
    ''' Items keyed by their exact name string, compared with case; clsCfgRdr looks items up by the
    ''' NAME attribute value.
    ''' </summary>
    Private moOPCItems As Dictionary(Of String, clsUCOPCItem)
    '
    ' *****************************************************************************
    Public Sub New(ByVal LpName As String)
        msLpName = LpName
        moOPCItems = New Dictionary(Of String, clsUCOPCItem)
    End Sub
    '
    ' *****************************************************************************
    Public ReadOnly Property UCItems() As Dictionary(Of String, clsUCOPCItem)
        Get
            Return moOPCItems
        End Get
    End Property
    '
    ' *****************************************************************************
    Public Sub AddUCItem(ByVal Name As String)
        Dim oItem As clsUCOPCItem
        ' A duplicate name keeps the first item with its settings, so a second OPCItem of the same
        ' name in the file updates that same item.
        If Not moOPCItems.ContainsKey(Name) Then
            oItem = New clsUCOPCItem(Name)
            moOPCItems.Add(Name, oItem)
        End If
    End Sub
    '
    ' *****************************************************************************
    Public Sub RemoveUCItem(ByVal Name As String)
        ' Removing a name that is not present does nothing.
        If moOPCItems.ContainsKey(Name) Then
            moOPCItems.Remove(Name)
        End If
    End Sub
    '
    ' *****************************************************************************
    Public Function GetUCItem(ByVal Name As String) As clsUCOPCItem
        If moOPCItems.ContainsKey(Name) Then
            Return moOPCItems(Name)
        Else
            ' Nothing tells the caller no item has that name; clsCfgRdr relies on this to drop
            ' attributes for items it could not add.
            Return Nothing
        End If
    End Function
    '
    ' *****************************************************************************
    Public ReadOnly Property LoopName() As String
        Get
            Return msLpName
        End Get
    End Property
End Class
