' Draws random numbers from a chosen distribution and hands them out one at a time, as bivariate
' pairs, or in rescaled arrays. Each SetDistribution or Set2DDistribution call records the
' distribution and its two parameters and marks the buffer stale. The next draw then refills a
' 100000-value buffer, mostly by evaluating R sampling expressions through G_RI. Empirical and 2D
' uniform buffers are filled locally instead. GetValue and GetNextBivariateValues read the buffer
' in order and mark it stale again once all 100000 values are used, so sampling costs one bulk
' call per 100000 draws.
Namespace RENVILIA.Math
Friend Class RandomNumberGenerator
    Inherits BTProgressMonitor

    ''' <summary>
    ''' When bWithMinMax is set, GetDblArray and GetInt32Array map each draw linearly onto minValue
    ''' to maxValue.
    ''' </summary>
    Private minValue As Double, maxValue As Double, bWithMinMax As Boolean, bInteger As Boolean = False
    ''' <summary>
    ''' RN holds the buffered draws. RN2 holds the second coordinate of each bivariate pair at the
    ''' same index and is allocated only by a bivariate refill.
    ''' </summary>
    Private RN() As Double, RN2() As Double
    Private DISTR As Initialization.SE_DISTRIBUTION
    Private DISTR2D As Initialization.SE_DISTRIBUTION2D
    Private bBivariate As Boolean = False
    ''' <summary>
    ''' Position of the next unread slot in RN and RN2, shared by the univariate and bivariate
    ''' readers.
    ''' </summary>
    Private NextIndex As Integer = 0
    ''' <summary>
    ''' True means the buffer must be refilled before the next read, either because parameters
    ''' changed or because all slots were consumed.
    ''' </summary>
    Private bReset As Boolean = True
    Private Param1 As Double, Param2 As Double = 1 ' uniform draws lie in 0 to 1 until a distribution is set
    Private ED As MAEmpiricalDistribution

    ''' <summary>
    ''' Allocates the 100000-slot buffer the refill logic assumes and starts with a uniform
    ''' distribution on the default 0 to 1 parameters.
    ''' </summary>
    Friend Sub New()
        ReDim RN(99999)
        DISTR = Initialization.SE_DISTRIBUTION.UNIFORM
    End Sub

    Friend WriteOnly Property AsInteger As Boolean
        Set(ByVal bAsInteger As Boolean)
            bInteger = bAsInteger
        End Set
    End Property


    ''' <summary>
    ''' Sets the rescaling range but leaves DISTR at its default value.
    ''' </summary>
    Friend Sub New(ByVal minimum As Double, ByVal maximum As Double)
        minValue = minimum : maxValue = maximum : bWithMinMax = True
        ReDim RN(99999)
    End Sub

    ''' <summary>
    ''' Swaps the arguments when needed so that minValue never exceeds maxValue; equal bounds are
    ''' accepted.
    ''' </summary>
    Friend Sub SetMinMax(ByVal minimum As Double, ByVal maximum As Double)
        If minimum < maximum Then minValue = minimum : maxValue = maximum Else minValue = maximum : maxValue = minimum
        bWithMinMax = True
    End Sub

    ''' <summary>
    ''' Any message from loading, not only errors, is copied into this object's log and ED is
    ''' dropped. The next refill then logs that the empirical distribution could not be sampled.
    ''' </summary>
    Friend Sub SetDistributionEmpirical(ByVal FilePath As String)
        DISTR = Initialization.SE_DISTRIBUTION.EMPIRICAL
        bBivariate = False
        ED = New MAEmpiricalDistribution
        ED.LoadFromFile(FilePath)
        If ED.MsgLog.MessageCount > 0 Then
            For i As Integer = 0 To ED.MsgLog.MessageCount - 1
                MsgLog.AddMessage(ED.MsgLog.MessageText(i), ED.MsgLog.MessageType(i))
            Next i
            ED = Nothing
        End If
        bReset = True
    End Sub

    ''' <summary>
    ''' Minimum is the inner radius and Maximum the outer radius of the ring that FillRNArray
    ''' samples points from.
    ''' </summary>
    Friend Sub Set2DDistributionUniform(Optional ByVal Minimum As Double = 0, Optional ByVal Maximum As Double = 1)
        DISTR2D = Initialization.SE_DISTRIBUTION2D.UNIFORM
        Param1 = Minimum
        Param2 = Maximum
        bReset = True
        bBivariate = True
    End Sub


    Friend Sub Set2DDistributionNormal(ByVal Mean As Double, ByVal SD As Double)
        DISTR2D = Initialization.SE_DISTRIBUTION2D.NORMAL
        Param1 = Mean
        ' Stores the variance, because the mvrnorm call takes a covariance matrix rather than a
        ' standard deviation.
        Param2 = SD * SD
        bReset = True
        bBivariate = True
    End Sub

    Friend Sub SetDistributionUniform(Optional ByVal Minimum As Double = 0, Optional ByVal Maximum As Double = 1)
        DISTR = Initialization.SE_DISTRIBUTION.UNIFORM
        bBivariate = False
        Param1 = Minimum
        Param2 = Maximum
        bReset = True
    End Sub

    Friend Sub SetDistributionNormal(ByVal Mean As Double, ByVal SD As Double)
        DISTR = Initialization.SE_DISTRIBUTION.NORMAL
        bBivariate = False
        Param1 = Mean
        Param2 = SD
        bReset = True
    End Sub

    Friend Sub SetDistributionBeta(ByVal Shape1 As Double, ByVal Shape2 As Double)
        DISTR = Initialization.SE_DISTRIBUTION.BETA
        bBivariate = False
        Param1 = Shape1
        Param2 = Shape2
        bReset = True
    End Sub

    Friend Sub SetDistributionExponential(ByVal Rate As Double)
        DISTR = Initialization.SE_DISTRIBUTION.EXPONENTIAL
        bBivariate = False
        Param1 = Rate
        ' Param2 is cleared because the rexp expression reads only Param1; the Poisson and
        ' geometric setters do the same.
        Param2 = 0
        bReset = True
    End Sub

    Friend Sub SetDistributionGamma(ByVal Shape As Double, ByVal Rate As Double)
        DISTR = Initialization.SE_DISTRIBUTION.GAMMA
        bBivariate = False
        Param1 = Shape
        Param2 = Rate
        bReset = True
    End Sub

    Friend Sub SetDistributionWeibull(ByVal Shape As Double, ByVal Scale As Double)
        DISTR = Initialization.SE_DISTRIBUTION.WEIBULL
        bBivariate = False
        Param1 = Shape
        Param2 = Scale
        bReset = True
    End Sub

    Friend Sub SetDistributionLogNormal(ByVal MeanLog As Double, ByVal SDLog As Double)
        DISTR = Initialization.SE_DISTRIBUTION.LOGNORMAL
        bBivariate = False
        Param1 = MeanLog
        Param2 = SDLog
        bReset = True
    End Sub

    Friend Sub SetDistributionPoisson(ByVal Lambda As Double)
        DISTR = Initialization.SE_DISTRIBUTION.POISSON
        bBivariate = False
        Param1 = Lambda
        Param2 = 0
        bReset = True
    End Sub

    Friend Sub SetDistributionBinomial(ByVal Size As Double, ByVal Prob As Double)
        DISTR = Initialization.SE_DISTRIBUTION.BINOMIAL
        bBivariate = False
        Param1 = Size
        Param2 = Prob
        bReset = True
    End Sub

    Friend Sub SetDistributionNegBinomial(ByVal Size As Double, ByVal Prob As Double)
        DISTR = Initialization.SE_DISTRIBUTION.NEGBINOMIAL
        bBivariate = False
        Param1 = Size
        Param2 = Prob
        bReset = True
    End Sub

    Friend Sub SetDistributionGeometric(ByVal Prob As Double)
        DISTR = Initialization.SE_DISTRIBUTION.GEOMETRIC
        bBivariate = False
        Param1 = Prob
        Param2 = 0
        bReset = True
    End Sub

    Friend Sub SetDistributionCauchy(ByVal Location As Double, ByVal Scale As Double)
        DISTR = Initialization.SE_DISTRIBUTION.CAUCHY
        bBivariate = False
        Param1 = Location
        Param2 = Scale
        bReset = True
    End Sub

    Friend Sub SetDistributionWrappedCauchy(ByVal Location As Double, ByVal Rho As Double)
        DISTR = Initialization.SE_DISTRIBUTION.WRAPPEDCAUCHY
        bBivariate = False
        Param1 = Location
        Param2 = Rho
        bReset = True
    End Sub

    Friend Function NextValue() As Double
        NextValue = GetValue()
    End Function

    ''' <summary>
    ''' The unit draw is scaled by the span and shifted. For bounds 3 and 7 with a draw of 0.4,
    ''' Round(0.4 * 4) = 2 and 2 + 3 = 5. Results stay inside the bounds only while the current
    ''' distribution yields values in 0 to 1.
    ''' </summary>
    Friend Function NextInt32Value(ByVal lowerbound As Integer, ByVal upperbound As Integer) As Integer
        Dim dblThis As Double, dblMax As Integer, dblMin As Integer
        If lowerbound < upperbound Then dblMin = lowerbound : dblMax = upperbound _
        Else If lowerbound = upperbound Then Return lowerbound Else dblMin = upperbound : dblMax = lowerbound

        dblThis = GetValue()
        dblThis = System.Math.Round(dblThis * (dblMax - dblMin))
        dblThis = dblThis + dblMin
        Return CInt(dblThis)
    End Function

    ''' <summary>
    ''' Returns Nothing for a zero or negative length. With a range of 10 to 20, a draw of 0.25
    ''' becomes 0.25 * 10 + 10 = 12.5.
    ''' </summary>
    Friend Function GetDblArray(ByVal length As Integer) As Double()
        Dim dblArr() As Double, difference As Double, i As Integer
        If length <= 0 Then Return Nothing Else ReDim dblArr(length - 1)

        If bWithMinMax = True Then
            difference = maxValue - minValue
            For i = 0 To length - 1
                dblArr(i) = NextValue() * difference + minValue
            Next i
        Else
            For i = 0 To length - 1
                dblArr(i) = NextValue()
            Next i
        End If
        Return dblArr
    End Function

    Friend Function GetInt32Array(ByVal length As Integer) As Integer()
        Dim n() As Integer, difference As Double, i As Integer
        If length <= 0 Then Return Nothing Else ReDim n(length - 1)

        If bWithMinMax = True Then
            difference = maxValue - minValue
            For i = 0 To length - 1
                ' CInt rounds to the nearest integer and takes the even one at .5, so 12.5 becomes
                ' 12.
                n(i) = CInt(NextValue() * difference + minValue)
            Next i
        Else
            For i = 0 To length - 1
                n(i) = CInt(NextValue)
            Next i
        End If
        Return n
    End Function

    ''' <summary>
    ''' Reads the buffer in order. After the slot at index 99999 is returned, NextIndex is 100000
    ''' and bReset is set, so the following call refills the buffer and restarts at 0. On G_ERROR it
    ''' returns Nothing, which for a Double is 0.
    ''' </summary>
    Private Function GetValue() As Double
        If bReset = True Then FillRNArray()
        If G_ERROR = True Then Return Nothing
        NextIndex = NextIndex + 1
        If NextIndex > 99999 Then bReset = True
        Return RN(NextIndex - 1)
    End Function

    ''' <summary>
    ''' Uses the same cursor as GetValue and returns RN and RN2 at one index. A Set2DDistribution
    ''' call must come first, since only a bivariate refill allocates RN2.
    ''' </summary>
    Friend Function GetNextBivariateValues() As Double()
        If bReset = True Then FillRNArray()
        If G_ERROR = True Then Return Nothing
        NextIndex = NextIndex + 1
        If NextIndex > 99999 Then bReset = True
        Dim xy(1) As Double
        xy(0) = RN(NextIndex - 1) : xy(1) = RN2(NextIndex - 1)
        Return xy
    End Function

    ''' <summary>
    ''' Each univariate R expression returns a new 100000-element vector that replaces RN outright.
    ''' Parameters reach R through CStr, so they are formatted as text.
    ''' </summary>
    Private Sub FillRNArray()
        Dim r As Double, _x As Double, _y As Double, _l As Integer

        If bBivariate = False Then
            Select Case DISTR
                Case Initialization.SE_DISTRIBUTION.EMPIRICAL
                    If ED Is Nothing Then
                        MsgLog.AddMessage("The empirical distribution was not specified correctly, and could not be sampled from", SEMessageType.mtError)
                        Exit Sub
                    End If
                    ' Empirical values come from ED directly, not from R, and the method returns
                    ' early with the cursor reset.
                    For _l = 0 To 99999
                        RN(_l) = ED.NextValue()
                    Next _l
                    bReset = False
                    NextIndex = 0
                    Exit Sub

                Case Initialization.SE_DISTRIBUTION.UNIFORM
                    RN = G_RI.Evaluate_VectorDouble("runif(100000, min=" & CStr(Param1) & ", max=" & CStr(Param2) & ")")
                Case Initialization.SE_DISTRIBUTION.NORMAL
                    RN = G_RI.Evaluate_VectorDouble("rnorm(100000, mean=" & CStr(Param1) & ", sd=" & CStr(Param2) & ")")
                Case Initialization.SE_DISTRIBUTION.BETA
                    RN = G_RI.Evaluate_VectorDouble("rbeta(100000, shape1=" & CStr(Param1) & ", shape2=" & CStr(Param2) & ")")
                Case Initialization.SE_DISTRIBUTION.EXPONENTIAL
                    RN = G_RI.Evaluate_VectorDouble("rexp(100000, rate=" & CStr(Param1) & ")")
                Case Initialization.SE_DISTRIBUTION.GAMMA
                    RN = G_RI.Evaluate_VectorDouble("rgamma(100000, shape=" & CStr(Param1) & ", rate=" & CStr(Param2) & ")")
                Case Initialization.SE_DISTRIBUTION.WEIBULL
                    RN = G_RI.Evaluate_VectorDouble("rweibull(100000, shape=" & CStr(Param1) & ", scale=" & CStr(Param2) & ")")
                Case Initialization.SE_DISTRIBUTION.LOGNORMAL
                    RN = G_RI.Evaluate_VectorDouble("rlnorm(100000, meanlog=" & CStr(Param1) & ", sdlog=" & CStr(Param2) & ")")
                Case Initialization.SE_DISTRIBUTION.POISSON
                    RN = G_RI.Evaluate_VectorDouble("rpois(100000, lambda=" & CStr(Param1) & ")")
                Case Initialization.SE_DISTRIBUTION.BINOMIAL
                    RN = G_RI.Evaluate_VectorDouble("rbinom(100000, size=" & CStr(Param1) & ", prob=" & CStr(Param2) & ")")
                Case Initialization.SE_DISTRIBUTION.NEGBINOMIAL
                    RN = G_RI.Evaluate_VectorDouble("rnbinom(100000, size=" & CStr(Param1) & ", prob=" & CStr(Param2) & ")")
                Case Initialization.SE_DISTRIBUTION.GEOMETRIC
                    RN = G_RI.Evaluate_VectorDouble("rgeom(100000, prob=" & CStr(Param1) & ")")
                Case Initialization.SE_DISTRIBUTION.CAUCHY
                    RN = G_RI.Evaluate_VectorDouble("rcauchy(100000, location=" & CStr(Param1) & ", scale=" & CStr(Param2) & ")")
                Case Initialization.SE_DISTRIBUTION.WRAPPEDCAUCHY
                    If G_RI.IsRLibraryInstalled("CircStats") = True Then
                        G_RI.EvaluateNoReturn("require(CircStats);tmp <- rwrpcauchy(100000, location=" & CStr(Param1) & ", rho=" & CStr(Param2) & ")")
                        ' rwrpcauchy's result is left in the R variable tmp and then read into RN,
                        ' since EvaluateNoReturn gives nothing back.
                        If G_RI.GetSymbol("tmp", RN, False) = False Then MsgLog.AddMessage("Unable to sample from wrapped Cauchy distribution. Please check that the CircStats library is installed and values can be generated from it with the specified parameters.", SEMessageType.mtError)
                    Else
                        MsgLog.AddMessage("The CircStats library does not appear to be installed in R. Please install it and rerun this command.", SEMessageType.mtError)
                    End If
            End Select
        Else
            ReDim RN2(99999)
            Select Case DISTR2D
                Case Initialization.SE_DISTRIBUTION2D.UNIFORM
                    ' Rejection sampling: points are drawn uniformly in the square from -Param2 to
                    ' Param2 and kept only if they fall inside the disk of radius Param2.
                    ' Decrementing _l makes the loop retry the same slot after a rejection. With
                    ' Param2 = 1, (0.6, 0.9) has r ≈ 1.08 and is rejected, while (0.3, 0.4) has r
                    ' = 0.5 and is kept.
                    If Param1 = 0 Then
                        For _l = 0 To 99999
                            _x = -Param2 + (G_MASTER_RANDOM.NextDouble * 2 * Param2)
                            _y = -Param2 + (G_MASTER_RANDOM.NextDouble * 2 * Param2)
                            If (_x ^ 2 + _y ^ 2) ^ 0.5 < Param2 Then RN(_l) = _x : RN2(_l) = _y Else _l = _l - 1
                        Next _l
                    Else
                        ' Same rejection loop, restricted to the ring of radius Param1 to Param2.
                        ' The inner radius is inclusive and the outer one is exclusive.
                        For _l = 0 To 99999
                            _x = -Param2 + (G_MASTER_RANDOM.NextDouble * 2 * Param2)
                            _y = -Param2 + (G_MASTER_RANDOM.NextDouble * 2 * Param2)
                            r = (_x ^ 2 + _y ^ 2) ^ 0.5
                            If r < Param2 AndAlso r >= Param1 Then RN(_l) = _x : RN2(_l) = _y Else _l = _l - 1
                        Next _l
                    End If
                    bReset = False
                    NextIndex = 0
                    Exit Sub
                Case Initialization.SE_DISTRIBUTION2D.NORMAL
                    If G_RI.IsRLibraryInstalled("MASS") = True Then
                        ' Both coordinates share the mean Param1 and the variance Param2 with zero
                        ' covariance, so x and y are independent. The two matrix columns are split
                        ' into tmp1 and tmp2 so each can be read as a vector.
                        G_RI.EvaluateNoReturn("library(MASS);tmp <- mvrnorm(n=100000, rep(" & CStr(Param1) & ", 2), matrix(c(" & CStr(Param2) & ",0,0," & CStr(Param2) & "),2,2));tmp1 <- tmp[,1];tmp2 <- tmp[,2]")
                        ' Or, unlike OrElse, evaluates both GetSymbol calls, so RN2 is still read
                        ' even when reading RN fails.
                        If G_RI.GetSymbol("tmp1", RN, False) = False Or G_RI.GetSymbol("tmp2", RN2, False) = False _
                        Then MsgLog.AddMessage("Unable to sample from the multivariate normal distribution. Please check that the MASS library is installed and values can be generated from it with the specified parameters.", SEMessageType.mtError)
                    Else
                        MsgLog.AddMessage("The MASS library does not appear to be installed in R. Please install it and rerun this command.", SEMessageType.mtError)
                    End If
            End Select
        End If

        ' If an error is flagged, bReset stays True, so the next read tries the refill again
        ' instead of serving the buffer.
        If G_ERROR = True Then Exit Sub
        bReset = False
        NextIndex = 0
    End Sub

    Friend Function GetRandomSeriesArray(ByVal Min As Integer, ByVal Max As Integer) As Integer()
        Dim a(Max - Min) As Integer
        ' seq yields Max - Min + 1 values, and all of them are drawn without replacement; with 1
        ' and 5, the five values 1 to 5 are returned in random order.
        a = G_RI.Evaluate_VectorInt32("sample(seq(" & CStr(Min) & ", " & CStr(Max) & ", 1), " & CStr(Max - Min + 1) & ")")
        Return a
    End Function

    Friend Function GetDensity(ByVal x As Double) As Double
        Dim d As Double = 0
        Select Case DISTR
            Case Initialization.SE_DISTRIBUTION.EMPIRICAL
            Case Initialization.SE_DISTRIBUTION.UNIFORM
            Case Initialization.SE_DISTRIBUTION.NORMAL
            Case Initialization.SE_DISTRIBUTION.BETA
            Case Initialization.SE_DISTRIBUTION.EXPONENTIAL
            Case Initialization.SE_DISTRIBUTION.GAMMA
                ' Evaluates the R gamma density at x with the stored shape and rate. The result
                ' starts at 0 and is returned unchanged for any case that assigns nothing.
                d = G_RI.Evaluate_String("dgamma(" & CStr(x) & ", shape=" & CStr(Param1) & ", rate=" & CStr(Param2) & ")", 0)
            Case Initialization.SE_DISTRIBUTION.WEIBULL
            Case Initialization.SE_DISTRIBUTION.LOGNORMAL
            Case Initialization.SE_DISTRIBUTION.POISSON
            Case Initialization.SE_DISTRIBUTION.BINOMIAL
            Case Initialization.SE_DISTRIBUTION.NEGBINOMIAL
            Case Initialization.SE_DISTRIBUTION.GEOMETRIC
            Case Initialization.SE_DISTRIBUTION.CAUCHY
        End Select
        Return d
    End Function

End Class
End Namespace
