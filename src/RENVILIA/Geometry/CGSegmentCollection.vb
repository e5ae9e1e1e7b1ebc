' Keeps segments in a growable array (101 slots, grown by 100) in insertion order and issues IDs
' from SID. Adding a whole segment pushes SID past its ID, and Add by node IDs takes SID and
' advances it.
Namespace RENVILIA.Geometry
Friend Class CGSegmentCollection

    Private Segments(100) As CGSegment
    Private Cnt As Integer
    Private SID As Integer   'Segment  - id

    Public Sub New()

    End Sub

    Friend ReadOnly Property Count() As Integer
        Get
            Return Me.Cnt
        End Get
    End Property

    Friend Sub Add(ByVal Segment As CGSegment)

        If Me.Cnt > Me.Segments.GetUpperBound(0) Then
            ReDim Preserve Segments(Me.Segments.GetUpperBound(0) + 100)
        End If

        ' When the added ID reaches or exceeds SID, SID moves past it.
        If Segment.ID >= Me.SID Then
            Me.SID = Segment.ID + 1
        End If

        Me.Segments(Me.Cnt) = Segment

        'Increment Count
        Me.Cnt = Me.Cnt + 1

    End Sub

    ''' <summary>
    ''' The new segment gets the current SID; no ID is returned.
    ''' </summary>
    Friend Sub Add(ByVal FromNode As Integer, ByVal ToNode As Integer, ByVal LeftPoly As Integer, ByVal RightPoly As Integer)

        Dim Segment As New CGSegment(SID, FromNode, ToNode, LeftPoly, RightPoly)

        Me.SID = Me.SID + 1

        If Me.Cnt > Me.Segments.GetUpperBound(0) Then
            ReDim Preserve Segments(Me.Segments.GetUpperBound(0) + 100)
        End If

        Me.Segments(Me.Cnt) = Segment

        'Increment Count
        Me.Cnt = Me.Cnt + 1

    End Sub

    Friend Function Item(ByVal index As Integer) As CGSegment

        If index >= Me.Cnt Then
            Return Nothing
        Else
            Return Me.Segments(index)
        End If

    End Function

    ''' <summary>
    ''' Returns NodeIDTo of the segment added last, or -1 when the collection is empty.
    ''' </summary>
    Friend Function LastNodeID() As Integer

        If Cnt > 0 Then
            Return Segments(Cnt - 1).NodeIDTo
        End If

        Return -1

    End Function

End Class
End Namespace
