''' <summary>
''' Shown by the search for each configured freezer it finds: keeps the freezer's address or gives
''' it another that no device on the same port holds. Cancel leaves the freezer out.
''' </summary>
Public Class dlgChgFrzAddr

    ''' <summary>
    ''' The list that OK scans for a clash; set it through DeviceList before the user can press OK
    ''' with a changed address.
    ''' </summary>
    Private dList As List(Of OpcDevice)
    Private mPort As String = ""
    ''' <summary>
    ''' Holds the found address until OK, then the chosen one.
    ''' </summary>
    Private mAddress As Integer
    ''' <summary>
    ''' Stays False when OK keeps the found address or when Cancel closes the dialog.
    ''' </summary>
    Private mAddressChange As Boolean = False

    Private Sub dlgChgFrzAddr_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblFound.Text = "A freezer answers on " & mPort & " at address " & mAddress.ToString & "."
        numAddress.Value = mAddress
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim iNew As Integer = CInt(numAddress.Value)
        ' Only a changed address is checked: found 5, chosen 5 closes at once.
        If iNew <> mAddress Then
            For Each oDev As OpcDevice In dList
                ' Devices named "none" are not counted, as in GetControllerByName; only devices on
                ' the same port can clash.
                If oDev.mDevName <> "none" And oDev.mPort = mPort And oDev.mID = iNew Then
                    MsgBox("Address " & iNew.ToString & " is already used on " & mPort & ".", MsgBoxStyle.Exclamation)
                    ' The dialog stays open with mAddress unchanged, so another address can be
                    ' picked.
                    Exit Sub
                End If
            Next
            mAddressChange = True
            mAddress = iNew
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public Property DeviceList() As List(Of OpcDevice)
        Get
            Return dList
        End Get
        Set(ByVal value As List(Of OpcDevice))
            dList = value
        End Set
    End Property

    Public Property Port() As String
        Get
            Return mPort
        End Get
        Set(ByVal value As String)
            mPort = value
        End Set
    End Property

    Public Property FreezerAddress() As Integer
        Get
            Return mAddress
        End Get
        Set(ByVal value As Integer)
            mAddress = value
        End Set
    End Property

    ''' <summary>
    ''' True only after OK with a different address that was free on the port.
    ''' </summary>
    Public ReadOnly Property AddressChange() As Boolean
        Get
            Return mAddressChange
        End Get
    End Property

End Class
