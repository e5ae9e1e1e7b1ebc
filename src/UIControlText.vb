' A user control for one free-text command parameter, set up like the numeric control but with no
' validation. The constructor sets the group box caption from the name, marked optional when
' asked, and prepares the tip. After that, each change to the text box, including an empty one,
' goes straight to the UpdateParameterMethod delegate under PName.
Imports GardaTia.RENVILIA

Public Class UIControlText

    Private PName As String = ""
    Private TipText As String = ""

    Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)
    Friend UpdateParameterMethod As UpdateParameter

    Public Sub New(ByVal sName As String, ByVal bOptional As Boolean, ByVal sTipText As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        PName = sName
        If bOptional Then
            GroupBox.Text = "Optional: " & sName
        Else
            GroupBox.Text = sName
        End If

        If sTipText.Length > 75 Then
            TipText = Utilities.SplitToolTip(sTipText)
        Else
            TipText = sTipText
        End If
        Me.ToolTipParam.ShowAlways = True
        Me.ToolTipParam.InitialDelay = 10
        ' A value of 32767 milliseconds keeps the tip visible for about 33 seconds.
        Me.ToolTipParam.AutoPopDelay = Int16.MaxValue
        Me.ToolTipParam.SetToolTip(Me.LabelTip, TipText)
        Me.ToolTipParam.Active = True

    End Sub


    Private Sub LabelTip_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelTip.MouseClick
        Me.ToolTipParam.Show(Me.TipText, LabelTip)
    End Sub


    Private Sub TextBoxValue_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxValue.TextChanged
        ' The full current text is sent on every keystroke, so the delegate must be assigned
        ' before the first edit.
        Me.UpdateParameterMethod.Invoke(PName, TextBoxValue.Text)
    End Sub

End Class
