' Indexes network node points into equal-width strips along X so that the two ends of an edge can
' be matched to node IDs within a distance tolerance, and stores polygon boundary segments with
' their node IDs and bounding boxes. GTNodeEdgeConnector is built from the point count and X
' extent, filled through AddPoint, then queried one edge at a time with FindEdgeNodeConnections,
' whose results are read through FromNodeID, ToNodeID and HasNodeConnections.
' GTPolygonSegmentCollection keeps parallel arrays indexed by segment number, grown in steps of
' 1000, with Count giving the filled entries.
Namespace RENVILIA.Graphs

    ''' <summary>
    ''' Points are bucketed into Bins strips; each strip has its own X, Y and ID arrays held in the
    ''' Array slots of AX, AY and AID, and Cnts holds how many entries of each strip are in use.
    ''' </summary>
    Friend Class GTNodeEdgeConnector
        ' Speed-optimized class for setting network nodes into UDLAsGT

        Private LimitsMin() As Double
        Private LimitsMax() As Double
        Private Intvl As Double
        Private Bins As Integer = 10
        Private AX() As Array
        Private AY() As Array
        Private AID() As Array
        Private Cnts() As Integer
        Private bHasConnections As Boolean = False

        ''' <summary>
        ''' FID and TID are set by FindEdgeNodeConnections and are not cleared when a search fails,
        ''' so they can still hold IDs from an earlier edge; read them only when HasNodeConnections
        ''' is True.
        ''' </summary>
        Private FID, TID As Integer
        Private dTol As Double

        Friend ReadOnly Property FromNodeID() As Integer
            Get
                Return FID
            End Get
        End Property

        Friend ReadOnly Property ToNodeID() As Integer
            Get
                Return TID
            End Get
        End Property

        Friend ReadOnly Property HasNodeConnections() As Boolean
            Get
                Return bHasConnections
            End Get
        End Property

        ''' <summary>
        ''' NPoints only sets the strip count, one strip per full 100 points with a minimum of one;
        ''' for example 250 points give Int(2.5) = 2 strips, and an X extent of 0 to 100 then gives
        ''' strips [0,50] and [50,100]. Each strip starts with 101 slots.
        ''' </summary>
        Friend Sub New(ByVal NPoints As Integer, ByVal ExtentMinX As Double, ByVal ExtentMaxX As Double, ByVal Tol As Double)
            dTol = Tol
            Bins = Int(NPoints / 100)
            If Bins = 0 Then Bins = 1
            ReDim AX(Bins - 1)
            ReDim AY(Bins - 1)
            ReDim AID(Bins - 1)
            ReDim Cnts(Bins - 1)
            Dim b As Integer
            Dim IDs() As Integer
            Dim XCoords(), YCoords() As Double
            For b = 0 To Bins - 1
                ReDim XCoords(100)
                AX(b) = XCoords
                ReDim YCoords(100)
                AY(b) = YCoords
                ReDim IDs(100)
                AID(b) = IDs
            Next b
            Intvl = (ExtentMaxX - ExtentMinX) / Bins

            ReDim LimitsMin(Bins - 1)
            ReDim LimitsMax(Bins - 1)
            For b = 0 To Bins - 1
                LimitsMin(b) = ExtentMinX + b * Intvl
                LimitsMax(b) = ExtentMinX + (b + 1) * Intvl
            Next b
        End Sub

        Friend Sub AddPoint(ByVal XC As Double, ByVal YC As Double, ByVal PID As Integer)
            ' Adds a point to the node collection
            Dim CurLimit As Integer
            Dim v() As Double
            Dim vID() As Integer
            ' Points left of the extent go to the first strip and points right of it to the last,
            ' so out-of-range input is still stored, and FindEdgeNodeConnections places query
            ' points by the same rule.
            If XC < LimitsMin(0) Then
                CurLimit = 0
            ElseIf XC > LimitsMax(Bins - 1) Then
                CurLimit = Bins - 1
            Else
                For CurLimit = 0 To Bins - 1
                    If XC >= LimitsMin(CurLimit) AndAlso XC <= LimitsMax(CurLimit) Then
                        Exit For
                    End If
                Next CurLimit
            End If

            ' The resize keeps the stored entries and sets the upper bound to Cnts + 100, so index
            ' Cnts exists for the three writes below; a strip's X, Y and ID arrays always keep the
            ' same length.
            If AX(CurLimit).GetUpperBound(0) >= Cnts(CurLimit) Then
                v = CType(AX(CurLimit), Double())
                ReDim Preserve v(Cnts(CurLimit) + 100)
                AX(CurLimit) = v

                v = CType(AY(CurLimit), Double())
                ReDim Preserve v(Cnts(CurLimit) + 100)
                AY(CurLimit) = v

                vID = CType(AID(CurLimit), Integer())
                ReDim Preserve vID(Cnts(CurLimit) + 100)
                AID(CurLimit) = vID
            End If
            AX(CurLimit)(Cnts(CurLimit)) = XC
            AY(CurLimit)(Cnts(CurLimit)) = YC
            AID(CurLimit)(Cnts(CurLimit)) = PID
            Cnts(CurLimit) += 1
        End Sub

        ''' <summary>
        ''' A stored point matches an edge end when DistanceBetweenCoords is at most dTol, and the
        ''' first match in insertion order wins, with the end's own strip scanned before any
        ''' neighbor. The to end is searched only after the from end has been found.
        ''' </summary>
        Friend Sub FindEdgeNodeConnections(ByVal FX As Double, ByVal FY As Double, ByVal TX As Double, ByVal TY As Double)
            bHasConnections = False
            Dim bFoundFrom As Boolean = False
            Dim bFoundTo As Boolean = False

            ' First find which limit pair it belongs to
            Dim CurLimit As Integer
            If FX < LimitsMin(0) Then
                CurLimit = 0
            ElseIf FX > LimitsMax(Bins - 1) Then
                CurLimit = Bins - 1
            Else
                For CurLimit = 0 To Bins - 1
                    If FX >= LimitsMin(CurLimit) AndAlso FX <= LimitsMax(CurLimit) Then
                        Exit For
                    End If
                Next CurLimit
            End If

            'CurLimit contains the range in which the element is located

            Dim i As Integer
            Dim neighbor As Integer
            For i = 0 To Cnts(CurLimit) - 1
                If AOAnalysis.ModVectorTools.DistanceBetweenCoords(FX, FY, AX(CurLimit)(i), AY(CurLimit)(i)) <= dTol Then
                    FID = AID(CurLimit)(i)
                    bFoundFrom = True
                    Exit For
                End If
            Next i

            ' A neighbor strip is scanned only when the point lies within dTol of a strip edge,
            ' and only the one adjacent strip is scanned. The lower edge is tested first, so a
            ' point near both edges of a narrow strip checks only the lower neighbor. Example:
            ' with an extent of 0 to 1000, 5 strips of width 200 and dTol 5, FX = 401 lies in
            ' strip 2, and if nothing matches there, strip 1 is scanned.
            If bFoundFrom = False Then
                ' We have not found anything yet
                If FX - LimitsMin(CurLimit) <= dTol Then
                    ' The element is almost at the edge of the interval
                    If CurLimit = 0 Then
                        ' We are looking for the from node, there is no chance there is a neighbor
                        ' so we stop here
                    Else
                        neighbor = CurLimit - 1
                        For i = 0 To Cnts(neighbor) - 1
                            If AOAnalysis.ModVectorTools.DistanceBetweenCoords(FX, FY, AX(neighbor)(i), AY(neighbor)(i)) <= dTol Then
                                FID = AID(neighbor)(i)
                                bFoundFrom = True
                                Exit For
                            End If
                        Next i

                    End If
                ElseIf LimitsMax(CurLimit) - FX < dTol AndAlso CurLimit <> Bins - 1 Then
                    neighbor = CurLimit + 1
                    For i = 0 To Cnts(neighbor) - 1
                        If AOAnalysis.ModVectorTools.DistanceBetweenCoords(FX, FY, AX(neighbor)(i), AY(neighbor)(i)) <= dTol Then
                            FID = AID(neighbor)(i)
                            bFoundFrom = True
                            Exit For
                        End If
                    Next i
                End If
            End If

            ' The to point goes through the same strip lookup and neighbor rule as the from point,
            ' using TX and TY.
            If bFoundFrom = True Then
                ' Repeat the same algorithm for the second set of coordinates

                ' First find which limit pair it belongs to
                If TX < LimitsMin(0) Then
                    CurLimit = 0
                ElseIf TX > LimitsMax(Bins - 1) Then
                    CurLimit = Bins - 1
                Else
                    For CurLimit = 0 To Bins - 1
                        If TX >= LimitsMin(CurLimit) AndAlso TX <= LimitsMax(CurLimit) Then
                            Exit For
                        End If
                    Next CurLimit
                End If

                'CurLimit contains the range in which the element is located
                For i = 0 To Cnts(CurLimit) - 1
                    If AOAnalysis.ModVectorTools.DistanceBetweenCoords(TX, TY, AX(CurLimit)(i), AY(CurLimit)(i)) <= dTol Then
                        TID = AID(CurLimit)(i)
                        bFoundTo = True
                        Exit For
                    End If
                Next i

                If bFoundTo = False Then
                    ' We have not found anything yet
                    If TX - LimitsMin(CurLimit) <= dTol Then
                        ' The element is almost at the edge of the interval
                        If CurLimit = 0 Then
                            ' We are looking for the to node, there is no chance there is a neighbor
                            ' so we stop here
                        Else
                            neighbor = CurLimit - 1
                            For i = 0 To Cnts(neighbor) - 1
                                If AOAnalysis.ModVectorTools.DistanceBetweenCoords(TX, TY, AX(neighbor)(i), AY(neighbor)(i)) <= dTol Then
                                    TID = AID(neighbor)(i)
                                    bFoundTo = True
                                    Exit For
                                End If
                            Next i

                        End If
                    ElseIf LimitsMax(CurLimit) - TX < dTol AndAlso CurLimit <> Bins - 1 Then
                        neighbor = CurLimit + 1
                        For i = 0 To Cnts(neighbor) - 1
                            If AOAnalysis.ModVectorTools.DistanceBetweenCoords(TX, TY, AX(neighbor)(i), AY(neighbor)(i)) <= dTol Then
                                TID = AID(neighbor)(i)
                                bFoundTo = True
                                Exit For
                            End If
                        Next i
                    End If
                End If

            End If

            ' Both ends must match; a from match alone leaves HasNodeConnections False even though
            ' FID has already been overwritten.
            If bFoundFrom = True AndAlso bFoundTo = True Then
                bHasConnections = True
            End If


        End Sub

    End Class

    ''' <summary>
    ''' Parallel arrays indexed by segment number hold each segment's end coordinates, end node IDs,
    ''' polygon ID, side flag and bounding box; entries from Cnt onward are unused.
    ''' </summary>
    Friend Class GTPolygonSegmentCollection

        Friend FX() As Double = New Double(1000) {}
        Friend FY() As Double = New Double(1000) {}
        Friend TX() As Double = New Double(1000) {}
        Friend TY() As Double = New Double(1000) {}
        Friend FID() As Integer = New Integer(1000) {}
        Friend TID() As Integer = New Integer(1000) {}
        Friend PID() As Integer = New Integer(1000) {}
        Friend PolyOnRight() As Boolean = New Boolean(1000) {}

        Friend MinX() As Double = New Double(1000) {}
        Friend MaxX() As Double = New Double(1000) {}
        Friend MinY() As Double = New Double(1000) {}
        Friend MaxY() As Double = New Double(1000) {}

        ''' <summary>
        ''' Cnt is Friend and writable; it is both the next free index that Add writes to and the
        ''' value that Count reports.
        ''' </summary>
        Friend Cnt As Integer

        Friend ReadOnly Property Count() As Integer
            Get
                Count = Cnt
            End Get
        End Property

        Friend Sub Add(ByVal FromX As Double, ByVal FromY As Double, ByVal ToX As Double, ByVal ToY As Double, ByVal FromNodeID As Integer, ByVal ToNodeID As Integer, ByVal PolygonID As Integer, ByVal PolygonOnRight As Boolean)
            ' The arrays start with 1001 slots; when Cnt passes the upper bound, all twelve are
            ' enlarged together by 1000 so that they stay the same length.
            If Cnt > FX.GetUpperBound(0) Then
                ReDim Preserve FX(FX.GetUpperBound(0) + 1000)
                ReDim Preserve FY(FY.GetUpperBound(0) + 1000)
                ReDim Preserve TX(TX.GetUpperBound(0) + 1000)
                ReDim Preserve TY(TY.GetUpperBound(0) + 1000)
                ReDim Preserve PID(PID.GetUpperBound(0) + 1000)
                ReDim Preserve FID(FID.GetUpperBound(0) + 1000)
                ReDim Preserve TID(TID.GetUpperBound(0) + 1000)
                ReDim Preserve PolyOnRight(PolyOnRight.GetUpperBound(0) + 1000)
                ReDim Preserve MinX(MinX.GetUpperBound(0) + 1000)
                ReDim Preserve MaxX(MaxX.GetUpperBound(0) + 1000)
                ReDim Preserve MinY(MinY.GetUpperBound(0) + 1000)
                ReDim Preserve MaxY(MaxY.GetUpperBound(0) + 1000)
            End If
            FX(Cnt) = FromX
            FY(Cnt) = FromY
            TX(Cnt) = ToX
            TY(Cnt) = ToY
            FID(Cnt) = FromNodeID
            TID(Cnt) = ToNodeID
            PID(Cnt) = PolygonID
            PolyOnRight(Cnt) = PolygonOnRight
            ' The bounding box is stored in order regardless of segment direction; a segment from
            ' (5, 2) to (3, 7) gets MinX 3, MaxX 5, MinY 2, MaxY 7.
            If FromX < ToX Then
                MinX(Cnt) = FromX : MaxX(Cnt) = ToX
            Else
                MinX(Cnt) = ToX : MaxX(Cnt) = FromX
            End If
            If FromY < ToY Then
                MinY(Cnt) = FromY : MaxY(Cnt) = ToY
            Else
                MinY(Cnt) = ToY : MaxY(Cnt) = FromY
            End If
            Cnt += 1
        End Sub

    End Class

End Namespace
