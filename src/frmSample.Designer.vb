<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSample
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
        Me.cmdGetInfo = New System.Windows.Forms.Button
        Me.txtSecret = New System.Windows.Forms.TextBox
        Me.txtAPIKey = New System.Windows.Forms.TextBox
        Me.lblAPIKey = New System.Windows.Forms.Label
        Me.lblSecret = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblHomeTown = New System.Windows.Forms.Label
        Me.lblFullName = New System.Windows.Forms.LinkLabel
        Me.Label4 = New System.Windows.Forms.Label
        Me.lblUserID = New System.Windows.Forms.Label
        Me.imgProfile = New System.Windows.Forms.PictureBox
        CType(Me.imgProfile, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdGetInfo
        '
        Me.cmdGetInfo.Location = New System.Drawing.Point(103, 174)
        Me.cmdGetInfo.Name = "cmdGetInfo"
        Me.cmdGetInfo.Size = New System.Drawing.Size(75, 23)
        Me.cmdGetInfo.TabIndex = 3
        Me.cmdGetInfo.Text = "Get Info"
        Me.cmdGetInfo.UseVisualStyleBackColor = True
        '
        'txtSecret
        '
        Me.txtSecret.Location = New System.Drawing.Point(66, 32)
        Me.txtSecret.MaxLength = 32
        Me.txtSecret.Name = "txtSecret"
        Me.txtSecret.Size = New System.Drawing.Size(197, 20)
        Me.txtSecret.TabIndex = 1
        '
        'txtAPIKey
        '
        Me.txtAPIKey.Location = New System.Drawing.Point(66, 6)
        Me.txtAPIKey.MaxLength = 32
        Me.txtAPIKey.Name = "txtAPIKey"
        Me.txtAPIKey.Size = New System.Drawing.Size(197, 20)
        Me.txtAPIKey.TabIndex = 0
        '
        'lblAPIKey
        '
        Me.lblAPIKey.AutoSize = True
        Me.lblAPIKey.Location = New System.Drawing.Point(12, 9)
        Me.lblAPIKey.Name = "lblAPIKey"
        Me.lblAPIKey.Size = New System.Drawing.Size(48, 13)
        Me.lblAPIKey.TabIndex = 5
        Me.lblAPIKey.Text = "API Key:"
        '
        'lblSecret
        '
        Me.lblSecret.AutoSize = True
        Me.lblSecret.Location = New System.Drawing.Point(12, 35)
        Me.lblSecret.Name = "lblSecret"
        Me.lblSecret.Size = New System.Drawing.Size(41, 13)
        Me.lblSecret.TabIndex = 6
        Me.lblSecret.Text = "Secret:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 75)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 13)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Current User ID:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 120)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(68, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Home Town:"
        '
        'lblHomeTown
        '
        Me.lblHomeTown.AutoSize = True
        Me.lblHomeTown.Location = New System.Drawing.Point(106, 120)
        Me.lblHomeTown.Name = "lblHomeTown"
        Me.lblHomeTown.Size = New System.Drawing.Size(0, 13)
        Me.lblHomeTown.TabIndex = 9
        '
        'lblFullName
        '
        Me.lblFullName.AutoSize = True
        Me.lblFullName.Location = New System.Drawing.Point(106, 97)
        Me.lblFullName.Name = "lblFullName"
        Me.lblFullName.Size = New System.Drawing.Size(0, 13)
        Me.lblFullName.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 97)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(57, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Full Name:"
        '
        'lblUserID
        '
        Me.lblUserID.AutoSize = True
        Me.lblUserID.Location = New System.Drawing.Point(106, 75)
        Me.lblUserID.Name = "lblUserID"
        Me.lblUserID.Size = New System.Drawing.Size(0, 13)
        Me.lblUserID.TabIndex = 13
        '
        'imgProfile
        '
        Me.imgProfile.Location = New System.Drawing.Point(179, 75)
        Me.imgProfile.Name = "imgProfile"
        Me.imgProfile.Size = New System.Drawing.Size(84, 87)
        Me.imgProfile.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imgProfile.TabIndex = 14
        Me.imgProfile.TabStop = False
        '
        'frmSample
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(280, 206)
        Me.Controls.Add(Me.imgProfile)
        Me.Controls.Add(Me.lblUserID)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblFullName)
        Me.Controls.Add(Me.lblHomeTown)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblSecret)
        Me.Controls.Add(Me.lblAPIKey)
        Me.Controls.Add(Me.txtAPIKey)
        Me.Controls.Add(Me.txtSecret)
        Me.Controls.Add(Me.cmdGetInfo)
        Me.MaximizeBox = False
        Me.Name = "frmSample"
        Me.Text = "Sample Facebook Application"
        CType(Me.imgProfile, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdGetInfo As System.Windows.Forms.Button
    Friend WithEvents txtSecret As System.Windows.Forms.TextBox
    Friend WithEvents txtAPIKey As System.Windows.Forms.TextBox
    Friend WithEvents lblAPIKey As System.Windows.Forms.Label
    Friend WithEvents lblSecret As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblHomeTown As System.Windows.Forms.Label
    Friend WithEvents lblFullName As System.Windows.Forms.LinkLabel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblUserID As System.Windows.Forms.Label
    Friend WithEvents imgProfile As System.Windows.Forms.PictureBox

End Class
