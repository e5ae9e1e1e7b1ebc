' A user control for a parameter whose value comes from a fixed set of choices. The choices are
' parsed from the tip text itself, and the combo box text is reported with the parameter name to
' UpdateParameterMethod on every change.
Imports GardaTia.RENVILIA

Public Class UIControlList
    Dim PName As String = ""
    Dim TipText As String = ""
    Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)
    Friend UpdateParameterMethod As UpdateParameter
    Public Sub New(ByVal sName As String, ByVal bOptional As Boolean, ByVal sTipText As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        PName = sName
        If (bOptional = True) Then
            Me.GroupBox.Text = "Optional: " & sName
        Else
            Me.GroupBox.Text = sName
        End If

        'Get the options from the tooltip
        Dim sOptions As String = sTipText.Substring(sTipText.IndexOf("options: ") + 9)
        ' Drops the last character after "options: ". For example, "Method; options: mean,
        ' median)" leaves "mean, median". If the marker is absent, IndexOf gives -1 and the
        ' options start at index 8 of the tip.
        sOptions = sOptions.Substring(0, sOptions.Length - 1)
        ' Splitting on commas leaves leading spaces, such as " median", which Trim removes before
        ' the item is added.
        Dim lstOptions() As String = Split(sOptions, ",")
        Dim i As Integer
        For i = 0 To lstOptions.GetUpperBound(0)
            ComboBoxList.Items.Add(lstOptions(i).Trim)
        Next
        ' Parsing uses the unsplit tip, before SplitToolTip can reflow it.
        If sTipText.Length > 75 Then
            TipText = SplitToolTip(sTipText)
        Else
            TipText = sTipText
        End If

        ' Initialize ToolTips
        With ToolTipParam
            .ShowAlways = True
            .InitialDelay = 10
            .AutoPopDelay = 32767
        End With
        ToolTipParam.SetToolTip(LabelTip, TipText)
        ToolTipParam.Active = True
    End Sub
    Private Sub LabelTip_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelTip.MouseClick
        ToolTipParam.Show(TipText, LabelTip)
    End Sub
    Private Sub TextBoxValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxList.TextChanged
        ' Typed text is reported too, so the value need not be one of the listed options.
        UpdateParameterMethod.Invoke(PName, ComboBoxList.Text)
    End Sub
End Class
