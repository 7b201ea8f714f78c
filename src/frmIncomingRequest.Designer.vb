<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIncomingRequest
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmIncomingRequest))
        Me.lblRequestTitle = New System.Windows.Forms.Label
        Me.lblRequestID = New System.Windows.Forms.Label
        Me.btnAccept = New System.Windows.Forms.Button
        Me.btnDecline = New System.Windows.Forms.Button
        Me.pnlHeader = New System.Windows.Forms.Panel
        Me.lblCompanyBrand = New System.Windows.Forms.Label
        Me.picWELLEDEXLogo = New System.Windows.Forms.PictureBox
        Me.lblTitle = New System.Windows.Forms.Label
        Me.pnlHeader.SuspendLayout()
        CType(Me.picWELLEDEXLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblRequestTitle
        '
        Me.lblRequestTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblRequestTitle.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRequestTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.lblRequestTitle.Location = New System.Drawing.Point(0, 131)
        Me.lblRequestTitle.Name = "lblRequestTitle"
        Me.lblRequestTitle.Size = New System.Drawing.Size(574, 33)
        Me.lblRequestTitle.TabIndex = 0
        Me.lblRequestTitle.Text = "Incoming Connection Request"
        Me.lblRequestTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblRequestID
        '
        Me.lblRequestID.BackColor = System.Drawing.Color.Transparent
        Me.lblRequestID.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblRequestID.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.lblRequestID.Location = New System.Drawing.Point(0, 209)
        Me.lblRequestID.Name = "lblRequestID"
        Me.lblRequestID.Size = New System.Drawing.Size(574, 33)
        Me.lblRequestID.TabIndex = 1
        Me.lblRequestID.Text = "Remote Computer ID: 123456789"
        Me.lblRequestID.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnAccept
        '
        Me.btnAccept.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(167, Byte), Integer), CType(CType(100, Byte), Integer))
        Me.btnAccept.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnAccept.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAccept.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAccept.ForeColor = System.Drawing.Color.White
        Me.btnAccept.Location = New System.Drawing.Point(80, 294)
        Me.btnAccept.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnAccept.Name = "btnAccept"
        Me.btnAccept.Size = New System.Drawing.Size(174, 52)
        Me.btnAccept.TabIndex = 2
        Me.btnAccept.Text = "Accept"
        Me.btnAccept.UseVisualStyleBackColor = False
        '
        'btnDecline
        '
        Me.btnDecline.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(53, Byte), Integer), CType(CType(69, Byte), Integer))
        Me.btnDecline.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnDecline.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnDecline.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDecline.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDecline.ForeColor = System.Drawing.Color.White
        Me.btnDecline.Location = New System.Drawing.Point(327, 294)
        Me.btnDecline.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnDecline.Name = "btnDecline"
        Me.btnDecline.Size = New System.Drawing.Size(174, 52)
        Me.btnDecline.TabIndex = 3
        Me.btnDecline.Text = "Decline"
        Me.btnDecline.UseVisualStyleBackColor = False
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
        Me.pnlHeader.Size = New System.Drawing.Size(578, 92)
        Me.pnlHeader.TabIndex = 4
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
        Me.lblCompanyBrand.TabIndex = 6
        Me.lblCompanyBrand.Text = "by Contoso Software Group"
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
        Me.picWELLEDEXLogo.TabIndex = 5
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
        Me.lblTitle.TabIndex = 4
        Me.lblTitle.Text = "WELLEDEX Remote"
        '
        'frmIncomingRequest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(578, 407)
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.btnDecline)
        Me.Controls.Add(Me.btnAccept)
        Me.Controls.Add(Me.lblRequestID)
        Me.Controls.Add(Me.lblRequestTitle)
        Me.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmIncomingRequest"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Incoming Connection Request"
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        CType(Me.picWELLEDEXLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblRequestTitle As System.Windows.Forms.Label
    Friend WithEvents lblRequestID As System.Windows.Forms.Label
    Friend WithEvents btnAccept As System.Windows.Forms.Button
    Friend WithEvents btnDecline As System.Windows.Forms.Button
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents lblCompanyBrand As System.Windows.Forms.Label
    Friend WithEvents picWELLEDEXLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
End Class
