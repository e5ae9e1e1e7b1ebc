Namespace RENVILIA.Geometry
Friend Class CGPolygonCollection

    ''' <summary>
    ''' The array starts with 101 slots; both Add overloads grow it by 100 whenever Cnt passes the
    ''' upper bound.
    ''' </summary>
    Private Polygons(100) As CGPolygon
    Private Cnt As Integer
    Private PID As Integer
    Private i As Integer

    Public Sub New()

    End Sub

    Friend ReadOnly Property Count() As Integer
        Get
            Return Me.Cnt
        End Get
    End Property

    Friend Sub Add(ByVal Polygon As CGPolygon)

        If Me.Cnt > Me.Polygons.GetUpperBound(0) Then
            ReDim Preserve Polygons(Me.Polygons.GetUpperBound(0) + 100)
        End If

        ' When the added ID reaches or exceeds PID, PID moves past it, keeping generated IDs above those
        ' added by hand.
        If Polygon.ID >= Me.PID Then
            Me.PID = Polygon.ID + 1
        End If

        Me.Polygons(Me.Cnt) = Polygon

        'Increment Count
        Me.Cnt = Me.Cnt + 1

    End Sub

    ''' <summary>
    ''' Creates an empty polygon, stores it, and returns its new ID.
    ''' </summary>
    Friend Function Add() As Integer

        Dim P As New CGPolygon

        'Set defaults and assign new id
        P.ID = Me.PID

        Me.PID = Me.PID + 1
        If Me.Cnt > Me.Polygons.GetUpperBound(0) Then
            ReDim Preserve Polygons(Me.Polygons.GetUpperBound(0) + 100)
        End If

        Me.Polygons(Me.Cnt) = P

        'Increment Count
        Me.Cnt = Me.Cnt + 1

        Return P.ID

    End Function

    Friend Function Item(ByVal index As Integer) As CGPolygon

        If index < Me.Cnt Then
            Return Me.Polygons(index)
        Else
            Return Nothing
        End If

    End Function

    Friend Function GetPolygonByID(ByVal PolyID As Integer) As CGPolygon

        For I As Integer = 0 To Me.Cnt - 1

            If Me.Polygons(I).ID = PolyID Then
                Return Me.Polygons(I)
            End If

        Next I

        Return Nothing

    End Function

    Friend Sub DeleteItem(ByVal index As Integer)

        ' An index at or past Count is ignored. After the shift, the old last slot still holds its
        ' reference, but Count and Item no longer reach it and the next Add overwrites it.
        If index <= Cnt - 1 Then

            For I As Integer = index To Cnt - 2

                Me.Polygons(I) = Me.Polygons(I + 1)

            Next I

            Me.Cnt = Me.Cnt - 1

        End If

    End Sub

End Class
End Namespace
