Namespace RENVILIA.AOAnalysis
''' <summary>Simple class to store (x,y) coordinate pairs.</summary>
''' <remarks>This is a class to quickly store (x,y) coordinate pairs during 
''' runtime and retrieve them later. In the future there will be some method 
''' added to export and import these points to an in memory point class that
''' will in turn use the ESRI geometry components to work with points in the
''' memory storage class. Currently, I do not know how to insert (x,y) points
''' into the geodatabse component of a point geometry. Do this and the separate
''' (x,y) storage class goes away.</remarks>
Friend Class UTCoordinateCollection
    ''' <summary>
    ''' Parallel arrays. dW is allocated only in weighted mode, so every access to it is guarded by
    ''' bWeights.
    ''' </summary>
    Private dX() As Double
    Private dY() As Double
    Private dW() As Double
    Private Cnt As Integer
    Private INCR As Integer = 1000
    Private XMin As Double
    Private YMin As Double
    Private XMax As Double
    Private YMax As Double
    ''' <summary>
    ''' Extents are computed on first request. After that, each added point updates them, so they
    ''' stay current without a rescan.
    ''' </summary>
    Private bHasStats As Boolean = False
    Private bWeights As Boolean = False 'Indicates that this collection holds weighted points

    ''' <summary></summary>
    ''' <param name="UseWeights">Indicater of addition arrray for weights. Used when clustering. Note that when use ID is used, the true value is an index on a time series/weight/id object.
    ''' If not weigthed, value is the index of a time series object.</param>
    ''' <param name="InitLength">Approximate nbr of points to start with. Prevents frequent ReDim Preserve calls if you expect lots of data.</param>
    ''' <remarks></remarks>
    Friend Sub New(Optional ByVal UseWeights As Boolean = False, Optional ByVal InitLength As Integer = 1000)
        ' ReDim sets the upper bound, giving InitLength + 1 slots.
        ReDim dX(InitLength)
        ReDim dY(InitLength)
        bWeights = UseWeights
        If (bWeights) Then
            ReDim dW(InitLength)
        End If
        Cnt = 0
    End Sub

    Friend Sub AddCoordinate(ByVal X As Double, ByVal Y As Double, Optional ByVal Weight As Double = 1)
        If Cnt > dX.GetUpperBound(0) Then
            ReDim Preserve dX(dX.GetUpperBound(0) + INCR)
            ReDim Preserve dY(dY.GetUpperBound(0) + INCR)
            If (bWeights) Then ReDim Preserve dW(dW.GetUpperBound(0) + INCR)
        End If

        dX(Cnt) = X
        dY(Cnt) = Y
        If (bWeights) Then dW(Cnt) = Weight
        ' Before the first extent request, nothing is tracked here; CalcStats later scans every
        ' stored point.
        If bHasStats Then
            If dX(Cnt) < XMin Then XMin = dX(Cnt)
            If dX(Cnt) > XMax Then XMax = dX(Cnt)
            If dY(Cnt) < YMin Then YMin = dY(Cnt)
            If dY(Cnt) > YMax Then YMax = dY(Cnt)
        End If

        Cnt = Cnt + 1
    End Sub
    Friend Sub AddCoordinates(ByVal XYArray(,) As Double, Optional ByVal Weights() As Double = Nothing)
        Dim i As Integer
        For i = 0 To XYArray.GetUpperBound(0)
            If Cnt > dX.GetUpperBound(0) Then
                ReDim Preserve dX(dX.GetUpperBound(0) + INCR)
                ReDim Preserve dY(dY.GetUpperBound(0) + INCR)
                If (bWeights) Then ReDim Preserve dW(dW.GetUpperBound(0) + INCR)
            End If

            ' Column 0 of XYArray is X and column 1 is Y.
            dX(Cnt) = XYArray(i, 0)
            dY(Cnt) = XYArray(i, 1)
            ' In weighted mode, Weights needs at least as many entries as XYArray has rows.
            ' Otherwise Weights is ignored.
            If (bWeights) Then dW(Cnt) = Weights(i)
            If bHasStats Then
                If dX(Cnt) < XMin Then XMin = dX(Cnt)
                If dX(Cnt) > XMax Then XMax = dX(Cnt)
                If dY(Cnt) < YMin Then YMin = dY(Cnt)
                If dY(Cnt) > YMax Then YMax = dY(Cnt)
            End If

            Cnt = Cnt + 1
        Next
    End Sub

    Friend Function ItemX(ByVal index As Integer) As Double
        If index >= 0 AndAlso index < Cnt Then
            Return dX(index)
        Else
            ' An out-of-range index yields 0, which cannot be told apart from a real zero
            ' coordinate.
            Return 0
        End If
    End Function

    Friend Function ItemY(ByVal index As Integer) As Double
        If index >= 0 AndAlso index < Cnt Then
            Return dY(index)
        Else
            Return 0
        End If
    End Function

    Friend Function ItemWeight(ByVal index As Integer) As Double
        If bWeights And index >= 0 AndAlso index < Cnt Then
            Return dW(index)
        Else
            ' Unweighted collections and out-of-range indices report 1, matching the default
            ' weight in AddCoordinate.
            Return 1
        End If
    End Function

    Friend Function Count() As Integer
        Count = Cnt
    End Function

    Private Sub CalcStats()
        Dim i As Integer

        ' An empty collection reports a zero extent and leaves bHasStats False, so the extent is
        ' recomputed on later calls.
        If Cnt = 0 Then
            XMin = 0
            XMax = 0
            YMin = 0
            YMax = 0
        Else
            XMin = dX(0)
            XMax = dX(0)
            YMin = dY(0)
            YMax = dY(0)
            For i = 1 To Cnt - 1
                If dX(i) < XMin Then XMin = dX(i)
                If dX(i) > XMax Then XMax = dX(i)
                If dY(i) < YMin Then YMin = dY(i)
                If dY(i) > YMax Then YMax = dY(i)
            Next
            bHasStats = True
        End If
    End Sub

    Friend Function ExtentXMin() As Double
        If Not bHasStats Then CalcStats()
        Return XMin
    End Function

    Friend Function ExtentXMax() As Double
        If Not bHasStats Then CalcStats()
        Return XMax
    End Function

    Friend Function ExtentYMin() As Double
        If Not bHasStats Then CalcStats()
        Return YMin
    End Function

    Friend Function ExtentYMax() As Double
        If Not bHasStats Then CalcStats()
        Return YMax
    End Function

    Friend Sub Clear()
        ' Clear resets capacity to INCR + 1 slots and keeps the weighted mode chosen in New.
        ReDim dX(INCR)
        ReDim dY(INCR)
        bHasStats = False
        XMin = 0 : YMin = 0 : XMax = 0 : YMax = 0
        If (bWeights) Then ReDim dW(INCR)
        Cnt = 0
    End Sub
End Class
End Namespace
