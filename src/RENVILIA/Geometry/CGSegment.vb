' Holds one directed segment between two node IDs, with the IDs of the polygons on its left and
' right. CGPolygon swaps both pairs when it appends a segment reversed.
Namespace RENVILIA.Geometry
Friend Class CGSegment

    Friend ID As Integer
    Friend NodeIDFrom As Integer
    Friend NodeIDTo As Integer
    Friend PolygonIDLeft As Integer
    Friend PolygonIDRight As Integer

    Public Sub New()

    End Sub

    Public Sub New(ByVal SegmentID As Integer, ByVal FromNodeID As Integer, ByVal ToNodeID As Integer, ByVal LeftPolygonID As Integer, ByVal RightPolygonID As Integer)
        ID = SegmentID
        NodeIDFrom = FromNodeID
        NodeIDTo = ToNodeID
        PolygonIDLeft = LeftPolygonID
        PolygonIDRight = RightPolygonID
    End Sub

End Class
End Namespace
