' Draws random values from a Cauchy distribution with scale b and median m, using the shared
' generator G_MASTER_RANDOM. The two-argument constructor turns on inverse-CDF sampling over a
' very wide window around the median. The four-argument constructor leaves useInverse False, so
' NextValue uses rejection sampling restricted to the given limits.
Namespace RENVILIA.Math
Friend Class Cauchy

    Private b As Double
    Private m As Double
    Private r As Double
    Private dm As Double
    Private llim As Double
    Private ulim As Double
    Private range As Double
    Private dp As Integer
    Private lc As Integer
    Private useInverse As Boolean
    Private MAX_ATTEMPTS As Integer = 1000000

    Friend Sub New(ByVal param_b As Double, ByVal param_median As Double)
        b = param_b
        m = param_median
        dm = Density(m)
        llim = m - 1000000000000000.0
        ulim = m + 1000000000000000.0
        useInverse = True
        range = ulim - llim
    End Sub
    Friend Sub New(ByVal param_b As Double, ByVal param_median As Double, ByVal lowerlim As Double, ByVal upperlim As Double)
        b = param_b
        m = param_median
        dm = Density(m)
        llim = lowerlim
        ulim = upperlim
        range = ulim - llim
    End Sub
    ''' <summary>
    ''' Without explicit limits the inverse CDF over llim..ulim is used; otherwise this is
    ''' rejection sampling. A candidate drawn uniformly over llim..ulim is kept with
    ''' probability Density(r)/dm. Because dm is the peak density at the median, that ratio never
    ''' exceeds 1.
    ''' </summary>
    Friend Function NextValue() As Double
        Dim U_1 As Double
        Dim U_2 As Double
        lc = 0
        ' The uniform draw is spread over the arc between the angles of the two limits and mapped
        ' back with Tan, which keeps r inside llim..ulim. For m 0, b 1 and the default window, the
        ' angles are near -PI/2 and PI/2, so a draw of 0.75 gives an angle of PI/4 and r equal to
        ' 1.
        If useInverse Then
            Dim a1 As Double = System.Math.Atan((llim - m) / b)
            Dim a2 As Double = System.Math.Atan((ulim - m) / b)
            r = m + b * System.Math.Tan(a1 + G_MASTER_RANDOM.NextDouble * (a2 - a1))
            Return r
        End If
        Do
            r = (G_MASTER_RANDOM.NextDouble * range) + llim
            U_2 = Density(r)
            U_1 = (G_MASTER_RANDOM.NextDouble * dm)
            If U_1 < U_2 Then
                NextValue = r
                Exit Do
            End If
            lc += 1
            ' The acceptance rate falls as the window widens relative to b. For m 0, b 1 and
            ' limits 0 to 100, about 1.6 percent of candidates are kept, so very wide limits can
            ' reach MAX_ATTEMPTS.
            If lc > MAX_ATTEMPTS Then
                Dim ex As New System.Exception("Maximum number of attempts exceeded (Cauchy.NextValue)")
                Throw ex
            End If
        Loop
    End Function

    ''' <summary>
    ''' Cauchy density; its peak, at x equal to m, is 1/(PI*b), which is the value held in dm.
    ''' </summary>
    Private Function Density(ByVal x As Double) As Double
        Density = (1.0 / System.Math.PI) * (b / ((x - m) ^ 2 + b ^ 2))
    End Function

End Class
End Namespace
