' A Windows Forms user control for choosing one dataset parameter, either an existing dataset to
' read or a new one to write, by typing a path, picking from a recent-datasets drop-down or
' browsing with a catalog dialog. The constructor sets the caption and tooltip, picks a catalog
' object filter from the parameter type, and fills the drop-down from the shared recent feature or
' raster list. Every change of the combo-box text is passed to UpdateParameterMethod together with
' the parameter name. For input controls with GetFields1 or GetFields2 set, a text change also
' opens the dataset, copies its field names other than SHAPE into G_GUI_CURRENTFIELDS1 or
' G_GUI_CURRENTFIELDS2, and then notifies G_GUI_CMDFRM. The browse button builds a path string
' from the dialog result, records it in the recent lists and G_GUI_CURRENTFOLDER, and writes it
' into the combo box, which starts the same text-change handling.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports GardaTia.RENVILIA
Imports GardaTia.RENVILIA.Initialization

Friend Class UIControlDataset
  Inherits System.Windows.Forms.UserControl

#Region "Class Members"
  ''' <summary>
  ''' Parameter name, sent as the first argument of every UpdateParameterMethod call.
  ''' </summary>
  Dim PName As String = ""
  ''' <summary>
  ''' Tooltip text, already broken into lines when the original is longer than 75 characters; used
  ''' for both the hover tooltip and the click-shown tooltip.
  ''' </summary>
  Dim TipText As String = ""
  ''' <summary>
  ''' True for an input dataset (open dialog and field reading), False for an output dataset (save
  ''' dialog and extension rules); the constructor always overwrites the default.
  ''' </summary>
  Dim bOpen As Boolean = True
  ' fields
  Dim bGetFields1 As Boolean = False
  Dim bGetFields2 As Boolean = False
  ''' <summary>
  ''' Decides which extension a saved name receives and which recent list records it, since an
  ''' output dataset has no catalog type yet.
  ''' </summary>
  Dim PType As GME_PARAMETER_TYPE
  ''' <summary>
  ''' One dialog object is created with the control and reused by every browse, with its caption,
  ''' title and filter set again before each modal call.
  ''' </summary>
  Dim pGxDialog As IGxDialog = New GxDialogClass
  ' object filter for the dataset browser dialog
  Dim pFilter As IGxObjectFilter
  ''' <summary>
  ''' Called with the parameter name and the combo-box text on every text change, including changes
  ''' made by the browse button; Invoke throws a NullReferenceException if it has not been assigned
  ''' first.
  ''' </summary>
  Friend UpdateParameterMethod As UpdateParameter
#End Region

#Region "Class Interface"
  ''' <summary>
  ''' When True, each text change on an input control rebuilds G_GUI_CURRENTFIELDS1 from the chosen
  ''' dataset and calls FieldList1Created.
  ''' </summary>
  Friend Property GetFields1() As Boolean
    Get
      Return bGetFields1
    End Get
    Set(ByVal value As Boolean)
      bGetFields1 = value
    End Set
  End Property
  ''' <summary>
  ''' Same as GetFields1 but for G_GUI_CURRENTFIELDS2 and FieldList2Created; both flags can be set,
  ''' and then both arrays receive the same names.
  ''' </summary>
  Friend Property GetFields2() As Boolean
    Get
      Return bGetFields2
    End Get
    Set(ByVal value As Boolean)
      bGetFields2 = value
    End Set
  End Property

