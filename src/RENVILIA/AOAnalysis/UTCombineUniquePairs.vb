Namespace RENVILIA.AOAnalysis
''' <summary>A simple class to index unique pairs of values</summary>
''' <remarks>When given a pair of interger values (e.g. 4 and 7), this class will
''' return a sequential interger index value (starting with 1). If the same pair of 
''' values are passed in subsequently, then the same index value is returned. Ordering
''' is important, thus (4,7) will generate a different index value than (7,4). Currently,
''' this class is used to create unique category codes that represent the unique 
''' combinations of overlaping polygons from two layers.</remarks>
Friend Class UTCombineUniquePairs
    ''' <summary>
    ''' Parallel arrays: slot i holds the pair whose code is i + 1, and only the first Cnt slots are
    ''' in use.
    ''' </summary>
    Private UV1() As Integer 'a pair of unique values
    Private UV2() As Integer 'a pair of unique values
    Private UVNew() As Integer 'store previous value to prevent overwrite in case of redim
    Private Cnt As Integer
    Private INCR As Integer = 1000 'Number of items to add each time we redim

    ''' <summary></summary>
    ''' <param name="InitLength">Expected number of unique pairs</param>
    ''' <remarks></remarks>
    Friend Sub New(Optional ByVal InitLength As Integer = 1000)
        ' ReDim sets the upper bound, so the default of 1000 gives 1001 slots.
        ReDim UV1(InitLength)
        ReDim UV2(InitLength)
        Cnt = 0
    End Sub

    ''' <summary>Given two numbers value1 and value2, return the index value.</summary>
    ''' <param name="Value1">Base index value</param>
    ''' <param name="Value2">Sub index value</param>
    ''' <returns>Returns a unique index value, or a  pre-existing index value</returns>
    ''' <remarks>The index value is 1-based</remarks>
    Friend Function GetBewUniqueValueCode(ByVal Value1 As Integer, ByVal Value2 As Integer) As Integer
        Dim i As Integer
        Dim bFound As Boolean = False
        If Cnt = 0 Then
            UV1(0) = Value1
            UV2(0) = Value2
            Cnt = 1
        Else
            ' A linear search, so each lookup costs time in proportion to the pairs already
            ' stored. A match sets bFound and leaves i at the matching slot.
            For i = 0 To Cnt - 1
                If UV1(i) = Value1 AndAlso UV2(i) = Value2 Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound = True Then
                GetBewUniqueValueCode = i + 1
                Exit Function
            End If
            ' Grows by INCR only when full. With the default, the bound of 1000 becomes 2000 once
            ' the 1002nd pair arrives.
            If Cnt > UV1.GetUpperBound(0) Then
                ReDim Preserve UV1(UV1.GetUpperBound(0) + INCR)
                ReDim Preserve UV2(UV2.GetUpperBound(0) + INCR)
            End If
            UV1(Cnt) = Value1
            UV2(Cnt) = Value2
            Cnt = Cnt + 1
        End If
        ' A new pair's code is the new count, so the third distinct pair gets 3.
        Return Cnt
    End Function

    Friend Function Count() As Integer
        Count = Cnt
    End Function

    Friend Sub Clear()
        ' Clear always restores INCR + 1 slots, whatever InitLength was.
        ReDim UV1(INCR)
        ReDim UV2(INCR)
        Cnt = 0
    End Sub
End Class
End Namespace
