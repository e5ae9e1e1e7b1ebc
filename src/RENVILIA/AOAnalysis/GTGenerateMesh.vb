' Builds a mesh of equilateral triangles over the rectangular extent of a reference feature class.
' Each node is written as a point feature and each triangle side as a two-vertex polyline feature.
' Callers set the output interfaces, the reference interface and a positive edge length through
' the properties, then call Calculate. Calculate checks those settings, opens buffered insert
' cursors on both outputs and walks the extent in horizontal strips from the top down, with node
' rows alternating between unshifted and half-edge-shifted positions. Each strip writes the edges
' from its upper row to its lower row, and the horizontal edges of the final lower row are added
' after the loop.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms

Namespace RENVILIA.AOAnalysis

    ''' <summary>
    ''' Apart from the settings held in its fields, Calculate keeps all working data in locals, so
    ''' one instance can be run again after its properties change.
    ''' </summary>
    Friend Class GTGenerateMesh
        Inherits BTProgressMonitor

        'input
        Private pRefPoly As IPolygon
        ''' <summary>
        ''' RefFCI supplies only the extent that bounds the mesh. FCIOutL receives edges and FCIOutP
        ''' receives nodes, and Calculate refuses to run unless each has a feature class of the
        ''' matching shape type.
        ''' </summary>
        Private RefFCI As UTFeatureClassInterface
        Private FCIOutL As UTFeatureClassInterface
        Private FCIOutP As UTFeatureClassInterface
        Private bUseSelected As Boolean = False
        Private UIDFld As String = ""
        ''' <summary>
        ''' dEdge is the side length of every triangle. It stays 0 until SetEdgeLength receives a
        ''' positive value, and Calculate requires a positive value.
        ''' </summary>
        Private dEdge As Double
        Private dS As Double
        Private bTestOverlap As Boolean = False

        ''' <summary>
        ''' Like the other interface setters, this ignores Nothing, so assigning Nothing leaves the
        ''' earlier interface in place rather than clearing it.
        ''' </summary>
        Friend WriteOnly Property OutputLineFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not (Value Is Nothing) Then FCIOutL = Value
            End Set
        End Property

        Friend WriteOnly Property OutputPointFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not (Value Is Nothing) Then FCIOutP = Value
            End Set
        End Property

        Friend WriteOnly Property ReferenceFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not (Value Is Nothing) Then RefFCI = Value
            End Set
        End Property

        Friend Property TestOverlap() As Boolean
            Get
                Return bTestOverlap
            End Get
            Set(ByVal Value As Boolean)
                bTestOverlap = Value
            End Set
        End Property

        Friend Property UseSelectedFeaturesOnly() As Boolean
            Get
                Return bUseSelected
            End Get
            Set(ByVal Value As Boolean)
                bUseSelected = Value
            End Set
        End Property

        ''' <summary>
        ''' Zero and negative values are ignored and the previous length is kept. If no positive
        ''' value is ever set, dEdge stays 0 and Calculate stops with an error message.
        ''' </summary>
        Friend WriteOnly Property SetEdgeLength() As Double
            Set(ByVal Value As Double)
                If Value > 0 Then dEdge = Value
            End Set
        End Property

        Friend WriteOnly Property SetUIDField() As String
            Set(ByVal Value As String)
                UIDFld = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the combined feature count of both output classes after a completed run and 0
        ''' when a parameter check fails. It returns -1 after a cancel, or after an exception that
        ''' is shown in debug mode; otherwise the exception propagates. The counts cover the whole
        ''' classes, so features present before the run are included.
        ''' </summary>
        Friend Function Calculate() As Integer

            Dim x As Integer, y As Integer, i As Integer, j As Integer

            Dim x1 As Double
            Dim y1 As Double
            Dim x2 As Double
            Dim y2 As Double

            Dim xMax As Double
            Dim xMin As Double
            Dim yMax As Double
            Dim yMin As Double

            Dim FCursor As IFeatureCursor = Nothing
            Dim FBuffer As IFeatureBuffer = Nothing
            Dim FCursor2 As IFeatureCursor = Nothing
            Dim FBuffer2 As IFeatureBuffer = Nothing

            Dim FCursorRef As IFeatureCursor = Nothing
            Dim pPoly As IPolygon = Nothing

            Try
                'check for valid parameters
                If dEdge <= 0 Then
                    MsgLog.AddMessage("Edge length parameter is not valid: " & dEdge, SEMessageType.mtError)
                    Return 0
                End If

                ' Each output is checked for presence before its shape type. A missing class logs
                ' the specification message and sets ErrorCode to 1, while a wrong shape type only
                ' logs and returns 0.
                If FCIOutL Is Nothing OrElse FCIOutL.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The output line feature class has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                Else
                    If FCIOutL.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
                        MsgLog.AddMessage("Output line feature class is not a line feature class.", SEMessageType.mtError)
                        Return 0
                    End If
                End If

                If FCIOutP Is Nothing OrElse FCIOutP.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The output point feature class has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                Else
                    If FCIOutP.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
                        MsgLog.AddMessage("Output point feature class is not a point feature class.", SEMessageType.mtError)
                        Return 0
                    End If
                End If

                If (RefFCI Is Nothing) OrElse (RefFCI.FeatureClass Is Nothing) Then
                    MsgLog.AddMessage("Reference feature class is not correctly defined.", SEMessageType.mtError)
                    Return 0
                End If

                'start processing
                StatusMessage = "Processing..."

                'setup output featureclass
                FCursor = FCIOutL.FeatureClass.Insert(True)
                ' Insert(True) gives a buffered insert cursor, so inserted features may be held
                ' until Flush, and the flushes every 500 features and at the end write them out.
                ' One feature buffer per output is reused for every insert, with only its Shape
                ' replaced.
                FBuffer = FCIOutL.FeatureClass.CreateFeatureBuffer()
                FCIOutL.StartEditing()
                FCIOutL.StartLoadOnlyMode()


                ' The point output is set up in the same order as the line output: cursor and
                ' buffer first, then editing and load-only mode, which are ended in the matching
                ' order after the final flushes.
                FCursor2 = FCIOutP.FeatureClass.Insert(True)
                FBuffer2 = FCIOutP.FeatureClass.CreateFeatureBuffer()
                FCIOutP.StartEditing()
                FCIOutP.StartLoadOnlyMode()

                '********** do the job
                FCursorRef = RefFCI.GetFeatureCursor(Nothing)

                ' Only the full extent of the reference class is used, taken as a rectangle; the
                ' mesh does not follow the reference shapes.
                With CType(RefFCI.FeatureClass, IGeoDataset)
                    xMin = .Extent.XMin
                    xMax = .Extent.XMax
                    yMin = .Extent.YMin
                    yMax = .Extent.YMax
                End With


                ' NCols is the number of nodes in one row, spaced dEdge apart from xMin. Example:
                ' an extent 100 wide with dEdge 10 gives Int(10) + 1 = 11 nodes. Unshifted rows
                ' then run from xMin to xMin + 100 and shifted rows from xMin + 5 to xMin + 105.
                Dim NCols As Integer = CInt(VB.Int((xMax - xMin) / dEdge) + 1)
                ' Row spacing is the triangle height dEdge * cos(30°), about 0.866 * dEdge. NRows
                ' is the number of strips between node rows, rounded down so the lowest row stays
                ' inside the extent. Example: height 100 with dEdge 10 gives Int(100 / 8.66) = 11
                ' strips and 12 node rows, the lowest 95.26 below yMax.
                Dim NRows As Integer = CInt(VB.Int((yMax - yMin) / (dEdge * Math.Cos(Math.PI / 6))))

                Dim Flag1() As Boolean
                Dim Flag2() As Boolean

                ' Flag1 marks which nodes of a strip's upper row take part and Flag2 those of its
                ' lower row; every node and edge write below depends on them.
                ReDim Flag1(NCols - 1)
                ReDim Flag2(NCols - 1)

                ' Without the overlap test both arrays are filled once and shared by every strip.
                If Not bTestOverlap Then
                    For x = 0 To NCols - 1
                        Flag1(x) = True
                        Flag2(x) = True
                    Next
                End If

                ' Strip y spans from node row y down to row y + 1. Even strips have the
                ' half-shifted row on top and the unshifted row below, and odd strips the reverse,
                ' so the triangles of neighbouring strips interlock.
                For y = 0 To NRows - 1

                    ' Progress runs from 0 to just under 100: with 11 strips, strip 5 reports
                    ' Int(500 / 11) = 45.
                    InformProgress(CInt(VB.Int(CDbl(y * 100) / NRows)))

                    ' Even strips compute their upper row from y directly. Example with xMin 0,
                    ' yMax 100 and dEdge 10: strip 0 has upper nodes at (5, 100), (15, 100) and so
                    ' on, and lower nodes at (0, 91.34), (10, 91.34) and so on.
                    If y Mod 2 = 0 Then
                        x1 = xMin + 0.5 * dEdge
                        y1 = yMax - y * dEdge * Math.Cos(Math.PI / 6)
                        x2 = xMin
                        y2 = y1 - dEdge * Math.Cos(Math.PI / 6)
                    Else
                        ' An odd strip always follows an even one, so y2 still holds the previous
                        ' strip's lower row, which becomes this strip's upper row. Continuing the
                        ' example, strip 1 runs from (0, 91.34) down to (5, 82.68), and the next
                        ' even strip's yMax - y * height lands on that same lower row.
                        x1 = xMin
                        y1 = y2
                        x2 = xMin + 0.5 * dEdge
                        y2 = y1 - dEdge * Math.Cos(Math.PI / 6)
                    End If

                    If bTestOverlap Then
                        ReDim Flag1(NCols - 1)
                        ReDim Flag2(NCols - 1)

                        For x = 0 To NCols - 1

                        Next
                    End If

                    ' Each even strip writes both of its rows (2 * NCols points). Odd strips
                    ' reuse those rows, and an odd last strip writes its lower row too.
                    If y Mod 2 = 0 Then 'for all even rows
                        For x = 0 To NCols - 1
                            If Flag1(x) Then
                                Dim pPtTemp As New Point
                                pPtTemp.PutCoords(x1 + x * dEdge, y1)

                                'with default id insert the node in the database...
                                FBuffer2.Shape = pPtTemp
                                FCursor2.InsertFeature(FBuffer2)
                                j = j + 1
                                ' j counts point inserts since the last flush, and flushing at 500
                                ' bounds how many unsaved points the cursor holds. i plays the
                                ' same role for the line cursor.
                                If j = 500 Then
                                    FCursor2.Flush()
                                    j = 0
                                End If

                            End If
                        Next
                    End If
                    ' With NRows 2, strip 0 writes node rows 0 and 1, and strip 1, being last,
                    ' writes row 2. With every flag True, (NRows + 1) * NCols nodes result.
                    If y Mod 2 = 0 Or y = NRows - 1 Then
                        For x = 0 To NCols - 1
                            If Flag2(x) Then
                                Dim pPtTemp As New Point
                                pPtTemp.PutCoords(x2 + x * dEdge, y2)

                                FBuffer2.Shape = pPtTemp
                                FCursor2.InsertFeature(FBuffer2)
                                j = j + 1
                                If j = 500 Then
                                    FCursor2.Flush()
                                    j = 0
                                End If
                            End If
                        Next
                    End If ' even Y

                    ' Lets the form process pending messages between writing a strip's nodes and
                    ' its edges, so the UI stays responsive during long runs.
                    Application.DoEvents()

                    ' In even strips upper node x sits at xMin + (x + 0.5) * dEdge, halfway
                    ' between lower nodes x and x + 1. Each upper node therefore gets a horizontal
                    ' edge to its right neighbour, a down-right edge to lower node x + 1 and a
                    ' down-left edge to lower node x.
                    If y Mod 2 = 0 Then
                        For x = 0 To NCols - 2

                            If Flag1(x) And Flag1(x + 1) Then
                                Dim pLn As New Polyline
                                Dim pPt1 As New Point
                                Dim pPt2 As New Point

                                pPt1.PutCoords(x1 + x * dEdge, y1)
                                pPt2.PutCoords(x1 + (x + 1) * dEdge, y1)

                                pLn.FromPoint = pPt1
                                pLn.ToPoint = pPt2

                                FBuffer.Shape = pLn
                                FCursor.InsertFeature(FBuffer)
                                i = i + 1
                                If i = 500 Then
                                    FCursor.Flush()
                                    i = 0
                                End If
                            End If

                            ' Down-right side: the ends differ by half an edge across and one row
                            ' height down, so the length is sqrt(0.25 + 0.75) * dEdge = dEdge.
                            If Flag1(x) And Flag2(x + 1) Then
                                Dim pLn As New Polyline
                                Dim pPt1 As New Point
                                Dim pPt2 As New Point

                                pPt1.PutCoords(x1 + x * dEdge, y1)
                                pPt2.PutCoords(x2 + (x + 1) * dEdge, y2)

                                pLn.FromPoint = pPt1
                                pLn.ToPoint = pPt2

                                FBuffer.Shape = pLn
                                FCursor.InsertFeature(FBuffer)

                                i = i + 1
                                If i = 500 Then
                                    FCursor.Flush()
                                    i = 0
                                End If
                            End If

                            If Flag1(x) And Flag2(x) Then
                                Dim pLn As New Polyline
                                Dim pPt1 As New Point
                                Dim pPt2 As New Point

                                pPt1.PutCoords(x1 + x * dEdge, y1)
                                pPt2.PutCoords(x2 + x * dEdge, y2)

                                pLn.FromPoint = pPt1
                                pLn.ToPoint = pPt2

                                FBuffer.Shape = pLn
                                FCursor.InsertFeature(FBuffer)
                                i = i + 1
                                If i = 500 Then
                                    FCursor.Flush()
                                    i = 0
                                End If
                            End If
                        Next
                        ' The last upper node is handled after the loop because it has no right
                        ' neighbour and no lower node x + 1, so only its down-left edge exists.
                        ' Example: with NCols 11 and dEdge 10 it joins (105, y1) to (100, y2).
                        If Flag1(NCols - 1) And Flag2(NCols - 1) Then
                            Dim pLn As New Polyline
                            Dim pPt1 As New Point
                            Dim pPt2 As New Point

                            pPt1.PutCoords(x1 + (NCols - 1) * dEdge, y1)
                            pPt2.PutCoords(x2 + (NCols - 1) * dEdge, y2)

                            pLn.FromPoint = pPt1
                            pLn.ToPoint = pPt2

                            FBuffer.Shape = pLn
                            FCursor.InsertFeature(FBuffer)
                            i = i + 1
                            If i = 500 Then
                                FCursor.Flush()
                                i = 0
                            End If
                        End If

                    Else 'for all odd rows
                        ' Here the upper row is the unshifted one, so each lower node x lies
                        ' between upper nodes x and x+1. Indexes 0 and 1 are read only with NCols
                        ' of at least 2: a single column has no horizontal edge and no node 1.
                        If NCols > 1 AndAlso Flag1(0) AndAlso Flag1(1) Then
                            Dim pLn As New Polyline
                            Dim pPt1 As New Point
                            Dim pPt2 As New Point

                            pPt1.PutCoords(x1 + 0 * dEdge, y1)
                            pPt2.PutCoords(x1 + 1 * dEdge, y1)

                            pLn.FromPoint = pPt1
                            pLn.ToPoint = pPt2

                            FBuffer.Shape = pLn
                            FCursor.InsertFeature(FBuffer)
                            i = i + 1
                            If i = 500 Then
                                FCursor.Flush()
                                i = 0
                            End If
                        End If

                        ' Upper node 0 to lower node 0 is the down-right diagonal. In a single
                        ' column node 0 is also the last node, whose block below writes it.
                        If NCols > 1 AndAlso Flag1(0) AndAlso Flag2(1) Then
                            Dim pLn As New Polyline
                            Dim pPt1 As New Point
                            Dim pPt2 As New Point

                            pPt1.PutCoords(x1 + 0 * dEdge, y1)
                            pPt2.PutCoords(x2 + 0 * dEdge, y2)

                            pLn.FromPoint = pPt1
                            pLn.ToPoint = pPt2

                            FBuffer.Shape = pLn
                            FCursor.InsertFeature(FBuffer)
                            i = i + 1
                            If i = 500 Then
                                FCursor.Flush()
                                i = 0
                            End If
                        End If

                        ' Upper node x is at xMin + x * dEdge and lower node x is at xMin + (x +
                        ' 0.5) * dEdge. So x2 + x * dEdge is the down-right end and x2 + (x - 1) *
                        ' dEdge the down-left end. Starting at 1 leaves node 0, which has no
                        ' down-left neighbour, to the blocks above; stopping at NCols - 2 leaves
                        ' the last node to the blocks below.
                        For x = 1 To NCols - 2
                            If Flag1(x) And Flag1(x + 1) Then
                                Dim pLn As New Polyline
                                Dim pPt1 As New Point
                                Dim pPt2 As New Point

                                pPt1.PutCoords(x1 + x * dEdge, y1)
                                pPt2.PutCoords(x1 + (x + 1) * dEdge, y1)

                                pLn.FromPoint = pPt1
                                pLn.ToPoint = pPt2

                                FBuffer.Shape = pLn
                                FCursor.InsertFeature(FBuffer)
                                i = i + 1
                                If i = 500 Then
                                    FCursor.Flush()
                                    i = 0
                                End If
                            End If

                            If Flag1(x) And Flag2(x + 1) Then
                                Dim pLn As New Polyline
                                Dim pPt1 As New Point
                                Dim pPt2 As New Point

                                pPt1.PutCoords(x1 + x * dEdge, y1)
                                pPt2.PutCoords(x2 + x * dEdge, y2)

                                pLn.FromPoint = pPt1
                                pLn.ToPoint = pPt2

                                FBuffer.Shape = pLn
                                FCursor.InsertFeature(FBuffer)
                                i = i + 1
                                If i = 500 Then
                                    FCursor.Flush()
                                    i = 0
                                End If
                            End If

                            If Flag1(x) And Flag2(x) Then
                                Dim pLn As New Polyline
                                Dim pPt1 As New Point
                                Dim pPt2 As New Point

                                pPt1.PutCoords(x1 + x * dEdge, y1)
                                pPt2.PutCoords(x2 + (x - 1) * dEdge, y2)

                                pLn.FromPoint = pPt1
                                pLn.ToPoint = pPt2

                                FBuffer.Shape = pLn
                                FCursor.InsertFeature(FBuffer)
                                i = i + 1
                                If i = 500 Then
                                    FCursor.Flush()
                                    i = 0
                                End If
                            End If

                        Next

                        ' Down-right side of the last upper node. Lower node NCols - 1 sits half
                        ' an edge to its right, at xMin + (NCols - 0.5) * dEdge, so with NCols 11
                        ' and dEdge 10 the edge runs from (100, y1) to (105, y2). With one column
                        ' this is the only diagonal the strip gets.
                        If Flag1(NCols - 1) And Flag2(NCols - 1) Then
                            Dim pLn As New Polyline
                            Dim pPt1 As New Point
                            Dim pPt2 As New Point

                            pPt1.PutCoords(x1 + (NCols - 1) * dEdge, y1)
                            pPt2.PutCoords(x2 + (NCols - 1) * dEdge, y2)

                            pLn.FromPoint = pPt1
                            pLn.ToPoint = pPt2

                            FBuffer.Shape = pLn
                            FCursor.InsertFeature(FBuffer)
                            i = i + 1
                            If i = 500 Then
                                FCursor.Flush()
                                i = 0
                            End If

                        End If

                        ' Down-left side of the last upper node, ending at lower node NCols - 2:
                        ' (100, y1) to (95, y2) in the same example. A single column has no such
                        ' node, hence the NCols check.
                        If NCols > 1 AndAlso Flag1(NCols - 1) And Flag2(NCols - 1) Then
                            Dim pLn As New Polyline
                            Dim pPt1 As New Point
                            Dim pPt2 As New Point

                            pPt1.PutCoords(x1 + (NCols - 1) * dEdge, y1)
                            pPt2.PutCoords(x2 + (NCols - 2) * dEdge, y2)

                            pLn.FromPoint = pPt1
                            pLn.ToPoint = pPt2

                            FBuffer.Shape = pLn
                            FCursor.InsertFeature(FBuffer)
                            i = i + 1
                            If i = 500 Then
                                FCursor.Flush()
                                i = 0
                            End If

                        End If

                    End If 'even y

                    Application.DoEvents()

                    ' The cancel flag is read once per strip, after that strip's edges are
                    ' written, so a cancelled run keeps only complete strips, which the flushes
                    ' below still write out.
                    If G_CANCEL_ALL_PROCESSING Then Exit For
                Next


                'finish
                For x = 0 To NCols - 2
                    ' No strip writes the horizontal edges of its lower row, so after the loop x2
                    ' and y2 still hold the last lower row and its edges are added here. This also
                    ' runs after a cancel. An extent lower than one row has no strip, so no lower
                    ' row and nothing to add.
                    If NRows > 0 And Flag2(x) And Flag2(x + 1) Then
                        Dim pLn As New Polyline
                        Dim pPt1 As New Point
                        Dim pPt2 As New Point

                        ' x2 is xMin after an even last strip and xMin + 0.5 * dEdge after an odd
                        ' one, so these edges follow whichever alignment the bottom row has.
                        pPt1.PutCoords(x2 + x * dEdge, y2)
                        pPt2.PutCoords(x2 + (x + 1) * dEdge, y2)

                        pLn.FromPoint = pPt1
                        pLn.ToPoint = pPt2

                        FBuffer.Shape = pLn
                        FCursor.InsertFeature(FBuffer)
                        i = i + 1
                        If i = 500 Then
                            FCursor.Flush()
                            i = 0
                        End If
                    End If
                Next


                ' Both cursors are flushed before load-only mode and editing end, so the final
                ' batch of up to 499 features per output is written first.
                FCursor2.Flush()
                FCursor.Flush()

                FCIOutL.StopLoadOnlyMode()
                FCIOutL.StopEditing()
                FCIOutP.StopLoadOnlyMode()
                FCIOutP.StopEditing()

                ' x is reused to hold the result. The count covers every feature in both classes
                ' and is taken after editing ends.
                x = FCIOutL.FeatureClass.FeatureCount(Nothing) + _
                        FCIOutP.FeatureClass.FeatureCount(Nothing)

                ' On a cancel neither UID field is added and execution leaves the Try to return
                ' -1. Otherwise EDGEID and NODEID fields are added to the finished outputs before
                ' the count is returned.
                If G_CANCEL_ALL_PROCESSING = False Then
                    AddNewUIDFieldToFCI(FCIOutL, "EDGEID")
                    AddNewUIDFieldToFCI(FCIOutP, "NODEID")

                    Return x
                End If

            Catch ex As System.Exception
                ' G_ERROR is set either way. In debug mode the error is shown and Calculate
                ' returns -1; otherwise the same exception is rethrown to the caller once the
                ' Finally block has run.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' Runs on every exit, including the early returns of the parameter checks, so
                ' status text and progress are cleared however Calculate ends.
                ReleaseCOMObject(FBuffer)
                ReleaseCOMObject(FCursor)
                ReleaseCOMObject(FBuffer2)
                ReleaseCOMObject(FCursor2)
                ReleaseCOMObject(FCursorRef)
                StatusMessage = ""
                InformProgress(0)
            End Try

            ' Reached only after a cancel or a debug-mode error, since a completed run and each
            ' failed check return inside the Try.
            Return -1
        End Function

    End Class

End Namespace
