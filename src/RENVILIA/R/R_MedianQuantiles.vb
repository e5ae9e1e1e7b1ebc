Imports System.Math

Namespace RENVILIA.R
    ''' <summary>
    ''' calculates the median and lower and upper quantiles.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class R_MedianQuantiles


        Inherits BTProgressMonitor

        Private med As Double
        Private Q1 As Double
        Private Q2 As Double
        ''' <summary>
        ''' LQ and UQ default to 0.25 and 0.75 until QuatileProbabilities is called.
        ''' </summary>
        Private LQ As Double = 0.25
        Private UQ As Double = 0.75
        ''' <summary>
        ''' NDV marks missing input values and is also what the getters return before a successful
        ''' Calculate.
        ''' </summary>
        Private NDV As Double = -999999999.0
        Private Calculated As Boolean = False

        Friend Sub New()
            If (G_RI Is Nothing) Then Me.ErrorCode = 1
        End Sub

        ''' <summary>
        ''' The no data value if missing data is present. (Default is -999999999.0).
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Property NoDataValue() As Double
            Get
                Return Me.NDV
            End Get
            Set(value As Double)
                Me.NDV = value
            End Set
        End Property

        ''' <summary>
        ''' Set the quantile probabilities (must be 0 to 1). Default is 0.25 to 0.75.
        ''' </summary>
        ''' <param name="LowerProb"></param>
        ''' <param name="UpperProb"></param>
        ''' <remarks></remarks>
        Friend Sub QuatileProbabilities(ByVal LowerProb As Double, ByVal UpperProb As Double)
            ' These values are not range-checked and are passed to R as given.
            Me.LQ = LowerProb
            Me.UQ = UpperProb
        End Sub

        ''' <summary>
        ''' The median.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property Median() As Double
            Get
                ' Calculated is cleared at the start of each Calculate and set only on success.
                If (Me.Calculated) Then
                    Return Me.med
                End If
                Return Me.NDV
            End Get
        End Property

        ''' <summary>
        ''' The lower quantile values.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property QuatileLower() As Double
            Get
                If (Me.Calculated) Then
                    Return Me.Q1
                End If
                Return Me.NDV
            End Get
        End Property

        ''' <summary>
        ''' The upper quantile values.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property QuatileUpper() As Double
            Get
                If (Me.Calculated) Then
                    Return Me.Q2
                End If
                Return Me.NDV
            End Get
        End Property

        ''' <summary>
        ''' Calculate the median and quantiles of the given data.
        ''' </summary>
        ''' <param name="arr">An n-length array.</param>
        ''' <remarks></remarks>
        Friend Sub Calculate(ByRef arr As Array)

            'return if null
            '
            Me.Calculated = False
            If (arr Is Nothing) Then Exit Sub
            ' Nothing or empty input leaves no valid results.
            If (arr.Length = 0) Then Exit Sub

            Dim a() As Double

            ' Values equal to NDV are set to NA in R and dropped by na.rm, so they do not affect
            ' the median or quantiles.
            Try

                'set symbol
                '
                If (Not G_RI.SetSymbol("x", arr, "")) Then Exit Sub

                'set nodata to NA
                '
                If (Not G_RI.EvaluateNoReturn("x[x==" & Me.NDV.ToString(System.Globalization.CultureInfo.InvariantCulture) & "] <- NA")) Then Exit Sub

                'calculate & get values
                '
                a = G_RI.Evaluate_VectorDouble("c(median(x, na.rm=T), quantile(x, na.rm=T, probs=c(" & Me.LQ.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & Me.UQ.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")))")

                ' Exactly three values are expected: the median, then the lower and upper
                ' quantiles. For x = 1..9 with probs 0.25 and 0.75 the result is 5, 3, 7.
                If (a Is Nothing) OrElse (a.GetUpperBound(0) <> 2) Then
                    Me.Calculated = False : Exit Sub
                End If

                'transfer results
                '
                Me.med = a(0) : Me.Q1 = a(1) : Me.Q2 = a(2)
                Me.Calculated = True

            Catch E As Exception
                ' In debug mode the error is shown and swallowed. Otherwise it is rethrown.
                G_ERROR = True
                If (G_DEBUG) Then
                    ShowErrorMessage(E)
                Else
                    Throw
                End If
            Finally

            End Try

        End Sub

    End Class

End Namespace
