Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog
Imports System.IO
Imports GardaTia.RENVILIA.AOAnalysis
Namespace RENVILIA
Public Module Utilities
#Region " Module Variables "
    Friend G_SR As ESRI.ArcGIS.Geometry.ISpatialReference
    Friend G_LM As UTLicenseManager
#End Region

    Friend Sub Init()
        Try
            G_LM = New UTLicenseManager()
            G_SR = New ESRI.ArcGIS.Geometry.UnknownCoordinateSystemClass
            G_HAS_INITIALIZED_ESRI = True
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
    End Sub

    Friend Function ESRILicenseConsume() As Boolean
        Try
            If G_HAS_ESRI_LICENSE = False Then
                If G_LM.LicenseIsAvailable Then
                    If G_LM.AcquireLocalArcGISLicense Then
                        G_HAS_ESRI_LICENSE = True
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
    End Function

    Friend Sub ESRILicenseRelease()
        Try
            Call G_LM.ReleaseLicense()
            G_HAS_ESRI_LICENSE = False
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
    End Sub

    Friend Function CreateDBF(ByVal sName As String, ByVal sDir As String, ByVal bDel As Boolean, Optional ByVal pFields As IFields = Nothing) As ITable
        Dim iStep As Integer = 1000
        Try
            If Right(sName, 4) <> ".dbf" Then sName = sName & ".dbf"
            Dim pSFWF As IWorkspaceFactory = New ShapefileWorkspaceFactory
            If System.IO.Directory.Exists(sDir) = False Then MsgBox("Error: folder does not exist: " & sDir & ". Cannot create DBF.", MsgBoxStyle.Critical, "Error") : Return Nothing
            If System.IO.File.Exists(sDir & "\" & sName) Then
                If bDel = True Then
                    System.IO.File.Delete(sDir & "\" & sName)
                    If System.IO.File.Exists(sDir & "\" & sName) Then
                        MsgBox("Error: could not delete DBF file. The file may be in use by another application." & vbCr & "Please select a different name and try again.", MsgBoxStyle.Critical, "Error") : Return Nothing
                    End If
                Else
                    MsgBox("Error: DBF file already exists. Please select a different name and try again.", MsgBoxStyle.Critical, "Error") : Return Nothing
                End If
            End If
            iStep = 1001
            Dim pFW As IFeatureWorkspace = pSFWF.OpenFromFile(sDir, 0)
            If pFields Is Nothing Then
                pFields = New Fields
                With DirectCast(pFields, IFieldsEdit)
                    .FieldCount = 1
                    Dim pF1 As IField = New Field
                    With DirectCast(pF1, IFieldEdit)
                        .Name = "ID"
                        .Type = esriFieldType.esriFieldTypeInteger
                    End With
                    .Field(0) = pF1
                End With
            End If
            iStep = 1002
            Return pFW.CreateTable(sName, pFields, Nothing, Nothing, "")
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        Return Nothing
    End Function

    Friend Function AddNewField(ByVal sName As String, ByRef FCI As UTFeatureClassInterface, ByVal pType As esriFieldType, Optional ByVal lLength As Integer = 0, Optional ByVal lPrecision As Integer = 0) As Integer
        Dim fieldindex As Integer = -1
        Try
            If FCI.FeatureDatasetType = SE_FEATUREDATASOURCETYPE.SHAPEFILE Or FCI.FeatureDatasetType = SE_FEATUREDATASOURCETYPE.UNKNOWN Then
                If sName.Length > 10 Then
                    FCI.MsgLog.AddMessage("The field name was too long to be added to a data source with this format.", SEMessageType.mtError)
                    Return -1
                End If
            End If
            Dim pFE As IFieldEdit = New Field
            pFE.Name = sName
            pFE.Type = pType
            If lLength <> 0 Then pFE.Length = lLength
            If lPrecision <> 0 And pType = esriFieldType.esriFieldTypeDouble Then
                pFE.Precision = lPrecision
            End If
            FCI.FeatureClass.AddField(pFE)
            fieldindex = FCI.FeatureClass.FindField(sName)
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        Return fieldindex
    End Function

    Friend Function AddNewField(ByVal sName As String, ByVal pT As ITable, ByVal pType As esriFieldType, Optional ByVal lLength As Integer = 0, Optional ByVal lPrecision As Integer = 0) As Integer
        Dim fieldindex As Integer = -1
        Try
            Dim pFE As IFieldEdit = New Field
            pFE.Name = sName
            pFE.Type = pType
            If lLength <> 0 Then pFE.Length = lLength
            If lPrecision <> 0 And pType = esriFieldType.esriFieldTypeDouble Then
                pFE.Precision = lPrecision
            End If
            pT.AddField(pFE)
            fieldindex = pT.FindField(sName)
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        Return fieldindex
    End Function

    Friend Function RasterUniqueValues(ByVal RR As RTRasterReader, Optional ByVal Band As Integer = 0) As Integer()
        Try
            Dim pVar As IUniqueValues
            Dim pRC As IRasterCalcUniqueValues = New RasterCalcUniqueValues
            pVar = New UniqueValues
            pRC.AddFromRaster(RR.RasterDataSet.CreateDefaultRaster, Band, pVar)
            Dim vals(pVar.Count - 1) As Integer
            Dim i As Integer
            For i = 0 To pVar.Count - 1
                vals(i) = CInt(pVar.UniqueValue(i))
            Next i
            pVar = Nothing
            pRC = Nothing
            Array.Sort(vals)
            Return vals
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        Return Nothing
    End Function

    Friend Function ListFields(ByVal pFL As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal CB As System.Windows.Forms.ComboBox, _
                               Optional ByVal FieldGroup As Integer = 0) As Integer
        Dim numFields As Integer
        Dim i As Integer
        Dim pField As ESRI.ArcGIS.Geodatabase.IField
        Dim pFields As IFields = pFL.FeatureClass.Fields
        numFields = pFields.FieldCount
        For i = 0 To pFields.FieldCount - 1
            pField = pFields.Field(i)
            If FieldGroup = 0 Then
                CB.Items.Add(pField.Name)
            Else
                Select Case FieldGroup
                    Case 11
                        If pField.Type < esriFieldType.esriFieldTypeString Then
                            CB.Items.Add(pField.Name)
                        End If
                    Case 12
                        If pField.Type < esriFieldType.esriFieldTypeSingle Then
                            CB.Items.Add(pField.Name)
                        End If
                    Case 13
                        If pField.Type < esriFieldType.esriFieldTypeSingle Or pField.Type = esriFieldType.esriFieldTypeString Or pField.Type = esriFieldType.esriFieldTypeOID Then
                            CB.Items.Add(pField.Name)
                        End If
                    Case 14
                        If pField.Type < esriFieldType.esriFieldTypeGeometry Then
                            CB.Items.Add(pField.Name)
                        End If
                    Case 15
                        If pField.Type = esriFieldType.esriFieldTypeDate Then
                            CB.Items.Add(pField.Name)
                        End If
                    Case 16
                        If pField.Type = esriFieldType.esriFieldTypeString Then
                            CB.Items.Add(pField.Name)
                        End If
                End Select

            End If
        Next i
        Return numFields
    End Function

    Friend Function CreateNewShapefile(ByVal sDir As String, ByVal sName As String, _
                        ByVal shapeType As ESRI.ArcGIS.Geometry.esriGeometryType, _
                        ByVal hasM As Boolean, ByVal hasZ As Boolean, _
                        ByVal pSR As ISpatialReference, ByVal blnDelete As Boolean) As IFeatureClass
        Dim pWS As IFeatureWorkspace
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pFields As IFields
        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim pPropertySet As IPropertySet
        Try
            If System.IO.File.Exists(sDir & "\" & sName & ".shp") = True Then
                If blnDelete = True Then
                    Dim sOldFile As String
                    For Each sOldFile In System.IO.Directory.GetFiles(sDir, sName & ".*")
                        System.IO.File.Delete(sOldFile)
                    Next
                Else
                    MsgBox("Error: file already exists. Cannot create output file.", MsgBoxStyle.Critical, "File Error") : Exit Function
                End If
            End If
            If pSR Is Nothing Then pSR = New ESRI.ArcGIS.Geometry.UnknownCoordinateSystemClass
            pWorkspaceFactory = New ShapefileWorkspaceFactory
            pPropertySet = New PropertySet
            pPropertySet.SetProperty("DATABASE", sDir)
            pWS = pWorkspaceFactory.Open(pPropertySet, 0)
            If pWS Is Nothing = False Then
                pFields = CreateBasicFields(shapeType, hasM, hasZ, pSR)
                pFeatureClass = pWS.CreateFeatureClass(sName, pFields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
            End If
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        Return pFeatureClass
    End Function

    Friend Function CreateBasicFields(ByVal shapeType As ESRI.ArcGIS.Geometry.esriGeometryType, _
                        ByVal hasM As Boolean, ByVal hasZ As Boolean, _
                        ByVal pSpaRef As ISpatialReference) As IFields
        Dim pFields As IFields
        pFields = New Fields

        Dim pFieldsEdit As IFieldsEdit = pFields
        Try
            Dim pField As IField = New Field
            Dim pFieldEdit As IFieldEdit = pField
            Dim pGeometryDef As IGeometryDefEdit = New GeometryDef
            With pGeometryDef
                .GeometryType = shapeType
                .HasM = hasM
                .HasZ = hasZ
                .SpatialReference = pSpaRef
            End With

            pFieldEdit = New Field
            With pFieldEdit
                .Name = "OID"
                .Type = esriFieldType.esriFieldTypeOID
            End With

            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            With pFieldEdit
                .Name = "Shape"
                .IsNullable = True
                .Type = esriFieldType.esriFieldTypeGeometry
                .GeometryDef = pGeometryDef
            End With
            pFieldsEdit.AddField(pFieldEdit)
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        Return pFieldsEdit
    End Function

    Friend Function GetRDSFromRL(ByVal pRL As IRasterLayer) As IRasterDataset
        Dim pDS As IDataset = CType(pRL, IDataset)
        Dim pWorkspaceFactory As IWorkspaceFactory = New RasterWorkspaceFactoryClass
        Dim pRasterWS As IRasterWorkspace
        pRasterWS = DirectCast(pWorkspaceFactory.OpenFromFile(pDS.Workspace.PathName, 0), IRasterWorkspace)

        Dim pRDS As IRasterDataset = _
            pRasterWS.OpenRasterDataset(pRL.FilePath.Substring(pRL.FilePath.LastIndexOf("\") + 1, pRL.FilePath.Length - (pRL.FilePath.LastIndexOf("\") + 1)))
        Return pRDS
    End Function

    Friend Function GetOutputPixelType(ByVal RasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps) As _
                    ESRI.ArcGIS.Geodatabase.rstPixelType
    End Function

    Friend Function GetNoDataValue(ByRef RasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps) As Object
        If RasterProps.NoDataValue Is Nothing Then
            Select Case RasterProps.PixelType
                Case rstPixelType.PT_USHORT : Return CType(0, UShort)
                Case rstPixelType.PT_SHORT : Return Short.MinValue
                Case rstPixelType.PT_ULONG : Return CType(0, UInteger)
                Case rstPixelType.PT_LONG : Return Integer.MinValue
                Case rstPixelType.PT_DOUBLE : Return Double.MinValue
                Case rstPixelType.PT_FLOAT : Return Single.MinValue
                Case rstPixelType.PT_UCHAR : Return CType(0, Byte)
                Case rstPixelType.PT_CHAR : Return SByte.MinValue
                Case Else : Return 0
            End Select
        Else
            Return RasterProps.NoDataValue
        End If
    End Function

    Friend Function GetPolyRasterArray(ByVal pPoly As IPolygon, ByVal pRP As IRasterProps, _
                                       ByVal LeftC As Double, ByVal RightC As Double, ByVal R As Double) As Boolean()
        Dim i As Integer = 1
        Try
            Dim CrossSect() As Double
            Dim vals() As Boolean
            Dim flag As Boolean
            Dim midx As Long
            Dim b As Double
            Dim col As Long
            Dim bIsInside As Boolean
            Dim startx As Double
            Dim pLine As IPolyline = New Polyline
            Dim StPt As IPoint = New ESRI.ArcGIS.Geometry.Point
            Dim pEP As IPoint
            Dim pPtC As IPointCollection
            Dim pRO As IRelationalOperator = CType(pPoly, IRelationalOperator)
            Dim pTO As ITopologicalOperator = CType(pPoly, ITopologicalOperator)
            Dim pNPt As IPoint = New ESRI.ArcGIS.Geometry.Point
            Dim rightx As Double
            Dim topy As Double

            b = pRP.MeanCellSize.X
            ReDim vals(CInt(RightC - LeftC))
            'Do the same for each row
            i = 2
            startx = pRP.Extent.XMin + LeftC * pRP.MeanCellSize.X + pRP.MeanCellSize.X / 2
            rightx = pRP.Extent.XMin + RightC * pRP.MeanCellSize.X + pRP.MeanCellSize.X / 2
            topy = pRP.Extent.YMax - R * pRP.MeanCellSize.Y - pRP.MeanCellSize.Y / 2
            StPt.X = startx
            pNPt.X = rightx
            StPt.Y = topy
            pNPt.Y = topy
            pLine.FromPoint = StPt
            pLine.ToPoint = pNPt
            i = 4
            pPtC = pTO.Intersect(pLine, esriGeometryDimension.esriGeometry0Dimension)

            i = 6
            ReDim CrossSect(pPtC.PointCount)
            For midx = 0 To pPtC.PointCount - 1
                pEP = pPtC.Point(midx)
                CrossSect(midx) = pEP.X
            Next midx
            CrossSect(midx) = rightx + 1
            i = 8
            If pPtC.PointCount > 1 Then
                Array.Sort(CrossSect)
            End If
            i = 10
            pEP = Nothing
            pPtC = Nothing
            midx = 0

            If Not pRO.Disjoint(StPt) Then flag = True
            vals(0) = flag
            'Check it the point is outside or inside the polygon by lines
            i = 12
            bIsInside = False
            If startx > CrossSect(midx) Then
                While bIsInside = False
                    midx += 1
                    If midx = UBound(CrossSect) + 1 Then Exit While
                    If startx < CrossSect(midx) Then bIsInside = True
                End While
            End If

            'Check each cell in the row
            i = 14
            For col = 1 To CLng(RightC - LeftC)
                'the first part of the if statement gets rid of most of the pixels that analysis would find out anyway
                'The disadvantage is that a point outside the polygon might be found to be inside then outside by 
                'bIsInside = Not bIsInside but highly unlikey since it is on the edge of the polygon (unless its a hole
                'in which case bIsInside = Not bIsInside isn't incorrect and just factors out possible duplicates
                If startx + (col * b) > CrossSect(midx) Then
                    'If in one step the cell position is already past the CrossSect point then reverse it
                    flag = Not (flag)
                    bIsInside = False
                    'Compare the polypoint[IC] again and make sure that its not hitting a weird spot
                    While bIsInside = False
                        midx += 1
                        If midx > UBound(CrossSect) Then Exit While
                        If startx + col * b < CrossSect(midx) Then
                            bIsInside = True
                        Else
                            flag = Not (flag)
                        End If
                    End While
                End If
                'Assign the pixel value as a boolean value to the vals() array
                vals(col) = flag
            Next col
            pLine = Nothing
            pTO = Nothing
            pRO = Nothing
            Return vals
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        Return Nothing
    End Function

    Friend Function SnapEnvToRast(ByVal pRProps As IRasterProps, _
                      ByVal pInEnv As IEnvelope) As IEnvelope
        Dim Seperation As Double
        Dim MaxXint, MaxYint, MinXint, MinYint, b As Double
        Dim Env As IEnvelope = New Envelope
        MinXint = pRProps.Extent.XMin
        MaxXint = pRProps.Extent.XMax
        MinYint = pRProps.Extent.YMin
        MaxYint = pRProps.Extent.YMax
        b = pRProps.MeanCellSize.X
        If pInEnv.XMin < MinXint Then
            Env.XMin = MinXint
        Else
            Seperation = (((pInEnv.XMin - MinXint) / b) - Int(((pInEnv.XMin - MinXint) / b))) * b
            Env.XMin = pInEnv.XMin - Seperation
        End If
        If pInEnv.YMin < MinYint Then
            Env.YMin = MinYint
        Else
            Seperation = (((pInEnv.YMin - MinYint) / pRProps.MeanCellSize.Y) - Int(((pInEnv.YMin - MinYint) / pRProps.MeanCellSize.Y))) * pRProps.MeanCellSize.Y
            Env.YMin = pInEnv.YMin - Seperation
        End If
        If pInEnv.XMax > MaxXint Then
            Env.XMax = MaxXint
        Else
            Seperation = (((MaxXint - pInEnv.XMax) / b) - Int(((MaxXint - pInEnv.XMax) / b))) * b
            Env.XMax = pInEnv.XMax + Seperation
        End If
        If pInEnv.YMax > MaxYint Then
            Env.YMax = MaxYint
        Else
            Seperation = (((MaxYint - pInEnv.YMax) / pRProps.MeanCellSize.Y) - Int(((MaxYint - pInEnv.YMax) / pRProps.MeanCellSize.Y))) * pRProps.MeanCellSize.Y
            Env.YMax = pInEnv.YMax + Seperation
        End If
        SnapEnvToRast = Env
    End Function

    Friend Function CopyShapefile(ByVal pInputFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                  ByVal sOutDirectory As String, ByVal sOutFile As String) As IFeatureClass
        Dim pDS As IDataset = CType(pInputFeatureClass, IDataset)
        Dim pWorkspaceFactory As IWorkspaceFactory = New ShapefileWorkspaceFactory
        Dim pFeatureWorkspace As IFeatureWorkspace = pWorkspaceFactory.OpenFromFile(sOutDirectory, 0)
        pDS.Copy(sOutFile, pFeatureWorkspace)
        Return pFeatureWorkspace.OpenFeatureClass(sOutFile)
    End Function

    Friend Function CheckSpatialAnalystLicense() As Boolean
        'initialize GeoAnalyst
        Try
            Dim UID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UID
            UID.Value = "esriGeoAnalyst.SAExtension.1"
            Dim Obj As Object = Nothing
            Dim ExtAdmin As ESRI.ArcGIS.esriSystem.IExtensionManagerAdmin = New ESRI.ArcGIS.esriSystem.ExtensionManagerClass
            ExtAdmin.AddExtension(UID, Obj)
            Dim g_extensionManager As ESRI.ArcGIS.esriSystem.IExtensionManager = ExtAdmin
            Dim sa As ESRI.ArcGIS.esriSystem.IExtensionConfig = g_extensionManager.FindExtension(UID)
            If sa.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then Return True
            sa.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled
            If sa.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then Return True
            Return False
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
    End Function

    Friend Sub SetMouseCursor(ByVal Style As Integer)
        Dim pMousePoint As ESRI.ArcGIS.Framework.IMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
        pMousePoint.SetCursor(Style)
    End Sub


    Friend Function VectorUniqueValues(ByRef FCI As UTFeatureClassInterface, ByRef FieldName As String, Optional ByVal MinRecs As Integer = 0) As String()
        Dim i As Long
        Dim pD As ESRI.ArcGIS.Geodatabase.IDataStatistics
        Dim ve As System.Collections.IEnumerator
        Dim sa() As String = Nothing
        Dim ia() As Integer = Nothing
        Dim pFCur As IFeatureCursor = Nothing
        Try
            pD = New DataStatistics
            pD.Field = FieldName
            pFCur = FCI.GetFeatureCursor(Nothing)
            pD.Cursor = pFCur
            ve = pD.UniqueValues
            If pD.UniqueValueCount = 0 Then Return Nothing
            Dim pFType As esriFieldType
            pFType = FCI.FeatureClass.Fields.Field(FCI.FeatureClass.FindField(FieldName)).Type
            If pFType = esriFieldType.esriFieldTypeSmallInteger Or pFType = esriFieldType.esriFieldTypeInteger Then
                ReDim sa(pD.UniqueValueCount - 1)
                ReDim ia(pD.UniqueValueCount - 1)
                ve.Reset()
                For i = 0 To pD.UniqueValueCount - 1
                    ve.MoveNext()
                    ia(i) = CInt(ve.Current)
                Next i
                Array.Sort(ia)
                For i = 0 To pD.UniqueValueCount - 1
                    sa(i) = CStr(ia(i))
                Next i
            Else
                ReDim sa(pD.UniqueValueCount - 1)
                ve.Reset()
                For i = 0 To pD.UniqueValueCount - 1
                    ve.MoveNext()
                    sa(i) = ve.Current.ToString
                Next i
            End If

            If MinRecs > 0 Then
                Dim pQF2 As IQueryFilter2 = New QueryFilter
                Dim j As Integer
                For i = sa.GetUpperBound(0) To 0 Step -1
                    If pFType = esriFieldType.esriFieldTypeString Then
                        pQF2.WhereClause = FieldName & " = '" & sa(i).Replace("'", "''") & "'"
                    ElseIf pFType = esriFieldType.esriFieldTypeDate Then
                        pQF2.WhereClause = FieldName & " = #" & sa(i) & "#"
                    Else
                        pQF2.WhereClause = FieldName & " = " & sa(i)
                    End If
                    If FCI.FeatureClass.FeatureCount(pQF2) < MinRecs Then
                        For j = i To sa.GetUpperBound(0) - 1
                            sa(j) = sa(j + 1)
                        Next j
                        ReDim Preserve sa(sa.GetUpperBound(0) - 1)
                    End If
                Next i
            End If

            If pFType <> esriFieldType.esriFieldTypeSmallInteger And pFType <> esriFieldType.esriFieldTypeInteger Then Array.Sort(sa)
            pD = Nothing
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            If pFCur IsNot Nothing Then ReleaseCOMObject(pFCur)
        End Try
        Return sa
    End Function


#Region " File and Layer Management "

    Friend Function OpenFeatureClass(ByVal PathName As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim Extension As String = ""
        Dim folder As String = PathName.Substring(0, PathName.LastIndexOf("\"))
        Dim name As String = PathName.Substring(PathName.LastIndexOf("\") + 1)
        If name.LastIndexOf(".") > 0 Then
            Extension = name.Substring(name.LastIndexOf(".") + 1)
            name = name.Substring(0, name.LastIndexOf("."))
        End If
        If LCase(Extension) = "shp" Then
            Return OpenShapeFile(folder, name)
        End If
        Return Nothing
    End Function

    Friend Function OpenRDS(ByVal FullPath As String) As IRasterDataset
        Dim RDS As IRasterDataset = Nothing

        Try
            Dim rasWSFact As IWorkspaceFactory = New RasterWorkspaceFactory
            Dim rasWS As IRasterWorkspace = rasWSFact.OpenFromFile(FullPath.Substring(0, FullPath.LastIndexOfAny("\/".ToCharArray)), 0)
            If FullPath.Substring(FullPath.Length - 4, 1) = "." Then
                RDS = rasWS.OpenRasterDataset(FullPath.Substring(FullPath.LastIndexOfAny("\/".ToCharArray) + 1, FullPath.Length - (FullPath.LastIndexOfAny("\/".ToCharArray) + 1) - 4))
            Else
                RDS = rasWS.OpenRasterDataset(FullPath.Substring(FullPath.LastIndexOfAny("\/".ToCharArray) + 1, FullPath.Length - (FullPath.LastIndexOfAny("\/".ToCharArray) + 1)))
            End If
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try

        Return RDS
    End Function

    Friend Function OpenShapeFile(ByVal dir As String, ByVal name As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim bExist As Boolean
        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim pFeatureWS As IFeatureWorkspace
        Dim pPropSet As IPropertySet

        pWorkspaceFactory = New ShapefileWorkspaceFactory
        bExist = pWorkspaceFactory.IsWorkspace(dir)
        If bExist = True Then
            pPropSet = New PropertySet
            pPropSet.SetProperty("DATABASE", dir)
            pFeatureWS = pWorkspaceFactory.Open(pPropSet, 0)
            pFeatureClass = pFeatureWS.OpenFeatureClass(name)
        End If
        Return pFeatureClass
    End Function

    Friend Function CreateNewFeatureClass(ByVal PathName As String, ByVal GeometryType As ESRI.ArcGIS.Geometry.esriGeometryType, ByVal pSR As ISpatialReference) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim Extension As String = ""
        Dim folder As String = PathName.Substring(0, PathName.LastIndexOf("\"))
        Dim name As String = PathName.Substring(PathName.LastIndexOf("\") + 1)
        'check for geodatabase feature class
        If name.IndexOf("!") > 0 Then
            Dim FDSName As String = name.Substring(0, name.IndexOf("!"))
            Dim FCName As String = name.Substring(name.IndexOf("!") + 1, name.Length - (name.IndexOf("!") + 1))
            Dim pWorkspaceFactory As IWorkspaceFactory = Nothing
            Dim pName As IName = Nothing
            Dim pWorkspace As ESRI.ArcGIS.Geodatabase.Workspace = Nothing
            If System.IO.File.Exists(folder & "\" & FDSName & ".mdb") Then
                pWorkspaceFactory = New AccessWorkspaceFactory
                pWorkspace = pWorkspaceFactory.OpenFromFile(folder & "\" & FDSName & ".mdb", 0)
            ElseIf System.IO.Directory.Exists(folder & "\" & FDSName & ".gdb") Then
                pWorkspaceFactory = New FileGDBWorkspaceFactory
                pWorkspace = pWorkspaceFactory.OpenFromFile(folder & "\" & FDSName & ".gdb", 0)
            Else
                Dim pPropSet As IPropertySet = New PropertySet
                pWorkspaceFactory = New FileGDBWorkspaceFactory()
                pName = pWorkspaceFactory.Create(folder, FDSName, pPropSet, 0)
                pWorkspace = pName.Open()
            End If
            If pWorkspace Is Nothing Then Return Nothing

            Dim pOIDFE As IFieldEdit
            Dim pShapeFE As IFieldEdit
            Dim pFields As IFieldsEdit
            Dim pGeometryDefEdit As IGeometryDefEdit
            Dim pFeatureWorkspace As IFeatureWorkspace
            Dim pFID As IUID
            Dim pFCClass As IFeatureClass
            pFields = New Fields
            pFields.FieldCount = 2
            'create an OID field
            pOIDFE = New Field
            With pOIDFE
                .Name = "OID"
                .Type = esriFieldType.esriFieldTypeOID
                .AliasName = "Object ID"
                .IsNullable = False
            End With
            pFields.Field(0) = pOIDFE
            'Create a nullable shape field
            Dim avgNumPoints As Long = 1

            Select Case GeometryType
                Case esriGeometryType.esriGeometryPolygon : avgNumPoints = 4

                Case esriGeometryType.esriGeometryPoint : avgNumPoints = 1

                Case esriGeometryType.esriGeometryPolyline : avgNumPoints = 2

            End Select


            pGeometryDefEdit = New GeometryDef
            With pGeometryDefEdit
                .AvgNumPoints = avgNumPoints
                .GeometryType = GeometryType
                .GridCount = 1
                .GridSize(0) = 100
                .HasM = False
                .HasZ = False
                .SpatialReference = pSR
            End With
            pShapeFE = New Field
            With pShapeFE
                .Name = "Shape"
                .Type = esriFieldType.esriFieldTypeGeometry
                .IsNullable = True
                .Editable = True
                .AliasName = "Shape"
                .GeometryDef = pGeometryDefEdit
            End With
            pFields.Field(1) = pShapeFE

            pFID = New UID
            pFID.Value = "esriGeoDatabase.Feature"
            pFeatureWorkspace = pWorkspace
            pFCClass = pFeatureWorkspace.CreateFeatureClass(FCName, pFields, pFID, Nothing, esriFeatureType.esriFTSimple, "Shape", "")

            Return pFCClass
        End If

        If name.LastIndexOf(".") > 0 Then
            Extension = name.Substring(name.LastIndexOf(".") + 1)
            name = name.Substring(0, name.LastIndexOf("."))
        End If
        If LCase(Extension) = "shp" Then
            Return CreateNewShapefile(folder, name, GeometryType, False, False, pSR, True)
        End If
        Return Nothing
    End Function

    Friend Function GetLayerType(ByVal sPath As String) As Initialization.SE_LAYER_TYPE
        If sPath.StartsWith("[") Then
            G_ERROR = True
            Return SE_LAYER_TYPE.UNDEFINED
        Else
            If sPath.IndexOf(":\") = -1 AndAlso Not sPath.StartsWith("/") Then sPath = G_WDIn & "\" & sPath
        End If
        Dim sFolder As String = sPath.Substring(0, sPath.LastIndexOfAny("\/".ToCharArray))
        Dim sName As String = sPath.Substring(sPath.LastIndexOfAny("\/".ToCharArray) + 1)
        ' check for possible exception condition - vector layer from geodatabase feature class
        If sName.IndexOf("!") > 0 Then
            Dim sFDS As String = sName.Substring(0, sName.IndexOf("!"))
            sName = sName.Substring(sName.IndexOf("!") + 1)
            Dim pWF As IWorkspaceFactory
            Dim pW As IWorkspace
            Dim pFW As IFeatureWorkspace
            Dim pFC As IFeatureClass
            If System.IO.File.Exists(sFolder & "\" & sFDS & ".mdb") Then
                pWF = New AccessWorkspaceFactory
                pW = pWF.OpenFromFile(sFolder & "\" & sFDS & ".mdb", 0)
                pFW = pW
                pFC = pFW.OpenFeatureClass(sName)

                Select Case pFC.ShapeType
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine : Return SE_LAYER_TYPE.VECTOR_LINE
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint : Return SE_LAYER_TYPE.VECTOR_POINT
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint : Return SE_LAYER_TYPE.VECTOR_POINT
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon : Return SE_LAYER_TYPE.VECTOR_POLYGON
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline : Return SE_LAYER_TYPE.VECTOR_LINE
                    Case Else : Return SE_LAYER_TYPE.UNDEFINED
                End Select
            Else
                pWF = New FileGDBWorkspaceFactory
                pW = pWF.OpenFromFile(sFolder & "\" & sFDS & ".gdb", 0)
                pFW = pW
                pFC = pFW.OpenFeatureClass(sName)
                Select Case pFC.ShapeType
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine : Return SE_LAYER_TYPE.VECTOR_LINE
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint : Return SE_LAYER_TYPE.VECTOR_POINT
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint : Return SE_LAYER_TYPE.VECTOR_POINT
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon : Return SE_LAYER_TYPE.VECTOR_POLYGON
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline : Return SE_LAYER_TYPE.VECTOR_LINE
                    Case Else : Return SE_LAYER_TYPE.UNDEFINED
                End Select
            End If
        Else
            If sName.LastIndexOf(".") > 0 Then
                Dim sExt As String = sName.Substring(sName.LastIndexOf(".") + 1)
                Select Case LCase(sExt)
                    Case "shp", ".shp"
                        sName = sName.Substring(0, sName.LastIndexOf("."))
                        Dim pWF As IWorkspaceFactory = New ShapefileWorkspaceFactory
                        Dim pW As IWorkspace = pWF.OpenFromFile(sFolder, 0)
                        Dim pFW As IFeatureWorkspace = pW
                        Dim pFC As IFeatureClass = pFW.OpenFeatureClass(sName)
                        Select Case pFC.ShapeType
                            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine : Return SE_LAYER_TYPE.VECTOR_LINE
                            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint : Return SE_LAYER_TYPE.VECTOR_POINT
                            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint : Return SE_LAYER_TYPE.VECTOR_POINT
                            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon : Return SE_LAYER_TYPE.VECTOR_POLYGON
                            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline : Return SE_LAYER_TYPE.VECTOR_LINE
                            Case Else : Return SE_LAYER_TYPE.UNDEFINED
                        End Select
                    Case "tif", ".tif" : Return SE_LAYER_TYPE.RASTER
                    Case "img", ".img" : Return SE_LAYER_TYPE.RASTER
                    Case Else
                        Return SE_LAYER_TYPE.UNDEFINED
                End Select
            Else
                Return SE_LAYER_TYPE.RASTER
            End If
        End If
    End Function

    Friend Function GetFieldTypeFromRaster(ByVal PixelType As rstPixelType) As esriFieldType
        Dim FT As esriFieldType = esriFieldType.esriFieldTypeString
        Select Case PixelType
            Case rstPixelType.PT_U1 : FT = esriFieldType.esriFieldTypeSmallInteger
            Case rstPixelType.PT_U2 : FT = esriFieldType.esriFieldTypeSmallInteger
            Case rstPixelType.PT_U4 : FT = esriFieldType.esriFieldTypeSmallInteger
            Case rstPixelType.PT_UCHAR : FT = esriFieldType.esriFieldTypeSmallInteger
            Case rstPixelType.PT_CHAR : FT = esriFieldType.esriFieldTypeSmallInteger
            Case rstPixelType.PT_USHORT : FT = esriFieldType.esriFieldTypeInteger
            Case rstPixelType.PT_SHORT : FT = esriFieldType.esriFieldTypeInteger
            Case rstPixelType.PT_ULONG : FT = esriFieldType.esriFieldTypeDouble
            Case rstPixelType.PT_LONG : FT = esriFieldType.esriFieldTypeInteger
            Case rstPixelType.PT_FLOAT : FT = esriFieldType.esriFieldTypeSingle
            Case rstPixelType.PT_DOUBLE : FT = esriFieldType.esriFieldTypeDouble
        End Select
        Return FT
    End Function


#End Region

#Region " Spatial Reference Wrappers "
    Friend Function GetRasterReader2(ByVal name As String, ByRef MsgLog As UTMessageLog) As RTRasterReader
        Dim HR As Integer
        Dim HR2 As Integer
        Dim GInRaster As RTRasterReader = New RTRasterReader
        If name.StartsWith("[") Then
            G_ERROR = True
            MsgLog.AddMessage("This standalone version of GME does not support the [ ] shortcut for specifying layers. Please specify the full path", SEMessageType.mtError)
            Return Nothing
        Else
            If name.IndexOf(":\") > 0 OrElse name.StartsWith("/") Then
                HR = GInRaster.OpenRasterDataset(name)
            Else
                HR = GInRaster.OpenRasterDataset(G_WDIn & "\" & name)
            End If
        End If
        If HR <> 0 Then
            For HR2 = 0 To GInRaster.MsgLog.MessageCount - 1
                MsgLog.AddMessage(GInRaster.MsgLog.MessageText(HR2), GInRaster.MsgLog.MessageType(HR2))
            Next HR2
            Return Nothing
        End If
        Return GInRaster
    End Function


    Friend Function CompareSpatialReferences(ByVal pSourceSR As ISpatialReference, ByVal pTargetSR As ISpatialReference) As Boolean
        'use IClone.IsEqual to compare the spatial references.
        'if this fails to return true then the spatial references
        'may be similar within the resolution of the spatial reference,
        'so the IsXYPrecisionEqual test is required
        Dim lhs As IClone = pSourceSR
        Dim rhs As IClone = pTargetSR
        If lhs.IsEqual(rhs) = False Then Return False
        Dim pSR As ISpatialReference2 = pSourceSR
        If pSR.IsXYPrecisionEqual(pTargetSR) = False Then Return False
        Return True
    End Function

#End Region

    Friend Function SplitToolTip(ByVal strOrig As String) As String
        Dim strSpace As String = " "
        Dim strReturn As String = vbCrLf
        Dim strArray() As String
        Dim strAccum As String = ""
        Dim strPart As String
        Dim strRetval As String = ""
        strArray = strOrig.Split(CType(strSpace, Char))
        For Each strPart In strArray
            strAccum = strAccum & strPart & strSpace
            If Len(strAccum) > 70 Then
                strRetval = strRetval & strAccum & strReturn
                strAccum = ""
            End If
        Next
        If Len(strAccum) < 8 AndAlso strRetval.Length >= 2 Then strRetval = strRetval.Substring(0, strRetval.Length - 2)
        Return strRetval & strAccum
    End Function

End Module
End Namespace
