Option Explicit On
Option Strict On

Namespace RENVILIA.Geometry

#Region "UTLocationTimeSeriesData"
    ' *****************************************************************************
    ' *** UTLocationTimeSeriesData - Spatially enabled unique ID time series class - json style
    ' ***   This class contains live animal movement data
    ' ***   This class is designed to be lightweight and mild-manipulation focied
    ' *****************************************************************************
    Friend Class UTLocationTimeSeriesData
        ' ---------- Unique ID information and spatial coords ----------
        Private sUID As String                              ' --- Unique identifier
        Private dX(), dY() As Double                        ' --- X, Y coords
        Private dtDT() As Date                              ' --- date time of observation
        Private dW() As Double                              ' --- weights can be spatiotemporal or temporal only
        Private bWeights As Boolean = False

        ' ---------- Movement parameters ----------
        Private TimeIntvlF() As Double                      ' --- Time interval between current and next location, s
        Private TimeIntvlB() As Double                      ' --- Time interval between current and previous location, s
        Private SL() As Double                              ' --- Step lengths (distance between locations), m
        Private TA() As Double                              ' --- Turn angles between step vectors, radians
        Private MR() As Double                              ' --- Movement rates (step length between locations / time difference), m/s
        Private dtSLMRFilter() As Date                      ' --- Observation date/times of Step Lengths and Movement Rates
        Private dtTAFilter() As Date                        ' --- Observation date/times of Turn Angles

        Private Cnt As Integer                              ' --- number of locations stored in array
        Private INCR As Integer = 1000                      ' --- Array memory increment

        Private XMin, YMin, XMax, YMax As Double            ' --- Coordinate extent
        Private bHasStats As Boolean = False                ' --- Extent was determined
        Private bHasMoveParams As Boolean = False           ' --- Movement parameters have been calculated

        ''' <summary>
        ''' ReDim to InitLength gives InitLength + 1 slots. Whether weights are stored is fixed
        ''' here; dW stays Nothing otherwise.
        ''' </summary>
        Friend Sub New(Optional ByVal UseWeights As Boolean = False, Optional ByVal InitLength As Integer = 1000)
            ReDim dX(InitLength)
            ReDim dY(InitLength)
            ReDim dtDT(InitLength)
            bWeights = UseWeights
            If bWeights Then ReDim dW(InitLength)
            Cnt = 0
        End Sub

        ''' <summary>
        ''' Filled only by the Get...Array methods and matched index for index with the array last
        ''' returned. Step lengths and movement rates share this array, so each call replaces the
        ''' other's dates.
        ''' </summary>
        Friend ReadOnly Property FilterDatesStepLengthMoveRate() As Date()
            Get
                Return dtSLMRFilter
            End Get
        End Property
        Friend ReadOnly Property FilterDatesTurnAngle() As Date()
            Get
                Return dtTAFilter
            End Get
        End Property

        Friend Property UniqueID() As String
            Get
                Return sUID
            End Get
            Set(ByVal value As String)
                sUID = value
            End Set
        End Property

        Friend Sub AddCoordinate(ByVal X As Double, ByVal Y As Double, ByVal DateTime As Date, Optional ByVal Weight As Double = 1.0)
            ' Grows by INCR slots once the next index is past the end.
            If Cnt > dX.GetUpperBound(0) Then
                ReDim Preserve dX(dX.GetUpperBound(0) + INCR), dY(dY.GetUpperBound(0) + INCR), dtDT(dtDT.GetUpperBound(0) + INCR)
                If bWeights Then ReDim Preserve dW(dW.GetUpperBound(0) + INCR)
            End If
            dX(Cnt) = X : dY(Cnt) = Y : dtDT(Cnt) = DateTime
            bHasMoveParams = False
            If bWeights Then dW(Cnt) = Weight

            ' Keeps an already computed extent current; until the first extent request, min/max
            ' are left to CalcStats.
            If bHasStats Then
                If dX(Cnt) < XMin Then XMin = dX(Cnt)
                If dX(Cnt) > XMax Then XMax = dX(Cnt)
                If dY(Cnt) < YMin Then YMin = dY(Cnt)
                If dY(Cnt) > YMax Then YMax = dY(Cnt)
            End If

            Cnt += 1
        End Sub

        ''' <summary>
        ''' XYArray has one row per fix, X in column 0 and Y in column 1. DateTime needs an entry
        ''' for every row, and Weights does too when weights were enabled, or indexing throws.
        ''' </summary>
        Friend Sub AddCoordinates(ByVal XYArray As Double(,), ByVal DateTime As Date(), Optional ByVal Weights As Double() = Nothing)
            ' --- Weights are optional but are only added if bWeight was initiated as True
            For i As Integer = 0 To XYArray.GetUpperBound(0)
                If Cnt > dX.GetUpperBound(0) Then
                    ReDim Preserve dX(dX.GetUpperBound(0) + INCR), dY(dY.GetUpperBound(0) + INCR), dtDT(dtDT.GetUpperBound(0) + INCR)
                    If bWeights Then ReDim Preserve dW(dW.GetUpperBound(0) + INCR)
                End If
                dX(Cnt) = XYArray(i, 0) : dY(Cnt) = XYArray(i, 1) : dtDT(Cnt) = DateTime(i)
                bHasMoveParams = False
                If bWeights Then dW(Cnt) = Weights(i)

                If bHasStats Then
                    If dX(Cnt) < XMin Then XMin = dX(Cnt)
                    If dX(Cnt) > XMax Then XMax = dX(Cnt)
                    If dY(Cnt) < YMin Then YMin = dY(Cnt)
                    If dY(Cnt) > YMax Then YMax = dY(Cnt)
                End If

                Cnt += 1
            Next
        End Sub

        Friend Function ItemX(ByVal index As Integer) As Double
            ' Out-of-range indexes return 0.0, which cannot be told apart from a real zero
            ' coordinate.
            If index >= 0 AndAlso index < Cnt Then Return dX(index)
            Return 0.0
        End Function

        Friend Function ItemY(ByVal index As Integer) As Double
            If index >= 0 AndAlso index < Cnt Then Return dY(index)
            Return 0.0
        End Function

        Friend Function ItemDate(ByVal index As Integer) As Date
            If index >= 0 AndAlso index < Cnt Then Return dtDT(index)
            ' Nothing as a Date is Date.MinValue.
            Return Nothing
        End Function

        Friend Function ItemWeight(ByVal index As Integer) As Double
            If bWeights And index >= 0 AndAlso index < Cnt Then Return dW(index)
            ' Same as the default weight, so unweighted data reads as weight 1.
            Return 1.0
        End Function

        Friend Function Count() As Integer
            Return Cnt
        End Function

        ''' <summary>
        ''' With no fixes the extent is zero and bHasStats stays False, so it is computed again
        ''' after fixes are added.
        ''' </summary>
        Private Sub CalcStats()
            If Cnt = 0 Then
                XMin = 0 : XMax = 0 : YMin = 0 : YMax = 0
            Else
                XMin = dX(0) : XMax = dX(0) : YMin = dY(0) : YMax = dY(0)
                For i As Integer = 1 To Cnt - 1
                    ' --- x min/max
                    If dX(i) < XMin Then XMin = dX(i)
                    If dX(i) > XMax Then XMax = dX(i)
                    ' --- y min/max
                    If dY(i) < YMin Then YMin = dY(i)
                    If dY(i) > YMax Then YMax = dY(i)
                Next
                bHasStats = True
            End If
        End Sub

        ''' <summary>
        ''' Derives per-fix intervals, step lengths, turn angles and rates in stored order; at least
        ''' two fixes are needed because index 1 is read unconditionally. -999 marks undefined
        ''' values: the first fix has no backward interval or turn angle, the last has no forward
        ''' step, and a zero interval has no rate. Intervals are absolute seconds, so fixes out of
        ''' time order still give positive intervals. Example: fixes at 0 s, 60 s and 150 s with
        ''' steps of 30 m and 45 m give TimeIntvlF 60, 90, -999; TimeIntvlB -999, 60, 90; SL 30, 45,
        ''' -999; MR 0.5, 0.5, -999.
        ''' </summary>
        Friend Sub CalculateMovementParameters()
            ' ---------- Initialize arrays ----------
            ReDim TimeIntvlB(Cnt - 1), TimeIntvlF(Cnt - 1), SL(Cnt - 1), TA(Cnt - 1), MR(Cnt - 1)

            ' ---------- Calculate movement parameters ----------
            Dim dSL As Double, dMR As Double
            Dim i As Integer = 0
            Dim dTimeB As Double, dTimeF As Double = Math.Abs(DateDiff(DateInterval.Second, dtDT(i), dtDT(i + 1)))
            dSL = AOAnalysis.ModVectorTools.DistanceBetweenCoords(dX(i), dY(i), dX(i + 1), dY(i + 1))
            If dTimeF > 0 Then dMR = dSL / dTimeF Else dMR = -999.0
            TimeIntvlB(0) = -999.0
            TimeIntvlF(0) = dTimeF : SL(0) = dSL : TA(0) = -999.0 : MR(0) = dMR

            ' The forward interval of one fix becomes the backward interval of the next.
            dTimeB = dTimeF
            For i = 1 To Cnt - 2
                dTimeF = Math.Abs(DateDiff(DateInterval.Second, dtDT(i), dtDT(i + 1)))
                dSL = AOAnalysis.ModVectorTools.DistanceBetweenCoords(dX(i), dY(i), dX(i + 1), dY(i + 1))
                If dTimeF > 0 Then dMR = dSL / dTimeF Else dMR = -999.0
                ' TA(i) uses the previous, current and next fix, so only interior fixes get an
                ' angle.
                TimeIntvlB(i) = dTimeB : TimeIntvlF(i) = dTimeF : SL(i) = dSL : TA(i) = AOAnalysis.ModVectorTools.TurnAngle(dX(i - 1), dY(i - 1), dX(i), dY(i), dX(i + 1), dY(i + 1), False, -999.0) : MR(i) = dMR
                dTimeB = dTimeF
            Next
            i = Cnt - 1
            TimeIntvlB(i) = dTimeB : TimeIntvlF(i) = -999.0 : SL(i) = -999.0 : TA(i) = -999.0 : MR(i) = -999.0
            bHasMoveParams = True
        End Sub

        Friend Function ExtentXMin() As Double
            If Not bHasStats Then CalcStats()
            Return XMin
        End Function

        Friend Function ExtentXMax() As Double
            If Not bHasStats Then CalcStats()
            Return XMax
        End Function

        Friend Function ExtentYMin() As Double
            If Not bHasStats Then CalcStats()
            Return YMin
        End Function

        Friend Function ExtentYMax() As Double
            If Not bHasStats Then CalcStats()
            Return YMax
        End Function

        Friend Sub Clear()
            ' Resets to INCR + 1 slots regardless of the constructor's InitLength; the weight
            ' setting is kept.
            ReDim dX(INCR) : ReDim dY(INCR) : ReDim dtDT(INCR)
            bHasStats = False
            bHasMoveParams = False
            XMin = 0.0 : YMin = 0.0 : XMax = 0.0 : YMax = 0.0
            If bWeights Then ReDim dW(INCR)
            Cnt = 0
        End Sub

        ''' <summary>
        ''' Keeps fixes whose forward interval lies within the limits, both ends included; the date
        ''' kept is that of the step's start fix. The last fix carries -999 and drops out unless the
        ''' lower limit is at most -999. With limits 60 and 90, the example under
        ''' CalculateMovementParameters keeps both steps, 30 and 45.
        ''' </summary>
        Friend Function GetStepLengthArray(ByVal TimeIntvlLowerLimit As Integer, ByVal TimeIntvlUpperLimit As Integer) As Double()
            ' --- Filters the step length data according to user defined time interval in seconds (lower and upper limit intervals)
            ' --- ex: observations with lower limit and upper limit equal to 90 seconds (1.5 minutes) will be averaged.
            Dim returnArray(Cnt - 1) As Double : ReDim dtSLMRFilter(Cnt - 1)
            If Not bHasMoveParams Then CalculateMovementParameters()

            Dim j As Integer
            For i As Integer = 0 To Cnt - 1
                If TimeIntvlF(i) >= TimeIntvlLowerLimit AndAlso TimeIntvlF(i) <= TimeIntvlUpperLimit Then
                    returnArray(j) = SL(i)
                    dtSLMRFilter(j) = dtDT(i)
                    j += 1
                End If
            Next

            ' With no match j is 0 and both arrays become empty rather than Nothing.
            ReDim Preserve returnArray(j - 1)
            ReDim Preserve dtSLMRFilter(j - 1)

            Return returnArray
        End Function

        ''' <summary>
        ''' Same filter as GetStepLengthArray, returning rates; a zero-interval step passes a lower
        ''' limit of 0 and contributes -999.
        ''' </summary>
        Friend Function GetMovementRateArray(ByVal TimeIntvlLowerLimit As Integer, ByVal TimeIntvlUpperLimit As Integer) As Double()
            ' --- Filters the movement rate data according to user defined time interval in seconds (lower and upper limit intervals)
            ' --- ex: observations with lower limit and upper limit equal to 90 seconds (1.5 minutes) will be averaged.
            Dim returnArray(Cnt - 1) As Double : ReDim dtSLMRFilter(Cnt - 1)
            If Not bHasMoveParams Then CalculateMovementParameters()
            Dim j As Integer
            For i As Integer = 0 To Cnt - 1
                If TimeIntvlF(i) >= TimeIntvlLowerLimit AndAlso TimeIntvlF(i) <= TimeIntvlUpperLimit Then
                    returnArray(j) = MR(i)
                    dtSLMRFilter(j) = dtDT(i)
                    j += 1
                End If
            Next

            ReDim Preserve returnArray(j - 1)
            ReDim Preserve dtSLMRFilter(j - 1)

            Return returnArray
        End Function

        ''' <summary>
        ''' Only interior fixes are tested, and both the interval before and the interval after must
        ''' be within the limits. With limits 60 and 60, the middle fix of the example is dropped
        ''' because its forward interval is 90.
        ''' </summary>
        Friend Function GetTurnAngleArray(ByVal TimeIntvlLowerLimit As Integer, ByVal TimeIntvlUpperLimit As Integer) As Double()
            ' --- Filters the turn angle data according to user defined time interval in seconds (lower and upper limit intervals)
            ' --- ex: observations with lower limit and upper limit equal to 90 seconds (1.5 minutes) will be averaged.
            Dim returnArray(Cnt - 1) As Double : ReDim dtTAFilter(Cnt - 1)
            If Not bHasMoveParams Then CalculateMovementParameters()
            Dim j As Integer = 0
            For i As Integer = 1 To Cnt - 2
                If TimeIntvlF(i) >= TimeIntvlLowerLimit AndAlso TimeIntvlF(i) <= TimeIntvlUpperLimit AndAlso TimeIntvlB(i) >= TimeIntvlLowerLimit AndAlso TimeIntvlB(i) <= TimeIntvlUpperLimit Then
                    returnArray(j) = TA(i)
                    dtTAFilter(j) = dtDT(i)
                    j += 1
                End If
            Next

            ReDim Preserve returnArray(j - 1)
            ReDim Preserve dtTAFilter(j - 1)
            Return returnArray
        End Function
    End Class

#End Region

End Namespace
