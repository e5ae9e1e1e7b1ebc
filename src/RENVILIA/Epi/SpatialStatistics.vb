' Measures how closely a binary grid's totals match observed totals by summing squared
' differences. One class compares row totals with a vector; the other compares both row and column
' totals with an observed grid.
Namespace RENVILIA.Epi

    ''' <summary>
    ''' Keeps a reference to the grid it is given; nothing is computed.
    ''' </summary>
    Friend Class BinarySummaryStatisticsMultisite
        Private Data(,) As Integer
        Private NOccTotal As Integer

        Friend Sub New(ByVal BinaryArray(,) As Integer)
            Data = BinaryArray
        End Sub
    End Class

    Friend Class BinaryArrayPairSumsOfSquares
        '1 dimensional

        Private ss As Double = 0.0

        ''' <summary>
        ''' Sums (ObservedSums(i) − row total)² over the rows; observed 3 and 1 against row totals 2
        ''' and 1 give 1.
        ''' </summary>
        Friend Sub New(ByVal ObservedSums() As Integer, ByVal BinaryArray(,) As Integer)
            Dim i, j, newS As Integer
            For i = 0 To BinaryArray.GetUpperBound(0)
                newS = 0
                For j = 0 To BinaryArray.GetUpperBound(1)
                    newS += BinaryArray(i, j)
                Next j
                ss += (ObservedSums(i) - newS) ^ 2
            Next i

        End Sub

        Friend ReadOnly Property SumsOfSquares() As Double
            Get
                Return ss
            End Get
        End Property

    End Class

    Friend Class BinaryArrayPairSumsOfSquares2
        '2 dimensional

        Private ssr As Double = 0.0
        Private ssc As Double = 0.0

        ''' <summary>
        ''' Example: Observed {{1,0},{1,1}} against {{1,1},{0,1}} gives row totals 1, 2 against 2, 1
        ''' and column totals 2, 1 against 1, 2, so both sums are 2.
        ''' </summary>
        Friend Sub New(ByVal Observed(,) As Integer, ByVal BinaryArray(,) As Integer)
            Dim i, j, newSr, newSc As Integer

            For i = 0 To BinaryArray.GetUpperBound(0)
                newSr = 0 : newSc = 0
                For j = 0 To BinaryArray.GetUpperBound(1)
                    newSr += BinaryArray(i, j)
                    newSc += Observed(i, j)
                Next j
                ssr += (newSc - newSr) ^ 2
            Next i

            For j = 0 To BinaryArray.GetUpperBound(1)
                newSr = 0 : newSc = 0
                For i = 0 To BinaryArray.GetUpperBound(0)
                    newSr += BinaryArray(i, j)
                    newSc += Observed(i, j)
                Next i
                ssc += (newSc - newSr) ^ 2
            Next j
        End Sub

        Friend ReadOnly Property SumsOfSquaresRows() As Double
            Get
                Return ssr
            End Get
        End Property

        Friend ReadOnly Property SumsOfSquaresCols() As Double
            Get
                Return ssc
            End Get
        End Property

    End Class

End Namespace
