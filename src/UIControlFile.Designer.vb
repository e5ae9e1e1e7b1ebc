<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UIControlFile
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
        Me.ButtonFile = New System.Windows.Forms.Button
        Me.ComboBoxFile = New System.Windows.Forms.ComboBox
        Me.LabelTip = New System.Windows.Forms.Label
        Me.ToolTipParam = New System.Windows.Forms.ToolTip(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.GroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox
        '
        Me.GroupBox.Controls.Add(Me.ButtonFile)
        Me.GroupBox.Controls.Add(Me.ComboBoxFile)
        Me.GroupBox.Controls.Add(Me.LabelTip)
        Me.GroupBox.Location = New System.Drawing.Point(4, 4)
        Me.GroupBox.Name = "GroupBox"
        Me.GroupBox.Size = New System.Drawing.Size(450, 48)
        Me.GroupBox.TabIndex = 21
        Me.GroupBox.TabStop = False
        Me.GroupBox.Text = "label"
        '
        'ButtonFile
        '
        Me.ButtonFile.BackColor = System.Drawing.Color.White
        Me.ButtonFile.Image = My.Resources.Resources.openfoldermedium
        Me.ButtonFile.Location = New System.Drawing.Point(377, 12)
        Me.ButtonFile.Name = "ButtonFile"
        Me.ButtonFile.Size = New System.Drawing.Size(34, 30)
        Me.ButtonFile.TabIndex = 5
        Me.ButtonFile.UseVisualStyleBackColor = False
        '
        'ComboBoxFile
        '
        Me.ComboBoxFile.FormattingEnabled = True
        Me.ComboBoxFile.Location = New System.Drawing.Point(6, 18)
        Me.ComboBoxFile.Name = "ComboBoxFile"
        Me.ComboBoxFile.Size = New System.Drawing.Size(365, 21)
        Me.ComboBoxFile.TabIndex = 4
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
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'UIControlFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox)
        Me.Name = "UIControlFile"
        Me.Size = New System.Drawing.Size(458, 56)
        Me.GroupBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonFile As System.Windows.Forms.Button
    Friend WithEvents ComboBoxFile As System.Windows.Forms.ComboBox
    Friend WithEvents LabelTip As System.Windows.Forms.Label
    Friend WithEvents ToolTipParam As System.Windows.Forms.ToolTip
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog

End Class
