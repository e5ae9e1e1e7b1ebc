' Builds random walks as two-dimensional Double arrays in which row 0 is the start and each later
' row is one step, with columns X, Y, turn angle, step length and heading. Each step adds a turn
' drawn from TADistrib to the previous heading, draws a length from SLDistrib and projects a new
' point with GetPointFromBearing or GetPointFromRadians, using AddDegrees or AddRadians to keep
' the heading in range. The boundary variants redraw a step whose end point falls outside the
' polygon, up to G_MAX_ATTEMPTS times in a row. The GenerateSSF variants instead draw NSamples
' valid candidate steps, weight each by raster values along its segment and pick one at random in
' proportion to its weight. All walks share G_MASTER_RANDOM for the initial heading and the
' selection draw, and the looping variants stop when G_CANCEL_ALL_PROCESSING is set.
Namespace RENVILIA.AOAnalysis

Friend Module MMFunctions

    'This function computes a new step...
    Friend Function GetPointFromBearing(ByVal StartX As Double, ByVal StartY As Double, ByVal Bearing As Double, ByVal Distance As Double) As ESRI.ArcGIS.Geometry.IPoint
        Dim tmppt As ESRI.ArcGIS.Geometry.IPoint
        Dim sinbearing, cosbearing As Double
        ' Wraps the bearing by whole turns into range, so 450 becomes 90 and -30 becomes 330. A
        ' bearing of exactly 360 or exactly 0 is left as it is.
        If Bearing > 360 Then
            Do Until Bearing < 360
                Bearing = Bearing - 360
            Loop
        ElseIf Bearing < 0 Then
            Do Until Bearing > 0
                Bearing = Bearing + 360
            Loop
        End If
        ' A new point object is created on each call, so callers can keep the result without it
        ' being overwritten by a later call.
        tmppt = New ESRI.ArcGIS.Geometry.Point
        sinbearing = System.Math.Sin(Bearing * System.Math.PI / 180)
        cosbearing = System.Math.Cos(Bearing * System.Math.PI / 180)
        ' Bearings are compass style, clockwise from north: sine drives X and cosine drives Y. For
        ' example, start (0,0), bearing 90 and distance 10 give about (10, 0), and bearing 0 gives
        ' (0, 10).
        tmppt.X = StartX + sinbearing * Distance
        tmppt.Y = StartY + cosbearing * Distance
        GetPointFromBearing = tmppt
        tmppt = Nothing
    End Function

    ''' <summary>
    ''' Uses the same north-based, clockwise convention as GetPointFromBearing but takes radians and
    ''' does no wrapping, so Rads = π/2 points along +X.
    ''' </summary>
    Friend Function GetPointFromRadians(ByVal StartX As Double, ByVal StartY As Double, ByVal Rads As Double, ByVal Distance As Double) As ESRI.ArcGIS.Geometry.IPoint
        Dim tmppt As ESRI.ArcGIS.Geometry.IPoint
        Dim sinbearing, cosbearing As Double
        tmppt = New ESRI.ArcGIS.Geometry.Point

        sinbearing = System.Math.Sin(Rads)
        cosbearing = System.Math.Cos(Rads)

        tmppt.X = StartX + sinbearing * Distance
        tmppt.Y = StartY + cosbearing * Distance
        GetPointFromRadians = tmppt
        tmppt = Nothing
    End Function

    Friend Function GenerateSimpleCRW(ByVal StartX As Double, ByVal StartY As Double, ByRef SLDistrib As GardaTia.RENVILIA.Math.RandomNumberGenerator, ByRef TADistrib As GardaTia.RENVILIA.Math.RandomNumberGenerator, ByVal Steps As Integer, Optional ByVal TAIsRadians As Boolean = False) As Double(,)
        ' Rows run from 0 to Steps, which makes Steps+1 rows in all. Columns: 0 = X, 1 = Y, 2 =
        ' turn angle, 3 = step length, 4 = absolute heading after the turn. Row i holds the turn,
        ' length and heading that produced point i.
        Dim RandomCRW(Steps, 4) As Double
        Dim currentstep As Integer
        Dim newpt As ESRI.ArcGIS.Geometry.IPoint
        RandomCRW(0, 0) = StartX
        RandomCRW(0, 1) = StartY
        ' -999 marks the start row as having no turn, since no earlier step exists.
        RandomCRW(0, 2) = -999
        RandomCRW(0, 3) = SLDistrib.NextValue()

        If TAIsRadians = True Then
            ' The first heading is uniform over the full circle and comes from the shared
            ' generator. Its units must match TAIsRadians, because later turns are added to it
            ' directly.
            RandomCRW(0, 4) = 2 * System.Math.PI * G_MASTER_RANDOM.NextDouble
        Else
            RandomCRW(0, 4) = 360 * G_MASTER_RANDOM.NextDouble
        End If

        Try
            If TAIsRadians = True Then
                For currentstep = 1 To Steps
                    RandomCRW(currentstep, 2) = TADistrib.NextValue
                    RandomCRW(currentstep, 3) = SLDistrib.NextValue
                    ' Headings build up: each turn is relative to the previous heading, so
                    ' direction tends to persist. For example, a previous heading of 350 and a
                    ' turn of 20 give AddDegrees = 10.
                    RandomCRW(currentstep, 4) = AddRadians(RandomCRW(currentstep - 1, 4), RandomCRW(currentstep, 2))
                    ' The step starts from the previous row's position, not from the start point,
                    ' so the rows form a connected path.
                    newpt = GetPointFromRadians(RandomCRW(currentstep - 1, 0), RandomCRW(currentstep - 1, 1), RandomCRW(currentstep, 4), RandomCRW(currentstep, 3))
                    RandomCRW(currentstep, 0) = newpt.X
                    RandomCRW(currentstep, 1) = newpt.Y
                Next currentstep
            Else
                For currentstep = 1 To Steps
                    RandomCRW(currentstep, 2) = TADistrib.NextValue
                    RandomCRW(currentstep, 3) = SLDistrib.NextValue
                    RandomCRW(currentstep, 4) = AddDegrees(RandomCRW(currentstep - 1, 4), RandomCRW(currentstep, 2))
                    newpt = GetPointFromBearing(RandomCRW(currentstep - 1, 0), RandomCRW(currentstep - 1, 1), RandomCRW(currentstep, 4), RandomCRW(currentstep, 3))
                    RandomCRW(currentstep, 0) = newpt.X
                    RandomCRW(currentstep, 1) = newpt.Y
                Next currentstep
            End If
            ' The final row's turn, length and heading are overwritten with the -999 marker, so
            ' callers see that row only as the end point of the walk.
            RandomCRW(Steps, 2) = -999
            RandomCRW(Steps, 3) = -999
            RandomCRW(Steps, 4) = -999
            GenerateSimpleCRW = RandomCRW
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works like GenerateSimpleCRW but keeps every point inside Boundary. It returns Nothing if
    ''' the start point is outside, if any step exceeds G_MAX_ATTEMPTS rejected draws, or if
    ''' processing is cancelled, so callers must check for Nothing.
    ''' </summary>
    Friend Function GenerateSimpleCRWWithAbsoluteBoundary(ByVal StartX As Double, ByVal StartY As Double, ByRef SLDistrib As GardaTia.RENVILIA.Math.RandomNumberGenerator, ByRef TADistrib As GardaTia.RENVILIA.Math.RandomNumberGenerator, ByVal Steps As Integer, ByVal Boundary As ESRI.ArcGIS.Geometry.IPolygon, Optional ByVal TAIsRadians As Boolean = False) As Double(,)
        Dim RandomCRW(Steps, 4) As Double
        Dim currentstep As Integer
        Dim RelOp As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim numattempts As Integer
        Dim startpt, newpt As ESRI.ArcGIS.Geometry.IPoint
        RandomCRW(0, 0) = StartX
        RandomCRW(0, 1) = StartY
        RandomCRW(0, 2) = -999
        RandomCRW(0, 3) = SLDistrib.NextValue()

        If TAIsRadians = True Then
            RandomCRW(0, 4) = 2 * System.Math.PI * G_MASTER_RANDOM.NextDouble
        Else
            RandomCRW(0, 4) = 360 * G_MASTER_RANDOM.NextDouble
        End If

        Try
            ' Simplifies the polygon in place before the containment tests, because ArcObjects
            ' relational operators expect simple geometry. The caller's polygon object itself is
            ' modified.
            Boundary.SimplifyPreserveFromTo()
            ' RelOp is the same polygon seen through its relational interface, so it is used for
            ' all the Contains tests below.
            RelOp = Boundary
            numattempts = 0

            startpt = New ESRI.ArcGIS.Geometry.Point
            startpt.PutCoords(StartX, StartY)
            ' A walk that starts outside the boundary is rejected at once, before any random
            ' numbers are used for steps.
            If RelOp.Contains(startpt) = False Then
                Return Nothing
            End If
            If TAIsRadians = True Then
                For currentstep = 1 To Steps
                    ' Rejection sampling draws a new turn and length until the end point lies
                    ' inside Boundary. Each retry starts again from the same previous point and
                    ' heading.
                    Do
                        RandomCRW(currentstep, 2) = TADistrib.NextValue
                        RandomCRW(currentstep, 3) = SLDistrib.NextValue
                        RandomCRW(currentstep, 4) = AddRadians(RandomCRW(currentstep - 1, 4), RandomCRW(currentstep, 2))
                        newpt = GetPointFromRadians(RandomCRW(currentstep - 1, 0), RandomCRW(currentstep - 1, 1), RandomCRW(currentstep, 4), RandomCRW(currentstep, 3))
                        If RelOp.Contains(newpt) = True Then Exit Do
                        ' numattempts counts consecutive misses for the current step only. If
                        ' G_MAX_ATTEMPTS were 3, the fourth miss in a row would end the whole walk
                        ' with Nothing.
                        numattempts = numattempts + 1
                        If numattempts > G_MAX_ATTEMPTS Then
                            Return Nothing
                        End If
                    Loop
                    ' Resets the counter so that every step gets its own full allowance of
                    ' attempts.
                    numattempts = 0
                    RandomCRW(currentstep, 0) = newpt.X
                    RandomCRW(currentstep, 1) = newpt.Y
                    ' The flag is checked once per accepted step. Cancelling discards the partial
                    ' walk rather than returning it.
                    If G_CANCEL_ALL_PROCESSING = True Then
                        Return Nothing
                    End If
                    ' Lets the Windows Forms message loop run between steps, so the UI stays
                    ' responsive and the cancel flag can change during a long walk.
                    System.Windows.Forms.Application.DoEvents()
                Next currentstep
            Else
                For currentstep = 1 To Steps
                    Do
                        RandomCRW(currentstep, 2) = TADistrib.NextValue
                        RandomCRW(currentstep, 3) = SLDistrib.NextValue
                        RandomCRW(currentstep, 4) = AddDegrees(RandomCRW(currentstep - 1, 4), RandomCRW(currentstep, 2))
                        newpt = GetPointFromBearing(RandomCRW(currentstep - 1, 0), RandomCRW(currentstep - 1, 1), RandomCRW(currentstep, 4), RandomCRW(currentstep, 3))
                        If RelOp.Contains(newpt) = True Then Exit Do
                        numattempts = numattempts + 1
                        If numattempts > G_MAX_ATTEMPTS Then
                            Return Nothing
                        End If
                    Loop
                    numattempts = 0
                    RandomCRW(currentstep, 0) = newpt.X
                    RandomCRW(currentstep, 1) = newpt.Y
                    If G_CANCEL_ALL_PROCESSING = True Then
                        Return Nothing
                    End If
                    System.Windows.Forms.Application.DoEvents()
                Next currentstep
            End If
            ' Marks the final row the same way GenerateSimpleCRW does.
            RandomCRW(Steps, 2) = -999
            RandomCRW(Steps, 3) = -999
            RandomCRW(Steps, 4) = -999
            RelOp = Nothing
            Return RandomCRW
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a turn to a heading and wraps the sum by whole turns. For example, 350 + 20 = 370
    ''' becomes 10, and 10 + (-30) = -20 becomes 340. A sum of exactly 360 or exactly 0 is returned
    ''' unchanged.
    ''' </summary>
    Friend Function AddDegrees(ByVal Value1 As Double, ByVal Value2 As Double) As Double
        Dim tempbearing As Double
        tempbearing = Value1 + Value2
        If tempbearing > 360 Then
            Do Until tempbearing < 360
                tempbearing = tempbearing - 360
            Loop
        End If
        If tempbearing < 0 Then
            Do Until tempbearing > 0
                tempbearing = tempbearing + 360
            Loop
        End If
        AddDegrees = tempbearing
    End Function

    ''' <summary>
    ''' Does the same as AddDegrees with a full circle of 2π. For example, 6.0 + 0.5 = 6.5 becomes
    ''' about 0.217, and 0.2 - 0.5 becomes about 5.983.
    ''' </summary>
    Friend Function AddRadians(ByVal Value1 As Double, ByVal Value2 As Double) As Double
        Dim tempbearing As Double
        Dim rad360 As Double = (2 * System.Math.PI)
        tempbearing = Value1 + Value2
        If tempbearing > rad360 Then
            Do Until tempbearing < rad360
                tempbearing = tempbearing - rad360
            Loop
        End If
        If tempbearing < 0 Then
            Do Until tempbearing > 0
                tempbearing = tempbearing + rad360
            Loop
        End If
        AddRadians = tempbearing
    End Function

    ''' <summary>
    ''' At each step it draws NSamples candidate steps that lie inside Boundary. Each candidate gets
    ''' a linear predictor: Intercept plus Coeff(k) times the Statistic(k) summary of raster k along
    ''' the candidate segment. That predictor becomes a weight through exp or the logistic function,
    ''' and one candidate is chosen in proportion to its weight. CovariateRR, Statistic and Coeff
    ''' are parallel arrays and need at least Coeff's upper bound + 1 entries each. NSamples must be
    ''' at least 1.
    ''' </summary>
    Friend Function GenerateSSF1WithAbsoluteBoundary(ByVal StartX As Double, ByVal StartY As Double, ByVal NSamples As Integer, ByRef SLDistrib As GardaTia.RENVILIA.Math.RandomNumberGenerator, ByRef TADistrib As GardaTia.RENVILIA.Math.RandomNumberGenerator, ByRef CovariateRR() As RTRasterReader, ByRef Statistic() As String, ByRef Coeff() As Double, ByVal Intercept As Double, ByVal Steps As Integer, ByVal Boundary As ESRI.ArcGIS.Geometry.IPolygon, ByRef MsgLog As UTMessageLog, Optional ByVal TAIsRadians As Boolean = False, Optional ByVal bUnscaled As Boolean = False) As Double(,)
        Dim RandomCRW(Steps, 4) As Double
        Dim indices As Double(,)
        Dim currentstep As Integer, currentsample As Integer
        Dim VarIndex As Integer
        Dim cellindex As Integer
        Dim RelOp As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim numattempts As Integer
        Dim startpt, newpt As ESRI.ArcGIS.Geometry.IPoint
        ' Columns of sampleset: 0 = X, 1 = Y, 2 = turn, 3 = length, 4 = heading, 5 = weight (later
        ' normalized probability).
        Dim sampleset(NSamples - 1, 5) As Double
        Dim temppt1 As ESRI.ArcGIS.Geometry.IPoint
        Dim temppt2 As ESRI.ArcGIS.Geometry.IPoint
        Dim linkvalue As Double
        Dim Sum, Min, Max, Mean, CumulProb, Rand As Double
        Dim tempvalarray() As Double
        Dim medindex As Integer
        RandomCRW(0, 0) = StartX
        RandomCRW(0, 1) = StartY
        RandomCRW(0, 2) = -999
        RandomCRW(0, 3) = SLDistrib.NextValue()

        If TAIsRadians = True Then
            RandomCRW(0, 4) = 2 * System.Math.PI * G_MASTER_RANDOM.NextDouble
        Else
            RandomCRW(0, 4) = 360 * G_MASTER_RANDOM.NextDouble
        End If
        Try
            Boundary.SimplifyPreserveFromTo()
            RelOp = Boundary
            numattempts = 0

            startpt = New ESRI.ArcGIS.Geometry.Point
            startpt.PutCoords(StartX, StartY)
            If RelOp.Contains(startpt) = False Then
                Return Nothing
            End If
            For currentstep = 1 To Steps
                ' A fresh array for each step stops weights and coordinates from the previous step
                ' carrying over into this one.
                sampleset = New Double(NSamples - 1, 5) {}
                currentsample = 0
