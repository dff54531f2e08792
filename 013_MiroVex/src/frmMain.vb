''' <summary>
''' The main window: the devices of the configuration files in a list with ColIndex's columns, and
''' buttons for what the dialogs offer: add a device (wizard), rename or edit the selected one
''' (wizard at the name page), search a port for configured freezers, and save the files.
''' </summary>
Public Class frmMain

    Private dList As New List(Of OpcDevice)
    ''' <summary>
    ''' The kinds of device (the wizard's mType) that each have a file of their own beside
    ''' FreezerOPC.xml, the file of the freezers that 012's driver reads; ClassXml's Mode is the kind.
    ''' </summary>
    Private ReadOnly mKinds() As String = {"", "Shaker", "CO2Incubator", "UnivCtrlrTCP"}

    Private Function KindXml(ByVal Kind As String) As ClassXml
        Return New ClassXml With {.FileName = IO.Path.Combine(My.Application.Info.DirectoryPath, If(Kind = "", "Freezer", Kind) & "OPC.xml"), .Mode = Kind}
    End Function

    ''' <summary>
    ''' Freezers, and any device of a kind without a file of its own, go to FreezerOPC.xml.
    ''' </summary>
    Private Function KindOf(ByVal oDev As OpcDevice) As String
        Return If(Array.IndexOf(mKinds, oDev.mType) > 0, oDev.mType, "")
    End Function

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        For Each sKind As String In mKinds
            Dim iFirst As Integer = dList.Count
            KindXml(sKind).ReadQuavovexXml(dList)
            ' Each device read back has its file's Mode, its kind, as mProtocol.
            For i As Integer = iFirst To dList.Count - 1
                dList(i).mType = dList(i).mProtocol
            Next
        Next
        FillDeviceList()
    End Sub

    ''' <summary>
    ''' One row a device, its index in dList as the row's Tag. The port lists follow: a serial
    ''' device that is no shaker, incubator or universal controller is a freezer.
    ''' </summary>
    Private Sub FillDeviceList()
        lvDevices.Items.Clear()
        ULTFreezerPorts.Clear()
        UCPorts.Clear()
        For i As Integer = 0 To dList.Count - 1
            Dim oDev As OpcDevice = dList(i)
            Dim sDev As structDevice
            sDev.Name = oDev.mName
            sDev.Port = If(oDev.mPort <> "", oDev.mPort, oDev.mIPAddr)
            sDev.Protocol = If(oDev.mType <> "", oDev.mType, oDev.mProtocol)
            sDev.ID = oDev.mID
            sDev.Status = ""
            Dim sCols(ColIndex.Status) As String
            sCols(ColIndex.Name) = sDev.Name
            sCols(ColIndex.Port) = sDev.Port
            sCols(ColIndex.Protocol) = sDev.Protocol
            sCols(ColIndex.ID) = sDev.ID
            sCols(ColIndex.Status) = sDev.Status
            lvDevices.Items.Add(New ListViewItem(sCols) With {.Tag = i})
            If oDev.mPort <> "" Then
                If oDev.mType.StartsWith("UnivCtrlr") Then
                    If Not UCPorts.Contains(oDev.mPort) Then UCPorts.Add(oDev.mPort)
                ElseIf UCase(oDev.mType) <> "SHAKER" And UCase(oDev.mType) <> "CO2INCUBATOR" Then
                    If Not ULTFreezerPorts.Contains(oDev.mPort) Then ULTFreezerPorts.Add(oDev.mPort)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows a dialog over this window. Under Mono a message box inside the dialog leaves this
    ''' window disabled when the dialog ends.
    ''' </summary>
    Private Sub ShowOver(ByVal frm As Form)
        frm.ShowDialog(Me)
        Me.Enabled = True
    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        Dim frm As New frmWizard
        frm.DeviceList1 = dList
        frm.EditStep = 1
        ShowOver(frm)
        ' The wizard offers the search when it finds no unconfigured freezer.
        Dim bSearch As Boolean = frm.Search
        frm.Dispose()
        FillDeviceList()
        If bSearch Then cmdSearch.PerformClick()
    End Sub

    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        If lvDevices.SelectedItems.Count = 0 Then Exit Sub
        Dim i As Integer = CInt(lvDevices.SelectedItems(0).Tag)
        Dim frm As New frmWizard
        frm.DeviceList1 = dList
        frm.SelectedDevice = i
        frm.Device = dList(i)
        Select Case UCase(dList(i).mType)
            Case "SHAKER"
                frm.DevType = "EXCELLA"
            Case "CO2INCUBATOR"
                frm.DevType = "ZALRANO"
            Case Else
                frm.DevType = dList(i).mType
        End Select
        frm.EditStep = 4
        ShowOver(frm)
        frm.Dispose()
        FillDeviceList()
    End Sub

    Private Sub cmdSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSearch.Click
        Dim frm As New frmSearch
        frm.DeviceList = dList
        frm.ComObject = New SybetraComm.U360
        ' Freezers are added with echo on, as the wizard does.
        frm.Echo = True
        ShowOver(frm)
        frm.Dispose()
        FillDeviceList()
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        For Each sKind As String In mKinds
            KindXml(sKind).WriteQuavovexXmlFile(dList.FindAll(Function(d) KindOf(d) = sKind))
        Next
        FillDeviceList()
    End Sub

End Class