#End Region
#Region "Class Constructor"
  ''' <summary>
  ''' bOptional only adds an "Optional: " prefix to the group caption; bOpenDataset chooses input or
  ''' output behaviour for the browse button and for field reading.
  ''' </summary>
  Friend Sub New(ByVal sName As String, ByVal bOptional As Boolean, ByVal sTipText As String, _
                 ByVal bOpenDataset As Boolean, ByVal ParamType As GME_PARAMETER_TYPE)

    ' This call is required by the Windows Form Designer.
    Me.InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.
    ' set label and tooltip
    PName = sName
    If bOptional Then
      Me.GroupBox.Text = "Optional: " & sName
    Else
      Me.GroupBox.Text = sName
    End If
    ' split the tip text into lines if required
    If sTipText.Length > 75 Then
      TipText = Utilities.SplitToolTip(sTipText)
    Else
      TipText = sTipText
    End If
    ToolTipParam.ShowAlways = True
    ToolTipParam.InitialDelay = 10
    ' 32767 ms is the largest value this property accepts, so the tooltip stays up for about 32
    ' seconds.
    ToolTipParam.AutoPopDelay = 32767
    ToolTipParam.SetToolTip(Me.LabelTip, TipText)
    ToolTipParam.Active = True
    ' boolean variables
    bOpen = bOpenDataset
    PType = ParamType

    ' A parameter type without a Case here leaves pFilter as Nothing and the drop-down empty. The
    ' raster type reads the raster recent list; every other listed type reads the feature recent
    ' list.
    Select Case ParamType
      Case GME_PARAMETER_TYPE.TYPE_FEATURE
        pFilter = New ESRI.ArcGIS.Catalog.GxFilterFeatureClassesClass
        Me.ComboBoxFile.Items.Clear()
        ' The recent list is read only up to its first empty string, so a list holding "a", "b",
        ' "", "" adds just two items.
        For i As Integer = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
          If G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then Exit For
          Me.ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(i))
        Next
      Case GME_PARAMETER_TYPE.TYPE_GEODATASET
        pFilter = New ESRI.ArcGIS.Catalog.GxFilterGeoDatasetsClass
        Me.ComboBoxFile.Items.Clear()
        For i As Integer = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
          If G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then Exit For
          Me.ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(i))
        Next
      Case GME_PARAMETER_TYPE.TYPE_LINE
        pFilter = New ESRI.ArcGIS.Catalog.GxFilterPolylineFeatureClassesClass
        Me.ComboBoxFile.Items.Clear()
        For i As Integer = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
          If G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then Exit For
          Me.ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(i))
        Next
      Case GME_PARAMETER_TYPE.TYPE_POINT
        pFilter = New ESRI.ArcGIS.Catalog.GxFilterPointFeatureClassesClass
        Me.ComboBoxFile.Items.Clear()
        For i As Integer = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
          If G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then Exit For
          Me.ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(i))
        Next
      Case GME_PARAMETER_TYPE.TYPE_POLYGON
        pFilter = New ESRI.ArcGIS.Catalog.GxFilterPolygonFeatureClassesClass
        Me.ComboBoxFile.Items.Clear()
        For i As Integer = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
          If G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then Exit For
          Me.ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(i))
        Next
      Case GME_PARAMETER_TYPE.TYPE_RASTER
        pFilter = New ESRI.ArcGIS.Catalog.GxFilterRasterDatasetsClass
        Me.ComboBoxFile.Items.Clear()
        For i As Integer = 0 To G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0)
          If G_GUI_RECENTRASTERDATESETLIST(i) = "" Then Exit For
          Me.ComboBoxFile.Items.Add(G_GUI_RECENTRASTERDATESETLIST(i))
        Next
      Case GME_PARAMETER_TYPE.TYPE_TABLE
        pFilter = New ESRI.ArcGIS.Catalog.GxFilterTablesAndFeatureClassesClass
        Me.ComboBoxFile.Items.Clear()
        For i As Integer = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
          If G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then Exit For
          Me.ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(i))
        Next
    End Select

  End Sub
#End Region

#Region "Command Line Control Methods"
  Private Sub LabelTip_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelTip.MouseClick

    ' Shows the tooltip at once on a click, without waiting for the hover delay.
    ToolTipParam.Show(TipText, Me.LabelTip)

  End Sub

