' Runs polygon-driven edits on ArcObjects feature classes. Each class takes its feature class
' wrappers and options through write-only properties that must be set before its work method is
' called. VTGeomPolygonClip.Clip first collects the OIDs of source features touching any clip
' polygon. It then intersects each of those features with the union of the clip polygons it
' touches and inserts the result into the output class. Difference instead edits the source class
' in place. VTGeomPolygonExtractComponents.Calculate copies outermost components, exterior rings
' or interior rings of input polygons into an output class.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Clip needs the source, clip and output wrappers; Difference needs only source and clip. If a
    ''' required wrapper is missing, either method logs an error, sets ErrorCode to 1 and returns 0.
    ''' </summary>
    Friend Class VTGeomPolygonClip
        Inherits BTProgressMonitor

        Private FCISource As UTFeatureClassInterface
        Private FCIClip As UTFeatureClassInterface
        Private FCIOut As UTFeatureClassInterface

        Private pSR As ISpatialReference

        ''' <summary>
        ''' When True, Difference splits each multipart remainder into one row per connected piece
        ''' instead of storing it as one multipart shape.
        ''' </summary>
        Private bForceSingepartGeometry As Boolean = False

        ''' <summary>
        ''' A Nothing value is ignored, so an earlier valid wrapper stays in place; the source and
        ''' clip setters behave the same way.
        ''' </summary>
        Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                If value IsNot Nothing Then FCIOut = value
            End Set
        End Property

        Friend WriteOnly Property SourceFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                If value IsNot Nothing Then FCISource = value
            End Set
        End Property

        Friend WriteOnly Property ClipFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                If value IsNot Nothing Then FCIClip = value
            End Set
        End Property

        Friend WriteOnly Property ForceSingepartGeometry() As Boolean
            Set(ByVal value As Boolean)
                bForceSingepartGeometry = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the clip feature count read at the start, not the number of output features, and
        ''' 0 on validation failure or cancellation. Output fields are mapped from the source before
        ''' any geometry is written.
        ''' </summary>
        Friend Function Clip() As Integer
            'Set up variables for this function (VTGeomPolygonClip::Clip --->
            Dim iFeatureCount As Integer
            Dim iOutGeomDimension As esriGeometryDimension

            Dim iFeatureCounter As Integer
            Dim iFieldCounter As Integer
            Dim iIndexCounter As Integer
            Dim iInsCounter As Integer
            Dim bFieldsMapped As Boolean
            Dim iFldArray As Integer(,)

            Dim pInsFB As IFeatureBuffer = Nothing
            Dim pFeat As IFeature
            Dim pInsCur As IFeatureCursor = Nothing
            Dim pSearchCur As IFeatureCursor
            Dim pUpdateCur As IFeatureCursor = Nothing
            pSearchCur = Nothing
            Dim pSearchFeat As IFeature

            Dim pFeatureGeom As IGeometry
            Dim pPolygon As IPolygon
            Dim pPolygonGeom As IPolygon4
            Dim pClipPolygonGeom As IPolygon = Nothing
            pPolygon = Nothing
            pPolygonGeom = Nothing
            Dim pTempTopoOp As ITopologicalOperator

            Dim pSpatialFilter As ISpatialFilter = Nothing
            Dim pQueryFilter As IQueryFilter
            Dim oTracker As UTUIDTracker
            Dim lOIDFld As Integer

            iFeatureCount = 0

            'Set up fields that need copying
            Dim pFM As New UTFieldManager(MsgLog)

            ' The intersection dimension follows the source shape type, and any type not matched,
            ' such as polyline, keeps dimension 1. For example a point class gets dimension 0, so
            ' Intersect returns the points lying inside the clip union.
            iOutGeomDimension = esriGeometryDimension.esriGeometry1Dimension
            With FCISource.FeatureClass
                Select Case .ShapeType
                    Case esriGeometryType.esriGeometryEnvelope
                        iOutGeomDimension = esriGeometryDimension.esriGeometry2Dimension
                    Case esriGeometryType.esriGeometryLine
                        'do nothing
                    Case esriGeometryType.esriGeometryMultipoint
                        iOutGeomDimension = esriGeometryDimension.esriGeometry0Dimension
                    Case esriGeometryType.esriGeometryPoint
                        iOutGeomDimension = esriGeometryDimension.esriGeometry0Dimension
                    Case esriGeometryType.esriGeometryPolygon
                        iOutGeomDimension = esriGeometryDimension.esriGeometry2Dimension
                        iOutGeomDimension = esriGeometryDimension.esriGeometry2Dimension
                End Select
            End With
            MsgLog.AddMessage("Output geometry dimension: " & CType(iOutGeomDimension, System.Enum).ToString, SEMessageType.mtPlainText)

            Try
                'Error checking
                If FCISource Is Nothing OrElse FCISource.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input source feature class has not been correctly specified.", SEMessageType.mtError)
                    Clip = 0 : Exit Function
                ElseIf FCIClip Is Nothing OrElse FCIClip.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input clip feature class has not been correctly specified.", SEMessageType.mtError)
                    Clip = 0 : Exit Function
                ElseIf FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                    Clip = 0 : Exit Function
                End If

                StatusMessage = "Processing..."

                'Copy fields from source to output
                bFieldsMapped = False
                iFldArray = Nothing
                bFieldsMapped = False
                ' Each row of the returned array pairs a source field index (column 0) with an
                ' output field index (column 1). Nothing means no mapping, and geometry is then
                ' written without attributes. iIndexCounter is the last row index, so the copy
                ' loop includes it.
                iFldArray = CopyFCFieldsToNewFC(FCISource, FCIOut)
                If Not iFldArray Is Nothing Then
                    bFieldsMapped = True
                    iIndexCounter = iFldArray.GetUpperBound(0)
                    MsgLog.AddMessage("The values in the copied fields may not accurately reflect values for the clipped features. It is recommended you review those fields and update them if appropriate.", SEMessageType.mtWarning)
                End If

                ' Step 1 only records OIDs of source features that intersect some clip polygon. A
                ' feature meeting several clip polygons is passed to Add once for each, and step 2
                ' processes whatever entries the tracker then holds.
                oTracker = New UTUIDTracker
                ' The OID field index is used to read OIDs in step 1 and to name the field in the
                ' step 2 where clause.
                lOIDFld = FCISource.FeatureClass.FindField(FCISource.FeatureClass.OIDFieldName)
                iFeatureCounter = 1
                'Step 1 of 2.
                'Capture list of OIDs from src FC to be clipped.
                StatusMessage = "Clipping (step 1 of 2)..."
                iFeatureCount = FCIClip.FeatureCount
                pSearchCur = FCIClip.GetFeatureCursor(Nothing)
                pFeat = pSearchCur.NextFeature

                Do Until pFeat Is Nothing
                    ' Progress is the percentage of clip features read. For example the 3rd of 8
                    ' gives Int(300 / 8) = Int(37.5) = 37.
                    InformProgress(Int(((iFeatureCounter * 100) / iFeatureCount)))
                    pPolygon = pFeat.ShapeCopy
                    ' The clip shape is a copy, so simplifying it here prepares the filter
                    ' geometry without altering the stored clip feature.
                    pPolygon.SimplifyPreserveFromTo()
                    pSpatialFilter = New SpatialFilter
                    pSpatialFilter.Geometry = pPolygon
                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pUpdateCur = FCISource.FeatureClass.Search(pSpatialFilter, False)
                    pSearchFeat = pUpdateCur.NextFeature
                    Do Until pSearchFeat Is Nothing
                        oTracker.Add(pSearchFeat.Value(lOIDFld))
                        ReleaseCOMObject(pSearchFeat)
                        pSearchFeat = pUpdateCur.NextFeature
                    Loop

                    ReleaseCOMObject(pUpdateCur)
                    ReleaseCOMObject(pFeat)
                    pFeat = pSearchCur.NextFeature
                    iFeatureCounter += 1

                    ' DoEvents lets the UI handle input, including whatever raises the cancel
                    ' flag. Cancelling in step 1 returns 0 before the output edit session has
                    ' started.
                    System.Windows.Forms.Application.DoEvents()
                    If G_CANCEL_ALL_PROCESSING Then Clip = 0 : Exit Function
                Loop
                ReleaseCOMObject(pSearchCur)

                ' The buffered insert cursor and one reusable feature buffer are created before
                ' editing and load-only mode begin. Every output feature goes through this buffer,
                ' whose shape and mapped values are overwritten on each insert.
                pInsCur = FCIOut.FeatureClass.Insert(True)
                pInsFB = FCIOut.FeatureClass.CreateFeatureBuffer()
                FCIOut.StartEditing()
                FCIOut.StartLoadOnlyMode()
                'Step 2 of 2.
                'Locate the source feature, union clip polygons that intersect source, intersect new polygon with orig, insert new.
                StatusMessage = "Clipping (step 2 of 2)..."
                pQueryFilter = New QueryFilter()
                iFeatureCounter = 1
                ' Step 2 walks the tracker by index, so progress here is measured against the
                ' tracker count rather than the clip count.
                For iInsCounter = 0 To oTracker.Count - 1
                    InformProgress(Int((iFeatureCounter * 100) / oTracker.Count))
                    ' Fetches one source feature per tracked OID. With an OID field named OBJECTID
                    ' and a tracked value 42, the clause reads OBJECTID=42; if no feature matches,
                    ' the entry is skipped.
                    pQueryFilter.WhereClause = FCISource.FeatureClass.Fields.Field(lOIDFld).Name & "=" & oTracker.GetValue(iInsCounter)
                    'Open source cursor
                    pUpdateCur = FCISource.FeatureClass.Search(pQueryFilter, False)
                    pSearchFeat = pUpdateCur.NextFeature
                    If Not pSearchFeat Is Nothing Then
                        'Use shape for feature in a spatial filter and get clip cursor
                        pSpatialFilter = New SpatialFilterClass
                        ' The filter now runs in the opposite direction: the source shape finds
                        ' every clip polygon it touches, so a feature straddling two clip polygons
                        ' is cut against both together.
                        pSpatialFilter.Geometry = pSearchFeat.ShapeCopy
                        pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        pSearchCur = FCIClip.GetFeatureCursor(pSpatialFilter)
                        pFeat = pSearchCur.NextFeature
                        If Not pFeat Is Nothing Then
                            ' The union starts from the first clip shape and grows with each later
                            ' one. For clip polygons A, B and C the result is C ∪ (B ∪ A).
                            pPolygon = pFeat.ShapeCopy
                            pFeat = pSearchCur.NextFeature
                            Do Until pFeat Is Nothing
                                pTempTopoOp = pFeat.ShapeCopy
                                pPolygon = pTempTopoOp.Union(pPolygon)
                                ReleaseCOMObject(pFeat)
                                pFeat = pSearchCur.NextFeature
                            Loop
                            pTempTopoOp = pSearchFeat.ShapeCopy
                            ' Intersecting the source copy with the union at the chosen dimension
                            ' keeps only the part inside the clip polygons, such as the stretch of
                            ' a polyline that lies within them.
                            pFeatureGeom = pTempTopoOp.Intersect(pPolygon, iOutGeomDimension)
                            'Process new feature, copying values if necessary
                            If Not pFeatureGeom Is Nothing Then
                                pInsFB.Shape = pFeatureGeom
                                If bFieldsMapped = True Then
                                    For iFieldCounter = 0 To iIndexCounter
                                        ' Values are read from the unclipped source feature, which
                                        ' is why the earlier warning says copied values may not
                                        ' match the clipped shape.
                                        pInsFB.Value(iFldArray(iFieldCounter, 1)) = pSearchFeat.Value(iFldArray(iFieldCounter, 0))
                                    Next
                                End If
                                pInsCur.InsertFeature(pInsFB)
                            End If
                        End If
                        ReleaseCOMObject(pSearchCur)
                    End If

                    System.Windows.Forms.Application.DoEvents()
                    ' On cancel, buffered inserts are flushed and load-only mode and editing are
                    ' stopped before returning 0, in the same order as normal completion.
                    If G_CANCEL_ALL_PROCESSING Then
                        pInsCur.Flush()
                        FCIOut.StopLoadOnlyMode()
                        FCIOut.StopEditing()
                        Clip = 0 : Exit Function
                    End If

                    iFeatureCounter += 1

                    ReleaseCOMObject(pSearchFeat)
                    ReleaseCOMObject(pUpdateCur)
                Next

                ' The flush comes first so buffered rows reach the class before load-only mode and
                ' the edit session end.
                pInsCur.Flush()
                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()

            Catch ex As Exception
                ' Exceptions set G_ERROR. In debug mode they are shown and swallowed, so the
                ' method falls through to return the clip count; otherwise they are rethrown after
                ' Finally runs.
                G_ERROR = True
                If G_DEBUG = True Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' Finally runs on every exit, including the early Exit Function returns, so
                ' cursors and the buffer are released and progress is reset whichever way the
                ' method ends.
                ReleaseCOMObject(pInsFB)
                ReleaseCOMObject(pInsCur)
                ReleaseCOMObject(pSearchCur)
                ReleaseCOMObject(pUpdateCur)

                StatusMessage = ""
                InformProgress(0)
            End Try

            Return iFeatureCount
        End Function

        ''' <summary>
        ''' Edits the source class in place and never uses the output wrapper. The result is the
        ''' clip feature count, or 0 when validation fails. There is no cancellation check, so both
        ''' passes run to the end once started.
        ''' </summary>
        Friend Function Difference() As Integer
            Dim iFeatureCount As Integer
            Dim iFeatureCounter As Integer
            Dim iFieldCounter As Integer
            Dim pInsFeat As IFeature
            Dim pClipFeat As IFeature
            Dim pFeatCur As IFeatureCursor = Nothing
            Dim pClipFeatCur As IFeatureCursor
            pClipFeatCur = Nothing
            Dim pFeat As IFeature
            Dim pGeomCol As IEnumGeometry
            Dim pGeomBag As IGeometryBag
            Dim pFeaturePoly As IPolygon
            Dim pFeaturePolyGeom As IPolygon4
            Dim pPolygonPartGeom As IPolygon
            Dim pClipPolygonGeom As IPolygon = Nothing
            pFeaturePoly = Nothing
            pFeaturePolyGeom = Nothing
            Dim pSpatialFilter As ISpatialFilter = Nothing
            Dim pTempTopoOp As ITopologicalOperator

            iFeatureCount = 0

            'Set up fields that need copying
            Dim pFM As New UTFieldManager(MsgLog)

            Try
                'Error checking
                If FCISource Is Nothing OrElse FCISource.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input source feature class has not been correctly specified.", SEMessageType.mtError)
                    Difference = 0 : Exit Function
                ElseIf FCIClip Is Nothing OrElse FCIClip.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input clip feature class has not been correctly specified.", SEMessageType.mtError)
                    Difference = 0 : Exit Function
                End If

                StatusMessage = "Processing..."

                StatusMessage = "Difference (step 1 of 2)..."
                iFeatureCounter = 1
                ' Step 1 runs in a single edit session. Each clip polygon selects, through an
                ' update cursor, the source features it wholly contains and deletes them, since
                ' their difference with the clip would be empty anyway.
                FCISource.StartEditing()
                iFeatureCount = FCIClip.FeatureCount
                pClipFeatCur = FCIClip.GetFeatureCursor(Nothing)
                pClipFeat = pClipFeatCur.NextFeature
                Do Until pClipFeat Is Nothing
                    InformProgress(Int(((iFeatureCounter * 100) / iFeatureCount)))
                    'Get clip geom
                    pFeaturePoly = pClipFeat.ShapeCopy
                    pFeaturePoly.SimplifyPreserveFromTo()
                    pSpatialFilter = New SpatialFilter
                    pSpatialFilter.Geometry = pFeaturePoly
                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                    pFeatCur = FCISource.FeatureClass.Update(pSpatialFilter, False)
                    pFeat = pFeatCur.NextFeature
                    Do Until pFeat Is Nothing
                        'Remove any source features completely represented by the clipping polygon
                        pFeat.Delete()

                        ReleaseCOMObject(pFeat)
                        pFeat = pFeatCur.NextFeature
                    Loop
                    ReleaseCOMObject(pFeatCur)

                    ReleaseCOMObject(pClipFeat)
                    pClipFeat = pClipFeatCur.NextFeature
                    iFeatureCounter += 1
                Loop
                ReleaseCOMObject(pClipFeat)
                ReleaseCOMObject(pClipFeatCur)
                FCISource.StopEditing()

                ' Step 2 reopens the clip cursor and opens an edit session per clip polygon,
                ' subtracting that polygon from every source feature it intersects. A feature
                ' crossed by two clip polygons is therefore cut twice, the second time from the
                ' shape stored in the earlier pass.
                StatusMessage = "Difference (step 2 of 2)..."
                iFeatureCounter = 1
                pClipFeatCur = FCIClip.GetFeatureCursor(Nothing)
                pClipFeat = pClipFeatCur.NextFeature
                Do Until pClipFeat Is Nothing
                    InformProgress(Int(((iFeatureCounter * 100) / iFeatureCount)))
                    'Get clip geom
                    pFeaturePoly = pClipFeat.ShapeCopy
                    pFeaturePoly.SimplifyPreserveFromTo()
                    pSpatialFilter = New SpatialFilter
                    pSpatialFilter.Geometry = pFeaturePoly
                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    FCISource.StartEditing()
                    pFeatCur = FCISource.FeatureClass.Update(pSpatialFilter, False)
                    pFeat = pFeatCur.NextFeature
                    Do Until pFeat Is Nothing
                        'Remove any source features partially represented by the clipping polygon
                        'Set up a new row with updated geometry representing the portions outside the clipping polygon
                        pTempTopoOp = pFeat.ShapeCopy
                        ' The difference of a copy of the source shape with the simplified clip
                        ' polygon; for example, a square half covered by the clip keeps its
                        ' uncovered half.
                        pFeaturePolyGeom = pTempTopoOp.Difference(pFeaturePoly)
                        If bForceSingepartGeometry = True Then
                            'Break this polygon up into op geom parts and create a record for each
                            pGeomBag = pFeaturePolyGeom.ConnectedComponentBag
                            pGeomCol = pGeomBag
                            If pGeomCol.Count = 0 Then
                                pFeat.Delete()
                            ElseIf pGeomCol.Count = 1 Then
                                pFeat.Shape = pFeaturePolyGeom
                                pFeat.Store()
                            Else
                                'This part is required to migrate to a new record.
                                pPolygonPartGeom = pGeomCol.Next
                                pFeat.Shape = pPolygonPartGeom
                                pFeat.Store()
                                'Migrate each subsequent part to its own ew row
                                pPolygonPartGeom = pGeomCol.Next
                                Do Until pPolygonPartGeom Is Nothing
                                    ' The new row is created on the same class while the update
                                    ' cursor is still open; its shape is set directly and its
                                    ' attributes are copied from the original row.
                                    pInsFeat = FCISource.FeatureClass.CreateFeature
                                    pInsFeat.Shape = pPolygonPartGeom
                                    For iFieldCounter = 0 To pFeat.Fields.FieldCount - 1
                                        ' Geometry, OID, GUID and GlobalID fields are skipped
                                        ' because the new row has its own shape and identifiers.
                                        ' Every other field is copied by index, which works
                                        ' because both rows share one field set.
                                        If pFeat.Fields.Field(iFieldCounter).Type = esriFieldType.esriFieldTypeGeometry OrElse pFeat.Fields.Field(iFieldCounter).Type = esriFieldType.esriFieldTypeOID OrElse pFeat.Fields.Field(iFieldCounter).Type = esriFieldType.esriFieldTypeGUID Or pFeat.Fields.Field(iFieldCounter).Type = esriFieldType.esriFieldTypeGlobalID Then
                                        Else
                                            pInsFeat.Value(iFieldCounter) = pFeat.Value(iFieldCounter)
                                        End If
                                    Next
                                    pInsFeat.Store()
                                    ReleaseCOMObject(pInsFeat)
                                    pPolygonPartGeom = pGeomCol.Next
                                Loop
                            End If
                        ElseIf pFeaturePolyGeom.IsEmpty Then
                            pFeat.Delete()
                        Else
                            pFeat.Shape = pFeaturePolyGeom
                            pFeat.Store()
                        End If

                        ReleaseCOMObject(pFeat)
                        pFeat = pFeatCur.NextFeature
                    Loop
                    ReleaseCOMObject(pFeatCur)
                    FCISource.StopEditing()

                    pClipFeat = pClipFeatCur.NextFeature
                    iFeatureCounter += 1
                Loop
                ReleaseCOMObject(pClipFeat)
                ReleaseCOMObject(pClipFeatCur)

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ReleaseCOMObject(pClipFeatCur)
                ReleaseCOMObject(pFeatCur)

                StatusMessage = ""
                InformProgress(0)
            End Try

            Return iFeatureCount
        End Function

    End Class

    ''' <summary>
    ''' Defaults to outermost-component extraction, and Calculate tests the mode flags in the order
    ''' outermost, exterior, interior.
    ''' </summary>
    Friend Class VTGeomPolygonExtractComponents
        Inherits BTProgressMonitor

        Private FCI As UTFeatureClassInterface
        Private FCIOut As UTFeatureClassInterface
        ''' <summary>
        ''' When True, Calculate tries to map fields and sets this back to False if no mapping comes
        ''' back. Because it is a field, that change carries into later calls.
        ''' </summary>
        Private bCopyFlds As Boolean = False
        Private bOutermost As Boolean = True
        Private bExterior As Boolean = False
        Private bInterior As Boolean = False

        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCI = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCIOut = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property CopyFields() As Boolean
            Set(ByVal Value As Boolean)
                bCopyFlds = Value
            End Set
        End Property

        ''' <summary>
        ''' Each mode setter sets its own flag and gives the other two the opposite value. Setting
        ''' one to False therefore makes both others True; since Calculate tests exterior before
        ''' interior, ExtractOutermost = False leads to exterior extraction.
        ''' </summary>
        Friend WriteOnly Property ExtractOutermost() As Boolean
            Set(ByVal Value As Boolean)
                bOutermost = Value
                bExterior = Not bOutermost
                bInterior = Not bOutermost
            End Set
        End Property

        Friend WriteOnly Property ExtractExteriorAll() As Boolean
            Set(ByVal Value As Boolean)
                bExterior = Value
                bOutermost = Not bExterior
                bInterior = Not bExterior
            End Set
        End Property

        Friend WriteOnly Property ExtractInteriorAll() As Boolean
            Set(ByVal Value As Boolean)
                bInterior = Value
                bOutermost = Not bInterior
                bExterior = Not bInterior
            End Set
        End Property

        ''' <summary>
        ''' Returns the number of input features visited, including those with missing or empty
        ''' shapes, or 0 when validation fails. After a cancel, it is the number visited so far.
        ''' </summary>
        Friend Function Calculate() As Integer
            Dim iIndexCount As Integer
            Dim iFeatureCounter As Integer
            Dim pFeatureCursor As IFeatureCursor
            Dim pInsFB As IFeatureBuffer = Nothing
            Dim pInsrtCur As IFeatureCursor = Nothing
            pFeatureCursor = Nothing
            Try
                'Error checking
                If FCI Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input feature source has not been correctly specified.", SEMessageType.mtError)
                    Calculate = 0 : Exit Function
                End If
                If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                    Calculate = 0 : Exit Function
                End If

                ' Input and output must share shape type and spatial reference factory code,
                ' because shapes are placed in the output buffer as they are, with no projecting
                ' step.
                If FCIOut.FeatureClass.ShapeType <> FCI.FeatureClass.ShapeType Then
                    MsgLog.AddMessage("The input and output feature data sources are not of the same type.", SEMessageType.mtError)
                    Calculate = 0 : Exit Function
                End If

                If FCI.SpatialReference.FactoryCode <> FCIOut.SpatialReference.FactoryCode Then
                    MsgLog.AddMessage("The projections of the input and output data sources must be identical for this tool.", SEMessageType.mtError)
                    Calculate = 0 : Exit Function
                End If

                'Set up fields that need copying
                Dim iFldArray(,) As Integer = Nothing
                If bCopyFlds = True Then
                    Dim pFields As IFields
                    pFields = FCI.FeatureClass.Fields
                    bCopyFlds = False
                    ' The array has the same layout as in Clip: column 0 holds a source field
                    ' index and column 1 the matching output field index.
                    iFldArray = CopyFCFieldsToNewFC(FCI, FCIOut)
                    If Not iFldArray Is Nothing Then
                        bCopyFlds = True
                        iIndexCount = iFldArray.GetUpperBound(0)
                        MsgLog.AddMessage("The values in the copied fields may not accurately reflect values for the adjusted features. It is recommended you review those fields and update them if appropriate.", SEMessageType.mtWarning)
                    End If
                End If

                StatusMessage = "Extracting..."

                Dim pFeature As IFeature
                Dim pGeomBag As IGeometryBag
                Dim pGeomColl, pPartsGeomColl As IGeometryCollection
                Dim pPolygonPartsGeom, pPolgonGeometry As IPolygon4
                Dim pExteriorRingBag As IGeometryBag
                Dim pExteriorRingColl As IGeometryCollection
                Dim i As Integer
                Dim j As Integer
                Dim iRingCounter As Integer
                Dim pRing As IRing
                Dim iFieldCounter As Integer
                Dim iInsCount As Integer

                pFeatureCursor = FCI.GetFeatureCursor(Nothing)
                pFeature = pFeatureCursor.NextFeature()
                ' The expected count is used only for the progress percentage.
                iInsCount = FCI.FeatureCount


                pInsrtCur = FCIOut.FeatureClass.Insert(True)
                pInsFB = FCIOut.FeatureClass.CreateFeatureBuffer()

                FCIOut.StartEditing()
                FCIOut.StartLoadOnlyMode()
                iFeatureCounter = 1

                ' Outermost mode writes one output row per outermost component, so a two-part
                ' input polygon produces two rows carrying the same copied attributes.
                If bOutermost = True Then
                    Do Until pFeature Is Nothing
                        InformProgress(Int(((iFeatureCounter * 100) / iInsCount)))
                        If Not pFeature.Shape Is Nothing AndAlso pFeature.Shape.IsEmpty = False Then
                            pPolgonGeometry = pFeature.Shape
                            'Get the Geometry bag and process each piece as appropriate.
                            pGeomBag = pPolgonGeometry.OutermostComponentBag
                            pGeomColl = pGeomBag
                            For i = 0 To pGeomColl.GeometryCount - 1
                                'Retrieve the feature part, simplify
                                pPolygonPartsGeom = pGeomColl.Geometry(i)
                                ' The component is simplified in place and becomes the shape of
                                ' the reused buffer, replacing the previous feature's shape.
                                pPolygonPartsGeom.SimplifyPreserveFromTo()
                                pInsFB.Shape = pPolygonPartsGeom
                                'Process new feature, copying values if necessary
                                If bCopyFlds = True Then
                                    For iFieldCounter = 0 To iIndexCount
                                        pInsFB.Value(iFldArray(iFieldCounter, 1)) = pFeature.Value(iFldArray(iFieldCounter, 0))
                                    Next iFieldCounter
                                End If
                                pInsrtCur.InsertFeature(pInsFB)
                                ' j starts at 0 and is shared by all three modes. The check comes
                                ' before the increment, so the first flush follows the 501st
                                ' insert and later flushes follow every further 500 inserts.
                                If j = 500 Then
                                    pInsrtCur.Flush()
                                    j = 0
                                End If
                                j += 1
                                pPolygonPartsGeom = Nothing
                            Next
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        iFeatureCounter += 1
                        ReleaseCOMObject(pFeature)
                        pFeature = pFeatureCursor.NextFeature
                        ' Cancel is checked only between features, so all parts of the current
                        ' feature are written first, and the flush and edit shutdown below still
                        ' run.
                        If G_CANCEL_ALL_PROCESSING = True Then Exit Do
                        System.Windows.Forms.Application.DoEvents()
                    Loop
                ElseIf bExterior = True Then
                    ' Exterior mode gathers all exterior rings of a feature into one new polygon,
                    ' dropping every hole, and writes one row per input feature. An island inside
                    ' a hole is also an exterior ring, so it is kept as a separate part.
                    Do Until pFeature Is Nothing
                        InformProgress(Int(((iFeatureCounter * 100) / iInsCount)))
                        If Not pFeature.Shape Is Nothing AndAlso pFeature.Shape.IsEmpty = False Then
                            pPolgonGeometry = pFeature.Shape
                            'Get the Geometry bag and process each piece as appropriate.
                            pGeomBag = pPolgonGeometry.ExteriorRingBag
                            pGeomColl = pGeomBag
                            pPolygonPartsGeom = New PolygonClass
                            pPartsGeomColl = pPolygonPartsGeom
                            For i = 0 To pGeomColl.GeometryCount - 1
                                pPartsGeomColl.AddGeometry(pGeomColl.Geometry(i))
                            Next
                            'Retrieve the feature part, simplify
                            pPolygonPartsGeom = pPartsGeomColl
                            pPolygonPartsGeom.SimplifyPreserveFromTo()
                            pInsFB.Shape = pPolygonPartsGeom
                            'Process new feature, copying values if necessary
                            If bCopyFlds = True Then
                                For iFieldCounter = 0 To iIndexCount
                                    pInsFB.Value(iFldArray(iFieldCounter, 1)) = pFeature.Value(iFldArray(iFieldCounter, 0))
                                Next iFieldCounter
                            End If
                            pInsrtCur.InsertFeature(pInsFB)
                            If j = 500 Then
                                pInsrtCur.Flush()
                                j = 0
                            End If
                            j += 1
                            pPolygonPartsGeom = Nothing
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        iFeatureCounter += 1
                        ReleaseCOMObject(pFeature)
                        pFeature = pFeatureCursor.NextFeature
                        If G_CANCEL_ALL_PROCESSING = True Then Exit Do
                        System.Windows.Forms.Application.DoEvents()
                    Loop
                ElseIf bInterior = True Then
                    ' Interior mode walks each exterior ring and, where it has holes, builds a
                    ' polygon from those interior rings, writing one row per such ring. Features
                    ' without holes produce no output but are still counted as visited.
                    Do Until pFeature Is Nothing
                        InformProgress(Int(((iFeatureCounter * 100) / iInsCount)))
                        If Not pFeature.Shape Is Nothing AndAlso pFeature.Shape.IsEmpty = False Then
                            pPolgonGeometry = pFeature.Shape
                            'Get the Geometry bag and process each piece as appropriate.
                            pExteriorRingBag = pPolgonGeometry.ExteriorRingBag
                            pExteriorRingColl = pExteriorRingBag
                            'Loop the exterior rings
                            For iRingCounter = 0 To pExteriorRingColl.GeometryCount - 1
                                pRing = pExteriorRingColl.Geometry(iRingCounter)
                                'Are there any interior rings?
                                If pPolgonGeometry.InteriorRingCount(pRing) > 0 Then
                                    pPolygonPartsGeom = New PolygonClass
                                    pPartsGeomColl = pPolygonPartsGeom
                                    pGeomBag = pPolgonGeometry.InteriorRingBag(pRing)
                                    pGeomColl = pGeomBag
                                    For i = 0 To pGeomColl.GeometryCount - 1
                                        pPartsGeomColl.AddGeometry(pGeomColl.Geometry(i))
                                    Next
                                    'Retrieve the feature part, simplify
                                    pPolygonPartsGeom = pPartsGeomColl
                                    pPolygonPartsGeom.SimplifyPreserveFromTo()
                                    pInsFB.Shape = pPolygonPartsGeom
                                    'Process new feature, copying values if necessary
                                    If bCopyFlds = True Then
                                        For iFieldCounter = 0 To iIndexCount
                                            pInsFB.Value(iFldArray(iFieldCounter, 1)) = pFeature.Value(iFldArray(iFieldCounter, 0))
                                        Next iFieldCounter
                                    End If
                                    pInsrtCur.InsertFeature(pInsFB)
                                    If j = 500 Then
                                        pInsrtCur.Flush()
                                        j = 0
                                    End If
                                    j += 1
                                End If
                                pPolygonPartsGeom = Nothing
                                System.Windows.Forms.Application.DoEvents()
                            Next
                        End If
                        iFeatureCounter += 1
                        ReleaseCOMObject(pFeature)
                        pFeature = pFeatureCursor.NextFeature
                        If G_CANCEL_ALL_PROCESSING = True Then Exit Do
                        System.Windows.Forms.Application.DoEvents()
                    Loop
                End If

                ' The last flush writes any rows still buffered since the most recent 500-insert
                ' flush, before load-only mode and the edit session end.
                pInsrtCur.Flush()

                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()


            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                'Release objects
                ReleaseCOMObject(pFeatureCursor)
                ReleaseCOMObject(pInsFB)
                ReleaseCOMObject(pInsrtCur)

                StatusMessage = ""
                InformProgress(0)

            End Try

            ' iFeatureCounter starts at 1 and rises once per visited feature, so subtracting 1
            ' gives the visit count. For example, 4 visited features leave it at 5 and the method
            ' returns 4.
            Return iFeatureCounter - 1
        End Function

    End Class

End Namespace
