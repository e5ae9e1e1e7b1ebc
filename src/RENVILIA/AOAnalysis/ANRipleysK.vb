#Region "Imports"
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports GardaTia.RENVILIA.GeoProcessing
#End Region

Namespace RENVILIA.AOAnalysis

    Friend Class ANRipleysK
        Inherits BTProgressMonitor

#Region "Module (Global [to the module]) Variables"
        '-----------------------------------------------------------------------------
        '
        ' Data used by the object
        '
        Private FCIPnt As UTFeatureClassInterface
        Private FCIPoly As UTFeatureClassInterface
        Private sOutFolder As String = ""
        Private MinScale As Double = 0.1
        Private MaxScale As Double = 10


        'Scale range
        Private Intvl As Double = 0.1
        Private sFldUID As String = ""
        Private CIIters As Integer = 100

        Private PntCnt As Integer = 0
        Private Steps As Integer

        '       Interval steps/array                        
        Private T As Double()                            '       Pointed to by T(n)

        '       Point coordinate array                        
        Private XY As Double(,)                           '       Pointed to by XY(k,l)

        '       Distance from point to the polygon boundary
        Private BndDist As Double()                         '       Pointed to by BndDist(n)

        '       K-function results array                        
        Private RK As Double()                           '       Pointed to by RK(n)

        '       L'-function results array                        
        Private RL As Double()                           '       Pointed to by RL(n)

        '       Weighting factors if using border correction
        Private Weights As Double(,)                      '       pointed to by Weights(n,n)

        '       Coordinates for generated or read point
        Private pPnt As IPoint = Nothing

        '       An internally used polygon object
        Private pPoly As IPolygon = Nothing

        '       An internally used area object
        Private pArea As IArea

        '       Area of the polygon
        Private PolyArea As Double

        Private bGraph As Boolean = True
#End Region '------------------------------------------------------------------------


#Region "Module (Global [to the module]) Property Procedures (encapsulating Private Data Members)"
        '-----------------------------------------------------------------------------
        Friend WriteOnly Property InputPointFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' Nothing is ignored, leaving any earlier value in place. Calculate rejects a
                ' class that was never set.
                If Not Value Is Nothing Then
                    FCIPnt = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property InputPolyFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCIPoly = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property PolyonUniqueIDField() As String
            Set(ByVal Value As String)
                sFldUID = Value
            End Set
        End Property

        ''' <summary>
        ''' The number of distances is Int((Max - Min) / Interval) + 1, so a partial last step is
        ''' dropped. Example: 0 to 10 by 3 gives 4 distances: 0, 3, 6 and 9.
        ''' </summary>
        Friend Sub SetScale(ByVal MinimumDistance As Double, ByVal MaximumDistance As Double, ByVal Interval As Double)
            MinScale = MinimumDistance
            MaxScale = MaximumDistance
            Intvl = Interval
        End Sub

        Friend Property OutputFolder() As String
            Get
                Return sOutFolder
            End Get
            Set(ByVal Value As String)
                sOutFolder = Value
            End Set
        End Property

        Friend Property ConfidenceIntervalIterations() As Integer
            Get
                Return CIIters
            End Get

            Set(ByVal Value As Integer)
                CIIters = Value
            End Set
        End Property

        Friend Property CreateGraphs() As Boolean
            Get
                Return bGraph
            End Get
            Set(ByVal Value As Boolean)
                bGraph = Value
            End Set
        End Property

#End Region '------------------------------------------------------------------------


