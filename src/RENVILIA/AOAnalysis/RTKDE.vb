' Builds a kernel density surface from point locations and writes it to a single-band raster, with
' optional per-point weights, optional exclusion polygons and an output multiplier. Callers load
' points through one of the SetInput overloads, give either explicit bandwidths or an estimator,
' set a cell size and output path, and then call Calculate. When no bandwidth was given, Calculate
' estimates the bandwidth matrix through the shared R interface. It then pads the point extent by
' the kernel reach and fills the raster in one of two ways: point by point with masked,
' renormalised kernels, or strip by strip by summing each candidate point's kernel at every cell.
' PointDensityEstimate evaluates the same kernels at one location, reusing the bandwidth, weight
' and multiplier state left in the fields.
Imports GardaTia.RENVILIA.R

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Settings live in fields and persist across calls. Calculate overwrites the extent, the reach
''' thresholds and, when it estimates them, the bandwidth fields, but it never marks the bandwidth
''' as set, so a later Calculate estimates it again.
''' </summary>
Friend Class RTKDE
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Created fresh at the start of each Calculate, then released and set to Nothing in its
    ''' Finally block. The exclusion-window routine reads this writer's origin and cell size, so it
    ''' can only work while Calculate is running.
    ''' </summary>
    Private RW As RTRasterWriter
    ''' <summary>
    ''' Polygon source for exclusion. It is queried with a spatial filter once per point window, and
    ''' only when bExclusion is True.
    ''' </summary>
    Private FCIEx As UTFeatureClassInterface

    ''' <summary>
    ''' HX and HY hold the x and y variances (the diagonal of the bandwidth matrix), and HXY holds
    ''' their covariance. The Gaussian kernel uses their square roots as standard deviations. The
    ''' quartic and uniform kernels use HX as their radius.
    ''' </summary>
    Private HX As Double
    Private HY As Double
    Private HXY As Double
    Private sOutpath As String = ""
    Private sDir As String = ""
    Private sPrefix As String = ""
    ''' <summary>
    ''' Starts as MANUALLY_DEFINED from the constructor. Any other value makes Calculate run the
    ''' matching R estimator, but only while bHasBandwidth is still False.
    ''' </summary>
    Private BE As SE_BANDWIDTH_ESTIMATOR
    Private KERNEL As SE_KERNEL_TYPE = SE_KERNEL_TYPE.GAUSSIAN
    ''' <summary>
    ''' Set only by SetBandwidth. When True, Calculate skips estimation, even if an estimator was
    ''' chosen afterwards.
    ''' </summary>
    Private bHasBandwidth As Boolean = False
    ''' <summary>
    ''' When False, Calculate replaces EXMin through EYMax with the points' bounding box, padded by
    ''' the kernel reach plus one cell. When True, the given extent is used, still widened by
    ''' EdgeInflation.
    ''' </summary>
    Private bHasExtent As Boolean = False
    ''' <summary>
    ''' Output extent. Calculate widens it in place, so values read after a run include the padding
    ''' and any edge inflation.
    ''' </summary>
    Private EXMin As Double
    Private EXMax As Double
    Private EYMin As Double
    Private EYMax As Double
    ''' <summary>
    ''' Cell width and height, always set together by SetCellSize. Calculate refuses to run while
    ''' either one is zero.
    ''' </summary>
    Private CellX As Double
    Private CellY As Double
    Private sFld As String = ""
    Private bUIDFld As Boolean = False
    ''' <summary>
    ''' The working point set with optional weights, read by index through ItemX, ItemY and
    ''' ItemWeight by both Calculate and PointDensityEstimate.
    ''' </summary>
    Private CC As UTCoordinateCollection
    ''' <summary>
    ''' Spatial reference handed to the raster writer. Calculate substitutes an unknown coordinate
    ''' system when none was taken from a feature class input.
    ''' </summary>
    Private pSR As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
    ''' <summary>
    ''' Per-axis reach of one kernel: four standard deviations for the Gaussian, and HX on both axes
    ''' for the quartic and uniform kernels. Cells farther than this along either axis get nothing
    ''' from that point.
    ''' </summary>
    Private KThreshX As Double
    Private KThreshY As Double
    ''' <summary>
    ''' Every output value is multiplied by this. SetMultiplier accepts only positive replacements.
    ''' </summary>
    Private dMult As Double = 1000000
    ''' <summary>
    ''' With weights, both settings divide by the weight total. Without weights, True also divides
    ''' by the point count, so the kernels' combined volume comes to about dMult rather than N times
    ''' dMult.
    ''' </summary>
    Private bNormalize As Boolean = True
    ''' <summary>
    ''' Extra distance added on all four sides of the output extent, whether explicit or derived. It
    ''' is zero unless set.
    ''' </summary>
    Private EdgeInflation As Double = 0
    Private bWeights As Boolean = False
    ''' <summary>
    ''' Total of the input weights. Calculate and PointDensityEstimate force it to 1 for unweighted
    ''' input, so the kernel constants can always divide by it.
    ''' </summary>
    Private dWeightSum As Double
    Private bExclusion As Boolean = False
    ''' <summary>
    ''' Exclusion mask for the current point window, indexed (column, row) from that window's
    ''' top-left cell. True marks a cell whose centre lies inside an exclusion polygon, and such a
    ''' cell receives no density from the point.
    ''' </summary>
    Private InsideExcl(,) As Boolean
    Private CurrExclPolyCnt As Integer

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New()
        ' Unless SetBandwidth or SetBandwidthEstimator is called later, Calculate stops with an
        ' error because no bandwidth is available.
        BE = SE_BANDWIDTH_ESTIMATOR.MANUALLY_DEFINED
    End Sub

    ''' <summary>
    ''' Sets the input point data
    ''' </summary>
    ''' <param name="FCI">Input data</param>
    ''' <remarks></remarks>
    Friend Sub SetInput(ByVal FCI As UTFeatureClassInterface, Optional ByVal sFldWeights As String = "")
        ' An empty field name means unweighted input. Otherwise the collection is created to hold
        ' one weight per coordinate.
        If sFldWeights = "" Then
            CC = New UTCoordinateCollection(False, 1000)
            bWeights = False
        Else
            CC = New UTCoordinateCollection(True, 1000)
            bWeights = True
        End If
        ' Reset before reading, so weights from an earlier input do not carry over into the new
        ' total.
        dWeightSum = 0

        ' The input's spatial reference is kept for the output raster. An invalid interface only
        ' logs an error and leaves CC as the new, empty collection.
        If Not FCI Is Nothing AndAlso Not FCI.FeatureClass Is Nothing Then
            pSR = FCI.SpatialReference

            If FCI.FeatureCount > 0 Then
                Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
                Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
                Dim pGeom As ESRI.ArcGIS.Geometry.IPoint = Nothing
                pFeat = Nothing
                Dim iFld As Integer

                If bWeights Then
                    iFld = FCI.FeatureClass.FindField(sFldWeights)
                    ' A missing weights field sets the global error flag and returns early. By
                    ' then CC has already been replaced by an empty collection.
                    If iFld = -1 Then
                        MsgLog.AddMessage("Could not find the specified weights field in the input data source", _
                                           SEMessageType.mtError)
                        G_ERROR = True
                        Return
                    End If
                End If

                Try
                    pFeatCursor = FCI.GetFeatureCursor(Nothing)
                    pFeat = pFeatCursor.NextFeature
                    ' Walks every feature from an unfiltered cursor. Features with no shape or an
                    ' empty shape are skipped, so CC.Count can be lower than the feature count.
                    Do Until pFeat Is Nothing
                        'check for empty geometry
                        If Not pFeat.Shape Is Nothing AndAlso pFeat.Shape.IsEmpty = False Then

                            pGeom = pFeat.Shape
                            If bWeights Then
                                CC.AddCoordinate(pGeom.X, pGeom.Y, CDbl(pFeat.Value(iFld)))
                                ' The running total later divides every kernel constant, so
                                ' weighted results are scaled by the total weight.
                                dWeightSum = dWeightSum + pFeat.Value(iFld)
                            Else
                                CC.AddCoordinate(pGeom.X, pGeom.Y, 1)
                            End If

                            pGeom = Nothing
                        End If
                        pFeat = pFeatCursor.NextFeature
                    Loop
                Catch ex As Exception
                    ' In debug mode the error is shown and the method carries on. Otherwise the
                    ' flag is set and the exception is rethrown.
                    G_ERROR = True
                    If G_DEBUG Then
                        ShowErrorMessage(ex)
                    Else
                        Throw
                    End If
                Finally
                    ' The feature and cursor COM objects are released whether or not reading
                    ' failed.
                    ReleaseCOMObject(pFeat)
                    ReleaseCOMObject(pFeatCursor)
                End Try


            End If

        Else
            MsgLog.AddMessage("The input point feature class interface was not valid.", SEMessageType.mtError)
        End If

    End Sub

    ''' <summary>
    ''' Sets the input point data from a two dimensional array
    ''' </summary>
    ''' <param name="Coords">The input locations represented as (,0) - x (,1) - y</param>
    ''' <remarks></remarks>
    Friend Sub SetInput(ByVal Coords(,) As Double)
        ' Unweighted array input. dWeightSum is not touched here; Calculate and
        ' PointDensityEstimate set it to 1 for unweighted data before using it.
        CC = New UTCoordinateCollection(False, 1000)
        bWeights = False
        CC.Clear()
        CC.AddCoordinates(Coords, Nothing)
    End Sub

    ''' <summary>
    ''' Sets the input point data from a two dimensional array
    ''' </summary>
    ''' <param name="Coords">The input locations represented as (,0) - x (,1) - y</param>
    ''' <param name="Weights"></param>
    ''' <remarks></remarks>
    Friend Sub SetInput(ByVal Coords(,) As Double, ByVal Weights() As Double)
        ' The coordinates are replaced, and bWeights and dWeightSum are set from the supplied
        ' weights.
        CC = New UTCoordinateCollection(Not Weights Is Nothing, 1000)
        CC.Clear()
        CC.AddCoordinates(Coords, Weights)
        bWeights = Not Weights Is Nothing
        dWeightSum = 0
        If bWeights Then
            ' Example: weights 2, 3 and 5 give dWeightSum = 10, the divisor later used in every
            ' kernel constant.
            For Each w As Double In Weights
                dWeightSum = dWeightSum + w
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the input point data from a UTCoordinateCollection
    ''' </summary>
    ''' <param name="CoordinateCollection"></param>
    ''' <remarks></remarks>
    Friend Sub SetInput(ByVal CoordinateCollection As UTCoordinateCollection)
        ' Only the collection is replaced. bWeights and dWeightSum keep their current values, and
        ' those values decide whether ItemWeight is read and how results are scaled.
        CC = CoordinateCollection
    End Sub

    ''' <summary>
    ''' Sets a multipler (e.g. sets the units of area. Use 1000 for k sq. km)
    ''' </summary>
    ''' <param name="value">The value to set</param>
    ''' <remarks></remarks>
    Friend Sub SetMultiplier(ByVal value As Double)
        ' Zero or negative values are ignored, keeping the previous multiplier.
        If value > 0 Then dMult = value
    End Sub

    ''' <summary>
    ''' Sets the input exclusion polygons
    ''' </summary>
    ''' <value>The input feature class interface</value>
    ''' <remarks></remarks>
    Friend WriteOnly Property SetExclusionPolygonFCI() As UTFeatureClassInterface
        Set(ByVal value As UTFeatureClassInterface)
            ' Nothing is ignored. Once a polygon source is set, exclusion stays on for later
            ' Calculate runs, because no member sets bExclusion back to False.
            If Not value Is Nothing Then
                FCIEx = value
                bExclusion = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets whether the input point data should be normalized
    ''' </summary>
    ''' <value>A <see cref="Boolean">Boolean</see> value corresponding to the normalization state</value>
    ''' <remarks>By default the input data are normalized. Set to false if the data should not be normalized</remarks>
    Friend Property Normalize() As Boolean
        Get
            Return bNormalize
        End Get
        Set(ByVal value As Boolean)
            bNormalize = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the edge inflation distance, explicitly defined
    ''' </summary>
    ''' <value>A <see cref="Double">Double</see> value corresponding to the edge inflation</value>
    ''' <remarks></remarks>
    Friend WriteOnly Property EdgeInflationDistance() As Double
        Set(ByVal value As Double)
            ' Applied in Calculate after the extent is chosen, on all four sides of either an
            ' explicit or a derived extent.
            EdgeInflation = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the output raster
    ''' </summary>
    ''' <param name="sFullPath">The fully qualified path to the output raster</param>
    ''' <remarks></remarks>
    Friend Sub SetOutput(ByVal sFullPath As String)
        ' A path ending in img makes Calculate write double-precision pixels. Any other path gets
        ' single-precision float pixels.
        sOutpath = sFullPath
    End Sub

    ''' <summary>
    ''' Sets the output folder and Prefix for temporary output rasters
    ''' </summary>
    ''' <param name="FolderPath"></param>
    ''' <param name="Prefix"></param>
    ''' <remarks></remarks>
    Friend Sub SetOutput(ByVal FolderPath As String, ByVal Prefix As String)
        sDir = FolderPath
        sPrefix = Prefix
    End Sub

    ''' <summary>
    ''' Sets the bandwidth values and the covariance
    ''' </summary>
    ''' <param name="XSD">The bandwidth in the x direction</param>
    ''' <param name="YSD">The bandwidth in the y direction</param>
    ''' <param name="Covariance">The covariance between the x and y coordinates</param>
    ''' <remarks></remarks>
    Friend Sub SetBandwidth(ByVal XSD As Double, ByVal YSD As Double, ByVal Covariance As Double)
        ' Setting these also forces the manual estimator and marks the bandwidth as known, so
        ' Calculate will not call R even if an estimator was selected earlier. The values are
        ' variances, matching what the R estimators return.
        HX = XSD
        HY = YSD
        HXY = Covariance
        BE = SE_BANDWIDTH_ESTIMATOR.MANUALLY_DEFINED
        bHasBandwidth = True
    End Sub

    ''' <summary>
    ''' Sets the bandwidth estimator 
    ''' </summary>
    ''' <param name="Estimator">The estimator to set</param>
    ''' <remarks>The options are:<para/>
    ''' <see cref="SE_BANDWIDTH_ESTIMATOR.PLUGIN">PLUGIN</see><para/>
    ''' <see cref="SE_BANDWIDTH_ESTIMATOR.LSCV">LSCV</see><para/>
    ''' <see cref="SE_BANDWIDTH_ESTIMATOR.BCV">BCV</see><para/>
    ''' <see cref="SE_BANDWIDTH_ESTIMATOR.BCV2">BCV2</see><para/>
    ''' <see cref="SE_BANDWIDTH_ESTIMATOR.SCV">SCV</see><para/>
    ''' <see cref="SE_BANDWIDTH_ESTIMATOR.CVH">CVH</see><para/>
    ''' or<para/>
    ''' <see cref="SE_BANDWIDTH_ESTIMATOR.MANUALLY_DEFINED">MANUALLY_DEFINED</see><para/>
    ''' </remarks>
    Friend Sub SetBandwidthEstimator(ByVal Estimator As SE_BANDWIDTH_ESTIMATOR)
        ' Choosing an estimator does not clear bHasBandwidth, so it only takes effect if
        ' SetBandwidth has not been called on this instance.
        BE = Estimator
    End Sub

    ''' <summary>
    ''' Sets the kernel type to be used
    ''' </summary>
    ''' <param name="KernelType">The kernel type to set</param>
    ''' <remarks>The options are:<para/>
    ''' <see cref="SE_KERNEL_TYPE.GAUSSIAN">GAUSSIAN</see><para/>
    ''' <see cref="SE_KERNEL_TYPE.QUARTIC">QUARTIC</see><para/>
    ''' or<para/>
    ''' <see cref="SE_KERNEL_TYPE.UNIFORM">UNIFORM</see><para/>
    ''' </remarks>
    Friend Sub SetKernelType(ByVal KernelType As SE_KERNEL_TYPE)
        ' The kernel type decides both how far the derived extent is padded and which formula
        ' fills the cells, in Calculate and in PointDensityEstimate.
        KERNEL = KernelType
    End Sub

    ''' <summary>
    ''' Sets the explicit output extent
    ''' </summary>
    ''' <param name="XMinimim">The minimum x coordinate</param>
    ''' <param name="XMaximum">The maximum x coordinate</param>
    ''' <param name="YMinimum">The minimum y coordinate</param>
    ''' <param name="YMaximum">The maximum y coordinate</param>
    ''' <remarks></remarks>
    Friend Sub SetExplicitOutputExtent(ByVal XMinimim As Double, ByVal XMaximum As Double, _
                                       ByVal YMinimum As Double, ByVal YMaximum As Double)
        EXMin = XMinimim
        EXMax = XMaximum
        EYMin = YMinimum
        EYMax = YMaximum
        ' Once set, Calculate no longer derives the extent from the points. Points near or beyond
        ' its edges then contribute only to the cells the raster actually covers.
        bHasExtent = True
    End Sub

    ''' <summary>
    ''' Sets the cell size explicitly
    ''' </summary>
    ''' <param name="CellSize">The cell size</param>
    ''' <remarks></remarks>
    Friend Sub SetCellSize(ByVal CellSize As Double)
        ' The same size is used on both axes. Calculate derives the column count as Int(width /
        ' size) + 1 and the row count the same way.
        CellX = CellSize
        CellY = CellSize
    End Sub

    ''' <summary>
    ''' Sets the unique id field name used for output file names
    ''' </summary>
    ''' <param name="Name">The Name of the field</param>
    ''' <remarks></remarks>
    Friend Sub UniqueIDField(ByVal Name As String)
        sFld = Name
        bUIDFld = True
    End Sub

    ''' <summary>
    ''' Calculates
    ''' </summary>
    ''' <returns>A <see cref="Boolean">Boolean</see> value indicating success/failure</returns>
    ''' <remarks></remarks>
    Friend Function Calculate() As Boolean
        'calculate bandwidths if required

        If BE = SE_BANDWIDTH_ESTIMATOR.MANUALLY_DEFINED And bHasBandwidth = False Then
            ' Calculate is never assigned on these error paths, so the function returns False
            ' without opening a raster.
            MsgLog.AddMessage("Bandwidth has not been set in kernel density estimator", SEMessageType.mtError)
            G_ERROR = True
        ElseIf CellX = 0 Or CellY = 0 Then
            MsgLog.AddMessage("Cell size has not been set in kernel density estimator", SEMessageType.mtError)
            G_ERROR = True
        Else

            Dim i, j, k As Integer
            Dim sBWE As String
            Dim vResult As Object
            sBWE = ""
            vResult = Nothing

            Try


                ' Estimation runs whenever no explicit bandwidth was set. The result is stored in
                ' HX, HY and HXY, but bHasBandwidth stays False.
                If bHasBandwidth = False Then

                    StatusMessage = "Calculating bandwidth..."
                    InformProgress(10)

                    ' Only a warning: estimation still proceeds with however few points the
                    ' collection holds.
                    If CC.Count < 10 Then
                        MsgLog.AddMessage("Banwidth estimator algorithms sometimes have issues with small sample sizes. Please check the bandwidth to ensure that it is reasonable.", SEMessageType.mtWarning)
                    End If

                    'Call R-KS to calculate the bandwidths and covariance
                    Dim dBW(1, 1) As Double
                    ' Coordinates are copied into plain arrays so they can be sent to R as the
                    ' vectors xc and yc, which every estimator below reads.
                    Dim dX(CC.Count - 1) As Double
                    Dim dY(CC.Count - 1) As Double
                    For j = 0 To CC.Count - 1
                        dX(j) = CC.ItemX(j)
                        dY(j) = CC.ItemY(j)
                    Next

                    ' Or evaluates both transfers even when the first one fails. Either failure
                    ' returns False before any raster is opened.
                    If Not G_RI.SetSymbol("xc", dX, "") Or Not G_RI.SetSymbol("yc", dY, "") Then
                        MsgLog.AddMessage("A problem was encountered transferring data to R.", _
                            SEMessageType.mtError)
                        Return False
                    End If

                    ' CVh uses base R optimise with its own likelihood function, so only the other
                    ' estimators require the ks package.
                    If BE <> SE_BANDWIDTH_ESTIMATOR.CVH AndAlso Not G_RI.IsRLibraryInstalled("ks") Then
                        MsgLog.AddMessage("The ks library does not appear to be installed in R. Please install it and rerun this command.", _
                                           SEMessageType.mtError)
                        Return False
                    End If

                    ' Each ks estimator stores its 2 by 2 bandwidth matrix in the R variable bwm,
                    ' which is read back in the next Select.
                    Select Case BE
                        Case SE_BANDWIDTH_ESTIMATOR.PLUGIN
                            G_RI.EvaluateNoReturn("require(ks);bwm <-  Hpi(cbind(xc,yc))")
                            sBWE = "Plug-in"
                        Case SE_BANDWIDTH_ESTIMATOR.LSCV
                            G_RI.EvaluateNoReturn("require(ks);bwm <-  Hlscv(cbind(xc,yc))")
                            sBWE = "LSCV"
                        Case SE_BANDWIDTH_ESTIMATOR.BCV
                            G_RI.EvaluateNoReturn("require(ks);bwm <-  Hbcv(cbind(xc,yc))")
                            sBWE = "BCV"
                        Case SE_BANDWIDTH_ESTIMATOR.BCV2
                            G_RI.EvaluateNoReturn("require(ks);bwm <-  Hbcv(cbind(xc,yc), whichbcv=2)")
                            sBWE = "BCV2"
                        Case SE_BANDWIDTH_ESTIMATOR.SCV
                            G_RI.EvaluateNoReturn("require(ks);bwm <-  Hscv(cbind(xc,yc))")
                            sBWE = "SCV"
                        Case SE_BANDWIDTH_ESTIMATOR.CVH

                            MsgLog.AddMessage("Attempting estimation of CVh using optimization. Please check that " & _
                                              "the result is consistent with expected values.", _
                                               SEMessageType.mtWarning)

                            ' The R function returns minus the leave-one-out log likelihood of an
                            ' isotropic Gaussian kernel with standard deviation h. Each point's
                            ' density comes from all other points and is floored so that the log
                            ' stays finite, which lets optimise minimise the returned value.
                            Dim sFunc As String = "funccvh = function(h,x,y){cvh <- 0;for (i in 1:length(x)){" & _
                                "di <- 0;tmpx <- x[-i];tmpy <- y[-i];for (j in 1:length(tmpx)){di <- di+exp(-(((x[i]-tmpx[j])^2)+((y[i]-tmpy[j])^2))/(2*(h^2)))};" & _
                                "cvh = cvh+log(max(10^-323, di/(2*pi*(h^2))))};return(-cvh)}"
                            ' href is the square root of the mean of the two coordinate variances,
                            ' times n to the power -1/6. Example: variances 400 and 100 with 64
                            ' points give sqrt(250) * 0.5, about 7.9. The search interval runs
                            ' from href/10000 to href*10000, and the minimiser is stored in bw.
                            G_RI.EvaluateNoReturn(sFunc & _
                                                  ";href <- sqrt((var(xc)+var(yc))/2)*length(xc)^(-1/6);" & _
                                                  "opth <- optimise(f=funccvh, interval=c(href/10000,href*10000), x=xc,y=yc);bw <- opth$minimum")
                            sBWE = "CVh"

                    End Select

                    ' Reads back what the first Select left in R: the scalar bw for CVh, the bwm
                    ' matrix for every other estimator.
                    Select Case BE
                        Case SE_BANDWIDTH_ESTIMATOR.CVH
                            Dim dH As Double
                            If G_RI.GetSymbol("bw", dH, True) Then
                                Dim HRef As Double
                                If G_RI.GetSymbol("href", HRef, True) Then
                                    ' A result within about one percent of either end of the
                                    ' search interval triggers the warning. The interval itself
                                    ' spans a factor of 10000 on each side of href.
                                    If dH < (HRef / 9900) OrElse dH > (HRef * 9900) Then
                                        MsgLog.AddMessage("The optimized bandwidth is close to the limits of the range over which the function " & _
                                                          "was evaluated. It is recommended that you estimate the bandwidth over a wider range. " & _
                                                          "See help documentation for details.", _
                                                          SEMessageType.mtWarning)
                                    End If

                                    ' h is a standard deviation, so it is squared into the
                                    ' variance form used by HX and HY. Example: h = 5 gives HX =
                                    ' HY = 25. The CVh kernel is isotropic, so the covariance is
                                    ' zero.
                                    HX = dH ^ 2
                                    HY = dH ^ 2
                                    HXY = 0
                                Else
                                    Return False
                                End If
                            Else
                                Return False
                            End If
                        Case Else
                            If G_RI.GetSymbol("bwm", dBW, True) Then
                                ' Diagonal entries are the x and y variances and the off-diagonal
                                ' entry is the covariance. A bandwidth matrix is symmetric, so
                                ' entry (0,1) equals entry (1,0).
                                HX = dBW(0, 0)
                                HY = dBW(1, 1)
                                HXY = dBW(0, 1)
                            Else
                                Return False
                            End If
                    End Select

                    MsgLog.AddMessage("Bandwidth (variance x, variance y, xy covariance): " & HX & ", " & HY & ", " & HXY & " (" & sBWE & "; N=" & CC.Count & ")", _
                                                      SEMessageType.mtMessage)

                    ' Processing continues after this warning, so the raster is still written from
                    ' the zero variance.
                    If HX = 0 OrElse HY = 0 Then
                        MsgLog.AddMessage("The bandwidth estimator appears to have failed to estimate a reasonable bandwidth. Please treat the resulting raster with suspicion.", _
                                    SEMessageType.mtWarning)
                    End If
                End If


                Dim SDX, SDY As Double
                ' Derived extent: the points' bounding box, padded on each side by the kernel
                ' reach plus one cell, so non-zero kernel values of edge points still fall inside
                ' the raster.
                If bHasExtent = False Then
                    EXMin = CC.ExtentXMin
                    EXMax = CC.ExtentXMax
                    EYMin = CC.ExtentYMin
                    EYMax = CC.ExtentYMax

                    'calculate the dimensions of the output raster
                    If KERNEL = SE_KERNEL_TYPE.GAUSSIAN Then
                        ' Example: HX = 2500 gives SDX = 50 and a reach of 200. With points
                        ' spanning x from 0 to 1000 and cells of 10, EXMin becomes -210 and EXMax
                        ' becomes 1210.
                        SDX = HX ^ 0.5
                        SDY = HY ^ 0.5
                        KThreshX = 4 * SDX
                        KThreshY = 4 * SDY
                        EXMin = EXMin - KThreshX - (CellX)
                        EXMax = EXMax + KThreshX + (CellX)
                        EYMin = EYMin - KThreshY - (CellY)
                        EYMax = EYMax + KThreshY + (CellY)
                    ElseIf KERNEL = SE_KERNEL_TYPE.QUARTIC Then
                        ' The quartic reach is HX on both axes, matching its circular support of
                        ' radius HX.
                        KThreshX = HX
                        KThreshY = HX
                        EXMin = EXMin - KThreshX - (CellX)
                        EXMax = EXMax + KThreshX + (CellX)
                        EYMin = EYMin - KThreshY - (CellY)
                        EYMax = EYMax + KThreshY + (CellY)
                    ElseIf KERNEL = SE_KERNEL_TYPE.UNIFORM Then
                        ' For the uniform kernel HX also serves as the radius, which matches dEx =
                        ' HX * HX below.
                        KThreshX = HX
                        KThreshY = HX
                        EXMin = EXMin - KThreshX - (CellX)
                        EXMax = EXMax + KThreshX + (CellX)
                        EYMin = EYMin - KThreshY - (CellY)
                        EYMax = EYMax + KThreshY + (CellY)
                    End If

                Else
                    ' An explicit extent is kept as given, but the kernel reach is still needed.
                    SDX = HX ^ 0.5
                    SDY = HY ^ 0.5
                    If KERNEL = SE_KERNEL_TYPE.GAUSSIAN Then
                        KThreshX = 4 * SDX
                        KThreshY = 4 * SDY
                    ElseIf KERNEL = SE_KERNEL_TYPE.QUARTIC Then
                        KThreshX = HX
                        KThreshY = HX
                    ElseIf KERNEL = SE_KERNEL_TYPE.UNIFORM Then
                        KThreshX = HX
                        KThreshY = HX
                    End If
                End If

                ' Edge inflation is applied after the extent is fixed, so it widens explicit and
                ' derived extents alike.
                EXMin = EXMin - EdgeInflation
                EXMax = EXMax + EdgeInflation
                EYMin = EYMin - EdgeInflation
                EYMax = EYMax + EdgeInflation

                Dim FCC As UTCoordinateCollection = Nothing
                Dim pPB As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3
                Dim vA As Object
                Dim rststats As ESRI.ArcGIS.Geodatabase.rstPixelType = ESRI.ArcGIS.Geodatabase.rstPixelType.PT_FLOAT
                Dim dN As Integer
                Dim sd, R As Double
                Dim dEx As Double
                Dim Wt As Double
                Dim Sum, AreaOf As Double

                If sOutpath.EndsWith("img") Then rststats = ESRI.ArcGIS.Geodatabase.rstPixelType.PT_DOUBLE
                Dim NC, NR, p, q As Integer
                ' Example: a width of 1420 with cells of 10 gives Int(142) + 1 = 143 columns. The
                ' extra column lets the grid reach up to one cell past EXMax.
                NC = Int((EXMax - EXMin) / CellX) + 1
                NR = Int((EYMax - EYMin) / CellY) + 1
                Dim dWeightMult As Double
                Dim AOCal As Double

                'open up the output raster writer
                If pSR Is Nothing Then
                    pSR = New ESRI.ArcGIS.Geometry.UnknownCoordinateSystem
                End If

                ' The writer is opened with lower-left corner (EXMin, EYMin), NR rows and NC
                ' columns. Failures inside it surface through the global error flag, which is
                ' checked immediately after.
                RW = New RTRasterWriter(MsgLog)
                RW.OpenRasterDataset(sOutpath, rststats, 1, CellX, CellY, NR, NC, EXMin, EYMin, pSR)
                If G_ERROR = True Then Return False

                ' For unweighted data every point counts 1 and the weight total is forced to 1, so
                ' the kernel constants need no separate unweighted formula.
                If bWeights = False Then
                    Wt = 1
                    dWeightSum = 1
                End If


                'reset the progress indicators
                StatusMessage = "Calculating KDE..."
                ' YCen starts at the grid's top edge, EYMin + NR * CellY. Because of the extra
                ' row, this lies up to one cell above EYMax.
                Dim YCen As Double = EYMin + NR * CellY

                ' Exclusion path: each point's kernel is built in its own window, masked cells are
                ' left at zero, and the remaining cells are rescaled so that the point still
                ' contributes its full weight.
                If bExclusion Then
                    dWeightMult = 1

                    Select Case KERNEL
                        Case SE_KERNEL_TYPE.GAUSSIAN
                            R = HXY / (SDX * SDY)

                            If bNormalize Then
                                AOCal = 1 / (2 * dWeightSum * Math.PI * (SDX) * (SDY) * (1 - (R ^ 2)) ^ 0.5)
                                ' Here the constant cancels out in the per-point rescaling further
                                ' down. Normalisation therefore acts through dWeightMult, which
                                ' divides each point's contribution by the point count.
                                dWeightMult = CC.Count
                            Else
                                AOCal = 1 / (dWeightSum * 2 * Math.PI * (SDX) * (SDY) * (1 - (R ^ 2)) ^ 0.5)
                            End If

                            ' dEx holds 2(1 - r^2), the divisor of the quadratic form in the
                            ' bivariate normal exponent.
                            dEx = 2 * (1 - (R ^ 2))
                        Case SE_KERNEL_TYPE.QUARTIC
                            If bNormalize Then
                                AOCal = 3 / (dWeightSum * Math.PI * HX * HX)
                                dWeightMult = CC.Count
                            Else
                                AOCal = 3 / (dWeightSum * Math.PI * HX * HX)
                            End If

                            ' For the quartic kernel, dEx is the squared radius. Comparing it with
                            ' squared distances avoids taking square roots.
                            dEx = HX * HX
                        Case SE_KERNEL_TYPE.UNIFORM
                            If bNormalize Then
                                AOCal = 1 / (dWeightSum * Math.PI * HX * HX)
                                dWeightMult = CC.Count
                            Else
                                AOCal = 1 / (dWeightSum * Math.PI * HX * HX)
                            End If

                            ' The uniform kernel is compared against squared distance, so cells
                            ' with d^2 < HX^2 get the constant value.
                            dEx = HX * HX
                    End Select


                    ' Points are processed one at a time, and progress reports the share of points
                    ' already done.
                    For j = 0 To CC.Count - 1

                        InformProgress(Int((j * 100) / CC.Count))

                        'get the start/end row and column
                        Dim iEndCol, iStartCol, iStartRow, iEndRow As Integer

                        'get the stats window
                        iStartCol = Int(((CC.ItemX(j) - RW.XMin) - KThreshX) / RW.CellSizeX)
                        ' The window covers the columns and rows within the kernel reach, with
                        ' rows counted downward from the raster's top. Example: x = 505, XMin = 0,
                        ' reach 200 and cells of 10 give columns Int(30.5) = 30 through Int(70.5)
                        ' = 70.
                        iEndCol = Int(((CC.ItemX(j) - RW.XMin) + KThreshX) / RW.CellSizeX)
                        iStartRow = Int(((RW.YMax - CC.ItemY(j)) - KThreshY) / RW.CellSizeY)
                        iEndRow = Int(((RW.YMax - CC.ItemY(j)) + KThreshY) / RW.CellSizeY)

                        ' Windows are clipped to the raster, so a point near or outside an edge
                        ' touches only cells that exist.
                        If iStartCol < 0 Then iStartCol = 0
                        If iStartRow < 0 Then iStartRow = 0
                        If iEndCol > RW.Columns - 1 Then iEndCol = RW.Columns - 1
                        If iEndRow > RW.Rows - 1 Then iEndRow = RW.Rows - 1

                        Dim NRR, NCC As Integer
                        Dim PKDEXMin, PKDEYMax As Double

                        NRR = (iEndRow - iStartRow) + 1
                        NCC = (iEndCol - iStartCol) + 1
                        ' PKDEXMin and PKDEYMax are the window's top-left corner. They anchor the
                        ' cell centres here and the exclusion query envelope.
                        PKDEXMin = RW.XMin + (iStartCol * RW.CellSizeX)
                        PKDEYMax = RW.YMax - (iStartRow * RW.CellSizeY)

                        pPB = RW.GetWriterWindowSpecific(iStartRow, iEndRow, iStartCol, iEndCol, True)

                        ' Rebuilds InsideExcl for exactly this window. It must run after the
                        ' bounds are clipped and before any kernel cell is evaluated, because the
                        ' mask is sized from these bounds.
                        CalculatePolygonExclusionWindow(iStartRow, iEndRow, iStartCol, iEndCol, PKDEXMin, PKDEYMax)

                        ' dL is indexed (column, row), like the pixel block and the mask, and
                        ' starts at zero, so excluded and out-of-reach cells stay zero.
                        Dim dL(NCC - 1, NRR - 1) As Double

                        Select Case KERNEL
                            Case SE_KERNEL_TYPE.GAUSSIAN
                                ' With zero covariance r is zero, so the cross term is dropped
                                ' from the exponent.
                                If HXY = 0 Then
                                    ' Cell centres start half a cell inside the window's top-left
                                    ' corner and step by one cell across and down.
                                    YCen = PKDEYMax - CellY / 2
                                    For q = 0 To NRR - 1
                                        Dim XCen As Double = PKDEXMin + CellX / 2
                                        For p = 0 To NCC - 1
                                            If InsideExcl(p, q) = False Then
                                                Dim dX As Double = XCen - CC.ItemX(j)
                                                Dim dY As Double = YCen - CC.ItemY(j)

                                                ' The reach test is a box of four standard
                                                ' deviations on each axis, not an ellipse.
                                                If Math.Abs(dX) < KThreshX And Math.Abs(dY) < KThreshY Then
                                                    dL(p, q) = Math.Exp(-(((dX * dX) / HX + (dY * dY) / HY) / dEx)) * AOCal
                                                End If
                                            End If
                                            XCen = XCen + CellX
                                            If G_CANCEL_ALL_PROCESSING Then Exit For
                                        Next
                                        YCen = YCen - CellY
                                        If G_CANCEL_ALL_PROCESSING Then Exit For
                                        System.Windows.Forms.Application.DoEvents()
                                    Next
                                Else
                                    YCen = PKDEYMax - CellY / 2
                                    For q = 0 To NRR - 1
                                        Dim XCen As Double = PKDEXMin + CellX / 2
                                        For p = 0 To NCC - 1
                                            If InsideExcl(p, q) = False Then
                                                Dim dX As Double = XCen - CC.ItemX(j)
                                                Dim dY As Double = YCen - CC.ItemY(j)

                                                If Math.Abs(dX) < KThreshX And Math.Abs(dY) < KThreshY Then
                                                    ' Full bivariate normal exponent, including the
                                                    ' correlation term 2 r dx dy / (sx sy), divided by
                                                    ' 2(1 - r^2).
                                                    dL(p, q) = Math.Exp(-(((dX * dX) / HX + (dY * dY) / HY - (2 * R * dX * dY) / (SDX * SDY)) / dEx)) * AOCal
                                                End If
                                            End If
                                            XCen = XCen + CellX
                                            If G_CANCEL_ALL_PROCESSING Then Exit For
                                        Next
                                        YCen = YCen - CellY
                                        If G_CANCEL_ALL_PROCESSING Then Exit For
                                        System.Windows.Forms.Application.DoEvents()
                                    Next
                                End If

                            Case SE_KERNEL_TYPE.QUARTIC
                                YCen = PKDEYMax - CellY / 2
                                For q = 0 To NRR - 1
                                    Dim XCen As Double = PKDEXMin + CellX / 2
                                    For p = 0 To NCC - 1
                                        If InsideExcl(p, q) = False Then
                                            Dim dX As Double = XCen - CC.ItemX(j)
                                            Dim dY As Double = YCen - CC.ItemY(j)

                                            If Math.Abs(dX) < KThreshX And Math.Abs(dY) < KThreshY Then
                                                ' Example: radius HX = 100 and a cell 50 units away
                                                ' give dD = 2500 and (1 - 2500/10000)^2 = 0.5625,
                                                ' times the constant.
                                                Dim dD As Double = (dX * dX) + (dY * dY)
                                                If dD < dEx Then dL(p, q) = ((1 - dD / dEx) ^ 2) * AOCal
                                            End If
                                        End If
                                        XCen = XCen + CellX
                                        If G_CANCEL_ALL_PROCESSING Then Exit For
                                    Next
                                    YCen = YCen - CellY
                                    If G_CANCEL_ALL_PROCESSING Then Exit For
                                    System.Windows.Forms.Application.DoEvents()
                                Next

                            Case SE_KERNEL_TYPE.UNIFORM
                                YCen = PKDEYMax - CellY / 2
                                For q = 0 To NRR - 1
                                    Dim XCen As Double = PKDEXMin + CellX / 2
                                    For p = 0 To NCC - 1
                                        If InsideExcl(p, q) = False Then
                                            ' Every unmasked cell inside the radius gets the same
                                            ' constant. The squared-distance test alone decides
                                            ' coverage.
                                            Dim DD As Double = (XCen - CC.ItemX(j)) ^ 2 + (YCen - CC.ItemY(j)) ^ 2
                                            If DD < dEx Then
                                                dL(p, q) = AOCal
                                            End If
                                        End If
                                        XCen = XCen + CellX
                                        If G_CANCEL_ALL_PROCESSING Then Exit For
                                    Next
                                    YCen = YCen - CellY
                                    If G_CANCEL_ALL_PROCESSING Then Exit For
                                    System.Windows.Forms.Application.DoEvents()
                                Next
                        End Select

                        ' Sum becomes the kernel volume that actually landed on unmasked cells,
                        ' computed as density times cell area.
                        Sum = 0
                        For q = 0 To NRR - 1
                            For p = 0 To NCC - 1
                                Sum = Sum + dL(p, q)
                            Next
                        Next
                        Sum = (Sum * CellX * CellY)

                        If bWeights Then
                            Wt = CC.ItemWeight(j)
                            ' Rescaling by weight divided by volume makes the point's unmasked
                            ' cells add up to its weight, or to 1, so mass from excluded cells
                            ' moves onto the kept ones. Example: if masking leaves a volume of
                            ' 0.5, AreaOf is 2 and every kept cell doubles.
                            AreaOf = (Wt / Sum)
                        Else
                            AreaOf = (1 / Sum)
                        End If
                        ' A point whose whole window is masked or out of reach contributes
                        ' nothing, rather than the infinite factor produced by dividing by zero.
                        If Sum = 0 Then AreaOf = 0


                        For q = 0 To NRR - 1
                            For p = 0 To NCC - 1
                                ' Final value: the rescaled kernel times the multiplier, divided
                                ' by the point count when normalising.
                                dL(p, q) = dL(p, q) * AreaOf * dMult / dWeightMult
                            Next
                        Next


                        'get the data
                        vA = pPB.PixelData(0)
                        For q = 0 To NRR - 1
                            For p = 0 To NCC - 1
                                ' Cells that still hold no data or a negative value are
                                ' overwritten. All other cells accumulate, so the kernels of
                                ' overlapping point windows add together.
                                If vA(p, q) < 0 OrElse vA(p, q) = RW.NoDataValue Then
                                    vA(p, q) = dL(p, q)
                                Else
                                    'ADD
                                    vA(p, q) = dL(p, q) + vA(p, q)
                                End If
                            Next
                        Next

                        ' On cancel, the loop exits before the current window is written.
                        If G_CANCEL_ALL_PROCESSING Then Exit For

                        pPB.PixelData(0) = vA
                        RW.WriteWindowPixelBlock(pPB)

                        System.Windows.Forms.Application.DoEvents()

                    Next

                Else
                    'calculate constant
                    Select Case KERNEL
                        Case SE_KERNEL_TYPE.GAUSSIAN
                            R = HXY / (SDX * SDY)
                            If bNormalize Then
                                AOCal = 1 / (2 * If(bWeights, 1, CC.Count) * dWeightSum * Math.PI * (SDX) * (SDY) * (1 - (R ^ 2)) ^ 0.5)
                            Else
                                AOCal = 1 / (2 * Math.PI * dWeightSum * (SDX) * (SDY) * (1 - (R ^ 2)) ^ 0.5)
                            End If

                            dEx = 2 * (1 - (R ^ 2))
                        Case SE_KERNEL_TYPE.QUARTIC
                            If bNormalize Then
                                AOCal = 3 / (If(bWeights, 1, CC.Count) * dWeightSum * Math.PI * HX * HX)
                            Else
                                AOCal = 3 / (Math.PI * dWeightSum * HX * HX)
                            End If
                            dEx = HX * HX
                        Case SE_KERNEL_TYPE.UNIFORM
                            If bNormalize Then
                                AOCal = 1 / (If(bWeights, 1, CC.Count) * dWeightSum * Math.PI * HX * HX)
                            Else
                                AOCal = 1 / (Math.PI * dWeightSum * HX * HX)
                            End If
                            dEx = HX * HX
                    End Select

                    ' Non-exclusion path: the raster is filled one writer window at a time, and
                    ' each cell sums the kernels of all candidate points.
                    For i = 0 To RW.WriterWindowCount - 1

                        pPB = RW.GetWriterWindow(i, False)
                        vA = pPB.PixelData(0)

                        If i = 0 Then
                            ' dN, the row count of the first window, is the stride used to place
                            ' every later window below the top edge.
                            dN = RW.WriterWindowSizeRows
                        End If

                        ' With more than two windows, the quartic and uniform kernels first keep
                        ' only points near the current strip. Otherwise every point is a
                        ' candidate.
                        If RW.WriterWindowCount > 2 Then
                            If bWeights Then
                                FCC = New UTCoordinateCollection(True, 1000)
                            Else
                                FCC = New UTCoordinateCollection(False, 1000)
                            End If

                            ' sd here is the y of the current window's centre line, measured from
                            ' the top edge.
                            sd = YCen - (i * dN * CellY) - (0.5 * RW.WriterWindowSizeRows * CellY)

                            Select Case KERNEL
                                Case SE_KERNEL_TYPE.GAUSSIAN
                                    ' The Gaussian case uses the full point collection for every
                                    ' window.
                                    Dim tY As Double = (0.5 * RW.WriterWindowSizeRows * CellY) + KThreshY + CellY
                                    FCC = CC
                                Case SE_KERNEL_TYPE.QUARTIC
                                    ' tY is half the strip height, plus the kernel reach, plus one
                                    ' cell. Example: windows of 100 rows with cells of 10 and HX =
                                    ' 200 give 500 + 200 + 10 = 710.
                                    Dim tY As Double = (0.5 * RW.WriterWindowSizeRows * CellY) + KThreshY + CellY
                                    If bWeights Then
                                        For j = 0 To CC.Count - 1
                                            If Math.Abs(CC.ItemY(j) - sd) < tY Then
                                                FCC.AddCoordinate(CC.ItemX(j), CC.ItemY(j), CC.ItemWeight(j))
                                            End If
                                        Next
                                    Else
                                        For j = 0 To CC.Count - 1
                                            If Math.Abs(CC.ItemY(j) - sd) < tY Then
                                                FCC.AddCoordinate(CC.ItemX(j), CC.ItemY(j), 1)
                                            End If
                                        Next
                                    End If
                                Case SE_KERNEL_TYPE.UNIFORM
                                    Dim tY As Double = (0.5 * RW.WriterWindowSizeRows * CellY) + KThreshY + CellY
                                    If bWeights Then
                                        For j = 0 To CC.Count - 1
                                            If Math.Abs(CC.ItemY(j) - sd) < tY Then
                                                FCC.AddCoordinate(CC.ItemX(j), CC.ItemY(j), CC.ItemWeight(j))
                                            End If
                                        Next
                                    Else
                                        For j = 0 To CC.Count - 1
                                            If Math.Abs(CC.ItemY(j) - sd) < tY Then
                                                FCC.AddCoordinate(CC.ItemX(j), CC.ItemY(j), 1)
                                            End If
                                        Next
                                    End If
                            End Select
                        Else
                            FCC = CC
                        End If

                        Dim XCen As Double
                        Select Case KERNEL
                            Case SE_KERNEL_TYPE.GAUSSIAN
                                If HXY = 0 Then
                                    For q = 0 To RW.WriterWindowSizeRows - 1
                                        ' k counts rows across all windows, so progress runs
                                        ' against the total row count NR.
                                        k += 1
                                        InformProgress(Int((k * 100) / NR))
                                        ' sd is the y of this row's cell centres. It is measured
                                        ' down from the top edge past the earlier windows, the
                                        ' rows before this one in the window, and half a cell.
                                        sd = YCen - (i * dN * CellY) - (q * CellY) - (CellY / 2)
                                        XCen = EXMin + CellX / 2
                                        For p = 0 To RW.WriterWindowSizeColumns - 1
                                            Sum = 0
                                            For j = 0 To FCC.Count - 1
                                                Dim dX As Double = XCen - FCC.ItemX(j)
                                                Dim dY As Double = sd - FCC.ItemY(j)
                                                If bWeights Then Wt = FCC.ItemWeight(j)

                                                If Math.Abs(dX) < KThreshX And Math.Abs(dY) < KThreshY Then
                                                    ' Wt stays 1 for unweighted input, as set before the
                                                    ' loops. For weighted input it is each point's own
                                                    ' weight.
                                                    Sum = Sum + (Wt * Math.Exp(-((((dX * dX) / HX + (dY * dY) / HY) / dEx))))
                                                End If
                                            Next
                                            ' The kernel constant and multiplier are applied once
                                            ' per cell after summing, not once per point.
                                            Sum = Sum * AOCal * dMult

                                            vA(p, q) = Sum
                                            XCen = XCen + CellX
                                            If G_CANCEL_ALL_PROCESSING Then Exit For
                                        Next
                                        If G_CANCEL_ALL_PROCESSING Then Exit For
                                        System.Windows.Forms.Application.DoEvents()
                                    Next
                                Else
                                    For q = 0 To RW.WriterWindowSizeRows - 1
                                        k += 1
                                        InformProgress(Int((k * 100) / NR))
                                        sd = YCen - (i * dN * CellY) - (q * CellY) - (CellY / 2)
                                        XCen = EXMin + CellX / 2
                                        For p = 0 To RW.WriterWindowSizeColumns - 1
                                            Sum = 0
                                            For j = 0 To FCC.Count - 1
                                                Dim dX As Double = XCen - FCC.ItemX(j)
                                                Dim dY As Double = sd - FCC.ItemY(j)
                                                If bWeights Then Wt = FCC.ItemWeight(j)

                                                If Math.Abs(dX) < KThreshX And Math.Abs(dY) < KThreshY Then
                                                    Sum = Sum + (Wt * Math.Exp(-((((dX * dX) / HX + (dY * dY) / HY - 2 * R * dX * dY / (SDX * SDY)) / dEx))))
                                                End If
                                            Next
                                            Sum = Sum * AOCal * dMult

                                            vA(p, q) = Sum
                                            XCen = XCen + CellX
                                            If G_CANCEL_ALL_PROCESSING Then Exit For
                                        Next
                                        If G_CANCEL_ALL_PROCESSING Then Exit For
                                        System.Windows.Forms.Application.DoEvents()
                                    Next
                                End If
                            Case SE_KERNEL_TYPE.QUARTIC
                                For q = 0 To RW.WriterWindowSizeRows - 1
                                    k += 1
                                    InformProgress(Int((k * 100) / NR))
                                    sd = YCen - (i * dN * CellY) - (q * CellY) - (CellY / 2)
                                    XCen = EXMin + CellX / 2
                                    For p = 0 To RW.WriterWindowSizeColumns - 1
                                        Sum = 0
                                        For j = 0 To FCC.Count - 1
                                            'scale values for dX and dY
                                            Dim dD As Double = (XCen - FCC.ItemX(j)) ^ 2 + (sd - FCC.ItemY(j)) ^ 2
                                            If bWeights Then Wt = FCC.ItemWeight(j)

                                            ' Points beyond the radius add nothing. Because the
                                            ' test uses squared distance, the support is an exact
                                            ' disc rather than a box.
                                            If dD < dEx Then
                                                Sum = Sum + (Wt * (1 - dD / dEx) ^ 2)
                                            End If
                                        Next

                                        Sum = Sum * AOCal * dMult
                                        vA(p, q) = Sum

                                        XCen = XCen + CellX
                                        If G_CANCEL_ALL_PROCESSING Then Exit For
                                    Next
                                    If G_CANCEL_ALL_PROCESSING Then Exit For
                                    System.Windows.Forms.Application.DoEvents()
                                Next
                            Case SE_KERNEL_TYPE.UNIFORM
                                For q = 0 To RW.WriterWindowSizeRows - 1
                                    k += 1
                                    InformProgress(Int((k * 100) / NR))
                                    sd = YCen - (i * dN * CellY) - (q * CellY) - (CellY / 2)
                                    XCen = EXMin + CellX / 2

                                    If bWeights AndAlso j < FCC.Count Then
                                        Wt = FCC.ItemWeight(j)
                                    End If

                                    For p = 0 To RW.WriterWindowSizeColumns - 1
                                        Sum = 0
                                        For j = 0 To FCC.Count - 1
                                            'scale values for dX and dY
                                            Dim dD As Double = (XCen - FCC.ItemX(j)) ^ 2 + (sd - FCC.ItemY(j)) ^ 2

                                            If bWeights Then
                                                Wt = FCC.ItemWeight(j)
                                            End If

                                            If dD < dEx Then
                                                ' The uniform kernel adds each covering point's
                                                ' weight. The constant then turns that total into a
                                                ' density.
                                                Sum = Sum + Wt
                                            End If
                                        Next

                                        Sum = Sum * AOCal * dMult
                                        vA(p, q) = Sum

                                        XCen = XCen + CellX
                                        If G_CANCEL_ALL_PROCESSING Then Exit For
                                    Next
                                    If G_CANCEL_ALL_PROCESSING Then Exit For
                                    System.Windows.Forms.Application.DoEvents()
                                Next
                        End Select

                        If G_CANCEL_ALL_PROCESSING Then Exit For

                        ' The filled array is put back into the block before writing. On cancel,
                        ' the loop has already exited and this window is left unwritten.
                        pPB.PixelData(0) = vA
                        RW.WriteWindowPixelBlock(pPB)

                    Next

                End If

                vA = Nothing

                'we're done. Calculate stats and histo
                RW.ComputeStatsAndHistogram(True)

                ' Reached whenever the pixel loops end without an exception, including an early
                ' exit on cancel.
                Calculate = True

            Catch ex As Exception
                ' Same handling as in SetInput: in debug mode the error is shown; otherwise it is
                ' rethrown after the global flag is set.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' The writer is released and cleared in every case, so RW is Nothing between runs.
                If Not RW Is Nothing Then RW.ReleaseCOMObjects()
                RW = Nothing

                'reset the progress indicators
                StatusMessage = ""
                ' Progress is reset whether the run succeeded, failed or was cancelled.
                InformProgress(0)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Calculates the point density estimate at the specified location given the current parameters
    ''' </summary>
    ''' <param name="X">The x coordinate</param>
    ''' <param name="Y">The Y coordinate</param>
    ''' <returns>A <see cref="Double">Double</see> value corresponding to the calculated point density</returns>
    ''' <remarks>Mainly used for internal use but may be called externally if needed</remarks>
    Friend Function PointDensityEstimate(ByVal X As Double, ByVal Y As Double) As Double
        ' Evaluates the same kernels as Calculate's unmasked path at a single location. It sums
        ' over every input point without any spatial pre-filter, so its cost grows with the point
        ' count.
        Dim DD, Wi As Double
        Wi = 1
        Dim i As Integer
        Dim dAO, dEx, R, SDX, SDY As Double

        ' The reach thresholds are recomputed from the current bandwidth and written to the shared
        ' fields. The result therefore does not depend on Calculate having run, but it does depend
        ' on HX and HY already holding a bandwidth.
        If KERNEL = SE_KERNEL_TYPE.GAUSSIAN Then
            SDX = HX ^ 0.5
            SDY = HY ^ 0.5
            KThreshX = 4 * SDX
            KThreshY = 4 * SDY
        ElseIf KERNEL = SE_KERNEL_TYPE.QUARTIC Then
            KThreshX = HX
            KThreshY = HX
        ElseIf KERNEL = SE_KERNEL_TYPE.UNIFORM Then
            KThreshX = HX
            KThreshY = HX
        End If

        ' Same convention as Calculate: unweighted input divides by 1 instead of a weight total.
        ' This also overwrites the shared field.
        If bWeights = False Then dWeightSum = 1

        Select Case KERNEL
            Case SE_KERNEL_TYPE.GAUSSIAN
                R = HXY / (SDX * SDY)

                If bNormalize Then
                    ' Normalised unweighted input divides by the point count. Weighted input
                    ' divides by the weight total in both branches.
                    dAO = 1 / (2 * If(bWeights, 1, CC.Count) * dWeightSum * Math.PI * (SDX) * (SDY) * (1 - (R ^ 2)) ^ 0.5)
                Else
                    dAO = 1 / (2 * dWeightSum * Math.PI * (SDX) * (SDY) * (1 - (R ^ 2)) ^ 0.5)
                End If

                dEx = 2 * (1 - (R ^ 2))
            Case SE_KERNEL_TYPE.QUARTIC

                If bNormalize Then
                    dAO = 3 / (If(bWeights, 1, CC.Count) * dWeightSum * Math.PI * HX * HX)
                Else
                    dAO = 3 / (Math.PI * dWeightSum * HX * HX)
                End If

                dEx = HX * HX
            Case SE_KERNEL_TYPE.UNIFORM

                If bNormalize Then
                    dAO = 1 / (If(bWeights, 1, CC.Count) * dWeightSum * Math.PI * HX * HX)
                Else
                    dAO = 1 / (Math.PI * dWeightSum * HX * HX)
                End If

                dEx = HX * HX
        End Select

        Select Case KERNEL
            Case SE_KERNEL_TYPE.GAUSSIAN
                If HXY = 0 Then
                    PointDensityEstimate = 0
                    For i = 0 To CC.Count - 1
                        Dim dX As Double = X - CC.ItemX(i)
                        Dim dY As Double = Y - CC.ItemY(i)
                        If bWeights Then Wi = CC.ItemWeight(i)

                        If Math.Abs(dX) < KThreshX And Math.Abs(dY) < KThreshY Then
                            ' Example: with HX = HY = 100, no covariance, and one point 10 units
                            ' away in x, the exponent is (100/100)/2 = 0.5. The term is then
                            ' exp(-0.5), about 0.607, times the weight.
                            PointDensityEstimate = PointDensityEstimate + (Wi * Math.Exp(-((((dX * dX) / HX + (dY * dY) / HY) / dEx))))
                        End If
                    Next
                    ' The constant and multiplier are applied once, after the sum over all points.
                    PointDensityEstimate = PointDensityEstimate * dAO * dMult
                Else
                    PointDensityEstimate = 0
                    For i = 0 To CC.Count - 1
                        Dim dX As Double = X - CC.ItemX(i)
                        Dim dY As Double = Y - CC.ItemY(i)
                        If bWeights Then Wi = CC.ItemWeight(i)

                        If Math.Abs(dX) < KThreshX And Math.Abs(dY) < KThreshY Then
                            PointDensityEstimate = PointDensityEstimate + (Wi * Math.Exp(-((((dX * dX) / HX + (dY * dY) / HY - 2 * R * dX * dY / (SDX * SDY)) / dEx))))
                        End If
                    Next
                    PointDensityEstimate = PointDensityEstimate * dAO * dMult
                End If
            Case SE_KERNEL_TYPE.QUARTIC
                PointDensityEstimate = 0
                For i = 0 To CC.Count - 1
                    DD = (X - CC.ItemX(i)) ^ 2 + (Y - CC.ItemY(i)) ^ 2
                    If bWeights Then Wi = CC.ItemWeight(i)
                    If DD < dEx Then
                        PointDensityEstimate = PointDensityEstimate + (Wi * (1 - DD / dEx) ^ 2)
                    End If
                Next
                PointDensityEstimate = PointDensityEstimate * dAO * dMult
            Case SE_KERNEL_TYPE.UNIFORM
                PointDensityEstimate = 0
                For i = 0 To CC.Count - 1
                    DD = (X - CC.ItemX(i)) ^ 2 + (Y - CC.ItemY(i)) ^ 2
                    If bWeights Then Wi = CC.ItemWeight(i)
                    If DD < dEx Then
                        ' Each covering point's weight is counted. The constant then divides the
                        ' total by the disc area and the weight total.
                        PointDensityEstimate = PointDensityEstimate + Wi
                    End If
                Next
                PointDensityEstimate = PointDensityEstimate * dAO * dMult
        End Select
    End Function

    'excludes cells 'inside' the exclusined polygon window (where the polygons share a common as in the SQ kernel)
    Private Sub CalculatePolygonExclusionWindow(ByVal WindowIndex As Integer)

        ReDim InsideExcl(RW.WriterWindowSizeRows - 1, RW.WriterWindowSizeColumns - 1)

        Dim bHorizontal As Boolean
        Dim iC As Integer
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint = Nothing

        Dim pGeoColl As ESRI.ArcGIS.Geometry.IGeometryCollection
        Dim pPolyline As ESRI.ArcGIS.Geometry.IPolyline
        Dim pCurve As ESRI.ArcGIS.Geometry.ICurve
        Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon4

        Dim i, iU, iL As Integer, iRU, iRL As Integer
        Dim pRelOp As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim pSpFilt As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pT As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pPointE As ESRI.ArcGIS.Geometry.IPoint = Nothing
        pPolyline = Nothing

        Try
            pSpFilt = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            pSpFilt.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            pEnv = New ESRI.ArcGIS.Geometry.Envelope
            pEnv.XMin = RW.XMin
            pEnv.XMax = RW.XMax
            pEnv.YMax = RW.WriterWindowYMax
            pEnv.YMin = RW.WriterWindowYMin
            pSpFilt.Geometry = pEnv

            pFeatCursor = FCIEx.GetFeatureCursor(pSpFilt)

            pFeat = pFeatCursor.NextFeature
            Do Until pFeat Is Nothing
                If pFeat.Shape.IsEmpty = False AndAlso Not pFeat.Shape Is Nothing Then

                    pPolygon = pFeat.ShapeCopy
                    pPolygon.SimplifyPreserveFromTo()

                    iU = Int((pEnv.YMax - pPolygon.Envelope.YMax) / RW.CellSizeY + 0.5 - 0.000001)
                    iL = Int((pEnv.YMax - pPolygon.Envelope.YMin) / RW.CellSizeY + 0.5) - 1

                    If iU < 0 Then iU = 0
                    If iL > RW.WriterWindowSizeRows - 1 Then iL = RW.WriterWindowSizeRows - 1

                    pT = pPolygon

                    'start in the upper left
                    pPoint.X = pEnv.XMin + 0.5 * RW.CellSizeX
                    pPointE.X = pEnv.XMax - 0.5 * RW.CellSizeX
                    If pPoint.X = pPointE.X Then bHorizontal = True

                    For i = iU To iL
                        If bHorizontal Then
                            pPoint.Y = pEnv.YMax - (i * RW.CellSizeY) - (0.5 * RW.CellSizeY)
                            pRelOp = pPolygon
                            If pRelOp.Contains(pPoint) Then
                                InsideExcl(iC, i) = True
                            End If
                        Else
                            pPoint.Y = pEnv.YMax - (i * RW.CellSizeY) - (0.5 * RW.CellSizeY)
                            pPointE.Y = pPoint.Y

                            pPolyline.FromPoint = pPoint
                            pPolyline.ToPoint = pPointE

                            pGeoColl = pT.Intersect(pPolyline, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry1Dimension)
                            If pGeoColl.GeometryCount > 0 Then
                                For k As Integer = 0 To pGeoColl.GeometryCount - 1
                                    If pGeoColl.Geometry(k).IsEmpty = False Then
                                        pCurve = pGeoColl.Geometry(k)
                                        If pCurve.Length > 0 Then
                                            If pCurve.Length = pPolyline.Length Then
                                                'TOTAL inclusion
                                                For iC = 0 To RW.WriterWindowSizeColumns - 1
                                                    InsideExcl(iC, i) = True
                                                Next
                                            Else
                                                'PARTIAL
                                                iRU = Math.Truncate((pCurve.FromPoint.X - pEnv.XMin) / RW.CellSizeX + 0.5 - 0.000001)
                                                iRL = Math.Truncate((pCurve.ToPoint.X - pEnv.XMin) / RW.CellSizeX + 0.5 + 0.000001) - 1
                                                For iC = iRU To iRL
                                                    InsideExcl(iC, i) = True
                                                Next
                                            End If

                                        End If

                                    End If
                                Next
                            End If
                        End If

                        System.Windows.Forms.Application.DoEvents()
                    Next
                End If

                ReleaseCOMObject(pFeat)

                pFeat = pFeatCursor.NextFeature
            Loop

        Catch ex As Exception

            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If

        Finally
            ReleaseCOMObject(pFeatCursor)
        End Try
    End Sub

    'excludes cells 'inside' the exclusined polygon window (where the polygons share a common as in the SQ kernel)
    Private Sub CalculatePolygonExclusionWindow(ByVal StartRow As Integer, ByVal EndRow As Integer, ByVal StartCol As Integer, ByVal EndCol As Integer, ByVal PKDEXMin As Double, ByVal PKDEYMax As Double)
        ' Sized for the current point window only, in (column, row) order. ReDim starts every cell
        ' at False before any polygon is marked.
        ReDim InsideExcl(EndCol - StartCol, EndRow - StartRow)

        Dim bHorizontal As Boolean
        Dim C1 As Integer
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint = Nothing

        Dim pGeoColl As ESRI.ArcGIS.Geometry.IGeometryCollection
        Dim pPolyline As ESRI.ArcGIS.Geometry.IPolyline
        Dim pCurve As ESRI.ArcGIS.Geometry.ICurve
        Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon4

        Dim i, U, L, RU, RL As Integer
        Dim pRelOp As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim pSpFilt As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pT As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pPointE As ESRI.ArcGIS.Geometry.IPoint = Nothing
        pPolyline = Nothing

        Try
            pSpFilt = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            pSpFilt.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            pEnv = New ESRI.ArcGIS.Geometry.Envelope
            ' The query envelope is exactly the window: its width is the column count times the
            ' cell width, and its height is the row count times the cell height.
            pEnv.XMin = PKDEXMin
            pEnv.XMax = PKDEXMin + (((EndCol - StartCol) + 1) * RW.CellSizeX)
            pEnv.YMax = PKDEYMax
            pEnv.YMin = PKDEYMax - (((EndRow - StartRow) + 1) * RW.CellSizeY)
            pSpFilt.Geometry = pEnv

            ' Only polygons that intersect the window are read, so distant exclusion polygons cost
            ' nothing per point.
            pFeatCursor = FCIEx.GetFeatureCursor(pSpFilt)
            CurrExclPolyCnt = FCIEx.FeatureCount

            pFeat = pFeatCursor.NextFeature
            Do Until pFeat Is Nothing
                If Not pFeat.Shape Is Nothing AndAlso pFeat.Shape.IsEmpty = False Then

                    ' ShapeCopy leaves the stored feature untouched while the copy is simplified
                    ' for the topological operations below.
                    pPolygon = pFeat.ShapeCopy
                    pPolygon.SimplifyPreserveFromTo()

                    ' U and L are the first and last window rows whose cell centre lies within the
                    ' polygon's vertical span, clamped to the window. Example: a window top of
                    ' 1000, cells of 10, and a polygon spanning y 960 to 1000 give U = 0 and L =
                    ' Int(4.5) - 1 = 3, the rows with centres 995 to 965.
                    U = Int((pEnv.YMax - pPolygon.Envelope.YMax) / RW.CellSizeY + 0.5 - 0.000001)
                    L = Int((pEnv.YMax - pPolygon.Envelope.YMin) / RW.CellSizeY + 0.5) - 1

                    If U < 0 Then U = 0
                    If L > EndRow - StartRow Then L = EndRow - StartRow

                    pT = pPolygon

                    'start in the upper left
                    pPoint = New ESRI.ArcGIS.Geometry.Point
                    pPointE = New ESRI.ArcGIS.Geometry.Point
                    ' The test line runs from the first column's centre to the last column's
                    ' centre, so covered stretches map directly onto cell centres.
                    pPoint.X = pEnv.XMin + 0.5 * RW.CellSizeX
                    pPointE.X = pEnv.XMax - 0.5 * RW.CellSizeX
                    ' With a single column, the line would have zero length. That case tests the
                    ' one centre point for containment instead.
                    If pPoint.X = pPointE.X Then bHorizontal = True

                    For i = U To L
                        If bHorizontal Then
                            pPoint.Y = pEnv.YMax - (i * RW.CellSizeY) - (0.5 * RW.CellSizeY)
                            pRelOp = pPolygon
                            If pRelOp.Contains(pPoint) Then
                                InsideExcl(C1, i) = True
                            End If
                        Else
                            pPoint.Y = pEnv.YMax - (i * RW.CellSizeY) - (0.5 * RW.CellSizeY)
                            pPointE.Y = pPoint.Y

                            pPolyline = New ESRI.ArcGIS.Geometry.Polyline
                            pPolyline.FromPoint = pPoint
                            pPolyline.ToPoint = pPointE

                            ' Intersecting the row line with the polygon returns the covered
                            ' stretches of the row as one-dimensional curves.
                            pGeoColl = pT.Intersect(pPolyline, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry1Dimension)
                            If pGeoColl.GeometryCount > 0 Then
                                For k As Integer = 0 To pGeoColl.GeometryCount - 1
                                    If pGeoColl.Geometry(k).IsEmpty = False Then
                                        pCurve = pGeoColl.Geometry(k)
                                        If pCurve.Length > 0 Then
                                            ' A covered stretch as long as the whole line means
                                            ' every centre in the row lies inside the polygon.
                                            If pCurve.Length = pPolyline.Length Then
                                                'TOTAL inclusion
                                                For C1 = 0 To EndCol - StartCol
                                                    InsideExcl(C1, i) = True
                                                Next
                                            Else
                                                'PARTIAL
                                                RU = Math.Truncate((pCurve.FromPoint.X - pEnv.XMin) / RW.CellSizeX + 0.5 - 0.000001)
                                                RL = Math.Truncate((pCurve.ToPoint.X - pEnv.XMin) / RW.CellSizeX + 0.5 + 0.000001) - 1
                                                For C1 = RU To RL
                                                    InsideExcl(C1, i) = True
                                                Next
                                            End If

                                        End If

                                    End If
                                Next
                            End If
                        End If

                        ' DoEvents lets the interface keep responding during long polygon scans.
                        System.Windows.Forms.Application.DoEvents()
                    Next
                End If

                ' Each feature is released before the next one is fetched. The cursor itself is
                ' released in the Finally block.
                ReleaseCOMObject(pFeat)

                pFeat = pFeatCursor.NextFeature
            Loop

        Catch ex As Exception

            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If

        Finally
            ReleaseCOMObject(pFeatCursor)
        End Try
    End Sub
End Class
End Namespace
