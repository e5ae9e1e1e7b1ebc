' Builds a polygon from directed segments, each given as from/to node IDs plus left and right
' polygon IDs. A segment goes onto ArcLeft or, failing that, ArcRight, and once both arcs end on
' one node the polygon is Closed. A segment that neither arc takes starts a nested open polygon in
' PC when PC is empty. Whenever an arc grows, any open polygon whose arc end meets the grown arc's
' end is spliced onto it and dropped from PC. GetOrderedNodeIDList then reads the ring as ArcLeft
' forward followed by ArcRight backward.
Namespace RENVILIA.Geometry
Friend Class CGPolygon

    Friend ID As Integer
    Friend ArcLeft As New CGArc
    Friend ArcRight As New CGArc
    ''' <summary>
    ''' Set by AddSegment when both arcs end on the same node; pending polygons with Closed set are
    ''' skipped when splicing.
    ''' </summary>
    Friend Closed As Boolean = False

    ''' <summary>
    ''' Holds open polygons begun from segments that fit neither arc. Each one is spliced into an
    ''' arc and removed from here once an arc end meets one of its arc ends.
    ''' </summary>
    Private PC As New CGPolygonCollection

    Public Sub New()

    End Sub


    ''' <summary>
    ''' ArcRight is tried only when ArcLeft returns False, so the order of these calls decides which
    ''' arc a segment lands on.
    ''' </summary>
    Friend Function AddSegment(ByVal FromNode As Integer, ByVal ToNode As Integer, ByVal LeftPoly As Integer, ByVal RightPoly As Integer) As Boolean

        Dim JoinedLeft As Boolean = False
        Dim JoinedRight As Boolean = False
        Dim JoinedBoth As Boolean = False
        ' The code treats a True result from CGArc.AddSegment as the segment having been attached
        ' to that arc.
        JoinedLeft = ArcLeft.AddSegment(FromNode, ToNode, LeftPoly, RightPoly)

        If JoinedLeft = False Then
            JoinedRight = ArcRight.AddSegment(FromNode, ToNode, LeftPoly, RightPoly)
            If JoinedRight = True And ArcLeft.LastNodeID = ArcRight.LastNodeID Then
                Me.Closed = True
            End If
        Else
            ' Closure is checked after either arc joins, when both arcs now end on one node.
            If ArcLeft.LastNodeID = ArcRight.LastNodeID Then
                Me.Closed = True
            End If
        End If

        ' Splicing runs only while the polygon is still open and one arc just grew, since only the
        ' grown arc's new end can newly meet a pending polygon's arc end.
        If Me.Closed = False And (JoinedLeft = True Or JoinedRight = True) Then

            Dim Cnt As Integer = Me.PC.Count - 1

            For I As Integer = 0 To Cnt
                ' The For limit is read once when the loop starts. After a deletion shrinks Cnt,
                ' this guard ends the loop instead of calling Item past Count, which returns
                ' Nothing.
                If I > Cnt Then Exit For

                'Process all polygons, that are not yet closed
                If Not Me.PC.Item(I).Closed Then

                    ' Only the arc that took the segment is compared: ArcLeft here, ArcRight in
                    ' the Else branch.
                    If JoinedLeft = True Then

                        ' The pending left arc ends where ArcLeft now ends, so it is appended back
                        ' to front with each segment reversed, then the pending right arc follows
                        ' in stored order. Reversing swaps From/To and also the left/right polygon
                        ' IDs, because walking a segment backwards swaps its sides: stored
                        ' (1→2),(2→3) are appended as (3→2),(2→1).
                        If ArcLeft.LastNodeID = PC.Item(I).ArcLeft.LastNodeID Then

                            Dim SC As CGSegmentCollection = Me.PC.Item(I).ArcLeft.SegmentCollection
                            Dim S As CGSegment

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(SC.Count - 1 - N)
                                Me.ArcLeft.AddSegment(S.NodeIDTo, S.NodeIDFrom, S.PolygonIDRight, S.PolygonIDLeft)

                            Next N

                            SC = Me.PC.Item(I).ArcRight.SegmentCollection

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(N)
                                Me.ArcLeft.AddSegment(S.NodeIDFrom, S.NodeIDTo, S.PolygonIDLeft, S.PolygonIDRight)

                            Next N

                            S = Nothing
                            SC = Nothing
                            Me.PC.DeleteItem(I)
                            Cnt = Cnt - 1
                            I = I - 1

                        ElseIf ArcLeft.LastNodeID = Me.PC.Item(I).ArcRight.LastNodeID Then

                            ' Mirror case: the pending right arc ends at ArcLeft's end, so that
                            ' arc is reversed and appended first, then the pending left arc
                            ' follows as stored.
                            Dim SC As CGSegmentCollection = Me.PC.Item(I).ArcRight.SegmentCollection
                            Dim S As CGSegment

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(SC.Count - 1 - N)
                                Me.ArcLeft.AddSegment(S.NodeIDTo, S.NodeIDFrom, S.PolygonIDRight, S.PolygonIDLeft)

                            Next N

                            SC = Me.PC.Item(I).ArcLeft.SegmentCollection

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(N)
                                Me.ArcLeft.AddSegment(S.NodeIDFrom, S.NodeIDTo, S.PolygonIDLeft, S.PolygonIDRight)

                            Next N

                            S = Nothing
                            SC = Nothing
                            Me.PC.DeleteItem(I)
                            Cnt = Cnt - 1
                            I = I - 1

                        End If
                    Else    'If JoinedLeft = True Then

                        ' The same two splices, onto ArcRight, matching either pending arc's end
                        ' against ArcRight's end.
                        If ArcRight.LastNodeID = Me.PC.Item(I).ArcLeft.LastNodeID Then

                            Dim SC As CGSegmentCollection = Me.PC.Item(I).ArcLeft.SegmentCollection
                            Dim S As CGSegment

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(SC.Count - 1 - N)
                                Me.ArcRight.AddSegment(S.NodeIDTo, S.NodeIDFrom, S.PolygonIDRight, S.PolygonIDLeft)

                            Next N

                            SC = Me.PC.Item(I).ArcRight.SegmentCollection

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(N)
                                Me.ArcRight.AddSegment(S.NodeIDFrom, S.NodeIDTo, S.PolygonIDLeft, S.PolygonIDRight)

                            Next N

                            S = Nothing
                            SC = Nothing
                            Me.PC.DeleteItem(I)
                            Cnt = Cnt - 1
                            I = I - 1

                        ElseIf ArcRight.LastNodeID = Me.PC.Item(I).ArcRight.LastNodeID Then

                            Dim SC As CGSegmentCollection = Me.PC.Item(I).ArcRight.SegmentCollection
                            Dim S As CGSegment

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(SC.Count - 1 - N)
                                Me.ArcRight.AddSegment(S.NodeIDTo, S.NodeIDFrom, S.PolygonIDRight, S.PolygonIDLeft)

                            Next N

                            SC = Me.PC.Item(I).ArcLeft.SegmentCollection

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(N)
                                Me.ArcRight.AddSegment(S.NodeIDFrom, S.NodeIDTo, S.PolygonIDLeft, S.PolygonIDRight)

                            Next N

                            S = Nothing
                            SC = Nothing
                            Me.PC.DeleteItem(I)
                            Cnt = Cnt - 1
                            I = I - 1

                        End If
                    End If

                End If

            Next I

        End If

        If JoinedLeft = False And JoinedRight = False Then

            ' With PC empty, the segment seeds a nested polygon; otherwise it is stored nowhere
            ' and the method returns False after the loop below.
            If PC.Count = 0 Then

                ' The nested polygon gets fresh arcs and an empty PC from its field initializers,
                ' so the recursive AddSegment runs the same logic one level down; its Boolean
                ' result is not used.
                Dim P As New CGPolygon()
                P.ID = -Me.ID                     'first polygon should have negative ID !?

                P.AddSegment(FromNode, ToNode, LeftPoly, RightPoly)

                Me.PC.Add(P)

            Else
                Dim Cnt As Integer = Me.PC.Count - 1

                For I As Integer = 0 To Cnt
                    ' Same guard as above against the For limit being fixed at loop start.
                    If I > Cnt Then Exit For

                    If JoinedLeft = True Then

                        If ArcLeft.LastNodeID = Me.PC.Item(I).ArcLeft.LastNodeID Then

                            Dim SC As CGSegmentCollection = Me.PC.Item(I).ArcLeft.SegmentCollection
                            Dim S As CGSegment

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(SC.Count - 1 - N)
                                Me.ArcLeft.AddSegment(S.NodeIDTo, S.NodeIDFrom, S.PolygonIDRight, S.PolygonIDLeft)

                            Next N

                            SC = Me.PC.Item(I).ArcRight.SegmentCollection

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(N)
                                Me.ArcLeft.AddSegment(S.NodeIDFrom, S.NodeIDTo, S.PolygonIDLeft, S.PolygonIDRight)

                            Next N

                            S = Nothing
                            SC = Nothing
                            Me.PC.DeleteItem(I)
                            Cnt = Cnt - 1
                            I = I - 1

                        ElseIf ArcLeft.LastNodeID = Me.PC.Item(I).ArcRight.LastNodeID Then

                            Dim SC As CGSegmentCollection = Me.PC.Item(I).ArcRight.SegmentCollection
                            Dim S As CGSegment

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(SC.Count - 1 - N)
                                Me.ArcLeft.AddSegment(S.NodeIDTo, S.NodeIDFrom, S.PolygonIDRight, S.PolygonIDLeft)

                            Next N

                            SC = Me.PC.Item(I).ArcLeft.SegmentCollection

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(N)
                                Me.ArcLeft.AddSegment(S.NodeIDFrom, S.NodeIDTo, S.PolygonIDLeft, S.PolygonIDRight)

                            Next N

                            S = Nothing
                            SC = Nothing
                            Me.PC.DeleteItem(I)
                            Cnt = Cnt - 1
                            I = I - 1

                        End If
                    Else    'If JoinedLeft = True Then

                        ' A pending polygon whose left arc end meets ArcRight's end is spliced
                        ' onto ArcRight as above, even though the segment itself was not placed.
                        If ArcRight.LastNodeID = Me.PC.Item(I).ArcLeft.LastNodeID Then

                            Dim SC As CGSegmentCollection = Me.PC.Item(I).ArcLeft.SegmentCollection
                            Dim S As CGSegment

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(SC.Count - 1 - N)
                                Me.ArcRight.AddSegment(S.NodeIDTo, S.NodeIDFrom, S.PolygonIDRight, S.PolygonIDLeft)

                            Next N

                            SC = Me.PC.Item(I).ArcRight.SegmentCollection

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(N)
                                Me.ArcRight.AddSegment(S.NodeIDFrom, S.NodeIDTo, S.PolygonIDLeft, S.PolygonIDRight)

                            Next N

                            S = Nothing
                            SC = Nothing
                            Me.PC.DeleteItem(I)
                            Cnt = Cnt - 1
                            I = I - 1

                        ElseIf ArcRight.LastNodeID = Me.PC.Item(I).ArcRight.LastNodeID Then

                            Dim SC As CGSegmentCollection = Me.PC.Item(I).ArcRight.SegmentCollection
                            Dim S As CGSegment

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(SC.Count - 1 - N)
                                Me.ArcRight.AddSegment(S.NodeIDTo, S.NodeIDFrom, S.PolygonIDRight, S.PolygonIDLeft)

                            Next N

                            SC = Me.PC.Item(I).ArcLeft.SegmentCollection

                            For N As Integer = 0 To SC.Count - 1

                                S = SC.Item(N)
                                Me.ArcRight.AddSegment(S.NodeIDFrom, S.NodeIDTo, S.PolygonIDLeft, S.PolygonIDRight)

                            Next N

                            S = Nothing
                            SC = Nothing
                            Me.PC.DeleteItem(I)
                            Cnt = Cnt - 1
                            I = I - 1

                        End If
                    End If

                Next I

                ' Neither arc took the segment and the open polygon exists already, so the
                ' segment is placed nowhere.
                Return False

            End If

        End If

        ' The segment was placed on an arc or in the new open polygon.
        Return True

    End Function

    Friend Function GetOrderedNodeIDList() As Integer()
        Dim ALeft() As Integer = Me.ArcLeft.GetOrderedNodeIDList
        Dim ARight() As Integer = Me.ArcRight.GetOrderedNodeIDList

        ' Sized by the total segment count of both arcs.
        Dim RArray(Me.ArcLeft.SegmentCount + Me.ArcRight.SegmentCount - 1) As Integer

        Dim ID As Integer = 0

        For I As Integer = 0 To ALeft.GetUpperBound(0)
            RArray(ID) = ALeft(I)
            ID = ID + 1
        Next I

        ' Indices 1 to upper bound - 1 skip ARight's first and last entries, and reading from the
        ' top reverses it. With ALeft {1,2,3} and ARight {1,4,3}, two segments each, RArray gets
        ' four slots and ends as {1,2,3,4}.
        For I As Integer = 1 To ARight.GetUpperBound(0) - 1
            RArray(ID) = ARight(ARight.GetUpperBound(0) - I)
            ID = ID + 1
        Next I
        Return RArray
    End Function 'Return Node lines ordered
End Class
End Namespace
