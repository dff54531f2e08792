' Stand-in for the OPC server toolkit on which 012's driver stands (GenericServer, ItemDef,
' OPCQuality, OPCAccess), which can't be had. Only the members that the driver calls, plus the
' ItemChanged event through which a host sees the published values change. The published item
' IDs are registered as <ProgID>.items in the folder named by OPC_SERVER_FOLDER (default
' <temp>/opcservers), where 004's OPC client stand-in finds servers; the file is deleted when the
' server's process ends. The ProgID is the driver class's ProgId attribute, else its full name.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace NSSTSOPCServer

    Public Class GenericServer

        ''' <summary>A published item: its ID, value and quality.</summary>
        Private Class Item
            Public Name As String
            Public Value As Object
            Public Quality As Integer
        End Class

        Private ReadOnly mItems As New SortedDictionary(Of Integer, Item)
        Private mRegistration As String

        ''' <summary>Raised when an item is published and when its value or quality changes.</summary>
        Public Event ItemChanged(ByVal handle As Integer, ByVal name As String, ByVal value As Object, ByVal quality As Integer, ByVal time As DateTime)

        ''' <summary>Publishes an item under its dotted ID and registers the server's item IDs.</summary>
        Public Sub AddItem(ByVal handle As Integer, ByVal name As String, ByVal access As NSOPCItemsAndGroups.OPCAccess, _
                           ByVal value As Object, ByVal quality As Integer, ByVal time As DateTime, ByVal rate As Integer)
            SyncLock mItems
                mItems(handle) = New Item With {.Name = name, .Value = value, .Quality = quality}
                Register()
            End SyncLock
            RaiseEvent ItemChanged(handle, name, value, quality, time)
        End Sub

        ''' <summary>Updates a published item's value, quality and time.</summary>
        Public Sub SetItemValue(ByVal handle As Integer, ByVal value As Object, ByVal quality As Integer, ByVal time As DateTime)
            Dim published As Item = Nothing
            SyncLock mItems
                If Not mItems.TryGetValue(handle, published) Then Return
                If Object.Equals(published.Value, value) AndAlso published.Quality = quality Then Return
                published.Value = value
                published.Quality = quality
            End SyncLock
            RaiseEvent ItemChanged(handle, published.Name, value, quality, time)
        End Sub

        Private Sub Register()
            If mRegistration Is Nothing Then
                Dim folder As String = Environment.GetEnvironmentVariable("OPC_SERVER_FOLDER")
                If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "opcservers")
                Directory.CreateDirectory(folder)
                Dim progId As ProgIdAttribute = Attribute.GetCustomAttribute(Me.GetType(), GetType(ProgIdAttribute))
                mRegistration = Path.Combine(folder, If(progId Is Nothing, Me.GetType().FullName, progId.Value) & ".items")
                AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() File.Delete(mRegistration)
            End If
            File.WriteAllLines(mRegistration, mItems.Values.Select(Function(published) published.Name), New Text.UTF8Encoding(False))
        End Sub
    End Class

    Namespace NSOPCItemsAndGroups

        ''' <summary>OPC DA quality: GOOD 192, BAD 0.</summary>
        Public Enum OPCQuality
            BAD = 0
            GOOD = 192
        End Enum

        ''' <summary>Item access: 1 read, 3 read and write.</summary>
        Public Enum OPCAccess
            READWRITEABLE = 3
        End Enum

        ''' <summary>A driver's own record of an item: its name and last value.</summary>
        Public Class ItemDef
            Public Name As String
            Public Value As Object

            Public Sub New(ByVal name As String, ByVal value As Object)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class
    End Namespace
End Namespace
