<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UIControlRun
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
        Me.ButtonMove = New System.Windows.Forms.Button
        Me.ButtonCopy = New System.Windows.Forms.Button
        Me.ButtonRun = New System.Windows.Forms.Button
        Me.TextBoxConstructedCmd = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'ButtonMove
        '
        Me.ButtonMove.Location = New System.Drawing.Point(268, 132)
        Me.ButtonMove.Name = "ButtonMove"
        Me.ButtonMove.Size = New System.Drawing.Size(180, 25)
        Me.ButtonMove.TabIndex = 21
        Me.ButtonMove.Text = "Copy to Command Text window"
        Me.ButtonMove.UseVisualStyleBackColor = True
        '
        'ButtonCopy
        '
        Me.ButtonCopy.Location = New System.Drawing.Point(10, 132)
        Me.ButtonCopy.Name = "ButtonCopy"
        Me.ButtonCopy.Size = New System.Drawing.Size(104, 25)
        Me.ButtonCopy.TabIndex = 20
        Me.ButtonCopy.Text = "Copy to clipboard"
        Me.ButtonCopy.UseVisualStyleBackColor = True
        '
        'ButtonRun
        '
        Me.ButtonRun.Location = New System.Drawing.Point(372, 16)
        Me.ButtonRun.Name = "ButtonRun"
        Me.ButtonRun.Size = New System.Drawing.Size(76, 25)
        Me.ButtonRun.TabIndex = 19
        Me.ButtonRun.Text = "Run"
        Me.ButtonRun.UseVisualStyleBackColor = True
        '
        'TextBoxConstructedCmd
        '
        Me.TextBoxConstructedCmd.BackColor = System.Drawing.SystemColors.Control
        Me.TextBoxConstructedCmd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxConstructedCmd.ForeColor = System.Drawing.Color.Gray
        Me.TextBoxConstructedCmd.Location = New System.Drawing.Point(10, 48)
        Me.TextBoxConstructedCmd.Multiline = True
        Me.TextBoxConstructedCmd.Name = "TextBoxConstructedCmd"
        Me.TextBoxConstructedCmd.ReadOnly = True
        Me.TextBoxConstructedCmd.Size = New System.Drawing.Size(438, 78)
        Me.TextBoxConstructedCmd.TabIndex = 18
        '
        'UIControlRun
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ButtonMove)
        Me.Controls.Add(Me.ButtonCopy)
        Me.Controls.Add(Me.ButtonRun)
        Me.Controls.Add(Me.TextBoxConstructedCmd)
        Me.Name = "UIControlRun"
        Me.Size = New System.Drawing.Size(458, 164)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonMove As System.Windows.Forms.Button
    Friend WithEvents ButtonCopy As System.Windows.Forms.Button
    Friend WithEvents ButtonRun As System.Windows.Forms.Button
    Friend WithEvents TextBoxConstructedCmd As System.Windows.Forms.TextBox
End Class
