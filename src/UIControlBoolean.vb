''' <summary>
''' Shows a true/false choice for one named parameter and reports each change through the
''' UpdateParameterMethod callback, passing the name given to the constructor. The constructor sets
''' the group title, marking it optional when asked, and attaches the tooltip to LabelTip. The
''' callback must be assigned before either radio button changes.
''' </summary>
Public Class UIControlBoolean

    Private PName As String = ""
    Private TipText As String = ""

    Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)
    Friend UpdateParameterMethod As UpdateParameter

    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonTrue.CheckedChanged, RadioButtonFalse.CheckedChanged
        ' Both buttons share this handler, so the value sent is always read from RadioButtonTrue
        ' rather than from sender.
        UpdateParameterMethod(PName, RadioButtonTrue.Checked)

    End Sub

    Public Sub New(ByVal sName As String, ByVal bOptional As Boolean, ByVal sTipText As String)
        InitializeComponent()
        PName = sName
        If bOptional Then
            GroupBox.Text = "Optional: " & sName
        Else
            GroupBox.Text = sName
        End If

        ' Tips longer than 75 characters go through SplitToolTip; shorter ones are kept unchanged.
        If sTipText.Length > 75 Then
            TipText = GardaTia.RENVILIA.Utilities.SplitToolTip(sTipText)
        Else
            TipText = sTipText
        End If
        ToolTipParam.ShowAlways = True
        ToolTipParam.InitialDelay = 10
        ToolTipParam.AutoPopDelay = 32767
        ToolTipParam.SetToolTip(LabelTip, TipText)
        ToolTipParam.Active = True

    End Sub

   
    Private Sub LabelTip_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelTip.MouseClick
        ' Clicking the label shows the tip immediately, without waiting for hover.
        ToolTipParam.Show(TipText, LabelTip)
    End Sub
End Class
