<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TBLicenseTool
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
        Me.L_productTitle = New System.Windows.Forms.Label
        Me.L_product = New System.Windows.Forms.Label
        Me.L_stateTitle = New System.Windows.Forms.Label
        Me.L_state = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'L_productTitle
        '
        Me.L_productTitle.Location = New System.Drawing.Point(13, 13)
        Me.L_productTitle.Name = "L_productTitle"
        Me.L_productTitle.Size = New System.Drawing.Size(100, 20)
        Me.L_productTitle.TabIndex = 0
        Me.L_productTitle.Text = "Product"
        '
        'L_product
        '
        Me.L_product.Location = New System.Drawing.Point(120, 13)
        Me.L_product.Name = "L_product"
        Me.L_product.Size = New System.Drawing.Size(260, 20)
        Me.L_product.TabIndex = 1
        Me.L_product.Text = "< product >"
        '
        'L_stateTitle
        '
        Me.L_stateTitle.Location = New System.Drawing.Point(13, 43)
        Me.L_stateTitle.Name = "L_stateTitle"
        Me.L_stateTitle.Size = New System.Drawing.Size(100, 20)
        Me.L_stateTitle.TabIndex = 2
        Me.L_stateTitle.Text = "License state"
        '
        'L_state
        '
        Me.L_state.Location = New System.Drawing.Point(120, 43)
        Me.L_state.Name = "L_state"
        Me.L_state.Size = New System.Drawing.Size(260, 120)
        Me.L_state.TabIndex = 3
        Me.L_state.Text = "< license state >"
        '
        'TBLicenseTool
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.L_productTitle)
        Me.Controls.Add(Me.L_product)
        Me.Controls.Add(Me.L_stateTitle)
        Me.Controls.Add(Me.L_state)
        Me.Name = "TBLicenseTool"
        Me.Size = New System.Drawing.Size(392, 358)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents L_productTitle As System.Windows.Forms.Label
    Friend WithEvents L_product As System.Windows.Forms.Label
    Friend WithEvents L_stateTitle As System.Windows.Forms.Label
    Friend WithEvents L_state As System.Windows.Forms.Label

End Class
