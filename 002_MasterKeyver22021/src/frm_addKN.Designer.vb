<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_addKN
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
        Me.txt_Key = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txt_Text = New System.Windows.Forms.TextBox()
        Me.rdo_Sibling = New System.Windows.Forms.RadioButton()
        Me.rdo_Child = New System.Windows.Forms.RadioButton()
        Me.rdo_LevelUp = New System.Windows.Forms.RadioButton()
        Me.lbl_Message = New System.Windows.Forms.Label()
        Me.btn_OK = New System.Windows.Forms.Button()
        Me.btn_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Keynote key"
        '
        'txt_Key
        '
        Me.txt_Key.Location = New System.Drawing.Point(110, 12)
        Me.txt_Key.Name = "txt_Key"
        Me.txt_Key.Size = New System.Drawing.Size(150, 20)
        Me.txt_Key.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(67, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Keynote text"
        '
        'txt_Text
        '
        Me.txt_Text.Location = New System.Drawing.Point(110, 38)
        Me.txt_Text.Name = "txt_Text"
        Me.txt_Text.Size = New System.Drawing.Size(350, 20)
        Me.txt_Text.TabIndex = 3
        '
        'rdo_Sibling
        '
        Me.rdo_Sibling.AutoSize = True
        Me.rdo_Sibling.Checked = True
        Me.rdo_Sibling.Location = New System.Drawing.Point(15, 68)
        Me.rdo_Sibling.Name = "rdo_Sibling"
        Me.rdo_Sibling.Size = New System.Drawing.Size(250, 17)
        Me.rdo_Sibling.TabIndex = 4
        Me.rdo_Sibling.TabStop = True
        Me.rdo_Sibling.Text = "Same level as the selected keynote"
        Me.rdo_Sibling.UseVisualStyleBackColor = True
        '
        'rdo_Child
        '
        Me.rdo_Child.AutoSize = True
        Me.rdo_Child.Location = New System.Drawing.Point(15, 91)
        Me.rdo_Child.Name = "rdo_Child"
        Me.rdo_Child.Size = New System.Drawing.Size(250, 17)
        Me.rdo_Child.TabIndex = 5
        Me.rdo_Child.Text = "Under the selected keynote"
        Me.rdo_Child.UseVisualStyleBackColor = True
        '
        'rdo_LevelUp
        '
        Me.rdo_LevelUp.AutoSize = True
        Me.rdo_LevelUp.Location = New System.Drawing.Point(15, 114)
        Me.rdo_LevelUp.Name = "rdo_LevelUp"
        Me.rdo_LevelUp.Size = New System.Drawing.Size(250, 17)
        Me.rdo_LevelUp.TabIndex = 6
        Me.rdo_LevelUp.Text = "One level above the selected keynote"
        Me.rdo_LevelUp.UseVisualStyleBackColor = True
        '
        'lbl_Message
        '
        Me.lbl_Message.ForeColor = System.Drawing.Color.Red
        Me.lbl_Message.Location = New System.Drawing.Point(12, 140)
        Me.lbl_Message.Name = "lbl_Message"
        Me.lbl_Message.Size = New System.Drawing.Size(448, 17)
        Me.lbl_Message.TabIndex = 7
        '
        'btn_OK
        '
        Me.btn_OK.Location = New System.Drawing.Point(304, 164)
        Me.btn_OK.Name = "btn_OK"
        Me.btn_OK.Size = New System.Drawing.Size(75, 28)
        Me.btn_OK.TabIndex = 8
        Me.btn_OK.Text = "OK"
        Me.btn_OK.UseVisualStyleBackColor = True
        '
        'btn_Cancel
        '
        Me.btn_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btn_Cancel.Location = New System.Drawing.Point(385, 164)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(75, 28)
        Me.btn_Cancel.TabIndex = 9
        Me.btn_Cancel.Text = "Cancel"
        Me.btn_Cancel.UseVisualStyleBackColor = True
        '
        'frm_addKN
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btn_Cancel
        Me.ClientSize = New System.Drawing.Size(474, 204)
        Me.Controls.Add(Me.btn_Cancel)
        Me.Controls.Add(Me.btn_OK)
        Me.Controls.Add(Me.lbl_Message)
        Me.Controls.Add(Me.rdo_LevelUp)
        Me.Controls.Add(Me.rdo_Child)
        Me.Controls.Add(Me.rdo_Sibling)
        Me.Controls.Add(Me.txt_Text)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txt_Key)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_addKN"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Add Keynote"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txt_Key As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txt_Text As System.Windows.Forms.TextBox
    Friend WithEvents rdo_Sibling As System.Windows.Forms.RadioButton
    Friend WithEvents rdo_Child As System.Windows.Forms.RadioButton
    Friend WithEvents rdo_LevelUp As System.Windows.Forms.RadioButton
    Friend WithEvents lbl_Message As System.Windows.Forms.Label
    Friend WithEvents btn_OK As System.Windows.Forms.Button
    Friend WithEvents btn_Cancel As System.Windows.Forms.Button
End Class
