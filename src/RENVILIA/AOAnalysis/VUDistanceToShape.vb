Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Keeps polygon boundaries as parallel coordinate arrays and answers nearest-distance queries
''' against them. Entries 0 to SegCnt - 1 are valid; anything above that is left over or unused.
''' </summary>
Friend Class VUDistanceToShape

#Region " Declarations "
    'Components of a segment
    ' These are Dimension arrays that can be resized dynamically
    Private FromX As Double
    Private FromY As Double
    '1000 Should be enough for most polygon application (samples)
    Private X1(1000) As Double
    ''' <summary>
    ''' All four arrays start at upper bound 1000, which is 1001 slots, and always grow together.
    ''' Code indexes them with the same SegCnt, so their lengths must stay equal.
    ''' </summary>
    Private Y1(1000) As Double
    Private X2(1000) As Double
    Private Y2(1000) As Double
    ''' <summary>
    ''' Next free index and count of stored entries. Only Reset sets it back to zero.
    ''' </summary>
    Private SegCnt As Integer = 0 '# of segments in the var array

    Private MinDist As Double
    Private MinDistX As Double
    Private MinDistY As Double

    'Internal computation use of storage space
    Private WorkingX As Double
    Private WorkingY As Double

    'These variables are used by the Closest Distance from point
    'To Poly function.
    Private ClosestFromX As Double
    Private ClosestFromY As Double
    Private ClosestToX As Double
    Private ClosestToY As Double
    'Use to store current point being examined
    Private CurrentToX As Double
    Private CurrentToY As Double
#End Region

#Region " Properties "
    ''' <summary>
    ''' Set only by QueryClosestDistanceFromPoly, and only when a closer pair is found. They hold
    ''' zero or the previous result until then.
    ''' </summary>
    Friend ReadOnly Property ClosestFromPointX() As Double
        Get
            Return ClosestFromX
        End Get
    End Property
    Friend ReadOnly Property ClosestFromPointY() As Double
        Get
            Return ClosestFromY
        End Get
    End Property
    Friend ReadOnly Property ClosestToPointX() As Double
        Get
            Return ClosestToX
        End Get
    End Property
    Friend ReadOnly Property ClosestToPointY() As Double
        Get
            Return ClosestToY
        End Get
    End Property
#End Region

#Region " Creating the Shape "
    Friend Sub New()
    End Sub 'New
    '
    ' Description: This function adds a Polygon to the
    '   LineSegmentStructure by adding all the continguous closed loops
    '   of each ring.
    '
    ' Input - pPoly as a PolygonClass
    Friend Sub AddPolygon(ByVal pPoly As ESRI.ArcGIS.Geometry.IPolygon, Optional ByVal bExteriorOnly As Boolean = False)
        ' Appends to whatever is already stored and never clears. Call Reset first to measure
        ' against this polygon alone.
        Dim iExteriorRingCount As Integer
        Dim pExteriorRings() As ESRI.ArcGIS.Geometry.IRing
        Dim iInteriorRingCount As Integer
        Dim pInteriorRings() As ESRI.ArcGIS.Geometry.IRing
        Dim pRingBag As ESRI.ArcGIS.Geometry.IGeometryCollection
        '
        Dim i As Integer
        Dim j As Integer
        Dim beginID As Integer
        Dim pPC As ESRI.ArcGIS.Geometry.IPointCollection
        Dim fromPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim toPoint As ESRI.ArcGIS.Geometry.IPoint
        '
        iExteriorRingCount = pPoly.ExteriorRingCount
        ReDim pExteriorRings(iExteriorRingCount - 1)
        ' QueryExteriorRings does not work in .NET: it fills only the first element of the
        ' array. The exterior ring bag holds every exterior ring.
        pRingBag = CType(pPoly, ESRI.ArcGIS.Geometry.IPolygon4).ExteriorRingBag
        For i = 0 To iExteriorRingCount - 1
            pExteriorRings(i) = pRingBag.Geometry(i)
        Next
        '
        For i = 0 To iExteriorRingCount - 1
            '
            pPC = CType(pExteriorRings(i), ESRI.ArcGIS.Geometry.IPointCollection)
            fromPoint = pPC.Point(0)
            ' Index of this ring's first stored segment; its start point is where the closing
            ' segment ends.
            beginID = SegCnt
            '
            For j = 1 To pPC.PointCount - 1
                toPoint = pPC.Point(j)
                If fromPoint.X <> toPoint.X Or fromPoint.Y <> toPoint.Y Then
                    'Add Segment to array
                    If SegCnt > X1.GetUpperBound(0) Then
                        ReDim Preserve X1(X1.GetUpperBound(0) + 1000)
                        ReDim Preserve Y1(Y1.GetUpperBound(0) + 1000)
                        ReDim Preserve X2(X2.GetUpperBound(0) + 1000)
                        ReDim Preserve Y2(Y2.GetUpperBound(0) + 1000)
                    End If 'If SegCnt>UBound(X1) Then
                    X1(SegCnt) = fromPoint.X
                    Y1(SegCnt) = fromPoint.Y
                    X2(SegCnt) = toPoint.X
                    Y2(SegCnt) = toPoint.Y
                    SegCnt += 1
                End If
                ' Advances even when no segment was stored, so the next test always compares
                ' consecutive ring vertices.
                fromPoint = toPoint
            Next 'For j = 1 To pPC.PointCount - 1
            'Add last Segment to complete polygon
            If SegCnt > X1.GetUpperBound(0) Then
                ReDim Preserve X1(X1.GetUpperBound(0) + 1000)
                ReDim Preserve Y1(Y1.GetUpperBound(0) + 1000)
                ReDim Preserve X2(X2.GetUpperBound(0) + 1000)
                ReDim Preserve Y2(Y2.GetUpperBound(0) + 1000)
            End If 'If SegCnt>UBound(X1) Then
            X1(SegCnt) = fromPoint.X
            Y1(SegCnt) = fromPoint.Y
            X2(SegCnt) = X1(beginID)
            Y2(SegCnt) = Y1(beginID)
            SegCnt += 1
        Next 'For i = 0 To iExteriorRingCount - 1
        If bExteriorOnly Then Return 'Exit If you do not want Holes
        '
        iInteriorRingCount = pPoly.InteriorRingCount(pExteriorRings(0))
        If iInteriorRingCount > 0 Then
            ReDim pInteriorRings(iInteriorRingCount - 1)
            ' Likewise the first exterior ring's holes come from its interior ring bag.
            pRingBag = CType(pPoly, ESRI.ArcGIS.Geometry.IPolygon4).InteriorRingBag(pExteriorRings(0))
            For i = 0 To iInteriorRingCount - 1
                pInteriorRings(i) = pRingBag.Geometry(i)
            Next
            '
            For i = 0 To iInteriorRingCount - 1
                '
                pPC = CType(pInteriorRings(i), ESRI.ArcGIS.Geometry.IPointCollection)
                fromPoint = pPC.Point(0)
                beginID = SegCnt
                '
                For j = 1 To pPC.PointCount - 1
                    toPoint = pPC.Point(j)
                    If fromPoint.X <> toPoint.X Or fromPoint.Y <> toPoint.Y Then
                        'Add Segment to array
                        If SegCnt > X1.GetUpperBound(0) Then
                            ReDim Preserve X1(X1.GetUpperBound(0) + 1000)
                            ReDim Preserve Y1(Y1.GetUpperBound(0) + 1000)
                            ReDim Preserve X2(X2.GetUpperBound(0) + 1000)
                            ReDim Preserve Y2(Y2.GetUpperBound(0) + 1000)
                        End If 'If SegCnt>UBound(X1) Then
                        X1(SegCnt) = fromPoint.X
                        Y1(SegCnt) = fromPoint.Y
                        X2(SegCnt) = toPoint.X
                        Y2(SegCnt) = toPoint.Y
                        SegCnt += 1
                    End If
                    fromPoint = toPoint
                Next 'For j = 1 To pPC.PointCount - 1
                'Add last Segment to complete Hole
                If SegCnt > X1.GetUpperBound(0) Then
                    ReDim Preserve X1(X1.GetUpperBound(0) + 1000)
                    ReDim Preserve Y1(Y1.GetUpperBound(0) + 1000)
                    ReDim Preserve X2(X2.GetUpperBound(0) + 1000)
                    ReDim Preserve Y2(Y2.GetUpperBound(0) + 1000)
                End If 'If SegCnt>UBound(X1) Then
                X1(SegCnt) = fromPoint.X
                Y1(SegCnt) = fromPoint.Y
                X2(SegCnt) = X1(beginID)
                Y2(SegCnt) = Y1(beginID)
                SegCnt += 1
            Next 'For i = 0 To iInteriorRingCount - 1
        End If 'If iInteriorRingCount>0 Then
    End Sub 'AddPolygon

    ''' <summary>
    ''' Stores ring vertices only, in X1 and Y1; X2 and Y2 are not written. The vertex-based queries
    ''' read only X1 and Y1, so this is enough for QueryClosestDistanceFromPoly, but not for
    ''' QueryClosestDistance.
    ''' </summary>
    Friend Sub AddPolygon2(ByVal pPoly As ESRI.ArcGIS.Geometry.IPolygon, Optional ByVal bExteriorOnly As Boolean = False)
        Dim iExteriorRingCount As Integer
        Dim pExteriorRings() As ESRI.ArcGIS.Geometry.IRing
        Dim iInteriorRingCount As Integer
        Dim pInteriorRings() As ESRI.ArcGIS.Geometry.IRing
        Dim pRingBag As ESRI.ArcGIS.Geometry.IGeometryCollection
        '
        Dim i As Integer
        Dim j As Integer
        Dim pPC As ESRI.ArcGIS.Geometry.IPointCollection
        Dim qPnt As ESRI.ArcGIS.Geometry.IPoint

        iExteriorRingCount = pPoly.ExteriorRingCount
        ReDim pExteriorRings(iExteriorRingCount - 1)
        ' QueryExteriorRings does not work in .NET: it fills only the first element of the
        ' array. The exterior ring bag holds every exterior ring.
        pRingBag = CType(pPoly, ESRI.ArcGIS.Geometry.IPolygon4).ExteriorRingBag
        For i = 0 To iExteriorRingCount - 1
            pExteriorRings(i) = pRingBag.Geometry(i)
        Next
        '
        For i = 0 To iExteriorRingCount - 1
            pPC = CType(pExteriorRings(i), ESRI.ArcGIS.Geometry.IPointCollection)
            ' Starts at index 0, so a closed ring's first point is stored twice. The duplicate
            ' does not change a minimum distance.
            For j = 0 To pPC.PointCount - 1
                qPnt = pPC.Point(j)
                '
                '
                If SegCnt > X1.GetUpperBound(0) Then
                    ReDim Preserve X1(X1.GetUpperBound(0) + 1000)
                    ReDim Preserve Y1(Y1.GetUpperBound(0) + 1000)
                    ReDim Preserve X2(X2.GetUpperBound(0) + 1000)
                    ReDim Preserve Y2(Y2.GetUpperBound(0) + 1000)
                End If
                X1(SegCnt) = qPnt.X
                Y1(SegCnt) = qPnt.Y
                SegCnt += 1
            Next 'For j = 0 To pPC.PointCount - 1
        Next
        If bExteriorOnly Then Exit Sub 'Exit If you do not want Holes
        iInteriorRingCount = pPoly.InteriorRingCount(pExteriorRings(0))
        If iInteriorRingCount > 0 Then
            ReDim pInteriorRings(iInteriorRingCount - 1)
            ' Likewise the first exterior ring's holes come from its interior ring bag.
            pRingBag = CType(pPoly, ESRI.ArcGIS.Geometry.IPolygon4).InteriorRingBag(pExteriorRings(0))
            For i = 0 To iInteriorRingCount - 1
                pInteriorRings(i) = pRingBag.Geometry(i)
            Next
            '
            For i = 0 To iInteriorRingCount - 1
                pPC = CType(pInteriorRings(i), ESRI.ArcGIS.Geometry.IPointCollection)
                ' Starts at 1, so the first point of each hole is taken only from the repeated
                ' closing point.
                For j = 1 To pPC.PointCount - 1
                    qPnt = pPC.Point(j)
                    'Add Segment to array
                    If SegCnt > X1.GetUpperBound(0) Then
                        ReDim Preserve X1(X1.GetUpperBound(0) + 1000)
                        ReDim Preserve Y1(Y1.GetUpperBound(0) + 1000)
                        ReDim Preserve X2(X2.GetUpperBound(0) + 1000)
                        ReDim Preserve Y2(Y2.GetUpperBound(0) + 1000)
                    End If 'If SegCnt>UBound(X1) Then
                    X1(SegCnt) = qPnt.X
                    Y1(SegCnt) = qPnt.Y
                    SegCnt += 1
                Next 'For j = 1 To pPC.PointCount - 1
            Next 'For i = 0 To iInteriorRingCount - 1
        End If 'If iInteriorRingCount>0 Then
    End Sub 'AddPolygon2
