' Growable list of polygons paired with integer IDs, held in two parallel arrays that always share
' the same index. Add appends to both arrays and grows them together when they are full.
' GetPolygon and GetID return Nothing or 0 for indices at or beyond Count. Reset empties the list
' and goes back to N+1 slots.
Option Explicit On

Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA

    Friend Class UTPolygonCollection

#Region "Class Member Variables"

        ''' <summary>
        ''' Used both as the starting upper bound, which gives N+1 slots, and as the growth step in
        ''' Add.
        ''' </summary>
        Private N As Integer
        Private Polys() As IPolygon4
        Private IDs() As Integer
        Private ValCnt As Integer

#End Region

#Region "Constructor"

        Friend Sub New()
            N = 10
            ReDim Polys(N)
            ReDim IDs(N)
            ValCnt = 0
        End Sub

        ''' <summary>
        ''' A Dimension of 0 gives one slot, and Add then grows the arrays by one slot at a time.
        ''' </summary>
        Friend Sub New(ByVal Dimension As Integer)
            N = Dimension
            ReDim Polys(N)
            ReDim IDs(N)
            ValCnt = 0
        End Sub

#End Region

        ''' <summary>
        ''' Drops every stored reference and shrinks back to N+1 slots, even if the list had grown.
        ''' </summary>
        Friend Sub Reset()
            ReDim Polys(N)
            ReDim IDs(N)
            ValCnt = 0
        End Sub

        Friend Sub Add(ByVal pPoly As IPolygon4, Optional ByVal ID As Integer = 0)
            ' When every slot is filled, both arrays grow by N slots (at least one). With N=10, the
            ' capacity goes 11, 21, 31 and so on.
            If ValCnt > Polys.GetUpperBound(0) Then
                ReDim Preserve Polys(Polys.GetUpperBound(0) + Math.Max(N, 1))
                ReDim Preserve IDs(IDs.GetUpperBound(0) + Math.Max(N, 1))
            End If
            Polys(ValCnt) = pPoly
            IDs(ValCnt) = ID
            ValCnt = ValCnt + 1
        End Sub

        Friend Function GetPolygon(ByVal Index As Integer) As IPolygon4
            If Index >= 0 And Index < ValCnt Then
                GetPolygon = Polys(Index)
            Else
                GetPolygon = Nothing
            End If
        End Function

        Friend Function GetID(ByVal Index As Integer) As Integer
            If Index >= 0 And Index < ValCnt Then
                GetID = IDs(Index)
            Else
                GetID = 0
            End If
        End Function

        Friend ReadOnly Property Count() As Integer
            Get
                Count = ValCnt
            End Get
        End Property

        ''' <summary>
        ''' Clears the slot without changing Count, so GetPolygon returns Nothing and GetID returns
        ''' 0 for that index. An index outside the arrays raises an exception, which is rethrown.
        ''' </summary>
        Friend Sub SetPolygonToNothing(ByVal index As Integer)
            Try
                Polys(index) = Nothing
                IDs(index) = Nothing
            Catch exError As Exception
                Throw
            End Try
        End Sub

    End Class

End Namespace