' GoTo target: each pass adds one candidate, and all candidates start from the same previous
' accepted point and heading. They are therefore independent alternatives for this step, not a
' chain.
GetNewSample:
                Do
                    sampleset(currentsample, 2) = TADistrib.NextValue
                    sampleset(currentsample, 3) = SLDistrib.NextValue
                    If TAIsRadians = True Then
                        sampleset(currentsample, 4) = AddRadians(RandomCRW(currentstep - 1, 4), sampleset(currentsample, 2))
                        newpt = GetPointFromRadians(RandomCRW(currentstep - 1, 0), RandomCRW(currentstep - 1, 1), sampleset(currentsample, 4), sampleset(currentsample, 3))
                    Else
                        sampleset(currentsample, 4) = AddDegrees(RandomCRW(currentstep - 1, 4), sampleset(currentsample, 2))
                        newpt = GetPointFromBearing(RandomCRW(currentstep - 1, 0), RandomCRW(currentstep - 1, 1), sampleset(currentsample, 4), sampleset(currentsample, 3))
                    End If

                    If RelOp.Contains(newpt) = True Then Exit Do
                    ' The counter is reset after each accepted candidate, so G_MAX_ATTEMPTS limits
                    ' the consecutive misses for a single candidate. Going over it logs an error
                    ' and ends the walk.
                    numattempts = numattempts + 1
                    If numattempts > G_MAX_ATTEMPTS Then
                        MsgLog.AddMessage("The maximum number of attempts (" & G_MAX_ATTEMPTS & ") allowed to generate a new step was exceeded. It is likely that the parameter distributions specified are too stringent.", SEMessageType.mtError)
                        Return Nothing
                    End If
                Loop
                numattempts = 0

                'Made it here, found a valid end-point
                sampleset(currentsample, 0) = newpt.X
                sampleset(currentsample, 1) = newpt.Y
                currentsample = currentsample + 1
                If currentsample <> NSamples Then
                    GoTo GetNewSample
                End If
                ' temppt1 is fixed at the previous accepted point. temppt2 is reused and moved to
                ' each candidate's end point, so each segment runs from the current position to
                ' one candidate.
                temppt1 = New ESRI.ArcGIS.Geometry.Point
                temppt2 = New ESRI.ArcGIS.Geometry.Point
                temppt1.PutCoords(RandomCRW(currentstep - 1, 0), RandomCRW(currentstep - 1, 1))
                For currentsample = 0 To NSamples - 1
                    temppt2.PutCoords(sampleset(currentsample, 0), sampleset(currentsample, 1))
                    ' Builds the linear predictor as the intercept plus the coefficient-weighted
                    ' statistic of each covariate.
                    linkvalue = Intercept
                    For VarIndex = 0 To Coeff.GetUpperBound(0)
                        ' In the rows returned here, column 1 is read as the cell value. MEAN also
                        ' weights each value by column 0 and divides by the segment length, so
                        ' column 0 acts as the length of segment inside that cell.
                        indices = CovariateRR(VarIndex).IntersectLineRaster(temppt1, temppt2, 0)
                        If indices Is Nothing = False Then
                            Select Case Statistic(VarIndex)
                                Case "MIN"
                                    Min = indices(0, 1)
                                    For cellindex = 1 To indices.GetUpperBound(0)
                                        If indices(cellindex, 1) < Min Then Min = indices(cellindex, 1)
                                    Next cellindex
                                    linkvalue = linkvalue + Min * Coeff(VarIndex)
                                Case "MAX"
                                    Max = indices(0, 1)
                                    For cellindex = 1 To indices.GetUpperBound(0)
                                        If indices(cellindex, 1) > Max Then Max = indices(cellindex, 1)
                                    Next cellindex
                                    linkvalue = linkvalue + Max * Coeff(VarIndex)
                                Case "MEAN"
                                    Mean = 0
                                    ' Length-weighted mean. For example, two cells crossed for 3
                                    ' and 7 units with values 10 and 20, on a segment of length
                                    ' 10, give (30 + 140) / 10 = 17.
                                    For cellindex = 0 To indices.GetUpperBound(0)
                                        Mean = Mean + indices(cellindex, 0) * indices(cellindex, 1)
                                    Next cellindex
                                    Mean = Mean / DistanceBetweenCoords(temppt1.X, temppt1.Y, temppt2.X, temppt2.Y)
                                    linkvalue = linkvalue + Mean * Coeff(VarIndex)
                                Case "START"
                                    linkvalue = linkvalue + indices(0, 1) * Coeff(VarIndex)
                                Case "END"
                                    linkvalue = linkvalue + indices(indices.GetUpperBound(0), 1) * Coeff(VarIndex)
                                ' Median of the cell values. Four sorted values 1, 2, 5, 9 have
                                ' upper bound 3, so medindex = Int(1.5) = 1 and the odd bound
                                ' averages (2 + 5) / 2 = 3.5. Three values 1, 4, 6 have upper
                                ' bound 2, so the middle value 4 is used.
                                Case "MED"
                                    If indices.GetUpperBound(0) = 0 Then
                                        linkvalue = linkvalue + indices(0, 1) * Coeff(VarIndex)
                                    Else
                                        ReDim tempvalarray(0 To indices.GetUpperBound(0))
                                        For cellindex = 0 To indices.GetUpperBound(0)
                                            tempvalarray(cellindex) = indices(cellindex, 1)
                                        Next cellindex
                                        Array.Sort(tempvalarray)
                                        medindex = CInt(Int(tempvalarray.GetUpperBound(0) / 2))
                                        If tempvalarray.GetUpperBound(0) Mod 2 = 0 Then
                                            linkvalue = linkvalue + tempvalarray(medindex) * Coeff(VarIndex)
                                        Else
                                            linkvalue = linkvalue + (tempvalarray(medindex) + tempvalarray(medindex + 1)) / 2 * Coeff(VarIndex)
                                        End If
                                    End If
                                Case "SUM"
                                    Sum = indices(0, 1)
                                    For cellindex = 1 To indices.GetUpperBound(0)
                                        Sum = Sum + indices(cellindex, 1)
                                    Next cellindex
                                    linkvalue = linkvalue + Sum * Coeff(VarIndex)
                            End Select
                        Else
                            ' If any covariate's raster gives no intersection, the predictor is
                            ' reset to 0 and the remaining covariates are skipped. The candidate
                            ' then gets weight exp(0) = 1, or 0.5 when scaled.
                            linkvalue = 0
                            Exit For
                        End If
                    Next VarIndex
                    ' Unscaled weights are exp(link). Otherwise the logistic value is used, which
                    ' lies between 0 and 1. For example, link 0 gives 1 or 0.5, and link 2 gives
                    ' about 7.389 or 0.881.
                    If bUnscaled = True Then
                        sampleset(currentsample, 5) = System.Math.Exp(linkvalue)
                    Else
                        sampleset(currentsample, 5) = System.Math.Exp(linkvalue) / (1 + System.Math.Exp(linkvalue))
                    End If
                Next currentsample
                ' Weights are totalled and normalized so that they sum to 1, which is what the
                ' cumulative selection below needs.
                Sum = 0
                For currentsample = 0 To NSamples - 1
                    Sum = Sum + sampleset(currentsample, 5)
                Next currentsample
                If Sum <= 0 Then
                    MsgLog.AddMessage("The likelihoods for all of the sampled steps was 0, which may be caused by incorrect model specification.", SEMessageType.mtError)
                    Return Nothing
                End If
                For currentsample = 0 To NSamples - 1
                    sampleset(currentsample, 5) = sampleset(currentsample, 5) / Sum
                Next currentsample
                ' Roulette selection picks the first candidate whose running total reaches Rand.
                ' For example, probabilities 0.2, 0.5 and 0.3 with Rand = 0.6 give running totals
                ' 0.2, then 0.7, so candidate 1 is chosen.
                Rand = G_MASTER_RANDOM.NextDouble()
                CumulProb = 0
                For currentsample = 0 To NSamples - 1
                    CumulProb = CumulProb + sampleset(currentsample, 5)
                    If CumulProb >= Rand Then Exit For
                Next currentsample
                ' If rounding leaves the final total just below Rand, the loop runs out and
                ' currentsample equals NSamples. That case is reported instead of indexing past
                ' the array.
                If currentsample = NSamples Then
                    MsgLog.AddMessage("A problem was encountered sampling from the set of potential steps. Please check that the model is specified correctly.", SEMessageType.mtError)
                    Return Nothing
                End If

                ' The chosen candidate's whole row becomes the next step, and its heading is the
                ' base that the next step's turns are added to.
                RandomCRW(currentstep, 0) = sampleset(currentsample, 0)
                RandomCRW(currentstep, 1) = sampleset(currentsample, 1)
                RandomCRW(currentstep, 2) = sampleset(currentsample, 2)
                RandomCRW(currentstep, 3) = sampleset(currentsample, 3)
                RandomCRW(currentstep, 4) = sampleset(currentsample, 4)

                If G_CANCEL_ALL_PROCESSING = True Then Return Nothing
                System.Windows.Forms.Application.DoEvents()
            Next currentstep
            RandomCRW(Steps, 2) = -999
            RandomCRW(Steps, 3) = -999
            RandomCRW(Steps, 4) = -999
            RelOp = Nothing
            Return RandomCRW
        Catch ex As Exception
            ' Shows the error to the user and then rethrows, so the caller still sees the
            ' exception.
            ShowErrorMessage(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the same candidate sampling as GenerateSSF1WithAbsoluteBoundary but with one raster and
    ''' one statistic. The raw statistic itself is each candidate's weight, with no intercept,
    ''' coefficients or exp/logistic transform.
    ''' </summary>
    Friend Function GenerateSSF2WithAbsoluteBoundary(ByVal StartX As Double, ByVal StartY As Double, ByVal NSamples As Integer, ByRef SLDistrib As GardaTia.RENVILIA.Math.RandomNumberGenerator, ByRef TADistrib As GardaTia.RENVILIA.Math.RandomNumberGenerator, ByRef RRRSPF As RTRasterReader, ByRef Statistic As String, ByVal Steps As Integer, ByVal Boundary As ESRI.ArcGIS.Geometry.IPolygon, ByRef MsgLog As UTMessageLog, Optional ByVal TAIsRadians As Boolean = False) As Double(,)
        Dim RandomCRW(Steps, 4) As Double
        Dim indices As Double(,)
        Dim currentstep As Integer, currentsample As Integer
        Dim cellindex As Integer
        Dim RelOp As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim numattempts As Integer
        Dim startpt, newpt As ESRI.ArcGIS.Geometry.IPoint
        Dim sampleset(NSamples - 1, 5) As Double
        Dim temppt1 As ESRI.ArcGIS.Geometry.IPoint
        Dim temppt2 As ESRI.ArcGIS.Geometry.IPoint
        Dim linkvalue As Double
        Dim Sum, Min, Max, Mean, CumulProb, Rand As Double
        Dim tempvalarray() As Double
        Dim medindex As Integer
        RandomCRW(0, 0) = StartX
        RandomCRW(0, 1) = StartY
        RandomCRW(0, 2) = -999
        RandomCRW(0, 3) = SLDistrib.NextValue()

        If TAIsRadians = True Then
            RandomCRW(0, 4) = 2 * System.Math.PI * G_MASTER_RANDOM.NextDouble
        Else
            RandomCRW(0, 4) = 360 * G_MASTER_RANDOM.NextDouble
        End If
        Try
            Boundary.SimplifyPreserveFromTo()
            RelOp = Boundary
            numattempts = 0

            startpt = New ESRI.ArcGIS.Geometry.Point
            startpt.PutCoords(StartX, StartY)
            If RelOp.Contains(startpt) = False Then
                Return Nothing
            End If
            For currentstep = 1 To Steps
                ' A fresh array for each step also means a candidate skipped below keeps a weight
                ' of 0.
                sampleset = New Double(NSamples - 1, 5) {}
                currentsample = 0
GetNewSample:
                Do
                    sampleset(currentsample, 2) = TADistrib.NextValue
                    sampleset(currentsample, 3) = SLDistrib.NextValue
                    If TAIsRadians = True Then
                        sampleset(currentsample, 4) = AddRadians(RandomCRW(currentstep - 1, 4), sampleset(currentsample, 2))
                        newpt = GetPointFromRadians(RandomCRW(currentstep - 1, 0), RandomCRW(currentstep - 1, 1), sampleset(currentsample, 4), sampleset(currentsample, 3))
                    Else
                        sampleset(currentsample, 4) = AddDegrees(RandomCRW(currentstep - 1, 4), sampleset(currentsample, 2))
                        newpt = GetPointFromBearing(RandomCRW(currentstep - 1, 0), RandomCRW(currentstep - 1, 1), sampleset(currentsample, 4), sampleset(currentsample, 3))
                    End If

                    If RelOp.Contains(newpt) = True Then Exit Do
                    numattempts = numattempts + 1
                    If numattempts > G_MAX_ATTEMPTS Then
                        MsgLog.AddMessage("The maximum number of attempts (" & G_MAX_ATTEMPTS & ") allowed to generate a new step was exceeded. It is likely that the parameter distributions specified are too stringent.", SEMessageType.mtError)
                        Return Nothing
                    End If
                Loop
                numattempts = 0

                'Made it here, found a valid end-point
                sampleset(currentsample, 0) = newpt.X
                sampleset(currentsample, 1) = newpt.Y
                currentsample = currentsample + 1
                If currentsample <> NSamples Then
                    GoTo GetNewSample
                End If
                temppt1 = New ESRI.ArcGIS.Geometry.Point
                temppt2 = New ESRI.ArcGIS.Geometry.Point
                temppt1.PutCoords(RandomCRW(currentstep - 1, 0), RandomCRW(currentstep - 1, 1))
                For currentsample = 0 To NSamples - 1
                    temppt2.PutCoords(sampleset(currentsample, 0), sampleset(currentsample, 1))
                    ' With no coefficients, the chosen statistic alone becomes the candidate's
                    ' weight.
                    linkvalue = 0
                    indices = RRRSPF.IntersectLineRaster(temppt1, temppt2, 0)
                    If indices Is Nothing = False Then
                        Select Case Statistic
                            Case "MIN"
                                Min = indices(0, 1)
                                For cellindex = 1 To indices.GetUpperBound(0)
                                    If indices(cellindex, 1) < Min Then Min = indices(cellindex, 1)
                                Next cellindex
                                linkvalue = Min
                            Case "MAX"
                                Max = indices(0, 1)
                                For cellindex = 1 To indices.GetUpperBound(0)
                                    If indices(cellindex, 1) > Max Then Max = indices(cellindex, 1)
                                Next cellindex
                                linkvalue = Max
                            Case "MEAN"
                                Mean = 0
                                For cellindex = 0 To indices.GetUpperBound(0)
                                    Mean = Mean + indices(cellindex, 0) * indices(cellindex, 1)
                                Next cellindex
                                ' Same length-weighted mean as in the SSF1 variant: the sum of
                                ' column 0 × column 1 divided by the segment length.
                                Mean = Mean / DistanceBetweenCoords(temppt1.X, temppt1.Y, temppt2.X, temppt2.Y)
                                linkvalue = Mean
                            Case "START"
                                linkvalue = indices(0, 1)
                            Case "END"
                                linkvalue = indices(indices.GetUpperBound(0), 1)
                            Case "MED"
                                If indices.GetUpperBound(0) = 0 Then
                                    linkvalue = indices(0, 1)
                                Else
                                    ReDim tempvalarray(0 To indices.GetUpperBound(0))
                                    For cellindex = 0 To indices.GetUpperBound(0)
                                        tempvalarray(cellindex) = indices(cellindex, 1)
                                    Next cellindex
                                    Array.Sort(tempvalarray)
                                    ' Same median rule as the SSF1 variant: an even upper bound
                                    ' takes the middle element, and an odd one averages the two
                                    ' middle elements.
                                    medindex = CInt(Int(tempvalarray.GetUpperBound(0) / 2))
                                    If tempvalarray.GetUpperBound(0) Mod 2 = 0 Then
                                        linkvalue = tempvalarray(medindex)
                                    Else
                                        linkvalue = (tempvalarray(medindex) + tempvalarray(medindex + 1)) / 2
                                    End If
                                End If
                            Case "SUM"
                                Sum = indices(0, 1)
                                For cellindex = 1 To indices.GetUpperBound(0)
                                    Sum = Sum + indices(cellindex, 1)
                                Next cellindex
                                linkvalue = Sum
                        End Select
                    Else
                        linkvalue = 0
                        ' A candidate whose segment does not intersect the raster skips the
                        ' assignment, so its weight stays 0 and it adds nothing to the cumulative
                        ' total.
                        Continue For
                    End If
                    ' The raster statistic is used directly as the weight, so selection is
                    ' proportional to it only when the values are non-negative.
                    sampleset(currentsample, 5) = linkvalue
                Next currentsample
                Sum = 0
                For currentsample = 0 To NSamples - 1
                    Sum = Sum + sampleset(currentsample, 5)
                Next currentsample
                ' This catches the case where every candidate has zero weight, for example when no
                ' segment crosses the raster, which would otherwise lead to a division by zero.
                If Sum <= 0 Then
                    MsgLog.AddMessage("The likelihoods for all of the sampled steps was 0, which may be caused by incorrect model specification.", SEMessageType.mtError)
                    Return Nothing
                End If
                For currentsample = 0 To NSamples - 1
                    sampleset(currentsample, 5) = sampleset(currentsample, 5) / Sum
                Next currentsample
                ' Uses the same roulette selection as the SSF1 variant, over weights normalized to
                ' sum to 1.
                Rand = G_MASTER_RANDOM.NextDouble()
                CumulProb = 0
                For currentsample = 0 To NSamples - 1
                    CumulProb = CumulProb + sampleset(currentsample, 5)
                    If CumulProb >= Rand Then Exit For
                Next currentsample
                If currentsample = NSamples Then
                    MsgLog.AddMessage("A problem was encountered sampling from the set of potential steps. Please check that the model is specified correctly.", SEMessageType.mtError)
                    Return Nothing
                End If

                ' Copies the chosen candidate into the walk, and its heading becomes the base for
                ' the next step.
                RandomCRW(currentstep, 0) = sampleset(currentsample, 0)
                RandomCRW(currentstep, 1) = sampleset(currentsample, 1)
                RandomCRW(currentstep, 2) = sampleset(currentsample, 2)
                RandomCRW(currentstep, 3) = sampleset(currentsample, 3)
                RandomCRW(currentstep, 4) = sampleset(currentsample, 4)

                ' The cancel check and message pumping happen once per completed step, after all
                ' NSamples candidates have been weighted.
                If G_CANCEL_ALL_PROCESSING = True Then Return Nothing
                System.Windows.Forms.Application.DoEvents()
            Next currentstep
            ' Marks the final row with -999 as in the other generators.
            RandomCRW(Steps, 2) = -999
            RandomCRW(Steps, 3) = -999
            RandomCRW(Steps, 4) = -999
            RelOp = Nothing
            Return RandomCRW
        Catch ex As Exception
            ShowErrorMessage(ex)
            Throw
        End Try
    End Function
End Module
End Namespace
