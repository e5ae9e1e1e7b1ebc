' Keeps the barrier segments around one centre point for an angular line-of-sight sweep and finds
' which segment a ray from the centre hits first. SetCentreCoordinates and Radius must be set
' before segments are added, because the add methods measure bearings and distances from CX, CY.
' AddSegment, AddSegment2 and AddSourceVertexBarrier each store a segment in the parallel
' FX/FY/TX/TY arrays and insert its index into Order, sorted by the bearing of its From end. The
' sweep walks Order through ResetOrderedIndex and GetOrderedIndexAndIncrement. It seeds the
' nearest barrier on the zero bearing with InitializeSweepAt0, then calls CheckForIntersections
' after each reached point, reading the answer from the Closest fields.
Imports System.Math

Namespace RENVILIA.AOAnalysis
Friend Class VULineOfSight2DSegmentTracker
    ''' <summary>
    ''' Parallel arrays: segment k runs from (FX(k), FY(k)) to (TX(k), TY(k)). Only indices below
    ''' SegCnt are in use, and capacity grows in steps of N.
    ''' </summary>
    Friend FX() As Double
    Friend FY() As Double
    Friend TX() As Double
    Friend TY() As Double

    ''' <summary>
    ''' Order holds segment indices in ascending AngleF, so Order(0) is the segment whose From end
    ''' has the smallest bearing. AngleF(k) is indexed by segment, not by position in Order.
    ''' </summary>
    Friend Order() As Integer
    Friend SegCnt As Integer
    Friend AngleF() As Double

    ''' <summary>
    ''' Result of the last InitializeSweepAt0 or CheckForIntersections: the hit point, the To end of
    ''' the hit segment and its index. These are meaningful only while bHasClosest is True.
    ''' </summary>
    Friend ClosestX As Double
    Friend ClosestY As Double
    Friend ClosestToX As Double
    Friend ClosestToY As Double
    Friend bHasClosest As Boolean = False
    Friend ClosestIndex As Integer

    ''' <summary>
    ''' Set when a segment ending exactly on the centre is added. SOVFromAngle keeps the bearing of
    ''' that segment's far end, so a later segment starting at the centre can take it as its AngleF.
    ''' </summary>
    Private bSourceOnVertex As Boolean = False
    Private SOVFromAngle As Double
    ''' <summary>
    ''' Set by AddSourceVertexBarrier when the wedge at the centre wraps past bearing zero;
    ''' InitializeSweepAt0 then starts from the segment leaving the centre.
    ''' </summary>
    Private SOVCrossesZero As Boolean = False

    ''' <summary>
    ''' N is both the initial capacity and the growth step.
    ''' </summary>
    Private N As Integer

    Private dRadius As Double
    Private CX As Double
    Private CY As Double

    Friend NextOrderedIndex As Integer
    Friend Sub ResetOrderedIndex()
        NextOrderedIndex = 0
    End Sub
    ''' <summary>
    ''' Returns Order entries one per call, giving segment indices in sweep order. Once all SegCnt
    ''' are consumed it returns -999; e.g. with SegCnt = 3 the fourth call yields -999. The counter
    ''' keeps increasing on those calls.
    ''' </summary>
    Friend Function GetOrderedIndexAndIncrement() As Integer
        GetOrderedIndexAndIncrement = NextOrderedIndex
        NextOrderedIndex = NextOrderedIndex + 1
        If GetOrderedIndexAndIncrement > SegCnt - 1 Then
            Return -999
        End If
        GetOrderedIndexAndIncrement = Order(GetOrderedIndexAndIncrement)
    End Function

    ''' <summary>
    ''' StackSize must be at least 1: the arrays are sized N - 1 and grow by N, so with N = 0 they
    ''' could never hold a segment.
    ''' </summary>
    Friend Sub New(ByVal StackSize As Integer)
        N = StackSize
        ReDim FX(N - 1)
        ReDim FY(N - 1)
        ReDim TX(N - 1)
        ReDim TY(N - 1)
        ReDim Order(N - 1)
        ReDim AngleF(N - 1)
        SegCnt = 0
    End Sub
    Friend Sub SetCentreCoordinates(ByVal X As Double, ByVal Y As Double)
        CX = X
        CY = Y
    End Sub
    ''' <summary>
    ''' Length of the rays cast from the centre; segments beyond this distance are never hit.
    ''' </summary>
    Friend WriteOnly Property Radius() As Double
        Set(ByVal value As Double)
            dRadius = value
        End Set
    End Property

    ''' <summary>
    ''' Finds the segment first hit by the ray going from the centre toward +Y (bearing zero), so
    ''' the sweep knows the nearest barrier when it starts.
    ''' </summary>
    Friend Sub InitializeSweepAt0()
        Dim i As Integer
        Dim SegInt As New RENVILIA.Geometry.CGSegmentIntersection
        ' When a centre-vertex barrier wraps past zero, that barrier starts at the centre and
        ' blocks the zero ray, so the first segment beginning at the centre is taken at zero
        ' distance.
        If SOVCrossesZero Then
            For i = 0 To SegCnt - 1
                If FX(i) = CX And FY(i) = CY Then
                    ClosestY = CY
                    ClosestToX = TX(i)
                    ClosestToY = TY(i)
                    bHasClosest = True
                    ClosestIndex = i
                    Exit For
                End If
            Next

        Else
            For i = 0 To SegCnt - 1
                ' Only segments whose From end is at bearing 0 or above PI, and whose To end is
                ' below PI, can straddle the zero ray. E.g. From at 5.9 rad and To at 0.3 rad
                ' qualifies.
                If (AngleF(i) > PI Or AngleF(i) = 0) AndAlso Bearing(CX, CY, TX(i), TY(i), False) < PI Then
                    If FX(i) = CX And FY(i) = CY Then
                        ClosestY = CY
                        ClosestToX = TX(i)
                        ClosestToY = TY(i)
                        bHasClosest = True
                        ClosestIndex = i
                        Exit For
                    End If
                    ' The ray runs straight up from the centre, so the hit with the smallest Y is
                    ' the nearest one.
                    SegInt.IntersectSegments(CX, CY, CX, CY + dRadius, FX(i), FY(i), TX(i), TY(i))
                    If SegInt.bHasIntersection Then
                        If Not bHasClosest Then
                            ClosestY = SegInt.PointY
                            ClosestToX = TX(i)
                            ClosestToY = TY(i)
                            bHasClosest = True
                            ClosestIndex = i
                        ElseIf SegInt.PointY < ClosestY Then
                            ClosestY = SegInt.PointY

                            ClosestToX = TX(i)
                            ClosestToY = TY(i)
                            ClosestIndex = i
                        End If
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Casts a ray from the centre through the just-reached point (LastX, LastY) out to the radius.
    ''' It records the nearest segment crossed beyond that point, and is called after each vertex
    ''' the sweep reaches.
    ''' </summary>
    Friend Sub CheckForIntersections(ByVal LastX As Double, ByVal LastY As Double)
        Dim i As Integer
        Dim Ang2 As Double

        bHasClosest = False
        Dim SegInt As New Geometry.CGSegmentIntersection
        Ang2 = Bearing(CX, CY, LastX, LastY, False)
        Dim D2, D As Double
        ' NX, NY is the point dRadius along bearing Ang2, with bearing 0 along +Y and increasing
        ' toward +X.
        Dim NX As Double = CX + dRadius * Math.Sin(Ang2)
        Dim NY As Double = CY + dRadius * Math.Cos(Ang2)
        For i = 0 To SegCnt - 1
            ' This skips the segments that end or start at the point just reached, so the sweep
            ' does not hit the vertex it came from, nor (by rounding) a segment along the ray.
            If Not (LastX = TX(i) And LastY = TY(i)) And Not (LastX = FX(i) And LastY = FY(i)) Then
                ' Segments leaving the centre are not intersected. One pointing exactly along the
                ' ray counts as a hit at the centre itself and ends the search.
                If CX = FX(i) And CY = FY(i) Then
                    'This is when the source is on a vertex but not on the vertex of the last segment added
                    If Ang2 = AngleF(i) Then
                        'Then if the last point added is not the closet of the segments with the same angle, don't check for intersects, the segments do not intersect anything
                        'this is counterintuitive, but think about 45 degree rays, just 2 points within the 45 degree vector will miss everything. Also there are no eye viewpoints of 45 degrees
                        ClosestIndex = i
                        ClosestX = CX
                        ClosestY = CY
                        ClosestToX = TX(i)
                        ClosestToY = TY(i)
                        bHasClosest = True '(does not need to be rechecked, clockwise walk around ensures it is closest of ties
                        Exit For
                    End If
                ElseIf CX = TX(i) And CY = TY(i) Then
                    'Do nothing, when the other vertex is the source have a 0 'Angf'
                Else
                    SegInt.IntersectSegments(CX, CY, NX, NY, FX(i), FY(i), TX(i), TY(i))
                    ' Only hits beyond the point just reached count: a barrier along the ray is
                    ' not hit (collinear segments do not intersect), and a nearer hit would send
                    ' the sweep back.
                    If SegInt.bHasIntersection AndAlso DistanceBetweenCoords(CX, CY, SegInt.PointX, SegInt.PointY) > DistanceBetweenCoords(CX, CY, LastX, LastY) Then
                        ' D holds the distance of the best hit so far. A later hit replaces it
                        ' only when strictly nearer, so on ties the lower index wins.
                        If Not bHasClosest Then
                            ClosestIndex = i
                            ClosestX = SegInt.PointX
                            ClosestY = SegInt.PointY
                            ClosestToX = TX(i)
                            ClosestToY = TY(i)
                            D = DistanceBetweenCoords(CX, CY, ClosestX, ClosestY)
                            bHasClosest = True
                        Else
                            D2 = DistanceBetweenCoords(CX, CY, SegInt.PointX, SegInt.PointY)
                            If D2 < D Then
                                ClosestIndex = i
                                ClosestX = SegInt.PointX
                                ClosestY = SegInt.PointY
                                ClosestToX = TX(i)
                                ClosestToY = TY(i)
                                D = D2
                            End If

                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Clears the segments and source-vertex state, but keeps the centre, radius, growth step and
    ''' Closest fields.
    ''' </summary>
    Friend Sub Reset()
        ReDim FX(N - 1)
        ReDim FY(N - 1)
        ReDim TX(N - 1)
        ReDim TY(N - 1)
        ReDim Order(N - 1)
        ReDim AngleF(N - 1)
        SegCnt = 0
        bSourceOnVertex = False
        SOVFromAngle = 0
        SOVCrossesZero = False
    End Sub
    ''' <summary>
    ''' Adds a barrier segment and keeps Order sorted. Zero-length segments are ignored. A segment
    ''' ending on the centre is not stored but records its far bearing. A segment with positive
    ''' TurnAngle (From end, via centre, to To end) is dropped, so only one orientation is kept.
    ''' </summary>
    Friend Sub AddSegment(ByVal FromX As Double, ByVal FromY As Double, ByVal ToX As Double, ByVal ToY As Double)
        Dim i As Integer
        Dim Ang2 As Double
        If FromX = ToX And FromY = ToY Then
            Exit Sub
        End If
        If CX = ToX And CY = ToY Then
            bSourceOnVertex = True
            SOVFromAngle = Bearing(CX, CY, FromX, FromY, False)
            Exit Sub
        End If

        Try
            If TurnAngle(FromX, FromY, CX, CY, ToX, ToY, False, 0) > 0 Then
                Exit Sub
            End If
            Dim Tmp As Integer

            ' Grows every parallel array by N when full; e.g. N = 10 and SegCnt = 10 gives a new
            ' upper bound of 19.
            If SegCnt > FX.GetUpperBound(0) Then
                Tmp = FX.GetUpperBound(0) + N
                ReDim Preserve FX(Tmp)
                ReDim Preserve FY(Tmp)
                ReDim Preserve TX(Tmp)
                ReDim Preserve TY(Tmp)
                ReDim Preserve Order(Tmp)
                ReDim Preserve AngleF(Tmp)
            End If
            FX(SegCnt) = FromX
            FY(SegCnt) = FromY
            TX(SegCnt) = ToX
            TY(SegCnt) = ToY

            If CX = FromX And CY = FromY Then
                AngleF(SegCnt) = SOVFromAngle
            Else
                AngleF(SegCnt) = Bearing(CX, CY, FX(SegCnt), FY(SegCnt), False)
            End If


            Ang2 = AngleF(SegCnt)
            If SegCnt = 0 Then
                Order(0) = 0
            Else
                ' Insertion finds the first position whose bearing is larger, or equal with a
                ' farther From end, shifts the tail right by one and writes the new index there.
                ' If nothing qualifies, the loop ends with i = SegCnt and the index is appended.
                ' E.g. with Order bearings 0.5 and 1.2, a new 0.8 stops at i = 1: Order(1) moves
                ' to Order(2), and Order(1) gets the new index.
                For i = 0 To SegCnt - 1
                    If AngleF(Order(i)) = Ang2 Then
                        If DistanceBetweenCoords(CX, CY, FX(SegCnt), FY(SegCnt)) < DistanceBetweenCoords(CX, CY, FX(Order(i)), FY(Order(i))) Then
                            For Tmp = 0 To SegCnt - 1 - i
                                Order(SegCnt - Tmp) = Order(SegCnt - Tmp - 1)
                            Next
                            Exit For
                        Else
                            'We are not closer, it's in the same segment
                        End If
                    ElseIf AngleF(Order(i)) > Ang2 Then
                        For Tmp = 0 To SegCnt - 1 - i
                            Order(SegCnt - Tmp) = Order(SegCnt - Tmp - 1)
                        Next
                        Exit For
                    End If
                Next
                Order(i) = SegCnt
            End If
            SegCnt = SegCnt + 1
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds the barrier formed when the centre lies on a vertex. The stored segment starts at the
    ''' centre and ends at one neighbour, while AngleF is the bearing of the other neighbour, chosen
    ''' by bClockwise. If the end neighbour's bearing is below AngleF, the wedge wraps past zero.
    ''' </summary>
    Friend Sub AddSourceVertexBarrier(ByVal FromX As Double, ByVal FromY As Double, ByVal ToX As Double, ByVal ToY As Double, ByVal bClockwise As Boolean)
        Dim i, Tmp As Integer
        Dim Ang2 As Double


        If SegCnt > FX.GetUpperBound(0) Then
            Tmp = FX.GetUpperBound(0) + N
            ReDim Preserve FX(Tmp)
            ReDim Preserve FY(Tmp)
            ReDim Preserve TX(Tmp)
            ReDim Preserve TY(Tmp)
            ReDim Preserve Order(Tmp)
            ReDim Preserve AngleF(Tmp)
        End If
        If bClockwise Then
            FX(SegCnt) = CX
            FY(SegCnt) = CY
            TX(SegCnt) = FromX
            TY(SegCnt) = FromY

            AngleF(SegCnt) = Bearing(CX, CY, ToX, ToY, False)
            If Bearing(CX, CY, FromX, FromY, False) < AngleF(SegCnt) Then
                SOVCrossesZero = True
            End If
        Else
            FX(SegCnt) = CX
            FY(SegCnt) = CY
            TX(SegCnt) = ToX
            TY(SegCnt) = ToY
            AngleF(SegCnt) = Bearing(CX, CY, FromX, FromY, False)
            If Bearing(CX, CY, ToX, ToY, False) < AngleF(SegCnt) Then
                SOVCrossesZero = True
            End If
        End If

        Ang2 = AngleF(SegCnt)
        If SegCnt = 0 Then
            Order(0) = 0
        Else
            For i = 0 To SegCnt - 1
                ' Using >= places this barrier before any segment with the same bearing, so the
                ' sweep reaches it first.
                If AngleF(Order(i)) >= Ang2 Then
                    For Tmp = 0 To SegCnt - 1 - i
                        Order(SegCnt - Tmp) = Order(SegCnt - Tmp - 1)
                    Next
                    Exit For
                End If
            Next
            Order(i) = SegCnt
        End If
        SegCnt = SegCnt + 1
    End Sub
    ''' <summary>
    ''' Like AddSegment, but a segment with positive TurnAngle is stored reversed instead of
    ''' dropped, so each stored segment has the same orientation about the centre. Ends on the
    ''' centre get no special handling.
    ''' </summary>
    Friend Sub AddSegment2(ByVal FromX As Double, ByVal FromY As Double, ByVal ToX As Double, ByVal ToY As Double)
        Dim i As Integer
        Dim Ang2, Dist2 As Double
        Dim bFlipped As Boolean = False
        If FromX = ToX AndAlso FromY = ToY Then
            Exit Sub
        End If

        Try
            If TurnAngle(FromX, FromY, CX, CY, ToX, ToY, False, 0) > 0 Then
                bFlipped = True
            End If
            Dim Tmp As Integer

            If SegCnt > FX.GetUpperBound(0) Then
                Tmp = FX.GetUpperBound(0) + N
                ReDim Preserve FX(Tmp)
                ReDim Preserve FY(Tmp)
                ReDim Preserve TX(Tmp)
                ReDim Preserve TY(Tmp)
                ReDim Preserve Order(Tmp)
                ReDim Preserve AngleF(Tmp)
            End If
            If bFlipped Then
                FX(SegCnt) = ToX
                FY(SegCnt) = ToY
                TX(SegCnt) = FromX
                TY(SegCnt) = FromY
            Else
                FX(SegCnt) = FromX
                FY(SegCnt) = FromY
                TX(SegCnt) = ToX
                TY(SegCnt) = ToY
            End If
            AngleF(SegCnt) = Bearing(CX, CY, FX(SegCnt), FY(SegCnt), False)

            Ang2 = AngleF(SegCnt)
            If SegCnt = 0 Then
                Order(0) = 0
            Else
                For i = 0 To SegCnt - 1
                    ' Equal bearings are ordered by the distance of the From end, then by the
                    ' distance of the To end. A new segment equal on both goes after the existing
                    ' ones.
                    If AngleF(Order(i)) = Ang2 Then
                        Dist2 = (DistanceBetweenCoords(CX, CY, FX(SegCnt), FY(SegCnt)) - DistanceBetweenCoords(CX, CY, FX(Order(i)), FY(Order(i))))
                        If Dist2 < 0 Then
                            'Then we are closer than the other
                            For Tmp = 0 To SegCnt - 1 - i
                                Order(SegCnt - Tmp) = Order(SegCnt - Tmp - 1)
                            Next
                            'Exit to embedded segment search.
                            Exit For
                        ElseIf Dist2 = 0 Then
                            'Check the open vertex
                            If DistanceBetweenCoords(CX, CY, TX(SegCnt), TY(SegCnt)) < DistanceBetweenCoords(CX, CY, TX(Order(i)), TY(Order(i))) Then
                                For Tmp = 0 To SegCnt - 1 - i
                                    Order(SegCnt - Tmp) = Order(SegCnt - Tmp - 1)
                                Next
                                Exit For
                            End If
                        End If
                    ElseIf AngleF(Order(i)) > Ang2 Then
                        For Tmp = 0 To SegCnt - 1 - i
                            Order(SegCnt - Tmp) = Order(SegCnt - Tmp - 1)
                        Next
                        Exit For
                    End If
                Next
                Order(i) = SegCnt
            End If
            SegCnt = SegCnt + 1
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub
End Class
End Namespace
