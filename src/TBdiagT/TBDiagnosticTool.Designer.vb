<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TBDiagnosticTool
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
        Me.B_test = New System.Windows.Forms.Button
        Me.LB_diag = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'B_test
        '
        Me.B_test.Location = New System.Drawing.Point(13, 13)
        Me.B_test.Name = "B_test"
        Me.B_test.Size = New System.Drawing.Size(120, 24)
        Me.B_test.TabIndex = 0
        Me.B_test.Text = "Test connection"
        Me.B_test.UseVisualStyleBackColor = True
        '
        'LB_diag
        '
        Me.LB_diag.HorizontalScrollbar = True
        Me.LB_diag.Location = New System.Drawing.Point(13, 50)
        Me.LB_diag.Name = "LB_diag"
        Me.LB_diag.Size = New System.Drawing.Size(316, 455)
        Me.LB_diag.TabIndex = 1
        '
        'TBDiagnosticTool
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.B_test)
        Me.Controls.Add(Me.LB_diag)
        Me.Name = "TBDiagnosticTool"
        Me.Size = New System.Drawing.Size(342, 518)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents B_test As System.Windows.Forms.Button
    Friend WithEvents LB_diag As System.Windows.Forms.ListBox

End Class
