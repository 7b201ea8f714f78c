<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWELLEDEXMessageBox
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWELLEDEXMessageBox))
        Me.lblCompanyBrand = New System.Windows.Forms.Label()
        Me.picWELLEDEXLogo = New System.Windows.Forms.PictureBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.picMessageIcon = New System.Windows.Forms.PictureBox()
        CType(Me.picWELLEDEXLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlHeader.SuspendLayout()
        CType(Me.picMessageIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblCompanyBrand
        '
        Me.lblCompanyBrand.AutoSize = True
        Me.lblCompanyBrand.BackColor = System.Drawing.Color.Transparent
        Me.lblCompanyBrand.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompanyBrand.ForeColor = System.Drawing.Color.White
        Me.lblCompanyBrand.Location = New System.Drawing.Point(178, 72)
        Me.lblCompanyBrand.Name = "lblCompanyBrand"
        Me.lblCompanyBrand.Size = New System.Drawing.Size(248, 19)
        Me.lblCompanyBrand.TabIndex = 6
        Me.lblCompanyBrand.Text = "by Sample Software Company"
        '
        'picWELLEDEXLogo
        '
        Me.picWELLEDEXLogo.BackColor = System.Drawing.Color.Transparent
        Me.picWELLEDEXLogo.Image = CType(resources.GetObject("picWELLEDEXLogo.Image"), System.Drawing.Image)
        Me.picWELLEDEXLogo.Location = New System.Drawing.Point(18, 9)
        Me.picWELLEDEXLogo.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.picWELLEDEXLogo.Name = "picWELLEDEXLogo"
        Me.picWELLEDEXLogo.Size = New System.Drawing.Size(128, 102)
        Me.picWELLEDEXLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picWELLEDEXLogo.TabIndex = 5
        Me.picWELLEDEXLogo.TabStop = False
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.Color.White
        Me.lblTitle.Location = New System.Drawing.Point(178, 10)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(158, 32)
        Me.lblTitle.TabIndex = 4
        Me.lblTitle.Text = "WELLEDEX Remote"
        '
        'pnlHeader
        '
        Me.pnlHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.pnlHeader.Controls.Add(Me.lblCompanyBrand)
        Me.pnlHeader.Controls.Add(Me.picWELLEDEXLogo)
        Me.pnlHeader.Controls.Add(Me.lblTitle)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(578, 120)
        Me.pnlHeader.TabIndex = 5
        '
        'lblMessage
        '
        Me.lblMessage.BackColor = System.Drawing.Color.Transparent
        Me.lblMessage.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.lblMessage.Location = New System.Drawing.Point(127, 137)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(426, 105)
        Me.lblMessage.TabIndex = 6
        Me.lblMessage.Text = "Message"
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(167, Byte), Integer), CType(CType(100, Byte), Integer))
        Me.btnOK.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOK.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.ForeColor = System.Drawing.Color.White
        Me.btnOK.Location = New System.Drawing.Point(226, 294)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(146, 50)
        Me.btnOK.TabIndex = 7
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = False
        '
        'picMessageIcon
        '
        Me.picMessageIcon.BackColor = System.Drawing.Color.Transparent
        Me.picMessageIcon.Location = New System.Drawing.Point(33, 150)
        Me.picMessageIcon.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.picMessageIcon.Name = "picMessageIcon"
        Me.picMessageIcon.Size = New System.Drawing.Size(64, 63)
        Me.picMessageIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picMessageIcon.TabIndex = 8
        Me.picMessageIcon.TabStop = False
        '
        'frmWELLEDEXMessageBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(578, 361)
        Me.Controls.Add(Me.picMessageIcon)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.pnlHeader)
        Me.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmWELLEDEXMessageBox"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "WELLEDEX Remote"
        CType(Me.picWELLEDEXLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        CType(Me.picMessageIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblCompanyBrand As Label
    Friend WithEvents picWELLEDEXLogo As PictureBox
    Friend WithEvents lblTitle As Label
    Friend WithEvents pnlHeader As Panel
    Friend WithEvents lblMessage As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents picMessageIcon As PictureBox
End Class