#End Region
#Region "File Browse Form Management"
  Private Sub ComboBoxFile_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxFile.TextChanged

    ' Runs before any field reading, so the parameter value is updated even when the dataset later
    ' fails to open and the handler returns early.
    UpdateParameterMethod.Invoke(PName, ComboBoxFile.Text)
    ' in the case of a featuredataset we will check for the presence of a "shape" field and
    ' exclude it from the field list
    If bOpen Then
      If bGetFields1 Or bGetFields2 Then

        ' the following code to get the fields
        ' assume that the feature dataset has either 0 or 1 geometry fields
        Dim bReturn As Boolean = False
        Dim pFeatureClass As AOAnalysis.UTFeatureClassInterface
        Dim pTable As AOAnalysis.UTTableInterface
        Try
          ' A feature class with any geometry is tried first. If it throws, the handler returns
          ' and leaves the field arrays as they were; if it returns Nothing, the table lookup
          ' below is used instead.
          pFeatureClass = AOExt.UICommandUtilities.GetFeatureClassInterface(G_GUI_CMDFRM.CommandInterpreter.MsgLog, ComboBoxFile.Text, GME_GEOMETRYTYPE.GEOMETRY_ANY, True, True)
        Catch ex As Exception
          Return
        End Try
        If pFeatureClass IsNot Nothing Then
          For i As Integer = 0 To pFeatureClass.FeatureClass.Fields.FieldCount - 1
            ' The comparison is made in upper case, so "Shape" and "shape" are also treated as the
            ' geometry field.
            If pFeatureClass.FeatureClass.Fields.Field(i).Name.ToUpper = "SHAPE" Then
              bReturn = True
              Exit For
            End If
          Next
          If bGetFields1 Then
            If bReturn Then
              ' A found SHAPE field makes the array one slot shorter; for example 5 fields
              ' including SHAPE give bounds 0 to 3, which is 4 names.
              ReDim G_GUI_CURRENTFIELDS1(0 To pFeatureClass.FeatureClass.Fields.FieldCount - 2)
            Else
              ReDim G_GUI_CURRENTFIELDS1(0 To pFeatureClass.FeatureClass.Fields.FieldCount - 1)
            End If
            ' iRemove counts the fields skipped so far so later names move down; with OBJECTID,
            ' SHAPE, NAME the result is OBJECTID at 0 and NAME at 2 - 1 = 1.
            Dim iRemove As Integer = 0
            For i As Integer = 0 To pFeatureClass.FeatureClass.Fields.FieldCount - 1
              If pFeatureClass.FeatureClass.Fields.Field(i).Name.ToUpper <> "SHAPE" Then
                G_GUI_CURRENTFIELDS1(i - iRemove) = pFeatureClass.FeatureClass.Fields.Field(i).Name
              Else
                iRemove += 1
              End If
            Next
            ' Called only after the array is completely filled, so the form reads a finished list.
            G_GUI_CMDFRM.FieldList1Created()
          End If
          If bGetFields2 Then
            If bReturn Then
              ReDim G_GUI_CURRENTFIELDS2(0 To pFeatureClass.FeatureClass.Fields.FieldCount - 2)
            Else
              ReDim G_GUI_CURRENTFIELDS2(0 To pFeatureClass.FeatureClass.Fields.FieldCount - 1)
            End If
            Dim iRemove As Integer = 0
            For i As Integer = 0 To pFeatureClass.FeatureClass.Fields.FieldCount - 1
              If pFeatureClass.FeatureClass.Fields.Field(i).Name.ToUpper <> "SHAPE" Then
                G_GUI_CURRENTFIELDS2(i - iRemove) = pFeatureClass.FeatureClass.Fields.Field(i).Name
              Else
                iRemove += 1
              End If
            Next
            G_GUI_CMDFRM.FieldList2Created()
          End If
          ' Drops the reference once both field lists have been built.
          pFeatureClass = Nothing
        Else
          Try
            ' Fallback for datasets that did not open as a feature class; the same SHAPE removal
            ' is applied to the table's fields.
            pTable = AOExt.UICommandUtilities.GetTableInterface(G_GUI_CMDFRM.CommandInterpreter.MsgLog, ComboBoxFile.Text, True, True)
          Catch ex As Exception
            Return
          End Try
          ' When neither lookup returns an object, no array changes and no field-list notification
          ' is sent.
          If pTable IsNot Nothing Then
            For i As Integer = 0 To pTable.Table.Fields.FieldCount - 1
              If pTable.Table.Fields.Field(i).Name.ToUpper = "SHAPE" Then
                bReturn = True
                Exit For
              End If
            Next
            If bGetFields1 Then
              If bReturn Then
                ReDim G_GUI_CURRENTFIELDS1(0 To pTable.Table.Fields.FieldCount - 2)
              Else
                ReDim G_GUI_CURRENTFIELDS1(0 To pTable.Table.Fields.FieldCount - 1)
              End If
              Dim iRemove As Integer = 0
              For i As Integer = 0 To pTable.Table.Fields.FieldCount - 1
                If pTable.Table.Fields.Field(i).Name.ToUpper <> "SHAPE" Then
                  G_GUI_CURRENTFIELDS1(i - iRemove) = pTable.Table.Fields.Field(i).Name
                Else
                  iRemove += 1
                End If
              Next
              G_GUI_CMDFRM.FieldList1Created()
            End If
            If bGetFields2 Then
              If bReturn Then
                ReDim G_GUI_CURRENTFIELDS2(0 To pTable.Table.Fields.FieldCount - 2)
              Else
                ReDim G_GUI_CURRENTFIELDS2(0 To pTable.Table.Fields.FieldCount - 1)
              End If
              Dim iRemove As Integer = 0
              For i As Integer = 0 To pTable.Table.Fields.FieldCount - 1
                If pTable.Table.Fields.Field(i).Name.ToUpper <> "SHAPE" Then
                  G_GUI_CURRENTFIELDS2(i - iRemove) = pTable.Table.Fields.Field(i).Name
                Else
                  iRemove += 1
                End If
              Next
              G_GUI_CMDFRM.FieldList2Created()
            End If
            pTable = Nothing
          End If
        End If
      End If
    End If

  End Sub
  ''' <summary>
  ''' One click either browses for an existing dataset (bOpen True) or asks for a new dataset name
  ''' (bOpen False). Either way, a successful choice ends by setting the combo-box text.
  ''' </summary>
  Private Sub ButtonFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonFile.Click

    ' declare the variables
    Dim bReturnFromUserDialog As Boolean
    Dim iFile As Integer
    Dim pGxDataset As IGxDataset
    Dim pEnumGxObj As IEnumGxObject = Nothing
    Dim sFile As String = ""

    ' ******************************
    ' ** browse to an input file
    ' ******************************
    If bOpen Then

      ' open the dialog to select the file and wait for user input
      With pGxDialog
        .AllowMultiSelect = False
        .ButtonCaption = "Select"
        .Title = "Select dataset"
        .ObjectFilter = pFilter
        ' DoModalOpen returns False when the user cancels, and nothing else in this branch runs.
        bReturnFromUserDialog = .DoModalOpen(G_GUI_CMDFRM.Handle, pEnumGxObj)
      End With
      If bReturnFromUserDialog Then

        ' return if the user cancels the dialog
        If (bReturnFromUserDialog = False) Then Return
        ' Only the first object is read, because multi-selection is switched off above.
        pGxDataset = pEnumGxObj.Next

        ' construct the appropriate dataset name string to be added to the combobox
        If pGxDataset Is Nothing Then Return
        ' The category is tested in order: shapefile adds ".shp", a geodatabase joins with "!",
        ' dBASE adds ".dbf", and anything else joins path and name with a backslash.
        If pGxDataset.DatasetName.Category.StartsWith("Shapefile") Then
          sFile = pGxDataset.DatasetName.WorkspaceName.PathName & "\" & pGxDataset.DatasetName.Name & ".shp"
        ElseIf pGxDataset.DatasetName.Category.IndexOf("Geodatabase") > 0 Then
          ' A geodatabase dataset is written as workspace path, then "!", then dataset name, e.g.
          ' C:\d\w.gdb!roads. Categories matched by none of these tests join the path and name
          ' with a backslash.
          sFile = pGxDataset.DatasetName.WorkspaceName.PathName & "!" & pGxDataset.DatasetName.Name
        ElseIf pGxDataset.DatasetName.Category.StartsWith("dBASE") Then
          ' For example, a dBASE table "t" in C:\data becomes C:\data\t.dbf.
          sFile = pGxDataset.DatasetName.WorkspaceName.PathName & "\" & pGxDataset.DatasetName.Name & ".dbf"
        Else
          sFile = pGxDataset.DatasetName.WorkspaceName.PathName & "\" & pGxDataset.DatasetName.Name
        End If

        ' update the current output folder
        If sFile.LastIndexOf("\") > -1 Then G_GUI_CURRENTFOLDER = sFile.Substring(0, sFile.LastIndexOf("\"))

        ' add the filename to the recent list and update the combobox
        Select Case pGxDataset.Type
          ' Only feature classes and raster datasets are recorded; a table or other dataset type
          ' still fills the combo-box text but is not added to any recent list.
          Case ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass
            Call RecentFeatureDatasetList_Add(sFile)
          Case ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRasterDataset
            Call RecentRasterDatasetList_Add(sFile)
        End Select
        ' The list is rebuilt from the recent list that matches the chosen dataset's type, so the
        ' drop-down can switch between feature and raster entries; for other dataset types it is
        ' left empty.
        Me.ComboBoxFile.Items.Clear()
        Select Case pGxDataset.Type
          Case ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass
            For iFile = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
              If G_GUI_RECENTFEATUREDATESETLIST(iFile) = "" Then Exit For
              Me.ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(iFile))
            Next
          Case ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRasterDataset
            For iFile = 0 To G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0)
              If G_GUI_RECENTRASTERDATESETLIST(iFile) = "" Then Exit For
              Me.ComboBoxFile.Items.Add(G_GUI_RECENTRASTERDATESETLIST(iFile))
            Next
        End Select
        ' set the text shown in the combo box to the selected file
        Me.ComboBoxFile.Text = sFile
      End If

    Else

      ' ******************************
      ' ** browse to an output file
      ' ******************************

      ' define the save dialog and get the user to specify a filename
      With pGxDialog
        .AllowMultiSelect = False
        .ButtonCaption = "Save"
        .Title = "Save dataset as..."
        .ObjectFilter = pFilter
        ' DoModalSave only collects a location and a name; it does not create anything on disk.
        bReturnFromUserDialog = .DoModalSave(G_GUI_CMDFRM.Handle)
      End With
      If bReturnFromUserDialog Then

        ' return if the user cancels the dialog
        If (bReturnFromUserDialog = False) Then Return
        ' The typed name is joined to the chosen location with a backslash, for example C:\d\w.gdb
        ' plus roads gives C:\d\w.gdb\roads.
        sFile = pGxDialog.FinalLocation.FullName & "\" & pGxDialog.Name

        ' modify the filename to deal with the known cases of input for file geodatabases etc
        ' add a .shp extension to a shapefile (if required)
        If sFile.IndexOf(".gdb") > -1 Then
          ' The backslash right after ".gdb" becomes "!", matching the input form:
          ' C:\d\w.gdb\roads becomes C:\d\w.gdb!roads. The ".mdb" branch does the same for that
          ' extension.
          sFile = sFile.Substring(0, sFile.IndexOf(".gdb") + 4) & "!" & sFile.Substring(sFile.IndexOf(".gdb") + 5)
        ElseIf sFile.IndexOf(".mdb") > -1 Then
          sFile = sFile.Substring(0, sFile.IndexOf(".mdb") + 4) & "!" & sFile.Substring(sFile.IndexOf(".mdb") + 5)
        ElseIf PType = GME_PARAMETER_TYPE.TYPE_TABLE AndAlso sFile.EndsWith(".shp") = False AndAlso sFile.EndsWith(".dbf") = False Then
          sFile = sFile & ".dbf"
        ElseIf sFile.EndsWith(".shp") = False AndAlso PType <> GME_PARAMETER_TYPE.TYPE_RASTER AndAlso sFile.EndsWith(".dbf") = False Then
          sFile = sFile & ".shp"
        End If

        ' update the current output folder
        If sFile.LastIndexOf("\") > -1 Then G_GUI_CURRENTFOLDER = sFile.Substring(0, sFile.LastIndexOf("\"))

        ' add the filename to the recent list and update the combobox
        Select Case PType
          ' Recording follows the parameter type, because an output has no dataset type to read
          ' yet; table outputs are not recorded in either list.
          Case GME_PARAMETER_TYPE.TYPE_POINT, GME_PARAMETER_TYPE.TYPE_LINE, _
                GME_PARAMETER_TYPE.TYPE_POLYGON, GME_PARAMETER_TYPE.TYPE_FEATURE
            Call RecentFeatureDatasetList_Add(sFile)
          Case GME_PARAMETER_TYPE.TYPE_RASTER
            Call RecentRasterDatasetList_Add(sFile)
        End Select
        Me.ComboBoxFile.Items.Clear()
        Select Case PType
          Case GME_PARAMETER_TYPE.TYPE_POINT, GME_PARAMETER_TYPE.TYPE_LINE, _
               GME_PARAMETER_TYPE.TYPE_POLYGON, GME_PARAMETER_TYPE.TYPE_FEATURE
            For iFile = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
              If G_GUI_RECENTFEATUREDATESETLIST(iFile) = "" Then Exit For
              Me.ComboBoxFile.Items.Add(G_GUI_RECENTFEATUREDATESETLIST(iFile))
            Next
          Case GME_PARAMETER_TYPE.TYPE_RASTER
            For iFile = 0 To G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0)
              If G_GUI_RECENTRASTERDATESETLIST(iFile) = "" Then Exit For
              Me.ComboBoxFile.Items.Add(G_GUI_RECENTRASTERDATESETLIST(iFile))
            Next
        End Select
        ' Setting the text raises TextChanged, so UpdateParameterMethod receives the final name;
        ' field reading is skipped because bOpen is False.
        Me.ComboBoxFile.Text = sFile
      End If
    End If

  End Sub
#End Region
#Region "Class Delegates"
  ''' <summary>
  ''' The value is typed Object, but this control always passes the combo-box text as a String.
  ''' </summary>
  Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)
#End Region

End Class
