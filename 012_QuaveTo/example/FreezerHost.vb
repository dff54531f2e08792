''' <summary>
''' Example host of the freezer OPC server driver: does what an OPC server host does with it.
''' Starts the driver on the FreezerOPC.xml beside this program, prints each tag as it changes and
''' hands each typed "tag value" line to WriteNewItem; an empty line or end of input closes.
''' </summary>
Module FreezerHost

    Private WithEvents Server As QuaveTo.ULTFreezer
    Private ReadOnly TagHandles As New Dictionary(Of String, Integer)

    Sub Main()
        Server = New QuaveTo.ULTFreezer
        Console.WriteLine("Start: " & Server.Start().ToString)
        Console.WriteLine("Type a tag and a value to write it, such as: Freezer 1.Temp.SP -75")
        Do
            Dim line As String = Console.ReadLine()
            If String.IsNullOrEmpty(line) Then Exit Do
            Dim cut As Integer = line.LastIndexOf(" "c)
            Dim handle As Integer
            Dim known As Boolean
            SyncLock TagHandles
                known = cut > 0 AndAlso TagHandles.TryGetValue(line.Substring(0, cut), handle)
            End SyncLock
            If known Then
                Console.WriteLine("WriteNewItem: " & Server.WriteNewItem(handle, line.Substring(cut + 1)).ToString)
            Else
                Console.WriteLine("No such tag.")
            End If
        Loop
        Server.Close()
    End Sub

    Private Sub Server_ItemChanged(ByVal handle As Integer, ByVal name As String, ByVal value As Object, _
                                   ByVal quality As Integer, ByVal time As DateTime) Handles Server.ItemChanged
        SyncLock TagHandles
            TagHandles(name) = handle
        End SyncLock
        Console.WriteLine("{0:HH:mm:ss} {1} = {2} (quality {3})", time, name, value, quality)
    End Sub
End Module
