' Generates random sample points and writes them into an output point feature class, using one of
' five sampling modes chosen from the flags that the setter methods and properties leave behind.
' Calculate tests those flags in a fixed order (stratified, conditional, extent, polygon class,
' then raster) and runs only the first one that is set. Every mode repeats the same rejection
' loop: draw a candidate, test it against the minimum distance, the exclusion polygons and any
' rule of its own, insert accepted points through a buffered cursor flushed every 500 points, and
' stop at the target count or after too many rejections. The helper functions draw uniform
' coordinates from G_MASTER_RANDOM inside an envelope or a polygon.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Holds the sampling configuration between the setter calls and Calculate. Most settings come as
''' value and flag pairs, and the flag, not the value, decides whether a rule or mode is used.
''' </summary>
Friend Class VTRandomPoints
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Destination of every generated point. Calculate logs an error and returns 0 before any mode
    ''' runs if this, or its FeatureClass, is Nothing.
    ''' </summary>
    Private FCIOut As UTFeatureClassInterface
    ''' <summary>
    ''' Minimum spacing between accepted points, checked with DistanceBetweenCoords and a strict
    ''' less-than test, so a candidate exactly dMinDist away still passes.
    ''' </summary>
    Private dMinDist As Double = 0.0#
    ''' <summary>
    ''' Stays False unless EnforceMinimumDistance receives a positive distance, and nothing in this
    ''' class sets it back to False.
    ''' </summary>
    Private bMinDist As Boolean = False
    ''' <summary>
    ''' Input feature class shared by SetPolygonFCI and SetPointFCI, so whichever was called last is
    ''' used. The stratified, conditional and polygon-class modes all read it.
    ''' </summary>
    Private FCI As UTFeatureClassInterface
    ''' <summary>
    ''' Raised by either input setter. It selects the polygon-class mode only when bStrat, bCond and
    ''' bEnv are all False.
    ''' </summary>
    Private bFCI As Boolean = False
    ''' <summary>
    ''' Exclusion polygons. In every mode a candidate point that intersects any feature of this
    ''' class is rejected.
    ''' </summary>
    Private FCIEx As UTFeatureClassInterface
    Private bFCIEx As Boolean = False
    ''' <summary>
    ''' When True, the raster mode accepts a candidate with probability cell value divided by the
    ''' raster maximum, and it forces bPreventNoData on.
    ''' </summary>
    Private bProbSurf As Boolean = False
    ''' <summary>
    ''' Raster reader for the raster mode. bRR is raised only by a non-Nothing reader, and the
    ''' raster mode is the last one Calculate checks.
    ''' </summary>
    Private RR As RTRasterReader
    Private bRR As Boolean = False
    ''' <summary>
    ''' Name of the input field that holds a per-feature sample count in the stratified and
    ''' conditional modes. bCntFld tells Calculate to look it up.
    ''' </summary>
    Private sCntFld As String = ""
    Private bCntFld As Boolean = False
    ''' <summary>
    ''' Target count. The extent, polygon-class and raster modes treat it as the total for the whole
    ''' run. In the per-feature modes it is reloaded from sCntFld for each feature when bCntFld is
    ''' set; otherwise the same constant applies to every feature. It is 0 until something assigns
    ''' it.
    ''' </summary>
    Private N As Integer
    ''' <summary>
    ''' First mode Calculate checks. Both SetSampleSizeField and the Stratified property can set it.
    ''' </summary>
    Private bStrat As Boolean = False
    ''' <summary>
    ''' Second mode Calculate checks. In this mode candidates are random offsets around each input
    ''' point rather than draws inside a polygon.
    ''' </summary>
    Private bCond As Boolean = False
    ''' <summary>
    ''' Input field whose value is copied into each output point in the per-feature modes. It falls
    ''' back to the object ID field name when an input setter gets no name.
    ''' </summary>
    Private sUIDFld As String = ""
    ''' <summary>
    ''' Supplies the X and Y offsets in the conditional mode. Calculate calls it without a Nothing
    ''' check, so it has to be assigned before that mode runs.
    ''' </summary>
    Private CondRNG As GardaTia.RENVILIA.Math.RandomNumberGenerator
    ''' <summary>
    ''' Defaults to True, so the raster mode rejects locations that RR.IsNoData reports unless a
    ''' caller turns this off.
    ''' </summary>
    Private bPreventNoData As Boolean = True
    ''' <summary>
    ''' Sampling envelope for the extent mode. Either extent setter raises bEnv, even when the
    ''' envelope given is Nothing; Calculate then reports that as an error.
    ''' </summary>
    Private pEnv As IEnvelope
    Private bEnv As Boolean

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' A zero or negative distance is ignored and any earlier setting stays in place, so this call
    ''' cannot switch the spacing rule off.
    ''' </summary>
    Friend Sub EnforceMinimumDistance(ByVal Distance As Double)
        '. Set minimum distance requirement (if distance > 0)
        If Distance > 0 Then
            dMinDist = Distance
            bMinDist = True
        End If
    End Sub
    ''' <summary>
    ''' A Nothing reader is ignored and leaves bRR as it was, so the raster mode can only be enabled
    ''' with a real reader.
    ''' </summary>
    Friend Sub SetReferenceRaster(ByVal RasterReader As RTRasterReader)
        If Not (RasterReader Is Nothing) Then
            RR = RasterReader
            bRR = True
        End If
    End Sub
    ''' <summary>
    ''' Sets the input class for the stratified and polygon-class modes. An empty UIDField falls
    ''' back to the class's object ID field name, which Calculate later looks up with FindField and
    ''' copies into the output. A Nothing interface changes nothing.
    ''' </summary>
    Friend Sub SetPolygonFCI(ByVal FeatureClassInterface As UTFeatureClassInterface, Optional ByVal UIDField As String = "")

        If Not FeatureClassInterface Is Nothing Then

            FCI = FeatureClassInterface
            bFCI = True

            If UIDField = "" Then
                sUIDFld = FCI.FeatureClass.OIDFieldName
            Else
                sUIDFld = UIDField
            End If

        End If

    End Sub
    ''' <summary>
    ''' Has the same effect on FCI, bFCI and sUIDFld as SetPolygonFCI. The conditional mode reads
    ''' each feature shape from this class as a centre point.
    ''' </summary>
    Friend Sub SetPointFCI(ByVal FeatureClassInterface As UTFeatureClassInterface, Optional ByVal UIDField As String = "")

        If Not FeatureClassInterface Is Nothing Then

            FCI = FeatureClassInterface
            bFCI = True

            If UIDField = "" Then
                sUIDFld = FCI.FeatureClass.OIDFieldName
            Else
                sUIDFld = UIDField
            End If

        End If

    End Sub
    ''' <summary>
    ''' Enables the exclusion test for every mode. Calculate still refuses to run if the interface's
    ''' FeatureClass is Nothing.
    ''' </summary>
    Friend Sub SetExclusionPolygonFCI(ByVal FeatureClassInterface As UTFeatureClassInterface)

        If Not FeatureClassInterface Is Nothing Then

            FCIEx = FeatureClassInterface
            bFCIEx = True

        End If

    End Sub
    ''' <summary>
    ''' Besides naming the count field, this turns on bStrat. Because Calculate checks bStrat before
    ''' bCond, a caller who wants the conditional mode with a count field has to set Stratified to
    ''' False after this call.
    ''' </summary>
    Friend Sub SetSampleSizeField(ByVal FieldName As String)
        sCntFld = FieldName
        bCntFld = True
        bStrat = True
    End Sub
    ''' <summary>
    ''' A count of zero or less is ignored, so N keeps its earlier value, which is 0 if it was never
    ''' set.
    ''' </summary>
    Friend Sub SetSampleSizeConstant(ByVal Count As Integer)
        If Count > 0 Then N = Count
    End Sub
    ''' <summary>
    ''' Write-only. Each call to GetNextBivariateValues on the generator must give at least two
    ''' values, which the conditional mode adds to X and Y in that order.
    ''' </summary>
    Friend WriteOnly Property SetConditionalSamplingPDF() As GardaTia.RENVILIA.Math.RandomNumberGenerator
        Set(ByVal value As GardaTia.RENVILIA.Math.RandomNumberGenerator)
            CondRNG = value
        End Set
    End Property
    ''' <summary>
    ''' Selects the conditional mode, but only when bStrat is False at the time Calculate runs.
    ''' </summary>
    Friend Property Conditional() As Boolean
        Get
            Conditional = bCond
        End Get
        Set(ByVal value As Boolean)
            bCond = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this False after SetSampleSizeField keeps the count field but lets a later mode flag
    ''' take over.
    ''' </summary>
    Friend Property Stratified() As Boolean
        Get
            Stratified = bStrat
        End Get
        Set(ByVal value As Boolean)
            bStrat = value
        End Set
    End Property
    Friend Property RasterIsProbabilitySurface() As Boolean
        Get
            RasterIsProbabilitySurface = bProbSurf
        End Get
        Set(ByVal value As Boolean)
            bProbSurf = value
        End Set
    End Property
    ''' <summary>
    ''' Has no effect in the raster mode while RasterIsProbabilitySurface is True, because Calculate
    ''' then sets the field back to True, and it stays True after the call.
    ''' </summary>
    Friend Property PreventNoDataCells() As Boolean
        Get
            PreventNoDataCells = bPreventNoData
        End Get
        Set(ByVal value As Boolean)
            bPreventNoData = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only. Calculate also uses this class as the place where the PNTID and UID output
    ''' fields are found or added.
    ''' </summary>
    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal value As UTFeatureClassInterface)
            FCIOut = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new envelope from the four values without checking their order. For example, XMin
    ''' 100 and XMax 300 make the extent mode draw X values between 100 and 300.
    ''' </summary>
    Friend Sub SetExtentCoords(ByVal XMin As Double, ByVal XMax As Double, ByVal YMin As Double, ByVal YMax As Double)
        pEnv = New Envelope
        pEnv.XMin = XMin : pEnv.XMax = XMax
        pEnv.YMin = YMin : pEnv.YMax = YMax
        bEnv = True
    End Sub
    ''' <summary>
    ''' Keeps the given envelope reference as the extent. Raising bEnv here makes the extent mode
    ''' win over the polygon-class and raster modes whenever bStrat and bCond are both False.
    ''' </summary>
    Friend WriteOnly Property SetExtent() As IEnvelope
        Set(ByVal value As IEnvelope)
            pEnv = value
            bEnv = True
        End Set
    End Property

    ''' <summary>
    ''' Runs the first enabled mode and returns the number of points written, or 0 when a
    ''' precondition fails. Each mode block ends with GoTo Cleanup so no later block runs. If no
    ''' mode flag is set, the final message is logged instead.
    ''' </summary>
    Friend Function Calculate() As Integer

        ' Running total of per-feature counts in the stratified and conditional modes. It stays 0
        ' in the single-loop modes.
        Dim N_out As Integer = 0
        ' Points accepted for the current feature in the per-feature modes, or in total in the
        ' single-loop modes. It is declared at method level so Cleanup can read it.
        Dim nFound As Integer

        ' The output class is checked once here for all modes, before any flag is examined.
        If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
            MsgLog.AddMessage("The output point data source has not been correctly specified.", SEMessageType.mtError)
            Return 0
        End If

        ' The exclusion class is likewise checked once for every mode. Each mode later
        ' dereferences FCIEx.FeatureClass without checking it again.
        If bFCIEx Then
            If FCIEx Is Nothing OrElse FCIEx.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The exclusion polygon data source has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '. Stratified random sample
        If bStrat Then

            '. Make sure the input feature class interface is valid
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input polygon data source has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            '.
            Dim bPass As Boolean
            '. Feature loop variables
            Dim pFeat As IFeature
            '. Feature cursors
            Dim pInFCur As IFeatureCursor = Nothing
            Dim pOutFCur As IFeatureCursor = Nothing
            '. Feature buffers
            Dim pFBuf As IFeatureBuffer = Nothing
            '. Spatial filter
            Dim pSFilter As ISpatialFilter = Nothing
            '. Status and tally variables
            Dim i As Integer, nTriesCfg As Integer
            Dim nCount As Integer, nFeat As Integer, nPoints As Integer
            Dim nTotal As Integer
            Dim pPoly As IPolygon
            Dim pRndPnt As IPoint
            '
            Dim dX() As Double = Nothing
            Dim dY() As Double = Nothing

            '.
            Dim lInFldPolyUID As Integer
            Dim lInFldPolySFC As Integer
            Dim lOutFldPolyUID As Integer
            Dim lOutFldPntNum As Integer
            Dim ufmPoints As UTFieldManager

            ufmPoints = New UTFieldManager(MsgLog)
            ' The UID field must exist in the input. Its field type is reused below when the
            ' output field is created.
            lInFldPolyUID = FCI.FeatureClass.FindField(sUIDFld)

            If lInFldPolyUID = -1 Then
                MsgLog.AddMessage("The specified unique polygon ID field could not be found (" & sUIDFld & ").", SEMessageType.mtError)
                Return 0
            End If

            ' The count field is looked up only when one was named. Otherwise every polygon
            ' receives the constant N.
            If bCntFld Then

                '. Get the samples per feature (strata) field
                lInFldPolySFC = FCI.FeatureClass.FindField(sCntFld)

                '.
                If lInFldPolySFC = -1 Then
                    MsgLog.AddMessage("The specified sample size field could not be found (" & sCntFld & ").", SEMessageType.mtError)
                    Return 0
                End If

            End If

            '. Go ahead and add the unique ID and point numbers. This prevents unnecessary
            '.   calculations in the event there is a problem with an output field index.
            ufmPoints.FeatureClassInterface = FCIOut
            ' GetFieldIndex yields the output field index, or -1 when the field can be neither
            ' found nor added, as the checks below expect. The output UID field takes the input
            ' field's type so the copied values fit it.
            lOutFldPolyUID = ufmPoints.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(lInFldPolyUID).Type, "", 30)
            lOutFldPntNum = ufmPoints.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)
            lOutFldPolyUID = ufmPoints.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(lInFldPolyUID).Type, "", 30)
            lOutFldPntNum = ufmPoints.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)

            If lOutFldPolyUID = -1 Then
                MsgLog.AddMessage("The unique ID field could not be added to or located in the output data source.", SEMessageType.mtError)
                Return 0
            End If

            If lOutFldPntNum = -1 Then
                MsgLog.AddMessage("The new point ID field could not be added to or located in the output data source.", SEMessageType.mtError)
                Return 0
            End If


            '.
            pOutFCur = Nothing : pFBuf = Nothing
            pInFCur = Nothing : pSFilter = Nothing
            dX = Nothing : dY = Nothing

            '.
            pInFCur = FCI.GetFeatureCursor(Nothing)
            ' nFeat is the progress denominator. nTotal starts at 1 so the first feature already
            ' shows a share; for example, feature 1 of 8 reports Int(12.5) = 12.
            nFeat = FCI.FeatureCount
            pFeat = pInFCur.NextFeature
            nTotal = 1

            '.
            FCIOut.StartEditing()
            FCIOut.StartLoadOnlyMode()

            '.
            pOutFCur = FCIOut.FeatureClass.Insert(True)
            ' One feature buffer serves every insert; its shape and field values are overwritten
            ' before each InsertFeature.
            pFBuf = FCIOut.FeatureClass.CreateFeatureBuffer

            '.
            If bFCIEx Then
                pSFilter = New SpatialFilter
                pSFilter.GeometryField = FCIEx.FeatureClass.ShapeFieldName
                pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End If

            '.
            StatusMessage = "Generating random points..."

            Try

                '
                Do While Not pFeat Is Nothing

                    '.
                    InformProgress(Int((100 * nTotal) / nFeat))

                    '.
                    nCount = 0 : nFound = 0

                    '. Make sure the shape is not
                    '.   null or empty
                    If (pFeat.Shape Is Nothing) OrElse pFeat.Shape.IsEmpty Then
                        'Go to next
                    Else

                        pPoly = pFeat.Shape
                        ' The polygon is simplified in place before sampling, so the containment
                        ' test in GetRandomPointInPolygon works on the simplified shape.
                        pPoly.SimplifyPreserveFromTo()

                        ' With a count field, N becomes this feature's value; for example, a
                        ' polygon whose field holds 5 gets up to 5 points. A value of 0 or less
                        ' skips the polygon.
                        If bCntFld Then N = pFeat.Value(lInFldPolySFC)

                        '.
                        If N > 0 Then

                            '
                            If bMinDist Then
                                ' The coordinate arrays are re-created for each feature, which
                                ' drops the previous polygon's points. The spacing rule therefore
                                ' applies only among points of the same polygon.
                                ReDim dX(N - 1)
                                ReDim dY(N - 1)
                            End If


                            ' Inner loop: one candidate per pass until N points are accepted, the
                            ' attempt limit is passed, or processing is cancelled. Each Exit Do
                            ' inside leaves only this loop, so the outer loop goes on to the next
                            ' feature.
                            Do
                                bPass = True

                                ' Processes pending window messages so the interface stays
                                ' responsive during long runs.
                                Call System.Windows.Forms.Application.DoEvents()

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'Start accepting random points
                                pRndPnt = GetRandomPointInPolygon(pPoly)
                                ' Nothing means every one of G_MAX_ATTEMPTS draws fell outside the
                                ' polygon. The polygon is abandoned with an error message and the
                                ' run continues with the next feature.
                                If pRndPnt Is Nothing Then
                                    MsgLog.AddMessage("Unable to generate a valid random point within an acceptable number of attempts (" & G_MAX_ATTEMPTS & ")", SEMessageType.mtError)
                                    Exit Do
                                End If

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'Make sure the random point meets the minimum distance requirement
                                If bMinDist Then
                                    ' Compares only with the nFound points already accepted for
                                    ' this polygon. For example, with nFound = 2 it checks indices
                                    ' 0 and 1.
                                    For i = 0 To nFound - 1
                                        If DistanceBetweenCoords(dX(i), dY(i), pRndPnt.X, pRndPnt.Y) < dMinDist Then
                                            bPass = False
                                            Exit For
                                        End If
                                    Next i

                                    If Not bPass Then nTriesCfg += 1
                                End If

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'Configure to abide by exclusion polygon
                                If bPass AndAlso bFCIEx Then
                                    pSFilter.Geometry = pRndPnt
                                    ' The count of exclusion features that intersect the
                                    ' candidate; any hit at all rejects it.
                                    If FCIEx.FeatureClass.FeatureCount(pSFilter) > 0 Then
                                        bPass = False
                                        nTriesCfg += 1
                                    End If
                                End If

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'If the random point meets all requirements, add to output points
                                If bPass Then

                                    '.
                                    pFBuf.Shape = pRndPnt
                                    ' Each point carries its source polygon's UID value and a
                                    ' PNTID that restarts at 1 for every polygon, so the third
                                    ' point kept in a polygon gets PNTID 3.
                                    pFBuf.Value(lOutFldPolyUID) = pFeat.Value(lInFldPolyUID)
                                    pFBuf.Value(lOutFldPntNum) = nFound + 1

                                    '.
                                    pOutFCur.InsertFeature(pFBuf)

                                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                    'add to array for min dist checking
                                    If bMinDist Then
                                        ' Index nFound is always below N here, because the inner
                                        ' loop exits as soon as nCount, which rises with nFound,
                                        ' reaches N.
                                        dX(nFound) = pRndPnt.X
                                        dY(nFound) = pRndPnt.Y
                                    End If

                                    '.
                                    nCount += 1
                                    nPoints += 1
                                    nFound += 1

                                    '.
                                    nTriesCfg = 0

                                Else

                                    '.
                                    nTriesCfg += 1
                                    ' Passing G_MAX_ATTEMPTS ends sampling for this polygon with
                                    ' fewer than N points. nFound keeps the smaller number and
                                    ' N_out adds it.
                                    If nTriesCfg > G_MAX_ATTEMPTS Then
                                        MsgLog.AddMessage("Unable to generate a valid random point within an acceptable number of attempts (" & G_MAX_ATTEMPTS & ")", SEMessageType.mtError)
                                        Exit Do
                                    Else
                                        If G_CANCEL_ALL_PROCESSING Then
                                            Exit Do
                                        End If
                                    End If

                                End If

                                ' nCount reaches N exactly when the polygon's target is met.
                                ' nPoints counts inserts since the last flush across polygons, so
                                ' buffered rows are written in batches of 500.
                                If nCount = N Then
                                    Exit Do
                                Else
                                    If nPoints = 500 Then
                                        pOutFCur.Flush()
                                        nPoints = 0
                                    End If
                                End If

                            Loop

                        End If

                    End If

                    '.
                    Call Initialization.ReleaseCOMObject(pFeat)

                    pFeat = pInFCur.NextFeature
                    nTotal += 1

                    '.
                    If G_CANCEL_ALL_PROCESSING Then Exit Do

                    ' Running total across polygons; for example, polygons that yield 4, 5 and 2
                    ' points leave N_out at 11.
                    N_out += nFound

                Loop

                '.
                pOutFCur.Flush()

            Catch excp As System.Exception
                ' Sets G_ERROR. In debug mode the error is shown and swallowed, so Calculate still
                ' reaches Cleanup and returns the count so far; otherwise it is rethrown after
                ' Finally runs.
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(excp) Else Throw

            Finally
                ' Stops load-only mode before editing, the reverse of the start order, and
                ' releases the last feature, both cursors and the buffer even after an error.
                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()

                Initialization.ReleaseCOMObject(pFeat)
                Initialization.ReleaseCOMObject(pInFCur)
                Initialization.ReleaseCOMObject(pFBuf)
                Initialization.ReleaseCOMObject(pOutFCur)

                StatusMessage = ""
                InformProgress(0)

            End Try

            ' Skips the remaining mode blocks and goes straight to the return at Cleanup.
            GoTo Cleanup
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '. Conditional random sample
        If bCond Then

            '. Make sure the input feature class interface is valid
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input point data source has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            '.
            Dim bPass As Boolean
            '. Feature loop variables
            Dim pFeat As IFeature
            '. Feature cursors
            Dim pInFCur As IFeatureCursor = Nothing
            Dim pOutFCur As IFeatureCursor = Nothing
            '. Feature buffers
            Dim pFBuf As IFeatureBuffer = Nothing
            '. Spatial filter
            Dim pSFilter As ISpatialFilter = Nothing
            '. Status and tally variables
            Dim i As Integer, nTriesCfg As Integer
            Dim nCount As Integer, nFeat As Integer, nPoints As Integer
            Dim nTotal As Integer
            '
            Dim dOffsets() As Double
            Dim pCntrPnt As IPoint
            Dim pRndPnt As IPoint
            '
            Dim dX() As Double = Nothing
            Dim dY() As Double = Nothing

            '.
            Dim lInFldPntUID As Integer
            Dim lInFldSSC As Integer
            Dim lOutFldPntUID As Integer
            Dim lOutFldPntNum As Integer
            Dim ufmPoints As UTFieldManager

            '.
            ufmPoints = New UTFieldManager(MsgLog)

            ' Same field setup as the stratified mode, but the input features are centre points,
            ' and each one's UID value is copied to the points made around it.
            lInFldPntUID = FCI.FeatureClass.FindField(sUIDFld)

            If lInFldPntUID = -1 Then
                MsgLog.AddMessage("The specified unique point ID field could not be found (" & sUIDFld & ").", SEMessageType.mtError)
                Return 0
            End If

            If bCntFld Then

                '. Get the points per feature (central point) field
                lInFldSSC = FCI.FeatureClass.FindField(sCntFld)

                '.
                If lInFldSSC = -1 Then
                    MsgLog.AddMessage("The specified sample size field could not be found (" & sCntFld & ").", SEMessageType.mtError)
                    Return 0
                End If

            End If

            '. Go ahead and add the unique ID and point numbers. This prevents unnecessary
            '.   calculations in the event there is a problem with an output field index.
            ufmPoints.FeatureClassInterface = FCIOut
            ' As in the stratified mode, the output UID field copies the input field's type, and
            ' PNTID is an integer counter per centre point.
            lOutFldPntUID = ufmPoints.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(lInFldPntUID).Type, "", 30)
            lOutFldPntNum = ufmPoints.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)
            lOutFldPntUID = ufmPoints.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(lInFldPntUID).Type, "", 30)
            lOutFldPntNum = ufmPoints.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)

            If lOutFldPntUID = -1 Then
                MsgLog.AddMessage("The unique ID field could not be added to or located in the output data source.", SEMessageType.mtError)
                Return 0
            End If

            If lOutFldPntNum = -1 Then
                MsgLog.AddMessage("The new sample ID field could not be added to or located in the output data source.", SEMessageType.mtError)
                Return 0
            End If


            '.
            pOutFCur = Nothing : pFBuf = Nothing
            pInFCur = Nothing : pSFilter = Nothing
            dX = Nothing : dY = Nothing

            '.
            pInFCur = FCI.GetFeatureCursor(Nothing)
            nFeat = FCI.FeatureCount
            pFeat = pInFCur.NextFeature
            nTotal = 1

            '.
            FCIOut.StartEditing()
            FCIOut.StartLoadOnlyMode()

            '.
            pOutFCur = FCIOut.FeatureClass.Insert(True)
            pFBuf = FCIOut.FeatureClass.CreateFeatureBuffer

            '.
            If bFCIEx Then
                pSFilter = New SpatialFilter
                pSFilter.GeometryField = FCIEx.FeatureClass.ShapeFieldName
                pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End If

            '.
            StatusMessage = "Generating random points..."

            Try

                '
                Do While Not pFeat Is Nothing

                    '.
                    InformProgress(Int((100 * nTotal) / nFeat))

                    '.
                    nCount = 0 : nFound = 0

                    '. Make sure the shape is not
                    '.   null or empty
                    If (pFeat.Shape Is Nothing) OrElse pFeat.Shape.IsEmpty Then
                        'Go to next
                    Else

                        ' The feature shape is used as the centre point. This mode has no
                        ' containment test, so candidates fall wherever the offsets put them,
                        ' limited only by spacing and exclusion.
                        pCntrPnt = pFeat.Shape

                        If bCntFld Then N = pFeat.Value(lInFldSSC)

                        '.
                        If N > 0 Then

                            '
                            If bMinDist Then
                                ' Spacing is enforced only among the points generated around the
                                ' same centre, since the arrays are rebuilt for each input
                                ' feature.
                                ReDim dX(N - 1)
                                ReDim dY(N - 1)
                            End If

                            Do
                                bPass = True

                                Call System.Windows.Forms.Application.DoEvents()

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'Start accepting random points
                                dOffsets = CondRNG.GetNextBivariateValues
                                pRndPnt = New ESRI.ArcGIS.Geometry.Point
                                pRndPnt.X = pCntrPnt.X + dOffsets(0)
                                pRndPnt.Y = pCntrPnt.Y + dOffsets(1)

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'Make sure the random point meets the minimum distance requirement
                                If bMinDist Then
                                    For i = 0 To nFound - 1
                                        If DistanceBetweenCoords(dX(i), dY(i), pRndPnt.X, pRndPnt.Y) < dMinDist Then
                                            bPass = False
                                            Exit For
                                        End If
                                    Next i

                                    If Not bPass Then nTriesCfg += 1
                                End If

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'Configure to abide by exclusion polygon
                                If bPass AndAlso bFCIEx Then
                                    pSFilter.Geometry = pRndPnt
                                    If FCIEx.FeatureClass.FeatureCount(pSFilter) > 0 Then
                                        bPass = False
                                        nTriesCfg += 1
                                    End If
                                End If

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'If the random point meets all requirements, add to output points
                                If bPass Then

                                    '.
                                    pFBuf.Shape = pRndPnt
                                    ' Every point made around one centre carries that centre's
                                    ' UID, and PNTID numbers them from 1 for each centre.
                                    pFBuf.Value(lOutFldPntUID) = pFeat.Value(lInFldPntUID)
                                    pFBuf.Value(lOutFldPntNum) = nFound + 1

                                    '.
                                    pOutFCur.InsertFeature(pFBuf)

                                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                    'add to array for min dist checking
                                    If bMinDist Then
                                        dX(nFound) = pRndPnt.X
                                        dY(nFound) = pRndPnt.Y
                                    End If

                                    '.
                                    nCount += 1
                                    nPoints += 1
                                    nFound += 1

                                    '.
                                    nTriesCfg = 0

                                Else

                                    '.
                                    nTriesCfg += 1
                                    If nTriesCfg > G_MAX_ATTEMPTS Then
                                        MsgLog.AddMessage("Unable to generate a valid random point within an acceptable number of attempts (" & G_MAX_ATTEMPTS & ")", SEMessageType.mtError)
                                        Exit Do
                                    Else
                                        If G_CANCEL_ALL_PROCESSING Then
                                            Exit Do
                                        End If
                                    End If

                                End If

                                ' Same stopping rule and 500-row flush as the stratified mode.
                                ' Leaving the inner loop hands control back to the feature loop.
                                If nCount = N Then
                                    Exit Do
                                Else
                                    If nPoints = 500 Then
                                        pOutFCur.Flush()
                                        nPoints = 0
                                    End If
                                End If

                            Loop

                        End If

                    End If

                    '.
                    Call Initialization.ReleaseCOMObject(pFeat)

                    pFeat = pInFCur.NextFeature
                    nTotal += 1

                    '.
                    If G_CANCEL_ALL_PROCESSING Then Exit Do

                    ' Adds this centre's accepted points to the running total that Cleanup
                    ' returns.
                    N_out += nFound

                Loop

                '.
                pOutFCur.Flush()

            Catch excp As System.Exception
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(excp) Else Throw

            Finally
                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()

                Initialization.ReleaseCOMObject(pFeat)
                Initialization.ReleaseCOMObject(pInFCur)
                Initialization.ReleaseCOMObject(pFBuf)
                Initialization.ReleaseCOMObject(pOutFCur)

                StatusMessage = ""
                InformProgress(0)

            End Try

            ' Skips the extent, polygon-class and raster blocks.
            GoTo Cleanup
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Simple random sample for specified extent
        If bEnv Then

            '. Make sure the extent envelope is valid
            If pEnv Is Nothing Then
                MsgLog.AddMessage("The extent envelope has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            '.
            Dim bPass As Boolean
            '. Feature cursors
            Dim pOutFCur As IFeatureCursor = Nothing
            '. Feature buffers
            Dim pOutFBuf As IFeatureBuffer = Nothing
            '. Spatial filter
            Dim pSFilter As ISpatialFilter = Nothing
            '. Status and tally variables
            Dim nTriesCfg As Integer, nPoints As Integer
            '.
            Dim dX() As Double = Nothing
            Dim dY() As Double = Nothing
            Dim pRndPnt As IPoint
            '
            Dim ufmPoints As UTFieldManager

            ' Field indexes.
            Dim lOutFldPntNum As Integer

            ufmPoints = New UTFieldManager(MsgLog)

            pSFilter = Nothing
            pOutFBuf = Nothing : pOutFCur = Nothing
            dX = Nothing : dY = Nothing

            '.
            If bMinDist Then
                ' The arrays hold all N points, because the spacing rule applies across the whole
                ' sample. The loop stops when nFound reaches N, so writes stay within indices 0 to
                ' N-1.
                ReDim dX(N - 1)
                ReDim dY(N - 1)
            End If

            '.
            If bFCIEx Then
                pSFilter = New SpatialFilter
                pSFilter.GeometryField = FCIEx.FeatureClass.ShapeFieldName
                pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End If

            '. Go ahead and add the unique ID and point numbers. This prevents unnecessary
            '.   calculations in the event there is a problem with an output field index.
            ufmPoints.FeatureClassInterface = FCIOut
            ' Only PNTID is needed, since no input features are involved in this mode.
            lOutFldPntNum = ufmPoints.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)

            '.
            pOutFCur = FCIOut.FeatureClass.Insert(True)
            pOutFBuf = FCIOut.FeatureClass.CreateFeatureBuffer

            '.
            FCIOut.StartEditing()
            FCIOut.StartLoadOnlyMode()

            '.
            StatusMessage = "Generating random points..."

            Try
                nFound = 0

                Do
                    bPass = True

                    ' Progress is the share of the target reached; for example, 10 of 40 points
                    ' reports 25.
                    InformProgress(Int(100 * nFound / N))
                    Call System.Windows.Forms.Application.DoEvents()

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Start accepting random points
                    pRndPnt = GetRandomPointInEnvelope(pEnv)

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Make sure the random point meets the minimum distance requirement
                    If bMinDist Then
                        For j As Integer = 0 To nFound - 1
                            If DistanceBetweenCoords(dX(j), dY(j), pRndPnt.X, pRndPnt.Y) < dMinDist Then
                                bPass = False
                                Exit For
                            End If
                        Next j

                        If Not bPass Then nTriesCfg += 1
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Configure to abide by exclusion polygon
                    If bPass AndAlso bFCIEx Then
                        pSFilter.Geometry = pRndPnt
                        If FCIEx.FeatureClass.FeatureCount(pSFilter) > 0 Then
                            bPass = False
                            nTriesCfg += 1
                        End If
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'If the random point meets all requirements, add to output points
                    If bPass Then

                        '.
                        pOutFBuf.Shape = pRndPnt
                        pOutFBuf.Value(lOutFldPntNum) = nFound + 1

                        '.
                        pOutFCur.InsertFeature(pOutFBuf)

                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        'add to array for min dist checking
                        If bMinDist Then
                            dX(nFound) = pRndPnt.X
                            dY(nFound) = pRndPnt.Y
                        End If

                        '.
                        nPoints += 1
                        nFound += 1

                        '.
                        nTriesCfg = 0

                    Else

                        '.
                        nTriesCfg += 1
                        If nTriesCfg > G_MAX_ATTEMPTS Then
                            MsgLog.AddMessage("Unable to generate a valid random point within an acceptable number of attempts (" & G_MAX_ATTEMPTS & ")", SEMessageType.mtError)
                            Exit Do
                        Else
                            If G_CANCEL_ALL_PROCESSING Then
                                Exit Do
                            End If
                        End If

                    End If

                    ' Exits once N points are stored; otherwise it flushes after each 500 buffered
                    ' inserts before checking for cancellation.
                    If nFound = N Then
                        Exit Do

                    Else
                        If nPoints = 500 Then
                            pOutFCur.Flush()
                            nPoints = 0
                        End If

                    End If

                    '.
                    If G_CANCEL_ALL_PROCESSING Then Exit Do

                Loop


                '
                pOutFCur.Flush()

            Catch excp As System.Exception
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(excp) Else Throw

            Finally
                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()

                Initialization.ReleaseCOMObject(pOutFBuf)
                Initialization.ReleaseCOMObject(pOutFCur)

                StatusMessage = ""
                InformProgress(0)

            End Try

            GoTo Cleanup
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '. Simple random sample allowed only within a polygon feature class
        If bFCI Then

            '. Make sure the input feature class interface is valid
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input polygon data source has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            '.
            Dim bPass As Boolean
            '. Feature cursors
            Dim pOutFCur As IFeatureCursor = Nothing
            '. Feature buffers
            Dim pOutFBuf As IFeatureBuffer = Nothing
            '. Class and field variables
            Dim pGDst As IGeoDataset
            Dim pExFCSF, pSF As ISpatialFilter
            '. Status and tally variables
            Dim nTriesCfg As Integer, nPoints As Integer
            '
            Dim pRndPnt As IPoint
            '
            Dim dX() As Double = Nothing
            Dim dY() As Double = Nothing
            Dim ufmPoints As UTFieldManager

            ' Field indexes.
            Dim lOutFldPntNum As Integer

            '.
            ufmPoints = New UTFieldManager(MsgLog)

            pSF = Nothing : pExFCSF = Nothing
            pOutFBuf = Nothing : pOutFCur = Nothing

            dX = Nothing : dY = Nothing

            '.
            If bMinDist Then
                ' Spacing is checked across the whole sample, as in the extent mode.
                ReDim dX(N - 1)
                ReDim dY(N - 1)
            End If

            '. Go ahead and add the unique ID and point numbers. This prevents unnecessary
            '.   calculations in the event there is a problem with an output field index.
            ufmPoints.FeatureClassInterface = FCIOut
            lOutFldPntNum = ufmPoints.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)

            '.
            pGDst = FCI.FeatureClass

            '.
            If bFCIEx Then
                pExFCSF = New SpatialFilter
                pExFCSF.GeometryField = FCIEx.FeatureClass.ShapeFieldName
                pExFCSF.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End If

            '.
            pSF = New SpatialFilter
            pSF.GeometryField = FCI.FeatureClass.ShapeFieldName
            pSF.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            '.
            If FCI.WhereClause <> "" Then pSF.WhereClause = FCI.WhereClause

            '.
            pOutFCur = FCIOut.FeatureClass.Insert(True)
            pOutFBuf = FCIOut.FeatureClass.CreateFeatureBuffer

            '.
            FCIOut.StartEditing()
            FCIOut.StartLoadOnlyMode()

            '.
            StatusMessage = "Generating random points..."

            Try
                nFound = 0

                Do
                    bPass = True

                    InformProgress(Int(100 * nFound / N))
                    Call System.Windows.Forms.Application.DoEvents()

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Start accepting random points
                    pRndPnt = GetRandomPointInEnvelope(pGDst.Extent)

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Make sure the random point meets the minimum distance requirement
                    If bMinDist Then
                        For j As Integer = 0 To nFound - 1
                            If DistanceBetweenCoords(dX(j), dY(j), pRndPnt.X, pRndPnt.Y) < dMinDist Then
                                bPass = False
                                Exit For
                            End If
                        Next j

                        If Not bPass Then nTriesCfg += 1
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' If the random point intersects a feature of the original feature class
                    ' (honouring its where clause), it may be accepted.

                    If bPass Then
                        pSF.Geometry = pRndPnt

                        ' A count above zero means the candidate falls inside at least one
                        ' qualifying polygon. Only then is the exclusion test run.
                        If FCI.FeatureClass.FeatureCount(pSF) > 0 Then
                            If bFCIEx Then
                                pExFCSF.Geometry = pRndPnt

                                If FCIEx.FeatureClass.FeatureCount(pExFCSF) > 0 Then
                                    '.
                                    bPass = False : nTriesCfg += 1
                                End If

                            End If

                            '.
                            If bPass Then

                                '.
                                pOutFBuf.Shape = pRndPnt
                                ' PNTID runs from 1 to N across the whole sample, with no link to
                                ' the polygon that was hit.
                                pOutFBuf.Value(lOutFldPntNum) = nFound + 1

                                '.
                                pOutFCur.InsertFeature(pOutFBuf)

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'add to array for min dist checking
                                If bMinDist Then
                                    dX(nFound) = pRndPnt.X
                                    dY(nFound) = pRndPnt.Y
                                End If

                                '.
                                nPoints += 1
                                nFound += 1

                                '.
                                nTriesCfg = 0

                            Else

                                '.
                                nTriesCfg += 1
                                ' The exclusion branch checks the limit but not
                                ' G_CANCEL_ALL_PROCESSING; cancellation is still seen at the end
                                ' of the pass.
                                If nTriesCfg > G_MAX_ATTEMPTS Then
                                    MsgLog.AddMessage("Unable to generate a valid random point within an acceptable number of attempts (" & G_MAX_ATTEMPTS & ")", SEMessageType.mtError)
                                    Exit Do
                                End If

                            End If
                        Else
                            '
                            nTriesCfg += 1
                            ' A miss against every qualifying polygon counts as a rejection toward
                            ' G_MAX_ATTEMPTS.
                            If nTriesCfg > G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("Unable to generate a valid random point within an acceptable number of attempts (" & G_MAX_ATTEMPTS & ")", SEMessageType.mtError)
                                Exit Do
                            Else
                                If G_CANCEL_ALL_PROCESSING Then
                                    Exit Do
                                End If
                            End If

                        End If

                    Else
                        ' The counter was already raised by the spacing test, so this branch only
                        ' checks the limit.
                        If nTriesCfg > G_MAX_ATTEMPTS Then
                            MsgLog.AddMessage("Unable to generate a valid random point within an acceptable number of attempts (" & G_MAX_ATTEMPTS & ")", SEMessageType.mtError)
                            Exit Do
                        End If

                    End If

                    If nFound = N Then
                        Exit Do
                    Else
                        If nPoints = 500 Then
                            pOutFCur.Flush()
                            nPoints = 0
                        End If
                    End If

                    ' Checked after every pass, whether the candidate was accepted or not.
                    If G_CANCEL_ALL_PROCESSING Then Exit Do

                Loop

                pOutFCur.Flush()

            Catch excp As System.Exception
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(excp) Else Throw

            Finally
                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()

                Initialization.ReleaseCOMObject(pOutFBuf)
                Initialization.ReleaseCOMObject(pOutFCur)

                StatusMessage = ""
                InformProgress(0)

            End Try

            GoTo Cleanup
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Simple random sample allowed only within bounds of a raster surface
        '.  A cell value of NoData indicates areas to not include
        If bRR Then

            Dim bPass As Boolean
            '. Feature cursors
            Dim pOutFCur As IFeatureCursor = Nothing
            '. Feature buffers
            Dim pOutFBuf As IFeatureBuffer = Nothing
            '. Class and field variables
            Dim pGDst As IGeoDataset
            Dim pExFCSF As ISpatialFilter
            '. Status and tally variables
            Dim nTriesCfg As Integer, nPoints As Integer
            '
            Dim pRndPnt As IPoint
            Dim pRastStats As IRasterStatistics
            Dim dMaxVal As Double
            '
            Dim dX() As Double = Nothing
            Dim dY() As Double = Nothing
            Dim ufmPoints As UTFieldManager

            ' Field indexes.
            Dim lOutFldPntNum As Integer

            '.
            ufmPoints = New UTFieldManager(MsgLog)

            pExFCSF = Nothing
            pOutFBuf = Nothing : pOutFCur = Nothing

            dX = Nothing : dY = Nothing

            If bMinDist Then
                ' Spacing is checked across the whole sample, as in the other single-loop modes.
                ReDim dX(N - 1)
                ReDim dY(N - 1)
            End If

            '. Go ahead and add the unique ID and point numbers. This prevents unnecessary
            '.   calculations in the event there is a problem with an output field index.
            ufmPoints.FeatureClassInterface = FCIOut
            lOutFldPntNum = ufmPoints.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)

            '.
            pGDst = RR.RasterDataSet

            If bFCIEx Then
                pExFCSF = New SpatialFilter
                pExFCSF.GeometryField = FCIEx.FeatureClass.ShapeFieldName
                pExFCSF.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End If


            '. If the raster is designated as a probability surface, get the max value
            If bProbSurf Then
                ' Statistics are recalculated with skip factors of 1 so every cell is read and the
                ' maximum is exact. dMaxVal then scales cell values into acceptance chances.
                pRastStats = RR.RasterStatistics
                If pRastStats Is Nothing Then
                    MsgLog.AddMessage("Unable to use this raster as a probability surface (no raster statistics available).", SEMessageType.mtError)
                    Return 0
                Else
                    pRastStats.SkipFactorX = 1
                    pRastStats.SkipFactorY = 1
                    pRastStats.Recalculate()
                    dMaxVal = pRastStats.Maximum
                End If
            End If


            '. If the raster is a probability surface, don't allow NoData
            If bProbSurf Then bPreventNoData = True


            '.
            pOutFCur = FCIOut.FeatureClass.Insert(True)
            pOutFBuf = FCIOut.FeatureClass.CreateFeatureBuffer

            FCIOut.StartEditing()
            FCIOut.StartLoadOnlyMode()

            StatusMessage = "Generating random points..."

            Try
                nFound = 0

                Do
                    bPass = True

                    InformProgress(Int(100 * nFound / N))
                    Call System.Windows.Forms.Application.DoEvents()

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Start accepting random points
                    pRndPnt = GetRandomPointInEnvelope(pGDst.Extent)

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Make sure the random point meets the minimum distance requirement
                    If bMinDist Then
                        For j As Integer = 0 To nFound - 1
                            If DistanceBetweenCoords(dX(j), dY(j), pRndPnt.X, pRndPnt.Y) < dMinDist Then
                                bPass = False
                                Exit For
                            End If
                        Next j
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Make sure we are not including area of NODATA
                    If bPass AndAlso bPreventNoData AndAlso RR.IsNoData(pRndPnt.X, pRndPnt.Y) Then
                        bPass = False
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'If bProbSurf, use weighted sampling
                    If bPass AndAlso bProbSurf Then
                        'If random number is greater than the number(value/maxvalue)
                        ' don't accept the random point
                        If G_MASTER_RANDOM.NextDouble > (RR.GetCellValue(pRndPnt.X, pRndPnt.Y) / dMaxVal) Then
                            bPass = False
                        End If
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Configure to abide by exclusion polygon
                    If bPass AndAlso bFCIEx Then
                        pExFCSF.Geometry = pRndPnt

                        ' The exclusion test comes last because it queries a feature class for
                        ' each candidate that got this far.
                        If FCIEx.FeatureClass.FeatureCount(pExFCSF) > 0 Then
                            '.
                            bPass = False
                        End If

                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'If the random point meets all requirements, add to output points
                    If bPass Then

                        '.
                        pOutFBuf.Shape = pRndPnt
                        pOutFBuf.Value(lOutFldPntNum) = nFound + 1

                        '.
                        pOutFCur.InsertFeature(pOutFBuf)

                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        'add to array for min dist checking
                        If bMinDist Then
                            dX(nFound) = pRndPnt.X
                            dY(nFound) = pRndPnt.Y
                        End If

                        '.
                        nPoints += 1
                        nFound += 1

                        '.
                        nTriesCfg = 0

                    Else

                        '.
                        nTriesCfg += 1
                        ' Every rejection reason in this mode, whether spacing, NoData, weighting
                        ' or exclusion, adds one to the counter here.
                        If nTriesCfg > G_MAX_ATTEMPTS Then
                            MsgLog.AddMessage("Unable to generate a valid random point within an acceptable number of attempts (" & G_MAX_ATTEMPTS & ")", SEMessageType.mtError)
                            Exit Do
                        Else
                            If G_CANCEL_ALL_PROCESSING Then
                                Exit Do
                            End If
                        End If

                    End If

                    ' The cancellation check is reached only while the target is not yet met,
                    ' since a finished sample exits first.
                    If nFound = N Then
                        Exit Do
                    Else
                        If nPoints = 500 Then
                            pOutFCur.Flush()
                            nPoints = 0
                        End If
                        '.
                        If G_CANCEL_ALL_PROCESSING Then Exit Do
                    End If

                Loop

                '
                pOutFCur.Flush()

            Catch excp As System.Exception
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(excp) Else Throw

            Finally
                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()

                Initialization.ReleaseCOMObject(pOutFBuf)
                Initialization.ReleaseCOMObject(pOutFCur)

                StatusMessage = ""
                InformProgress(0)

            End Try

            GoTo Cleanup
        End If

        ' Reached only when none of bStrat, bCond, bEnv, bFCI or bRR is set.
        MsgLog.AddMessage("Insufficient parameters to generate random points. Please check the command syntax", SEMessageType.mtError)
        Return 0

' Max returns N_out for the per-feature modes, where nFound holds only the last feature's count,
' and nFound for the single-loop modes, where N_out stays 0. For example, per-feature counts 4, 5
' and 2 return Max(2, 11) = 11.
Cleanup:
        '.
        Return System.Math.Max(nFound, N_out)

    End Function

    ''' <summary>
    ''' Fills an array of Count points by rejection sampling inside the polygon's envelope, reading
    ''' the envelope bounds once before the loop.
    ''' </summary>
    Friend Function GetRandomPointsInPolygon(ByVal pPoly As IPolygon, ByVal Count As Integer) As IPoint()

        '.
        Dim i As Integer
        '.
        Dim nTries As Integer = 0
        Dim pRelOp As IRelationalOperator
        Dim dXMin As Double = pPoly.Envelope.XMin
        Dim dXMax As Double = pPoly.Envelope.XMax
        Dim dYMin As Double = pPoly.Envelope.YMin
        Dim dYMax As Double = pPoly.Envelope.YMax

        '.
        Dim pPnts(Count - 1) As IPoint : GetRandomPointsInPolygon = pPnts

        Try
            'Add a random point to the point feature class
            pRelOp = pPoly

            For i = 0 To Count - 1
                pPnts(i) = New ESRI.ArcGIS.Geometry.Point
                pPnts(i).X = dXMin + (G_MASTER_RANDOM.NextDouble * (dXMax - dXMin))
                pPnts(i).Y = dYMin + (G_MASTER_RANDOM.NextDouble * (dYMax - dYMin))

                If Not pRelOp.Contains(pPnts(i)) Then
                    ' A miss decrements i so that Next revisits the same slot. nTries counts
                    ' misses over the whole call, not per slot; for example, with a limit of 100,
                    ' 60 misses on the first point leave only 40 for all the rest.
                    i -= 1 : nTries += 1
                End If

                ' Once the limit is reached the loop ends, and slots after the current one stay
                ' Nothing.
                If nTries = G_MAX_ATTEMPTS Then Exit For

            Next i

        Catch excp As System.Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(excp) Else Throw

        End Try

    End Function
    ''' <summary>
    ''' Rejection sampling: draws uniform points in the polygon's envelope until one is contained.
    ''' The chance per draw equals polygon area over envelope area, so a polygon filling 25% of its
    ''' envelope needs about 4 draws on average.
    ''' </summary>
    Friend Function GetRandomPointInPolygon(ByVal pPoly As IPolygon) As IPoint

        '.
        Dim i As Integer = 0

        '
        Try
            With pPoly
                Dim pGeoRelOp As IRelationalOperator = pPoly
                Dim pRndPnt As IPoint

                Do
                    pRndPnt = New ESRI.ArcGIS.Geometry.Point
                    pRndPnt.X = .Envelope.XMin + (G_MASTER_RANDOM.NextDouble * (.Envelope.XMax - .Envelope.XMin))
                    pRndPnt.Y = .Envelope.YMin + (G_MASTER_RANDOM.NextDouble * (.Envelope.YMax - .Envelope.YMin))

                    If pGeoRelOp.Contains(pRndPnt) Then
                        '.
                        Return pRndPnt
                    End If

                    i += 1

                    ' i counts misses. After G_MAX_ATTEMPTS misses the function returns Nothing,
                    ' which the stratified mode reports before moving on to the next polygon.
                    If i = G_MAX_ATTEMPTS Then
                        GetRandomPointInPolygon = Nothing
                        Exit Function
                    End If
                Loop
            End With

        Catch excp As System.Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(excp) Else Throw

        End Try

        ' Reached only when an exception was swallowed in debug mode.
        Return Nothing

    End Function
    ''' <summary>
    ''' Draws one point uniformly inside the envelope, which is only read. For example, XMin 100,
    ''' XMax 300 and a draw of 0.25 give X = 150.
    ''' </summary>
    Friend Function GetRandomPointInEnvelope(ByRef pEnv As IEnvelope) As IPoint

        '.
        Dim dX As Double
        Dim dY As Double
        Dim pRndPnt As IPoint = New ESRI.ArcGIS.Geometry.Point

        '. Generate random X and Y coordinates
        '.   NOTE: NextDouble generates a random value within the range 0.0 - 1.0
        dX = pEnv.XMin + ((pEnv.XMax - pEnv.XMin) * G_MASTER_RANDOM.NextDouble)
        dY = pEnv.YMin + ((pEnv.YMax - pEnv.YMin) * G_MASTER_RANDOM.NextDouble)

        '. Make the point
        pRndPnt.PutCoords(dX, dY)

        '.
        Return pRndPnt

    End Function

End Class

End Namespace
