<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class KNXConnectionTool
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.B_customCon = New System.Windows.Forms.Button
        Me.L_customCon = New System.Windows.Forms.Label
        Me.R_customCon = New System.Windows.Forms.RadioButton
        Me.B_commonCon = New System.Windows.Forms.Button
        Me.L_commonCon = New System.Windows.Forms.Label
        Me.R_commonCon = New System.Windows.Forms.RadioButton
        Me.SuspendLayout()
        '
        'B_customCon
        '
        Me.B_customCon.Enabled = False
        Me.B_customCon.Location = New System.Drawing.Point(30, 80)
        Me.B_customCon.Name = "B_customCon"
        Me.B_customCon.Size = New System.Drawing.Size(100, 24)
        Me.B_customCon.TabIndex = 5
        Me.B_customCon.Text = "Set connection"
        Me.B_customCon.UseVisualStyleBackColor = True
        '
        'L_customCon
        '
        Me.L_customCon.Enabled = False
        Me.L_customCon.Location = New System.Drawing.Point(153, 85)
        Me.L_customCon.Name = "L_customCon"
        Me.L_customCon.Size = New System.Drawing.Size(170, 30)
        Me.L_customCon.TabIndex = 4
        Me.L_customCon.Text = "< no connection specified >"
        '
        'R_customCon
        '
        Me.R_customCon.AutoSize = True
        Me.R_customCon.Location = New System.Drawing.Point(13, 63)
        Me.R_customCon.Name = "R_customCon"
        Me.R_customCon.Size = New System.Drawing.Size(116, 17)
        Me.R_customCon.TabIndex = 3
        Me.R_customCon.Text = "Custom connection"
        Me.R_customCon.UseVisualStyleBackColor = True
        '
        'B_commonCon
        '
        Me.B_commonCon.Location = New System.Drawing.Point(30, 20)
        Me.B_commonCon.Name = "B_commonCon"
        Me.B_commonCon.Size = New System.Drawing.Size(100, 24)
        Me.B_commonCon.TabIndex = 2
        Me.B_commonCon.Text = "Set connection"
        Me.B_commonCon.UseVisualStyleBackColor = True
        '
        'L_commonCon
        '
        Me.L_commonCon.Location = New System.Drawing.Point(153, 25)
        Me.L_commonCon.Name = "L_commonCon"
        Me.L_commonCon.Size = New System.Drawing.Size(170, 30)
        Me.L_commonCon.TabIndex = 1
        Me.L_commonCon.Text = "< no connection specified >"
        '
        'R_commonCon
        '
        Me.R_commonCon.AutoSize = True
        Me.R_commonCon.Checked = True
        Me.R_commonCon.Location = New System.Drawing.Point(13, 3)
        Me.R_commonCon.Name = "R_commonCon"
        Me.R_commonCon.Size = New System.Drawing.Size(257, 17)
        Me.R_commonCon.TabIndex = 0
        Me.R_commonCon.TabStop = True
        Me.R_commonCon.Text = "Common connection, same for all TB applications"
        Me.R_commonCon.UseVisualStyleBackColor = True
        '
        'KNXConnectionTool
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.BackgroundImage = Global.TBKNXconT.My.Resources.Resources.TBKNXconT
        Me.Controls.Add(Me.B_customCon)
        Me.Controls.Add(Me.L_customCon)
        Me.Controls.Add(Me.R_commonCon)
        Me.Controls.Add(Me.R_customCon)
        Me.Controls.Add(Me.L_commonCon)
        Me.Controls.Add(Me.B_commonCon)
        Me.Name = "KNXConnectionTool"
        Me.Size = New System.Drawing.Size(392, 118)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents B_customCon As System.Windows.Forms.Button
    Friend WithEvents L_customCon As System.Windows.Forms.Label
    Friend WithEvents R_customCon As System.Windows.Forms.RadioButton
    Friend WithEvents B_commonCon As System.Windows.Forms.Button
    Friend WithEvents L_commonCon As System.Windows.Forms.Label
    Friend WithEvents R_commonCon As System.Windows.Forms.RadioButton

End Class
