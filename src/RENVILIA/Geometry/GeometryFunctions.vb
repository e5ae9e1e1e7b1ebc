Option Strict Off
Option Explicit On
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Geometry

Friend Module GeometryFunctions

    ''' <summary>
    ''' Returns the circle through three specified points (CircleThrough3Points) 
    ''' or, if the points are co-linear, then the smallest circle through two 
    ''' points (CircleThrough2Points).
    ''' </summary>
    Friend Function CircleThrough3Points(ByVal X1 As Double, ByVal Y1 As Double, _
            ByVal X2 As Double, ByVal Y2 As Double, _
            ByVal X3 As Double, ByVal Y3 As Double) As Circle
        ''//---------------------------------------------------------------------------------------
        ''//   Circle Through 3 Points
        ''//------------------------------------------------------------------
        'return_circle is what will be returned at the end of this function.
        'The return_circle variable is the circle which passes through points 
        '1,2,3 
        'this is a circle with center at "mid_point" and with a radius of "r"
        '
        '  References:
        ' 1) MathWorld: "Smallest Enclosing Circle" Site at:
        '  http://mathworld.wolfram.com/SmallestEnclosingCircle.html
        ' 2) On Computing Euclidean Geometric Objects.
        ' 3) Geometry in C, slightly modified.
        '
        'Code/Geometry Explanation/Procedure: This one is slightly more
        'involved than the 2 point determination since we first have to 
        'determine whether the three points are co-linear. When the three
        'points are co-linear the triangle they form has an area of 0, and
        'a circle through the three points does not exist.
        ''//------------------------------------------------------------------
        'If the three points are not co-linear then we need to find the 
        'circle which passes through the three points.
        'If they are co-linear then the circle returned
        'will be the one whose diameter is equal to the maximum distance
        'between the three points. 
        Dim pc As New Circle

        'check for 1 or 2 point circles
        'first check if any two of the points are the same
        If (((X1 = X2) And (Y1 = Y2)) Or ((X1 = X3) And (Y1 = Y3))) Or _
                 ((X2 = X3) And (Y2 = Y3)) Then
            'check if points 1 and 3 are on the SEC or not.
            If (X1 = X2) And (Y1 = Y2) Then
                ' Points 1 and 2 coincide, so points 1 and 3 define the circle. If all three
                ' coincide, the radius is 0.
                pc = CircleThrough2Points(X1, Y1, X3, Y3)
            Else
                ' Point 3 duplicates point 1 or point 2 here, so points 1 and 2 cover all three.
                pc = CircleThrough2Points(X1, Y1, X2, Y2)
            End If
            Return pc
            'Otherwise check if three points are on the same line or not.
        ElseIf PointsAreColinear(X1, Y1, X2, Y2, X3, Y3) Then
            Dim d_12 As Double
            Dim d_13 As Double
            Dim d_23 As Double
            'Get the distances between all the points
            d_12 = MathFunctions.DistanceBetweenPoints(X1, Y1, X2, Y2)
            ' Example: (0,0), (1,0) and (3,0) give distances 1, 3 and 2. Points 1 and 3 then form
            ' the diameter, giving centre (1.5, 0) and radius 1.5.
            d_13 = MathFunctions.DistanceBetweenPoints(X1, Y1, X3, Y3)
            d_23 = MathFunctions.DistanceBetweenPoints(X2, Y2, X3, Y3)
            'Calculate SEC as diameter the largest distance (chord) 
            '  between 2 pnts
            If d_12 > d_13 Then
                If d_12 > d_23 Then
                    pc = CircleThrough2Points(X1, Y1, X2, Y2)
                Else
                    pc = CircleThrough2Points(X2, Y2, X3, Y3)
                End If
            Else
                If d_13 > d_23 Then
                    pc = CircleThrough2Points(X1, Y1, X3, Y3)
                Else
                    pc = CircleThrough2Points(X2, Y2, X3, Y3)
                End If
            End If
            Return pc
        Else
            ' Solving for mid point and circle radius between 3 points
            Dim D_X_12 As Double
            Dim D_Y_12 As Double
            Dim D_X_13 As Double
            Dim D_Y_13 As Double
            Dim Norm_12 As Double
            Dim Norm_13 As Double
            Dim Det_X_Y As Double
            'get the distances between point X1 and X2
            D_X_12 = X2 - X1
            D_Y_12 = Y2 - Y1
            'get the distances between point X1 and X3
            D_X_13 = X3 - X1
            D_Y_13 = Y3 - Y1
            'Get the norms.
            Norm_12 = D_X_12 * (X1 + X2) + D_Y_12 * (Y1 + Y2)
            ' Norm_12 equals (X2² + Y2²) - (X1² + Y1²), and Norm_13 likewise; the centre lies
            ' where both perpendicular bisectors meet.
            Norm_13 = D_X_13 * (X1 + X3) + D_Y_13 * (Y1 + Y3)
            ' This is twice the cross product of the two sides and is zero only when the points
            ' lie on one line. Example: (0,0), (2,0) and (0,2) give norms 4 and 4 and a
            ' determinant of 8, so the centre is (1, 1) and the radius √2 ≈ 1.414.
            Det_X_Y = 2 * (D_X_12 * (Y3 - Y2) - D_Y_12 * (X3 - X2))
            'Center of circle
            pc.X = (D_Y_13 * Norm_12 - D_Y_12 * Norm_13) / Det_X_Y
            pc.Y = (D_X_12 * Norm_13 - D_X_13 * Norm_12) / Det_X_Y
            ' Doubles divide by zero without throwing, so in this case X and Y are already
            ' infinite or NaN and only the radius is set to 0.
            If Det_X_Y = 0 Then
                pc.Radius = 0
            Else
                'Radius
                pc.Radius = ((X1 - pc.X) ^ 2 + (Y1 - pc.Y) ^ 2) ^ 0.5
            End If
            Return pc
        End If
    End Function

    ''' <summary>
    ''' Returns the circle formed through two specified points; the circle's
    ''' diameter is equal to the distance between the two points.
    ''' </summary>
    Friend Function CircleThrough2Points(ByVal X1 As Double, ByVal Y1 As Double, _
            ByVal X2 As Double, ByVal Y2 As Double) As Circle
        ''//---------------------------------------------------------------
        ''//   Circle through 2 Points
        ''//---------------------------------------------------------------

        Dim cir2 As New Circle

        ' The centre is the midpoint and the radius is half the distance, so (0,0) and (4,0) give
        ' centre (2,0) and radius 2.
        cir2.X = (X1 + X2) / 2
        cir2.Y = (Y1 + Y2) / 2
        cir2.Radius = MathFunctions.DistanceBetweenPoints(X1, Y1, cir2.X, cir2.Y)

        Return cir2

    End Function

    ''' <summary>
    ''' Returns the distance between a point and a line (perpendicular shortest distance).
    ''' </summary>
    Friend Function DistanceFromPointToLine(ByVal PointX As Double, ByVal PointY As Double, _
            ByVal LineX1 As Double, ByVal LineY1 As Double, _
            ByVal LineX2 As Double, ByVal LineY2 As Double) As Double
        'Util function to calculate the shortest (perpendicular) distance between 
        'a pnt and a line.
        Dim LineDistance As Double
        Dim DistancePointToLine As Double
        ' If both line points coincide the length is 0 and the result is NaN.
        LineDistance = MathFunctions.DistanceBetweenPoints(LineX1, LineY1, LineX2, LineY2)
        ' The cross product divided by the squared length, then multiplied by the length, gives
        ' the distance to the infinite line through both points, not to the segment. Example:
        ' point (1,3) and line (0,0)-(4,0) give a cross product of magnitude 12, a length of 4 and
        ' a distance of 3.
        DistancePointToLine = ((LineY1 - PointY) * (LineX2 - LineX1) - _
            (LineX1 - PointX) * (LineY2 - LineY1)) / (LineDistance ^ 2)
        DistanceFromPointToLine = System.Math.Abs(DistancePointToLine) * LineDistance
    End Function

    ''' <summary>
    ''' Returns True if the specified points are co-linear.
    ''' </summary>
    Friend Function PointsAreColinear(ByVal X1 As Double, ByVal Y1 As Double, _
            ByVal X2 As Double, ByVal Y2 As Double, ByVal X3 As Double, _
            ByVal Y3 As Double) As Boolean
        Dim TrianglePointDistance As Double
        ' Only an exact zero counts as co-linear, so points off a line only by rounding return
        ' False. If points 1 and 2 coincide, 0 / 0 gives NaN and the result is False.
        TrianglePointDistance = ((Y1 - Y3) * (X2 - X1) - (X1 - X3) * (Y2 - Y1)) / _
            (MathFunctions.DistanceBetweenPoints(X1, Y1, X2, Y2) ^ 2)
        If TrianglePointDistance = 0 Then
            PointsAreColinear = True
        Else
            PointsAreColinear = False
        End If
    End Function
End Module

End Namespace
