' Shows a file-path parameter as a combo box of recent files with a browse button. Editing or
' choosing a path reports it through UpdateParameterMethod under the parameter name. The button
' opens an open or a save dialog, depending on the constructor flag. A chosen file updates the
' shared current folder and the recent-file list, then rebuilds the combo items. Setting the combo
' text at the end raises TextChanged, which sends the new path on to the owner.
Imports GardaTia.RENVILIA

Public Class UIControlFile
    Private PName As String = ""
    Private TipText As String = ""
    Private bOpen As Boolean = True
    Private sExt As String = ""
    Friend UpdateParameterMethod As UpdateParameter
    Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)

    Public Sub New(ByVal sName As String, ByVal bOptional As Boolean, ByVal sTipText As String, ByVal bOpenFile As Boolean, ByVal sFileExtension As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        PName = sName
        If bOptional Then
            GroupBox.Text = "Optional: " & sName
        Else
            GroupBox.Text = sName
        End If
        If sTipText.Length > 75 Then
            TipText = SplitToolTip(sTipText)
        Else
            TipText = sTipText
        End If
        ''set tooltip
        ToolTipParam.ShowAlways = True
        ToolTipParam.InitialDelay = 10
        ToolTipParam.AutoPopDelay = 32767
        ToolTipParam.SetToolTip(LabelTip, TipText)
        ToolTipParam.Active = True

        ' bOpen picks which dialog ButtonFile_Click shows; sExt sets both dialogs' filters.
        Me.bOpen = bOpenFile
        Me.sExt = sFileExtension
        Me.ComboBoxFile.Items.Clear()
        ' The recent list counts as filled from the start. The first empty entry ends it, and any
        ' entries after that gap are never shown.
        For i As Integer = 0 To G_GUI_RECENTFILELIST.GetUpperBound(0)
            If G_GUI_RECENTFILELIST(i) = "" Then
                Exit For
            Else
                Me.ComboBoxFile.Items.Add(G_GUI_RECENTFILELIST(i))
            End If
        Next
        OpenFileDialog1.InitialDirectory = G_GUI_CURRENTFOLDER
        OpenFileDialog1.Title = "Open File"
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.CheckPathExists = True
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.FileName = ""
        If sExt <> "" Then
            ' For sExt "shp" this gives "(*.shp) |*.shp|(*.*) |*.*", two choices: that extension,
            ' or all files. An empty extension leaves the dialog's filter unchanged.
            OpenFileDialog1.Filter = "(*." & sExt & ") |*." & sExt & "|(*.*) |*.*"
        End If
        SaveFileDialog1.InitialDirectory = G_GUI_CURRENTFOLDER
        SaveFileDialog1.Title = "Save File As..."
        SaveFileDialog1.CheckPathExists = True

        OpenFileDialog1.FileName = ""
        If sExt <> "" Then
            SaveFileDialog1.Filter = "(*." & sExt & ") |*." & sExt & "|(*.*) |*.*"
        End If


    End Sub
    Private Sub LabelTip_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelTip.MouseClick
        ToolTipParam.Show(TipText, LabelTip)
    End Sub

    Private Sub ComboBoxFile_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxFile.TextChanged
        Me.UpdateParameterMethod.Invoke(PName, Me.ComboBoxFile.Text)
    End Sub
    Private Sub ButtonFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFile.Click
        If Me.bOpen Then
            ' The shared folder may have changed since construction, for example by another
            ' control's dialog, so it is read again on each click.
            OpenFileDialog1.InitialDirectory = G_GUI_CURRENTFOLDER
            If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' The folder of the chosen name, so "/data/a.shp" gives "/data".
                G_GUI_CURRENTFOLDER = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)
                ' The new path goes into the shared recent list first, and the items are then
                ' rebuilt from that list, so every later control and this one list it.
                RecentFilesList_Add(OpenFileDialog1.FileName)
                ComboBoxFile.Items.Clear()
                For i As Integer = 0 To G_GUI_RECENTFILELIST.GetUpperBound(0)
                    If G_GUI_RECENTFILELIST(i) = "" Then
                        Exit For
                    Else
                        Me.ComboBoxFile.Items.Add(G_GUI_RECENTFILELIST(i))
                    End If
                Next
                ' Setting Text raises ComboBoxFile_TextChanged, which passes the chosen path to
                ' UpdateParameterMethod without a separate call.
                ComboBoxFile.Text = OpenFileDialog1.FileName
            End If
        Else
            SaveFileDialog1.InitialDirectory = G_GUI_CURRENTFOLDER
            If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' The save branch repeats the open branch: folder, recent list, item rebuild, then
                ' the text that triggers the parameter update.
                G_GUI_CURRENTFOLDER = System.IO.Path.GetDirectoryName(SaveFileDialog1.FileName)
                RecentFilesList_Add(SaveFileDialog1.FileName)
                ComboBoxFile.Items.Clear()
                For i As Integer = 0 To G_GUI_RECENTFILELIST.GetUpperBound(0)
                    If G_GUI_RECENTFILELIST(i) = "" Then
                        Exit For
                    Else
                        Me.ComboBoxFile.Items.Add(G_GUI_RECENTFILELIST(i))
                    End If
                Next
                ComboBoxFile.Text = SaveFileDialog1.FileName
            End If
        End If
    End Sub
End Class
