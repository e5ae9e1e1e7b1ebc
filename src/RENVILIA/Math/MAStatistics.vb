Namespace RENVILIA.Math
    ''' <summary>
    ''' Summary statistics of an array of numbers of any rank and numeric type. Values equal to
    ''' NoDataValue are left out; setting NoDataValue recalculates the last input. Variance is the
    ''' sample variance (n - 1; 0 for a single value). When calcMedianQuantiles is True the median
    ''' and the alpha and 1 - alpha quantiles are found as R's quantile() does by default (type 7):
    ''' alpha is one tail, so the 0.025 every caller passes gives the 2.5% and 97.5% quantiles that
    ''' they write as CILOWER and CIUPPER. Results that were not calculated, and all but Count and
    ''' Sum when no value is left, return NoDataValue.
    ''' </summary>
    Friend Class MAStatistics
        Private Data As Array
        Private bMedQ As Boolean
        Private dAlpha As Double
        Private NDV As Double = SE_NODATAVALUE
        Private n As Integer
        Private dSum, dMean, dMin, dMax, dVar, dMed, dQL, dQU As Double

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal values As Array, ByVal calcMedianQuantiles As Boolean, ByVal alpha As Double)
            InputData(values, calcMedianQuantiles, alpha)
        End Sub

        Friend Sub InputData(ByVal values As Array, ByVal calcMedianQuantiles As Boolean, ByVal alpha As Double)
            Data = values
            bMedQ = calcMedianQuantiles
            dAlpha = alpha
            Calculate()
        End Sub

        Friend Property NoDataValue() As Double
            Get
                Return NDV
            End Get
            Set(ByVal value As Double)
                NDV = value
                Calculate()
            End Set
        End Property

        Private Sub Calculate()
            Dim v As New List(Of Double)
            If Data IsNot Nothing Then
                For Each o As Object In Data
                    If CDbl(o) <> NDV Then v.Add(CDbl(o))
                Next
            End If
            n = v.Count
            dSum = 0
            dVar = 0
            If n = 0 Then Exit Sub
            dMin = v(0)
            dMax = v(0)
            For Each d As Double In v
                dSum += d
                If d < dMin Then dMin = d
                If d > dMax Then dMax = d
            Next
            dMean = dSum / n
            For Each d As Double In v
                dVar += (d - dMean) ^ 2
            Next
            If n > 1 Then dVar /= (n - 1)
            If bMedQ Then
                v.Sort()
                dMed = Quantile(v, 0.5)
                dQL = Quantile(v, dAlpha)
                dQU = Quantile(v, 1 - dAlpha)
            End If
        End Sub

        ' R's type 7: linear interpolation between the sorted values at (n - 1) * p.
        Private Function Quantile(ByVal sorted As List(Of Double), ByVal p As Double) As Double
            Dim h As Double = (sorted.Count - 1) * p
            Dim lo As Integer = CInt(System.Math.Floor(h))
            If lo + 1 >= sorted.Count Then Return sorted(lo)
            Return sorted(lo) + (h - lo) * (sorted(lo + 1) - sorted(lo))
        End Function

        Friend ReadOnly Property Count() As Integer
            Get
                Return n
            End Get
        End Property

        Friend ReadOnly Property Sum() As Double
            Get
                Return dSum
            End Get
        End Property

        Friend ReadOnly Property Mean() As Double
            Get
                If n = 0 Then Return NDV
                Return dMean
            End Get
        End Property

        Friend ReadOnly Property Minimum() As Double
            Get
                If n = 0 Then Return NDV
                Return dMin
            End Get
        End Property

        Friend ReadOnly Property Maximum() As Double
            Get
                If n = 0 Then Return NDV
                Return dMax
            End Get
        End Property

        Friend ReadOnly Property Variance() As Double
            Get
                If n = 0 Then Return NDV
                Return dVar
            End Get
        End Property

        Friend ReadOnly Property StdDev() As Double
            Get
                If n = 0 Then Return NDV
                Return System.Math.Sqrt(dVar)
            End Get
        End Property

        Friend ReadOnly Property StdErr() As Double
            Get
                If n = 0 Then Return NDV
                Return System.Math.Sqrt(dVar / n)
            End Get
        End Property

        Friend ReadOnly Property Median() As Double
            Get
                If n = 0 OrElse Not bMedQ Then Return NDV
                Return dMed
            End Get
        End Property

        Friend ReadOnly Property QuantileLower() As Double
            Get
                If n = 0 OrElse Not bMedQ Then Return NDV
                Return dQL
            End Get
        End Property

        Friend ReadOnly Property QuantileUpper() As Double
            Get
                If n = 0 OrElse Not bMedQ Then Return NDV
                Return dQU
            End Get
        End Property
    End Class
End Namespace
