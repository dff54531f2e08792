<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgChgFrzAddr
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.lblFound = New System.Windows.Forms.Label()
        Me.lblAddress = New System.Windows.Forms.Label()
        Me.numAddress = New System.Windows.Forms.NumericUpDown()
        CType(Me.numAddress, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(148, 96)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(221, 96)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'lblFound
        '
        Me.lblFound.Location = New System.Drawing.Point(12, 12)
        Me.lblFound.Name = "lblFound"
        Me.lblFound.Size = New System.Drawing.Size(276, 36)
        Me.lblFound.TabIndex = 2
        Me.lblFound.Text = "A freezer answers at address"
        '
        'lblAddress
        '
        Me.lblAddress.Location = New System.Drawing.Point(12, 60)
        Me.lblAddress.Name = "lblAddress"
        Me.lblAddress.Size = New System.Drawing.Size(130, 20)
        Me.lblAddress.TabIndex = 3
        Me.lblAddress.Text = "Address to use (1-127):"
        '
        'numAddress
        '
        Me.numAddress.Location = New System.Drawing.Point(148, 58)
        Me.numAddress.Maximum = New Decimal(New Integer() {127, 0, 0, 0})
        Me.numAddress.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numAddress.Name = "numAddress"
        Me.numAddress.Size = New System.Drawing.Size(67, 20)
        Me.numAddress.TabIndex = 4
        Me.numAddress.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'dlgChgFrzAddr
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(300, 131)
        Me.Controls.Add(Me.numAddress)
        Me.Controls.Add(Me.lblAddress)
        Me.Controls.Add(Me.lblFound)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dlgChgFrzAddr"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Freezer Address"
        CType(Me.numAddress, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents lblFound As System.Windows.Forms.Label
    Friend WithEvents lblAddress As System.Windows.Forms.Label
    Friend WithEvents numAddress As System.Windows.Forms.NumericUpDown

End Class
