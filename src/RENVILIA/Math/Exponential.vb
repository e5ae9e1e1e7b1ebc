' Draws exponential random values by inverse transform: the negative log of a uniform draw from
' G_MASTER_RANDOM, scaled by b, so b is the mean of the values.
Namespace RENVILIA.Math
Friend Class Exponential

    Private b As Double
    Private dp As Integer
    Private lc As Integer
    Private MAX_ATTEMPTS As Integer = 1000000

    Friend Sub New(ByVal param_b As Double)
        b = param_b
    End Sub

    Friend Function NextValue() As Double
        Return -(b * System.Math.Log(G_MASTER_RANDOM.NextDouble))
    End Function
    ''' <summary>
    ''' Uses the same formula with the argument in place of b, so the argument also acts as the
    ''' mean.
    ''' </summary>
    Friend Function NextValue(ByVal rate As Double) As Double
        Return -(rate * System.Math.Log(G_MASTER_RANDOM.NextDouble))
    End Function


    ''' <summary>
    ''' Fills an array with n draws; an n of 0 gives an empty array.
    ''' </summary>
    Friend Function GetDblArray(ByVal n As Integer) As System.Array
        Dim arr(n - 1) As Double
        Dim C As Integer
        For C = 0 To n - 1
            arr(C) = NextValue()
        Next C
        Return arr
    End Function
End Class
End Namespace
