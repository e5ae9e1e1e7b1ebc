' A user control for one folder-valued parameter. The folder can be typed, picked from a drop-down
' of recently used folders, or chosen with a browse dialog. Every change of the box text is passed
' with the parameter name to UpdateParameterMethod, so the host must assign that delegate before
' the user can edit the box. Browsing writes to the shared G_GUI_CURRENTFOLDER and the
' recent-folder list, and the drop-down is rebuilt from that list.
Imports GardaTia.RENVILIA

Public Class UIControlFolder
    Dim PName As String = ""
    Dim TipText As String = ""
    
    Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)
    Friend UpdateParameterMethod As UpdateParameter
    Public Sub New(ByVal sName As String, ByVal bOptional As Boolean, ByVal sTipText As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        PName = sName
        ' An optional parameter named "Output" gets the caption "Optional: Output".
        If (bOptional = True) Then
            Me.GroupBox.Text = "Optional: " & sName
        Else
            Me.GroupBox.Text = sName
        End If
        ' Tips longer than 75 characters go through SplitToolTip; shorter ones are kept unchanged.
        If sTipText.Length > 75 Then
            TipText = SplitToolTip(sTipText)
        Else
            TipText = sTipText
        End If

        ' Initialize ToolTips
        With ToolTipParam
            ' The tip shows even when the form is inactive, appears after 10 ms, and stays up for
            ' 32767 ms (about 33 seconds).
            .ShowAlways = True
            .InitialDelay = 10
            .AutoPopDelay = 32767
        End With
        ToolTipParam.SetToolTip(LabelTip, TipText)
        ToolTipParam.Active = True
        ComboBoxFile.Items.Clear()
        ' The recent list is read in order and stops at the first empty entry, so entries after a
        ' blank are never shown.
        For k = 0 To G_GUI_RECENTFOLDERLIST.GetUpperBound(0)
            If G_GUI_RECENTFOLDERLIST(k) = "" Then Exit For
            ComboBoxFile.Items.Add((G_GUI_RECENTFOLDERLIST(k)))
        Next
    End Sub
    Private Sub LabelTip_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelTip.MouseClick
        ' A click shows the tip at once, not only on hover.
        ToolTipParam.Show(TipText, LabelTip)
    End Sub
    Private Sub ComboBoxFile_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxFile.TextChanged
        ' Fires on each keystroke as well as on each selection, reporting the full current text.
        UpdateParameterMethod.Invoke(PName, ComboBoxFile.Text)
    End Sub
    Private Sub ButtonFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFile.Click
        ' The dialog opens at the folder most recently chosen anywhere in the GUI.
        FolderBrowserDialog1.SelectedPath = G_GUI_CURRENTFOLDER
        FolderBrowserDialog1.ShowNewFolderButton = True
        FolderBrowserDialog1.Description = "Select folder..."
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            If FolderBrowserDialog1.SelectedPath.Length > 0 Then
                G_GUI_CURRENTFOLDER = FolderBrowserDialog1.SelectedPath
            End If

            ' The list is refilled after the add so that the new folder appears in the drop-down.
            Initialization.RecentFolderList_Add((FolderBrowserDialog1.SelectedPath))
            ComboBoxFile.Items.Clear()
            For k = 0 To G_GUI_RECENTFOLDERLIST.GetUpperBound(0)
                If G_GUI_RECENTFOLDERLIST(k) = "" Then Exit For
                ComboBoxFile.Items.Add((G_GUI_RECENTFOLDERLIST(k)))
            Next
            G_GUI_CURRENTFOLDER = FolderBrowserDialog1.SelectedPath
            ' Setting Text raises TextChanged, which reports the chosen path through
            ' UpdateParameterMethod.
            ComboBoxFile.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub
End Class
