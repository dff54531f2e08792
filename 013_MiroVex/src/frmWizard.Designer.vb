<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWizard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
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
    Friend WithEvents cmdFinish As System.Windows.Forms.Button
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents cmdBack As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents HelpProvider1 As System.Windows.Forms.HelpProvider
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkEcho As System.Windows.Forms.CheckBox
    Friend WithEvents cmbPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtID As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtCtrlName As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents Units As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Index As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LoopName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LoopUnits As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LoopIndex As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TabPage0 As System.Windows.Forms.TabPage
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents optDalnoVan As System.Windows.Forms.RadioButton
    Friend WithEvents optFreezer As System.Windows.Forms.RadioButton
    Friend WithEvents optExcella As System.Windows.Forms.RadioButton
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents optUC As System.Windows.Forms.RadioButton
    Friend WithEvents optUCSearch As System.Windows.Forms.RadioButton
    Friend WithEvents optUCFind As System.Windows.Forms.RadioButton
    Friend WithEvents lblSrchStatus As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents optTCP As System.Windows.Forms.RadioButton
    Friend WithEvents txtIPAddr As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWizard))
        Me.cmdFinish = New System.Windows.Forms.Button
        Me.cmdNext = New System.Windows.Forms.Button
        Me.cmdBack = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage0 = New System.Windows.Forms.TabPage
        Me.optTCP = New System.Windows.Forms.RadioButton
        Me.optUC = New System.Windows.Forms.RadioButton
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.optDalnoVan = New System.Windows.Forms.RadioButton
        Me.optFreezer = New System.Windows.Forms.RadioButton
        Me.optExcella = New System.Windows.Forms.RadioButton
        Me.Label8 = New System.Windows.Forms.Label
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Label11 = New System.Windows.Forms.Label
        Me.chkEcho = New System.Windows.Forms.CheckBox
        Me.cmbPort = New System.Windows.Forms.ComboBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.lblSrchStatus = New System.Windows.Forms.Label
        Me.optUCSearch = New System.Windows.Forms.RadioButton
        Me.optUCFind = New System.Windows.Forms.RadioButton
        Me.txtID = New System.Windows.Forms.TextBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.txtAddress = New System.Windows.Forms.TextBox
        Me.txtCtrlName = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.DataGridView1 = New System.Windows.Forms.DataGridView
        Me.LoopName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.LoopUnits = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.LoopIndex = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Label1 = New System.Windows.Forms.Label
        Me.TabPage5 = New System.Windows.Forms.TabPage
        Me.txtIPAddr = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Units = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Index = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.TabPage0.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage5.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdFinish
        '
        Me.cmdFinish.Location = New System.Drawing.Point(374, 250)
        Me.cmdFinish.Name = "cmdFinish"
        Me.cmdFinish.Size = New System.Drawing.Size(75, 23)
        Me.cmdFinish.TabIndex = 0
        Me.cmdFinish.Text = "Finish"
        '
        'cmdNext
        '
        Me.cmdNext.Location = New System.Drawing.Point(292, 250)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(75, 23)
        Me.cmdNext.TabIndex = 1
        Me.cmdNext.Text = "Next >"
        '
        'cmdBack
        '
        Me.cmdBack.Location = New System.Drawing.Point(210, 250)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(75, 23)
        Me.cmdBack.TabIndex = 2
        Me.cmdBack.Text = "< Back"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(14, 250)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Cancel"
        '
        'HelpProvider1
        '
        Me.HelpProvider1.HelpNamespace = "G:\VS2005 Apps\updateNBSOPCSrvCfg\_tmphhp\OPCWizard.chm"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage0)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Location = New System.Drawing.Point(3, -1)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(459, 252)
        Me.TabControl1.TabIndex = 7
        '
        'TabPage0
        '
        Me.TabPage0.BackColor = System.Drawing.Color.White
        Me.TabPage0.Controls.Add(Me.optTCP)
        Me.TabPage0.Controls.Add(Me.optUC)
        Me.TabPage0.Controls.Add(Me.PictureBox1)
        Me.TabPage0.Controls.Add(Me.optDalnoVan)
        Me.TabPage0.Controls.Add(Me.optFreezer)
        Me.TabPage0.Controls.Add(Me.optExcella)
        Me.TabPage0.Controls.Add(Me.Label8)
        Me.TabPage0.Location = New System.Drawing.Point(4, 22)
        Me.TabPage0.Name = "TabPage0"
        Me.TabPage0.Size = New System.Drawing.Size(451, 226)
        Me.TabPage0.TabIndex = 4
        Me.TabPage0.Text = "Step1"
        '
        'optTCP
        '
        Me.optTCP.AutoSize = True
        Me.optTCP.Location = New System.Drawing.Point(257, 185)
        Me.optTCP.Name = "optTCP"
        Me.optTCP.Size = New System.Drawing.Size(84, 17)
        Me.optTCP.TabIndex = 6
        Me.optTCP.Text = "SFI Ethernet"
        Me.optTCP.UseVisualStyleBackColor = True
        '
        'optUC
        '
        Me.optUC.AutoSize = True
        Me.optUC.Location = New System.Drawing.Point(67, 196)
        Me.optUC.Name = "optUC"
        Me.optUC.Size = New System.Drawing.Size(152, 17)
        Me.optUC.TabIndex = 5
        Me.optUC.Text = "RS485 Universal Controller"
        Me.optUC.UseVisualStyleBackColor = True
        Me.optUC.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.White
        Me.PictureBox1.ErrorImage = CType(resources.GetObject("PictureBox1.ErrorImage"), System.Drawing.Image)
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(25, 110)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(194, 37)
        Me.PictureBox1.TabIndex = 4
        Me.PictureBox1.TabStop = False
        '
        'optDalnoVan
        '
        Me.optDalnoVan.AutoSize = True
        Me.optDalnoVan.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optDalnoVan.Location = New System.Drawing.Point(257, 156)
        Me.optDalnoVan.Name = "optDalnoVan"
        Me.optDalnoVan.Size = New System.Drawing.Size(103, 19)
        Me.optDalnoVan.TabIndex = 3
        Me.optDalnoVan.Text = "CO2 Incubator"
        Me.optDalnoVan.UseVisualStyleBackColor = True
        '
        'optFreezer
        '
        Me.optFreezer.AutoSize = True
        Me.optFreezer.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optFreezer.Location = New System.Drawing.Point(257, 128)
        Me.optFreezer.Name = "optFreezer"
        Me.optFreezer.Size = New System.Drawing.Size(93, 19)
        Me.optFreezer.TabIndex = 2
        Me.optFreezer.Text = "ULT Freezer"
        Me.optFreezer.UseVisualStyleBackColor = True
        '
        'optExcella
        '
        Me.optExcella.AutoSize = True
        Me.optExcella.Checked = True
        Me.optExcella.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optExcella.Location = New System.Drawing.Point(257, 100)
        Me.optExcella.Name = "optExcella"
        Me.optExcella.Size = New System.Drawing.Size(64, 19)
        Me.optExcella.TabIndex = 1
        Me.optExcella.TabStop = True
        Me.optExcella.Text = "Shaker"
        Me.optExcella.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(6, 12)
        Me.Label8.MaximumSize = New System.Drawing.Size(360, 100)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(359, 80)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = resources.GetString("Label8.Text")
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.White
        Me.TabPage1.Controls.Add(Me.Label11)
        Me.TabPage1.Controls.Add(Me.chkEcho)
        Me.TabPage1.Controls.Add(Me.cmbPort)
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(451, 226)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Step2"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(93, 145)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(68, 16)
        Me.Label11.TabIndex = 11
        Me.Label11.Text = "Port:"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkEcho
        '
        Me.chkEcho.AutoSize = True
        Me.chkEcho.Checked = True
        Me.chkEcho.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEcho.Location = New System.Drawing.Point(298, 147)
        Me.chkEcho.Name = "chkEcho"
        Me.chkEcho.Size = New System.Drawing.Size(51, 17)
        Me.chkEcho.TabIndex = 10
        Me.chkEcho.Text = "Echo"
        Me.chkEcho.UseVisualStyleBackColor = True
        Me.chkEcho.Visible = False
        '
        'cmbPort
        '
        Me.cmbPort.Location = New System.Drawing.Point(162, 143)
        Me.cmbPort.Name = "cmbPort"
        Me.cmbPort.Size = New System.Drawing.Size(98, 21)
        Me.cmbPort.Sorted = True
        Me.cmbPort.TabIndex = 9
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(82, 92)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(244, 46)
        Me.Label10.TabIndex = 7
        Me.Label10.Text = "Select the Comm Port that the computer will use to connect to the controller."
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(14, 13)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(346, 64)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "Welcome to the QUAVOVEX Sybetra OPC Server configuration wizard.  The wizard will step yo" & _
            "u through adding an QUAVOVEX Sybetra controller to the OPC server or editing the setting" & _
            "s for an existing controller. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.White
        Me.TabPage2.Controls.Add(Me.lblSrchStatus)
        Me.TabPage2.Controls.Add(Me.optUCSearch)
        Me.TabPage2.Controls.Add(Me.optUCFind)
        Me.TabPage2.Controls.Add(Me.txtID)
        Me.TabPage2.Controls.Add(Me.Label14)
        Me.TabPage2.Controls.Add(Me.Label13)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(451, 226)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Step3"
        '
        'lblSrchStatus
        '
        Me.lblSrchStatus.AutoSize = True
        Me.lblSrchStatus.Location = New System.Drawing.Point(79, 184)
        Me.lblSrchStatus.Name = "lblSrchStatus"
        Me.lblSrchStatus.Size = New System.Drawing.Size(131, 13)
        Me.lblSrchStatus.TabIndex = 21
        Me.lblSrchStatus.Text = "Searching for Controller ID"
        Me.lblSrchStatus.Visible = False
        '
        'optUCSearch
        '
        Me.optUCSearch.AutoSize = True
        Me.optUCSearch.Location = New System.Drawing.Point(59, 150)
        Me.optUCSearch.Name = "optUCSearch"
        Me.optUCSearch.Size = New System.Drawing.Size(140, 17)
        Me.optUCSearch.TabIndex = 20
        Me.optUCSearch.TabStop = True
        Me.optUCSearch.Text = "Search for All Controllers"
        Me.optUCSearch.UseVisualStyleBackColor = True
        '
        'optUCFind
        '
        Me.optUCFind.AutoSize = True
        Me.optUCFind.Location = New System.Drawing.Point(59, 112)
        Me.optUCFind.Name = "optUCFind"
        Me.optUCFind.Size = New System.Drawing.Size(139, 17)
        Me.optUCFind.TabIndex = 19
        Me.optUCFind.TabStop = True
        Me.optUCFind.Text = "Find Specified Controller"
        Me.optUCFind.UseVisualStyleBackColor = True
        '
        'txtID
        '
        Me.txtID.Location = New System.Drawing.Point(285, 109)
        Me.txtID.Name = "txtID"
        Me.txtID.Size = New System.Drawing.Size(64, 20)
        Me.txtID.TabIndex = 18
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(216, 111)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(68, 16)
        Me.Label14.TabIndex = 17
        Me.Label14.Text = "Controller ID:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(16, 52)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(262, 48)
        Me.Label13.TabIndex = 16
        Me.Label13.Text = "Enter the controller ID number.  Each controller on the same Comm Port must have " & _
            "a unique ID number."
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(8, 11)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(344, 30)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Controller ID "
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.Color.White
        Me.TabPage3.Controls.Add(Me.txtAddress)
        Me.TabPage3.Controls.Add(Me.txtCtrlName)
        Me.TabPage3.Controls.Add(Me.Label7)
        Me.TabPage3.Controls.Add(Me.Label6)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(451, 226)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Step4"
        '
        'txtAddress
        '
        Me.txtAddress.Location = New System.Drawing.Point(162, 169)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(124, 20)
        Me.txtAddress.TabIndex = 18
        Me.txtAddress.Visible = False
        '
        'txtCtrlName
        '
        Me.txtCtrlName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCtrlName.Location = New System.Drawing.Point(162, 143)
        Me.txtCtrlName.Name = "txtCtrlName"
        Me.txtCtrlName.Size = New System.Drawing.Size(124, 20)
        Me.txtCtrlName.TabIndex = 17
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(61, 145)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(100, 18)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "Controller Name:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(6, 12)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(392, 64)
        Me.Label6.TabIndex = 15
        Me.Label6.Text = "Controller Name:  The Wizard automatically generates a controller name based on t" & _
            "he communications protocol and the controller ID number.  You may change the name" & _
            " to any other unique name."
        '
        'TabPage4
        '
        Me.TabPage4.BackColor = System.Drawing.Color.White
        Me.TabPage4.Controls.Add(Me.DataGridView1)
        Me.TabPage4.Controls.Add(Me.Label1)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(451, 226)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Step5"
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToResizeRows = False
        Me.DataGridView1.BackgroundColor = System.Drawing.Color.White
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.LoopName, Me.LoopUnits, Me.LoopIndex})
        Me.DataGridView1.Location = New System.Drawing.Point(239, 12)
        Me.DataGridView1.MultiSelect = False
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.DataGridView1.Size = New System.Drawing.Size(203, 210)
        Me.DataGridView1.TabIndex = 17
        '
        'LoopName
        '
        Me.LoopName.HeaderText = "Loop Name"
        Me.LoopName.Name = "LoopName"
        '
        'LoopUnits
        '
        Me.LoopUnits.HeaderText = "Units"
        Me.LoopUnits.Name = "LoopUnits"
        '
        'LoopIndex
        '
        Me.LoopIndex.HeaderText = "Index"
        Me.LoopIndex.Name = "LoopIndex"
        Me.LoopIndex.Visible = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.White
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(6, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(227, 201)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = resources.GetString("Label1.Text")
        '
        'TabPage5
        '
        Me.TabPage5.BackColor = System.Drawing.Color.White
        Me.TabPage5.Controls.Add(Me.txtIPAddr)
        Me.TabPage5.Controls.Add(Me.Label3)
        Me.TabPage5.Controls.Add(Me.Label4)
        Me.TabPage5.Controls.Add(Me.Label9)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(451, 226)
        Me.TabPage5.TabIndex = 5
        Me.TabPage5.Text = "Step2"
        '
        'txtIPAddr
        '
        Me.txtIPAddr.Location = New System.Drawing.Point(150, 124)
        Me.txtIPAddr.Name = "txtIPAddr"
        Me.txtIPAddr.Size = New System.Drawing.Size(147, 20)
        Me.txtIPAddr.TabIndex = 22
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(45, 125)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(68, 16)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "IP Address:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(35, 67)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(262, 48)
        Me.Label4.TabIndex = 20
        Me.Label4.Text = "Enter the controller IP Address or Hostname.  Each controller  must have a unique" & _
            " IP Address."
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(27, 26)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(344, 30)
        Me.Label9.TabIndex = 19
        Me.Label9.Text = "Controller IP Address"
        '
        'Units
        '
        Me.Units.HeaderText = "Units"
        Me.Units.Name = "Units"
        '
        'Index
        '
        Me.Index.HeaderText = "item index"
        Me.Index.Name = "Index"
        Me.Index.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 2000
        '
        'frmWizard
        '
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(466, 280)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdBack)
        Me.Controls.Add(Me.cmdNext)
        Me.Controls.Add(Me.cmdFinish)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmWizard"
        Me.HelpProvider1.SetShowHelp(Me, True)
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Server Configuration Wizard"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage0.ResumeLayout(False)
        Me.TabPage0.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
