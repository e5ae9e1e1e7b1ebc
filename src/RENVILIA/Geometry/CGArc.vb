Namespace RENVILIA.Geometry
    Friend Class CGArc
        '   ID of arc, assigned by ATNetwork.DefinePolys method
        Friend ID As Integer

        '   Private collection - private interface to SegmentCollection this arc
        '   should contain only one segment after its inital creation, it may
        '   contain many after multisegments are generalized
        Private SC As New CGSegmentCollection

        Friend ReadOnly Property SegmentCount() As Integer
            '   Get count of segments in SegmentCollection
            Get
                Return SC.Count
            End Get
        End Property

        Friend ReadOnly Property LastNodeID() As Integer
            '   Get last node ID in SegmentCollection for this arc
            Get
                Return SC.LastNodeID()
            End Get
        End Property

        Friend ReadOnly Property SegmentCollection() As CGSegmentCollection
            Get
                Return SC
            End Get
        End Property

        ''' <summary>
        ''' Segments attach only to the end of the arc, never its start. A segment that ends there
        ''' is stored reversed with left and right swapped, so the polygons stay relative to the
        ''' direction of travel. Example: with the arc ending at node 7, segment 9 to 7 with
        ''' polygons 1 and 2 is stored as 7 to 9 with 2 and 1. On False the arc is unchanged.
        ''' </summary>
        Friend Function AddSegment(ByVal FromNode As Integer, ByVal ToNode As Integer, ByVal LeftPoly As Integer, ByVal RightPoly As Integer) As Boolean
            '   Add segment to current arc
            '   Return false if the segment does not fit with the existing segments

            '   Check the simplest case - first segment in arc
            If SC.Count = 0 Then
                SC.Add(FromNode, ToNode, LeftPoly, RightPoly)
                Return True
            End If

            '   Check for attachment:
            '   If the segment starts at the end of the existing arc, add segment at end

            If SC.LastNodeID() = FromNode Then
                SC.Add(FromNode, ToNode, LeftPoly, RightPoly)
                Return True
            End If

            '   If the segment ends at the end of the existing arc, add in reverse order
            If SC.LastNodeID = ToNode Then
                '   (polys switched to make ordering same as front end)
                SC.Add(ToNode, FromNode, RightPoly, LeftPoly)
                Return True
            End If

            '   If we reached here, the segment doesn't fit
            Return False
        End Function


        Friend Function GetOrderedNodeIDList() As Integer()
            '   Return an array of nodes for this arc, in order from arc start
            '   to arc end
            Dim NodeListBase As Integer()
            Dim Count As Integer
            ReDim NodeListBase(SC.Count)

            For Count = 0 To (SC.Count - 1)
                NodeListBase(Count) = SC.Item(Count).NodeIDFrom
            Next Count

            ' After the loop Count equals SC.Count, so this fills the extra slot with the last
            ' segment's end node. Example: segments 3 to 5 and 5 to 8 give 3, 5, 8. The arc needs
            ' at least one segment.
            NodeListBase(Count) = SC.Item(Count - 1).NodeIDTo

            Return NodeListBase
        End Function
    End Class
End Namespace
