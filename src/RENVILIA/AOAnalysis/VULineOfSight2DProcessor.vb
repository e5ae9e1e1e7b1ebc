' Builds the outline of the area visible from a source point, bounded by a circle of the set
' radius and by barrier edges, as an ordered list of X/Y vertices. Callers set the source point
' and radius, which are also passed to the segment tracker, and optionally the spacing and flags;
' they then feed barrier coordinate arrays through AddBarrierCoords, call Calculate, and read
' ResultVisibilityCoords. Calculate sweeps bearings from 0 to 2π over the tracker's segments in
' the tracker's order. It alternates between following the nearest segment and adding arc points
' on the circle where nothing blocks the view, collecting everything in VisX/VisY with VisCnt as
' the count. A point at bearing a lies at (SourceX + r·sin a, SourceY + r·cos a), so bearing 0
' points along +Y.
Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.Geometry

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Progress and status text go through the inherited InformProgress and StatusMessage while
''' Calculate runs.
''' </summary>
Friend Class VULineOfSight2DProcessor

    Inherits BTProgressMonitor

    Private dRadius As Double
    ''' <summary>
    ''' Angle step in radians between arc points, set in Calculate as Atan(spacing / radius);
    ''' spacing 100 and radius 1000 give about 0.0997, so a full circle gets about 64 points.
    ''' </summary>
    Private dRadialInvl As Double

    ''' <summary>
    ''' Desired distance between neighbouring arc points; only read when Calculate derives the angle
    ''' step.
    ''' </summary>
    Private dRadialSpacing As Double = 100
    ''' <summary>
    ''' When True no arc points are added, so with no barriers the outline stays empty and
    ''' ResultVisibilityCoords returns Nothing.
    ''' </summary>
    Private bOmitRadialCoordinates As Boolean = False
    Private bIncludeParallelCoordinates As Boolean = False

    ''' <summary>
    ''' Compared by exact equality with barrier vertices and outline points, with no tolerance.
    ''' </summary>
    Private SourceX As Double, SourceY As Double

    ''' <summary>
    ''' Holds the barrier segments and the sweep state; SetSourcePoint and the Radius setter forward
    ''' their values to it.
    ''' </summary>
    Private ST As New VULineOfSight2DSegmentTracker(1000)
    ''' <summary>
    ''' Barrier vertices weighted by their bearing from the source; created only by the
    ''' IncludeParallelCoordinates setter and read only when that flag is True.
    ''' </summary>
    Private CC As UTCoordinateCollection
    Private bClockwise As Boolean

    ''' <summary>
    ''' Outline under construction; VisCnt counts the filled entries, and capacity grows by ReDim
    ''' Preserve, so the upper bound usually exceeds the count.
    ''' </summary>
    Private VisX() As Double
    Private VisY() As Double
    ' temporary lists for recording barriers, to draw red lines on screen show
    Private BlX() As Double
    Private BlY() As Double
    Private VisCnt As Integer, BlCnt As Integer

    Private VisCoords(,) As Double
    Private BlCoords(,) As Double
    ''' <summary>
    ''' Call before AddBarrierCoords, which compares every vertex to the source to decide how an
    ''' edge is added to the tracker.
    ''' </summary>
    Friend Sub SetSourcePoint(ByVal X As Double, ByVal Y As Double)

        SourceX = X
        SourceY = Y

        ST.SetCentreCoordinates(X, Y)

    End Sub

    ''' <summary>
    ''' Set before Calculate, which divides the spacing by this value to get the angle step.
    ''' </summary>
    Friend WriteOnly Property Radius() As Double
        Set(ByVal Radius As Double)
            dRadius = Radius
            ST.Radius = Radius
        End Set
    End Property
    Friend WriteOnly Property RadialSpacing() As Double
        Set(ByVal RadialSpacing As Double)
            dRadialSpacing = RadialSpacing
        End Set
    End Property
    Friend WriteOnly Property OmitRadialCoordinates() As Boolean
        Set(ByVal OmitRadialCoordinates As Boolean)
            bOmitRadialCoordinates = OmitRadialCoordinates
        End Set
    End Property
    ''' <summary>
    ''' Each set creates a new empty collection, so setting it after barriers were added drops the
    ''' vertices already recorded.
    ''' </summary>
    Friend WriteOnly Property IncludeParallelCoordinates() As Boolean
        Set(ByVal IncludeParallelCoordinates As Boolean)
            bIncludeParallelCoordinates = IncludeParallelCoordinates
            CC = New UTCoordinateCollection(True, 1000)
        End Set
    End Property
    ''' <summary>
    ''' Copies the first VisCnt points into a VisCnt×2 array (column 0 X, column 1 Y), rebuilt on
    ''' every read; Nothing when Calculate produced no points.
    ''' </summary>
    Friend ReadOnly Property ResultVisibilityCoords() As Double(,)
        Get
            Dim I As Integer

            If VisCnt = 0 Then Return Nothing

            ReDim VisCoords(VisCnt - 1, 1)
            For I = 0 To VisCnt - 1
                VisCoords(I, 0) = VisX(I)
                VisCoords(I, 1) = VisY(I)
            Next
            Return VisCoords

        End Get
    End Property

    Friend Sub AddBarrierCoords(ByRef Coords(,) As Double)

        Dim I As Integer
        Dim bIsClockwise As Boolean

        Try

            For I = 0 To Coords.GetUpperBound(0) - 1
                ' An edge touching the source is never added as a plain segment; one whose end row
                ' I+1 is the source is skipped here and handled on the next pass, when that row is
                ' I.
                If SourceX <> Coords(I, 0) OrElse SourceY <> Coords(I, 1) Then
                    If SourceX <> Coords(I + 1, 0) OrElse SourceY <> Coords(I + 1, 1) Then
                        ST.AddSegment2(Coords(I, 0), Coords(I, 1), Coords(I + 1, 0), Coords(I + 1, 1))
                        Continue For
                    End If
                End If
                ' A vertex at the source is passed to the tracker as its two neighbours plus the
                ' ring's winding, instead of as its two edges.
                If SourceX = Coords(I, 0) AndAlso SourceY = Coords(I, 1) Then
                    bIsClockwise = IsPolygonClockwise(Coords)
                    ' For row 0 the previous neighbour is row upper-1, which relies on the last
                    ' row repeating the first; with 5 rows and row 4 equal to row 0, row 0's
                    ' neighbours are rows 3 and 1.
                    If I = 0 Then
                        ST.AddSourceVertexBarrier(Coords(Coords.GetUpperBound(0) - 1, 0), Coords(Coords.GetUpperBound(0) - 1, 1), Coords(1, 0), Coords(1, 1), bIsClockwise)
                    Else
                        ST.AddSourceVertexBarrier(Coords(I - 1, 0), Coords(I - 1, 1), Coords(I + 1, 0), Coords(I + 1, 1), bIsClockwise)
                    End If
                End If
            Next
            ' Every row except the last is recorded with its bearing from the source, for matching
            ' against radial outline edges at the end of Calculate.
            If bIncludeParallelCoordinates Then
                For I = 0 To Coords.GetUpperBound(0) - 1
                    CC.AddCoordinate(Coords(I, 0), Coords(I, 1), Bearing(SourceX, SourceY, Coords(I, 0), Coords(I, 1), False))
                Next
            End If
        Catch exc As Exception

            ' Sets G_ERROR; in debug mode shows the message and carries on, otherwise rethrows to
            ' the caller.
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(exc)
            Else
                Throw
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Returns True after building the outline; False is reached only after an error in debug mode.
    ''' A repeat call rebuilds the outline from scratch.
    ''' </summary>
    Friend Function Calculate() As Boolean

        Dim SI As New CGSegmentIntersection

        Try
            Dim T As Integer, ToX As Double, ToY As Double, FromAngle As Double
            Dim I As Integer, J As Integer
            Dim EndAngle As Double
            Dim T2 As Integer
            Dim TurnAngle As Double
            Dim IsZeroVisibility As Boolean
            Dim FromIntoVertex As Boolean
            Dim ptSD As CGPointSegmentDistance
            Dim PD As Double
            Dim CurrentBearing As Double

            Try

                ' Starts with 1001 slots and a zero count, discarding any earlier result.
                ReDim VisX(1000)
                ReDim VisY(1000)
                VisCnt = 0

                J = 0

                dRadialInvl = Math.Atan(dRadialSpacing / dRadius)

                StatusMessage = "Processing..."

                ' With no barriers the outline is the whole circle from 0 to 2π, whose last point
                ' coincides with the first and closes the ring.
                If ST.SegCnt = 0 Then
                    EndAngle = System.Math.PI * 2
                    If bOmitRadialCoordinates = False Then CalculateCircumferencePoints(0.0, EndAngle)

                Else

                    ' Prepares the sweep at bearing 0; bHasClosest tells whether a segment crosses
                    ' the ray pointing along +Y.
                    ST.InitializeSweepAt0()

                    If ST.bHasClosest Then

                        ' The first point lies on the nearest segment straight along +Y, so its X
                        ' equals SourceX; the sweep then follows that segment to its far end.
                        VisX(0) = SourceX
                        VisY(0) = ST.ClosestY

                        VisCnt = 1

                        ToX = ST.ClosestToX
                        ToY = ST.ClosestToY
                        FromAngle = Bearing(SourceX, SourceY, ToX, ToY, False)

                        ' Records that the outline began on a segment, so after the loop it is
                        ' closed by returning to the first point instead of by an arc to 2π.
                        IsZeroVisibility = True

                    Else

                        T = ST.Order(I)
                        EndAngle = ST.AngleF(T)
                        If bOmitRadialCoordinates = False Then
                            CalculateCircumferencePoints(0.0, EndAngle)
                        End If

                        VisX(VisCnt) = ST.FX(T)
                        VisY(VisCnt) = ST.FY(T)
                        VisCnt = VisCnt + 1

                        ToX = ST.TX(T)
                        ToY = ST.TY(T)
                        FromAngle = Bearing(SourceX, SourceY, ToX, ToY, False)

                        J = 1

                    End If

                    ' In this loop ToX/ToY is the end of the segment being followed and FromAngle
                    ' is its bearing. EndAngle is T's start bearing, and CurrentBearing is the
                    ' last start bearing fully handled.
                    For I = J To ST.SegCnt - 1

                        ' Percentage of segments handled, e.g. I = 50 of 200 reports 25.
                        InformProgress(Int((I * 100) / ST.SegCnt))

                        T = ST.Order(I)

                        EndAngle = ST.AngleF(T)

                        ' Keeps four spare slots, since the branches below write up to four points
                        ' before the next capacity check.
                        If VisCnt > VisX.GetUpperBound(0) - 4 Then
                            ReDim Preserve VisX(VisX.GetUpperBound(0) + 1000)
                            ReDim Preserve VisY(VisY.GetUpperBound(0) + 1000)
                        End If

                        ' The followed segment ends exactly at T's start bearing, so the outline
                        ' joins T; T's start is added only when it differs from the current end,
                        ' which avoids a duplicate shared vertex.
                        If FromAngle = EndAngle Then
                            VisX(VisCnt) = ToX
                            VisY(VisCnt) = ToY
                            VisCnt = VisCnt + 1
                            If ToX <> ST.FX(T) OrElse ToY <> ST.FY(T) Then
                                VisX(VisCnt) = ST.FX(T)
                                VisY(VisCnt) = ST.FY(T)
                                VisCnt = VisCnt + 1
                            End If
                            ToX = ST.TX(T)
                            ToY = ST.TY(T)
                            FromAngle = Bearing(SourceX, SourceY, ToX, ToY, False)

                        ElseIf FromAngle < EndAngle Then
                            VisX(VisCnt) = ToX
                            VisY(VisCnt) = ToY
                            VisCnt = VisCnt + 1
                            ' Looks along the ray through the end point for the nearest segment
                            ' behind it; the hit becomes the next outline point, and that segment
                            ' is followed from there.
                            ST.CheckForIntersections(ToX, ToY)
                            If ST.bHasClosest Then
                                VisX(VisCnt) = ST.ClosestX
                                VisY(VisCnt) = ST.ClosestY
                                VisCnt = VisCnt + 1
                                ToX = ST.TX(ST.ClosestIndex)
                                ToY = ST.TY(ST.ClosestIndex)
                                FromAngle = Bearing(SourceX, SourceY, ToX, ToY, False)
                                ' If the segment behind reaches exactly T's start bearing, the
                                ' outline joins T as in the first branch.
                                If FromAngle = EndAngle Then
                                    VisX(VisCnt) = ToX
                                    VisY(VisCnt) = ToY
                                    VisCnt = VisCnt + 1
                                    If ToX <> ST.FX(T) OrElse ToY <> ST.FY(T) Then
                                        VisX(VisCnt) = ST.FX(T)
                                        VisY(VisCnt) = ST.FY(T)
                                        VisCnt = VisCnt + 1
                                    End If
                                    ToX = ST.TX(T)
                                    ToY = ST.TY(T)
                                    FromAngle = Bearing(SourceX, SourceY, ToX, ToY, False)
                                Else
                                    '  Reprocess this one with a changed TX, TY
                                    FromIntoVertex = True
                                End If
                            Else
                                ' Nothing lies behind, so the view reaches the circle: the arc
                                ' starts on the ray through the end point, which gives the shadow
                                ' edge, and runs to T's start bearing.
                                CalculateCircumferencePoints(FromAngle, EndAngle)

                                If VisCnt > VisX.GetUpperBound(0) Then
                                    ReDim Preserve VisX(VisX.GetUpperBound(0) + 1000)
                                    ReDim Preserve VisY(VisY.GetUpperBound(0) + 1000)
                                End If
                                ' T is taken up only if the arc has not already closed the ring
                                ' onto the first point.
                                If VisX(0) <> VisX(VisCnt - 1) OrElse VisY(0) <> VisY(VisCnt - 1) Then
                                    VisX(VisCnt) = ST.FX(T)
                                    VisY(VisCnt) = ST.FY(T)
                                    VisCnt = VisCnt + 1
                                    ToX = ST.TX(T)
                                    ToY = ST.TY(T)
                                    FromAngle = Bearing(SourceX, SourceY, ToX, ToY, False)
                                End If
                            End If

                        Else

                            ' T starts before the followed segment ends. The turn at the current
                            ' end, from the previous point towards T's start, decides whether T's
                            ' start lies in front of the followed segment.
                            TurnAngle = ModVectorTools.TurnAngle(VisX(VisCnt - 1), VisY(VisCnt - 1), _
                                                  ToX, ToY, ST.FX(T), ST.FY(T), False, 0.0#)

                            ' T is taken up only for a turn strictly between 0 and π and only when
                            ' the last point is not the source itself.
                            If TurnAngle > 0.0# Then
                                ' check for position
                                If VisX(VisCnt - 1) <> SourceX OrElse VisY(VisCnt - 1) <> SourceY Then
                                    If TurnAngle < System.Math.PI Then
                                        ' calculate simplified intersection
                                        If ST.FX(T) = SourceX AndAlso ST.FY(T) = SourceY Then
                                            ' When T starts at the source, the ray from source to
                                            ' start has no direction, so a point one unit along
                                            ' T's start bearing stands in as its second end.
                                            SI.IntersectSegments(VisX(VisCnt - 1), VisY(VisCnt - 1), ToX, ToY, SourceX, SourceY, ST.FX(T) + Math.Sin(ST.AngleF(T)), ST.FY(T) + Math.Cos(ST.AngleF(T)))
                                        Else
                                            ' The ray through T's start cuts the followed segment
                                            ' where it passes behind T; that cut point and then
                                            ' T's start are added.
                                            SI.IntersectSegments(VisX(VisCnt - 1), VisY(VisCnt - 1), ToX, ToY, SourceX, SourceY, ST.FX(T), ST.FY(T))
                                        End If
                                        VisX(VisCnt) = SI.PointX
                                        VisY(VisCnt) = SI.PointY
                                        VisCnt = VisCnt + 1

                                        VisX(VisCnt) = ST.FX(T)
                                        VisY(VisCnt) = ST.FY(T)
                                        VisCnt = VisCnt + 1
                                        ToX = ST.TX(T)
                                        ToY = ST.TY(T)
                                        FromAngle = Bearing(SourceX, SourceY, ToX, ToY, False)

                                    End If
                                End If
                            End If

                        End If
                        ' Once the ring is back on its first point the sweep stops, even if
                        ' segments remain.
                        If VisX(0) = VisX(VisCnt - 1) AndAlso VisY(0) = VisY(VisCnt - 1) AndAlso VisCnt > 1 Then
                            Exit For
                        End If
                        ' An end bearing below the one already passed means the followed segment
                        ' wraps past bearing 0. Its end is clipped to the +Y ray and FromAngle set
                        ' to 2π, e.g. passed 6.1 and end at 0.2.
                        If FromAngle < CurrentBearing Then
                            FromAngle = System.Math.PI * 2
                            SI.IntersectSegments(VisX(VisCnt - 1), VisY(VisCnt - 1), ToX, ToY, SourceX, SourceY, SourceX, SourceY + dRadius)
                            ToX = SI.PointX
                            ToY = SI.PointY
                        End If

                        If (FromAngle < EndAngle AndAlso (ToX <> ST.TX(T) OrElse ToY <> ST.TY(T))) Or FromIntoVertex Then
                            ' this segment ends before, or within, the previous sweep
                            ' line, and/or is out of order, so repeat this loop for
                            ' this segment, unless the outline is already on it: a segment
                            ' along the ray can end a rounding step below its start bearing.
                            I = I - 1
                            FromIntoVertex = False
                        Else
                            CurrentBearing = EndAngle
                        End If
                    Next

                    ' If the loop ended without closing, the followed segment's end is appended,
                    ' then the ring is closed either straight back to the first point or by an arc
                    ' up to 2π.
                    If VisX(0) = VisX(VisCnt - 1) AndAlso VisY(0) = VisY(VisCnt - 1) Then

                    Else
                        VisX(VisCnt) = ToX
                        VisY(VisCnt) = ToY
                        VisCnt = VisCnt + 1
                        If IsZeroVisibility Then
                            If VisX(0) <> VisX(VisCnt - 1) OrElse VisY(0) <> VisY(VisCnt - 1) Then
                                VisX(VisCnt) = VisX(0)
                                VisY(VisCnt) = VisY(0)
                                VisCnt = VisCnt + 1
                            End If
                        Else
                            If FromAngle < System.Math.PI * 2 AndAlso bOmitRadialCoordinates = False Then CalculateCircumferencePoints(FromAngle, System.Math.PI * 2)
                        End If

                    End If

                End If

                ' The tolerance PD of 1e-8 serves both the bearing match and the point-to-edge
                ' distance test below.
                ptSD = New CGPointSegmentDistance

                ' calculate parallel coordinates
                PD = 0.00000001

                ' Snapshot of the count, so points appended below are not scanned as edges
                ' themselves.
                T2 = VisCnt

                ' Each outline edge lying along a ray from the source gets the recorded barrier
                ' vertices that sit on it.
                If bIncludeParallelCoordinates Then
                    For I = 0 To T2 - 2
                        If SourceX = VisX(I) AndAlso SourceY = VisY(I) Then

                            ' The edge leaves the source, so its bearing is that of its far end.
                            CurrentBearing = Bearing(SourceX, SourceY, VisX(I + 1), VisY(I + 1), False)

                            For J = 0 To CC.Count - 1
                                If System.Math.Abs(CC.ItemWeight(J) - CurrentBearing) < PD Then
                                    If CC.ItemX(J) <> SourceX OrElse CC.ItemY(J) <> SourceY Then
                                        If CC.ItemX(J) <> VisX(I + 1) OrElse CC.ItemY(J) <> VisY(I + 1) Then
                                            ' A match must lie within PD of the edge and differ
                                            ' from both ends. It is appended after all outline
                                            ' points, not between the edge's ends, with capacity
                                            ' grown in steps of 100.
                                            If ptSD.DistanceFromPointToSegment((CC.ItemX(J)), (CC.ItemY(J)), SourceX, SourceY, VisX(I + 1), VisY(I + 1)) < PD Then

                                                If VisCnt > VisX.GetUpperBound(0) Then
                                                    ReDim Preserve VisX(VisX.GetUpperBound(0) + 100)
                                                    ReDim Preserve VisY(VisY.GetUpperBound(0) + 100)
                                                End If

                                                VisX(VisCnt) = CC.ItemX(J)
                                                VisY(VisCnt) = CC.ItemY(J)
                                                VisCnt = VisCnt + 1
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        ElseIf SourceX = VisX(I + 1) AndAlso SourceY = VisY(I + 1) Then

                            ' Mirror case: the edge ends at the source, so the bearing comes from
                            ' its start point.
                            CurrentBearing = Bearing(SourceX, SourceY, VisX(I), VisY(I), False)

                            For J = 0 To CC.Count - 1
                                If System.Math.Abs(CC.ItemWeight(J) - CurrentBearing) < PD Then
                                    If CC.ItemX(J) <> SourceX OrElse CC.ItemY(J) <> SourceY Then
                                        If CC.ItemX(J) <> VisX(I) OrElse CC.ItemY(J) <> VisY(I) Then
                                            If ptSD.DistanceFromPointToSegment((CC.ItemX(J)), (CC.ItemY(J)), SourceX, SourceY, VisX(I), VisY(I)) < PD Then
                                                If VisCnt > VisX.GetUpperBound(0) Then
                                                    ReDim Preserve VisX(VisX.GetUpperBound(0) + 100)
                                                    ReDim Preserve VisY(VisY.GetUpperBound(0) + 100)
                                                End If

                                                VisX(VisCnt) = CC.ItemX(J)
                                                VisY(VisCnt) = CC.ItemY(J)
                                                VisCnt = VisCnt + 1
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        Else
                            ' An edge not touching the source counts as radial only when both ends
                            ' have exactly equal bearings; TurnAngle is reused here to hold a
                            ' bearing.
                            CurrentBearing = Bearing(SourceX, SourceY, VisX(I), VisY(I), False)
                            TurnAngle = Bearing(SourceX, SourceY, VisX(I + 1), VisY(I + 1), False)

                            If CurrentBearing = TurnAngle Then

                                For J = 0 To CC.Count - 1
                                    If System.Math.Abs(CC.ItemWeight(J) - CurrentBearing) < PD Then
                                        If CC.ItemX(J) <> VisX(I) OrElse CC.ItemY(J) <> VisY(I) Then
                                            If CC.ItemX(J) <> VisX(I + 1) OrElse CC.ItemY(J) <> VisY(I + 1) Then
                                                If ptSD.DistanceFromPointToSegment((CC.ItemX(J)), (CC.ItemY(J)), VisX(I), VisY(I), VisX(I + 1), VisY(I + 1)) < PD Then
                                                    If VisCnt > VisX.GetUpperBound(0) Then
                                                        ReDim Preserve VisX(VisX.GetUpperBound(0) + 100)
                                                        ReDim Preserve VisY(VisY.GetUpperBound(0) + 100)
                                                    End If

                                                    VisX(VisCnt) = CC.ItemX(J)
                                                    VisY(VisCnt) = CC.ItemY(J)
                                                    VisCnt = VisCnt + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                        End If

                    Next
                End If

                Return True

            Catch exc As Exception

                ' Same handling as in AddBarrierCoords; Return False is reached only in debug
                ' mode, because otherwise the exception is rethrown.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(exc)
                Else
                    Throw
                End If

                Return False

            End Try

        Finally

            ' Runs on success and on failure alike, clearing the status text and resetting
            ' progress.
            StatusMessage = ""
            InformProgress(0)

        End Try

    End Function

    ''' <summary>
    ''' Appends circle points from StartAngle in steps of dRadialInvl and always ends with the exact
    ''' EndAngle point. From 0 to 0.25 with step 0.0997 it adds 0, 0.0997, 0.1993 and 0.25. Equal
    ''' angles give one point, and a start above the end gives the start point and then the end
    ''' point.
    ''' </summary>
    Private Sub CalculateCircumferencePoints(ByVal StartAngle As Double, ByVal EndAngle As Double)

        Dim LocalAngle As Double = StartAngle

        Do

            ' Checked before every write, since the number of steps depends on the angle span.
            If VisCnt > VisX.GetUpperBound(0) Then
                ReDim Preserve VisX(VisX.GetUpperBound(0) + 1000)
                ReDim Preserve VisY(VisY.GetUpperBound(0) + 1000)
            End If
            VisX(VisCnt) = SourceX + (dRadius * System.Math.Sin(LocalAngle))
            VisY(VisCnt) = SourceY + (dRadius * System.Math.Cos(LocalAngle))
            VisCnt = VisCnt + 1
            ' Stops on an exact match; otherwise an overshoot below is clamped to EndAngle.
            If LocalAngle = EndAngle Then Exit Do
            LocalAngle = LocalAngle + dRadialInvl
            If LocalAngle > EndAngle Then
                If VisCnt > VisX.GetUpperBound(0) Then
                    ReDim Preserve VisX(VisX.GetUpperBound(0) + 1000)
                    ReDim Preserve VisY(VisY.GetUpperBound(0) + 1000)
                End If
                VisX(VisCnt) = SourceX + (dRadius * System.Math.Sin(EndAngle))
                VisY(VisCnt) = SourceY + (dRadius * System.Math.Cos(EndAngle))
                VisCnt = VisCnt + 1
                Exit Do
            End If
        Loop

    End Sub

End Class
End Namespace
