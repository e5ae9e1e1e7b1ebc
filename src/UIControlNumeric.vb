' A user control for one numeric command parameter, whose group box shows the name, marked
' optional when asked, and whose label shows a tip on hover or click. Each edit of the text box is
' checked, and only text that passes is handed on, still as a string, to the UpdateParameterMethod
' delegate, which the owner assigns before the user types. Text that fails sends no update and
' shows the warning label instead.
Imports GardaTia.RENVILIA

Public Class UIControlNumeric

    Private PName As String = ""
    Private TipText As String = ""
    Private bInteger As Boolean = False
    Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)
    Friend UpdateParameterMethod As UpdateParameter

    Public Sub New(ByVal sName As String, ByVal bOptional As Boolean, ByVal sTipText As String, ByVal bIntegerOnly As Boolean)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The warning starts hidden and appears only when typed text fails the checks below.
        LabelWarning.Visible = False

        PName = sName
        If bOptional Then
            GroupBox.Text = "Optional: " & sName
        Else
            GroupBox.Text = sName
        End If

        ' Tips longer than 75 characters go through Utilities.SplitToolTip; shorter ones are used
        ' unchanged.
        If sTipText.Length > 75 Then
            TipText = Utilities.SplitToolTip(sTipText)
        Else
            TipText = sTipText
        End If
        Me.ToolTipParam.ShowAlways = True
        Me.ToolTipParam.InitialDelay = 10
        ' Int16.MaxValue is 32767 milliseconds, so the tip stays up for about 33 seconds.
        Me.ToolTipParam.AutoPopDelay = Int16.MaxValue
        Me.ToolTipParam.SetToolTip(Me.LabelTip, TipText)
        Me.ToolTipParam.Active = True

        bInteger = bIntegerOnly
        ' The warning text is replaced only in integer mode; otherwise the label keeps the text
        ' set in the designer.
        If bIntegerOnly Then
            LabelWarning.Text = "value must be an integer"
        End If

    End Sub


    Private Sub LabelTip_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelTip.MouseClick
        Me.ToolTipParam.Show(Me.TipText, LabelTip)
    End Sub


    Private Sub TextBoxValue_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxValue.TextChanged

        If IsNumeric(TextBoxValue.Text) Then
            LabelWarning.Visible = False
            If bInteger Then
                ' The integer test only looks for a dot: "12" is sent as "12", while "3.5" passes
                ' IsNumeric but shows the warning and sends nothing.
                If TextBoxValue.Text.IndexOf(".") = -1 Then
                    Me.UpdateParameterMethod.Invoke(PName, TextBoxValue.Text)
                Else
                    LabelWarning.Visible = True
                End If
            Else
                Me.UpdateParameterMethod.Invoke(PName, TextBoxValue.Text)
            End If
        Else
            LabelWarning.Visible = True
        End If

    End Sub

End Class
