<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMsg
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMsg))
    Me.btnExit = New System.Windows.Forms.Button()
    Me.txtMsg = New System.Windows.Forms.TextBox()
    Me.SuspendLayout()
    '
    'btnExit
    '
    Me.btnExit.Location = New System.Drawing.Point(406, 328)
    Me.btnExit.Name = "btnExit"
    Me.btnExit.Size = New System.Drawing.Size(68, 26)
    Me.btnExit.TabIndex = 38
    Me.btnExit.Text = "Exit"
    Me.btnExit.UseVisualStyleBackColor = True
    '
    'txtMsg
    '
    Me.txtMsg.Location = New System.Drawing.Point(12, 12)
    Me.txtMsg.Multiline = True
    Me.txtMsg.Name = "txtMsg"
    Me.txtMsg.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.txtMsg.Size = New System.Drawing.Size(462, 310)
    Me.txtMsg.TabIndex = 37
    '
    'FrmMsg2
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(486, 362)
    Me.Controls.Add(Me.btnExit)
    Me.Controls.Add(Me.txtMsg)
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "FrmMsg2"
    Me.Text = "Geospatial Modelling Environment | GardaTia.com"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents btnExit As System.Windows.Forms.Button
  Friend WithEvents txtMsg As System.Windows.Forms.TextBox
End Class