#Region "Module (Global to Module) Sub and Function Procedures"
        '-----------------------------------------------------------------------------

        '----------------------------'
        '  EXECUTION SUB            '
        '----------------------------'
        Friend Function Calculate() As Integer
            '
            ' Purpose: To calculate the K function for a given polygon
            '

            '       Feature & cursor for input point feature classes
            Dim pCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
            Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
            Dim pFPoly As ESRI.ArcGIS.Geodatabase.IFeature = Nothing

            '       Loop counters
            Dim i As Integer, j As Integer

            '       SPATIAL FILTER OBJECTS
            Dim pSFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter

            '       Cursor row counter
            Dim pCursorCounter As Integer

            '       A temporary line object
            Dim pLine As ESRI.ArcGIS.Geometry.ICurve = Nothing

            '       A VUDistanceToShape object
            Dim Dtb As VUDistanceToShape

            '       Used for debugging
            Dim Debug As DTLog

            Dim RandomIterations As Double()   'For storing randomized K/L values

            Dim CILwr As Double                 'Lower Confidence Interval
            Dim CIUpr As Double                 'Upper Conficence Interval
            Dim CIPtrLw As Integer

            'Output file objects
            Dim FStrmOutput As System.IO.FileStream
            Dim StrmWriter As System.IO.StreamWriter
            Dim PolyUniqueIDFldIdx As Integer
            Dim Counter As Integer          'Feature counter
            Dim RandomCntr As Integer
            Dim PolyID As String            'Feature ID #
            Dim PolyCount As Integer        'Feature count

            Dim Line As String              'Main Line String to be written out
            Dim LineU As String             'Line for CI Upper values


            Try
                '
                ' Get the index of the unique ID field once
                '
                PolyUniqueIDFldIdx = FCIPoly.FeatureClass.FindField(sFldUID)
                If PolyUniqueIDFldIdx = -1 Then
                    '
                    ' Specified unique ID field was not found
                    '
                    MsgLog.AddMessage("The specified unique ID field could not be found: " + sFldUID, SEMessageType.mtError)
                    Return 0
                End If

                '
                '	Ensure the user has correctly set all the feature classes,
                '	scale and output variables and that the output does not exist.
                '
                If FCIPnt Is Nothing OrElse FCIPnt.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input point feature class has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                End If

                If FCIPoly Is Nothing OrElse FCIPoly.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input poly feature class has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                End If

                ' This check comes before the stream is opened with FileMode.Create, which would
                ' truncate an existing results file.
                If System.IO.File.Exists(sOutFolder & "\RipleysK.csv") Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The specified output folder already contains files this algorithm would produce. Please specify a new, empty output folder.", SEMessageType.mtError)
                    Return 0
                End If

                PolyCount = 0


                '
                '   BEFORE the arrays are set up (have to know values),
                '   Create/initialize the output data file and DTLog
                '
                FStrmOutput = New System.IO.FileStream(sOutFolder & "\RipleysK.csv", System.IO.FileMode.Create)
                StrmWriter = New System.IO.StreamWriter(FStrmOutput)
                Counter = 0
                RandomCntr = 0
                Debug = New DTLog(sOutFolder, "debug.csv", False)
                Line = ""
                LineU = ""
                PolyID = ""

                '
                '   Intialize the scale range variables
                '
                Steps = CInt(Int((MaxScale - MinScale) / Intvl) + 1)

                '
                '   Setup the K and L arrays based on n steps (scale)
                '
                ReDim T(Steps - 1)
                ReDim RK(Steps - 1)
                ReDim RL(Steps - 1)
                ' One row per distance, each holding CIIters random L values. ArrayCI holds the
                ' lower and upper envelope bound for each distance.
                Dim Arr(Steps - 1)() As Double
                Dim ArrayCI(Steps - 1, 1) As Double
                ' Each distance is MinScale + i * Intvl rather than a running sum, so rounding
                ' does not build up across steps.
                For i = 0 To Steps - 1
                    '
                    '   Populate the array with the appropriate values fo T
                    '
                    T(i) = MinScale + (i * Intvl)

                    ReDim Arr(i)(CIIters - 1)
                Next

                '
                '   Make up the lines for writing to the CSV output file
                '
                Line = "DISTANCE," & CStr(T(0))
                For i = 1 To Steps - 1
                    Line = Line & "," & T(i)
                Next i
                ' The DISTANCE row holds the column headings. Every later row has one value per
                ' distance in the same order.
                StrmWriter.WriteLine(Line)

                '
                '   Get a cursor over the input polygon
                '   data set (can be more than one polygon)
                '
                pFCursor = FCIPoly.GetFeatureCursor(Nothing)
                PolyCount = FCIPoly.FeatureCount

                '
                '   Loop through the polygons
                '
                pFPoly = pFCursor.NextFeature
                ' Counter is 1 for the first polygon and also advances past polygons without a
                ' shape, so it shows the position in the cursor.
                Counter = Counter + 1
                Do While Not pFPoly Is Nothing
                    ' Polygons without a shape write no rows but are still counted in the status
                    ' message.
                    If Not pFPoly.Shape Is Nothing Then
                        PolyID = pFPoly.Value(PolyUniqueIDFldIdx)
                        Me.pPoly = CType(pFPoly.Shape, IPolygon)

                        '
                        '   Update the current status
                        '   and inform caller of progress
                        '
                        StatusMessage = "Processing (" & Counter & " of " & PolyCount & ")..."
                        InformProgress(0)

                        '
                        '   Simplify the polyon
                        '
                        pPoly.SimplifyPreserveFromTo()

                        '
                        '   Cast the polygon as an area
                        '
                        pArea = CType(pPoly, IArea)
                        ' Simplifying comes first, so the area, the boundary distances and the
                        ' buffer intersections all use the simplified shape.
                        PolyArea = pArea.Area

                        '
                        '   Loop through the polygon
                        '   -   Find all the points within the polygon
                        '   -   Determine distance to the boundary
                        '   -   Store in arrays
                        '
                        Dtb = New VUDistanceToShape
                        ' Built once per polygon and reused for the observed points and for every
                        ' random run.
                        Dtb.AddPolygon(pPoly, False)

                        '
                        '	Setup a spatial filter on the input polygon
                        '
                        pSFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
                        pSFilter.Geometry = pPoly
                        pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        pSFilter.GeometryField = FCIPoly.FeatureClass.ShapeFieldName

                        pCursor = FCIPnt.FeatureClass.Search(pSFilter, False)
                        PntCnt = FCIPnt.FeatureClass.FeatureCount(pSFilter)

                        ReDim XY(PntCnt - 1, 1)
                        ReDim BndDist(PntCnt - 1)
                        '
                        '   Loop through the points in the polygon and
                        '   determine the distance to the boundary for each point.
                        '
                        pCursorCounter = 0
                        pLine = pPoly
                        '
                        '	Get the x and y coordinates for each point in the cursor
                        '
                        pFeature = pCursor.NextFeature
                        Do While Not pFeature Is Nothing
                            '		Make sure the feature has geometry
                            If Not pFeature.Shape Is Nothing Then
                                '
                                '	   Cast as point object
                                '
                                pPnt = CType(pFeature.Shape, IPoint)
                                XY(pCursorCounter, 0) = pPnt.X
                                XY(pCursorCounter, 1) = pPnt.Y
                                ' Distance to the boundary decides in CalcRipleysK which points
                                ' need a border weight.
                                BndDist(pCursorCounter) = Dtb.QueryClosestDistance(XY(pCursorCounter, 0), XY(pCursorCounter, 1))

                                ' debug.csv gets one line per point for the observed set and for
                                ' every random run, so its size grows with points times CIIters.
                                Debug.WriteLine(XY(pCursorCounter, 0) & "," & XY(pCursorCounter, 1) & "," & BndDist(pCursorCounter))

                                pCursorCounter = pCursorCounter + 1
                            End If

                            ReleaseCOMObject(pFeature)
                            pFeature = pCursor.NextFeature
                        Loop


                        ' FeatureCount can include features without geometry, so the arrays may
                        ' have spare rows. PntCnt is reset to the rows actually filled, and each
                        ' random run generates this same number of points.
                        PntCnt = pCursorCounter

                        '	Clean up the cursor object
                        ReleaseCOMObject(pCursor)

                        '
                        '   Calculate the Ripley's K for the polygon
                        '
                        CalcRipleysK()

                        '
                        '   Make the string for writing out to the csv file
                        '
                        Line = "POLYGON_" + PolyID & "_K" & "," & CStr(RK(0))
                        ' Each polygon adds four rows in this order: _K, _L, _CIL and _CIU, keyed
                        ' by the unique ID field value.
                        For i = 1 To Steps - 1
                            Line = Line & "," & RK(i)
                        Next i
                        StrmWriter.WriteLine(Line)


                        '
                        '   Make a new line string for the L_function and write
                        '
                        Line = "POLYGON_" & PolyID & "_L" & "," & CStr(RL(0))
                        For i = 1 To Steps - 1
                            Line = Line & "," & RL(i)
                        Next i
                        StrmWriter.WriteLine(Line)


                        '-----------------------------------------------------
                        '
                        '   RANDOMIZED CALCULATION
                        '
                        '-----------------------------------------------------
                        '   Do random calculations & get CI's
                        '------------------------------------------------
                        RandomCntr = 0
                        ' The random runs overwrite XY, BndDist, RK and RL. That is why the
                        ' observed K and L rows are written before this loop.
                        For RandomCntr = 0 To CIIters - 1
                            ' Progress runs from 0 to 100 across the random runs, and
                            ' InformProgress rounds it down to steps of 5.
                            Me.InformProgress(Int((((RandomCntr * 100) / CIIters))))
                            '
                            '   Allow cancels
                            '
                            System.Windows.Forms.Application.DoEvents()

                            '
                            ' Create a random set of points equal to the number
                            ' in the polygon
                            '
                            XY = ModVectorTools.RandomPointsInPolygon(PntCnt, pPoly)

                            Debug.WriteLine("RANDOM " & RandomCntr)

                            For i = 0 To PntCnt - 1
                                pPnt.X = XY(i, 0)
                                pPnt.Y = XY(i, 1)
                                BndDist(i) = Dtb.QueryClosestDistance(XY(i, 0), XY(i, 1))
                                Debug.WriteLine(XY(i, 0) & "," & XY(i, 1) & "," & BndDist(i))
                            Next i

                            If Not XY Is Nothing Then
                                '
                                ' Calculate the randomized RK &  RL
                                '
                                CalcRipleysK()

                                '
                                ' Assign the results to the large arrays
                                '
                                For i = 0 To Steps - 1
                                    ' Only L is kept for the envelope, so the CIL and CIU rows
                                    ' bound the L row, not the K row.
                                    Arr(i)(RandomCntr) = RL(i)
                                Next
                            Else
                                '
                                ' the random point algorithm failed
                                '
                                MsgLog.AddMessage("Could not generate random points in the polygon with ID: " & PolyID, SEMessageType.mtError)
                                Return 0
                            End If
                        Next

                        '-----------------------------------------------------
                        '   MAKE THE CI ARRAY
                        '-----------------------------------------------------
                        For i = 0 To Steps - 1
                            ' RandomIterations is the same array as Arr(i), so the sort below
                            ' reorders Arr(i) in place.
                            RandomIterations = Arr(i)

                            '
                            ' SORT values in increasing
                            '
                            System.Array.Sort(RandomIterations)

                            Debug.WriteLine("SORTED CI ARRAY")

                            For j = 0 To CIIters - 1
                                Debug.WriteLine(RandomIterations(j))
                            Next

                            '
                            ' Determine the points along the x axis representing
                            ' 95% confidence for two tails
                            '
                            If CIIters < 40 Then
                                ' Fewer than 40 runs cannot isolate a 2.5% tail, so the minimum
                                ' and maximum serve as the envelope. At least one iteration is
                                ' needed, because with zero this indexes an empty array.
                                CILwr = RandomIterations(0)
                                CIUpr = RandomIterations(CIIters - 1)
                            Else
                                ' The envelope trims 2.5% from each tail, a position CIIters/40
                                ' from either end of the sorted values. Example: 100 iterations
                                ' gives 2.5, so CIPtrLw = 2. The lower bound is halfway between
                                ' sorted values 2 and 3, and the upper halfway between 97 and 96.
                                CIPtrLw = CInt(Int(CIIters / 40))

                                If CIIters Mod 40 = 0 Then
                                    '
                                    ' CI boundary falls on an exact integer in
                                    ' the original array
                                    '
                                    CILwr = RandomIterations(CIPtrLw)
                                    ' Example: 120 iterations gives CIPtrLw = 3, taking sorted
                                    ' values 3 and 116.
                                    CIUpr = RandomIterations(CIIters - CIPtrLw - 1)
                                Else
                                    '
                                    ' Interpolate a value for the CI boundary
                                    '
                                    CILwr = (RandomIterations(CIPtrLw) * (1 - ((CIIters / 40) - CIPtrLw)) _
                                                + RandomIterations((CIPtrLw + 1)) _
                                                * ((CIIters / 40) - CIPtrLw))

                                    CIUpr = (RandomIterations(CIIters - CIPtrLw - 1) * (1 - ((CIIters / 40) - CIPtrLw)) _
                                                + RandomIterations(CIIters - CIPtrLw - 2) _
                                                * ((CIIters / 40) - CIPtrLw))
                                End If
                            End If

                            ArrayCI(i, 0) = CILwr
                            ArrayCI(i, 1) = CIUpr
                        Next

                        Line = "POLYGON_" & PolyID & "_CIL" & "," & CStr(ArrayCI(0, 0))
                        LineU = "POLYGON_" & PolyID & "_CIU" & "," & CStr(ArrayCI(0, 1))

                        For i = 1 To Steps - 1
                            Line = Line & "," & ArrayCI(i, 0)
                            LineU = LineU & "," & ArrayCI(i, 1)
                        Next
                        StrmWriter.WriteLine(Line)
                        StrmWriter.WriteLine(LineU)
                    End If

                    '
                    '   Reset percentage done bar to 0 &
                    '   get next polygons
                    '
                    ReleaseCOMObject(pFPoly)
                    Me.InformProgress(0)
                    pFPoly = pFCursor.NextFeature
                    Counter = Counter + 1

                    ' Lets the form process input, including a cancel, between polygons. Form
                    ' handlers can run again while this method is still active.
                    System.Windows.Forms.Application.DoEvents()
                Loop

                '
                ' Close & Release the debug log file
                '
                Debug.Close()

                '
                ' Close and release the file stream
                ' and StreamWriter object pointers
                '
                StrmWriter.Close()
                FStrmOutput.Close()
                StrmWriter = Nothing
                FStrmOutput = Nothing

                Me.StatusMessage = ""
                ' Returns the polygon feature count, not the number processed. 0 is also returned
                ' on every early exit.
                Return PolyCount
            Catch ex As Exception
                Throw
            Finally
                ' Finally runs on both normal and exceptional exits, so cursors and features are
                ' released even when the error is rethrown.
                ReleaseCOMObject(pFPoly)
                ReleaseCOMObject(pFeature)
                ReleaseCOMObject(pFCursor)
                ReleaseCOMObject(pCursor)
                Me.StatusMessage = ""
                Me.InformProgress(0)
            End Try
        End Function


