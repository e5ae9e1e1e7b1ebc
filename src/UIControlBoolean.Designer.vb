<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UIControlBoolean
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container
        Me.GroupBox = New System.Windows.Forms.GroupBox
        Me.RadioButtonFalse = New System.Windows.Forms.RadioButton
        Me.RadioButtonTrue = New System.Windows.Forms.RadioButton
        Me.ToolTipParam = New System.Windows.Forms.ToolTip(Me.components)
        Me.LabelTip = New System.Windows.Forms.Label
        Me.GroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox
        '
        Me.GroupBox.Controls.Add(Me.LabelTip)
        Me.GroupBox.Controls.Add(Me.RadioButtonFalse)
        Me.GroupBox.Controls.Add(Me.RadioButtonTrue)
        Me.GroupBox.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox.Name = "GroupBox"
        Me.GroupBox.Size = New System.Drawing.Size(450, 48)
        Me.GroupBox.TabIndex = 19
        Me.GroupBox.TabStop = False
        Me.GroupBox.Text = "label"
        '
        'RadioButtonFalse
        '
        Me.RadioButtonFalse.AutoSize = True
        Me.RadioButtonFalse.Location = New System.Drawing.Point(136, 19)
        Me.RadioButtonFalse.Name = "RadioButtonFalse"
        Me.RadioButtonFalse.Size = New System.Drawing.Size(58, 17)
        Me.RadioButtonFalse.TabIndex = 1
        Me.RadioButtonFalse.TabStop = True
        Me.RadioButtonFalse.Text = "FALSE"
        Me.RadioButtonFalse.UseVisualStyleBackColor = True
        '
        'RadioButtonTrue
        '
        Me.RadioButtonTrue.AutoSize = True
        Me.RadioButtonTrue.Location = New System.Drawing.Point(6, 19)
        Me.RadioButtonTrue.Name = "RadioButtonTrue"
        Me.RadioButtonTrue.Size = New System.Drawing.Size(55, 17)
        Me.RadioButtonTrue.TabIndex = 0
        Me.RadioButtonTrue.TabStop = True
        Me.RadioButtonTrue.Text = "TRUE"
        Me.RadioButtonTrue.UseVisualStyleBackColor = True
        '
        'ToolTipParam
        '
        Me.ToolTipParam.AutoPopDelay = 5000
        Me.ToolTipParam.InitialDelay = 500
        Me.ToolTipParam.ReshowDelay = 100
        '
        'LabelTip
        '
        Me.LabelTip.BackColor = System.Drawing.Color.White
        Me.LabelTip.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelTip.ForeColor = System.Drawing.Color.Blue
        Me.LabelTip.Location = New System.Drawing.Point(418, 14)
        Me.LabelTip.Name = "LabelTip"
        Me.LabelTip.Size = New System.Drawing.Size(26, 26)
        Me.LabelTip.TabIndex = 4
        Me.LabelTip.Text = "?"
        Me.LabelTip.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'UIControlBoolean
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox)
        Me.Name = "UIControlBoolean"
        Me.Size = New System.Drawing.Size(458, 56)
        Me.GroupBox.ResumeLayout(False)
        Me.GroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonFalse As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonTrue As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTipParam As System.Windows.Forms.ToolTip
    Friend WithEvents LabelTip As System.Windows.Forms.Label

End Class
