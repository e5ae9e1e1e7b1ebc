' Joins loose line segments into as few connected polylines as possible by matching their
' endpoints within a tolerance. Each Add call orients the segment and attaches it to the end or
' start of the first existing group whose endpoint it meets. After attaching, it checks whether
' the grown group now meets one other group and absorbs it. Every method shares groups stored as
' per-group vertex arrays in AX and AY, with vertex counts in Cnt and the number of groups in
' ACnt. Calculate trims each vertex array to its count and flags closed rings. The Item accessors
' run Calculate lazily after any Add, so callers add every segment and then read groups 0 to Count
' - 1.
Imports System.Math

Namespace RENVILIA.Geometry

    ''' <summary>
    ''' Builds the largest lines that can be created from a number of
    ''' arbitrary segments.
    ''' </summary>
    Friend Class CGIsoplethBuilder

        ''' <summary>
        ''' Only entries below ACnt are meaningful. While segments are being added, Cnt(i) can be
        ''' smaller than the capacity of AX(i). After Calculate it equals that array's length. The
        ''' 101 starting slots grow by 10 in Add when a new group needs room.
        ''' </summary>
        Private Cnt(100) As Int32      ' Number of points in each polylinegroup
        ''' <summary>
        ''' Sized only by Calculate, with one entry per group. Before the first Calculate it is
        ''' Nothing, so it must be read only through ItemIsClosed, which calls Calculate first.
        ''' </summary>
        Private bClosed() As Boolean    ' Whether the line is closed or not
        ''' <summary>
        ''' Every Add resets this to False, so the next Item call re-runs Calculate on the changed
        ''' groups.
        ''' </summary>
        Private bHasCalculated As Boolean = False   ' Whether build has been called or not

        ' Arrays
        Private AX(100) As Array     ' Array of X coordinates
        ''' <summary>
        ''' Each element is a Double array held as an Array, so it is read and written through
        ''' GetValue and SetValue. AX(i) and AY(i) are always resized and moved together, so vertex
        ''' j of group i is (AX(i)(j), AY(i)(j)).
        ''' </summary>
        Private AY(100) As Array     ' Array of Y coordinates
        ''' <summary>
        ''' Starts at zero and rises by one for each unjoined segment. It falls by one whenever a
        ''' segment bridges two groups and one of them is packed out.
        ''' </summary>
        Private ACnt As Int32        ' Actual number of groups in array

        ' Temporary query variables
        Private QFX(3) As Double
        Private QFY(3) As Double
        Private QTX(3) As Double
        Private QTY(3) As Double
        Private QCnt As Int32

        ' Tolerance to use in comparing coordinates (defaults to 0.000001)
        Private dTol As Double = 0.000001

        ''' <summary>
        ''' Reads the current group total without calling Calculate. The value is already final
        ''' after the last Add, because merging happens inside Add.
        ''' </summary>
        Friend ReadOnly Property Count() As Int32
            Get
                Return ACnt
            End Get
        End Property

        ''' <summary>
        ''' Endpoints match when both the X difference and the Y difference are strictly below this
        ''' value, a square test rather than a distance. Groups already built are never re-compared,
        ''' so a change affects only later Add calls.
        ''' </summary>
        Friend Property Tolerance() As Double
            Get
                Return dTol
            End Get
            Set(ByVal Value As Double)
                dTol = Value
            End Set
        End Property

        ''' <summary>
        ''' The builder takes a series of individual polylines and combines them into as few
        ''' joined polyline objects as possible.  The result is a collection of vertices structured
        ''' in an X() and Y() array that can then be used to create polyline geometries or features
        ''' </summary>
        Friend Sub Add(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double)

            ' Any new segment invalidates the trimmed arrays and closed flags from an earlier
            ' Calculate.
            bHasCalculated = False
            Dim TX As Double
            Dim TY As Double
            Dim dTX() As Double
            Dim dTY() As Double
            Dim n As Int32
            Dim k As Int32
            Dim QCnt As Int32
            Dim FX As Double
            Dim FY As Double
            Dim bHasJoined As Boolean

            ' Orients the segment so that the same two points give the same From and To in either
            ' argument order. The higher Y becomes From. On equal Y, the smaller X becomes From.
            ' For example, (5,2)-(1,2) gives From (1,2) and To (5,2). Because all four endpoint
            ' pairings are tested below, orientation only decides which test fires first.
            Try

                ' Set from and to coordinates - from is top and to is bottom
                If Y1 > Y2 Then
                    FX = X1
                    FY = Y1
                    TX = X2
                    TY = Y2
                ElseIf Y2 > Y1 Then
                    FX = X2
                    FY = Y2
                    TX = X1
                    TY = Y1
                Else
                    If X2 > X1 Then
                        FX = X1
                        FY = Y1
                        TX = X2
                        TY = Y2
                    Else
                        FX = X2
                        FY = Y2
                        TX = X1
                        TY = Y1
                    End If
                End If

                ' No features in file.  Create the first feature.
                If ACnt = 0 Then

                    ' Upper bound 1000 gives room for 1001 vertices before the first growth is
                    ' needed.
                    ReDim dTX(1000)
                    ReDim dTY(1000)
                    dTX(0) = FX
                    dTY(0) = FY
                    dTX(1) = TX
                    dTY(1) = TY
                    AX(ACnt) = dTX
                    AY(ACnt) = dTY
                    Cnt(ACnt) = 2
                    ACnt += 1

                Else

                    ' Stays False only if none of the four endpoint tests matches any group, which
                    ' then triggers creation of a new group after the loop.
                    bHasJoined = False
                    ' For each group, the tests run in a fixed order: From against the last
                    ' vertex, To against the first, To against the last, and From against the
                    ' first. The first group with a match takes the segment, and each match ends
                    ' in Exit For. A segment therefore never joins two groups directly; a second
                    ' group is reached only through the k loop.
                    For n = 0 To ACnt - 1

                        ' Check from coordinate
                        If Abs(FX - AX(n).GetValue(Cnt(n) - 1)) < dTol Then
                            ' First case: the segment starts where group n ends, so its To vertex
                            ' is appended and group n grows by one at its tail.
                            If Abs(FY - AY(n).GetValue(Cnt(n) - 1)) < dTol Then

                                ' Insert new point into array
                                If Cnt(n) >= AX(n).GetUpperBound(0) Then
                                    ' Grows by 100 once the count reaches the upper bound. After
                                    ' Calculate has trimmed an array, its count is one above the
                                    ' upper bound, so the next join grows it again before writing.
                                    dTX = AX(n)
                                    dTY = AY(n)
                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100)
                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100)
                                    AX(n) = dTX
                                    AY(n) = dTY
                                End If
                                ' Writes at index Cnt(n), the first free slot, and then bumps the
                                ' count, so Cnt(n) - 1 always indexes the tail vertex.
                                AX(n).SetValue(TX, Cnt(n))
                                AY(n).SetValue(TY, Cnt(n))
                                Cnt(n) += 1
                                bHasJoined = True

                                ' Has been joined, loop through array again to see if this now connects to
                                ' something that is was not connected to before
                                For k = 0 To ACnt - 1
                                    ' The new tail may now coincide with an endpoint of another
                                    ' group. Group k is either appended forward, when its start
                                    ' matches, or reversed, when its end matches. Group k is then
                                    ' removed, so a single Add can cut the group total by one.
                                    If Not n = k Then

                                        ' Subsequent points
                                        ' Check from coordinate
                                        If Abs(AX(k).GetValue(0) - AX(n).GetValue(Cnt(n) - 1)) < dTol Then
                                            ' Group k begins where n now ends, so k continues n in
                                            ' its own direction.
                                            If Abs(AY(k).GetValue(0) - AY(n).GetValue(Cnt(n) - 1)) < dTol Then

                                                ' Insert new points into array
                                                If Cnt(n) + Cnt(k) >= AX(n).GetUpperBound(0) Then
                                                    ' Reserves enough for both groups plus 100 spare, so
                                                    ' the copy loop below never writes past the end.
                                                    dTX = AX(n)
                                                    dTY = AY(n)
                                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100 + Cnt(k))
                                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100 + Cnt(k))
                                                    AX(n) = dTX
                                                    AY(n) = dTY
                                                End If
                                                ' Starts at 1 because k's first vertex duplicates
                                                ' n's tail. A 3-vertex n joined to a 4-vertex k
                                                ' yields 3 + 4 - 1 = 6 vertices.
                                                For QCnt = 1 To Cnt(k) - 1
                                                    AX(n).SetValue(AX(k).GetValue(QCnt), Cnt(n))
                                                    AY(n).SetValue(AY(k).GetValue(QCnt), Cnt(n))
                                                    Cnt(n) += 1
                                                Next

                                                ' Pack array
                                                For QCnt = k To ACnt - 2
                                                    ' Closes the gap left by k by shifting every later
                                                    ' group down one slot. The old last slot keeps a
                                                    ' stale reference but lies beyond ACnt.
                                                    AX(QCnt) = AX(QCnt + 1)
                                                    AY(QCnt) = AY(QCnt + 1)
                                                    Cnt(QCnt) = Cnt(QCnt + 1)
                                                Next
                                                ACnt -= 1

                                                ' Stops after one absorption. If k was below n, the
                                                ' shift has moved n, so n must not be used again.
                                                Exit For

                                            End If
                                        End If

                                        ' Check to coordinates
                                        If Abs(AX(k).GetValue(Cnt(k) - 1) - AX(n).GetValue(Cnt(n) - 1)) < dTol Then
                                            ' Both groups end at the same point, so k is walked
                                            ' backwards from its second-to-last vertex. With
                                            ' Cnt(k) = 4, QCnt 1 to 3 reads k indices 2, 1 and 0.
                                            If Abs(AY(k).GetValue(Cnt(k) - 1) - AY(n).GetValue(Cnt(n) - 1)) < dTol Then

                                                ' Insert new points into array
                                                If Cnt(n) + Cnt(k) >= AX(n).GetUpperBound(0) Then
                                                    dTX = AX(n)
                                                    dTY = AY(n)
                                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100 + Cnt(k))
                                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100 + Cnt(k))
                                                    AX(n) = dTX
                                                    AY(n) = dTY
                                                End If
                                                For QCnt = 1 To Cnt(k) - 1
                                                    AX(n).SetValue(AX(k).GetValue(Cnt(k) - QCnt - 1), Cnt(n))
                                                    AY(n).SetValue(AY(k).GetValue(Cnt(k) - QCnt - 1), Cnt(n))
                                                    Cnt(n) += 1
                                                Next

                                                ' Pack array
                                                For QCnt = k To ACnt - 2
                                                    AX(QCnt) = AX(QCnt + 1)
                                                    AY(QCnt) = AY(QCnt + 1)
                                                    Cnt(QCnt) = Cnt(QCnt + 1)
                                                Next
                                                ACnt -= 1

                                                Exit For

                                            End If
                                        End If

                                    End If
                                Next k

                                ' The segment has been placed, so no other group is tested for it.
                                Exit For

                            End If
                        End If

                        ' Not an exact match.  Check to coordinate
                        If Abs(TX - AX(n).GetValue(0)) < dTol Then
                            ' Second case: the segment ends where group n starts, so From is
                            ' inserted in front and every vertex moves up one index.
                            If Abs(TY - AY(n).GetValue(0)) < dTol Then

                                ' Insert new point into array
                                If Cnt(n) >= AX(n).GetUpperBound(0) Then
                                    dTX = AX(n)
                                    dTY = AY(n)
                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100)
                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100)
                                    AX(n) = dTX
                                    AY(n) = dTY
                                End If
                                For QCnt = 0 To Cnt(n) - 1
                                    ' Copies from the back toward the front so no vertex is
                                    ' overwritten before it moves. With Cnt = 3, slots 3 through 1
                                    ' take 2 through 0, leaving slot 0 free for From.
                                    AX(n).SetValue(AX(n).GetValue(Cnt(n) - QCnt - 1), Cnt(n) - QCnt)
                                    AY(n).SetValue(AY(n).GetValue(Cnt(n) - QCnt - 1), Cnt(n) - QCnt)
                                Next
                                AX(n).SetValue(FX, 0)
                                AY(n).SetValue(FY, 0)
                                Cnt(n) += 1
                                bHasJoined = True

                                ' Has been joined, loop through array again to see if this now connects to
                                ' something that is was not connected to before
                                For k = 0 To ACnt - 1
                                    ' Mirrors the tail check above but at n's new head. It either
                                    ' appends n onto k or prefixes n with k reversed, removing the
                                    ' absorbed group.
                                    If Not n = k Then

                                        ' Subsequent points
                                        ' Check from coordinate
                                        If Abs(AX(k).GetValue(Cnt(k) - 1) - AX(n).GetValue(0)) < dTol Then
                                            ' Group k ends where n now begins, so n is the
                                            ' continuation. Here n's vertices go onto k, and it is
                                            ' n that is removed.
                                            If Abs(AY(k).GetValue(Cnt(k) - 1) - AY(n).GetValue(0)) < dTol Then

                                                ' Insert new points into array
                                                If Cnt(k) + Cnt(n) >= AX(k).GetUpperBound(0) Then
                                                    dTX = AX(k)
                                                    dTY = AY(k)
                                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100 + Cnt(n))
                                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100 + Cnt(n))
                                                    AX(k) = dTX
                                                    AY(k) = dTY
                                                End If
                                                For QCnt = 1 To Cnt(n) - 1
                                                    ' Skips n's first vertex, which duplicates k's tail.
                                                    AX(k).SetValue(AX(n).GetValue(QCnt), Cnt(k))
                                                    AY(k).SetValue(AY(n).GetValue(QCnt), Cnt(k))
                                                    Cnt(k) += 1
                                                Next

                                                ' Pack array
                                                For QCnt = n To ACnt - 2
                                                    ' Packs out n rather than k. Slot n now holds a
                                                    ' different group, which is safe only because both
                                                    ' loops exit next.
                                                    AX(QCnt) = AX(QCnt + 1)
                                                    AY(QCnt) = AY(QCnt + 1)
                                                    Cnt(QCnt) = Cnt(QCnt + 1)
                                                Next
                                                ACnt -= 1

                                                Exit For

                                            End If
                                        End If

                                        ' Check to coordinates
                                        If Abs(AX(k).GetValue(0) - AX(n).GetValue(0)) < dTol Then
                                            ' Both groups start at the same point, so k reversed
                                            ' is placed in front of n.
                                            If Abs(AY(k).GetValue(0) - AY(n).GetValue(0)) < dTol Then

                                                ' Insert new points into array
                                                If Cnt(n) + Cnt(k) >= AX(n).GetUpperBound(0) Then
                                                    dTX = AX(n)
                                                    dTY = AY(n)
                                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100 + Cnt(k))
                                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100 + Cnt(k))
                                                    AX(n) = dTX
                                                    AY(n) = dTY
                                                End If
                                                For QCnt = 0 To Cnt(n) - 1
                                                    ' Moves n's vertices up by Cnt(k) - 1, copying from
                                                    ' the back. With Cnt(n) = 3 and Cnt(k) = 4, old
                                                    ' indices 2, 1 and 0 land at 5, 4 and 3.
                                                    AX(n).SetValue(AX(n).GetValue(Cnt(n) - QCnt - 1), Cnt(n) - 1 - QCnt + (Cnt(k) - 1))
                                                    AY(n).SetValue(AY(n).GetValue(Cnt(n) - QCnt - 1), Cnt(n) - 1 - QCnt + (Cnt(k) - 1))
                                                Next
                                                For QCnt = 0 To Cnt(k) - 2
                                                    ' Fills the freed front slots with k from its last
                                                    ' vertex down to index 1. In the 3 and 4 example,
                                                    ' slots 0 to 2 receive k indices 3, 2 and 1, while
                                                    ' k's index 0 is the shared point already sitting at
                                                    ' slot 3.
                                                    AX(n).SetValue(AX(k).GetValue(Cnt(k) - QCnt - 1), QCnt)
                                                    AY(n).SetValue(AY(k).GetValue(Cnt(k) - QCnt - 1), QCnt)
                                                    Cnt(n) += 1
                                                Next

                                                ' Pack array
                                                For QCnt = k To ACnt - 2
                                                    AX(QCnt) = AX(QCnt + 1)
                                                    AY(QCnt) = AY(QCnt + 1)
                                                    Cnt(QCnt) = Cnt(QCnt + 1)
                                                Next
                                                ACnt -= 1

                                                Exit For

                                            End If
                                        End If

                                    End If
                                Next k

                                ' The segment has been placed at n's head, so the search over
                                ' groups ends.
                                Exit For

                            End If
                        End If

                        ' We are back to checking the to coordinates.  Check to joins
                        If Abs(TX - AX(n).GetValue(Cnt(n) - 1)) < dTol Then
                            ' Third case: the segment's To lands on n's tail, so the segment is
                            ' added backwards by appending From.
                            If Abs(TY - AY(n).GetValue(Cnt(n) - 1)) < dTol Then

                                ' Insert new point into array
                                If Cnt(n) >= AX(n).GetUpperBound(0) Then
                                    dTX = AX(n)
                                    dTY = AY(n)
                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100)
                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100)
                                    AX(n) = dTX
                                    AY(n) = dTY
                                End If
                                AX(n).SetValue(FX, Cnt(n))
                                AY(n).SetValue(FY, Cnt(n))
                                Cnt(n) += 1
                                bHasJoined = True

                                ' Has been joined, loop through array again to see if this now connects to
                                ' something that is was not connected to before
                                For k = 0 To ACnt - 1
                                    If Not n = k Then

                                        ' Subsequent points
                                        ' Check from coordinate
                                        If Abs(AX(k).GetValue(0) - AX(n).GetValue(Cnt(n) - 1)) < dTol Then
                                            If Abs(AY(k).GetValue(0) - AY(n).GetValue(Cnt(n) - 1)) < dTol Then

                                                ' Insert new points into array
                                                If Cnt(n) + Cnt(k) >= AX(n).GetUpperBound(0) Then
                                                    dTX = AX(n)
                                                    dTY = AY(n)
                                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100 + Cnt(k))
                                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100 + Cnt(k))
                                                    AX(n) = dTX
                                                    AY(n) = dTY
                                                End If
                                                For QCnt = 1 To Cnt(k) - 1
                                                    AX(n).SetValue(AX(k).GetValue(QCnt), Cnt(n))
                                                    AY(n).SetValue(AY(k).GetValue(QCnt), Cnt(n))
                                                    Cnt(n) += 1
                                                Next

                                                ' Pack array
                                                For QCnt = k To ACnt - 2
                                                    AX(QCnt) = AX(QCnt + 1)
                                                    AY(QCnt) = AY(QCnt + 1)
                                                    Cnt(QCnt) = Cnt(QCnt + 1)
                                                Next
                                                ACnt -= 1

                                                Exit For

                                            End If
                                        End If

                                        ' Check to coordinates
                                        If Abs(AX(k).GetValue(Cnt(k) - 1) - AX(n).GetValue(Cnt(n) - 1)) < dTol Then
                                            If Abs(AY(k).GetValue(Cnt(k) - 1) - AY(n).GetValue(Cnt(n) - 1)) < dTol Then

                                                ' Insert new points into array
                                                If Cnt(n) + Cnt(k) >= AX(n).GetUpperBound(0) Then
                                                    dTX = AX(n)
                                                    dTY = AY(n)
                                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100 + Cnt(k))
                                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100 + Cnt(k))
                                                    AX(n) = dTX
                                                    AY(n) = dTY
                                                End If
                                                For QCnt = 1 To Cnt(k) - 1
                                                    AX(n).SetValue(AX(k).GetValue(Cnt(k) - QCnt - 1), Cnt(n))
                                                    AY(n).SetValue(AY(k).GetValue(Cnt(k) - QCnt - 1), Cnt(n))
                                                    Cnt(n) += 1
                                                Next

                                                ' Pack array
                                                For QCnt = k To ACnt - 2
                                                    AX(QCnt) = AX(QCnt + 1)
                                                    AY(QCnt) = AY(QCnt + 1)
                                                    Cnt(QCnt) = Cnt(QCnt + 1)
                                                Next
                                                ACnt -= 1

                                                Exit For

                                            End If
                                        End If

                                    End If
                                Next k

                                ' Ends the search, so the fourth test runs only for groups that
                                ' matched none of the first three.
                                Exit For

                            End If
                        End If

                        ' Let's start checking the to coordinates for connections

                        ' Now we are checking to coordinates.  Check from coordinate again
                        If Abs(FX - AX(n).GetValue(0)) < dTol Then
                            ' Fourth case: the segment's From lands on n's head, so To is inserted
                            ' in front, reversing the segment.
                            If Abs(FY - AY(n).GetValue(0)) < dTol Then

                                ' Insert new point into array
                                If Cnt(n) >= AX(n).GetUpperBound(0) Then
                                    dTX = AX(n)
                                    dTY = AY(n)
                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100)
                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100)
                                    AX(n) = dTX
                                    AY(n) = dTY
                                End If
                                ' Back-to-front shift by one, identical to the second case, so
                                ' slot 0 is freed for To.
                                For QCnt = 0 To Cnt(n) - 1
                                    AX(n).SetValue(AX(n).GetValue(Cnt(n) - QCnt - 1), Cnt(n) - QCnt)
                                    AY(n).SetValue(AY(n).GetValue(Cnt(n) - QCnt - 1), Cnt(n) - QCnt)
                                Next
                                AX(n).SetValue(TX, 0)
                                AY(n).SetValue(TY, 0)
                                Cnt(n) += 1
                                bHasJoined = True

                                ' Has been joined, loop through array again to see if this now connects to
                                ' something that is was not connected to before
                                For k = 0 To ACnt - 1
                                    If Not n = k Then

                                        ' Subsequent points
                                        ' Check from coordinate
                                        If Abs(AX(k).GetValue(Cnt(k) - 1) - AX(n).GetValue(0)) < dTol Then
                                            If Abs(AY(k).GetValue(Cnt(k) - 1) - AY(n).GetValue(0)) < dTol Then

                                                ' Insert new points into array
                                                If Cnt(k) + Cnt(n) >= AX(k).GetUpperBound(0) Then
                                                    dTX = AX(k)
                                                    dTY = AY(k)
                                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100 + Cnt(n))
                                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100 + Cnt(n))
                                                    AX(k) = dTX
                                                    AY(k) = dTY
                                                End If
                                                For QCnt = 1 To Cnt(n) - 1
                                                    AX(k).SetValue(AX(n).GetValue(QCnt), Cnt(k))
                                                    AY(k).SetValue(AY(n).GetValue(QCnt), Cnt(k))
                                                    Cnt(k) += 1
                                                Next

                                                ' Pack array
                                                For QCnt = n To ACnt - 2
                                                    AX(QCnt) = AX(QCnt + 1)
                                                    AY(QCnt) = AY(QCnt + 1)
                                                    Cnt(QCnt) = Cnt(QCnt + 1)
                                                Next
                                                ACnt -= 1

                                                Exit For

                                            End If
                                        End If

                                        ' Check to coordinates
                                        If Abs(AX(k).GetValue(0) - AX(n).GetValue(0)) < dTol Then
                                            If Abs(AY(k).GetValue(0) - AY(n).GetValue(0)) < dTol Then

                                                ' Insert new points into array
                                                If Cnt(n) + Cnt(k) >= AX(n).GetUpperBound(0) Then
                                                    dTX = AX(n)
                                                    dTY = AY(n)
                                                    ReDim Preserve dTX(dTX.GetUpperBound(0) + 100 + Cnt(k))
                                                    ReDim Preserve dTY(dTY.GetUpperBound(0) + 100 + Cnt(k))
                                                    AX(n) = dTX
                                                    AY(n) = dTY
                                                End If
                                                For QCnt = 0 To Cnt(n) - 1
                                                    AX(n).SetValue(AX(n).GetValue(Cnt(n) - QCnt - 1), Cnt(n) - 1 - QCnt + (Cnt(k) - 1))
                                                    AY(n).SetValue(AY(n).GetValue(Cnt(n) - QCnt - 1), Cnt(n) - 1 - QCnt + (Cnt(k) - 1))
                                                Next
                                                For QCnt = 0 To Cnt(k) - 2
                                                    AX(n).SetValue(AX(k).GetValue(Cnt(k) - QCnt - 1), QCnt)
                                                    AY(n).SetValue(AY(k).GetValue(Cnt(k) - QCnt - 1), QCnt)
                                                    Cnt(n) += 1
                                                Next

                                                ' Pack array
                                                For QCnt = k To ACnt - 2
                                                    AX(QCnt) = AX(QCnt + 1)
                                                    AY(QCnt) = AY(QCnt + 1)
                                                    Cnt(QCnt) = Cnt(QCnt + 1)
                                                Next
                                                ACnt -= 1

                                                Exit For

                                            End If
                                        End If

                                    End If
                                Next k

                                Exit For

                            End If
                        End If

                    Next n

                    ' Reached when no group matched, including when the segment touches only
                    ' interior vertices, which are never compared.
                    If Not bHasJoined Then
                        ' No features match.  Insert new feature into arrays
                        ReDim dTX(1000)
                        ReDim dTY(1000)
                        dTX(0) = FX
                        dTY(0) = FY
                        dTX(1) = TX
                        dTY(1) = TY
                        ' Check array size
                        If ACnt > AX.GetUpperBound(0) Then
                            ReDim Preserve AX(AX.GetUpperBound(0) + 10)
                            ReDim Preserve AY(AY.GetUpperBound(0) + 10)
                            ReDim Preserve Cnt(Cnt.GetUpperBound(0) + 10)
                        End If
                        AX(ACnt) = dTX     ' Insert array
                        AY(ACnt) = dTY     ' Insert array
                        Cnt(ACnt) = 2      ' Insert number of vertices
                        ACnt += 1          ' Increment feature count
                    End If

                End If

            Catch E As Exception

                ' Records the failure in the shared G_ERROR flag. In debug mode it reports the
                ' exception and returns normally, leaving any partial merge in place. Otherwise it
                ' rethrows to the caller.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(E)
                Else
                    Throw
                End If

            End Try

        End Sub

        Friend Sub Calculate()

            ' This subroutine sets the array dimension to
            ' the correct size.  It also marks each line
            ' whose first and last vertices coincide as closed

            Try

                ' With no groups this becomes an empty array, because an upper bound of -1 means
                ' zero elements, and the loop below does not run.
                ReDim bClosed(ACnt - 1)
                Dim TX() As Double
                Dim TY() As Double
                Dim n As Int32
                For n = 0 To ACnt - 1
                    TX = AX(n)
                    TY = AY(n)
                    ' Drops spare capacity so each array length equals its vertex count. A group
                    ' with Cnt 6 in a 1001-slot array becomes 6 long, which lets callers use the
                    ' array length directly.
                    ReDim Preserve TX(Cnt(n) - 1)
                    ReDim Preserve TY(Cnt(n) - 1)
                    AX(n) = TX
                    AY(n) = TY

                    ' Default to not closing
                    If TX(0) = TX(TX.GetUpperBound(0)) Then
                        ' Uses exact equality rather than dTol. A ring whose first and last
                        ' vertices differ by less than the tolerance, but are not identical, stays
                        ' flagged as open.
                        If TY(0) = TY(TY.GetUpperBound(0)) Then
                            ' Is closed
                            bClosed(n) = True
                        End If
                    End If

                Next

                ' Set only after every group is trimmed. A failure part way leaves it False, so
                ' the next Item call retries.
                bHasCalculated = True

            Catch E As Exception

                ' Same error policy as Add.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(E)
                Else
                    Throw
                End If

            End Try

        End Sub

        Friend Function ItemX(ByVal index As Int32) As Double()

            ' Ensures the returned array is trimmed to its vertex count.
            If Not bHasCalculated Then Calculate()
            ' An index at or above Count yields Nothing instead of an array. The returned array is
            ' the builder's own instance, not a copy.
            If index >= ACnt Then Return Nothing
            Return AX(index)

        End Function

        Friend Function ItemY(ByVal index As Int32) As Double()

            If Not bHasCalculated Then Calculate()
            If index >= ACnt Then Return Nothing
            Return AY(index)

        End Function

        Friend Function ItemCount(ByVal index As Int32) As Int32

            If Not bHasCalculated Then Calculate()
            ' Nothing converts to 0 for an Int32 result, so a too-high index reads as a group with
            ' no vertices.
            If index >= ACnt Then Return Nothing
            Return Cnt(index)

        End Function

        Friend Function ItemIsClosed(ByVal index As Int32) As Boolean

            If Not bHasCalculated Then Calculate()
            ' Nothing converts to False for a Boolean result, so a too-high index reads as an open
            ' line.
            If index >= ACnt Then Return Nothing
            Return bClosed(index)

        End Function

    End Class

End Namespace
