' Splits a polygon ring into a front chain and a back chain as seen from a source point fixed at
' construction. If the source lies inside, CoordsFront gets the whole ring in clockwise order.
' Otherwise the vertices with extreme bearings from the source, Xf and Xb, are found, and the ring
' is cut there into two chains that both start at vertex Xf and end at vertex Xb. Which chain is
' the front depends on orientation: for a clockwise ring CoordsBack follows stored order from Xf,
' for a counterclockwise ring CoordsFront does.
Namespace RENVILIA.Geometry
Friend Class CGPolygonFrontBackSides

    ''' <summary>
    ''' Filled by ProcessCoordinateArray with rows in the input's layout, column 0 X and column 1 Y.
    ''' </summary>
    Friend CoordsBack(,) As Double
    Friend CoordsFront(,) As Double
    Friend PointIsInPolygon As Boolean

    Private bProcessed As Boolean = False
    Private SX As Double
    Private SY As Double

    Public Sub New(ByVal SourceX As Double, ByVal SourceY As Double)

        Me.SX = SourceX
        Me.SY = SourceY
        Me.bProcessed = False

    End Sub

    ''' <summary>
    ''' The flag is cleared first, so a failed call does not leave it True from an earlier success.
    ''' </summary>
    Friend Function CreateFromCoordinateArray(ByRef CoordinateArray(,) As Double) As Boolean

        Me.bProcessed = False

        If ProcessCoordinateArray(CoordinateArray) Then
            Me.bProcessed = True
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Coords must hold one vertex per row, with the last row repeating the first. The bearing scan
    ''' stops before the last row, and the chain builders skip row 0 or row Fd when wrapping, so the
    ''' shared point appears once.
    ''' </summary>
    Private Function ProcessCoordinateArray(ByRef Coords(,) As Double) As Boolean

        Dim Xf As Integer                       'Index -> Coords - the most front point
        Dim Xb As Integer                       'Index -> Coords - the most back point
        Dim Fd As Integer                       'The last index of coords
        Dim Yd As Integer

        Dim X As Integer        'Counter
        Dim dA As Double        'Azimuth differences

        Dim bClockWise As Boolean

        Dim p As New CGPointInPolygonTest

        ' eX records the last chain-building step reached and is shown if an exception occurs.
        Dim eX As Integer = 0

        Try
            'Initialize
            bClockWise = GardaTia.RENVILIA.AOAnalysis.ModVectorTools.IsPolygonClockwise(Coords)
            ' The default OnEdgeIsOut is used, so a source on the boundary or on a vertex counts
            ' as outside and takes the front/back path.
            Me.PointIsInPolygon = p.IsPointInPolygon(Me.SX, Me.SY, Coords)

            If Me.PointIsInPolygon Then
                'Source is Point in area
                Fd = Coords.GetUpperBound(0)

                ReDim Me.CoordsFront(Fd, 1)

                ' Rows are copied in stored order when bClockWise is True and reversed otherwise,
                ' so CoordsFront is clockwise either way.
                If bClockWise Then
                    For X = 0 To Fd
                        Me.CoordsFront(X, 0) = Coords(X, 0)
                        Me.CoordsFront(X, 1) = Coords(X, 1)
                        Yd = Yd + 1
                    Next X
                Else
                    For X = 0 To Fd
                        Me.CoordsFront(X, 0) = Coords(Fd - X, 0)
                        Me.CoordsFront(X, 1) = Coords(Fd - X, 1)
                        Yd = Yd + 1
                    Next X
                End If

            Else

                'find the back most point of polygon
                ''''''''''''''''''''''''
                If Me.SX = Coords(0, 0) AndAlso Me.SY = Coords(0, 1) Then
                    'first point of the polygon is the initial front and back most vertex
                    Xf = 1
                    ' Xf and Xb default to 0; when the source sits on vertex 0, they start at
                    ' vertex 1, whose bearing from the source is defined.
                    Xb = 1
                End If

                ' Rows 1 to Fd-1 are scanned: row Fd repeats row 0, and row 0 takes part only as
                ' the starting candidate.
                For X = 1 To Coords.GetUpperBound(0) - 1

                    ' A vertex equal to the source has no bearing, since Atan2 would get 0, 0, so
                    ' it is skipped.
                    If Not (Me.SX = Coords(X, 0) AndAlso Me.SY = Coords(X, 1)) Then

                        'find front most point
                        ''''''''''''''''''''''''
                        dA = System.Math.Atan2(Coords(Xf, 1) - Me.SY, Coords(Xf, 0) - Me.SX) - System.Math.Atan2(Coords(X, 1) - Me.SY, Coords(X, 0) - Me.SX)
                        ' The raw difference of two Atan2 results lies in (-2π, 2π); wrapping into
                        ' [-π, π] compares directions across the ±π cut. With Xf at 170° and X at
                        ' -170°, the raw 340° becomes -20°, so X, which is 20° further
                        ' counterclockwise, becomes the new Xf.
                        If dA > System.Math.PI Then dA -= 2 * System.Math.PI
                        If dA < -System.Math.PI Then dA += 2 * System.Math.PI

                        'If A is negative or X left from Xt than this is the front most point
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        If dA < 0 Then
                            ' A negative difference puts X counterclockwise of the current Xf, so
                            ' Xf keeps the vertex that compares furthest counterclockwise. For
                            ' equal bearings, a counterclockwise ring takes the later vertex.
                            Xf = X
                        ElseIf dA = 0 Then
                            If Not bClockWise Then
                                'If polygon is counterclockwise, this is the front most point
                                Xf = X
                            End If
                        End If

                        'find the back most point
                        dA = System.Math.Atan2(Coords(Xb, 1) - Me.SY, Coords(Xb, 0) - Me.SX) - System.Math.Atan2(Coords(X, 1) - Me.SY, Coords(X, 0) - Me.SX)
                        If dA > System.Math.PI Then dA -= 2 * System.Math.PI
                        If dA < -System.Math.PI Then dA += 2 * System.Math.PI

                        'If A is positive or X right from Xt than this is the back most point
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        If dA > 0 Then
                            ' Mirror rule: Xb keeps the vertex that compares furthest clockwise,
                            ' and for equal bearings a clockwise ring takes the later vertex.
                            Xb = X
                        ElseIf dA = 0 Then
                            If bClockWise Then
                                Xb = X
                            End If
                        End If

                    End If

                Next X

                Fd = Coords.GetUpperBound(0)

                If bClockWise Then

                    If Xf < Xb Then

                        ' Example with Fd = 5 (row 5 repeating row 0), Xf = 1 and Xb = 3:
                        ' CoordsBack gets rows 1,2,3, and CoordsFront gets rows 1,0,4,3, with
                        ' upper bound Fd - Xb + Xf = 3.
                        eX = 1

                        ''''''''''''''''''''''''''''''''''
                        'Create BACK ARRAY CLOCKWISE
                        'M-----F B------F
                        ''''''''''''''''''''''''''''''''''
                        ReDim Me.CoordsBack(Xb - Xf, 1)
                        Yd = 0
                        For X = Xf To Xb
                            Me.CoordsBack(Yd, 0) = Coords(X, 0)
                            Me.CoordsBack(Yd, 1) = Coords(X, 1)
                            Yd = Yd + 1
                        Next X

                        eX = 2
                        ''''''''''''''''''''''''''''''''''
                        'Create FRONT ARRAY CLOCKWISE
                        ''''''''''''''''''''''''''''''''''
                        ReDim Me.CoordsFront(Fd - Xb + Xf, 1)
                        Yd = 0
                        ' The front chain walks back from Xf to row 0, then continues from row
                        ' Fd-1 down to Xb, skipping row Fd because it repeats row 0.
                        For X = 0 To Xf
                            Me.CoordsFront(Yd, 0) = Coords(Xf - X, 0)
                            Me.CoordsFront(Yd, 1) = Coords(Xf - X, 1)
                            Yd = Yd + 1
                        Next X

                        eX = 3
                        For X = 1 To Fd - Xb
                            Me.CoordsFront(Yd, 0) = Coords(Fd - X, 0)
                            Me.CoordsFront(Yd, 1) = Coords(Fd - X, 1)
                            Yd = Yd + 1
                        Next X

                    Else
                        'Xf > Xb
                        eX = 4
                        ''''''''''''''''''''''''''''''''''
                        'Create BACK ARRAY CLOCKWISE
                        'B-----------F       F
                        ''''''''''''''''''''''''''''''''''
                        ReDim Me.CoordsBack(Fd - Xf + Xb, 1)
                        Yd = 0
                        ' The back chain wraps forward: rows Xf to Fd, then rows 1 to Xb, skipping
                        ' row 0 because it repeats row Fd. When Xf equals Xb this branch runs, so
                        ' the back chain is the whole ring and the front chain holds one vertex.
                        For X = Xf To Fd
                            Me.CoordsBack(Yd, 0) = Coords(X, 0)
                            Me.CoordsBack(Yd, 1) = Coords(X, 1)
                            Yd = Yd + 1
                        Next X
                        eX = 5
                        For X = 1 To Xb
                            Me.CoordsBack(Yd, 0) = Coords(X, 0)
                            Me.CoordsBack(Yd, 1) = Coords(X, 1)
                            Yd = Yd + 1
                        Next X

                        'B F--------------B
                        eX = 6
                        ReDim Me.CoordsFront(Xf - Xb, 1)
                        Yd = 0
                        For X = 0 To Xf - Xb
                            Me.CoordsFront(Yd, 0) = Coords(Xf - X, 0)
                            Me.CoordsFront(Yd, 1) = Coords(Xf - X, 1)
                            Yd = Yd + 1
                        Next X
                    End If

                Else
                    'polygon is counter clockwise

                    If Xf < Xb Then

                        ' Counterclockwise cases build the same two walks as the clockwise ones
                        ' with the names swapped: the backward walk from Xf becomes the back chain
                        ' and the forward walk the front chain.
                        eX = 7
                        ''''''''''''''
                        'BACK
                        'M----F-------B
                        ''''''''''''''
                        ReDim Me.CoordsBack(Fd - Xb + Xf, 1)
                        Yd = 0
                        For X = 0 To Xf
                            Me.CoordsBack(Yd, 0) = Coords(Xf - X, 0)
                            Me.CoordsBack(Yd, 1) = Coords(Xf - X, 1)
                            Yd = Yd + 1
                        Next X

                        eX = 8
                        For X = 1 To Fd - Xb
                            Me.CoordsBack(Yd, 0) = Coords(Fd - X, 0)
                            Me.CoordsBack(Yd, 1) = Coords(Fd - X, 1)
                            Yd = Yd + 1
                        Next X

                        ''''''''''''''
                        eX = 9
                        'FRONT
                        'M--------F------B
                        ReDim Me.CoordsFront(Xb - Xf, 1)
                        Yd = 0
                        For X = Xf To Xb
                            Me.CoordsFront(Yd, 0) = Coords(X, 0)
                            Me.CoordsFront(Yd, 1) = Coords(X, 1)
                            Yd = Yd + 1
                        Next X

                    Else

                        eX = 10
                        ''''''''''''''''''''''''
                        'BACK
                        'F----------B----------M
                        ''''''''''''''''''''''''
                        ReDim Me.CoordsBack(Xf - Xb, 1)
                        Yd = 0
                        For X = 0 To Xf - Xb
                            Me.CoordsBack(Yd, 0) = Coords(Xf - X, 0)
                            Me.CoordsBack(Yd, 1) = Coords(Xf - X, 1)
                            Yd = Yd + 1
                        Next X

                        eX = 11
                        ''''''''''''''''''''''''
                        'FRONT
                        'B----M------------------F
                        ''''''''''''''''''''''''
                        ReDim Me.CoordsFront(Fd - Xf + Xb, 1)
                        Yd = 0
                        For X = Xf To Fd
                            Me.CoordsFront(Yd, 0) = Coords(X, 0)
                            Me.CoordsFront(Yd, 1) = Coords(X, 1)
                            Yd = Yd + 1
                        Next X
                        eX = 12
                        For X = 1 To Xb
                            Me.CoordsFront(Yd, 0) = Coords(X, 0)
                            Me.CoordsFront(Yd, 1) = Coords(X, 1)
                            Yd = Yd + 1
                        Next X

                    End If
                End If

            End If

            Return True

        Catch exc As Exception

            MsgBox("x: " & eX)

            'if an error occured set the global error flag
            G_ERROR = True
            'if debug mode is true show the current error message
            If G_DEBUG Then
                'call the default error message function
                ShowErrorMessage(exc)
            Else
                ' Without G_DEBUG the exception reaches the caller. With it, the error is shown
                ' and the function ends without a Return, yielding False, so
                ' CreateFromCoordinateArray leaves bProcessed False.
                Throw
            End If
        Finally
        End Try

    End Function

End Class
End Namespace
