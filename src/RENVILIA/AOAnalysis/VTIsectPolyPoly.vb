' Overlays zone polygons with a second polygon layer and writes summaries of one numeric field
' from the overlapping polygons onto each zone feature. The setters and properties store the two
' sources, the field, the output mode and a name prefix. Calculate checks these, sets up the
' output fields, then walks the zones with an update cursor while an edit session and load-only
' mode are open. For each zone it searches the second layer, intersects each hit, and builds
' either area per class value (thematic) or a weighted mean, minimum, maximum and weighted sum.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Reports progress through the inherited monitor and stops early when the shared cancel flag is
''' set.
''' </summary>
Friend Class VTIsectPolyPoly
    Inherits BTProgressMonitor

#Region "Variable Declarations"
    ''' <summary>
    ''' Put in front of every output field name that Calculate asks for, so different prefixes give
    ''' separate sets of fields on the same zone layer.
    ''' </summary>
    Private sPrefix As String
    Private FCI As UTFeatureClassInterface          'zones
    Private FCI2 As UTFeatureClassInterface         'layers to be clipped and stats calculated
    ''' <summary>
    ''' Must name a field of the second source that is neither string nor geometry; in thematic mode
    ''' it must also be an integer type.
    ''' </summary>
    Private sFld As String = ""

    Private bThematic As Boolean = False        'summarize by majority
    ''' <summary>
    ''' Read only inside the thematic branch of Calculate; it has no effect otherwise.
    ''' </summary>
    Private bProportion As Boolean = False      'output proportions (only works when thematic=TRUE)

    Private TSL() As Double
    ''' <summary>
    ''' Unique values of the summary field, filled by Calculate in thematic mode; their order sets
    ''' the order of the output fields and of the per-class area totals.
    ''' </summary>
    Private UV() As String
    ''' <summary>
    ''' The four flags choose which non-thematic fields are written; if all are False and thematic
    ''' is off, Calculate refuses to run.
    ''' </summary>
    Private bAWM As Boolean = True         'area weighted mean
    Private bMin As Boolean = True         'minimum value
    Private bMax As Boolean = True         'maximum value
    Private bSum As Boolean = True         'area weighted sum
#End Region

#Region "External Procedures and Functions"
    Friend Sub New()
        'do nothing
    End Sub

    Friend Sub SetPrefix(ByVal Prefix As String)
        sPrefix = Prefix
    End Sub

    Friend WriteOnly Property ZonalFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal value As UTFeatureClassInterface)
            ' A Nothing value is ignored, so the source set earlier is kept.
            If value IsNot Nothing Then FCI = value
        End Set
    End Property
    Friend WriteOnly Property SummaryFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal value As UTFeatureClassInterface)
            If value IsNot Nothing Then FCI2 = value
        End Set
    End Property
    Friend WriteOnly Property SummaryField() As String
        Set(ByVal value As String)
            sFld = value
        End Set
    End Property

    Friend Property Thematic() As Boolean
        Get
            Return bThematic
        End Get
        Set(ByVal value As Boolean)
            bThematic = value
        End Set
    End Property

    Friend Property Proportion() As Boolean
        Get
            Return bProportion
        End Get
        Set(ByVal value As Boolean)
            bProportion = value
        End Set
    End Property


    Friend Property IncludeAreaWeightedMeanField() As Boolean
        Get
            Return bAWM
        End Get
        Set(ByVal value As Boolean)
            bAWM = value
        End Set
    End Property
    Friend Property IncludeMinimumField() As Boolean
        Get
            Return bMin
        End Get
        Set(ByVal value As Boolean)
            bMin = value
        End Set
    End Property
    Friend Property IncludeMaximumField() As Boolean
        Get
            Return bMax
        End Get
        Set(ByVal value As Boolean)
            bMax = value
        End Set
    End Property
    Friend Property IncludeAreaWeightedSumField() As Boolean
        Get
            Return bSum
        End Get
        Set(ByVal value As Boolean)
            bSum = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 when a check fails; otherwise returns the number of zone features visited,
    ''' including skipped empty ones, which is fewer when cancelled. On an exception it sets G_ERROR
    ''' and then either shows the error or rethrows it, depending on G_DEBUG.
    ''' </summary>
    Friend Function Calculate() As Integer
        Dim lIntCnt, lIntCnt2, i As Integer
        Dim inFeatCursor, interCursor As IFeatureCursor
        Dim lQueryFilter As ISpatialFilter
        Dim lTestString As String = ""
        Dim iTemp As Integer
        Dim bLongNameWarned As Boolean = False
        Dim bEditing As Boolean = False
        Dim bLoadOnly As Boolean = False

        Try
            If FCI Is Nothing Then
                MsgLog.AddMessage("The input polygon feature source has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If
            If FCI2 Is Nothing Then
                MsgLog.AddMessage("The second polygon feature source has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            If sFld = "" Then
                MsgLog.AddMessage("The field to summarize in the second polygon data source has not been correctly specified.", SEMessageType.mtError)
                Return 0
            Else
                ' iTemp is kept past validation and later used as the field position when reading
                ' each feature of the second source.
                iTemp = FCI2.FeatureClass.FindField(sFld)
                If iTemp = -1 Then
                    MsgLog.AddMessage("The field to summarize in the second polygon data source could not be found.", SEMessageType.mtError)
                    Return 0
                Else
                    If FCI2.FeatureClass.Fields.Field(iTemp).Type = esriFieldType.esriFieldTypeString Or _
                    FCI2.FeatureClass.Fields.Field(iTemp).Type = esriFieldType.esriFieldTypeGeometry Then
                        MsgLog.AddMessage("The field to summarize in the second polygon data source is not a supported field type.", SEMessageType.mtError)
                        Return 0
                    Else
                        ' Thematic mode turns each distinct value into its own output field and
                        ' class, so only integer fields are accepted.
                        If bThematic = True Then
                            If FCI2.FeatureClass.Fields.Field(iTemp).Type <> esriFieldType.esriFieldTypeInteger And _
                                FCI2.FeatureClass.Fields.Field(iTemp).Type <> esriFieldType.esriFieldTypeSmallInteger Then
                                MsgLog.AddMessage("The field to summarize is not an integer field and therefore cannot be treated as a thematic variable.", SEMessageType.mtError)
                                Return 0
                            End If
                        End If
                    End If
                End If
            End If

            If bThematic = False And bAWM = False And bMin = False And bMax = False And bSum = False Then
                MsgLog.AddMessage("All summary statistic fields have been disabled (nothing to report).", SEMessageType.mtError)
                Return 0
            End If


            Dim FM As New UTFieldManager(MsgLog)
            Dim iFieldIndexes() As Integer
            FM.FeatureClassInterface = FCI
            If bThematic = True Then
                ' A Nothing result is treated as failure; an array with entries fixes how many
                ' class fields there are.
                UV = VectorUniqueValues(FCI2, sFld, 0)
                If UV Is Nothing Then
                    MsgLog.AddMessage("Unable to obtain a list of unique values from the specified polygon data source. Check that the field and data source was correctly specified.", SEMessageType.mtError)
                    Return 0
                End If
                ReDim iFieldIndexes(UV.GetUpperBound(0))
                For i = 0 To UV.GetUpperBound(0)
                    ' The class field name is the prefix plus "V" plus the value. Names over 10
                    ' characters get one warning, controlled by bLongNameWarned, because some file formats
                    ' cut names at that length.
                    lTestString = sPrefix & "V" & UV(i)
                    If lTestString.Length > 10 And bLongNameWarned = False Then
                        MsgLog.AddMessage("The combination of the prefix and unique values has resulted in a long field name that may exceed the limits of your data file format. If an error is generated, please use a shorter prefix or use a geodatabase file format as this can accomodate longer field names.", SEMessageType.mtWarning)
                        bLongNameWarned = True
                    End If
                    ' iFieldIndexes(i) is the zone-layer column for class UV(i); the two arrays
                    ' stay aligned by position for the whole run.
                    iFieldIndexes(i) = FM.GetFieldIndex(sPrefix & "V" & UV(i), esriFieldType.esriFieldTypeDouble, "", 30)
                Next
                For i = 0 To UV.GetUpperBound(0)
                    iFieldIndexes(i) = FM.GetFieldIndex(sPrefix & "V" & UV(i), esriFieldType.esriFieldTypeDouble, "", 30)
                Next
            Else
                ' Four fixed slots: 0 is AWM, 1 is MIN, 2 is MAX and 3 is AWS. A disabled slot
                ' stays 0, but each later write checks the same flag, so it is never used.
                ReDim iFieldIndexes(3)
                If bAWM = True Then iFieldIndexes(0) = FM.GetFieldIndex(sPrefix & "AWM", esriFieldType.esriFieldTypeDouble, "", 30)
                If bMin = True Then iFieldIndexes(1) = FM.GetFieldIndex(sPrefix & "MIN", esriFieldType.esriFieldTypeDouble, "", 30)
                If bMax = True Then iFieldIndexes(2) = FM.GetFieldIndex(sPrefix & "MAX", esriFieldType.esriFieldTypeDouble, "", 30)
                If bSum = True Then iFieldIndexes(3) = FM.GetFieldIndex(sPrefix & "AWS", esriFieldType.esriFieldTypeDouble, "", 30)

                If bAWM = True Then iFieldIndexes(0) = FM.GetFieldIndex(sPrefix & "AWM", esriFieldType.esriFieldTypeDouble, "", 30)
                If bMin = True Then iFieldIndexes(1) = FM.GetFieldIndex(sPrefix & "MIN", esriFieldType.esriFieldTypeDouble, "", 30)
                If bMax = True Then iFieldIndexes(2) = FM.GetFieldIndex(sPrefix & "MAX", esriFieldType.esriFieldTypeDouble, "", 30)
                If bSum = True Then iFieldIndexes(3) = FM.GetFieldIndex(sPrefix & "AWS", esriFieldType.esriFieldTypeDouble, "", 30)

            End If

            Dim TSL() As Double
            Dim dArea() As Double = Nothing
            Dim dOArea() As Double = Nothing
            'process features
            inFeatCursor = FCI.GetUpdateCursor(Nothing)
            Dim lngCount As Integer
            lngCount = FCI.FeatureCount
            ' The flags record what is open so that Finally closes only what was opened if an
            ' exception happens part way.
            FCI.StartEditing()
            bEditing = True
            FCI.StartLoadOnlyMode()
            bLoadOnly = True
            Dim inFeature, interFeature As IFeature
            Dim inGeometry As IPolygon
            Dim interGeometry As IPolygon
            Dim inFeatTopoRel As ITopologicalOperator
            Dim interGeoArea As IArea
            inFeature = inFeatCursor.NextFeature
            lIntCnt = 1
            StatusMessage = "Processing..."
            Do Until inFeature Is Nothing
                ' The +1 keeps progress below 100; with 4 zones, the first gives Int(100/5)=20 and
                ' the last gives Int(400/5)=80.
                InformProgress(Int((lIntCnt * 100) / (lngCount + 1)))
                ' A zone with a null or empty shape is not updated, but it is still counted in the
                ' returned total.
                If inFeature.Shape Is Nothing Then
                Else
                    If inFeature.Shape.IsEmpty = True Then
                    Else
                        ' Working on a copy means simplifying does not change the stored shape.
                        ' Simplify makes the polygon valid as the operand of the topological
                        ' operator used below.
                        inGeometry = inFeature.ShapeCopy
                        inGeometry.SimplifyPreserveFromTo()
                        inFeatTopoRel = inGeometry
                        If bThematic = True Then
                            ' Per-zone buffers are reset here: one area total per class in
                            ' thematic mode, or 101 parallel slots for value, overlap area and
                            ' whole-polygon area otherwise.
                            ReDim TSL(UV.GetUpperBound(0))
                        Else
                            ReDim TSL(100)
                            ReDim dArea(100)
                            ReDim dOArea(100)
                            lIntCnt2 = 0
                        End If

                        lQueryFilter = New SpatialFilter
                        lQueryFilter.Geometry = inGeometry
                        lQueryFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        ' With recycling set to False, each returned feature is a separate object,
                        ' which is needed because each one is released on its own.
                        interCursor = FCI2.FeatureClass.Search(lQueryFilter, False)
                        interFeature = interCursor.NextFeature
                        Do Until interFeature Is Nothing
                            If interFeature.Shape Is Nothing Then
                            Else
                                If interFeature.Shape.IsEmpty = True Then
                                Else
                                    interGeometry = interFeature.ShapeCopy
                                    ' The 2-dimension intersection gives the shared area. Polygons
                                    ' that only touch give zero area and are dropped by the next
                                    ' test.
                                    Dim outGeometry As IPolygon = inFeatTopoRel.Intersect(interGeometry, esriGeometryDimension.esriGeometry2Dimension)
                                    interGeoArea = outGeometry
                                    If interGeoArea.Area > 0 Then
                                        If bThematic = True Then
                                            For i = 0 To UV.GetUpperBound(0)
                                                ' The field value is compared with the string form
                                                ' from UV; the first match gets the overlap area. A
                                                ' value not in UV adds nothing.
                                                If interFeature.Value(iTemp) = UV(i) Then
                                                    TSL(i) += interGeoArea.Area
                                                    Exit For
                                                End If
                                            Next
                                        Else
                                            ' The arrays grow together by 100 when full; for
                                            ' example, at the 102nd overlap lIntCnt2 is 101, the
                                            ' upper bound 100 is too small, and all three grow to
                                            ' an upper bound of 200.
                                            If TSL.GetUpperBound(0) < lIntCnt2 Then
                                                ReDim Preserve TSL(TSL.GetUpperBound(0) + 100)
                                                ReDim Preserve dArea(dArea.GetUpperBound(0) + 100)
                                                ReDim Preserve dOArea(dOArea.GetUpperBound(0) + 100)
                                            End If
                                            TSL(lIntCnt2) = CDbl(interFeature.Value(iTemp))
                                            dArea(lIntCnt2) = interGeoArea.Area
                                            Dim interGeoArea2 As IArea = interGeometry
                                            ' This is the whole area of the second polygon, not
                                            ' just the part inside the zone; the weighted sum uses
                                            ' it to scale each value.
                                            dOArea(lIntCnt2) = interGeoArea2.Area  'the area of the polygon in the second featureclass
                                            lIntCnt2 += 1
                                        End If
                                    End If
                                End If
                            End If
                            ' Each second-source feature is released before the next is fetched,
                            ' so COM references do not pile up over the inner loop.
                            ReleaseCOMObject(interFeature)
                            interFeature = interCursor.NextFeature
                        Loop
                        ReleaseCOMObject(interCursor)
                        interCursor = Nothing

                        If bThematic = True Then
                            'update the table
                            Dim lngOArea As Double
                            If bProportion = True Then
                                Dim interGeoArea2 As IArea = inGeometry
                                ' The proportion denominator is the area of the simplified zone,
                                ' so class fractions are shares of the zone; for example, 25 and
                                ' 75 in a zone of 100 give 0.25 and 0.75.
                                lngOArea = interGeoArea2.Area 'the area of the input polygon feature only
                            End If
                            For i = 0 To UV.GetUpperBound(0)
                                If bProportion = True Then
                                    If lngOArea = 0 Then
                                        ' Double.MinValue marks a zone whose area is zero, since
                                        ' no proportion can be computed.
                                        inFeature.Value(iFieldIndexes(i)) = Double.MinValue
                                    Else
                                        inFeature.Value(iFieldIndexes(i)) = TSL(i) / lngOArea
                                    End If
                                Else
                                    inFeature.Value(iFieldIndexes(i)) = TSL(i)
                                End If
                            Next
                        Else
                            ' No overlap with positive area: every enabled field gets the
                            ' Double.MinValue marker instead of a statistic.
                            If lIntCnt2 = 0 Then
                                If bAWM = True Then inFeature.Value(iFieldIndexes(0)) = Double.MinValue
                                If bMin = True Then inFeature.Value(iFieldIndexes(1)) = Double.MinValue
                                If bMax = True Then inFeature.Value(iFieldIndexes(2)) = Double.MinValue
                                If bSum = True Then inFeature.Value(iFieldIndexes(3)) = Double.MinValue
                            Else
                                'update the table
                                'dBandValue * dArea / dTotalArea
                                'TSL = summary field value
                                'dArea = area of overlapping area in zone polygon
                                'dOArea = area of polygon in second polygon feature class
                                Dim lngMin As Double = TSL(0)
                                Dim lngMax As Double = TSL(0)
                                Dim lngAWS As Double = TSL(0) * dArea(0)
                                Dim lngTotalArea As Double = dArea(0)
                                ' AWS weights each value by the fraction of its source polygon
                                ' that lies inside the zone, so a value is split among zones by
                                ' area.
                                Dim lngAWSoA As Double = TSL(0) * dArea(0) / dOArea(0)
                                For i = 1 To lIntCnt2 - 1
                                    If TSL(i) < lngMin Then lngMin = TSL(i)
                                    If TSL(i) > lngMax Then lngMax = TSL(i)
                                    lngAWS += TSL(i) * dArea(i)
                                    lngTotalArea += dArea(i)
                                    lngAWSoA += TSL(i) * dArea(i) / dOArea(i)
                                Next
                                If bAWM = True Then inFeature.Value(iFieldIndexes(0)) = lngAWS / lngTotalArea
                                If bMin = True Then inFeature.Value(iFieldIndexes(1)) = lngMin
                                If bMax = True Then inFeature.Value(iFieldIndexes(2)) = lngMax
                                If bSum = True Then inFeature.Value(iFieldIndexes(3)) = lngAWSoA
                            End If
                        End If
                        ' The zone is written back through the same cursor it came from; skipped
                        ' zones never reach this call.
                        inFeatCursor.UpdateFeature(inFeature)
                    End If
                End If
                ReleaseCOMObject(inFeature)
                inFeature = inFeatCursor.NextFeature
                lIntCnt += 1
                ' Cancellation is checked after each zone; zones already updated are still
                ' committed when editing stops below.
                If G_CANCEL_ALL_PROCESSING = True Then Exit Do
                ' Lets the interface process events during the loop, which is how a cancel request
                ' can set the flag.
                System.Windows.Forms.Application.DoEvents()
            Loop
            ' The modes are closed in reverse order of opening, and the flags are cleared so that
            ' Finally does not close them again.
            FCI.StopLoadOnlyMode()
            bLoadOnly = False
            FCI.StopEditing()
            bEditing = False

        Catch e As Exception
            G_ERROR = True
            ' When the error is only shown, execution goes on to return the count reached so far.
            If G_DEBUG = True Then ShowErrorMessage(e) Else Throw
        Finally
            InformProgress(0)
            StatusMessage = ""
            If interCursor IsNot Nothing Then ReleaseCOMObject(interCursor)
            ' Runs only if an exception left load-only mode or the edit session open, closing them
            ' in the same order as the normal path.
            If bLoadOnly = True Then FCI.StopLoadOnlyMode()
            If bEditing = True Then FCI.StopEditing()
            ReleaseCOMObject(inFeatCursor)
        End Try
        ' lIntCnt starts at 1 and goes up once per visited zone, so subtracting 1 gives the number
        ' of zones visited.
        Return lIntCnt - 1
    End Function
#End Region


End Class
End Namespace
