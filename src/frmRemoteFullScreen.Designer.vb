<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRemoteFullScreen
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRemoteFullScreen))
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.btnReverseShare = New System.Windows.Forms.Button()
        Me.btnMinimizeFullScreen = New System.Windows.Forms.Button()
        Me.btnMaximizeFullScreen = New System.Windows.Forms.Button()
        Me.btnCloseFullScreen = New System.Windows.Forms.Button()
        Me.lblCompanyBrand = New System.Windows.Forms.Label()
        Me.picWELLEDEXLogo = New System.Windows.Forms.PictureBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlRemoteDisplay = New System.Windows.Forms.Panel()
        Me.picFullScreen = New System.Windows.Forms.PictureBox()
        Me.pnlHeader.SuspendLayout()
        CType(Me.picWELLEDEXLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlRemoteDisplay.SuspendLayout()
        CType(Me.picFullScreen, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlHeader
        '
        Me.pnlHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(5, Byte), Integer), CType(CType(20, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.pnlHeader.Controls.Add(Me.btnReverseShare)
        Me.pnlHeader.Controls.Add(Me.btnMinimizeFullScreen)
        Me.pnlHeader.Controls.Add(Me.btnMaximizeFullScreen)
        Me.pnlHeader.Controls.Add(Me.btnCloseFullScreen)
        Me.pnlHeader.Controls.Add(Me.lblCompanyBrand)
        Me.pnlHeader.Controls.Add(Me.picWELLEDEXLogo)
        Me.pnlHeader.Controls.Add(Me.lblTitle)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(800, 92)
        Me.pnlHeader.TabIndex = 1
        '
        'btnReverseShare
        '
        Me.btnReverseShare.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnReverseShare.BackColor = System.Drawing.Color.Transparent
        Me.btnReverseShare.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnReverseShare.FlatAppearance.BorderSize = 0
        Me.btnReverseShare.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnReverseShare.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnReverseShare.ForeColor = System.Drawing.Color.White
        Me.btnReverseShare.Location = New System.Drawing.Point(559, 0)
        Me.btnReverseShare.Name = "btnReverseShare"
        Me.btnReverseShare.Size = New System.Drawing.Size(112, 36)
        Me.btnReverseShare.TabIndex = 0
        Me.btnReverseShare.TabStop = False
        Me.btnReverseShare.Text = "Reverse Share"
        Me.btnReverseShare.UseVisualStyleBackColor = False
        Me.btnReverseShare.Visible = False
        '
        'btnMinimizeFullScreen
        '
        Me.btnMinimizeFullScreen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMinimizeFullScreen.BackColor = System.Drawing.Color.Transparent
        Me.btnMinimizeFullScreen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnMinimizeFullScreen.FlatAppearance.BorderSize = 0
        Me.btnMinimizeFullScreen.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMinimizeFullScreen.Font = New System.Drawing.Font("Segoe UI", 16.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMinimizeFullScreen.ForeColor = System.Drawing.Color.White
        Me.btnMinimizeFullScreen.Location = New System.Drawing.Point(679, 0)
        Me.btnMinimizeFullScreen.Name = "btnMinimizeFullScreen"
        Me.btnMinimizeFullScreen.Size = New System.Drawing.Size(40, 36)
        Me.btnMinimizeFullScreen.TabIndex = 0
        Me.btnMinimizeFullScreen.TabStop = False
        Me.btnMinimizeFullScreen.Text = "−"
        Me.btnMinimizeFullScreen.UseVisualStyleBackColor = False
        '
        'btnMaximizeFullScreen
        '
        Me.btnMaximizeFullScreen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMaximizeFullScreen.BackColor = System.Drawing.Color.Transparent
        Me.btnMaximizeFullScreen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnMaximizeFullScreen.FlatAppearance.BorderSize = 0
        Me.btnMaximizeFullScreen.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMaximizeFullScreen.Font = New System.Drawing.Font("Segoe UI", 16.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMaximizeFullScreen.ForeColor = System.Drawing.Color.White
        Me.btnMaximizeFullScreen.Location = New System.Drawing.Point(719, 0)
        Me.btnMaximizeFullScreen.Name = "btnMaximizeFullScreen"
        Me.btnMaximizeFullScreen.Size = New System.Drawing.Size(40, 36)
        Me.btnMaximizeFullScreen.TabIndex = 0
        Me.btnMaximizeFullScreen.TabStop = False
        Me.btnMaximizeFullScreen.Text = "□"
        Me.btnMaximizeFullScreen.UseVisualStyleBackColor = False
        '
        'btnCloseFullScreen
        '
        Me.btnCloseFullScreen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCloseFullScreen.BackColor = System.Drawing.Color.Transparent
        Me.btnCloseFullScreen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCloseFullScreen.FlatAppearance.BorderSize = 0
        Me.btnCloseFullScreen.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCloseFullScreen.Font = New System.Drawing.Font("Segoe UI", 16.0!, System.Drawing.FontStyle.Bold)
        Me.btnCloseFullScreen.ForeColor = System.Drawing.Color.White
        Me.btnCloseFullScreen.Location = New System.Drawing.Point(759, 0)
        Me.btnCloseFullScreen.Name = "btnCloseFullScreen"
        Me.btnCloseFullScreen.Size = New System.Drawing.Size(40, 36)
        Me.btnCloseFullScreen.TabIndex = 0
        Me.btnCloseFullScreen.TabStop = False
        Me.btnCloseFullScreen.Text = "X"
        Me.btnCloseFullScreen.UseVisualStyleBackColor = False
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
        Me.lblCompanyBrand.Text = "by Sample Software Company"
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
        'pnlRemoteDisplay
        '
        Me.pnlRemoteDisplay.BackColor = System.Drawing.SystemColors.Control
        Me.pnlRemoteDisplay.Controls.Add(Me.picFullScreen)
        Me.pnlRemoteDisplay.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRemoteDisplay.Location = New System.Drawing.Point(0, 92)
        Me.pnlRemoteDisplay.Name = "pnlRemoteDisplay"
        Me.pnlRemoteDisplay.Size = New System.Drawing.Size(800, 358)
        Me.pnlRemoteDisplay.TabIndex = 2
        '
        'picFullScreen
        '
        Me.picFullScreen.BackColor = System.Drawing.Color.Black
        Me.picFullScreen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picFullScreen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picFullScreen.Location = New System.Drawing.Point(0, 0)
        Me.picFullScreen.Name = "picFullScreen"
        Me.picFullScreen.Size = New System.Drawing.Size(800, 358)
        Me.picFullScreen.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picFullScreen.TabIndex = 0
        Me.picFullScreen.TabStop = False
        '
        'frmRemoteFullScreen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.pnlRemoteDisplay)
        Me.Controls.Add(Me.pnlHeader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmRemoteFullScreen"
        Me.ShowInTaskbar = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "WELLEDEX Remote - Full Screen"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        CType(Me.picWELLEDEXLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlRemoteDisplay.ResumeLayout(False)
        CType(Me.picFullScreen, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents lblCompanyBrand As System.Windows.Forms.Label
    Friend WithEvents picWELLEDEXLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents pnlRemoteDisplay As System.Windows.Forms.Panel
    Friend WithEvents picFullScreen As System.Windows.Forms.PictureBox
    Friend WithEvents btnCloseFullScreen As System.Windows.Forms.Button
    Friend WithEvents btnReverseShare As System.Windows.Forms.Button
    Friend WithEvents btnMinimizeFullScreen As System.Windows.Forms.Button
    Friend WithEvents btnMaximizeFullScreen As System.Windows.Forms.Button
End Class
