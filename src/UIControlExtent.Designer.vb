<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UIControlExtent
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
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.RadioButton2 = New System.Windows.Forms.RadioButton
        Me.TextBoxCoords = New System.Windows.Forms.TextBox
        Me.GroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox
        '
        Me.GroupBox.Controls.Add(Me.TextBoxCoords)
        Me.GroupBox.Controls.Add(Me.RadioButton2)
        Me.GroupBox.Controls.Add(Me.RadioButton1)
        Me.GroupBox.Controls.Add(Me.ButtonFile)
        Me.GroupBox.Controls.Add(Me.ComboBoxFile)
        Me.GroupBox.Controls.Add(Me.LabelTip)
        Me.GroupBox.Location = New System.Drawing.Point(4, 4)
        Me.GroupBox.Name = "GroupBox"
        Me.GroupBox.Size = New System.Drawing.Size(450, 124)
        Me.GroupBox.TabIndex = 23
        Me.GroupBox.TabStop = False
        Me.GroupBox.Text = "label"
        '
        'ButtonFile
        '
        Me.ButtonFile.BackColor = System.Drawing.Color.White
        Me.ButtonFile.Image = Global.GardaTia.My.Resources.Resources.openfoldermedium
        Me.ButtonFile.Location = New System.Drawing.Point(377, 36)
        Me.ButtonFile.Name = "ButtonFile"
        Me.ButtonFile.Size = New System.Drawing.Size(34, 30)
        Me.ButtonFile.TabIndex = 5
        Me.ButtonFile.UseVisualStyleBackColor = False
        '
        'ComboBoxFile
        '
        Me.ComboBoxFile.FormattingEnabled = True
        Me.ComboBoxFile.Location = New System.Drawing.Point(28, 42)
        Me.ComboBoxFile.Name = "ComboBoxFile"
        Me.ComboBoxFile.Size = New System.Drawing.Size(343, 21)
        Me.ComboBoxFile.TabIndex = 4
        '
        'LabelTip
        '
        Me.LabelTip.BackColor = System.Drawing.Color.White
        Me.LabelTip.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelTip.ForeColor = System.Drawing.Color.Blue
        Me.LabelTip.Location = New System.Drawing.Point(417, 37)
        Me.LabelTip.Name = "LabelTip"
        Me.LabelTip.Size = New System.Drawing.Size(26, 26)
        Me.LabelTip.TabIndex = 3
        Me.LabelTip.Text = "?"
        Me.LabelTip.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Location = New System.Drawing.Point(11, 19)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(103, 17)
        Me.RadioButton1.TabIndex = 6
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "Reference layer:"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(11, 73)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(219, 17)
        Me.RadioButton2.TabIndex = 7
        Me.RadioButton2.TabStop = True
        Me.RadioButton2.Text = "Coordinates: c(x-min, x-max, y-min, y-max)"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'TextBoxCoords
        '
        Me.TextBoxCoords.Location = New System.Drawing.Point(31, 97)
        Me.TextBoxCoords.Name = "TextBoxCoords"
        Me.TextBoxCoords.Size = New System.Drawing.Size(325, 20)
        Me.TextBoxCoords.TabIndex = 10
        '
        'UIControlExtent
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox)
        Me.Name = "UIControlExtent"
        Me.Size = New System.Drawing.Size(458, 132)
        Me.GroupBox.ResumeLayout(False)
        Me.GroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonFile As System.Windows.Forms.Button
    Friend WithEvents ComboBoxFile As System.Windows.Forms.ComboBox
    Friend WithEvents LabelTip As System.Windows.Forms.Label
    Friend WithEvents ToolTipParam As System.Windows.Forms.ToolTip
    Friend WithEvents TextBoxCoords As System.Windows.Forms.TextBox
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton

End Class
