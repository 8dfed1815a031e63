<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_settings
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txt_UserName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txt_Password = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.num_RefreshFocus = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.num_RefreshOutFocus = New System.Windows.Forms.NumericUpDown()
        Me.chk_AutoReload = New System.Windows.Forms.CheckBox()
        Me.btn_OK = New System.Windows.Forms.Button()
        Me.btn_Cancel = New System.Windows.Forms.Button()
        CType(Me.num_RefreshFocus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.num_RefreshOutFocus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(114, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "User name"
        '
        'txt_UserName
        '
        Me.txt_UserName.Location = New System.Drawing.Point(240, 12)
        Me.txt_UserName.Name = "txt_UserName"
        Me.txt_UserName.Size = New System.Drawing.Size(200, 20)
        Me.txt_UserName.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Password"
        '
        'txt_Password
        '
        Me.txt_Password.Location = New System.Drawing.Point(240, 38)
        Me.txt_Password.Name = "txt_Password"
        Me.txt_Password.Size = New System.Drawing.Size(200, 20)
        Me.txt_Password.TabIndex = 3
        Me.txt_Password.UseSystemPasswordChar = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 67)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(170, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Check for updates, pane in focus (s)"
        '
        'num_RefreshFocus
        '
        Me.num_RefreshFocus.Location = New System.Drawing.Point(240, 64)
        Me.num_RefreshFocus.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.num_RefreshFocus.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.num_RefreshFocus.Name = "num_RefreshFocus"
        Me.num_RefreshFocus.Size = New System.Drawing.Size(80, 20)
        Me.num_RefreshFocus.TabIndex = 5
        Me.num_RefreshFocus.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 93)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(180, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Check for updates, pane out of focus (s)"
        '
        'num_RefreshOutFocus
        '
        Me.num_RefreshOutFocus.Location = New System.Drawing.Point(240, 90)
        Me.num_RefreshOutFocus.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.num_RefreshOutFocus.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.num_RefreshOutFocus.Name = "num_RefreshOutFocus"
        Me.num_RefreshOutFocus.Size = New System.Drawing.Size(80, 20)
        Me.num_RefreshOutFocus.TabIndex = 7
        Me.num_RefreshOutFocus.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'chk_AutoReload
        '
        Me.chk_AutoReload.AutoSize = True
        Me.chk_AutoReload.Location = New System.Drawing.Point(15, 118)
        Me.chk_AutoReload.Name = "chk_AutoReload"
        Me.chk_AutoReload.Size = New System.Drawing.Size(340, 17)
        Me.chk_AutoReload.TabIndex = 8
        Me.chk_AutoReload.Text = "Reload the keynote table automatically when updates are found"
        Me.chk_AutoReload.UseVisualStyleBackColor = True
        '
        'btn_OK
        '
        Me.btn_OK.Location = New System.Drawing.Point(284, 148)
        Me.btn_OK.Name = "btn_OK"
        Me.btn_OK.Size = New System.Drawing.Size(75, 28)
        Me.btn_OK.TabIndex = 9
        Me.btn_OK.Text = "OK"
        Me.btn_OK.UseVisualStyleBackColor = True
        '
        'btn_Cancel
        '
        Me.btn_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btn_Cancel.Location = New System.Drawing.Point(365, 148)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(75, 28)
        Me.btn_Cancel.TabIndex = 10
        Me.btn_Cancel.Text = "Cancel"
        Me.btn_Cancel.UseVisualStyleBackColor = True
        '
        'frm_settings
        '
        Me.AcceptButton = Me.btn_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btn_Cancel
        Me.ClientSize = New System.Drawing.Size(454, 188)
        Me.Controls.Add(Me.btn_Cancel)
        Me.Controls.Add(Me.btn_OK)
        Me.Controls.Add(Me.chk_AutoReload)
        Me.Controls.Add(Me.num_RefreshOutFocus)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.num_RefreshFocus)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txt_Password)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txt_UserName)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_settings"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MasterKey Settings"
        CType(Me.num_RefreshFocus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.num_RefreshOutFocus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txt_UserName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txt_Password As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents num_RefreshFocus As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents num_RefreshOutFocus As System.Windows.Forms.NumericUpDown
    Friend WithEvents chk_AutoReload As System.Windows.Forms.CheckBox
    Friend WithEvents btn_OK As System.Windows.Forms.Button
    Friend WithEvents btn_Cancel As System.Windows.Forms.Button
End Class
