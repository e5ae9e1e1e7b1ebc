Namespace RENVILIA.Graphs

    ''' <summary>
    ''' Collects unique input points and their extent, derives a buffered boundary, and feeds the
    ''' points to an event queue.
    ''' </summary>
    Friend Class GTVoronoi

        Private X() As Double = New Double(1000) {}
        Private Y() As Double = New Double(1000) {}
        Private PntCnt As Integer = 0

        Private Const INIT_ARRAY_SIZE As Integer = 1000
        Private BXMin As Double
        Private BXMax As Double
        Private BYMin As Double
        Private BYMax As Double

        Private dXMin As Double
        Private dXMax As Double
        Private dYMin As Double
        Private dYMax As Double

        Private GTData As New GTGraphData
        Private Q As New GTPointEventQueue


        ''' <summary>
        ''' Coordinates must have at least one row, with X in column 0 and Y in column 1. Points
        ''' already stored, from this or an earlier call, are skipped on exact coordinate equality.
        ''' The extent is reset from row 0 on each call.
        ''' </summary>
        Friend Sub SetInputPoints(ByVal Coordinates(,) As Double)
            ' Used to provide input point coordinates as an
            ' (n x 2) matrix
            Dim a As Integer
            ' Set initial extent values
            dXMin = Coordinates(0, 0)
            dYMin = Coordinates(0, 1)
            dXMax = dXMin
            dYMax = dYMin
            For a = 0 To Coordinates.GetUpperBound(0)
                ' First check if the point is not already in the array
                Dim b As Integer
                Dim bInit As Boolean = False
                For b = 0 To PntCnt - 1
                    'We have an exact match on point coordinates
                    If Coordinates(a, 0) = X(b) And Coordinates(a, 1) = Y(b) Then
                        bInit = True
                        Exit For
                    End If
                Next b
                If Not bInit Then
                    ' We have a new point
                    If PntCnt >= X.GetUpperBound(0) Then
                        ReDim Preserve X(INIT_ARRAY_SIZE + X.GetUpperBound(0))
                        ReDim Preserve Y(INIT_ARRAY_SIZE + X.GetUpperBound(0))
                    End If
                    X(PntCnt) = Coordinates(a, 0)
                    Y(PntCnt) = Coordinates(a, 1)
                    ' Update extent values
                    If X(PntCnt) < dXMin Then dXMin = X(PntCnt)
                    If X(PntCnt) > dXMax Then dXMax = X(PntCnt)
                    If Y(PntCnt) < dYMin Then dYMin = Y(PntCnt)
                    If Y(PntCnt) > dYMax Then dYMax = Y(PntCnt)
                    PntCnt += 1
                End If
            Next a
            ' Set buffer limits to a default tenth of the width of the coordinate extent
            BXMin = dXMin - (dXMax - dXMin) / 10
            BXMax = dXMax + (dXMax - dXMin) / 10
            BYMin = dYMin - (dYMax - dYMin) / 10
            BYMax = dYMax + (dYMax - dYMin) / 10
        End Sub

        ''' <summary>
        ''' Call this after SetInputPoints, which overwrites the buffer limits. The boundary is
        ''' ignored unless min is strictly below max on both axes. Each side only replaces the
        ''' buffer when it lies outside the point extent, so the boundary can widen the area but
        ''' never cut into the points.
        ''' </summary>
        Friend Sub SetBoundary(ByVal XMin As Double, ByVal XMax As Double, ByVal YMin As Double, ByVal YMax As Double)
            ' Set the boundary of the study area for calculating voronoi polygons
            If XMin < XMax And YMin < YMax Then
                If XMin < dXMin Then BXMin = XMin
                If XMax > dXMax Then BXMax = XMax
                If YMin < dYMin Then BYMin = YMin
                If YMax > dYMax Then BYMax = YMax
            End If
        End Sub

        Friend Sub CalculateVoronoiDiagram()
            ' With no points, nothing is queued.
            If PntCnt = 0 Then Exit Sub
            Dim a As Integer
            For a = 0 To PntCnt - 1
                ' Every point is queued with site type 1, and the queue drops exact duplicates
                ' again.
                Q.AddEvent(X(a), Y(a), 1)
            Next a
        End Sub

        Private Sub HandleSiteEvent(ByVal xcoord As Double, ByVal ycoord As Double)

        End Sub

    End Class

    ''' <summary>
    ''' Holds event points with their site types and tracks their extent, so events on the topmost Y
    ''' line can be located and removed.
    ''' </summary>
    Friend Class GTPointEventQueue

        Private X() As Double = New Double(1000) {}
        Private Y() As Double = New Double(1000) {}
        Private SType() As Integer = New Integer(1000) {}
        Private PntCnt As Integer

        Private PosYMax() As Integer = New Integer(100) {}
        Private PosYMaxCnt As Integer = 0

        ' The set of active events that is being processed
        ' during the single function is maintained in these variables
        Private dXMin, dXMax, dYMin, dYMax As Double

        Private Const INIT_ARRAY_SIZE As Integer = 1000
        Private Const INIT_ARRAY_SIZE2 As Integer = 100


        Friend ReadOnly Property Count() As Integer
            Get
                Count = PntCnt
            End Get

        End Property

        ''' <summary>
        ''' A point whose exact coordinates are already queued is ignored, and its sitetype is not
        ''' recorded.
        ''' </summary>
        Friend Sub AddEvent(ByVal xcoord As Double, ByVal ycoord As Double, ByVal sitetype As Integer)
            ' Adds another event point to the array. Initialized according
            ' to the maximum number of nodes expected from the data size.
            ' Dynamically reinitialized in case of data objects with
            ' more nodes.
            Dim b As Integer
            Dim bInit As Boolean = False
            For b = 0 To PntCnt - 1
                ' We have an exact match on point coordinates
                If Me.X(b) = xcoord And Me.Y(b) = ycoord Then
                    bInit = True
                    Exit For
                End If
            Next b
            If Not bInit Then
                ' First check if array contains enough space
                If PntCnt >= X.GetUpperBound(0) Then
                    ReDim Preserve X(INIT_ARRAY_SIZE + X.GetUpperBound(0))
                    ReDim Preserve Y(INIT_ARRAY_SIZE + X.GetUpperBound(0))
                End If
                ' SType grows separately, to the same upper bound as X.
                If PntCnt > SType.GetUpperBound(0) Then
                    ReDim Preserve SType(X.GetUpperBound(0))
                End If
                X(PntCnt) = xcoord
                Y(PntCnt) = ycoord
                SType(PntCnt) = sitetype
                ' Update current extent
                If PntCnt = 0 Then dXMin = X(PntCnt) : dXMax = X(PntCnt) : dYMin = Y(PntCnt) : dYMax = Y(PntCnt)
                If X(PntCnt) < dXMin Then dXMin = X(PntCnt)
                If X(PntCnt) > dXMax Then dXMax = X(PntCnt)
                If Y(PntCnt) < dYMin Then dYMin = Y(PntCnt)
                If Y(PntCnt) > dYMax Then dYMax = Y(PntCnt)
                PntCnt += 1
            End If
        End Sub

        ''' <summary>
        ''' Applies the same duplicate rule as AddEvent, comparing against queued events and against
        ''' earlier rows of this array.
        ''' </summary>
        Friend Sub AddEvents(ByVal Coordinates(,) As Double)
            ' Method to add events to the queue based on a two-dimensional double array of
            ' coordinate values. Enforces unique event occurrence
            Dim a As Integer
            For a = 0 To Coordinates.GetUpperBound(0)

                ' First check if the point is not already in the array
                Dim b As Integer
                Dim bInit As Boolean = False
                For b = 0 To PntCnt - 1
                    'We have an exact match on point coordinates
                    If Coordinates(a, 0) = X(b) And Coordinates(a, 1) = Y(b) Then
                        bInit = True
                        Exit For
                    End If
                Next b
                If Not bInit Then
                    ' We have a new point
                    ' First check if array contains enough space
                    If PntCnt >= X.GetUpperBound(0) Then
                        ReDim Preserve X(INIT_ARRAY_SIZE + X.GetUpperBound(0))
                        ReDim Preserve Y(INIT_ARRAY_SIZE + X.GetUpperBound(0))
                    End If
                    X(PntCnt) = Coordinates(a, 0)
                    Y(PntCnt) = Coordinates(a, 1)
                    ' Update current extent
                    If PntCnt = 0 Then dXMin = X(PntCnt) : dXMax = X(PntCnt) : dYMin = Y(PntCnt) : dYMax = Y(PntCnt)
                    If X(PntCnt) < dXMin Then dXMin = X(PntCnt)
                    If X(PntCnt) > dXMax Then dXMax = X(PntCnt)
                    If Y(PntCnt) < dYMin Then dYMin = Y(PntCnt)
                    If Y(PntCnt) > dYMax Then dYMax = Y(PntCnt)
                    PntCnt += 1
                End If
            Next a
        End Sub

        ''' <summary>
        ''' Removes all events whose Y equals dYMax. Each removal shifts later entries left by one,
        ''' keeping their order. Only dYMax is recalculated afterwards; the other extent fields keep
        ''' their values.
        ''' </summary>
        Friend Sub RemoveEventYMax()
            ' Remove the point having the maximum value of the Y coordinate from the array
            ' We remove the entire horizontal line
            Dim a, b As Integer
            FindYMaxEvents()
            If SType.GetUpperBound(0) < X.GetUpperBound(0) Then ReDim Preserve SType(X.GetUpperBound(0))
            For b = PosYMaxCnt - 1 To 0 Step -1
                For a = PosYMax(b) To PntCnt - 2
                    X(a) = X(a + 1)
                    Y(a) = Y(a + 1)
                    SType(a) = SType(a + 1)
                Next a
                PntCnt -= 1
            Next
            ' Recalculate extent
            dYMax = Y(0)
            For a = 1 To PntCnt - 1
                If Y(a) > dYMax Then dYMax = Y(a)
            Next a
        End Sub



        ''' <summary>
        ''' Matches on exact equality with dYMax and appends positions to PosYMax in ascending index
        ''' order. PosYMax grows by 100 as needed.
        ''' </summary>
        Private Sub FindYMaxEvents()
            ' we check the points that have the maximum value of the y coordinate
            ' the output is an array with the positions of these events
            ' several events may share the same maximal y value
            Dim a As Integer
            PosYMaxCnt = 0
            For a = 0 To PntCnt - 1
                If Y(a) = dYMax Then
                    If PosYMaxCnt >= PosYMax.GetUpperBound(0) Then
                        ReDim Preserve PosYMax(INIT_ARRAY_SIZE2 + PosYMax.GetUpperBound(0))
                    End If
                    PosYMax(PosYMaxCnt) = a
                    PosYMaxCnt += 1
                End If
            Next a
        End Sub

    End Class

End Namespace
