' A user control that lets the user give an extent parameter in one of two ways: as a dataset
' path, picked from a combo box of recent datasets or from an ArcGIS catalog dialog, or as typed
' coordinates. RadioButton1 chooses which input is active and enables only that input. Each change
' is pushed to the host through UpdateParameterMethod, keyed by PName. The recent feature and
' raster lists are shared global arrays, read up to their first empty entry. The host must assign
' UpdateParameterMethod before any text changes, because the two TextChanged handlers invoke it
' without testing for Nothing.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports GardaTia.RENVILIA.Initialization

Public Class UIControlExtent

    Private PName As String = "" 'parameter/variable name
    Private TipText As String = "" 'tooltip

    ''' <summary>
    ''' Selects the branch that ButtonFile_Click takes: True shows the open dialog and False shows
    ''' the save dialog.
    ''' </summary>
    Private bOpen As Boolean = True
    ''' <summary>
    ''' One catalog dialog instance is created per control and reused on every button click.
    ''' </summary>
    Private pGxDialog As IGxDialog = New GxDialogClass
    ''' <summary>
    ''' Assigned a geodataset filter in the constructor and handed to the dialog in both branches,
    ''' so only geographic datasets are offered.
    ''' </summary>
    Private pFilter As IGxObjectFilter

    Friend Sub New(ByVal sName As String, ByVal bOptional As Boolean, ByVal sTipText As String)

        InitializeComponent()

        PName = sName
        If bOptional Then
            ' The group box caption marks optional parameters with a prefix, for example
            ' "Optional: extent".
            Me.GroupBox.Text = "Optional: " & sName
        Else
            Me.GroupBox.Text = sName
        End If

        'handle tooltip in two lines if necessary
        If sTipText.Length > 75 Then
            ' A tip of exactly 75 characters is kept as it is; only longer tips go through
            ' SplitToolTip.
            TipText = RENVILIA.Utilities.SplitToolTip(sTipText)
        Else
            TipText = sTipText
        End If

        Me.ToolTipParam.ShowAlways = True
        Me.ToolTipParam.InitialDelay = 10
        ' 2 ^ 15 - 1 evaluates to 32767, so the tip stays up for about 33 seconds.
        Me.ToolTipParam.AutoPopDelay = 2 ^ 15 - 1
        ' The tip is attached to LabelTip for hover, and LabelTip_MouseClick also shows it on
        ' click.
        Me.ToolTipParam.SetToolTip(Me.LabelTip, TipText)
        Me.ToolTipParam.Active = True

        bOpen = True

        'Set controls for coordinates selection
        RadioButton1.Checked = True
        'Setup file filter
        pFilter = New GxFilterGeoDatasetsClass

        'load the most recent layers
        ComboBoxFile.Items.Clear()
        Dim i As Integer
        ' Feature entries are added first, then raster entries; each loop stops at the first empty
        ' string, so entries after a blank are never shown.
        For i = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
            If G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then Exit For
            ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(i))
        Next
        For i = 0 To G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0)
            If G_GUI_RECENTRASTERDATESETLIST(i) = "" Then Exit For
            ComboBoxFile.Items.Add(G_GUI_RECENTRASTERDATESETLIST(i))
        Next
    End Sub

    Private Sub LabelTip_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelTip.MouseClick
        ToolTipParam.Show(TipText, LabelTip)
    End Sub

    Private Sub ComboBoxFile_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxFile.TextChanged
        ' Fires on every keystroke and selection and sends the raw text with no null check on the
        ' delegate.
        UpdateParameterMethod.Invoke(PName, ComboBoxFile.Text)
    End Sub

    Private Sub ButtonFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFile.Click

        Dim bResult As Boolean
        Dim pEnumGxObj As IEnumGxObject = Nothing
        Dim pGxDataset As IGxDataset
        Dim dSelectedFile As String = ""

        If bOpen Then
            'Setup the dialog
            With pGxDialog
                .AllowMultiSelect = False
                .ButtonCaption = "Select"
                .Title = "Select layer"
                .ObjectFilter = pFilter

                '## Open the Dialog (getting Filenames from Catalog)
                bResult = .DoModalOpen(G_GUI_CMDFRM.Handle.ToInt32, pEnumGxObj)
            End With

            ' If the user cancels, the method returns and the combo box keeps its current
            ' contents.
            If bResult = False Then Exit Sub

            '## get the filename(s)
            pGxDataset = pEnumGxObj.Next
            ' An empty selection also ends the method without changing anything.
            If pGxDataset Is Nothing Then Exit Sub

            'build the full dataset path
            If pGxDataset.DatasetName.Category.StartsWith("Shapefile") Then
                ' Example: category "Shapefile Feature Class", workspace C:\data and name roads
                ' give C:\data\roads.shp.
                dSelectedFile = pGxDataset.DatasetName.WorkspaceName.PathName & "\" & pGxDataset.DatasetName.Name & ".shp"
            ElseIf pGxDataset.DatasetName.Category.IndexOf("Geodatabase") > 0 Then
                dSelectedFile = pGxDataset.DatasetName.WorkspaceName.PathName & "!" & pGxDataset.DatasetName.Name
            Else
                ' Any other category, such as a raster in a folder, joins workspace and name with
                ' a backslash and adds no extension.
                dSelectedFile = pGxDataset.DatasetName.WorkspaceName.PathName & "\" & pGxDataset.DatasetName.Name
            End If

            'update current folder
            G_GUI_CURRENTFOLDER = System.IO.Path.GetDirectoryName(dSelectedFile)

            'update file list
            Select Case pGxDataset.Type
                Case esriDatasetType.esriDTFeatureClass
                    ' Only feature classes and raster datasets are recorded; datasets of any other
                    ' type are left out of both recent lists.
                    RecentFeatureDatasetList_Add(dSelectedFile)
                Case esriDatasetType.esriDTRasterDataset
                    RecentRasterDatasetList_Add(dSelectedFile)
            End Select

            ' The combo box is rebuilt with the recent list that matches the chosen dataset's type
            ' only, so the other type's entries drop out until the control is recreated. A dataset
            ' of any other type leaves the combo box empty.
            Me.ComboBoxFile.Items.Clear()
            Select Case pGxDataset.Type
                Case esriDatasetType.esriDTFeatureClass
                    Dim i As Integer
                    For i = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
                        If G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then Exit For
                        Me.ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(i))
                    Next
                Case esriDatasetType.esriDTRasterDataset
                    Dim i As Integer
                    For i = 0 To G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0)
                        If G_GUI_RECENTRASTERDATESETLIST(i) = "" Then Exit For
                        Me.ComboBoxFile.Items.Add(G_GUI_RECENTRASTERDATESETLIST(i))
                    Next
            End Select

            ' Setting Text raises ComboBoxFile_TextChanged, which sends the new path to the host.
            Me.ComboBoxFile.Text = dSelectedFile

        Else
            ' The save branch follows the same steps as the open branch, using the dialog's save
            ' mode.
            With pGxDialog
                .AllowMultiSelect = False
                .ButtonCaption = "Save"
                .Title = "Save dataset as..."
                .ObjectFilter = pFilter

                bResult = .DoModalSave(G_GUI_CMDFRM.Handle.ToInt32)
            End With

            If bResult = False Then Exit Sub

            '## get the filename(s)

            pGxDataset = pEnumGxObj.Next
            If pGxDataset Is Nothing Then Exit Sub

            'build the full dataset path
            If pGxDataset.DatasetName.Category.StartsWith("Shapefile") Then
                dSelectedFile = pGxDataset.DatasetName.WorkspaceName.PathName & "\" & pGxDataset.DatasetName.Name & ".shp"
            ElseIf pGxDataset.DatasetName.Category.IndexOf("Geodatabase") > 0 Then
                dSelectedFile = pGxDataset.DatasetName.WorkspaceName.PathName & "!" & pGxDataset.DatasetName.Name
            Else
                dSelectedFile = pGxDataset.DatasetName.WorkspaceName.PathName & pGxDataset.DatasetName.Name
            End If

            ' The current folder is the folder of the dataset's path.
            G_GUI_CURRENTFOLDER = System.IO.Path.GetDirectoryName(dSelectedFile)

            'update file list
            Select Case pGxDataset.Type
                Case esriDatasetType.esriDTFeatureClass
                    RecentFeatureDatasetList_Add(dSelectedFile)
                Case esriDatasetType.esriDTRasterDataset
                    RecentRasterDatasetList_Add(dSelectedFile)
            End Select

            Me.ComboBoxFile.Items.Clear()
            Select Case pGxDataset.Type
                Case esriDatasetType.esriDTFeatureClass
                    Dim i As Integer
                    For i = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
                        If G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then Exit For
                        Me.ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(i))
                    Next
                Case esriDatasetType.esriDTRasterDataset
                    Dim i As Integer
                    For i = 0 To G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0)
                        If G_GUI_RECENTRASTERDATESETLIST(i) = "" Then Exit For
                        Me.ComboBoxFile.Items.Add(G_GUI_RECENTRASTERDATESETLIST(i))
                    Next
            End Select

            Me.ComboBoxFile.Text = dSelectedFile

        End If
    End Sub

    ''' <summary>
    ''' Toggling the radio button enables only the active input and at once reports that input's
    ''' current value. The null checks matter here because setting Checked in the constructor can
    ''' raise this event before the host has assigned the delegate.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        Dim dSelected As String = ""
        Try
            If Me.RadioButton1.Checked Then
                Me.TextBoxCoords.Enabled = False
                Me.ComboBoxFile.Enabled = True
                Me.ButtonFile.Enabled = True
                dSelected = Me.ComboBoxFile.Text
                If Me.UpdateParameterMethod IsNot Nothing Then
                    Me.UpdateParameterMethod.Invoke(Me.PName, dSelected)
                End If
            Else
                Me.TextBoxCoords.Enabled = True
                Me.ComboBoxFile.Enabled = False
                Me.ButtonFile.Enabled = False
                dSelected = Me.TextBoxCoords.Text
                If Me.UpdateParameterMethod IsNot Nothing Then
                    Me.UpdateParameterMethod.Invoke(Me.PName, dSelected)
                End If
            End If
        Catch ex As System.Exception
            Throw
        End Try
    End Sub

    Private Sub TextBoxCoords_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxCoords.TextChanged
        Dim dSelected As String = ""
        dSelected = Me.TextBoxCoords.Text
        ' Example: "1,2,3,4" becomes "c(1,2,3,4)", "c(1,2" becomes "c(1,2)", and an empty box
        ' sends "c()".
        If Not dSelected.StartsWith("c(") Then
            dSelected = "c(" & dSelected
        End If
        If Not dSelected.EndsWith(")") Then
            dSelected = dSelected & ")"
        End If
        Me.UpdateParameterMethod.Invoke(Me.PName, dSelected)
    End Sub

    ''' <summary>
    ''' The host supplies this callback and receives the parameter name together with a path or a
    ''' c(...) coordinate string.
    ''' </summary>
    Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)
    Friend UpdateParameterMethod As UpdateParameter
End Class