#End Region '------------------------------------------------------------------------

#Region "Internal Sub and Function Procedures"

        ''' <summary>
        ''' Reads XY, BndDist, PntCnt, T, pPoly and PolyArea from fields and overwrites RK, RL,
        ''' Weights and pPnt, so the current point set must be loaded first. Cost is Steps times n
        ''' squared distance checks. With 100 steps and 200 points that is 4,000,000 per call, and
        ''' it runs CIIters + 1 times per polygon.
        ''' </summary>
        Private Sub CalcRipleysK()
            '
            ' A iterative Ripley's K function calc procedure
            '

            Dim DistanceByCoord As Double
            Dim TotalPointsInRing As Double
            Dim i As Integer, k As Integer, j As Integer
            Dim Buffer As ESRI.ArcGIS.Geometry.IPolygon
            Dim BufferArea As ESRI.ArcGIS.Geometry.IPolygon
            Dim pTopo As ESRI.ArcGIS.Geometry.ITopologicalOperator


            '
            '	Instantiate the point object
            '
            pPnt = New PointClass

            '       Create the border correction weighting array
            ReDim Weights(PntCnt - 1, Steps - 1)

            '
            ' Find the areas of each buffer if using border correction
            ' and the ind polygon, then calculate the difference
            '
            For i = 0 To Me.Steps - 1
                For k = 0 To PntCnt - 1
                    ' A point at least T(i) from the boundary has its whole circle inside the
                    ' polygon. It keeps weight 1 and skips the buffer and intersection work.
                    If T(i) <= BndDist(k) Then
                        Weights(k, i) = 1
                        Continue For
                    End If

                    pPnt.X = XY(k, 0)
                    pPnt.Y = XY(k, 1)

                    pTopo = CType(pPnt, ESRI.ArcGIS.Geometry.ITopologicalOperator)
                    ' Buffer of radius T(i) around the point, clipped below to the part lying
                    ' inside the polygon.
                    Buffer = CType(pTopo.Buffer(T(i)), ESRI.ArcGIS.Geometry.IPolygon)

                    '
                    '	Get the intersection
                    '
                    pTopo = CType(Buffer, ITopologicalOperator)
                    BufferArea = CType(pTopo.Intersect(pPoly, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry2Dimension), ESRI.ArcGIS.Geometry.IPolygon)

                    pArea = CType(BufferArea, ESRI.ArcGIS.Geometry.IArea)
                    Weights(k, i) = CType(Buffer, ESRI.ArcGIS.Geometry.IArea).Area / pArea.Area
                Next
                System.Windows.Forms.Application.DoEvents()
            Next

            '
            '       Calculate Ripley's K
            '
            For i = 0 To Steps - 1
                TotalPointsInRing = 0
                For j = 0 To PntCnt - 1
                    For k = 0 To PntCnt - 1
                        If j = k Then
                            Continue For
                        End If

                        DistanceByCoord = ModVectorTools.DistanceBetweenCoords(XY(j, 0), XY(j, 1), XY(k, 0), XY(k, 1))

                        If DistanceByCoord <= T(i) Then
                            ' The weight comes from the centre point j, so the two directions of
                            ' one pair can carry different weights.
                            TotalPointsInRing = TotalPointsInRing + Weights(j, i)
                        End If
                    Next
                Next

                ' The pair sum counts each pair from both ends, and it is scaled by polygon area
                ' over n squared. One point gives K = 0 and L = T. No points gives 0/0, which is
                ' NaN.
                RK(i) = TotalPointsInRing * PolyArea / Math.Pow(PntCnt, 2)
                ' L is T minus the square root of K over pi, so a random pattern gives L near zero
                ' and clustering gives negative L. Example: at T = 2, K = 4π gives L = 0 and K =
                ' 16π gives L = -2.
                RL(i) = T(i) - (((RK(i) / Math.PI) ^ 0.5))
            Next
        End Sub

#End Region '------------------------------------------------------------------------

    End Class

End Namespace
