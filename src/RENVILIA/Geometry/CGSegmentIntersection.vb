' Intersects segment P1P2 with segment P3P4 by solving for Ua along the first and Ub along the
' second. It reports an intersection only when both lie in [0, 1], endpoints included. For
' (0,0)-(2,2) against (0,2)-(2,0), Denominator is 8, Ua and Ub are 0.5, and the point is (1, 1).
Namespace RENVILIA.Geometry
Friend Class CGSegmentIntersection

    Friend PointX As Double
    Friend PointY As Double
    Friend bHasIntersection As Boolean = False

    Public Sub New()

    End Sub

    Friend Function IntersectSegments(ByVal X1 As Double, ByVal Y1 As Double, _
                                      ByVal X2 As Double, ByVal Y2 As Double, _
                                      ByVal X3 As Double, ByVal Y3 As Double, _
                                      ByVal X4 As Double, ByVal Y4 As Double) As Boolean


        Me.bHasIntersection = False

        Dim Denominator As Double
        Dim Numerator As Double

        Denominator = X1 * (Y4 - Y3) + X2 * (Y3 - Y4) + X4 * (Y2 - Y1) + X3 * (Y1 - Y2)

        ' Zero means parallel, collinear or zero-length segments; PointX and PointY then keep
        ' values from an earlier call.
        If Denominator = 0 Then
            Return False
        End If

        Numerator = X1 * (Y4 - Y3) + X3 * (Y1 - Y4) + X4 * (Y3 - Y1)

        Dim Ua As Double = Numerator / Denominator

        Numerator = -(X1 * (Y3 - Y2) + X2 * (Y1 - Y3) + X3 * (Y2 - Y1))

        Dim Ub As Double = Numerator / Denominator

        ' The point is written before the range check, so it holds the crossing of the infinite
        ' lines even when False is returned.
        Me.PointX = X1 + Ua * (X2 - X1)
        Me.PointY = Y1 + Ua * (Y2 - Y1)

        If Ua >= 0 AndAlso Ua <= 1 AndAlso _
            Ub >= 0 AndAlso Ub <= 1 Then
            Me.bHasIntersection = True
            Return True
        Else
            Return False
        End If

    End Function

End Class
End Namespace
