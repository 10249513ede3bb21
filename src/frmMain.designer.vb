<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
 Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.pnl0 = New System.Windows.Forms.Panel()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.txtKey = New System.Windows.Forms.TextBox()
        Me.lblCompany = New System.Windows.Forms.Label()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.pnl1 = New System.Windows.Forms.Panel()
        Me.chkCreatePackage = New System.Windows.Forms.CheckBox()
        Me.chkNoRBAC = New System.Windows.Forms.CheckBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.chkReports = New System.Windows.Forms.CheckBox()
        Me.chkEditMof = New System.Windows.Forms.CheckBox()
        Me.cmdCancel1 = New System.Windows.Forms.Button()
        Me.cmdNext1 = New System.Windows.Forms.Button()
        Me.cmdBack1 = New System.Windows.Forms.Button()
        Me.pnl2 = New System.Windows.Forms.Panel()
        Me.lstSRSConnect = New System.Windows.Forms.CheckedListBox()
        Me.txtSRSFolder = New System.Windows.Forms.TextBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.PictureBox6 = New System.Windows.Forms.PictureBox()
        Me.cmdCancel2 = New System.Windows.Forms.Button()
        Me.cmdNext2 = New System.Windows.Forms.Button()
        Me.cmdBack2 = New System.Windows.Forms.Button()
        Me.pnl4 = New System.Windows.Forms.Panel()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.cmdCancel4 = New System.Windows.Forms.Button()
        Me.prgBar = New System.Windows.Forms.ProgressBar()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.pnl5 = New System.Windows.Forms.Panel()
        Me.lblBI = New System.Windows.Forms.Label()
        Me.lblWarning = New System.Windows.Forms.Label()
        Me.lblLog = New System.Windows.Forms.Label()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.cmdOpen = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmdFinish = New System.Windows.Forms.Button()
        Me.pnl3 = New System.Windows.Forms.Panel()
        Me.chkSelectAll = New System.Windows.Forms.CheckBox()
        Me.tvReports = New System.Windows.Forms.TreeView()
        Me.cmdCancel3 = New System.Windows.Forms.Button()
        Me.cmdNext3 = New System.Windows.Forms.Button()
        Me.cmdBack3 = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.pnlSplash = New System.Windows.Forms.Panel()
        Me.PictureBox7 = New System.Windows.Forms.PictureBox()
        Me.lstSortBI = New System.Windows.Forms.ListBox()
        Me.chkSelectAllBI = New System.Windows.Forms.CheckBox()
        Me.tvBI = New System.Windows.Forms.TreeView()
        Me.cmdNext7 = New System.Windows.Forms.Button()
        Me.cmdBack7 = New System.Windows.Forms.Button()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.pnl7 = New System.Windows.Forms.Panel()
        Me.pic7 = New System.Windows.Forms.PictureBox()
        Me.cmdCancel7 = New System.Windows.Forms.Button()
        Me.pnl0.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnl1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnl2.SuspendLayout()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnl4.SuspendLayout()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnl5.SuspendLayout()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnl3.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSplash.SuspendLayout()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnl7.SuspendLayout()
        CType(Me.pic7, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnl0
        '
        Me.pnl0.Controls.Add(Me.PictureBox2)
        Me.pnl0.Controls.Add(Me.cmdCancel)
        Me.pnl0.Controls.Add(Me.cmdBrowse)
        Me.pnl0.Controls.Add(Me.txtKey)
        Me.pnl0.Controls.Add(Me.lblCompany)
        Me.pnl0.Controls.Add(Me.cmdNext)
        Me.pnl0.Location = New System.Drawing.Point(64, 417)
        Me.pnl0.Name = "pnl0"
        Me.pnl0.Size = New System.Drawing.Size(50, 50)
        Me.pnl0.TabIndex = 1
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = My.Resources.Resources.Logo
        Me.PictureBox2.Location = New System.Drawing.Point(498, 3)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(80, 60)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox2.TabIndex = 91
        Me.PictureBox2.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.Color.White
        Me.cmdCancel.Location = New System.Drawing.Point(532, 305)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(57, 22)
        Me.cmdCancel.TabIndex = 90
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdBrowse
        '
        Me.cmdBrowse.BackColor = System.Drawing.Color.White
        Me.cmdBrowse.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowse.Location = New System.Drawing.Point(243, 214)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(83, 21)
        Me.cmdBrowse.TabIndex = 89
        Me.cmdBrowse.Text = "Browse"
        Me.cmdBrowse.UseVisualStyleBackColor = False
        '
        'txtKey
        '
        Me.txtKey.Enabled = False
        Me.txtKey.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtKey.Location = New System.Drawing.Point(69, 126)
        Me.txtKey.Multiline = True
        Me.txtKey.Name = "txtKey"
        Me.txtKey.Size = New System.Drawing.Size(421, 50)
        Me.txtKey.TabIndex = 88
        '
        'lblCompany
        '
        Me.lblCompany.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompany.Location = New System.Drawing.Point(78, 65)
        Me.lblCompany.Name = "lblCompany"
        Me.lblCompany.Size = New System.Drawing.Size(404, 47)
        Me.lblCompany.TabIndex = 87
        Me.lblCompany.Text = "Import License Key File:"
        Me.lblCompany.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdNext
        '
        Me.cmdNext.BackColor = System.Drawing.Color.White
        Me.cmdNext.Enabled = False
        Me.cmdNext.Location = New System.Drawing.Point(469, 305)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(57, 22)
        Me.cmdNext.TabIndex = 86
        Me.cmdNext.Text = "Next"
        Me.cmdNext.UseVisualStyleBackColor = False
        '
        'pnl1
        '
        Me.pnl1.Controls.Add(Me.chkCreatePackage)
        Me.pnl1.Controls.Add(Me.chkNoRBAC)
        Me.pnl1.Controls.Add(Me.PictureBox1)
        Me.pnl1.Controls.Add(Me.chkReports)
        Me.pnl1.Controls.Add(Me.chkEditMof)
        Me.pnl1.Controls.Add(Me.cmdCancel1)
        Me.pnl1.Controls.Add(Me.cmdNext1)
        Me.pnl1.Controls.Add(Me.cmdBack1)
        Me.pnl1.Location = New System.Drawing.Point(128, 415)
        Me.pnl1.Name = "pnl1"
        Me.pnl1.Size = New System.Drawing.Size(50, 50)
        Me.pnl1.TabIndex = 2
        '
        'chkCreatePackage
        '
        Me.chkCreatePackage.AutoSize = True
        Me.chkCreatePackage.Enabled = False
        Me.chkCreatePackage.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkCreatePackage.Location = New System.Drawing.Point(26, 112)
        Me.chkCreatePackage.Name = "chkCreatePackage"
        Me.chkCreatePackage.Size = New System.Drawing.Size(240, 20)
        Me.chkCreatePackage.TabIndex = 127
        Me.chkCreatePackage.Text = "Create Package and Programs"
        Me.chkCreatePackage.UseVisualStyleBackColor = True
        '
        'chkNoRBAC
        '
        Me.chkNoRBAC.AutoSize = True
        Me.chkNoRBAC.Checked = True
        Me.chkNoRBAC.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNoRBAC.Enabled = False
        Me.chkNoRBAC.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNoRBAC.Location = New System.Drawing.Point(48, 219)
        Me.chkNoRBAC.Name = "chkNoRBAC"
        Me.chkNoRBAC.Size = New System.Drawing.Size(270, 18)
        Me.chkNoRBAC.TabIndex = 126
        Me.chkNoRBAC.Text = "Do not create RBAC Reports (CM12R2/CM16 only)"
        Me.chkNoRBAC.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.Logo
        Me.PictureBox1.Location = New System.Drawing.Point(498, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(80, 60)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 122
        Me.PictureBox1.TabStop = False
        '
        'chkReports
        '
        Me.chkReports.AutoSize = True
        Me.chkReports.BackColor = System.Drawing.Color.Transparent
        Me.chkReports.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkReports.Location = New System.Drawing.Point(26, 193)
        Me.chkReports.Name = "chkReports"
        Me.chkReports.Size = New System.Drawing.Size(416, 20)
        Me.chkReports.TabIndex = 121
        Me.chkReports.Text = "Create Reports (SQL Server Reporting Services - SSRS)"
        Me.chkReports.UseVisualStyleBackColor = False
        '
        'chkEditMof
        '
        Me.chkEditMof.AutoSize = True
        Me.chkEditMof.Enabled = False
        Me.chkEditMof.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEditMof.Location = New System.Drawing.Point(26, 40)
        Me.chkEditMof.Name = "chkEditMof"
        Me.chkEditMof.Size = New System.Drawing.Size(164, 23)
        Me.chkEditMof.TabIndex = 120
        Me.chkEditMof.Text = "Update sms_def.mof"
        Me.chkEditMof.UseVisualStyleBackColor = True
        '
        'cmdCancel1
        '
        Me.cmdCancel1.BackColor = System.Drawing.Color.White
        Me.cmdCancel1.Location = New System.Drawing.Point(532, 305)
        Me.cmdCancel1.Name = "cmdCancel1"
        Me.cmdCancel1.Size = New System.Drawing.Size(57, 22)
        Me.cmdCancel1.TabIndex = 116
        Me.cmdCancel1.Text = "Cancel"
        Me.cmdCancel1.UseVisualStyleBackColor = False
        '
        'cmdNext1
        '
        Me.cmdNext1.BackColor = System.Drawing.Color.White
        Me.cmdNext1.Location = New System.Drawing.Point(469, 305)
        Me.cmdNext1.Name = "cmdNext1"
        Me.cmdNext1.Size = New System.Drawing.Size(57, 22)
        Me.cmdNext1.TabIndex = 115
        Me.cmdNext1.Text = "Next"
        Me.cmdNext1.UseVisualStyleBackColor = False
        '
        'cmdBack1
        '
        Me.cmdBack1.BackColor = System.Drawing.Color.White
        Me.cmdBack1.Location = New System.Drawing.Point(406, 305)
        Me.cmdBack1.Name = "cmdBack1"
        Me.cmdBack1.Size = New System.Drawing.Size(57, 22)
        Me.cmdBack1.TabIndex = 114
        Me.cmdBack1.Text = "Back"
        Me.cmdBack1.UseVisualStyleBackColor = False
        '
        'pnl2
        '
        Me.pnl2.Controls.Add(Me.lstSRSConnect)
        Me.pnl2.Controls.Add(Me.txtSRSFolder)
        Me.pnl2.Controls.Add(Me.txtPort)
        Me.pnl2.Controls.Add(Me.Label3)
        Me.pnl2.Controls.Add(Me.Label1)
        Me.pnl2.Controls.Add(Me.Label4)
        Me.pnl2.Controls.Add(Me.PictureBox6)
        Me.pnl2.Controls.Add(Me.cmdCancel2)
        Me.pnl2.Controls.Add(Me.cmdNext2)
        Me.pnl2.Controls.Add(Me.cmdBack2)
        Me.pnl2.Location = New System.Drawing.Point(200, 412)
        Me.pnl2.Name = "pnl2"
        Me.pnl2.Size = New System.Drawing.Size(50, 50)
        Me.pnl2.TabIndex = 3
        '
        'lstSRSConnect
        '
        Me.lstSRSConnect.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lstSRSConnect.FormattingEnabled = True
        Me.lstSRSConnect.Location = New System.Drawing.Point(9, 66)
        Me.lstSRSConnect.Name = "lstSRSConnect"
        Me.lstSRSConnect.Size = New System.Drawing.Size(386, 30)
        Me.lstSRSConnect.TabIndex = 159
        '
        'txtSRSFolder
        '
        Me.txtSRSFolder.Location = New System.Drawing.Point(8, 147)
        Me.txtSRSFolder.Name = "txtSRSFolder"
        Me.txtSRSFolder.Size = New System.Drawing.Size(496, 20)
        Me.txtSRSFolder.TabIndex = 149
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(12, 206)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(95, 20)
        Me.txtPort.TabIndex = 148
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(9, 188)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(58, 15)
        Me.Label3.TabIndex = 147
        Me.Label3.Text = "SQL Port:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(9, 129)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 15)
        Me.Label1.TabIndex = 146
        Me.Label1.Text = "Report Folder:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(9, 48)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(211, 15)
        Me.Label4.TabIndex = 144
        Me.Label4.Text = "Reporting Services Connection String:"
        '
        'PictureBox6
        '
        Me.PictureBox6.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBox6.Image = CType(resources.GetObject("PictureBox6.Image"), System.Drawing.Image)
        Me.PictureBox6.Location = New System.Drawing.Point(498, 3)
        Me.PictureBox6.Name = "PictureBox6"
        Me.PictureBox6.Size = New System.Drawing.Size(80, 60)
        Me.PictureBox6.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox6.TabIndex = 143
        Me.PictureBox6.TabStop = False
        '
        'cmdCancel2
        '
        Me.cmdCancel2.BackColor = System.Drawing.Color.White
        Me.cmdCancel2.Location = New System.Drawing.Point(532, 305)
        Me.cmdCancel2.Name = "cmdCancel2"
        Me.cmdCancel2.Size = New System.Drawing.Size(57, 22)
        Me.cmdCancel2.TabIndex = 142
        Me.cmdCancel2.Text = "Cancel"
        Me.cmdCancel2.UseVisualStyleBackColor = False
        '
        'cmdNext2
        '
        Me.cmdNext2.BackColor = System.Drawing.Color.White
        Me.cmdNext2.Location = New System.Drawing.Point(469, 305)
        Me.cmdNext2.Name = "cmdNext2"
        Me.cmdNext2.Size = New System.Drawing.Size(57, 22)
        Me.cmdNext2.TabIndex = 141
        Me.cmdNext2.Text = "Next"
        Me.cmdNext2.UseVisualStyleBackColor = False
        '
        'cmdBack2
        '
        Me.cmdBack2.BackColor = System.Drawing.Color.White
        Me.cmdBack2.Location = New System.Drawing.Point(406, 305)
        Me.cmdBack2.Name = "cmdBack2"
        Me.cmdBack2.Size = New System.Drawing.Size(57, 22)
        Me.cmdBack2.TabIndex = 140
        Me.cmdBack2.Text = "Back"
        Me.cmdBack2.UseVisualStyleBackColor = False
        '
        'pnl4
        '
        Me.pnl4.Controls.Add(Me.PictureBox4)
        Me.pnl4.Controls.Add(Me.cmdCancel4)
        Me.pnl4.Controls.Add(Me.prgBar)
        Me.pnl4.Controls.Add(Me.lblDescription)
        Me.pnl4.Location = New System.Drawing.Point(340, 409)
        Me.pnl4.Name = "pnl4"
        Me.pnl4.Size = New System.Drawing.Size(50, 50)
        Me.pnl4.TabIndex = 5
        '
        'PictureBox4
        '
        Me.PictureBox4.Image = My.Resources.Resources.Logo
        Me.PictureBox4.Location = New System.Drawing.Point(498, 3)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(80, 60)
        Me.PictureBox4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox4.TabIndex = 62
        Me.PictureBox4.TabStop = False
        '
        'cmdCancel4
        '
        Me.cmdCancel4.BackColor = System.Drawing.Color.White
        Me.cmdCancel4.Location = New System.Drawing.Point(532, 305)
        Me.cmdCancel4.Name = "cmdCancel4"
        Me.cmdCancel4.Size = New System.Drawing.Size(57, 22)
        Me.cmdCancel4.TabIndex = 61
        Me.cmdCancel4.Text = "Cancel"
        Me.cmdCancel4.UseVisualStyleBackColor = False
        '
        'prgBar
        '
        Me.prgBar.Location = New System.Drawing.Point(87, 153)
        Me.prgBar.Maximum = 20
        Me.prgBar.Name = "prgBar"
        Me.prgBar.Size = New System.Drawing.Size(415, 31)
        Me.prgBar.Step = 1
        Me.prgBar.TabIndex = 60
        '
        'lblDescription
        '
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(32, 59)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(294, 16)
        Me.lblDescription.TabIndex = 59
        Me.lblDescription.Text = "Please wait. This may take a few minutes."
        '
        'pnl5
        '
        Me.pnl5.Controls.Add(Me.lblBI)
        Me.pnl5.Controls.Add(Me.lblWarning)
        Me.pnl5.Controls.Add(Me.lblLog)
        Me.pnl5.Controls.Add(Me.PictureBox5)
        Me.pnl5.Controls.Add(Me.cmdOpen)
        Me.pnl5.Controls.Add(Me.Label5)
        Me.pnl5.Controls.Add(Me.Label6)
        Me.pnl5.Controls.Add(Me.cmdFinish)
        Me.pnl5.Location = New System.Drawing.Point(418, 412)
        Me.pnl5.Name = "pnl5"
        Me.pnl5.Size = New System.Drawing.Size(50, 50)
        Me.pnl5.TabIndex = 6
        '
        'lblBI
        '
        Me.lblBI.AutoSize = True
        Me.lblBI.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBI.Location = New System.Drawing.Point(11, 239)
        Me.lblBI.Name = "lblBI"
        Me.lblBI.Size = New System.Drawing.Size(49, 16)
        Me.lblBI.TabIndex = 67
        Me.lblBI.Text = "Label2"
        Me.lblBI.Visible = False
        '
        'lblWarning
        '
        Me.lblWarning.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWarning.ForeColor = System.Drawing.Color.Red
        Me.lblWarning.Location = New System.Drawing.Point(3, 266)
        Me.lblWarning.Name = "lblWarning"
        Me.lblWarning.Size = New System.Drawing.Size(556, 43)
        Me.lblWarning.TabIndex = 66
        Me.lblWarning.Text = "DATA MUST CAPTURED FROM ONE CLIENT BEFORE SOME OF THE REQUESTED REPORTS CAN BE CR" & _
            "EATED. PLEASE SEE THE LOG FILE."
        Me.lblWarning.Visible = False
        '
        'lblLog
        '
        Me.lblLog.AutoSize = True
        Me.lblLog.Location = New System.Drawing.Point(37, 160)
        Me.lblLog.Name = "lblLog"
        Me.lblLog.Size = New System.Drawing.Size(0, 13)
        Me.lblLog.TabIndex = 64
        '
        'PictureBox5
        '
        Me.PictureBox5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBox5.Image = CType(resources.GetObject("PictureBox5.Image"), System.Drawing.Image)
        Me.PictureBox5.Location = New System.Drawing.Point(498, 3)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(80, 60)
        Me.PictureBox5.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox5.TabIndex = 63
        Me.PictureBox5.TabStop = False
        '
        'cmdOpen
        '
        Me.cmdOpen.BackColor = System.Drawing.Color.White
        Me.cmdOpen.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOpen.Location = New System.Drawing.Point(40, 190)
        Me.cmdOpen.Name = "cmdOpen"
        Me.cmdOpen.Size = New System.Drawing.Size(171, 21)
        Me.cmdOpen.TabIndex = 62
        Me.cmdOpen.Tag = "Open Log File"
        Me.cmdOpen.Text = "Open Log File"
        Me.cmdOpen.UseVisualStyleBackColor = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(37, 96)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(229, 15)
        Me.Label5.TabIndex = 61
        Me.Label5.Text = "Setup has finished updating your system."
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(36, 42)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(119, 19)
        Me.Label6.TabIndex = 60
        Me.Label6.Text = "Setup Complete."
        '
        'cmdFinish
        '
        Me.cmdFinish.BackColor = System.Drawing.Color.White
        Me.cmdFinish.Location = New System.Drawing.Point(536, 312)
        Me.cmdFinish.Name = "cmdFinish"
        Me.cmdFinish.Size = New System.Drawing.Size(57, 22)
        Me.cmdFinish.TabIndex = 59
        Me.cmdFinish.Text = "Finish"
        Me.cmdFinish.UseVisualStyleBackColor = False
        '
        'pnl3
        '
        Me.pnl3.Controls.Add(Me.chkSelectAll)
        Me.pnl3.Controls.Add(Me.tvReports)
        Me.pnl3.Controls.Add(Me.cmdCancel3)
        Me.pnl3.Controls.Add(Me.cmdNext3)
        Me.pnl3.Controls.Add(Me.cmdBack3)
        Me.pnl3.Controls.Add(Me.Label7)
        Me.pnl3.Controls.Add(Me.PictureBox3)
        Me.pnl3.Location = New System.Drawing.Point(268, 415)
        Me.pnl3.Name = "pnl3"
        Me.pnl3.Size = New System.Drawing.Size(50, 50)
        Me.pnl3.TabIndex = 7
        '
        'chkSelectAll
        '
        Me.chkSelectAll.AutoSize = True
        Me.chkSelectAll.Location = New System.Drawing.Point(13, 310)
        Me.chkSelectAll.Name = "chkSelectAll"
        Me.chkSelectAll.Size = New System.Drawing.Size(70, 17)
        Me.chkSelectAll.TabIndex = 129
        Me.chkSelectAll.Text = "Select All"
        Me.chkSelectAll.UseVisualStyleBackColor = True
        '
        'tvReports
        '
        Me.tvReports.CheckBoxes = True
        Me.tvReports.FullRowSelect = True
        Me.tvReports.HideSelection = False
        Me.tvReports.Location = New System.Drawing.Point(13, 78)
        Me.tvReports.Name = "tvReports"
        Me.tvReports.Size = New System.Drawing.Size(572, 203)
        Me.tvReports.TabIndex = 128
        '
        'cmdCancel3
        '
        Me.cmdCancel3.BackColor = System.Drawing.Color.White
        Me.cmdCancel3.Location = New System.Drawing.Point(532, 305)
        Me.cmdCancel3.Name = "cmdCancel3"
        Me.cmdCancel3.Size = New System.Drawing.Size(53, 22)
        Me.cmdCancel3.TabIndex = 127
        Me.cmdCancel3.Text = "Cancel"
        Me.cmdCancel3.UseVisualStyleBackColor = False
        '
        'cmdNext3
        '
        Me.cmdNext3.BackColor = System.Drawing.Color.White
        Me.cmdNext3.Location = New System.Drawing.Point(475, 305)
        Me.cmdNext3.Name = "cmdNext3"
        Me.cmdNext3.Size = New System.Drawing.Size(53, 22)
        Me.cmdNext3.TabIndex = 126
        Me.cmdNext3.Text = "Next"
        Me.cmdNext3.UseVisualStyleBackColor = False
        '
        'cmdBack3
        '
        Me.cmdBack3.BackColor = System.Drawing.Color.White
        Me.cmdBack3.Location = New System.Drawing.Point(416, 305)
        Me.cmdBack3.Name = "cmdBack3"
        Me.cmdBack3.Size = New System.Drawing.Size(53, 22)
        Me.cmdBack3.TabIndex = 125
        Me.cmdBack3.Text = "Back"
        Me.cmdBack3.UseVisualStyleBackColor = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.SeaShell
        Me.Label7.Location = New System.Drawing.Point(13, 47)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(211, 13)
        Me.Label7.TabIndex = 124
        Me.Label7.Text = "Please select the reports you wish to install:"
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = My.Resources.Resources.Logo
        Me.PictureBox3.Location = New System.Drawing.Point(511, 12)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(80, 60)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox3.TabIndex = 123
        Me.PictureBox3.TabStop = False
        '
        'pnlSplash
        '
        Me.pnlSplash.BackgroundImage = CType(resources.GetObject("pnlSplash.BackgroundImage"), System.Drawing.Image)
        Me.pnlSplash.Controls.Add(Me.PictureBox7)
        Me.pnlSplash.Location = New System.Drawing.Point(8, 416)
        Me.pnlSplash.Name = "pnlSplash"
        Me.pnlSplash.Size = New System.Drawing.Size(50, 50)
        Me.pnlSplash.TabIndex = 8
        '
        'PictureBox7
        '
        Me.PictureBox7.Image = CType(resources.GetObject("PictureBox7.Image"), System.Drawing.Image)
        Me.PictureBox7.Location = New System.Drawing.Point(45, 127)
        Me.PictureBox7.Name = "PictureBox7"
        Me.PictureBox7.Size = New System.Drawing.Size(509, 144)
        Me.PictureBox7.TabIndex = 0
        Me.PictureBox7.TabStop = False
        '
        'lstSortBI
        '
        Me.lstSortBI.FormattingEnabled = True
        Me.lstSortBI.Location = New System.Drawing.Point(178, 362)
        Me.lstSortBI.Name = "lstSortBI"
        Me.lstSortBI.Size = New System.Drawing.Size(58, 30)
        Me.lstSortBI.Sorted = True
        Me.lstSortBI.TabIndex = 56
        Me.lstSortBI.Visible = False
        '
        'chkSelectAllBI
        '
        Me.chkSelectAllBI.AutoSize = True
        Me.chkSelectAllBI.Location = New System.Drawing.Point(18, 316)
        Me.chkSelectAllBI.Name = "chkSelectAllBI"
        Me.chkSelectAllBI.Size = New System.Drawing.Size(70, 17)
        Me.chkSelectAllBI.TabIndex = 55
        Me.chkSelectAllBI.Text = "Select All"
        Me.chkSelectAllBI.UseVisualStyleBackColor = True
        '
        'tvBI
        '
        Me.tvBI.CheckBoxes = True
        Me.tvBI.FullRowSelect = True
        Me.tvBI.HideSelection = False
        Me.tvBI.Location = New System.Drawing.Point(18, 50)
        Me.tvBI.Name = "tvBI"
        Me.tvBI.Size = New System.Drawing.Size(399, 248)
        Me.tvBI.TabIndex = 54
        '
        'cmdNext7
        '
        Me.cmdNext7.BackColor = System.Drawing.Color.White
        Me.cmdNext7.Location = New System.Drawing.Point(471, 311)
        Me.cmdNext7.Name = "cmdNext7"
        Me.cmdNext7.Size = New System.Drawing.Size(57, 22)
        Me.cmdNext7.TabIndex = 52
        Me.cmdNext7.Text = "Next"
        Me.cmdNext7.UseVisualStyleBackColor = False
        '
        'cmdBack7
        '
        Me.cmdBack7.BackColor = System.Drawing.Color.White
        Me.cmdBack7.Location = New System.Drawing.Point(407, 311)
        Me.cmdBack7.Name = "cmdBack7"
        Me.cmdBack7.Size = New System.Drawing.Size(57, 22)
        Me.cmdBack7.TabIndex = 51
        Me.cmdBack7.Text = "Back"
        Me.cmdBack7.UseVisualStyleBackColor = False
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.BackColor = System.Drawing.Color.SeaShell
        Me.Label18.Location = New System.Drawing.Point(15, 18)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(257, 13)
        Me.Label18.TabIndex = 50
        Me.Label18.Text = "Please select the Power BI reports you wish to install:"
        '
        'pnl7
        '
        Me.pnl7.Controls.Add(Me.pic7)
        Me.pnl7.Controls.Add(Me.lstSortBI)
        Me.pnl7.Controls.Add(Me.chkSelectAllBI)
        Me.pnl7.Controls.Add(Me.tvBI)
        Me.pnl7.Controls.Add(Me.cmdCancel7)
        Me.pnl7.Controls.Add(Me.cmdNext7)
        Me.pnl7.Controls.Add(Me.cmdBack7)
        Me.pnl7.Controls.Add(Me.Label18)
        Me.pnl7.Location = New System.Drawing.Point(515, 406)
        Me.pnl7.Name = "pnl7"
        Me.pnl7.Size = New System.Drawing.Size(50, 50)
        Me.pnl7.TabIndex = 51
        Me.pnl7.Visible = False
        '
        'pic7
        '
        Me.pic7.Image = My.Resources.Resources.Logo
        Me.pic7.InitialImage = My.Resources.Resources.Logo
        Me.pic7.Location = New System.Drawing.Point(511, 0)
        Me.pic7.Name = "pic7"
        Me.pic7.Size = New System.Drawing.Size(58, 49)
        Me.pic7.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pic7.TabIndex = 57
        Me.pic7.TabStop = False
        '
        'cmdCancel7
        '
        Me.cmdCancel7.BackColor = System.Drawing.Color.White
        Me.cmdCancel7.Location = New System.Drawing.Point(534, 311)
        Me.cmdCancel7.Name = "cmdCancel7"
        Me.cmdCancel7.Size = New System.Drawing.Size(57, 22)
        Me.cmdCancel7.TabIndex = 53
        Me.cmdCancel7.Text = "Cancel"
        Me.cmdCancel7.UseVisualStyleBackColor = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(693, 486)
        Me.Controls.Add(Me.pnl7)
        Me.Controls.Add(Me.pnlSplash)
        Me.Controls.Add(Me.pnl3)
        Me.Controls.Add(Me.pnl5)
        Me.Controls.Add(Me.pnl4)
        Me.Controls.Add(Me.pnl2)
        Me.Controls.Add(Me.pnl1)
        Me.Controls.Add(Me.pnl0)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ralrato Custom Setup"
        Me.pnl0.ResumeLayout(False)
        Me.pnl0.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnl1.ResumeLayout(False)
        Me.pnl1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnl2.ResumeLayout(False)
        Me.pnl2.PerformLayout()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnl4.ResumeLayout(False)
        Me.pnl4.PerformLayout()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnl5.ResumeLayout(False)
        Me.pnl5.PerformLayout()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnl3.ResumeLayout(False)
        Me.pnl3.PerformLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSplash.ResumeLayout(False)
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnl7.ResumeLayout(False)
        Me.pnl7.PerformLayout()
        CType(Me.pic7, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnl0 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button
    Friend WithEvents txtKey As System.Windows.Forms.TextBox
    Friend WithEvents lblCompany As System.Windows.Forms.Label
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents pnl1 As System.Windows.Forms.Panel
    Friend WithEvents chkNoRBAC As System.Windows.Forms.CheckBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents chkReports As System.Windows.Forms.CheckBox
    Friend WithEvents chkEditMof As System.Windows.Forms.CheckBox
    Friend WithEvents cmdCancel1 As System.Windows.Forms.Button
    Friend WithEvents cmdNext1 As System.Windows.Forms.Button
    Friend WithEvents cmdBack1 As System.Windows.Forms.Button
    Friend WithEvents pnl2 As System.Windows.Forms.Panel
    Friend WithEvents txtSRSFolder As System.Windows.Forms.TextBox
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents PictureBox6 As System.Windows.Forms.PictureBox
    Friend WithEvents cmdCancel2 As System.Windows.Forms.Button
    Friend WithEvents cmdNext2 As System.Windows.Forms.Button
    Friend WithEvents cmdBack2 As System.Windows.Forms.Button
    Friend WithEvents pnl4 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents cmdCancel4 As System.Windows.Forms.Button
    Friend WithEvents prgBar As System.Windows.Forms.ProgressBar
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents pnl5 As System.Windows.Forms.Panel
    Friend WithEvents lblLog As System.Windows.Forms.Label
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents cmdOpen As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmdFinish As System.Windows.Forms.Button
    Friend WithEvents pnl3 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents chkSelectAll As System.Windows.Forms.CheckBox
    Friend WithEvents tvReports As System.Windows.Forms.TreeView
    Friend WithEvents cmdCancel3 As System.Windows.Forms.Button
    Friend WithEvents cmdNext3 As System.Windows.Forms.Button
    Friend WithEvents cmdBack3 As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblWarning As System.Windows.Forms.Label
    Friend WithEvents chkCreatePackage As System.Windows.Forms.CheckBox
    Friend WithEvents lstSRSConnect As System.Windows.Forms.CheckedListBox
    Friend WithEvents pnlSplash As System.Windows.Forms.Panel
    Friend WithEvents PictureBox7 As System.Windows.Forms.PictureBox
    Friend WithEvents lblBI As System.Windows.Forms.Label
    Friend WithEvents lstSortBI As System.Windows.Forms.ListBox
    Friend WithEvents chkSelectAllBI As System.Windows.Forms.CheckBox
    Friend WithEvents tvBI As System.Windows.Forms.TreeView
    Friend WithEvents cmdNext7 As System.Windows.Forms.Button
    Friend WithEvents cmdBack7 As System.Windows.Forms.Button
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents pnl7 As System.Windows.Forms.Panel
    Friend WithEvents pic7 As PictureBox
    Friend WithEvents cmdCancel7 As Button
End Class