#End Region

#Region " Query Functions "
    'Resets all the current variables to zero
    Friend Sub Reset()
        'Erase Shape
        'Fixed To 1000 is sample for most application
        SegCnt = 0
        ' ReDim without Preserve discards all stored coordinates and returns to 1001 slots.
        ReDim X1(1000)
        ReDim Y1(1000)
        ReDim X2(1000)
        ReDim Y2(1000)
    End Sub 'Reset

    '
    ' Name:         QueryClosestDistance
    '
    '
    ' Description:  Returns the closest distance of the current shape
    '   from the xy point.
    '
    ' Input - x and y of a map point
    '
    ' Return: MinDist (closest distance)
    '
    Friend Function QueryClosestDistance(ByVal X As Double, ByVal Y As Double) As Double

        ' GetClosestDistance reads the query point from these fields, so they must be set before
        ' it is called.
        FromX = X
        FromY = Y

        ' Segment 0 seeds the minimum, so at least one segment must be stored. Reads X1 to Y2, so
        ' the shape must come from AddPolygon.
        MinDist = GetClosestDistance(0)

        Dim i As Integer
        Dim CurDist As Double
        For i = 1 To SegCnt - 1
            CurDist = GetClosestDistance(i)
            If CurDist < MinDist Then
                MinDist = CurDist
            End If
        Next 'For i = 1 To SegCnt - 1
        Return MinDist
    End Function 'QueryClosestDistance


    '
    ' Name:        QueryClosestDistanceFromPoly
    '
    '
    ' Description: This function computes the closest distance
    '  from a closed Poly to the current shape.
    '
    ' Input - pPolygon is a closed Polygon geometry
    '
    ' Return - Real (the closest distance between them)


    Friend Function QueryClosestDistanceFromPoly(ByVal pPolygon As ESRI.ArcGIS.Geometry.IPolygon, Optional ByVal bExteriorOnly As Boolean = False) As Double
        ' Starting at Double.MaxValue lets the first vertex always win. An input with no points
        ' returns Double.MaxValue and leaves the Closest properties unchanged.
        Dim MinDistance As Double = Double.MaxValue
        Dim CurDistance As Double
        '
        Dim iExteriorRingCount As Integer
        Dim pExteriorRings() As ESRI.ArcGIS.Geometry.IRing
        Dim iInteriorRingCount As Integer
        Dim pInteriorRings() As ESRI.ArcGIS.Geometry.IRing
        Dim pRingBag As ESRI.ArcGIS.Geometry.IGeometryCollection
        '
        Dim i As Integer
        Dim j As Integer
        Dim pPC As ESRI.ArcGIS.Geometry.IPointCollection
        Dim qPnt As ESRI.ArcGIS.Geometry.IPoint
        '
        iExteriorRingCount = pPolygon.ExteriorRingCount
        ReDim pExteriorRings(iExteriorRingCount - 1)
        ' QueryExteriorRings does not work in .NET: it fills only the first element of the
        ' array. The exterior ring bag holds every exterior ring.
        pRingBag = CType(pPolygon, ESRI.ArcGIS.Geometry.IPolygon4).ExteriorRingBag
        For i = 0 To iExteriorRingCount - 1
            pExteriorRings(i) = pRingBag.Geometry(i)
        Next
        '
        For i = 0 To iExteriorRingCount - 1
            '
            pPC = CType(pExteriorRings(i), ESRI.ArcGIS.Geometry.IPointCollection)
            For j = 0 To pPC.PointCount - 1
                qPnt = pPC.Point(j)
                ' Sets CurrentToX and CurrentToY as a side effect. They must be copied before the
                ' next call overwrites them.
                CurDistance = ClosestDistanceFromPoint(qPnt.X, qPnt.Y)
                ' Strict less-than keeps the first pair found when distances tie.
                If CurDistance < MinDistance Then
                    ClosestFromX = qPnt.X
                    ClosestFromY = qPnt.Y
                    ClosestToX = CurrentToX
                    ClosestToY = CurrentToY
                    MinDistance = CurDistance
                End If
            Next 'For j = 0 To pPC.PointCount - 1
        Next 'For i = 0 To iExteriorRingCount - 1
        ' Skipping holes still records the result in MinDist through Done.
        If bExteriorOnly Then GoTo Done
        '
        iInteriorRingCount = pPolygon.InteriorRingCount(pExteriorRings(0))
        If iInteriorRingCount > 0 Then
            ReDim pInteriorRings(iInteriorRingCount - 1)
            ' Likewise the first exterior ring's holes come from its interior ring bag.
            pRingBag = CType(pPolygon, ESRI.ArcGIS.Geometry.IPolygon4).InteriorRingBag(pExteriorRings(0))
            For i = 0 To iInteriorRingCount - 1
                pInteriorRings(i) = pRingBag.Geometry(i)
            Next
            '
            For i = 0 To iInteriorRingCount - 1
                '
                pPC = CType(pInteriorRings(i), ESRI.ArcGIS.Geometry.IPointCollection)
                ' Skips index 0 like AddPolygon2; a hole's first point is reached through its
                ' repeated closing point.
                For j = 1 To pPC.PointCount - 1
                    qPnt = pPC.Point(j)
                    CurDistance = ClosestDistanceFromPoint(qPnt.X, qPnt.Y)
                    If CurDistance < MinDistance Then
                        ClosestFromX = qPnt.X
                        ClosestFromY = qPnt.Y
                        ClosestToX = CurrentToX
                        ClosestToY = CurrentToY
                        MinDistance = CurDistance
                    End If
                Next 'For j = 1 To pPC.PointCount - 1
            Next 'For i = 0 To iInteriorRingCount - 1
        End If 'If iInteriorRingCount>0 Then

