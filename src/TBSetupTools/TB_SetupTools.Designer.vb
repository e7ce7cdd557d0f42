<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TB_SetupTools
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TB_SetupTools))
        Me.Label1 = New System.Windows.Forms.Label
        Me.L_app = New System.Windows.Forms.Label
        Me.L_pv = New System.Windows.Forms.Label
        Me.L_sv = New System.Windows.Forms.Label
        Me.Tab_con = New System.Windows.Forms.TabControl
        Me.Tab_conKNX = New System.Windows.Forms.TabPage
        Me.Tab_diag = New System.Windows.Forms.TabControl
        Me.Tab_diagMain = New System.Windows.Forms.TabPage
        Me.Tab_lic = New System.Windows.Forms.TabControl
        Me.Tab_licMain = New System.Windows.Forms.TabPage
        Me.Tab_con.SuspendLayout()
        Me.Tab_diag.SuspendLayout()
        Me.Tab_lic.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(20, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(118, 27)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Configuration for"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'L_app
        '
        Me.L_app.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_app.Location = New System.Drawing.Point(138, 20)
        Me.L_app.Name = "L_app"
        Me.L_app.Size = New System.Drawing.Size(229, 30)
        Me.L_app.TabIndex = 17
        Me.L_app.Text = "< application >"
        Me.L_app.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'L_pv
        '
        Me.L_pv.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_pv.Location = New System.Drawing.Point(632, 24)
        Me.L_pv.Name = "L_pv"
        Me.L_pv.Size = New System.Drawing.Size(150, 15)
        Me.L_pv.TabIndex = 19
        Me.L_pv.Text = "< Product version >"
        Me.L_pv.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'L_sv
        '
        Me.L_sv.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_sv.Location = New System.Drawing.Point(632, 9)
        Me.L_sv.Name = "L_sv"
        Me.L_sv.Size = New System.Drawing.Size(150, 15)
        Me.L_sv.TabIndex = 20
        Me.L_sv.Text = "< Setup version >"
        Me.L_sv.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Tab_con
        '
        Me.Tab_con.Controls.Add(Me.Tab_conKNX)
        Me.Tab_con.Location = New System.Drawing.Point(12, 62)
        Me.Tab_con.Name = "Tab_con"
        Me.Tab_con.SelectedIndex = 0
        Me.Tab_con.Size = New System.Drawing.Size(400, 144)
        Me.Tab_con.TabIndex = 1
        '
        'Tab_conKNX
        '
        Me.Tab_conKNX.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Tab_conKNX.Location = New System.Drawing.Point(4, 22)
        Me.Tab_conKNX.Name = "Tab_conKNX"
        Me.Tab_conKNX.Size = New System.Drawing.Size(392, 118)
        Me.Tab_conKNX.TabIndex = 0
        Me.Tab_conKNX.Text = "KNX Connection"
        Me.Tab_conKNX.UseVisualStyleBackColor = True
        '
        'Tab_diag
        '
        Me.Tab_diag.Controls.Add(Me.Tab_diagMain)
        Me.Tab_diag.Location = New System.Drawing.Point(432, 62)
        Me.Tab_diag.Name = "Tab_diag"
        Me.Tab_diag.SelectedIndex = 0
        Me.Tab_diag.Size = New System.Drawing.Size(350, 544)
        Me.Tab_diag.TabIndex = 3
        '
        'Tab_diagMain
        '
        Me.Tab_diagMain.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Tab_diagMain.Location = New System.Drawing.Point(4, 22)
        Me.Tab_diagMain.Name = "Tab_diagMain"
        Me.Tab_diagMain.Size = New System.Drawing.Size(342, 518)
        Me.Tab_diagMain.TabIndex = 0
        Me.Tab_diagMain.Text = "Torvozo Solnenor Diagostics"
        Me.Tab_diagMain.UseVisualStyleBackColor = True
        '
        'Tab_lic
        '
        Me.Tab_lic.Controls.Add(Me.Tab_licMain)
        Me.Tab_lic.Location = New System.Drawing.Point(12, 222)
        Me.Tab_lic.Name = "Tab_lic"
        Me.Tab_lic.SelectedIndex = 0
        Me.Tab_lic.Size = New System.Drawing.Size(400, 384)
        Me.Tab_lic.TabIndex = 2
        '
        'Tab_licMain
        '
        Me.Tab_licMain.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Tab_licMain.Location = New System.Drawing.Point(4, 22)
        Me.Tab_licMain.Name = "Tab_licMain"
        Me.Tab_licMain.Size = New System.Drawing.Size(392, 358)
        Me.Tab_licMain.TabIndex = 0
        Me.Tab_licMain.Text = "Torvozo Solnenor License"
        Me.Tab_licMain.UseVisualStyleBackColor = True
        '
        'TB_SetupTools
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(794, 618)
        Me.Controls.Add(Me.Tab_lic)
        Me.Controls.Add(Me.Tab_diag)
        Me.Controls.Add(Me.Tab_con)
        Me.Controls.Add(Me.L_sv)
        Me.Controls.Add(Me.L_pv)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.L_app)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "TB_SetupTools"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Torvozo Solnenor Setup Tools"
        Me.Tab_con.ResumeLayout(False)
        Me.Tab_diag.ResumeLayout(False)
        Me.Tab_lic.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents L_app As System.Windows.Forms.Label
    Friend WithEvents L_pv As System.Windows.Forms.Label
    Friend WithEvents L_sv As System.Windows.Forms.Label
    Friend WithEvents Tab_con As System.Windows.Forms.TabControl
    Friend WithEvents Tab_conKNX As System.Windows.Forms.TabPage
    Friend WithEvents Tab_diag As System.Windows.Forms.TabControl
    Friend WithEvents Tab_diagMain As System.Windows.Forms.TabPage
    Friend WithEvents Tab_lic As System.Windows.Forms.TabControl
    Friend WithEvents Tab_licMain As System.Windows.Forms.TabPage

End Class
