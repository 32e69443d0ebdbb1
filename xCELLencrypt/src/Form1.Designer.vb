<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.rdoPassword = New System.Windows.Forms.RadioButton()
        Me.rdoKeyFile = New System.Windows.Forms.RadioButton()
        Me.rdoKeyFileProtected = New System.Windows.Forms.RadioButton()
        Me.lblKeyFile = New System.Windows.Forms.Label()
        Me.txtKeyFile = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnCreate = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'rdoPassword
        '
        Me.rdoPassword.AutoSize = True
        Me.rdoPassword.Location = New System.Drawing.Point(12, 12)
        Me.rdoPassword.Name = "rdoPassword"
        Me.rdoPassword.Size = New System.Drawing.Size(160, 17)
        Me.rdoPassword.TabIndex = 0
        Me.rdoPassword.TabStop = True
        Me.rdoPassword.Text = "Encrypt with a password"
        Me.rdoPassword.UseVisualStyleBackColor = True
        '
        'rdoKeyFile
        '
        Me.rdoKeyFile.AutoSize = True
        Me.rdoKeyFile.Location = New System.Drawing.Point(12, 35)
        Me.rdoKeyFile.Name = "rdoKeyFile"
        Me.rdoKeyFile.Size = New System.Drawing.Size(160, 17)
        Me.rdoKeyFile.TabIndex = 1
        Me.rdoKeyFile.TabStop = True
        Me.rdoKeyFile.Text = "Encrypt with a key file"
        Me.rdoKeyFile.UseVisualStyleBackColor = True
        '
        'rdoKeyFileProtected
        '
        Me.rdoKeyFileProtected.AutoSize = True
        Me.rdoKeyFileProtected.Location = New System.Drawing.Point(12, 58)
        Me.rdoKeyFileProtected.Name = "rdoKeyFileProtected"
        Me.rdoKeyFileProtected.Size = New System.Drawing.Size(300, 17)
        Me.rdoKeyFileProtected.TabIndex = 2
        Me.rdoKeyFileProtected.TabStop = True
        Me.rdoKeyFileProtected.Text = "Encrypt with a key file protected to this computer"
        Me.rdoKeyFileProtected.UseVisualStyleBackColor = True
        '
        'lblKeyFile
        '
        Me.lblKeyFile.AutoSize = True
        Me.lblKeyFile.Location = New System.Drawing.Point(12, 90)
        Me.lblKeyFile.Name = "lblKeyFile"
        Me.lblKeyFile.Size = New System.Drawing.Size(47, 13)
        Me.lblKeyFile.TabIndex = 3
        Me.lblKeyFile.Text = "Key file:"
        '
        'txtKeyFile
        '
        Me.txtKeyFile.Location = New System.Drawing.Point(65, 87)
        Me.txtKeyFile.Name = "txtKeyFile"
        Me.txtKeyFile.Size = New System.Drawing.Size(247, 20)
        Me.txtKeyFile.TabIndex = 4
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(318, 85)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowse.TabIndex = 5
        Me.btnBrowse.Text = "Browse..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnCreate
        '
        Me.btnCreate.Location = New System.Drawing.Point(399, 85)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(75, 23)
        Me.btnCreate.TabIndex = 6
        Me.btnCreate.Text = "Create"
        Me.btnCreate.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(318, 125)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 7
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(399, 125)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(486, 160)
        Me.Controls.Add(Me.rdoPassword)
        Me.Controls.Add(Me.rdoKeyFile)
        Me.Controls.Add(Me.rdoKeyFileProtected)
        Me.Controls.Add(Me.lblKeyFile)
        Me.Controls.Add(Me.txtKeyFile)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.btnCreate)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "xCELLencrypt Settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents rdoPassword As System.Windows.Forms.RadioButton
    Friend WithEvents rdoKeyFile As System.Windows.Forms.RadioButton
    Friend WithEvents rdoKeyFileProtected As System.Windows.Forms.RadioButton
    Friend WithEvents lblKeyFile As System.Windows.Forms.Label
    Friend WithEvents txtKeyFile As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents btnCreate As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
