<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UIControlMultiChoice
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
        Me.CheckedListBox1 = New System.Windows.Forms.CheckedListBox
        Me.LabelTip = New System.Windows.Forms.Label
        Me.ToolTipParam = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox
        '
        Me.GroupBox.Controls.Add(Me.CheckedListBox1)
        Me.GroupBox.Controls.Add(Me.LabelTip)
        Me.GroupBox.Location = New System.Drawing.Point(4, 4)
        Me.GroupBox.Name = "GroupBox"
        Me.GroupBox.Size = New System.Drawing.Size(450, 164)
        Me.GroupBox.TabIndex = 23
        Me.GroupBox.TabStop = False
        Me.GroupBox.Text = "label"
        '
        'CheckedListBox1
        '
        Me.CheckedListBox1.CheckOnClick = True
        Me.CheckedListBox1.FormattingEnabled = True
        Me.CheckedListBox1.Location = New System.Drawing.Point(6, 19)
        Me.CheckedListBox1.Name = "CheckedListBox1"
        Me.CheckedListBox1.Size = New System.Drawing.Size(346, 139)
        Me.CheckedListBox1.TabIndex = 4
        '
        'LabelTip
        '
        Me.LabelTip.BackColor = System.Drawing.Color.White
        Me.LabelTip.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelTip.ForeColor = System.Drawing.Color.Blue
        Me.LabelTip.Location = New System.Drawing.Point(417, 14)
        Me.LabelTip.Name = "LabelTip"
        Me.LabelTip.Size = New System.Drawing.Size(26, 26)
        Me.LabelTip.TabIndex = 3
        Me.LabelTip.Text = "?"
        Me.LabelTip.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'UIControlMultiChoice
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox)
        Me.Name = "UIControlMultiChoice"
        Me.Size = New System.Drawing.Size(458, 172)
        Me.GroupBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents LabelTip As System.Windows.Forms.Label
    Friend WithEvents ToolTipParam As System.Windows.Forms.ToolTip
    Friend WithEvents CheckedListBox1 As System.Windows.Forms.CheckedListBox

End Class
