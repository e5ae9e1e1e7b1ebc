Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Imports GardaTia.RENVILIA.AOAnalysis
Namespace RENVILIA.Graphs
''' <summary>
''' Parallel arrays: index i of the node arrays describes one node, and index i of the edge arrays
''' describes one directed edge row. Edge rows store internal node indices, not external node IDs.
''' </summary>
<Serializable()> Public Class GTGraphData
    Implements ICloneable
    ' Internal Graph Object

    <NonSerialized()> Friend MsgLog As New UTMessageLog
    '
    'Array expansion increment
    Const INIT_ARRAY_SIZE As Integer = 1000
    '
    'Edge Array
    Public EdgeNIDF() As Integer 'External Node ID From
    Public EdgeNIDT() As Integer 'External Node ID To
    Public EdgeWeight() As Double 'Edge Weight Value
    '
    'Node Array
    Public NodeEID() As Integer 'External Node Identifier
    Public NodeX() As Double 'X Coord
    Public NodeY() As Double 'Y Coord
    Public NodeWeight() As Double 'Nodal weight value
    '
    'Edge LUT
    Public EdgeEID() As Integer 'External Edge Identifier
    '
    'Node/Edge LUT
    Public LUTEdgesF() As Integer
    Public LUTEdgesT() As Integer

    'Population Variables
    Public NodeCnt As Integer
    Public EdgeCnt As Integer
    Public Bidirectional As Boolean = False
    Public ExtentMinX As Double 'extent min X coord
    Public ExtentMaxX As Double 'extent max X coord
    Public ExtentMinY As Double 'extent min Y coord
    Public ExtentMaxY As Double 'extent max Y coord
    Public MaximumExternalNodeUID As Integer
    Public MaximumExternalEdgeUID As Integer

    Public Sub New()
        '
        'Redimension arrays to given size
        ReDim EdgeEID(INIT_ARRAY_SIZE)
        ReDim EdgeNIDF(INIT_ARRAY_SIZE)
        ReDim EdgeNIDT(INIT_ARRAY_SIZE)
        ReDim EdgeWeight(INIT_ARRAY_SIZE)
        ReDim NodeWeight(INIT_ARRAY_SIZE)
        ReDim NodeEID(INIT_ARRAY_SIZE)
        ReDim NodeX(INIT_ARRAY_SIZE)
        ReDim NodeY(INIT_ARRAY_SIZE)
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The new instance gets its own message log from its field initializer instead of sharing
        ' this one.
        Dim Result As New GTGraphData
        ReDim Result.EdgeNIDF(EdgeNIDF.GetUpperBound(0))
        ' Array.Copy copies the elements into separate arrays, so changes to the clone do not
        ' affect this graph.
        Array.Copy(EdgeNIDF, Result.EdgeNIDF, EdgeNIDF.Length)
        ReDim Result.EdgeNIDT(EdgeNIDT.GetUpperBound(0))
        Array.Copy(EdgeNIDT, Result.EdgeNIDT, EdgeNIDT.Length)
        ReDim Result.EdgeWeight(EdgeWeight.GetUpperBound(0))
        Array.Copy(EdgeWeight, Result.EdgeWeight, EdgeWeight.Length)
        ReDim Result.NodeEID(NodeEID.GetUpperBound(0))
        Array.Copy(NodeEID, Result.NodeEID, NodeEID.Length)
        ReDim Result.NodeX(NodeX.GetUpperBound(0))
        Array.Copy(NodeX, Result.NodeX, NodeX.Length)
        ReDim Result.NodeY(NodeY.GetUpperBound(0))
        Array.Copy(NodeY, Result.NodeY, NodeY.Length)
        ReDim Result.NodeWeight(NodeWeight.GetUpperBound(0))
        Array.Copy(NodeWeight, Result.NodeWeight, NodeWeight.Length)
        ReDim Result.EdgeEID(EdgeEID.GetUpperBound(0))
        Array.Copy(EdgeEID, Result.EdgeEID, EdgeEID.Length)
        ' The lookup tables exist only once PerformEdgeTableOptimization has built them.
        If LUTEdgesF IsNot Nothing Then
            ReDim Result.LUTEdgesF(LUTEdgesF.GetUpperBound(0))
            Array.Copy(LUTEdgesF, Result.LUTEdgesF, LUTEdgesF.Length)
            ReDim Result.LUTEdgesT(LUTEdgesT.GetUpperBound(0))
            Array.Copy(LUTEdgesT, Result.LUTEdgesT, LUTEdgesT.Length)
        End If

        Result.NodeCnt = NodeCnt
        Result.EdgeCnt = EdgeCnt
        Result.ExtentMinX = ExtentMinX
        Result.ExtentMaxX = ExtentMaxX
        Result.ExtentMinY = ExtentMinY
        Result.ExtentMaxY = ExtentMaxY
        Result.MaximumExternalNodeUID = MaximumExternalNodeUID
        Result.MaximumExternalEdgeUID = MaximumExternalEdgeUID

        Return Result
    End Function

    Friend Function AddNode(ByVal NodeID As Integer, ByVal XCoord As Double, ByVal YCoord As Double, Optional ByVal Weight As Double = 0) As Boolean
        Try
            '
            'Check for duplicates
            If NodeCnt > 0 Then
                Dim i As Integer
                For i = 0 To NodeCnt - 1
                    If NodeID = NodeEID(i) Then
                        MsgLog.AddMessage("Attempted to add a node with an ID that has already been loaded (node ID: " & NodeID & ". Duplicate ignored. Please ensure your node ID's are unique.", SEMessageType.mtWarning)
                        Return False
                    End If
                Next i
                '
                'Test for array expansion
                If NodeCnt >= NodeEID.GetUpperBound(0) Then
                    ReDim Preserve NodeEID(INIT_ARRAY_SIZE + NodeEID.GetUpperBound(0))
                    ReDim Preserve NodeX(INIT_ARRAY_SIZE + NodeX.GetUpperBound(0))
                    ReDim Preserve NodeY(INIT_ARRAY_SIZE + NodeY.GetUpperBound(0))
                    ReDim Preserve NodeWeight(INIT_ARRAY_SIZE + NodeWeight.GetUpperBound(0))
                End If
            End If
            '
            'Add node
            NodeEID(NodeCnt) = NodeID
            NodeX(NodeCnt) = XCoord
            NodeY(NodeCnt) = YCoord
            NodeWeight(NodeCnt) = Weight
            NodeCnt += 1
            '
            'Compare for extent; the first node sets it
            If NodeCnt = 1 OrElse XCoord < ExtentMinX Then ExtentMinX = XCoord
            If NodeCnt = 1 OrElse XCoord > ExtentMaxX Then ExtentMaxX = XCoord
            If NodeCnt = 1 OrElse YCoord < ExtentMinY Then ExtentMinY = YCoord
            If NodeCnt = 1 OrElse YCoord > ExtentMaxY Then ExtentMaxY = YCoord
            '
            'Compare for maximum external node identifier value
            If NodeID > MaximumExternalNodeUID Then MaximumExternalNodeUID = NodeID

        Catch ex As Exception
            G_ERROR = True
            ' In debug mode the error is shown and swallowed, so execution carries on to the
            ' return below. Otherwise it is rethrown to the caller.
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        Return True
    End Function
    Friend Function AddEdge(ByVal EdgeID As Integer, ByVal FromNodeID As Integer, ByVal ToNodeID As Integer, ByVal Weight As Double, Optional ByVal Bidirectional As Boolean = False, Optional ByVal bDistanceWeighted As Boolean = False) As Boolean


        Try
            '
            'Check for end/start node identity
            If FromNodeID = ToNodeID Then
                MsgLog.AddMessage("Attempted to load an edge that originates and ends at the same node (node ID: " & FromNodeID & ", edge ID: " & EdgeID & "). Edge ignored. Please check the edge data for consistency.", SEMessageType.mtWarning)
                Return False
            End If
            '
            'Declare variables for use
            Dim FromNodeID2, ToNodeID2 As Integer
            FromNodeID2 = -1
            ToNodeID2 = -1
            Dim i As Integer
            '
            'Convert external to internal node ID
            For i = 0 To NodeCnt - 1
                If NodeEID(i) = FromNodeID Then
                    FromNodeID2 = i
                    If ToNodeID2 <> -1 Then Exit For
                ElseIf NodeEID(i) = ToNodeID Then
                    ToNodeID2 = i
                    If FromNodeID2 <> -1 Then Exit For
                End If
            Next i
            '
            'Validate internal node ID's
            If FromNodeID2 = -1 Or ToNodeID2 = -1 Then
                MsgLog.AddMessage("Unable to find nodes specified for this edge (nodes: " & FromNodeID & ", " & ToNodeID & ", edge: " & EdgeID & "). Please load all of the nodes first, then the edges.", SEMessageType.mtError)
                G_ERROR = True
                Return False
            End If
            '
            'Expand arrays if necessary
            If EdgeCnt + 1 >= EdgeEID.GetUpperBound(0) Then
                ReDim Preserve EdgeEID(INIT_ARRAY_SIZE + EdgeEID.GetUpperBound(0))
                ReDim Preserve EdgeNIDF(INIT_ARRAY_SIZE + EdgeNIDF.GetUpperBound(0))
                ReDim Preserve EdgeNIDT(INIT_ARRAY_SIZE + EdgeNIDT.GetUpperBound(0))
                ReDim Preserve EdgeWeight(INIT_ARRAY_SIZE + EdgeWeight.GetUpperBound(0))
            End If
            '
            'Check for *existing* from/to edge
            For i = 0 To EdgeCnt - 1
                If EdgeNIDF(i) = FromNodeID2 AndAlso EdgeNIDT(i) = ToNodeID2 Then
                    Return False
                End If
            Next i
            '
            'Add from/to relationship
            EdgeEID(EdgeCnt) = EdgeID
            EdgeNIDF(EdgeCnt) = FromNodeID2
            EdgeNIDT(EdgeCnt) = ToNodeID2
            If bDistanceWeighted Then
                'Weights are assigned as Euclidean distance
                EdgeWeight(EdgeCnt) = ((NodeX(FromNodeID2) - NodeX(ToNodeID2)) ^ 2 + (NodeY(FromNodeID2) - NodeY(ToNodeID2)) ^ 2) ^ 0.5
            Else
                EdgeWeight(EdgeCnt) = Weight
            End If
            EdgeCnt += 1
            '
            'Add to/from relationship if bidirectional = true
            If Bidirectional = True Then
                ' Both rows of a two-way edge share the same external edge ID.
                EdgeEID(EdgeCnt) = EdgeID
                EdgeNIDF(EdgeCnt) = ToNodeID2
                EdgeNIDT(EdgeCnt) = FromNodeID2
                If bDistanceWeighted Then
                    ' Distance is symmetric, so the reverse row reuses the forward row's weight.
                    EdgeWeight(EdgeCnt) = EdgeWeight(EdgeCnt - 1)
                Else
                    EdgeWeight(EdgeCnt) = Weight
                End If
                EdgeCnt += 1
            End If
            '
            'Compare for maximum external edge identifier value
            If EdgeID > MaximumExternalEdgeUID Then MaximumExternalEdgeUID = EdgeID

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        Return True
    End Function
    Friend Sub PerformEdgeTableOptimization()
        '
        'Perform edge lookup table optimization... speeds future queries considerably
        Dim iCnt As Integer 'Node/Edge LUT counter
        Dim ii As Integer 'general looper
        Dim iFirstLoc As Integer = 0 'first zero-loc loc
        Try
            '
            'Size the correct array lengths
            ReDim Preserve EdgeNIDF(EdgeCnt - 1)
            ReDim Preserve EdgeNIDT(EdgeCnt - 1)
            ReDim Preserve EdgeWeight(EdgeCnt - 1)
            ReDim Preserve EdgeEID(EdgeCnt - 1)
            '
            'Size the correct array lengths
            ReDim Preserve NodeEID(NodeCnt - 1)
            ReDim Preserve NodeX(NodeCnt - 1)
            ReDim Preserve NodeY(NodeCnt - 1)
            ReDim Preserve NodeWeight(NodeCnt - 1)
            '
            'Sort edges by from-node (loop as many times as there are nodes to ensure a full sort where node orders are not integers in sequence)
            Dim vFromNode As Integer
            Dim vToNode As Integer
            Dim vEdgeDistance As Double
            Dim vEdgeEID As Integer
            Dim jj As Integer
            Do
                For ii = iFirstLoc To (EdgeCnt - 1)
                    ' Edges hold internal node indices, so iCnt walks node indices 0 to NodeCnt-1
                    ' and pulls that node's edges into the next free block starting at iFirstLoc.
                    If EdgeNIDF(ii) = iCnt Then 'If current row is to be sorted
                        If ii > iFirstLoc Then 'If current row is not already in place
                            vFromNode = EdgeNIDF(ii)
                            vToNode = EdgeNIDT(ii)
                            vEdgeDistance = EdgeWeight(ii)
                            vEdgeEID = EdgeEID(ii)
                            ' Rows iFirstLoc to ii-1 shift down one place and the found row goes
                            ' into iFirstLoc, so edges keep their load order within each
                            ' from-node. For example, from-nodes [2,0,1,0] become [0,0,2,1] after
                            ' the pass for node 0, then [0,0,1,2].
                            For jj = 0 To ii - iFirstLoc - 1
                                EdgeNIDF(ii - jj) = EdgeNIDF(ii - jj - 1)
                                EdgeNIDT(ii - jj) = EdgeNIDT(ii - jj - 1)
                                EdgeWeight(ii - jj) = EdgeWeight(ii - jj - 1)
                                EdgeEID(ii - jj) = EdgeEID(ii - jj - 1)
                            Next jj
                            EdgeNIDF(iFirstLoc) = vFromNode
                            EdgeNIDT(iFirstLoc) = vToNode
                            EdgeWeight(iFirstLoc) = vEdgeDistance
                            EdgeEID(iFirstLoc) = vEdgeEID
                        End If
                        iFirstLoc += 1 'increment first location pointer for next iteration
                    End If
                Next ii
                '
                iCnt += 1
                ' The last node index is never searched, because once every other node has been
                ' pulled forward its edges can only be left at the end.
                If iCnt >= NodeCnt - 1 Then Exit Do
                System.Windows.Forms.Application.DoEvents()
                ' On cancel the edges are left partly sorted and the lookup tables are not
                ' rebuilt.
                If G_CANCEL_ALL_PROCESSING Then Return
            Loop

            '
            ReDim LUTEdgesF(NodeCnt - 1)
            ReDim LUTEdgesT(NodeCnt - 1)
            iCnt = 0 'reinitialize
            For ii = 0 To EdgeCnt - 1 'for every row
                Do While EdgeNIDF(ii) <> iCnt 'while node changes in sort order
                    ' Each change of from-node closes the previous node's range at ii-1 and opens
                    ' the next node's range at ii; a node without edges gets the empty range ii
                    ' to ii-1.
                    LUTEdgesT(iCnt) = ii - 1 'set previous ToPtr value
                    iCnt = iCnt + 1 'increment one node
                    LUTEdgesF(iCnt) = ii 'set new current FromPtr value
                Loop
            Next ii
            LUTEdgesT(iCnt) = EdgeCnt - 1 'set final ToPtr value
            For iCnt = iCnt + 1 To NodeCnt - 1 'nodes after the last row have no edges
                LUTEdgesF(iCnt) = EdgeCnt
                LUTEdgesT(iCnt) = EdgeCnt - 1
            Next iCnt

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
    End Sub

    Friend Function LoadNodesFromDelimitedFile(ByVal sFullPath As String) As Integer
        '
        'Initialize variables
        Dim inStr As String = ""
        Dim XVal, YVal, WVal As Double
        Dim NodeID As Integer

        Dim sFields() As String
        Dim lRecordCnt As Integer = 0

        Try
            Dim fsFileSys As New System.IO.FileStream(sFullPath, IO.FileMode.Open)
            Dim srReader As New System.IO.StreamReader(fsFileSys)
            ' The first line is treated as a header and skipped, but it is still used to check
            ' that the file contains the delimiter.
            inStr = srReader.ReadLine 'discard
            '
            'Ensure valid delimiter supplied and first record does not contain invalid values
            If inStr.IndexOf(G_DELIMITER) = -1 Then
                MsgLog.AddMessage("The input node data file does not appear to be formatted correctly (delimiting character not found).", SEMessageType.mtError)
                ' The function returns Integer, so False comes back as 0 records.
                Return False
            End If
            '
            'Read each record from input file
            Do While Not srReader.EndOfStream
                inStr = srReader.ReadLine
                If inStr <> "" Then
                    sFields = Split(inStr, G_DELIMITER)
                    NodeID = CType(sFields(0), Integer)
                    XVal = CType(sFields(1), Double)
                    YVal = CType(sFields(2), Double)
                    ' The weight column is optional; records with only three fields use whatever
                    ' value WVal already holds.
                    If sFields.GetUpperBound(0) > 2 Then WVal = CType(sFields(3), Double)

                    'Add record to memory object
                    Me.AddNode(NodeID, XVal, YVal, WVal)
                    ' This counts every non-empty record handed to AddNode, including ones it
                    ' rejects as duplicates.
                    lRecordCnt += 1
                End If
            Loop
            srReader.Close()
            srReader = Nothing
            fsFileSys.Close()
            fsFileSys = Nothing
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        '
        'Return the number of records successfully inserted
        Return lRecordCnt
    End Function

    Friend Function LoadEdgesFromDelimitedFile(ByVal sFullPath As String, Optional ByVal bDistanceWeights As Boolean = False) As Integer
        '
        'Initialize variables
        Dim inStr As String = ""
        Dim direction As String = ""
        Dim fromID, toID As Integer
        Dim bDirection As Boolean
        Dim WVal As Double
        Dim EdgeID As Integer

        Dim sFields() As String
        Dim lRecordCnt As Integer = 0

        Try
            Dim fsFileSys As New System.IO.FileStream(sFullPath, IO.FileMode.Open)
            Dim srReader As New System.IO.StreamReader(fsFileSys)
            inStr = srReader.ReadLine 'discard
            '
            'Ensure valid delimiter supplied and first record does not contain invalid values
            If inStr.IndexOf(G_DELIMITER) = -1 Then
                MsgLog.AddMessage("The input edge data file does not appear to be formatted correctly (delimiting character not found).", SEMessageType.mtError)
                Return False
            End If
            '
            'Read each record from input file
            If bDistanceWeights = True Then
                'Distance based computation
                Do While Not srReader.EndOfStream
                    inStr = srReader.ReadLine
                    If inStr <> "" Then
                        sFields = Split(inStr, G_DELIMITER)
                        'Compare to ensure records have the minimum number of fields (4)
                        If sFields.GetUpperBound(0) < 3 Then
                            MsgLog.AddMessage("One or more of the edge records contains an insufficient number of fields to load the edges. Please revise edge table.", SEMessageType.mtError)
                            Return False
                        End If
                        EdgeID = CType(sFields(0), Integer)
                        fromID = CType(sFields(1), Integer)
                        toID = CType(sFields(2), Integer)
                        direction = sFields(3).ToUpper
                        ' Any direction value beginning with T in any case, such as "true" or "T",
                        ' makes the edge two-way. Anything else makes it one-way.
                        If direction.StartsWith("T") Then bDirection = True Else bDirection = False
                        'Weight values are computed as Euclidean distance between the nodes
                        WVal = -1

                        'Add record to memory object
                        Me.AddEdge(EdgeID, fromID, toID, WVal, bDirection, True)
                        ' AddEdge results are not checked, so rejected edges are still counted.
                        lRecordCnt += 1
                    End If
                Loop
            Else
                'Iterate through the contents, supplying Weight Values
                Do While Not srReader.EndOfStream
                    inStr = srReader.ReadLine
                    If inStr <> "" Then
                        sFields = Split(inStr, G_DELIMITER)
                        'Compare to ensure records have the minimum number of fields (5)
                        If sFields.GetUpperBound(0) < 4 Then
                            MsgLog.AddMessage("One or more of the edge records contains an insufficient number of fields to load the edges. Please revise edge table.", SEMessageType.mtError)
                            Return False
                        End If
                        EdgeID = CType(sFields(0), Integer)
                        fromID = CType(sFields(1), Integer)
                        toID = CType(sFields(2), Integer)
                        WVal = CType(sFields(3), Double)
                        direction = sFields(4).ToUpper
                        If direction.StartsWith("T") Then bDirection = True Else bDirection = False

                        'Add record to memory object
                        Me.AddEdge(EdgeID, fromID, toID, WVal, bDirection)
                        lRecordCnt += 1
                    End If
                Loop
            End If
            srReader.Close()
            srReader = Nothing
            fsFileSys.Close()
            fsFileSys = Nothing
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        '
        'Return the number of records successfully inserted
        Return lRecordCnt
    End Function

    ''' <summary>Reads back a graph written as XML by GTGraphGenerate or GTGraphGenerateFDCore.</summary>
    Friend Shared Function LoadFromXmlFile(ByVal sFullPath As String) As GTGraphData
        Using fs As New System.IO.FileStream(sFullPath, IO.FileMode.Open, IO.FileAccess.Read)
            Return CType(New System.Xml.Serialization.XmlSerializer(GetType(GTGraphData)).Deserialize(fs), GTGraphData)
        End Using
    End Function

    Friend Function GetInternalEdgeID(ByVal ExtEID As Integer) As Integer
        '
        'Linear search for external UID to display ID
        Dim ii As Integer
        ' A two-way edge has two rows with the same external ID, and this returns whichever is
        ' first in the current row order. Returns -1 if the ID is absent.
        For ii = 0 To Me.EdgeCnt - 1
            If ExtEID = Me.EdgeEID(ii) Then
                Return ii
            End If
        Next ii
        Return -1
    End Function
    Friend Function GetInternalNodeID(ByVal ExtNID As Integer) As Integer
        '
        'Linear search for external UID to display ID
        Dim ii As Integer
        ' Returns the position in the node arrays, or -1 if no node has that ID.
        For ii = 0 To Me.NodeCnt - 1
            If ExtNID = Me.NodeEID(ii) Then
                Return ii
            End If
        Next ii
        Return -1
    End Function

    Friend Function BuildCoordinateUIDLookupInterface() As UTCoordinateUIDLookup
        '
        'Create an instance of the quadtree object for fast insertion and querying of matching coordinates to graph node objects
        Dim oQuadLookup As New UTCoordinateUIDLookup(Me.NodeCnt, Me.ExtentMinX, Me.ExtentMaxX)
        Try
            Dim ii As Integer
            For ii = 0 To Me.NodeCnt - 1
                ' The value stored with each point is the internal node index, not the external
                ' node ID, so lookups return positions in the node arrays.
                oQuadLookup.AddPoint(Me.NodeX(ii), Me.NodeY(ii), ii)
            Next ii

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        '
        'Return lookup object
        Return oQuadLookup
    End Function
End Class
End Namespace
