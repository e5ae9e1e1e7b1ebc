' Intersects features of one feature class against each other, or of a first class against a
' second, and writes each intersection part of the requested dimension (points, lines or polygons)
' as a new feature in an output class. A caller picks the inputs with one of the two setter
' methods, which also choose one-layer or two-layer mode, assigns the output and dimension, and
' then runs Calculate. Calculate walks every feature of the first input and searches the other
' input with a spatial filter. It clips each match with the Intersect helper and inserts the parts
' through one reused feature buffer, writing the ID values of both source features on each row.
' Simplify prepares both geometries before each clip.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

    Friend Class VTIntersectFeatures
        Inherits BTProgressMonitor

        ''' <summary>
        ''' First input; in one-layer mode it is searched against itself, otherwise its features
        ''' drive the loop while FCI2 is searched.
        ''' </summary>
        Private FCI1 As UTFeatureClassInterface
        Private FCI2 As UTFeatureClassInterface
        ''' <summary>
        ''' Receives the intersection features; Calculate opens and closes its edit session around
        ''' the whole run.
        ''' </summary>
        Private FCIOut As UTFeatureClassInterface
        Private dDist As Double = 0.0
        Private bUseFld As Boolean
        Private sFld1 As String = ""
        Private sFld2 As String = ""
        Private bCopyFlds As Boolean = False
        Private bUseSel1 As Boolean = False
        Private bUseSel2 As Boolean = False
        ''' <summary>
        ''' Spatial relation used to find candidate features; only candidates that pass it reach the
        ''' geometric intersection.
        ''' </summary>
        Private pSpRel As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects
        ''' <summary>
        ''' Set by whichever setter ran last; True makes Calculate pair the first input with itself.
        ''' </summary>
        Private bOneLayer As Boolean = True

        'output dimension
        Private Dimension As Integer = 0

        Friend Sub New()
        End Sub


        ''' <summary>
        ''' Selects one-layer mode: the UID field is read from both sides of each pair, so each
        ''' output row holds the two features' values of the same field.
        ''' </summary>
        Friend Sub SetOneInputFeatureClassInterface(ByVal FeatureClassInterface As UTFeatureClassInterface, ByVal UIDField As String)
            FCI1 = FeatureClassInterface
            sFld1 = UIDField
            bOneLayer = True
        End Sub

        ''' <summary>
        ''' Selects two-layer mode; UIDField1 must exist in the first class and UIDField2 in the
        ''' second, or Calculate logs an error and returns 0.
        ''' </summary>
        Friend Sub SetTwoInputFeatureClassInterfaces(ByVal FeatureClassInterface1 As UTFeatureClassInterface, ByVal UIDField1 As String, ByVal FeatureClassInterface2 As UTFeatureClassInterface, ByVal UIDField2 As String)
            FCI1 = FeatureClassInterface1
            sFld1 = UIDField1
            FCI2 = FeatureClassInterface2
            sFld2 = UIDField2
            bOneLayer = False
        End Sub

        Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' A Nothing value is dropped, and any output set before stays in place.
                If Not Value Is Nothing Then
                    FCIOut = Value
                Else
                    'ignore
                End If
            End Set
        End Property

        Friend Property OutputDimension() As Integer
            Get
                Return Dimension
            End Get
            Set(ByVal Value As Integer)
                ' Only 0 (points), 1 (lines) and 2 (polygons) are kept; setting 3, for example,
                ' logs an error and leaves the earlier dimension unchanged, so Calculate's Select
                ' Case always sees a handled value.
                If Value >= 0 And Value < 3 Then
                    Dimension = Value
                Else
                    MsgLog.AddMessage("The supported output dimension values are 0, 1 and 2", SEMessageType.mtError)
                End If

            End Set
        End Property

        ''' <summary>
        ''' When True, Calculate asks for the first input's attribute fields to be added to the
        ''' output and copies their values from the first-input feature of each pair.
        ''' </summary>
        Friend WriteOnly Property CopyAttributeFields() As Boolean
            Set(ByVal Value As Boolean)
                bCopyFlds = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the number of output features written, or 0 when a check fails. An exception is
        ''' rethrown unless G_DEBUG is set, in which case it is shown and 0 is returned.
        ''' </summary>
        Friend Function Calculate() As Integer
            Dim iFldR1 As Integer
            Dim iFldR2 As Integer
            Dim iFldF1 As Integer
            Dim iFldF2 As Integer
            Dim iCopyUB As Integer
            Dim pRFeat1 As IFeature = Nothing
            Dim pRCursor1 As IFeatureCursor = Nothing
            Dim pRBuf1 As IFeatureBuffer
            Dim pBw As IFeatureCursor
            Dim pCw As IFeatureCursor = Nothing
            ' Field map from the attribute copy: column 0 is a field index in the first input,
            ' column 1 the matching index in the output.
            Dim pFieldVals(,) As Integer
            pRBuf1 = Nothing
            Try
                'check the input and output feature class
                If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                    Calculate = 0
                    Exit Function
                End If
                If FCI1 Is Nothing OrElse FCI1.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
                    Calculate = 0
                    Exit Function
                Else
                    If Not bOneLayer Then
                        If FCI2 Is Nothing OrElse FCI2.FeatureClass Is Nothing Then
                            ErrorCode = 1
                            MsgLog.AddMessage("The second input feature class has not been correctly specified.", SEMessageType.mtError)
                            Calculate = 0
                            Exit Function
                        End If
                    End If
                End If
                If bOneLayer Then
                    ' A single feature has no other feature of its own class to meet, so fewer
                    ' than two ends the run with a warning and 0.
                    If FCI1.FeatureCount < 2 Then
                        MsgLog.AddMessage("Only one feature detected, no intersections possible.", SEMessageType.mtWarning)
                        Calculate = 0
                        Exit Function
                    End If
                End If
                'feature files validated, make sure necessary fields are present
                iFldF1 = FCI1.FeatureClass.FindField(FCI1.FeatureClass.OIDFieldName)
                ' The object ID field is required in both modes; the one-layer loop compares its
                ' values to visit each pair only once.
                If iFldF1 = -1 Then
                    MsgLog.AddMessage("Error: a feature ID field could not be located for the input feature data source", SEMessageType.mtError)
                    Calculate = 0
                    Exit Function
                End If
                iFldR1 = FCI1.FeatureClass.FindField(sFld1)
                If iFldR1 = -1 Then
                    MsgLog.AddMessage("Error: the input unique ID field could not be located for the input feature data source", SEMessageType.mtError)
                    Calculate = 0
                    Exit Function
                End If
                If bOneLayer Then
                    ' In one-layer mode both sides of a pair come from the same class, so the
                    ' second ID is read from the same field.
                    iFldR2 = iFldR1
                Else
                    iFldR2 = FCI2.FeatureClass.FindField(sFld2)
                    If iFldR2 = -1 Then
                        MsgLog.AddMessage("Error: the input unique ID field could not be located for the second input feature data source", SEMessageType.mtError)
                        Calculate = 0
                        Exit Function
                    End If
                End If

                'transfer attribute fields if we choose
                If bCopyFlds Then
                    ' The flag is cleared first and set again only when the copy returns a field
                    ' map, so a failed copy turns attribute copying off; being a class field, it
                    ' stays off for later runs until CopyAttributeFields sets it again.
                    bCopyFlds = False
                    pFieldVals = CopyFCFieldsToNewFC(FCI1, FCIOut)
                    If Not pFieldVals Is Nothing Then
                        bCopyFlds = True
                        ' iCopyUB is the last row of the field map; each copy loop below runs from
                        ' 0 to it.
                        iCopyUB = pFieldVals.GetUpperBound(0)
                    End If
                End If
                'run the Intersect analysis procedure
                Dim pSf As ISpatialFilter = Nothing
                Dim pCursor As IFeatureCursor = Nothing
                Dim pIdentFeat As IFeature = Nothing
                Dim pFOut1 As IFeature
                Dim iLoop As Integer
                Dim pGeomColOut As IGeometryCollection = Nothing
                Dim pGeomCol1 As ESRI.ArcGIS.Geometry.IGeometry
                Dim pGeomCol2 As ESRI.ArcGIS.Geometry.IGeometry


                'create a new field in the output file to retain the original file uid

                Dim pFieldMgr As New UTFieldManager(MsgLog)
                ' The field manager works on the output class; each GetFieldIndex call below
                ' yields the output field where one side's UID value is written.
                pFieldMgr.FeatureClassInterface = FCIOut

                Dim iFldFID1leveled As Integer
                Dim iFldFID2leveled As Integer
                ' String UID fields keep their source length in the output, while any other type
                ' is requested with a length of 30. The same source field name is requested twice,
                ' once with "R1" and once with "R2", giving one field for each feature of a pair.
                If FCI1.FeatureClass.Fields.Field(iFldR1).Type = esriFieldType.esriFieldTypeString Then
                    iFldFID1leveled = pFieldMgr.GetFieldIndex(sFld1, FCI1.FeatureClass.Fields.Field(iFldR1).Type, "R1", FCI1.FeatureClass.Fields.Field(iFldR1).Length)
                Else
                    iFldFID1leveled = pFieldMgr.GetFieldIndex(sFld1, FCI1.FeatureClass.Fields.Field(iFldR1).Type, "R1", 30)
                End If
                ' In one-layer mode the second ID field takes the first field's name, type and
                ' length.
                If bOneLayer Then
                    If FCI1.FeatureClass.Fields.Field(iFldR1).Type = esriFieldType.esriFieldTypeString Then
                        iFldFID2leveled = pFieldMgr.GetFieldIndex(sFld1, FCI1.FeatureClass.Fields.Field(iFldR1).Type, "R2", FCI1.FeatureClass.Fields.Field(iFldR1).Length)
                    Else
                        iFldFID2leveled = pFieldMgr.GetFieldIndex(sFld1, FCI1.FeatureClass.Fields.Field(iFldR1).Type, "R2", 30)
                    End If
                Else
                    If FCI2.FeatureClass.Fields.Field(iFldR2).Type = esriFieldType.esriFieldTypeString Then
                        iFldFID2leveled = pFieldMgr.GetFieldIndex(sFld2, FCI2.FeatureClass.Fields.Field(iFldR2).Type, "R2", FCI2.FeatureClass.Fields.Field(iFldR2).Length)
                    Else
                        iFldFID2leveled = pFieldMgr.GetFieldIndex(sFld2, FCI2.FeatureClass.Fields.Field(iFldR2).Type, "R2", 30)
                    End If
                End If

                'start an editing loop
                FCIOut.StartEditing()
                ' Load-only mode is entered inside the edit session; the Finally block leaves it
                ' before the session stops, the reverse of this order.
                FCIOut.StartLoadOnlyMode()
                ' Insert(True) asks for a buffered insert cursor, so inserted rows are held until
                ' Flush; the loops flush after each input feature and once more at Done.
                pCw = FCIOut.FeatureClass.Insert(True)
                ' A single buffer is filled and inserted again for every output row; each write
                ' overwrites its shape, both ID values and any copied attributes.
                pRBuf1 = FCIOut.FeatureClass.CreateFeatureBuffer()
                ' The driving cursor is opened with no filter on the first input.
                pRCursor1 = FCI1.GetFeatureCursor(Nothing)
                pRFeat1 = pRCursor1.NextFeature()
                Dim lOutCount As Integer = 0
                Dim iPcount As Integer = 1
                ' Progress is the share of first-input features reached: for example, the 3rd of
                ' 12 reports Int(300 / 12) = 25 percent.
                Dim iPtotal As Integer = FCI1.FeatureCount
                StatusMessage = "Intersecting..."

                'Avoid duplicates
                If bOneLayer Then
                    ' Each feature is searched against its own class; the object ID test below
                    ' keeps only candidates with a higher ID, so each overlapping pair is written
                    ' once and a feature is never paired with itself.
                    Do Until pRFeat1 Is Nothing
                        InformProgress(Int((iPcount * 100) / iPtotal))

                        'process the feature
                        pGeomCol1 = pRFeat1.ShapeCopy
                        ' ShapeCopy leaves the stored feature untouched while Simplify rewrites
                        ' the copy before it serves as filter geometry and intersection operand.
                        Call Simplify(pGeomCol1)
                        pSf = New SpatialFilter
                        pSf.GeometryField = FCI1.FeatureClass.ShapeFieldName
                        pSf.SpatialRel = pSpRel
                        pSf.Geometry = pGeomCol1
                        ' Errors for one input feature are caught here. With G_DEBUG they are
                        ' shown and the loop goes on with the next feature; otherwise they are
                        ' rethrown to the outer handler, which still closes the edit session.
                        Try
                            pCursor = FCI1.FeatureClass.Search(pSf, False)
                            pIdentFeat = pCursor.NextFeature
                            Do While Not pIdentFeat Is Nothing
                                ' Example: features with object IDs 3 and 7 overlap. While 3
                                ' drives the loop, 7 passes and the pair is written; while 7
                                ' drives it, 3 fails and the pair is skipped. The search also
                                ' returns the driving feature itself, and equal IDs fail the test.
                                If pIdentFeat.Value(iFldF1) > pRFeat1.Value(iFldF1) Then
                                    ' An empty candidate gets no intersection, and pGeomColOut is
                                    ' cleared so nothing is written for it.
                                    If Not pIdentFeat.Shape.IsEmpty Then
                                        pGeomCol2 = pIdentFeat.ShapeCopy
                                        Call Simplify(pGeomCol2)
                                        'obtain the type of intersection desired
                                        Select Case Dimension
                                            Case 0 'point output requested
                                                ' Intersect returns Nothing for an empty result, so
                                                ' a pair that meets only at a lower dimension than
                                                ' requested writes nothing.
                                                pGeomColOut = Intersect(pGeomCol1, pGeomCol2, esriGeometryDimension.esriGeometry0Dimension)
                                            Case 1 'line output requested
                                                pGeomColOut = Intersect(pGeomCol1, pGeomCol2, esriGeometryDimension.esriGeometry1Dimension)
                                            Case 2 'polygon output requested
                                                pGeomColOut = Intersect(pGeomCol1, pGeomCol2, esriGeometryDimension.esriGeometry2Dimension)
                                            Case Else
                                                'do nothing

                                        End Select
                                    Else
                                        pGeomColOut = Nothing
                                    End If
                                    ' The result is read as a geometry collection: a multipoint's
                                    ' parts are points, a polyline's parts are paths and a
                                    ' polygon's parts are rings, and the cases below turn these
                                    ' into single output shapes.
                                    If Not pGeomColOut Is Nothing Then
                                        If pGeomColOut.GeometryCount > 0 Then
                                            ' Each part of the result is written as its own
                                            ' feature (a polygon's holes with their exterior
                                            ' ring); parts whose type does not match the
                                            ' requested dimension are skipped.
                                            For iLoop = 0 To pGeomColOut.GeometryCount - 1
                                                If Not pGeomColOut.Geometry(iLoop) Is Nothing Then
                                                    'set the shape of the output feature
                                                    Select Case Dimension
                                                        Case 0 'point output requested
                                                            If Not pGeomColOut.Geometry(iLoop).GeometryType = esriGeometryType.esriGeometryPoint Then
                                                                Continue For
                                                            End If
                                                            pRBuf1.Shape = pGeomColOut.Geometry(iLoop)
                                                            ' R1 always gets the driving feature's UID and R2
                                                            ' the candidate's, so the first input's value lands
                                                            ' in the first ID field.
                                                            pRBuf1.Value(iFldFID1leveled) = pRFeat1.Value(iFldR1)
                                                            pRBuf1.Value(iFldFID2leveled) = pIdentFeat.Value(iFldR2)
                                                            If bCopyFlds Then
                                                                ' Attributes are copied from the driving feature
                                                                ' only, through the field map built before the loop.
                                                                For iFldF2 = 0 To iCopyUB
                                                                    pRBuf1.Value(pFieldVals(iFldF2, 1)) = pRFeat1.Value(pFieldVals(iFldF2, 0))
                                                                Next
                                                            End If


                                                            ' The row is buffered in the insert cursor and
                                                            ' counted toward the returned total.
                                                            pCw.InsertFeature(pRBuf1)
                                                            lOutCount += 1
                                                        Case 1 'line output requested
                                                            ' The parts of a polyline are paths: each is written as a polyline of its own.
                                                            If Not pGeomColOut.Geometry(iLoop).GeometryType = esriGeometryType.esriGeometryPath Then
                                                                Continue For
                                                            End If
                                                            ' A path cannot be a feature shape by itself, so it
                                                            ' is wrapped in a new polyline before it is stored.
                                                            Dim pNewPl As IGeometryCollection = New Polyline
                                                            pNewPl.AddGeometry(pGeomColOut.Geometry(iLoop))
                                                            pRBuf1.Shape = pNewPl
                                                            pRBuf1.Value(iFldFID1leveled) = pRFeat1.Value(iFldR1)
                                                            pRBuf1.Value(iFldFID2leveled) = pIdentFeat.Value(iFldR2)
                                                            If bCopyFlds Then
                                                                For iFldF2 = 0 To iCopyUB
                                                                    pRBuf1.Value(pFieldVals(iFldF2, 1)) = pRFeat1.Value(pFieldVals(iFldF2, 0))
                                                                Next
                                                            End If


                                                            pCw.InsertFeature(pRBuf1)
                                                            lOutCount += 1
                                                        Case 2 'polygon output requested
                                                            If pGeomColOut.Geometry(iLoop).GeometryType = esriGeometryType.esriGeometryPolygon Then
                                                                pRBuf1.Shape = pGeomColOut.Geometry(iLoop)
                                                                pRBuf1.Value(iFldFID1leveled) = pRFeat1.Value(iFldR1)
                                                                pRBuf1.Value(iFldFID2leveled) = pIdentFeat.Value(iFldR2)
                                                                If bCopyFlds Then
                                                                    For iFldF2 = 0 To iCopyUB
                                                                        pRBuf1.Value(pFieldVals(iFldF2, 1)) = pRFeat1.Value(pFieldVals(iFldF2, 0))
                                                                    Next
                                                                End If
                                                                pCw.InsertFeature(pRBuf1)
                                                                lOutCount += 1
                                                            ElseIf pGeomColOut.Geometry(iLoop).GeometryType = esriGeometryType.esriGeometryRing Then
                                                                ' A hole (a ring of negative area) goes into the polygon of its exterior
                                                                ' ring, not into one of its own.
                                                                If CType(pGeomColOut.Geometry(iLoop), IArea).Area < 0 Then Continue For
                                                                'make a new polygon of the exterior ring and its holes and set the shape
                                                                Dim pNewPg As IGeometryCollection = New Polygon
                                                                pNewPg.AddGeometry(pGeomColOut.Geometry(iLoop))
                                                                ' InteriorRingBag returns only the holes that belong
                                                                ' to this exterior ring, so each output polygon
                                                                ' carries its own holes and none from other exterior
                                                                ' rings of the result.
                                                                Dim pHoles As IGeometryCollection = CType(pGeomColOut, IPolygon4).InteriorRingBag(pGeomColOut.Geometry(iLoop))
                                                                For iHole As Integer = 0 To pHoles.GeometryCount - 1
                                                                    pNewPg.AddGeometry(pHoles.Geometry(iHole))
                                                                Next
                                                                pRBuf1.Shape = pNewPg
                                                                pRBuf1.Value(iFldFID1leveled) = pRFeat1.Value(iFldR1)
                                                                pRBuf1.Value(iFldFID2leveled) = pIdentFeat.Value(iFldR2)
                                                                If bCopyFlds Then
                                                                    For iFldF2 = 0 To iCopyUB
                                                                        pRBuf1.Value(pFieldVals(iFldF2, 1)) = pRFeat1.Value(pFieldVals(iFldF2, 0))
                                                                    Next
                                                                End If
                                                                pCw.InsertFeature(pRBuf1)
                                                                lOutCount += 1
                                                            End If
                                                    End Select
                                                End If
                                            Next iLoop
                                            ' Clearing the result keeps it from being written
                                            ' again for a later candidate.
                                            pGeomColOut = Nothing
                                        End If
                                    End If
                                End If
                                ' Each candidate is released as soon as it has been used, before
                                ' the next one is fetched.
                                ReleaseCOMObject(pIdentFeat)
                                'get next close feature
                                pIdentFeat = pCursor.NextFeature()
                                ' A cancel request ends the candidate search for this feature; the
                                ' outer loop checks the same flag and jumps to Done.
                                If G_CANCEL_ALL_PROCESSING Then
                                    Exit Do
                                End If
                            Loop
                            ' Writes the rows buffered for this input feature to the output.
                            pCw.Flush()
                        Catch ex As Exception
                            G_ERROR = True
                            If G_DEBUG Then
                                Call ShowErrorMessage(ex)
                            Else
                                Throw
                            End If
                        Finally
                            'release cursor and filter
                            ReleaseCOMObject(pSf)
                            ' These releases run for every input feature, whether the search ended
                            ' normally, was cancelled or threw.
                            ReleaseCOMObject(pIdentFeat)
                            ReleaseCOMObject(pCursor)
                        End Try

                        'release the temporary object
                        Call ReleaseCOMObject(pRFeat1)
                        ' The next driving feature is fetched after the current one is released,
                        ' and iPcount follows it for the progress figure.
                        pRFeat1 = pRCursor1.NextFeature()
                        iPcount += 1
                        ' DoEvents lets the interface process a cancel request while the loop
                        ' runs.
                        System.Windows.Forms.Application.DoEvents()
                        If G_CANCEL_ALL_PROCESSING Then
                            ' Cancelling skips the rest of the input but still flushes and returns
                            ' the count of features written so far.
                            GoTo Done
                        End If
                    Loop
                Else
                    ' Each feature of the first input is searched against the second, and every
                    ' matching pair is processed; there is no object ID test because the two
                    ' features come from different classes.
                    Do Until pRFeat1 Is Nothing
                        InformProgress(Int((iPcount * 100) / iPtotal))

                        'process the feature
                        pGeomCol1 = pRFeat1.ShapeCopy
                        Call Simplify(pGeomCol1)

                        pSf = New SpatialFilter
                        pSf.GeometryField = FCI2.FeatureClass.ShapeFieldName
                        pSf.SpatialRel = pSpRel
                        ' The filter uses the stored shape of the driving feature, while the
                        ' intersection below uses its simplified copy.
                        pSf.Geometry = pRFeat1.Shape
                        Try
                            pCursor = FCI2.FeatureClass.Search(pSf, False)
                            pIdentFeat = pCursor.NextFeature
                            Do While Not pIdentFeat Is Nothing

                                'check the geometry to make sure that the feature actually matched
                                If Not pIdentFeat.Shape.IsEmpty Then
                                    pGeomCol2 = pIdentFeat.ShapeCopy
                                    Call Simplify(pGeomCol2)
                                    'obtain the type of intersection desired
                                    Select Case Dimension
                                        Case 0 'point output requested
                                            pGeomColOut = Intersect(pGeomCol1, pGeomCol2, esriGeometryDimension.esriGeometry0Dimension)
                                        Case 1 'line output requested
                                            pGeomColOut = Intersect(pGeomCol1, pGeomCol2, esriGeometryDimension.esriGeometry1Dimension)
                                        Case 2 'polygon output requested
                                            pGeomColOut = Intersect(pGeomCol1, pGeomCol2, esriGeometryDimension.esriGeometry2Dimension)
                                        Case Else
                                            'do nothing

                                    End Select
                                Else
                                    pGeomColOut = Nothing
                                End If
                                ' Unlike the one-layer branch, there is no part-count check here;
                                ' an empty collection makes the loop below run zero times.
                                If Not pGeomColOut Is Nothing Then


                                    For iLoop = 0 To pGeomColOut.GeometryCount - 1
                                        If Not pGeomColOut.Geometry(iLoop) Is Nothing Then

                                            'set the shape of the output feature
                                            Select Case Dimension
                                                Case 0 'point output requested
                                                    If Not pGeomColOut.Geometry(iLoop).GeometryType = esriGeometryType.esriGeometryPoint Then
                                                        Continue For
                                                    End If
                                                    pRBuf1.Shape = pGeomColOut.Geometry(iLoop)
                                                    pRBuf1.Value(iFldFID1leveled) = pRFeat1.Value(iFldR1)
                                                    pRBuf1.Value(iFldFID2leveled) = pIdentFeat.Value(iFldR2)
                                                    If bCopyFlds Then
                                                        For iFldF2 = 0 To iCopyUB
                                                            pRBuf1.Value(pFieldVals(iFldF2, 1)) = pRFeat1.Value(pFieldVals(iFldF2, 0))
                                                        Next
                                                    End If

                                                    pCw.InsertFeature(pRBuf1)
                                                    lOutCount += 1
                                                Case 1 'line output requested
                                                    ' The parts of a polyline are paths: each is written as a polyline of its own.
                                                    If Not pGeomColOut.Geometry(iLoop).GeometryType = esriGeometryType.esriGeometryPath Then
                                                        Continue For
                                                    End If
                                                    Dim pNewPl As IGeometryCollection = New Polyline
                                                    pNewPl.AddGeometry(pGeomColOut.Geometry(iLoop))
                                                    pRBuf1.Shape = pNewPl
                                                    pRBuf1.Value(iFldFID1leveled) = pRFeat1.Value(iFldR1)
                                                    pRBuf1.Value(iFldFID2leveled) = pIdentFeat.Value(iFldR2)
                                                    If bCopyFlds Then
                                                        For iFldF2 = 0 To iCopyUB
                                                            pRBuf1.Value(pFieldVals(iFldF2, 1)) = pRFeat1.Value(pFieldVals(iFldF2, 0))
                                                        Next
                                                    End If

                                                    pCw.InsertFeature(pRBuf1)
                                                    lOutCount += 1
                                                Case 2 'polygon output requested
                                                    If pGeomColOut.Geometry(iLoop).GeometryType = esriGeometryType.esriGeometryPolygon Then
                                                        pRBuf1.Shape = pGeomColOut.Geometry(iLoop)
                                                        pRBuf1.Value(iFldFID1leveled) = pRFeat1.Value(iFldR1)
                                                        pRBuf1.Value(iFldFID2leveled) = pIdentFeat.Value(iFldR2)
                                                        If bCopyFlds Then
                                                            For iFldF2 = 0 To iCopyUB
                                                                pRBuf1.Value(pFieldVals(iFldF2, 1)) = pRFeat1.Value(pFieldVals(iFldF2, 0))
                                                            Next
                                                        End If

                                                        pCw.InsertFeature(pRBuf1)
                                                        lOutCount += 1
                                                    ElseIf pGeomColOut.Geometry(iLoop).GeometryType = esriGeometryType.esriGeometryRing Then
                                                        ' A hole (a ring of negative area) goes into the polygon of its exterior
                                                        ' ring, not into one of its own.
                                                        If CType(pGeomColOut.Geometry(iLoop), IArea).Area < 0 Then Continue For
                                                        'make a new polygon of the exterior ring and its holes and set the shape
                                                        Dim pNewPg As IGeometryCollection = New Polygon
                                                        pNewPg.AddGeometry(pGeomColOut.Geometry(iLoop))
                                                        Dim pHoles As IGeometryCollection = CType(pGeomColOut, IPolygon4).InteriorRingBag(pGeomColOut.Geometry(iLoop))
                                                        For iHole As Integer = 0 To pHoles.GeometryCount - 1
                                                            pNewPg.AddGeometry(pHoles.Geometry(iHole))
                                                        Next
                                                        pRBuf1.Shape = pNewPg
                                                        pRBuf1.Value(iFldFID1leveled) = pRFeat1.Value(iFldR1)
                                                        pRBuf1.Value(iFldFID2leveled) = pIdentFeat.Value(iFldR2)
                                                        If bCopyFlds Then
                                                            For iFldF2 = 0 To iCopyUB
                                                                pRBuf1.Value(pFieldVals(iFldF2, 1)) = pRFeat1.Value(pFieldVals(iFldF2, 0))
                                                            Next
                                                        End If

                                                        pCw.InsertFeature(pRBuf1)
                                                        lOutCount += 1
                                                    End If
                                            End Select
                                        End If
                                    Next iLoop
                                    pGeomColOut = Nothing
                                End If
                                ReleaseCOMObject(pIdentFeat)
                                'get next close feature
                                pIdentFeat = pCursor.NextFeature()
                                If G_CANCEL_ALL_PROCESSING Then
                                    Exit Do
                                End If
                            Loop
                            pCw.Flush()
                        Catch ex As Exception
                            G_ERROR = True
                            If G_DEBUG Then
                                Call ShowErrorMessage(ex)
                            Else
                                Throw
                            End If
                        Finally
                            'release cursor and filter
                            ReleaseCOMObject(pSf)
                            ReleaseCOMObject(pIdentFeat)
                            ReleaseCOMObject(pCursor)
                        End Try

                        'release the temporary object
                        Call ReleaseCOMObject(pRFeat1)
                        pRFeat1 = pRCursor1.NextFeature()
                        iPcount += 1
                        ' Here the cancel check comes before DoEvents and leaves with Exit Do,
                        ' reaching the same Done flush as the one-layer branch.
                        If G_CANCEL_ALL_PROCESSING Then Exit Do
                        System.Windows.Forms.Application.DoEvents()
                    Loop
                End If


Done:
                ' Done is reached after either branch and by the cancel jump; this flush writes
                ' any rows still buffered before lOutCount becomes the result.
                pCw.Flush()

                'output the count of total records processed
                Calculate = lOutCount

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    Call ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                If Not FCIOut Is Nothing Then
                    ' Load-only mode is left before editing stops, the reverse of the order in
                    ' which they were entered.
                    FCIOut.StopLoadOnlyMode()
                    FCIOut.StopEditing()
                End If
                ' Each COM object held by the run is released here, including after an error or a
                ' cancel.
                ReleaseCOMObject(pRFeat1)
                ReleaseCOMObject(pRCursor1)
                ReleaseCOMObject(pRBuf1)
                ReleaseCOMObject(pCw)
                ' Status text and progress are reset so the monitor shows idle after the run.
                StatusMessage = ""
                InformProgress(0)
            End Try
        End Function

        ''' <summary>
        ''' Returns the part of the operator geometry not covered by pGeom; with no return type
        ''' declared, the result is an Object.
        ''' </summary>
        Public Function Subtract(ByVal pTopoOp As ITopologicalOperator, ByVal pGeom As IGeometry)
            Subtract = pTopoOp.Difference(pGeom)
        End Function

        ''' <summary>
        ''' Clips the first geometry to pGeom at the requested dimension and returns Nothing instead
        ''' of an empty geometry, so callers need only a Nothing check to skip pairs with no overlap
        ''' of that dimension.
        ''' </summary>
        Public Function Intersect(ByVal pTopoOp As ITopologicalOperator, ByVal pGeom As IGeometry, ByVal lDim As esriGeometryDimension) As IGeometry
            Intersect = pTopoOp.Intersect(pGeom, lDim)
            If Intersect.IsEmpty Then
                Intersect = Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the polygon's boundary as a polyline and then runs SimplifyNetwork on it.
        ''' </summary>
        Public Function GetOutline(ByVal pPolygon As IPolygon) As IPolyline
            Dim pTopo As ITopologicalOperator2
            pTopo = pPolygon
            GetOutline = pTopo.Boundary
            GetOutline.SimplifyNetwork()
        End Function

        ''' <summary>
        ''' Clearing IsKnownSimple first makes Simplify check and repair the geometry even when it
        ''' was flagged simple.
        ''' </summary>
        Public Sub Simplify(ByVal pTopoOp As ITopologicalOperator2)
            pTopoOp.IsKnownSimple = False
            pTopoOp.Simplify()
        End Sub
    End Class

End Namespace
