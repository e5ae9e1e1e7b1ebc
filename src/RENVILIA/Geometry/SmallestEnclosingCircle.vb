Option Strict Off
Option Explicit On
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Geometry


''' <summary>
''' Defines a class defining the smallest enclosing circle of a set of XY points.
''' </summary>
Friend Class SmallestEnclosingCircle

    ''______________________________________________''
    '' Smallest Enclosing (or Minimum Bounding) 
    '' Circle Function
    ''______________________________________________''
    ''References:
    '' 1) MathWorld: "Smallest Enclosing Circle" site:
    ''  http://mathworld.wolfram.com/SmallestEnclosingCircle.html
    '' 2) On Computing Euclidean Geometric Objects.
    '' 3) Geometry in C.

    '  Constructor Data: Takes a 2xN array of XY point locations and calculates the 
    '  Smallest Enclosing Circle that contains all those locations.

    ''//-------------------------------------------------------------------------

    'Property variables:
    Private d(,) As Double      'XY data set defining circle
    Private Circ As Circle      'Active circle being interrogated
    ''' <summary>
    ''' Holds row indices of d in the order they are visited; d itself is never reordered.
    ''' </summary>
    Private RSA() As Integer
    ''' <summary>
    ''' Holds positions within RSA, not rows of d, so points are read as d(RSA(RSA2(k)), ...).
    ''' </summary>
    Private RSA2() As Integer


    ''' <summary>
    ''' Keeps a reference to the caller's array, so later changes by the caller are seen here. Each
    ''' row is a point: column 0 is X and column 1 is Y.
    ''' </summary>
    Friend Sub New(ByVal data(,) As Double)
        d = data
    End Sub

    ''' <summary>
    ''' Copies rows startindex to endindex inclusive into a new zero-based array, so 5 and 9 give
    ''' five rows. Only columns 0 and 1 are copied.
    ''' </summary>
    Friend Sub New(ByVal data(,) As Double, ByVal startindex As Integer, _
            ByVal endindex As Integer)
        Dim data_index As Long 'Temp variable
        Dim data_index_max As Long
        'Set the maximum index value for the for loop values
        data_index_max = endindex - startindex
        'Redim the data array to hold only the values needed
        'and load them into the data array.
        ReDim d(data_index_max, 1)
        For data_index = 0 To data_index_max
            d(data_index, 0) = data(startindex + _
                data_index, 0)
            d(data_index, 1) = data(startindex + _
                data_index, 1)
        Next
    End Sub

    '________________________________________________________________________________
    'Description:
    'Put the points of d() in a random order (RSA) and set the estimated circle to 
    'be the circle through the first two points. For all remaining points, test if
    'the point is in the estimated circle. If it is, continue testing. If it is not
    '(i.e. if it is violating the circle) then compute a new circle that has this 
    'point on its boundary (MiniDiscWithPoint).
    '_________________________________________________________________________________

    Private Sub MiniDisc()
        Dim i As Integer
        Dim Estimated_Circ As Circle
        ' Any exception ends the method without a message, leaving Circ as it was.
        Try
            'make sure we have more than 1 data point
            If d.GetLength(0) < 2 Then
                ' there is only one data point
                ' Smallest Enclosing Circle cannot be calculated. Check extent values.
                Exit Sub
            End If
            ' With two points, the circle that has them as its diameter is already the smallest.
            If d.GetLength(0) = 2 Then
                'we only have 2 pnts. The enclosing circle is simply the 
                '  circle whose diameter is the distance between these two pnts.
                Circ = CircleThrough2Points(d(0, 0), d(0, 1), d(1, 0), d(1, 1))
                Exit Sub
            End If
            'generate random series of points
            RSA = MathFunctions.GetRandomSeriesArray(d.GetLength(0), 0, d.GetUpperBound(0))
            'create an estimated circle based on the 
            '  first 2 points in the random series
            Estimated_Circ = CircleThrough2Points(d(RSA(0), 0), d(RSA(0), 1), _
                d(RSA(1), 0), d(RSA(1), 1))
            ' Starts at 2 because the first two points in RSA define the starting circle. A point
            ' outside it is passed on as i - 1, because MiniDiscWithPoint reads the outside point
            ' at RSA_index + 1.
            For i = 2 To d.GetLength(0) - 1
                'check if the point is inside our Circ
                If MathFunctions.DistanceBetweenPoints(Estimated_Circ.X, _
                        Estimated_Circ.Y, d(RSA(i), 0), d(RSA(i), 1)) > _
                        Estimated_Circ.Radius Then
                    'point lies outside the current Circ, so redefine Circ with this new point
                    Estimated_Circ = MiniDiscWithPoint(i - 1)
                End If
            Next
            Circ = Estimated_Circ
        Catch ex As Exception
        End Try
    End Sub

    '______________________________________________________________________________________________________
    'Description:
    'Put the points before the violating point in a random order (RSA2) and set the 
    'estimated circle to be the circle through the first of these points and the 
    'violating point. For all points, test if the point is in the estimated circle.
    'If it is not, compute a new circle that has this point and the violating 
    'point on its boundary (MiniDiscWith2Points). Return the estimated circle.
    '______________________________________________________________________________________________________
    Private Function MiniDiscWithPoint(ByVal RSA_index As Integer) As Circle
        Dim i As Integer
        Dim Estimated_Circ As New Circle
        ' Any exception returns the circle built so far, which may be the empty one created above.
        Try
            'generate random series array
            RSA2 = MathFunctions.GetRandomSeriesArray(RSA_index + 1, 0, RSA_index)
            'create a circle for the first 2 pnts in the subset
            Estimated_Circ = CircleThrough2Points(d(RSA(RSA2(0)), 0), d(RSA(RSA2(0)), 1), _
                d(RSA(RSA_index + 1), 0), d(RSA(RSA_index + 1), 1))
            ' Every circle here keeps RSA(RSA_index + 1) on its boundary. That point is passed on
            ' as a row of d, not as a position in RSA, because MiniDiscWith2Points indexes d with
            ' it directly.
            For i = 1 To RSA_index
                'check if the point is inside our Circ
                If MathFunctions.DistanceBetweenPoints(Estimated_Circ.X, Estimated_Circ.Y, _
                        d(RSA(RSA2(i)), 0), d(RSA(RSA2(i)), 1)) > Estimated_Circ.Radius Then
                    'point lies outside our circle
                    'so redefine circle with this new point
                    Estimated_Circ = MiniDiscWith2Points(i - 1, RSA(RSA_index + 1))
                End If
            Next
        Catch ex As Exception
        End Try
        Return Estimated_Circ
    End Function

    '________________________________________________________________________________
    'Description:
    'Put the points of the subset in a random order (RSA3) and set the estimated 
    'circle to be the circle that has the two fixed points as its diameter.
    'Each point found outside the circle gives a circle through it and both fixed points.
    'Return the estimated circle.
    '________________________________________________________________________________
    Private Function MiniDiscWith2Points(ByVal RSA_index As Integer, _
        ByVal FixedPnt1Index As Integer) As Circle

        Dim i As Integer
        ' Holds positions within RSA2, so a point is read through the chain d(RSA(RSA2(RSA3(k))),
        ' ...).
        Dim RSA3() As Integer
        Dim EstimatedCirc As New Circle
        ' Any exception returns the last circle built.
        Try
            'generate random series array
            RSA3 = MathFunctions.GetRandomSeriesArray(RSA_index + 1, 0, RSA_index)
            ' The starting circle has the point at RSA2 position RSA_index + 1 and row
            ' FixedPnt1Index of d as its diameter.
            EstimatedCirc = CircleThrough2Points(d(RSA(RSA2(RSA_index + 1)), 0), _
                d(RSA(RSA2(RSA_index + 1)), 1), d(FixedPnt1Index, 0), _
                d(FixedPnt1Index, 1))
            For i = 0 To RSA_index
                'redefine Circ
                If MathFunctions.DistanceBetweenPoints(EstimatedCirc.X, _
                    EstimatedCirc.Y, d(RSA(RSA2(RSA3(i))), 0), _
                    d(RSA(RSA2(RSA3(i))), 1)) > EstimatedCirc.Radius Then
                    ' Only the first point is replaced; the other two stay on every circle built
                    ' here.
                    EstimatedCirc = CircleThrough3Points(d(RSA(RSA2(RSA3(i))), 0), _
                        d(RSA(RSA2(RSA3(i))), 1), d(RSA(RSA2(RSA_index + 1)), 0), _
                        d(RSA(RSA2(RSA_index + 1)), 1), d(FixedPnt1Index, 0), _
                        d(FixedPnt1Index, 1))
                End If
            Next
        Catch ex As Exception
        End Try
        Return EstimatedCirc
    End Function

End Class

End Namespace