Done:
        MinDist = MinDistance
        Return MinDist
    End Function 'QueryClosestDistanceFromPoly

#End Region

#Region " Private Worker Section "
    ''' <summary>
    ''' Takes the query point from FromX and FromY rather than from parameters.
    ''' </summary>
    Private Function GetClosestDistance(ByVal SegID As Integer) As Double
        ' The distance to the segment itself, so a point that projects beyond either end is
        ' measured to that end, and a segment of no length to its point.
        Return New Geometry.CGPointSegmentDistance().DistanceFromPointToSegment(FromX, FromY, X1(SegID), Y1(SegID), X2(SegID), Y2(SegID))

    End Function 'GetClosestDistance

    'Function: This functions finds the closest distance from a point 
    ' to a collection of vector segments.  It is used internally by 
    ' the QueryClosestDistanceFromPoly function
    ' Input - X,Y  : These are the coordinates of the point
    ' Return - value of the found distance.
    '
    '
    Private Function ClosestDistanceFromPoint(ByVal X As Double, ByVal Y As Double) As Double
        Dim tmpDist As Double
        tmpDist = ModVectorTools.DistanceBetweenCoords(X, Y, Me.X1(0), Me.Y1(0))
        CurrentToX = Me.X1(0)
        CurrentToY = Me.Y1(0)
        Dim i As Integer
        Dim dWeight As Double
        For i = 1 To SegCnt - 1
            dWeight = ModVectorTools.DistanceBetweenCoords(X, Y, X1(i), Y1(i))
            ' Strict less-than keeps the earliest vertex on ties, so CurrentTo always names the
            ' vertex that gave the returned distance.
            If dWeight < tmpDist Then
                tmpDist = dWeight
                CurrentToX = Me.X1(i)
                CurrentToY = Me.Y1(i)
            End If
        Next 'For i = 1 To SegCnt - 1
        'Return shortest distance found
        ClosestDistanceFromPoint = tmpDist
    End Function 'ClosestDistanceFromPoint
#End Region

End Class
End Namespace
