Namespace RENVILIA.Geometry
Friend Class CGPointInPolygonTest


    Public Sub New()

    End Sub

    Friend Function IsPointInPolygon(ByVal X As Double, ByVal Y As Double, _
                                     ByRef Coords(,) As Double, _
                                     Optional ByVal OnEdgeIsOut As Boolean = True) As Boolean

        Dim wn As Integer     'Winding Number
        Dim pd As New CGPointSegmentDistance()

        For I As Integer = 0 To (Coords.GetUpperBound(0) - 1)

            If (X = Coords(I, 0) AndAlso Y = Coords(I, 1)) OrElse _
                pd.DistanceFromPointToSegment(X, Y, _
                                            Coords(I, 0), Coords(I, 1), _
                                            Coords(I + 1, 0), Coords(I + 1, 1)) < 0.000001 Then

                Return Not OnEdgeIsOut

            End If

            ' Half-open rule: an edge counts upward when start Y <= Y < end Y, and downward when
            ' end Y <= Y < start Y. This way a vertex at exactly height Y is counted once and
            ' horizontal edges never count. For the unit square and (0.5, 0.5), only edge
            ' (1,0)→(1,1) counts, so wn is 1 and the point is inside.
            If Coords(I, 1) <= Y Then
                'Start y <= P.y
                If Coords(I + 1, 1) > Y Then
                    '  An upward crossing
                    If IsLeft(Coords(I, 0), Coords(I, 1), Coords(I + 1, 0), Coords(I + 1, 1), X, Y) > 0 Then
                        '    P left of edge
                        wn = wn + 1
                        '    have  a valid up intersect
                    End If
                End If
            Else
                '  start y > P.y (no test needed)
                If Coords(I + 1, 1) <= Y Then
                    '  a downward crossing
                    If IsLeft(Coords(I, 0), Coords(I, 1), Coords(I + 1, 0), Coords(I + 1, 1), X, Y) < 0 Then
                        '  P right of edge
                        wn = wn - 1
                        '  have  a valid down intersect
                    End If
                End If
            End If
        Next I

        If wn = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Gives twice the signed area of P1, P2, P3. It is positive when P3 lies left of the directed
    ''' line P1→P2, negative when right, and zero when collinear; for example, IsLeft(0,0, 1,0, 0,1)
    ''' = 1.
    ''' </summary>
    Private Function IsLeft(ByVal X1 As Double, ByVal Y1 As Double, _
                            ByVal X2 As Double, ByVal Y2 As Double, _
                            ByVal X3 As Double, ByVal Y3 As Double) As Double

        Return (X2 - X1) * (Y3 - Y1) - (X3 - X1) * (Y2 - Y1)

    End Function

End Class
End Namespace
