' Numeric helpers for distances, normal densities, random sampling and generator setup. They cover
' plain and toroidal (wrap-around) distances between points and matrices of them, normal density
' values, drawing distinct integers without replacement, and building a configured
' RandomNumberGenerator from a parsed command. The toroidal functions treat the rectangle
' BndXMin..BndXMax by BndYMin..BndYMax as joined at opposite edges, and each matrix function calls
' the matching pairwise function for every ordered pair of points. The generator builder checks
' the parameter count before converting and applying the parameters, then passes the generator's
' own messages on to the caller's log.
Imports System.Math
Imports GardaTia.RENVILIA.Geometry

Namespace RENVILIA.Math
Module MathFunctions
    Friend Const SE_NODATAVALUE As Double = -999999999.0

    Friend Function DistanceBetweenPoints(ByVal X1 As Double, ByVal Y1 As Double, _
                                ByVal X2 As Double, ByVal Y2 As Double) As Double

        Return (((X1 - X2) ^ 2 + (Y1 - Y2) ^ 2) ^ 0.5)

    End Function
    ''' <summary>
    ''' Returns samplesize distinct integers drawn from minvalue..maxvalue, in draw order. AvailVals
    ''' holds the values not yet drawn in positions 0..n. Each draw takes one position, shifts the
    ''' later entries down to close the gap and shrinks n, so no value can repeat. samplesize must
    ''' not exceed maxvalue - minvalue + 1.
    ''' </summary>
    Friend Function GetRandomSeriesArray(ByVal samplesize As Integer, ByVal minvalue As Integer, ByVal maxvalue As Integer) As System.Array
        Dim AvailVals() As Integer
        Dim TargetSeries() As Integer
        Dim x, n, c1, X_1 As Integer
        Dim randomgen As RandomNumberGenerator = New RandomNumberGenerator
        ReDim AvailVals(maxvalue - minvalue)
        ReDim TargetSeries(samplesize - 1)
        ' Any exception ends the draw and is passed on to the caller.
        Try
            For x = 0 To maxvalue - minvalue
                AvailVals(x) = x + minvalue
            Next
            n = maxvalue - minvalue
            For x = 0 To samplesize - 1
                c1 = randomgen.NextInt32Value(0, n)
                TargetSeries(x) = AvailVals(c1)
                ' Example with minvalue 1 and maxvalue 5: AvailVals is 1,2,3,4,5 and n is 4.
                ' Drawing c1 = 1 takes the value 2, leaves 1,3,4,5 in positions 0..3, and n
                ' becomes 3.
                For X_1 = c1 To n - 1
                    AvailVals(X_1) = AvailVals(X_1 + 1)
                Next
                n = n - 1
            Next
        Catch ex As System.Exception
            Throw
        End Try
        Return TargetSeries
    End Function
    ''' <summary>
    ''' Params(0) names the distribution, matched without regard to case, and the remaining entries
    ''' are its parameters as text; the upper bound of Params equals the number of parameters.
    ''' Returns Nothing after logging an error for a null array, a wrong count or an unknown name.
    ''' </summary>
    Friend Function GetRandomNumberGeneratorFromCommandString(ByVal Params() As String, ByRef MsgLog As UTMessageLog) As RandomNumberGenerator
        Dim argcnt As Integer
        Dim Arg1 As Double
        Dim Arg2 As Double
        Dim rng As New RandomNumberGenerator
        If Params Is Nothing Then
            MsgLog.AddMessage("The probability distribution has not been correctly specified.", SEMessageType.mtError)
            Return Nothing
        End If
        ' The count is checked first. EXPONENTIAL, POISSON, GEOMETRIC and BVNORMAL take one
        ' parameter, BVUNIFORM takes one or two, and every other name takes two, so an unknown
        ' name with two parameters only fails in the next Select.
        Select Case Params(0).ToUpper
            Case "EXPONENTIAL", "POISSON", "GEOMETRIC", "BVNORMAL"
                If Not Params.GetUpperBound(0) = 1 Then
                    MsgLog.AddMessage("An incorrect number of parameters has been supplied for the specified probability distribution.", SEMessageType.mtError)
                    Return Nothing
                End If
            Case "BVUNIFORM"
                If Not ((Params.GetUpperBound(0) = 1) Or (Params.GetUpperBound(0) = 2)) Then
                    MsgLog.AddMessage("An incorrect number of parameters has been supplied for the specified probability distribution.", SEMessageType.mtError)
                    Return Nothing
                End If
            Case Else
                If Not Params.GetUpperBound(0) = 2 Then
                    MsgLog.AddMessage("An incorrect number of parameters has been supplied for the specified probability distribution.", SEMessageType.mtError)
                    Return Nothing
                End If
        End Select

        ' Each text parameter is converted to Double implicitly; text that is not a number raises
        ' an InvalidCastException to the caller.
        Select Case Params(0).ToUpper
            Case "UNIFORM"
                Arg1 = Params(1)
                Arg2 = Params(2)
                rng.SetDistributionUniform(Arg1, Arg2)
            Case "NORMAL"
                Arg1 = Params(1)
                Arg2 = Params(2)
                rng.SetDistributionNormal(Arg1, Arg2)
            Case "GAMMA"
                Arg1 = Params(1)
                Arg2 = Params(2)
                rng.SetDistributionGamma(Arg1, Arg2)
            Case "WEIBULL"
                Arg1 = Params(1)
                Arg2 = Params(2)
                rng.SetDistributionWeibull(Arg1, Arg2)
            Case "BETA"
                Arg1 = Params(1)
                Arg2 = Params(2)
                rng.SetDistributionBeta(Arg1, Arg2)
            Case "EXPONENTIAL"
                Arg1 = Params(1)
                rng.SetDistributionExponential(Arg1)
            Case "LOGNORMAL"
                Arg1 = Params(1)
                Arg2 = Params(2)
                rng.SetDistributionLogNormal(Arg1, Arg2)
            Case "POISSON"
                Arg1 = Params(1)
                rng.SetDistributionPoisson(Arg1)
            Case "BINOMIAL"
                Arg1 = Params(1)
                Arg2 = Params(2)
                rng.SetDistributionBinomial(Arg1, Arg2)
            Case "NEGBINOMIAL"
                Arg1 = Params(1)
                Arg2 = Params(2)
                rng.SetDistributionNegBinomial(Arg1, Arg2)
            Case "GEOMETRIC"
                Arg1 = Params(1)
                rng.SetDistributionGeometric(Arg1)
            Case "CAUCHY"
                Arg1 = Params(1)
                Arg2 = Params(2)
                rng.SetDistributionCauchy(Arg1, Arg2)
            Case "WRAPPEDCAUCHY"
                Arg1 = Params(1)
                Arg2 = Params(2)
                rng.SetDistributionWrappedCauchy(Arg1, Arg2)
            Case "BVUNIFORM"
                ' With one parameter the range starts at 0. With two, the pair is ordered by
                ' magnitude so that the smaller one comes first; for example, 5 and 2 become 2 and
                ' 5.
                If Params.GetUpperBound(0) = 1 Then
                    Arg1 = Params(1)
                    rng.Set2DDistributionUniform(0.0, Arg1)
                ElseIf Params.GetUpperBound(0) = 2 Then
                    Arg1 = Params(1)
                    Arg2 = Params(2)
                    If Abs(Arg1) > Abs(Arg2) Then
                        Arg2 = Params(1)
                        Arg1 = Params(2)
                    End If
                    rng.Set2DDistributionUniform(Arg1, Arg2)
                End If
            Case "BVNORMAL"
                Arg1 = Params(1)
                ' Only the second argument comes from Params; the first is fixed at 0.
                rng.Set2DDistributionNormal(0.0, Arg1)
            Case Else
                MsgLog.AddMessage("Error: the distribution type was not recognized.", SEMessageType.mtError)
                Return Nothing
        End Select
        ' Messages that the Set methods wrote to the generator's own log are copied into the
        ' caller's log, and the generator is returned whatever their type.
        For argcnt = 0 To rng.MsgLog.MessageCount - 1
            MsgLog.AddMessage(rng.MsgLog.MessageText(argcnt), rng.MsgLog.MessageType(argcnt))
        Next

        Return rng

    End Function

    ''' <summary>
    ''' Coords has one row per point, with X in column 0 and Y in column 1. Builds a square matrix
    ''' of toroidal distances, each scaled by Multiplier; the diagonal is not written and stays 0.
    ''' Every ordered pair is computed, so the matrix comes out symmetric.
    ''' </summary>
    Friend Function CalculateToroidalDistanceMatrix(ByRef Coords(,) As Double, ByVal BndXMin As Double, ByVal BndXMax As Double, _
                                                    ByVal BndYMin As Double, ByVal BndYMax As Double, _
                                                    Optional ByVal Multiplier As Double = 1.0) As Double(,)
        Dim i, j As Int32
        Dim Mtx(,) As Double
        Dim u As Int32
        u = Coords.GetUpperBound(0)
        ReDim Mtx(u, u)
        For i = 0 To u
            For j = 0 To u
                If i <> j Then
                    Mtx(i, j) = CalculateToroidalDistance(Coords(i, 0), Coords(i, 1), Coords(j, 0), Coords(j, 1), BndXMin, BndXMax, BndYMin, BndYMax) * Multiplier
                End If
            Next j
        Next i
        Return Mtx
    End Function
    ''' <summary>
    ''' On each axis, the wrapped distance is the route that leaves through one edge and re-enters
    ''' through the opposite edge, tried in both directions. The shorter of that and the direct gap
    ''' is used, and the two axes combine by Pythagoras. Example with X bounds 0..10, X1 1 and X2 9:
    ''' the direct gap is 8 and the wrapped route is 1 + 1 = 2, so 2 is used.
    ''' </summary>
    Friend Function CalculateToroidalDistance(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal BndXMin As Double, ByVal BndXMax As Double, ByVal BndYMin As Double, ByVal BndYMax As Double) As Double
        Dim xdist As Double
        Dim ydist As Double
        Dim xtmp As Double
        Dim ytmp As Double
        'Calculate the across-space distance
        'X-axis
        xdist = Abs(X2 - X1)
        xtmp = Min(X1 - BndXMin + (BndXMax - X2), X2 - BndXMin + (BndXMax - X1))
        'Y-axis
        ydist = Abs(Y2 - Y1)
        ytmp = Min(Y1 - BndYMin + (BndYMax - Y2), Y2 - BndYMin + (BndYMax - Y1))
        'Use the shorter of the direct and the wrapped distance on each axis
        xdist = Min(xdist, xtmp)
        ydist = Min(ydist, ytmp)
        Return (xdist ^ 2 + ydist ^ 2) ^ 0.5
    End Function

    ''' <summary>
    ''' Uses the same layout as CalculateToroidalDistanceMatrix, holding 1 or 0 per pair from
    ''' CalculateToroidalBoundaryCross and 0 on the diagonal.
    ''' </summary>
    Friend Function CalculateToroidalBoundaryCrossMatrix(ByRef Coords(,) As Double, ByVal BndXMin As Double, ByVal BndXMax As Double, _
                                                    ByVal BndYMin As Double, ByVal BndYMax As Double) As Int32(,)
        Dim i, j As Int32
        Dim Mtx(,) As Int32
        Dim u As Int32
        u = Coords.GetUpperBound(0)
        ReDim Mtx(u, u)
        For i = 0 To u
            For j = 0 To u
                If i <> j Then
                    Mtx(i, j) = CInt(CalculateToroidalBoundaryCross(Coords(i, 0), Coords(i, 1), Coords(j, 0), Coords(j, 1), BndXMin, BndXMax, BndYMin, BndYMax))
                End If
            Next j
        Next i
        Return Mtx
    End Function
    ''' <summary>
    ''' Returns 1 when the wrapped route is strictly shorter than the direct gap on either axis,
    ''' meaning the shortest toroidal path between the points crosses an edge, and 0 otherwise; an
    ''' exact tie counts as no crossing. It repeats the axis arithmetic of
    ''' CalculateToroidalDistance, so a change to one belongs in both.
    ''' </summary>
    Friend Function CalculateToroidalBoundaryCross(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double, _
                                                   ByVal BndXMin As Double, ByVal BndXMax As Double, _
                                                   ByVal BndYMin As Double, ByVal BndYMax As Double) As Double
        Dim xdist As Double
        Dim ydist As Double
        Dim xtmp As Double
        Dim ytmp As Double

        xdist = Abs(X2 - X1)
        xtmp = Min(X1 - BndXMin + (BndXMax - X2), X2 - BndXMin + (BndXMax - X1))

        ydist = Abs(Y2 - Y1)
        ytmp = Min(Y1 - BndYMin + (BndYMax - Y2), Y2 - BndYMin + (BndYMax - Y1))
        If (xtmp < xdist) Or (ytmp < ydist) Then
            Return 1.0
        Else
            Return 0.0
        End If
    End Function

    ''' <summary>
    ''' Equals DensityNormalStandardizedDistribution((x - mu) / sigma) / sigma; for example, x 0, mu
    ''' 0 and sigma 2 give about 0.1995.
    ''' </summary>
    Friend Function DensityNormalDistribution(ByVal x As Double, ByVal mu As Double, ByVal sigma As Double) As Double
        ' This function returns the probability density function for the
        ' normal distribution
        Return 1.0 / (sigma * ((2 * PI) ^ 0.5)) * Exp(-(((x - mu) ^ 2) / (2 * (sigma ^ 2))))
    End Function
    ''' <summary>
    ''' At x 0 this is 1/sqrt(2*PI), about 0.3989, which is the peak value.
    ''' </summary>
    Friend Function DensityNormalStandardizedDistribution(ByVal x As Double) As Double
        ' This function returns the probability density function for the
        ' STANDARDIZED normal distribution
        Return (1.0 / ((2 * PI) ^ 0.5)) * Exp(-((x ^ 2) / 2))
    End Function

End Module
End Namespace
