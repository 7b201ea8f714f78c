<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.lblCompanyBrand = New System.Windows.Forms.Label()
        Me.picWELLEDEXLogo = New System.Windows.Forms.PictureBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlSidebar = New System.Windows.Forms.Panel()
        Me.btnTheme = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lblMenu = New System.Windows.Forms.Label()
        Me.btnSettings = New System.Windows.Forms.Button()
        Me.btnFileTransfer = New System.Windows.Forms.Button()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.btnHome = New System.Windows.Forms.Button()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.lblWelcome = New System.Windows.Forms.Label()
        Me.pnlIDCardNew = New System.Windows.Forms.Panel()
        Me.lblIDTitle = New System.Windows.Forms.Label()
        Me.txtRemoteID = New System.Windows.Forms.TextBox()
        Me.lblConnectionStatus = New System.Windows.Forms.Label()
        Me.btnCopyID = New System.Windows.Forms.Button()
        Me.lblMyID = New System.Windows.Forms.Label()
        Me.pnlConnectCardNew = New System.Windows.Forms.Panel()
        Me.lblEnterRemoteID = New System.Windows.Forms.Label()
        Me.lblConnectTitle = New System.Windows.Forms.Label()
        Me.btnConnectNow = New System.Windows.Forms.Button()
        Me.txtConnectID = New System.Windows.Forms.TextBox()
        Me.pnlHeader.SuspendLayout()
        CType(Me.picWELLEDEXLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSidebar.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.pnlIDCardNew.SuspendLayout()
        Me.pnlConnectCardNew.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlHeader
        '
        Me.pnlHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(5, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.pnlHeader.Controls.Add(Me.lblCompanyBrand)
        Me.pnlHeader.Controls.Add(Me.picWELLEDEXLogo)
        Me.pnlHeader.Controls.Add(Me.lblTitle)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(1846, 92)
        Me.pnlHeader.TabIndex = 0
        '
        'lblCompanyBrand
        '
        Me.lblCompanyBrand.AutoSize = True
        Me.lblCompanyBrand.BackColor = System.Drawing.Color.Transparent
        Me.lblCompanyBrand.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompanyBrand.ForeColor = System.Drawing.Color.White
        Me.lblCompanyBrand.Location = New System.Drawing.Point(134, 55)
        Me.lblCompanyBrand.Name = "lblCompanyBrand"
        Me.lblCompanyBrand.Size = New System.Drawing.Size(248, 19)
        Me.lblCompanyBrand.TabIndex = 3
        Me.lblCompanyBrand.Text = "by WELLEDEX Associates Private Limited"
        '
        'picWELLEDEXLogo
        '
        Me.picWELLEDEXLogo.BackColor = System.Drawing.Color.Transparent
        Me.picWELLEDEXLogo.Image = CType(resources.GetObject("picWELLEDEXLogo.Image"), System.Drawing.Image)
        Me.picWELLEDEXLogo.Location = New System.Drawing.Point(14, 7)
        Me.picWELLEDEXLogo.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.picWELLEDEXLogo.Name = "picWELLEDEXLogo"
        Me.picWELLEDEXLogo.Size = New System.Drawing.Size(96, 78)
        Me.picWELLEDEXLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picWELLEDEXLogo.TabIndex = 2
        Me.picWELLEDEXLogo.TabStop = False
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.Color.White
        Me.lblTitle.Location = New System.Drawing.Point(134, 8)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(158, 32)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.Text = "WELLEDEX Remote"
        '
        'pnlSidebar
        '
        Me.pnlSidebar.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.pnlSidebar.Controls.Add(Me.btnTheme)
        Me.pnlSidebar.Controls.Add(Me.lblMenu)
        Me.pnlSidebar.Controls.Add(Me.btnSettings)
        Me.pnlSidebar.Controls.Add(Me.btnFileTransfer)
        Me.pnlSidebar.Controls.Add(Me.btnConnect)
        Me.pnlSidebar.Controls.Add(Me.btnHome)
        Me.pnlSidebar.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSidebar.Location = New System.Drawing.Point(0, 92)
        Me.pnlSidebar.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pnlSidebar.Name = "pnlSidebar"
        Me.pnlSidebar.Size = New System.Drawing.Size(294, 969)
        Me.pnlSidebar.TabIndex = 1
        '
        'btnTheme
        '
        Me.btnTheme.BackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.btnTheme.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnTheme.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTheme.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTheme.ForeColor = System.Drawing.Color.White
        Me.btnTheme.ImageIndex = 6
        Me.btnTheme.ImageList = Me.ImageList1
        Me.btnTheme.Location = New System.Drawing.Point(14, 405)
        Me.btnTheme.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnTheme.Name = "btnTheme"
        Me.btnTheme.Size = New System.Drawing.Size(266, 59)
        Me.btnTheme.TabIndex = 5
        Me.btnTheme.Text = "Dark Mode"
        Me.btnTheme.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnTheme.UseVisualStyleBackColor = False
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "HOME 2.png")
        Me.ImageList1.Images.SetKeyName(1, "CONNECT TO REMOTE.jpeg")
        Me.ImageList1.Images.SetKeyName(2, "FILE TRANSFER.jpeg")
        Me.ImageList1.Images.SetKeyName(3, "HOME 1.png")
        Me.ImageList1.Images.SetKeyName(4, "HOME 2.png")
        Me.ImageList1.Images.SetKeyName(5, "SETTING.jpeg")
        Me.ImageList1.Images.SetKeyName(6, "THEME.jpeg")
        '
        'lblMenu
        '
        Me.lblMenu.BackColor = System.Drawing.Color.Transparent
        Me.lblMenu.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.lblMenu.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(125, Byte), Integer))
        Me.lblMenu.Location = New System.Drawing.Point(14, 33)
        Me.lblMenu.Name = "lblMenu"
        Me.lblMenu.Size = New System.Drawing.Size(240, 39)
        Me.lblMenu.TabIndex = 4
        Me.lblMenu.Text = "MENU"
        Me.lblMenu.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnSettings
        '
        Me.btnSettings.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSettings.FlatAppearance.BorderSize = 0
        Me.btnSettings.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.btnSettings.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.btnSettings.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSettings.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnSettings.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(43, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.btnSettings.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSettings.ImageIndex = 5
        Me.btnSettings.ImageList = Me.ImageList1
        Me.btnSettings.Location = New System.Drawing.Point(14, 327)
        Me.btnSettings.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSettings.Name = "btnSettings"
        Me.btnSettings.Size = New System.Drawing.Size(266, 59)
        Me.btnSettings.TabIndex = 3
        Me.btnSettings.Text = "Settings"
        Me.btnSettings.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSettings.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnSettings.UseVisualStyleBackColor = True
        '
        'btnFileTransfer
        '
        Me.btnFileTransfer.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnFileTransfer.FlatAppearance.BorderSize = 0
        Me.btnFileTransfer.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.btnFileTransfer.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.btnFileTransfer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnFileTransfer.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnFileTransfer.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(43, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.btnFileTransfer.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnFileTransfer.ImageIndex = 2
        Me.btnFileTransfer.ImageList = Me.ImageList1
        Me.btnFileTransfer.Location = New System.Drawing.Point(14, 248)
        Me.btnFileTransfer.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnFileTransfer.Name = "btnFileTransfer"
        Me.btnFileTransfer.Size = New System.Drawing.Size(266, 59)
        Me.btnFileTransfer.TabIndex = 2
        Me.btnFileTransfer.Text = "File Transfer"
        Me.btnFileTransfer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnFileTransfer.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnFileTransfer.UseVisualStyleBackColor = True
        '
        'btnConnect
        '
        Me.btnConnect.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnConnect.FlatAppearance.BorderSize = 0
        Me.btnConnect.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.btnConnect.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.btnConnect.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnConnect.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnConnect.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(43, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.btnConnect.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnConnect.ImageIndex = 1
        Me.btnConnect.ImageList = Me.ImageList1
        Me.btnConnect.Location = New System.Drawing.Point(14, 170)
        Me.btnConnect.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(266, 59)
        Me.btnConnect.TabIndex = 1
        Me.btnConnect.Text = "Connect to Remote PC"
        Me.btnConnect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnConnect.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'btnHome
        '
        Me.btnHome.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.btnHome.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnHome.FlatAppearance.BorderSize = 0
        Me.btnHome.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.btnHome.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.btnHome.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnHome.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnHome.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(43, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.btnHome.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnHome.ImageIndex = 0
        Me.btnHome.ImageList = Me.ImageList1
        Me.btnHome.Location = New System.Drawing.Point(14, 92)
        Me.btnHome.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnHome.Name = "btnHome"
        Me.btnHome.Size = New System.Drawing.Size(266, 59)
        Me.btnHome.TabIndex = 0
        Me.btnHome.Text = "Home"
        Me.btnHome.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnHome.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnHome.UseVisualStyleBackColor = False
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.pnlIDCardNew)
        Me.pnlMain.Controls.Add(Me.lblWelcome)
        Me.pnlMain.Controls.Add(Me.pnlConnectCardNew)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(294, 92)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(1552, 969)
        Me.pnlMain.TabIndex = 2
        '
        'lblWelcome
        '
        Me.lblWelcome.AutoSize = True
        Me.lblWelcome.Font = New System.Drawing.Font("Segoe UI", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWelcome.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(43, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.lblWelcome.Location = New System.Drawing.Point(54, 52)
        Me.lblWelcome.Name = "lblWelcome"
        Me.lblWelcome.Size = New System.Drawing.Size(397, 45)
        Me.lblWelcome.TabIndex = 2
        Me.lblWelcome.Text = "Welcome to WELLEDEX Remote"
        '
        'pnlIDCardNew
        '
        Me.pnlIDCardNew.Controls.Add(Me.lblIDTitle)
        Me.pnlIDCardNew.Controls.Add(Me.txtRemoteID)
        Me.pnlIDCardNew.Controls.Add(Me.lblConnectionStatus)
        Me.pnlIDCardNew.Controls.Add(Me.btnCopyID)
        Me.pnlIDCardNew.Controls.Add(Me.lblMyID)
        Me.pnlIDCardNew.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.pnlIDCardNew.Location = New System.Drawing.Point(54, 144)
        Me.pnlIDCardNew.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pnlIDCardNew.Name = "pnlIDCardNew"
        Me.pnlIDCardNew.Size = New System.Drawing.Size(666, 248)
        Me.pnlIDCardNew.TabIndex = 9
        '
        'lblIDTitle
        '
        Me.lblIDTitle.AutoSize = True
        Me.lblIDTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblIDTitle.Font = New System.Drawing.Font("Segoe UI", 16.0!, System.Drawing.FontStyle.Bold)
        Me.lblIDTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblIDTitle.Location = New System.Drawing.Point(26, 196)
        Me.lblIDTitle.Name = "lblIDTitle"
        Me.lblIDTitle.Size = New System.Drawing.Size(163, 30)
        Me.lblIDTitle.TabIndex = 8
        Me.lblIDTitle.Text = "Your Device ID"
        '
        'txtRemoteID
        '
        Me.txtRemoteID.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtRemoteID.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtRemoteID.Font = New System.Drawing.Font("Segoe UI", 16.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRemoteID.ForeColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.txtRemoteID.Location = New System.Drawing.Point(26, 85)
        Me.txtRemoteID.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtRemoteID.Name = "txtRemoteID"
        Me.txtRemoteID.ReadOnly = True
        Me.txtRemoteID.Size = New System.Drawing.Size(466, 29)
        Me.txtRemoteID.TabIndex = 7
        Me.txtRemoteID.Text = "Generating ID..."
        Me.txtRemoteID.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblConnectionStatus
        '
        Me.lblConnectionStatus.AutoSize = True
        Me.lblConnectionStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblConnectionStatus.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblConnectionStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(125, Byte), Integer))
        Me.lblConnectionStatus.Location = New System.Drawing.Point(26, 154)
        Me.lblConnectionStatus.Name = "lblConnectionStatus"
        Me.lblConnectionStatus.Size = New System.Drawing.Size(90, 19)
        Me.lblConnectionStatus.TabIndex = 6
        Me.lblConnectionStatus.Text = "Initializing..."
        '
        'btnCopyID
        '
        Me.btnCopyID.BackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.btnCopyID.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCopyID.FlatAppearance.BorderSize = 0
        Me.btnCopyID.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCopyID.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnCopyID.ForeColor = System.Drawing.Color.White
        Me.btnCopyID.Location = New System.Drawing.Point(513, 81)
        Me.btnCopyID.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnCopyID.Name = "btnCopyID"
        Me.btnCopyID.Size = New System.Drawing.Size(134, 47)
        Me.btnCopyID.TabIndex = 5
        Me.btnCopyID.Text = "Copy ID"
        Me.btnCopyID.UseVisualStyleBackColor = False
        '
        'lblMyID
        '
        Me.lblMyID.AutoSize = True
        Me.lblMyID.BackColor = System.Drawing.Color.Transparent
        Me.lblMyID.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblMyID.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(125, Byte), Integer))
        Me.lblMyID.Location = New System.Drawing.Point(26, 26)
        Me.lblMyID.Name = "lblMyID"
        Me.lblMyID.Size = New System.Drawing.Size(55, 21)
        Me.lblMyID.TabIndex = 1
        Me.lblMyID.Text = "My ID"
        '
        'pnlConnectCardNew
        '
        Me.pnlConnectCardNew.Controls.Add(Me.lblEnterRemoteID)
        Me.pnlConnectCardNew.Controls.Add(Me.lblConnectTitle)
        Me.pnlConnectCardNew.Controls.Add(Me.btnConnectNow)
        Me.pnlConnectCardNew.Controls.Add(Me.txtConnectID)
        Me.pnlConnectCardNew.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.pnlConnectCardNew.Location = New System.Drawing.Point(54, 432)
        Me.pnlConnectCardNew.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pnlConnectCardNew.Name = "pnlConnectCardNew"
        Me.pnlConnectCardNew.Size = New System.Drawing.Size(666, 248)
        Me.pnlConnectCardNew.TabIndex = 10
        '
        'lblEnterRemoteID
        '
        Me.lblEnterRemoteID.AutoSize = True
        Me.lblEnterRemoteID.BackColor = System.Drawing.Color.Transparent
        Me.lblEnterRemoteID.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEnterRemoteID.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(125, Byte), Integer))
        Me.lblEnterRemoteID.Location = New System.Drawing.Point(26, 85)
        Me.lblEnterRemoteID.Name = "lblEnterRemoteID"
        Me.lblEnterRemoteID.Size = New System.Drawing.Size(124, 19)
        Me.lblEnterRemoteID.TabIndex = 6
        Me.lblEnterRemoteID.Text = "Enter Partner's ID"
        '
        'lblConnectTitle
        '
        Me.lblConnectTitle.AutoSize = True
        Me.lblConnectTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblConnectTitle.Font = New System.Drawing.Font("Segoe UI", 16.0!, System.Drawing.FontStyle.Bold)
        Me.lblConnectTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblConnectTitle.Location = New System.Drawing.Point(26, 26)
        Me.lblConnectTitle.Name = "lblConnectTitle"
        Me.lblConnectTitle.Size = New System.Drawing.Size(245, 30)
        Me.lblConnectTitle.TabIndex = 5
        Me.lblConnectTitle.Text = "Connect to Remote PC"
        '
        'btnConnectNow
        '
        Me.btnConnectNow.BackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.btnConnectNow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnConnectNow.FlatAppearance.BorderSize = 0
        Me.btnConnectNow.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnConnectNow.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConnectNow.ForeColor = System.Drawing.Color.White
        Me.btnConnectNow.Location = New System.Drawing.Point(513, 112)
        Me.btnConnectNow.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnConnectNow.Enabled = True
        Me.btnConnectNow.Name = "btnConnectNow"
        Me.btnConnectNow.Size = New System.Drawing.Size(134, 47)
        Me.btnConnectNow.TabIndex = 4
        Me.btnConnectNow.Text = "Connect"
        Me.btnConnectNow.UseVisualStyleBackColor = False
        '
        'txtConnectID
        '
        Me.txtConnectID.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.txtConnectID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtConnectID.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtConnectID.ForeColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.txtConnectID.Location = New System.Drawing.Point(26, 118)
        Me.txtConnectID.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtConnectID.MaxLength = 20
        Me.txtConnectID.Name = "txtConnectID"
        Me.txtConnectID.Size = New System.Drawing.Size(466, 29)
        Me.txtConnectID.TabIndex = 3
        Me.txtConnectID.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1846, 1061)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlSidebar)
        Me.Controls.Add(Me.pnlHeader)
        Me.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "WELLEDEX Remote"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        CType(Me.picWELLEDEXLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSidebar.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.pnlIDCardNew.ResumeLayout(False)
        Me.pnlIDCardNew.PerformLayout()
        Me.pnlConnectCardNew.ResumeLayout(False)
        Me.pnlConnectCardNew.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlHeader As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents pnlSidebar As Panel
    Friend WithEvents pnlMain As Panel
    Friend WithEvents lblWelcome As Label
    Friend WithEvents btnConnect As Button
    Friend WithEvents btnHome As Button
    Friend WithEvents btnSettings As Button
    Friend WithEvents btnFileTransfer As Button
    Friend WithEvents lblMenu As Label
    Friend WithEvents btnTheme As Button
    Friend WithEvents pnlIDCardNew As Panel
    Friend WithEvents txtRemoteID As TextBox
    Friend WithEvents lblConnectionStatus As Label
    Friend WithEvents btnCopyID As Button
    Friend WithEvents lblMyID As Label
    Friend WithEvents pnlConnectCardNew As Panel
    Friend WithEvents lblEnterRemoteID As Label
    Friend WithEvents lblConnectTitle As Label
    Friend WithEvents btnConnectNow As Button
    Friend WithEvents txtConnectID As TextBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents lblIDTitle As Label
    Friend WithEvents picWELLEDEXLogo As PictureBox
    Friend WithEvents lblCompanyBrand As Label
End Class
