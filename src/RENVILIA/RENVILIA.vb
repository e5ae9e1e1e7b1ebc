Option Strict OFF
Imports System.Math

Namespace RENVILIA

    ''' <summary>A customized class that can keep track of unique node identifiers sorted in terms of a secondary piece of
    ''' information.  For example, one's interested in the top five vertices based upon a certain criterion.</summary>
    Friend Class UTUIDOrderedStackTracker

        ''' <summary>
        ''' N is the fixed capacity used by AddIfLarger and AddIfSmaller. Vals(i) and Data(i) always
        ''' describe the same entry.
        ''' </summary>
        Private N As Integer
        Private Vals() As String
        Private ValCnt As Integer
        Private MinVal As Double = 0, MaxVal As Double = 0
        Private MinValPos As Integer, MaxValPos As Integer
        Private Data() As Double
        Private RNG As GardaTia.RENVILIA.Math.RandomNumberGenerator

        '''<summary>Creates a new instance of the UTUIDOrderedStackTracker class and provides a value for the stack size</summary>
        Friend Sub New()
            N = 100
            ReDim Vals(N - 1)
            ReDim Data(N - 1)
            ValCnt = 0
            RNG = New GardaTia.RENVILIA.Math.RandomNumberGenerator()
        End Sub

        '''<summary>Creates a new instance of the UTUIDOrderedStackTracker class and provides a value for the stack size</summary>
        '''<param name="StackSize">The desired stack size</param>
        Friend Sub New(ByVal StackSize As Integer)
            N = StackSize
            ReDim Vals(N - 1)
            ReDim Data(N - 1)
            ValCnt = 0
            RNG = New GardaTia.RENVILIA.Math.RandomNumberGenerator()
        End Sub

        ''' <summary>Resets or clears the contents of the class.</summary>
        Friend Sub Reset()
            ReDim Vals(N - 1)
            ReDim Data(N - 1)
            ValCnt = 0
            MinVal = 0 : MaxVal = 0
            MinValPos = 0 : MaxValPos = 0
        End Sub

        ''' <summary>Provided with a value, the Add method determines if it is larger than the values in the stack.
        ''' If so, it replaces the smallest value with UID and the supplied Value.  If not, the array is left unchanged.</summary>
        ''' <param name="UID">The unique identifier (the array key).</param>
        ''' <param name="Value">The value that the array is sorted by, note that the first value is the base number.</param>
        Friend Sub AddIfLarger(ByVal UID As String, ByVal Value As Double)
            ' Until N entries are held, every value is stored whatever its size. Filtering starts
            ' only once the arrays are full.
            If ValCnt < N Then
                If ValCnt = 0 Then
                    Vals(0) = UID : Data(0) = Value
                    ValCnt = ValCnt + 1
                    MinVal = Value : MaxVal = Value
                    MinValPos = 0 : MaxValPos = 0
                Else
                    Vals(ValCnt) = UID : Data(ValCnt) = Value
                    If Value > MaxVal Then
                        MaxVal = Value
                        MaxValPos = ValCnt
                    ElseIf Value = MaxVal Then
                        ' A tie with the maximum moves MaxValPos to the new entry only when
                        ' RNG.NextValue exceeds 0.5, so which of several equal values is tracked
                        ' is not fixed. The minimum ties below work the same way.
                        If RNG.NextValue > 0.5 Then MaxValPos = ValCnt
                    End If
                    If Value < MinVal Then
                        MinVal = Value
                        MinValPos = ValCnt
                    ElseIf Value = MinVal Then
                        If RNG.NextValue > 0.5 Then MinValPos = ValCnt
                    End If
                    ValCnt = ValCnt + 1
                End If
            Else
                ' Once the arrays are full, a value replaces the entry at MinValPos only if it is
                ' strictly greater. A value equal to the minimum is dropped. With N = 3 holding 2,
                ' 5 and 7, adding 4 replaces 2, and the rescan finds 4 as the new minimum.
                If Value > MinVal Then
                    Data(MinValPos) = Value : Vals(MinValPos) = UID
                    If Value > MaxVal Then
                        MaxVal = Value
                        MaxValPos = MinValPos
                    ElseIf Value = MaxVal Then
                        If RNG.NextValue > 0.5 Then MaxValPos = MinValPos
                    End If
                    ' The evicted entry was the minimum, so the minimum is rebuilt by scanning all
                    ' ValCnt entries, at a cost of O(N) per accepted value. Among equal values
                    ' here the lowest index wins, not a random one.
                    MinVal = Data(0) : MinValPos = 0
                    For i As Integer = 1 To ValCnt - 1
                        If Data(i) < MinVal Then MinVal = Data(i) : MinValPos = i
                    Next i
                End If
            End If
        End Sub

        ''' <summary>Provided with a value, the Add method determines if it is smaller than the values in the stack.
        ''' If so, it replaces the largest value with UID and the supplied Value.  If not, the array is left unchanged.</summary>
        ''' <param name="UID">The unique identifier (the array key).</param>
        ''' <param name="Value">The value that the array is sorted by, note that the first value is the base number.</param>
        Friend Sub AddIfSmaller(ByVal UID As String, ByVal Value As Double)
            If ValCnt < N Then
                If ValCnt = 0 Then
                    Vals(0) = UID : Data(0) = Value
                    ValCnt = ValCnt + 1
                    MinVal = Value : MaxVal = Value
                    MinValPos = 0 : MaxValPos = 0
                Else
                    Vals(ValCnt) = UID : Data(ValCnt) = Value
                    If Value > MaxVal Then
                        MaxVal = Value
                        MaxValPos = ValCnt
                    ElseIf Value = MaxVal Then
                        If RNG.NextValue > 0.5 Then MaxValPos = ValCnt
                    End If
                    If Value < MinVal Then
                        MinVal = Value
                        MinValPos = ValCnt
                    ElseIf Value = MinVal Then
                        If RNG.NextValue > 0.5 Then MinValPos = ValCnt
                    End If
                    ValCnt = ValCnt + 1
                End If
            Else
                ' Mirrors AddIfLarger. Once full, only a strictly smaller value replaces the entry
                ' at MaxValPos, and the maximum is then rebuilt by a full scan.
                If Value < MaxVal Then
                    Data(MaxValPos) = Value : Vals(MaxValPos) = UID
                    If Value < MinVal Then
                        MinVal = Value
                        MinValPos = MaxValPos
                    ElseIf Value = MinVal Then
                        If RNG.NextValue > 0.5 Then MinValPos = MaxValPos
                    End If
                    MaxVal = Data(0) : MaxValPos = 0
                    For i As Integer = 1 To ValCnt - 1
                        If Data(i) > MaxVal Then MaxVal = Data(i) : MaxValPos = i
                    Next i
                End If
            End If
        End Sub

        ''' <summary>Appends the UID and the supplied value to the arrays, expanding them if necessary.</summary>
        ''' <param name="UID">The unique identifier (the array key).</param>
        ''' <param name="Value">The value that the array is sorted by, note that the first value is the base number.</param>
        Friend Sub Add(ByVal UID As String, ByVal Value As Double)
            ' first test if we need to expand the size of the array
            If ValCnt > Vals.GetUpperBound(0) Then
                ' Add has no capacity limit. The arrays grow by 100 slots at a time, and ValCnt
                ' may exceed N.
                ReDim Preserve Vals(Vals.GetUpperBound(0) + 100)
                ReDim Preserve Data(Data.GetUpperBound(0) + 100)
            End If

            Vals(ValCnt) = UID
            Data(ValCnt) = Value
            ' Add compares against the current MinVal and MaxVal. The first entry after
            ' construction or Reset sets both.
            If ValCnt = 0 Then MinVal = Value : MaxVal = Value : MinValPos = 0 : MaxValPos = 0
            If Value > MaxVal Then
                MaxVal = Value
                MaxValPos = ValCnt
            ElseIf Value = MaxVal Then
                If RNG.NextValue > 0.5 Then MaxValPos = ValCnt
            End If
            If Value < MinVal Then
                MinVal = Value
                MinValPos = ValCnt
            ElseIf Value = MinVal Then
                If RNG.NextValue > 0.5 Then MinValPos = ValCnt
            End If
            ValCnt = ValCnt + 1
        End Sub

        ''' <summary>Produces a pair of arrays of the key (UID) and the value ordered by the key (value) in ascending order.</summary>
        ''' <param name="UID">The unique identifier (the array key)</param>
        ''' <param name="Value">The value that the array is sorted by</param>
        ''' <param name="Ascending">Optional parameter, that when True (default) populates the arrays in ascending order and when
        ''' false populates them in descending order</param>
        Friend Sub SortedValues(ByRef UID() As String, ByRef Value() As Double, Optional ByVal Ascending As Boolean = True)
            Try
                Dim bData(N - 1) As Boolean
                ReDim UID(ValCnt - 1)
                ReDim Value(ValCnt - 1)
                ' sort the arrays 
                Array.Sort(Data, Vals, 0, ValCnt)
                If ValCnt > 0 Then MinValPos = 0 : MaxValPos = ValCnt - 1
                Dim i As Integer
                If Ascending Then
                    For i = 0 To ValCnt - 1
                        UID(i) = Vals(i) : Value(i) = Data(i)
                    Next i
                Else
                    For i = 0 To ValCnt - 1
                        ' The descending copy reads slot ValCnt - 1 - i. With ValCnt = 4, output position 0
                        ' takes slot 3.
                        UID(i) = Vals(ValCnt - 1 - i) : Value(i) = Data(ValCnt - 1 - i)
                    Next i
                End If
            Catch ex As Exception
                ' G_ERROR is set in every case. In debug mode the message is shown and execution
                ' continues; otherwise the exception is rethrown.
                G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
            End Try
        End Sub

        ''' <summary>Returns the number of values in the array</summary>
        ''' <returns>The current count of elements in the array.</returns>
        Friend ReadOnly Property Count() As Integer
            Get
                Count = ValCnt
            End Get
        End Property

        ''' <summary>Returns the minimum value in the array or zero if the array is empty</summary>
        ''' <returns>The minimum value in the array or 0 if the array is empty.</returns>
        Friend ReadOnly Property GetMinValue() As Integer
            Get
                ' CInt rounds to the nearest integer, with halves going to the even neighbour, so
                ' 2.5 gives 2 and 3.7 gives 4. A value outside the Integer range throws
                ' OverflowException.
                Return CInt(MinVal)
            End Get
        End Property

        ''' <summary>Returns the maximum value in the array or zero if the array is empty</summary>
        ''' <returns>The maximum value in the array or 0 if the array is empty.</returns>
        Friend ReadOnly Property GetMaxValue() As Integer
            Get
                Return CInt(MaxVal)
            End Get
        End Property

        ''' <summary>Checks the unique identifer array for UIDs</summary>
        ''' <param name="value">The UID to be tested</param>
        ''' <returns>Boolean value, true if found, false if not</returns>
        Friend Function IsUIDListed(ByVal value As String) As Boolean
            Dim Index As Integer
            For Index = 0 To ValCnt - 1
                ' This is a linear search over the filled slots only.
                If Vals(Index) = value Then Return True
            Next Index
            Return False
        End Function

    End Class

    ''' <summary>A customized class that can keep track of unique node identifiers sorted in terms of a secondary piece of
    ''' information.  The class mimics a stack, adding and removing values according to their rank and allows the position of
    ''' the values to be adjusted.</summary>
    Friend Class UTUIDOrderedStackTracker2

        ''' <summary>
        ''' N only sizes the arrays at construction and Reset. Add grows them by 100 slots at a
        ''' time, so the count can pass N.
        ''' </summary>
        Private N As Integer 'the number of records to be retained
        ''' <summary>
        ''' Vals and Data are parallel and public. Entries 0 to ValCnt - 1 must stay in the order
        ''' Add and ChangeValue expect, or insertion and re-ranking place values wrongly.
        ''' </summary>
        Public Vals() As Integer
        Public Data() As Double
        Public ValCnt As Integer
        ''' <summary>
        ''' When bAscending is True, Add keeps Data from largest at index 0 to smallest at the end,
        ''' so NextID hands values back smallest first. For example, adding 5, 2 and 8 gives Data 8,
        ''' 5, 2, and NextID returns 2 first. False reverses both orders.
        ''' </summary>
        Private bAscending As Boolean = True 'true if ascending, false if descending
        Private NextNodeData As Double

        '''<summary>Creates a new instance of the UTUIDOrderedStackTracker class and sets the stack size to 100</summary>
        Friend Sub New()
            N = 100
            ReDim Vals(N - 1)
            ReDim Data(N - 1)
            ValCnt = 0
        End Sub

        '''<summary>Creates a new instance of the UTUIDOrderedStackTracker class</summary>
        '''<param name="StackSize">The number of items to be retained</param>
        Friend Sub New(ByVal StackSize As Integer)
            N = StackSize
            ReDim Vals(N - 1)
            ReDim Data(N - 1)
            ValCnt = 0
        End Sub

        ''' <summary>Resets or clears the contents of the class.</summary>
        Friend Sub Reset()
            ReDim Vals(N - 1)
            ReDim Data(N - 1)
            ValCnt = 0
        End Sub

        Friend Property Ascending() As Boolean
            Get
                Ascending = bAscending
            End Get
            Set(ByVal value As Boolean)
                bAscending = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the value that went with the UID most recently returned by NextID, or
        ''' Double.MinValue after a pop on an empty stack.
        ''' </summary>
        Friend ReadOnly Property NodeData() As Double
            Get
                NodeData = NextNodeData
            End Get
        End Property

        ''' <summary>Inserts the UID and value into the arrays at the position given by the sort order, shifting the
        ''' following elements back by one.</summary>
        ''' <param name="UID">The unique identifer or array key.</param>
        ''' <param name="Value">The data value</param>
        Friend Sub Add(ByVal UID As Integer, ByVal Value As Double)
            Dim i As Integer, j As Integer
            ' first test if we need to expand the size of the array
            ' the structure is active, e.g. values are added and extracted
            ' so it can rise to a relatively large size, but stabilize
            If ValCnt = 0 Then
                Vals(0) = UID : Data(0) = Value
            Else
                ' The growth check comes before the shift because the shift writes slot ValCnt.
                If ValCnt > Vals.GetUpperBound(0) Then
                    ReDim Preserve Vals(Vals.GetUpperBound(0) + 100)
                    ReDim Preserve Data(Data.GetUpperBound(0) + 100)
                End If
                ' OK, we have a list of values that are sorted on the basis of the value, let's make sure that we
                ' have the insert location before we proceed
                j = ValCnt - 1
                ' The insert point is the first slot whose value this one beats. An equal value
                ' never beats an existing one, so it goes after its equals and is popped before
                ' them.
                If bAscending Then
                    For i = 0 To j
                        If Value > Data(i) Then Exit For
                    Next i
                Else
                    For i = 0 To j
                        If Value < Data(i) Then Exit For
                    Next i
                End If
                ' OK, if we get to this point, we have a location, now let's shift the arrays to make a free element
                If i < ValCnt Then
                    ' The shift copies from the end backwards so no entry is overwritten before it
                    ' is moved. With ValCnt = 3 and i = 1, slot 2 moves to 3, then slot 1 to 2,
                    ' then slot 1 takes the new value.
                    For j = 0 To ValCnt - i - 1
                        Vals(ValCnt - j) = Vals(ValCnt - j - 1)
                        Data(ValCnt - j) = Data(ValCnt - j - 1)
                    Next j
                End If
                Vals(i) = UID : Data(i) = Value
            End If ' end value count test
            ValCnt = ValCnt + 1
        End Sub

        '''<summary>Returns the next UID in the stack or Integer.MinValue if empty</summary>
        '''<returns>Integer</returns>
        Friend Function NextID() As Integer
            ' Popping takes the last entry and only lowers ValCnt. No elements shift and the old
            ' slot is not cleared.
            If ValCnt > 0 Then
                ValCnt = ValCnt - 1
                NextNodeData = Data(ValCnt)
                Return Vals(ValCnt)
            Else
                ' Integer.MinValue signals an empty stack. If that can be a real UID, check Count
                ' before calling.
                NextNodeData = Double.MinValue
                Return Integer.MinValue
            End If
        End Function

        '''<summary>Returns the number of elements in the class.</summary>
        '''<value>The number of elements in the array</value>
        Friend ReadOnly Property Count() As Integer
            Get
                Count = ValCnt
            End Get
        End Property

        ''' <summary>When provided with a UID and value, the function attempts to locate the vertex.  If found, the function determines
        ''' where the location should be, e.g. if larger (then it looks at the ID before it, etc... if the vertex is already in the correct 
        ''' position only its value is updated, if it must be moved, it is removed and the value is re-added</summary>
        ''' <param name="UID">The unique identifier</param>
        ''' <param name="Value">The new data value</param>
        Friend Sub ChangeValue(ByVal UID As Integer, ByVal Value As Double)
            Dim bBefore As Boolean = False : Dim bAfter As Boolean = False
            Dim i As Integer, j As Integer, jStop As Integer
            ' With no entries, the call returns without changing anything.
            If ValCnt > 0 Then
                For i = 0 To ValCnt - 1
                    ' Only the first entry with this UID is handled. An unknown UID leaves the
                    ' arrays unchanged.
                    If Vals(i) = UID Then ' the UID was located test where it should go
                        If bAscending Then
                            If i = 0 Then
                                bBefore = True
                            ElseIf i > 0 Then
                                ' The comparison includes equality, so a new value equal to a
                                ' neighbour keeps the entry where it is.
                                If Data(i - 1) >= Value Then bBefore = True
                            End If
                            If i = ValCnt - 1 Then
                                bAfter = True
                            ElseIf i < ValCnt - 1 Then
                                If Data(i + 1) <= Value Then bAfter = True
                            End If
                            If bBefore Then
                                If bAfter Then
                                    ' the value is in the correct location
                                    Data(i) = Value
                                    Return
                                End If
                            End If
                        Else ' the arrays are sorted in descending order
                            If i = 0 Then
                                bBefore = True
                            ElseIf i > 0 Then
                                If Data(i - 1) <= Value Then bBefore = True
                            End If
                            If i = ValCnt - 1 Then
                                bAfter = True
                            ElseIf i < ValCnt - 1 Then
                                If Data(i + 1) >= Value Then bAfter = True
                            End If
                            If bBefore Then
                                If bAfter Then
                                    ' the value is in the correct location
                                    Data(i) = Value
                                    Return
                                End If
                            End If
                        End If
                        ' the value is not in the correct location, remove it then add it back in
                        jStop = ValCnt - 1
                        ' Removal moves every later entry forward one slot before ValCnt is
                        ' lowered. Add then reinserts the UID at its ranked place, after any equal
                        ' values.
                        If i < ValCnt - 1 Then
                            For j = 0 To jStop - i - 1
                                Vals(i + j) = Vals(i + j + 1)
                                Data(i + j) = Data(i + j + 1)
                            Next j
                        End If
                        ValCnt = ValCnt - 1
                        Add(UID, Value) ' add it back into the set
                        Exit For
                    End If
                Next i
            End If
        End Sub

    End Class

    ''' <summary>A customized class that can keep track of unique node identifiers similar to the collection object, but it has two advantages,
    ''' it can be initialized with a specified number of elements so that when values are added there is little overhead expanding the size of the array,
    ''' additionally, given a UID, it will check and see if it exists already in the structure.</summary>
    Friend Class UTUIDTracker
        ''' <summary>
        ''' N is both the starting size and the growth step used by Add and AddAgain.
        ''' </summary>
        Private N As Integer 'the starting/additional size dimension of the array
        Private Vals() As Integer 'the array
        Private ValCnt As Integer 'the number of unique UIDs in the array
        Private MinVal As Integer   'the minimum value in the array

        ''' <summary>Creates a new instance of the UTUIDTracker class and provides a value for Dimension</summary>
        Friend Sub New()
            N = 10
            ' ReDim takes an upper bound, so Vals holds N + 1 slots. N = 10 gives 11 slots.
            ReDim Vals(N)
            ValCnt = 0
            ' MinVal stays Integer.MinValue until the first value is added.
            MinVal = Integer.MinValue
        End Sub

        '''<summary>Creates a new instance of the UTUIDTracker class and provides a value for the minimum number of elements</summary>
        '''<param name="Dimension">The selected dimension.</param>
        Friend Sub New(ByVal Dimension As Integer)
            N = Dimension
            ReDim Vals(N)
            ValCnt = 0
            MinVal = Integer.MinValue
        End Sub


        '''<summary>Clears the array.</summary>
        Friend Sub Reset()
            ReDim Vals(N)
            ValCnt = 0 : MinVal = Integer.MinValue
        End Sub

        '''<summary>Adds the UID to the array, incrementing the value counter by one, expanding the array if necessary. Prior to the addition to the array,
        ''' the function checks the dataset for the UID, if found, the Sub is exited.</summary>
        ''' <param name="Value">The UID record</param>
        Friend Sub Add(ByVal Value As Integer)
            If ValCnt = 0 Then
                Vals(0) = Value
                ValCnt = ValCnt + 1 : MinVal = Value
            Else
                ' test for the existence of UID in the set
                For i As Long = 0 To ValCnt - 1
                    If Vals(i) = Value Then Exit Sub
                Next i
                ' if we get to this point, we know that it's not in the set, 
                ' we must make sure that the array is dimensioned large enough,
                ' then add it into the set
                If ValCnt > Vals.GetUpperBound(0) Then ReDim Preserve Vals(Vals.GetUpperBound(0) + N)
                Vals(ValCnt) = Value
                ValCnt = ValCnt + 1
                ' MinVal can only fall. No removal exists, so it stays the true minimum.
                If Value < MinVal Then MinVal = Value
            End If
        End Sub

        '''<summary>Allows the addition of UIDs in the array that are already contained in the array</summary>
        Friend Sub AddAgain(ByVal Value As Integer)
            ' AddAgain skips the duplicate test, so Count includes repeats.
            If ValCnt = 0 Then
                Vals(0) = Value
                ValCnt = ValCnt + 1 : MinVal = Value
            Else
                ' we must make sure that the array is dimensioned large enough,
                ' then add it into the set
                If ValCnt > Vals.GetUpperBound(0) Then ReDim Preserve Vals(Vals.GetUpperBound(0) + N)
                Vals(ValCnt) = Value
                ValCnt = ValCnt + 1
                If Value < MinVal Then MinVal = Value
            End If
        End Sub

        Friend Function GetValue(ByVal Index As Integer) As Integer
            ' An out-of-range index returns Integer.MinValue instead of throwing.
            If Index >= 0 And Index < ValCnt Then
                Return Vals(Index)
            Else
                Return Integer.MinValue
            End If
        End Function

        '''<summary>The number of elements in the array.</summary>
        '''<value>The count of elements in the array.</value>
        Friend ReadOnly Property Count() As Integer
            Get
                Return ValCnt
            End Get
        End Property

        '''<summary>Returns the minimum value in the array or Integer.MinValue if the array is empty</summary>
        Friend ReadOnly Property GetMinValue() As Integer
            Get
                Return MinVal
            End Get
        End Property


        '''<summary>Samples the unique identifier array for the existence of UIDs</summary>
        ''' <param name="value">The UID to be tested</param>
        ''' <returns>Boolean value, true if found, false if not</returns>
        Friend Function IsUIDListed(ByVal value As Integer) As Boolean
            Dim Index As Integer
            For Index = 0 To ValCnt - 1
                If Vals(Index) = value Then Return True
            Next Index
            Return False
        End Function

    End Class

End Namespace
