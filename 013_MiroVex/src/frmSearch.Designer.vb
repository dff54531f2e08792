<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSearch
    Inherits MiroVex.FaderForm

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
        Me.cmdSearch = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.CheckEcho = New System.Windows.Forms.CheckBox()
        Me.lblto = New System.Windows.Forms.Label()
        Me.txtRngHigh = New System.Windows.Forms.TextBox()
        Me.txtRngLow = New System.Windows.Forms.TextBox()
        Me.lblIDRange = New System.Windows.Forms.Label()
        Me.cmbPorts = New System.Windows.Forms.ComboBox()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.lblFound = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblPleaseWait = New System.Windows.Forms.Label()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdSearch
        '
        Me.cmdSearch.Location = New System.Drawing.Point(284, 234)
        Me.cmdSearch.Name = "cmdSearch"
        Me.cmdSearch.Size = New System.Drawing.Size(75, 23)
        Me.cmdSearch.TabIndex = 1
        Me.cmdSearch.Text = "Search"
        Me.cmdSearch.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(366, 234)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 2
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(7, -1)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(440, 235)
        Me.TabControl1.TabIndex = 19
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.CheckEcho)
        Me.TabPage1.Controls.Add(Me.lblto)
        Me.TabPage1.Controls.Add(Me.txtRngHigh)
        Me.TabPage1.Controls.Add(Me.txtRngLow)
        Me.TabPage1.Controls.Add(Me.lblIDRange)
        Me.TabPage1.Controls.Add(Me.cmbPorts)
        Me.TabPage1.Controls.Add(Me.lblSearch)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(432, 209)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "EditSearch"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'CheckEcho
        '
        Me.CheckEcho.AutoSize = True
        Me.CheckEcho.Checked = True
        Me.CheckEcho.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckEcho.Location = New System.Drawing.Point(20, 146)
        Me.CheckEcho.Name = "CheckEcho"
        Me.CheckEcho.Size = New System.Drawing.Size(66, 17)
        Me.CheckEcho.TabIndex = 21
        Me.CheckEcho.Text = "Echo on"
        Me.CheckEcho.UseVisualStyleBackColor = True
        Me.CheckEcho.Visible = False
        '
        'lblto
        '
        Me.lblto.AutoSize = True
        Me.lblto.Location = New System.Drawing.Point(337, 114)
        Me.lblto.Name = "lblto"
        Me.lblto.Size = New System.Drawing.Size(16, 13)
        Me.lblto.TabIndex = 20
        Me.lblto.Text = "to"
        '
        'txtRngHigh
        '
        Me.txtRngHigh.Location = New System.Drawing.Point(359, 112)
        Me.txtRngHigh.Name = "txtRngHigh"
        Me.txtRngHigh.Size = New System.Drawing.Size(41, 20)
        Me.txtRngHigh.TabIndex = 19
        '
        'txtRngLow
        '
        Me.txtRngLow.Location = New System.Drawing.Point(292, 112)
        Me.txtRngLow.Name = "txtRngLow"
        Me.txtRngLow.Size = New System.Drawing.Size(39, 20)
        Me.txtRngLow.TabIndex = 18
        '
        'lblIDRange
        '
        Me.lblIDRange.AutoSize = True
        Me.lblIDRange.Location = New System.Drawing.Point(279, 87)
        Me.lblIDRange.Name = "lblIDRange"
        Me.lblIDRange.Size = New System.Drawing.Size(86, 13)
        Me.lblIDRange.TabIndex = 17
        Me.lblIDRange.Text = "with ID in Range"
        '
        'cmbPorts
        '
        Me.cmbPorts.FormattingEnabled = True
        Me.cmbPorts.Location = New System.Drawing.Point(20, 108)
        Me.cmbPorts.Name = "cmbPorts"
        Me.cmbPorts.Size = New System.Drawing.Size(90, 21)
        Me.cmbPorts.Sorted = True
        Me.cmbPorts.TabIndex = 9
        '
        'lblSearch
        '
        Me.lblSearch.AutoSize = True
        Me.lblSearch.Location = New System.Drawing.Point(19, 87)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(41, 13)
        Me.lblSearch.TabIndex = 8
        Me.lblSearch.Text = "Search"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(9, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(346, 57)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "resource searchWelcome"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.lblFound)
        Me.TabPage2.Controls.Add(Me.ProgressBar1)
        Me.TabPage2.Controls.Add(Me.lblStatus)
        Me.TabPage2.Controls.Add(Me.lblPleaseWait)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(432, 209)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Search"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'lblFound
        '
        Me.lblFound.AutoSize = True
        Me.lblFound.Location = New System.Drawing.Point(21, 89)
        Me.lblFound.Name = "lblFound"
        Me.lblFound.Size = New System.Drawing.Size(43, 13)
        Me.lblFound.TabIndex = 22
        Me.lblFound.Text = "Found: "
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(42, 58)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(368, 15)
        Me.ProgressBar1.Step = 1
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 21
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(119, 31)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(73, 13)
        Me.lblStatus.TabIndex = 20
        Me.lblStatus.Text = "Searching for "
        '
        'lblPleaseWait
        '
        Me.lblPleaseWait.AutoSize = True
        Me.lblPleaseWait.Location = New System.Drawing.Point(18, 31)
        Me.lblPleaseWait.Name = "lblPleaseWait"
        Me.lblPleaseWait.Size = New System.Drawing.Size(73, 13)
        Me.lblPleaseWait.TabIndex = 19
        Me.lblPleaseWait.Text = "Please wait ..."
        '
        'frmSearch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(452, 269)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdSearch)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSearch"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Controller Search Wizard"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdSearch As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents CheckEcho As System.Windows.Forms.CheckBox
    Friend WithEvents lblto As System.Windows.Forms.Label
    Friend WithEvents txtRngHigh As System.Windows.Forms.TextBox
    Friend WithEvents txtRngLow As System.Windows.Forms.TextBox
    Friend WithEvents lblIDRange As System.Windows.Forms.Label
    Friend WithEvents cmbPorts As System.Windows.Forms.ComboBox
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents lblFound As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblPleaseWait As System.Windows.Forms.Label
End Class
