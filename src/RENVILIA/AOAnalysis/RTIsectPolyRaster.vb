' Computes statistics of raster cell values under each polygon and writes them into fields of the
' same polygon feature class. The caller configures the instance through its setters and
' properties, then calls Calculate. Calculate checks the inputs and decides which metrics to
' produce. It gets or creates one output field per metric, or one per raster class in thematic
' mode, and then walks the polygons with an update cursor. RTClipRaster extracts the cell values
' for each polygon, and MAStatistics or a per-class count turns them into field values. When
' membership testing is on, the cell coordinates are also inserted as points into a second feature
' class, tagged with the source polygon's OID.
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports System.Array

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Progress is reported through the inherited InformProgress and StatusMessage members while
    ''' Calculate loops over the polygons.
    ''' </summary>
    Friend Class RTIsectPolyRaster

        Inherits BTProgressMonitor

        '######################################################################
        '### CLASS VARIABLES

        Private lBand As Integer
        ''' <summary>
        ''' Raster source read by Calculate for its extent, pixel type and unique values, and handed
        ''' to RTClipRaster for cell extraction.
        ''' </summary>
        Private RR As RTRasterReader
        ''' <summary>
        ''' Prepended to every output field name. It must be set before Calculate for shapefile or
        ''' unknown sources, because the length check there reads it directly.
        ''' </summary>
        Private sPrefix As String
        ''' <summary>
        ''' Polygon source whose features are updated in place with the computed values.
        ''' </summary>
        Private FCI As UTFeatureClassInterface
        ''' <summary>
        ''' Destination for membership-test points. It is only used when bTestMembership is set.
        ''' </summary>
        Private FCITM As UTFeatureClassInterface
        Private bThematic As Boolean = False
        Private bProportion As Boolean = False
        ''' <summary>
        ''' Per-class cell counts for the current polygon, indexed in step with UV. Calculate
        ''' re-dimensions it for each polygon, so counts never carry over between polygons.
        ''' </summary>
        Private TSL() As Double
        ''' <summary>
        ''' Unique raster values of the chosen band, filled by Calculate in thematic mode. Their
        ''' order fixes both the output field order and the TSL index.
        ''' </summary>
        Private UV() As Integer
        ''' <summary>
        ''' Set only by assigning a non-null TestMembershipFeatureClassInterface. No member clears
        ''' it again.
        ''' </summary>
        Private bTestMembership As Boolean = False

        'Statistics options
        Private bCalcMedQuantiles As Boolean = True
        ''' <summary>
        ''' When True, a polygon is skipped only if its envelope lies wholly outside the raster.
        ''' When False, the envelope must lie wholly inside.
        ''' </summary>
        Private bAllowPartialOverlap As Boolean = False
        ''' <summary>
        ''' Metric names chosen by the caller. They are only consulted when bDefinedMetrics is True.
        ''' </summary>
        Private sMetrics() As String
        Private bDefinedMetrics As Boolean = False

        '######################################################################
        '### METHODS

        Sub New()
        End Sub

        ''' <summary>
        ''' A null reader is ignored, so any previously set reader and band stay in effect. Band
        ''' defaults to 0.
        ''' </summary>
        Friend Sub SetInput(ByVal RasterReader As RTRasterReader, Optional ByVal Band As Integer = 0)
            If RasterReader Is Nothing Then
                Return
            End If

            RR = RasterReader
            lBand = Band
        End Sub

        ''' <summary>
        ''' No validation happens here. The length limit for shapefile output is enforced later in
        ''' Calculate.
        ''' </summary>
        Friend Sub SetPrefix(ByVal Prefix As String)
            sPrefix = Prefix
        End Sub

        ''' <summary>
        ''' Null assignments are ignored and keep the previous interface.
        ''' </summary>
        Friend WriteOnly Property FeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                If value Is Nothing Then
                    Return
                End If
                FCI = value
            End Set
        End Property

        ''' <summary>
        ''' Assigning a non-null interface also switches membership testing on.
        ''' </summary>
        Friend WriteOnly Property TestMembershipFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Value Is Nothing Then
                    Return
                End If
                FCITM = Value
                bTestMembership = True
            End Set
        End Property

        ''' <summary>
        ''' Thematic mode counts cells per unique integer value instead of computing summary
        ''' statistics.
        ''' </summary>
        Friend Property Thematic() As Boolean
            Get
                Return bThematic
            End Get
            Set(ByVal value As Boolean)
                bThematic = value
            End Set
        End Property

        ''' <summary>
        ''' In thematic mode, class fields get the share of the polygon's cells (count divided by
        ''' total) instead of raw counts.
        ''' </summary>
        Friend Property Proportion() As Boolean
            Get
                Return bProportion
            End Get
            Set(ByVal value As Boolean)
                bProportion = value
            End Set
        End Property

        'Statistics options
        Friend WriteOnly Property CalculateMedianAndQuantiles() As Boolean
            Set(ByVal Value As Boolean)
                bCalcMedQuantiles = Value
            End Set
        End Property

        ''' <summary>
        ''' Selects which envelope test Calculate uses to decide whether a polygon overlaps the
        ''' raster enough to be processed.
        ''' </summary>
        Friend WriteOnly Property AllowPartialOverlap() As Boolean
            Set(ByVal Value As Boolean)
                bAllowPartialOverlap = Value
            End Set
        End Property

        ''' <summary>
        ''' Supplying a list makes Calculate ignore its defaults and compute only the named metrics.
        ''' A null list is ignored.
        ''' </summary>
        Friend WriteOnly Property SetMetricsToCalculate() As String()
            Set(ByVal sMetricSub As String())
                If sMetricSub Is Nothing Then
                    Return
                End If
                sMetrics = sMetricSub
                bDefinedMetrics = True
            End Set
        End Property

        ''' <summary>
        ''' Replaces any earlier list with this single metric name.
        ''' </summary>
        Friend WriteOnly Property SetMetricToCalculate() As String
            Set(ByVal sMetricSub As String)
                If sMetricSub Is Nothing Then
                    Exit Property
                End If
                ReDim sMetrics(0)
                sMetrics(0) = sMetricSub
                bDefinedMetrics = True
            End Set
        End Property

        ''' <summary>
        ''' Returns 0 when validation fails. Otherwise it returns the number of features the cursor
        ''' visited before it finished or was cancelled, including features skipped for having no
        ''' shape.
        ''' </summary>
        Friend Function Calculate() As Integer

            '######################################################################
            '### VARIABLE DEFINITIONS (start)

            'Variable definitions
            Dim d As Integer
            Dim fc As IFeatureCursor
            Dim bDoCalc As Boolean
            Dim fFeature As IFeature
            Dim pPolygon As IPolygon
            Dim i As Integer
            Dim j As Integer
            Dim lList() As Integer

            'Statistics options
            Dim bCalcMin As Boolean
            Dim bCalcMinima As Boolean
            Dim bCalcMax As Boolean
            Dim bCalcSD As Boolean
            Dim bCalcCount As Boolean
            Dim bCalcSum As Boolean
            Dim bCalcMED As Boolean
            Dim bCalcQuantileLower As Boolean
            Dim bCalcQuantileUpper As Boolean

            'Statistics variables
            Dim SC As UTFieldManager
            Dim MED As Double
            Dim QLOW As Double
            Dim QUPP As Double
            Dim Stats As GardaTia.RENVILIA.Math.MAStatistics
            Dim fb As IFeatureBuffer
            Dim fbc As IFeatureCursor
            Dim ClipResults As RTClipRaster
            Dim TestMembershipCoords As UTCoordinateCollection
            Dim i_TEST As Integer
            Dim inpt As IPoint
            Dim bTestMember As Boolean
            Dim lOID As Integer
            Dim lOIDR As Integer
            Dim FMC As UTFieldManager
            Dim sValues() As Double
            Dim RC As Integer
            Dim j_UV As Integer
            Dim ErrMsg As Exception
            Dim bEditing As Boolean = False
            Dim bEditingTM As Boolean = False

            '### VARIABLE DEFINITIONS (end)
            '######################################################################

            Try
                ' Each validation failure logs the problem, raises the global error flag and
                ' returns 0 before any field is created or edited.
                If FCI Is Nothing Then
                    MsgLog.AddMessage("The input polygon feature source has not been correctly specified.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                End If

                If RR Is Nothing Then
                    MsgLog.AddMessage("The input raster data source has not been correctly specified.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                End If

                If bThematic Then
                    ' Any pixel type ordered after PT_LONG is rejected, since classes are matched
                    ' against integer unique values.
                    If RR.PixelType > rstPixelType.PT_LONG Then
                        MsgLog.AddMessage("The input raster is not an integer raster and therefore cannot be treated as a thematic raster.", SEMessageType.mtError)
                        G_ERROR = True
                        Return 0
                    End If
                End If

                ' Six characters plus the longest four-character suffixes (QLOW, QUPP, VSUM) stays
                ' within the ten-character dBASE field-name limit of shapefiles.
                If (FCI.FeatureDatasetType = SE_FEATUREDATASOURCETYPE.SHAPEFILE) Or (FCI.FeatureDatasetType = SE_FEATUREDATASOURCETYPE.UNKNOWN) Then
                    If sPrefix.Length > 6 Then
                        MsgLog.AddMessage("The prefix name is too long for this data source format. Please use a shorter prefix: 4 characters or less is recommended.", SEMessageType.mtError)
                        G_ERROR = True
                        Return 0
                    End If
                End If

                'Create a field manager object to handle the creation
                'of required fields
                SC = New UTFieldManager(MsgLog)
                ' The field manager returns the index of an existing field with the given name, or
                ' adds the field. It returns -1 when neither works.
                SC.FeatureClassInterface = FCI

                'Set default values for calculated metrics
                bCalcMin = True
                bCalcMinima = True
                bCalcMax = True
                bCalcSD = True
                bCalcCount = True
                bCalcSum = True
                bCalcMED = True
                bCalcQuantileLower = True
                bCalcQuantileUpper = True

                If bCalcMedQuantiles = False Then
                    bCalcMED = False
                    bCalcQuantileLower = False
                    bCalcQuantileUpper = False
                End If

                ' An explicit list overrides both the defaults and CalculateMedianAndQuantiles.
                ' For example, listing "MED" produces a median even when median calculation was
                ' switched off.
                If bDefinedMetrics = True Then
                    bCalcMin = False
                    bCalcMinima = False
                    bCalcMax = False
                    bCalcSD = False
                    bCalcCount = False
                    bCalcSum = False
                    bCalcMED = False
                    bCalcQuantileLower = False
                    bCalcQuantileUpper = False

                    'Process each calculated metric
                    For i = 0 To sMetrics.GetUpperBound(0)

                        ' Matching is case-insensitive, and unrecognised names are silently
                        ' ignored. A list containing only unknown names therefore produces no
                        ' metric fields.
                        Select Case (sMetrics(i).ToUpper)
                            ' MN and MEAN enable the mean, which is written to the prefix & "MN"
                            ' field.
                            Case "MN"
                                bCalcMin = True

                            Case "MEAN"
                                bCalcMin = True

                            Case "MIN"
                                bCalcMinima = True

                            Case "MINIMUM"
                                bCalcMinima = True

                            Case "MAX"
                                bCalcMax = True

                            Case "MAXIMUM"
                                bCalcMax = True

                            Case "SD"
                                bCalcSD = True

                            Case "STD"
                                bCalcSD = True

                            Case "STDEV"
                                bCalcSD = True

                            Case "SDEV"
                                bCalcSD = True

                            Case "STANDARDDEVIATION"
                                bCalcSD = True

                            Case "CNT"
                                bCalcCount = True

                            Case "COUNT"
                                bCalcCount = True

                            Case "SUM"
                                bCalcSum = True

                            Case "MED"
                                bCalcMED = True

                            Case "MEDIAN"
                                bCalcMED = True

                            ' QUANTILE or QUANTILES enables both the lower and upper quantile,
                            ' while QLOW and QUPP enable only one each.
                            Case "QUANTILE"
                                bCalcQuantileLower = True
                                bCalcQuantileUpper = True

                            Case "QUANTILES"
                                bCalcQuantileLower = True
                                bCalcQuantileUpper = True

                            Case "QUPP"
                                bCalcQuantileUpper = True

                            Case "QLOW"
                                bCalcQuantileLower = True

                        End Select
                    Next i
                End If

                'Add fields for each thematic value if requested
                'or standard fields if not thematic
                If bThematic = True Then

                    ' The unique values are fixed once per run, so a cell value absent from this
                    ' list is never counted in any class.
                    UV = RR.GetUniqueValues(lBand)
                    If UV Is Nothing Then
                        MsgLog.AddMessage("Unable to obtain a list of unique values from the specified raster. Check that the format is fully supported and the source was correctly specified.", SEMessageType.mtError)
                        G_ERROR = True
                        Return 0
                    End If

                    ' The list has one slot per unique value plus a final slot for the VSUM field.
                    ' With 3 classes, the indices are 0 to 2 for classes and 3 for VSUM.
                    ReDim lList(UV.GetUpperBound(0) + 1)

                    For i = 0 To UV.GetUpperBound(0)
                        ' Class fields are named prefix & "V" & value. For example, prefix "LC"
                        ' with class value 7 gives "LCV7".
                        lList(i) = SC.GetFieldIndex(sPrefix & "V" & UV(i), esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    Next i

                    ' After the loop, i equals UV's upper bound plus 1, so VSUM lands in the last
                    ' slot.
                    lList(i) = SC.GetFieldIndex(sPrefix & "VSUM", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    For i = 0 To UV.GetUpperBound(0)
                        lList(i) = SC.GetFieldIndex(sPrefix & "V" & UV(i), esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    Next i

                    lList(i) = SC.GetFieldIndex(sPrefix & "VSUM", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    i += 1

                    ' Any class field that could not be found or added aborts the run before
                    ' editing starts.
                    For i = 0 To UV.GetUpperBound(0)
                        If lList(i) = -1 Then
                            MsgLog.AddMessage("Unable to add one or more fields to the table.", SEMessageType.mtError)
                            G_ERROR = True
                            Return 0
                        End If
                    Next i

                Else
                    'Add default fields since not thematic
                    ReDim lList(8)

                    'Start by adding fields IDs
                    If bCalcMin = True Then lList(0) = SC.GetFieldIndex(sPrefix & "MN", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    ' The fixed slots are 0=MN, 1=MIN, 2=MAX, 3=STD, 4=CNT, 5=SUM, 6=MED, 7=QLOW,
                    ' 8=QUPP. Slots of disabled metrics stay 0 but are never written, because
                    ' every write is guarded by the same flag. CNT is an integer field and the
                    ' rest are doubles.
                    If bCalcMinima = True Then lList(1) = SC.GetFieldIndex(sPrefix & "MIN", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcMax = True Then lList(2) = SC.GetFieldIndex(sPrefix & "MAX", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcSD = True Then lList(3) = SC.GetFieldIndex(sPrefix & "STD", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcCount = True Then lList(4) = SC.GetFieldIndex(sPrefix & "CNT", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, "", 30)
                    If bCalcSum = True Then lList(5) = SC.GetFieldIndex(sPrefix & "SUM", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcMED = True Then lList(6) = SC.GetFieldIndex(sPrefix & "MED", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcQuantileLower = True Then lList(7) = SC.GetFieldIndex(sPrefix & "QLOW", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcQuantileUpper = True Then lList(8) = SC.GetFieldIndex(sPrefix & "QUPP", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)

                    If bCalcMin = True Then lList(0) = SC.GetFieldIndex(sPrefix & "MN", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcMinima = True Then lList(1) = SC.GetFieldIndex(sPrefix & "MIN", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcMax = True Then lList(2) = SC.GetFieldIndex(sPrefix & "MAX", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcSD = True Then lList(3) = SC.GetFieldIndex(sPrefix & "STD", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcCount = True Then lList(4) = SC.GetFieldIndex(sPrefix & "CNT", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, "", 30)
                    If bCalcSum = True Then lList(5) = SC.GetFieldIndex(sPrefix & "SUM", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcMED = True Then lList(6) = SC.GetFieldIndex(sPrefix & "MED", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcQuantileLower = True Then lList(7) = SC.GetFieldIndex(sPrefix & "QLOW", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                    If bCalcQuantileUpper = True Then lList(8) = SC.GetFieldIndex(sPrefix & "QUPP", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                End If


                'Get a raster clipping object (which processes
                'each polygon
                ClipResults = New RTClipRaster
                fb = Nothing
                fbc = Nothing
                ' This must be set before polygons are clipped, so that TestMembershipCoords is
                ' filled for each polygon.
                ClipResults.TestMembership = bTestMembership

                ClipResults.SetInputRaster(RR)

                ' A null filter makes the update cursor walk every feature in the class.
                fc = FCI.GetUpdateCursor(Nothing)

                'Get count
                RC = FCI.FeatureCount

                'Start editing
                FCI.StartEditing()
                ' Editing is opened here and flagged, so that the Finally block can close it if an
                ' exception interrupts the loop.
                FCI.StartLoadOnlyMode()
                bEditing = True

                If bTestMembership = True Then
                    'Set field pointers
                    lOID = FCI.FeatureClass.FindField(FCI.FeatureClass.OIDFieldName)
                    If lOID = -1 Then
                        MsgLog.AddMessage("Could not find OID field for membership test", SEMessageType.mtError)
                    Else

                        FMC = New UTFieldManager(MsgLog)
                        FMC.FeatureClassInterface = FCITM
                        ' The TMREFOID integer field in the membership output holds the source
                        ' polygon's OID.
                        lOIDR = FMC.GetFieldIndex("TMREFOID", esri.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, "", 30)
                        If lOIDR = -1 Then
                            MsgLog.AddMessage("Could not add/find refernece OID field for membership test output", SEMessageType.mtError)
                        End If
                    End If
                    FMC = Nothing
                    FCITM.StartEditing()
                    FCITM.StartLoadOnlyMode()
                    bEditingTM = True
                    ' A buffered insert cursor is used. The single feature buffer is reused for
                    ' every inserted point, with its shape and reference OID overwritten each
                    ' time.
                    fbc = FCITM.FeatureClass.Insert(True)
                    fb = FCITM.FeatureClass.CreateFeatureBuffer
                End If

                'Start processing
                fFeature = fc.NextFeature
                ' d counts features fetched from the cursor and drives both progress and the
                ' return value.
                d = 1
                StatusMessage = "Processing..."
                ' Progress is d*100/(RC+1), truncated. With 3 features it reports 25, 50 and 75,
                ' so it never reaches 100 inside the loop.
                Do Until fFeature Is Nothing

                    'Inform of progress
                    InformProgress(Int((d * 100) / (RC + 1)))

                    ' Features with a null or empty shape get no field writes and no UpdateFeature
                    ' call, but they still advance d.
                    If Not (fFeature.Shape Is Nothing) Then

                        If fFeature.Shape.IsEmpty = False Then

                            pPolygon = fFeature.Shape
                            bDoCalc = True

                            'Test to see if vector extends beyond raster domain
                            'If so, insure that the calculation is false
                            If bAllowPartialOverlap = True Then
                                ' Edges that merely touch count as outside. For example, an
                                ' envelope with XMax 100 against a raster with XMin 100 is
                                ' skipped.
                                If pPolygon.Envelope.XMax <= RR.XMin Then
                                    bDoCalc = False
                                ElseIf pPolygon.Envelope.XMin >= RR.XMax Then
                                    bDoCalc = False
                                ElseIf pPolygon.Envelope.YMax <= RR.YMin Then
                                    bDoCalc = False
                                ElseIf pPolygon.Envelope.YMin >= RR.YMax Then
                                    bDoCalc = False
                                End If
                            Else
                                ' Any protrusion disqualifies the polygon. For example, envelope
                                ' XMin 99.5 against raster XMin 100 is skipped, even if most of
                                ' the polygon lies on the raster.
                                If pPolygon.Envelope.XMin < RR.XMin Then
                                    bDoCalc = False
                                ElseIf pPolygon.Envelope.XMax > RR.XMax Then
                                    bDoCalc = False
                                ElseIf pPolygon.Envelope.YMin < RR.YMin Then
                                    bDoCalc = False
                                ElseIf pPolygon.Envelope.YMax > RR.YMax Then
                                    bDoCalc = False
                                End If
                            End If

                            ' Polygons outside the domain keep their record but get sentinel
                            ' values: Integer.MinValue in thematic and count fields, and
                            ' Double.MinValue in the other statistic fields.
                            If bDoCalc = False Then

                                'Vector is outside the raster domain: write missing values
                                If bThematic = True Then

                                    For j = 0 To UV.GetUpperBound(0)
                                        fFeature.Value(lList(j)) = Integer.MinValue
                                    Next j
                                    ' These two slots are the last class field and the VSUM field,
                                    ' so every thematic field receives the sentinel.
                                    fFeature.Value(lList(lList.GetUpperBound(0) - 1)) = Integer.MinValue
                                    fFeature.Value(lList(lList.GetUpperBound(0))) = Integer.MinValue

                                Else
                                    If bCalcMin = True Then fFeature.Value(lList(0)) = Double.MinValue
                                    If bCalcMinima = True Then fFeature.Value(lList(1)) = Double.MinValue
                                    If bCalcMax = True Then fFeature.Value(lList(2)) = Double.MinValue
                                    If bCalcSD = True Then fFeature.Value(lList(3)) = Double.MinValue
                                    If bCalcCount = True Then fFeature.Value(lList(4)) = Integer.MinValue
                                    If bCalcSum = True Then fFeature.Value(lList(5)) = Double.MinValue
                                    If bCalcMED = True Then fFeature.Value(lList(6)) = Double.MinValue
                                    If bCalcQuantileLower = True Then fFeature.Value(lList(7)) = Double.MinValue
                                    If bCalcQuantileUpper = True Then fFeature.Value(lList(8)) = Double.MinValue
                                End If

                            Else

                                'Perform calculations since vector is within the raster domain
                                sValues = ClipResults.GetPolygonCellValues(pPolygon, lBand)
                                ' Pumping UI messages here lets a cancel request set
                                ' G_CANCEL_ALL_PROCESSING during a long clip.
                                System.Windows.Forms.Application.DoEvents()

                                'If user has cancelled then get out of the loop
                                'without saving the data
                                If G_CANCEL_ALL_PROCESSING = True Then
                                    ' Leaving here skips UpdateFeature and the increment of d, so
                                    ' the current polygon's values are not stored and it is not
                                    ' counted in the return value.
                                    Exit Do
                                End If

                                ' A polygon on the raster that yields no cell values is marked
                                ' with the same sentinels as one outside the domain.
                                If sValues Is Nothing OrElse sValues.GetUpperBound(0) < 0 Then
                                    'No values were found inside the polygon preserve a
                                    'spatial record of the polygon in the output

                                    If bThematic = True Then
                                        For j = 0 To UV.GetUpperBound(0)
                                            fFeature.Value(lList(j)) = Integer.MinValue
                                        Next j
                                        ' After the loop, j equals the last class index plus 1,
                                        ' which is the VSUM slot.
                                        fFeature.Value(lList(j)) = Integer.MinValue
                                    Else
                                        If bCalcMin = True Then fFeature.Value(lList(0)) = Double.MinValue
                                        If bCalcMinima = True Then fFeature.Value(lList(1)) = Double.MinValue
                                        If bCalcMax = True Then fFeature.Value(lList(2)) = Double.MinValue
                                        If bCalcSD = True Then fFeature.Value(lList(3)) = Double.MinValue
                                        If bCalcCount = True Then fFeature.Value(lList(4)) = Integer.MinValue
                                        If bCalcSum = True Then fFeature.Value(lList(5)) = Double.MinValue
                                        If bCalcMED = True Then fFeature.Value(lList(6)) = Double.MinValue
                                        If bCalcQuantileLower = True Then fFeature.Value(lList(7)) = Double.MinValue
                                        If bCalcQuantileUpper = True Then fFeature.Value(lList(8)) = Double.MinValue
                                    End If

                                Else

                                    If bThematic = True Then

                                        'Sort through values to calculate amount in each category
                                        ReDim TSL(UV.GetUpperBound(0))
                                        ' Each cell is counted in the first class whose value
                                        ' equals it. A cell matching no class adds to no class but
                                        ' still counts toward the total.
                                        For i = 0 To sValues.GetUpperBound(0)
                                            For j = 0 To UV.GetUpperBound(0)

                                                If sValues(i) = UV(j) Then
                                                    TSL(j) += 1
                                                    Exit For
                                                End If
                                            Next j
                                        Next i

                                        'Write out statistics
                                        For j = 0 To UV.GetUpperBound(0)
                                            If bProportion Then
                                                ' The total includes unmatched cells. For example,
                                                ' 10 cells with 4 equal to class 7 give V7 = 0.4.
                                                i = sValues.GetUpperBound(0) + 1
                                                fFeature.Value(lList(j)) = TSL(j) / i
                                            Else
                                                fFeature.Value(lList(j)) = TSL(j)
                                            End If
                                        Next j
                                        ' Here j is the VSUM slot and i equals the polygon's cell
                                        ' count. In proportion mode it was set above; otherwise
                                        ' the For i loop left it at sValues' upper bound plus 1.
                                        fFeature.Value(lList(j)) = i
                                    Else
                                        'Sort values and calc stats
                                        Stats = New GardaTia.RENVILIA.Math.MAStatistics(sValues, bCalcMED Or bCalcQuantileLower Or bCalcQuantileUpper, 0.025)

                                        ' The second argument is True only when median or a
                                        ' quantile is needed. The mean goes to slot 0, as set up
                                        ' for bCalcMin.
                                        If bCalcMin = True Then fFeature.Value(lList(0)) = Stats.Mean
                                        If bCalcMinima = True Then fFeature.Value(lList(1)) = Stats.Minimum
                                        If bCalcMax = True Then fFeature.Value(lList(2)) = Stats.Maximum
                                        If bCalcSD = True Then fFeature.Value(lList(3)) = Stats.StdDev
                                        If bCalcCount = True Then fFeature.Value(lList(4)) = Stats.Count
                                        If bCalcSum = True Then fFeature.Value(lList(5)) = Stats.Sum
                                        If bCalcMED = True Then fFeature.Value(lList(6)) = Stats.Median
                                        If bCalcQuantileLower = True Then fFeature.Value(lList(7)) = Stats.QuantileLower
                                        If bCalcQuantileUpper = True Then fFeature.Value(lList(8)) = Stats.QuantileUpper
                                    End If

                                End If

                                ' The coordinates come from the clip just performed for this
                                ' polygon, so they must be read after GetPolygonCellValues and
                                ' before the next polygon is clipped.
                                If bTestMembership = True Then
                                    'Get the coords to test
                                    TestMembershipCoords = ClipResults.TestMembershipCoords

                                    'Insert relevant coords into the output file
                                    'as many records as need be with appropriate
                                    'OID and attribute values
                                    For i_TEST = 0 To TestMembershipCoords.Count() - 1
                                        inpt = New PointClass
                                        inpt.PutCoords(TestMembershipCoords.ItemX(i_TEST), TestMembershipCoords.ItemY(i_TEST))
                                        fb.Shape = inpt
                                        ' Each inserted point carries the OID of the polygon it
                                        ' was extracted from.
                                        fb.Value(lOIDR) = fFeature.Value(lOID)
                                        fbc.InsertFeature(fb)
                                    Next i_TEST
                                End If

                            End If
                            ' Every non-empty polygon is written back, whether it received
                            ' statistics or sentinels.
                            fc.UpdateFeature(fFeature)
                        End If
                    End If

                    ' The current feature's COM reference is released before the cursor advances,
                    ' so references do not build up across large classes.
                    ReleaseCOMObject(fFeature)
                    fFeature = fc.NextFeature

                    d += 1
                    ' A cancel seen here exits after the feature has been stored and counted.
                    If G_CANCEL_ALL_PROCESSING = True Then
                        Exit Do
                    End If
                    System.Windows.Forms.Application.DoEvents()
                Loop

                ' The normal path closes editing itself and clears the flags, so the Finally block
                ' does not stop the same sessions a second time.
                FCI.StopLoadOnlyMode()
                FCI.StopEditing()
                bEditing = False

                If bTestMembership = True Then
                    FCITM.StopLoadOnlyMode()
                    FCITM.StopEditing()
                    ReleaseCOMObject(fb)
                    ReleaseCOMObject(fbc)
                    bEditingTM = False
                End If

            Catch ErrMsg
                G_ERROR = True
                ' In debug mode the error is only shown and the method still returns d - 1.
                ' Otherwise the exception is rethrown to the caller.
                If G_DEBUG Then ShowErrorMessage(ErrMsg) Else Throw

            Finally
                InformProgress(0)
                StatusMessage = ""
                ' Only sessions still flagged as open are closed here, which happens when an
                ' exception interrupted the loop.
                If bEditing Then
                    FCI.StopLoadOnlyMode()
                    FCI.StopEditing()
                End If
                If bEditingTM Then
                    FCITM.StopLoadOnlyMode()
                    FCITM.StopEditing()
                    ReleaseCOMObject(fb)
                    ReleaseCOMObject(fbc)
                End If
                ReleaseCOMObject(fc)
            End Try
            ' For example, 5 features processed normally leave d at 6, so 5 is returned. A cancel
            ' during the third feature returns 2.
            Return d - 1
        End Function

    End Class
End Namespace
