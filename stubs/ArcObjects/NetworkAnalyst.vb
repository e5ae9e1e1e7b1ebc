' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.NetworkAnalyst): a small route and service-area solver.
' A network dataset is the polyline feature class of its name in a feature dataset (a subfolder of a
' ".gdb" folder). Its line ends are the junctions and every line an edge travelled both ways, at the
' cost of the numeric field named as the impedance attribute, else of its length; restrictions
' (Oneway) and hierarchies are not applied. Solving runs Dijkstra's algorithm from the located stops
' or facilities. Members not yet given their behaviour throw NotImplementedException (see README).

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports NG = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.NetworkAnalyst

    Public Enum esriNAOutputLineType
        esriNAOutputLineNone = 0
        esriNAOutputLineStraight = 1
        esriNAOutputLineTrueShape = 2
        esriNAOutputLineTrueShapeWithMeasure = 3
    End Enum

    Public Enum esriNAOutputPolygonType
        esriNAOutputPolygonNone = 0
        esriNAOutputPolygonSimplified = 1
        esriNAOutputPolygonDetailed = 2
    End Enum

    Public Enum esriNATravelDirection
        esriNATravelDirectionFromFacility = 0
        esriNATravelDirectionToFacility = 1
    End Enum

    Public Interface INASolverSettings
        Property RestrictionAttributeNames() As IStringArray
        Property MaxValueForHierarchy(Index As Integer) As Integer
        Property NumTransitionToHierarchy(Index As Integer) As Integer
        Property ImpedanceAttributeName() As String
        Property RestrictUTurns() As esriNetworkForwardStarBacktrack
        Property UseHierarchy() As Boolean
        Property HierarchyAttributeName() As String
        Property HierarchyLevelCount() As Integer
        Property AccumulateAttributeNames() As IStringArray
    End Interface

    Public Interface INAContext
        ReadOnly Property NAClasses() As INamedSet
        ReadOnly Property Locator() As INALocator
        ReadOnly Property Solver() As INASolver
    End Interface

    Public Interface INAContextEdit
        Sub Bind(Network As INetworkDataset, messages As IGPMessages)
    End Interface

    Public Interface INALocator
    End Interface

    Public Interface INALocator2
        Inherits INALocator
        Sub QueryLocationByPoint(point As IPoint, ByRef location As INALocation, ByRef outPoint As IPoint, ByRef distanceFromPoint As Double)
        Property SnapTolerance() As Double
        Property MaxSnapTolerance() As Double
    End Interface

    Public Interface INALocation
    End Interface

    Public Interface INASolver
        Function CreateContext(DENetworkDataset As IDENetworkDataset, contextName As String) As INAContext
        Sub UpdateContext(NAContext As INAContext, DENetworkDataset As IDENetworkDataset, messages As IGPMessages)
        Function Solve(NAContext As INAContext, messages As IGPMessages, trackCancel As Object) As Boolean
    End Interface

    Public Interface INAServiceAreaSolver
        Property DefaultBreaks() As IDoubleArray
        Property OutputLines() As esriNAOutputLineType
        Property OutputPolygons() As esriNAOutputPolygonType
        Property OverlapLines() As Boolean
        Property SplitLinesAtBreaks() As Boolean
        Property TravelDirection() As esriNATravelDirection
    End Interface

    Public Interface INARouteSolver
        Property OutputLines() As esriNAOutputLineType
        Property CreateTraversalResult() As Boolean
        Property UseTimeWindows() As Boolean
        Property FindBestSequence() As Boolean
        Property PreserveFirstStop() As Boolean
        Property PreserveLastStop() As Boolean
    End Interface

    Public Interface INAClassLoader
        Property Locator() As INALocator
    End Interface

    Public Interface INALocationObject
        Property NALocation() As INALocation
    End Interface

    Public Interface INAClass
        Sub DeleteAllRows()
    End Interface

    ' ------------------------------------------------------------------------------------------
    ' The network: datasets, the graph of line ends, locations on it.
    ' ------------------------------------------------------------------------------------------

    ''' <summary>The network datasets of a feature dataset: its polyline classes, by name.</summary>
    Friend Class NetworkDatasetContainer
        Implements IFeatureDatasetExtension, IDatasetContainer2
        Private ReadOnly WS As Workspace
        Private ReadOnly Folder As String
        Friend Sub New(ws As Workspace, folder As String)
            Me.WS = ws
            Me.Folder = folder
        End Sub
        Public ReadOnly Property DatasetByName(datasetType As esriDatasetType, Name As String) As IDataset Implements IDatasetContainer2.DatasetByName
            Get
                Dim shp = System.IO.Path.Combine(Folder, Name & ".shp")
                If datasetType <> esriDatasetType.esriDTNetworkDataset OrElse Not System.IO.File.Exists(shp) Then Return Nothing
                Dim fc = DirectCast(HeldTable.Open(shp, WS), IFeatureClass)
                If fc.ShapeType <> esriGeometryType.esriGeometryPolyline Then Return Nothing
                Return New NetworkDataset With {.Lines = fc, .DSName = Name, .WS = WS}
            End Get
        End Property
    End Class

    ''' <summary>A network dataset; it is its own data element.</summary>
    Friend Class NetworkDataset
        Implements INetworkDataset, IDENetworkDataset, IDataset, IDatasetComponent
        Friend Lines As IFeatureClass
        Friend DSName As String
        Friend WS As Workspace
        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return DSName
            End Get
        End Property
        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return WS
            End Get
        End Property
        Public Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset Implements IDataset.Copy
            Throw NotYet()
        End Function
        Public ReadOnly Property DataElement() As Object Implements IDatasetComponent.DataElement
            Get
                Return Me
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The network as a graph: an edge per line part, a node per distinct line end. Lengths and
    ''' positions along an edge are map units from its first vertex.
    ''' </summary>
    Friend Class NetworkGraph
        Friend ReadOnly Lines As New List(Of NG.LineString)
        Friend ReadOnly Rows As New List(Of IFeature)
        Friend ReadOnly Share As New List(Of Double)
        Friend ReadOnly FromNode As New List(Of Integer)
        Friend ReadOnly ToNode As New List(Of Integer)
        Friend ReadOnly NodeEdges As New List(Of List(Of Integer))
        Friend ReadOnly SR As ISpatialReference
        Private ReadOnly Nodes As New Dictionary(Of NG.Coordinate, Integer)
        Private ReadOnly Source As IFeatureClass

        Friend Sub New(lineClass As IFeatureClass)
            Source = lineClass
            SR = DirectCast(lineClass, IGeoDataset).SpatialReference
            Dim cur = lineClass.Search(Nothing, False)
            Dim f = cur.NextFeature()
            Do Until f Is Nothing
                Dim g = NtsBridge.ToNts(f.Shape)
                For i As Integer = 0 To g.NumGeometries - 1
                    Dim ls = TryCast(g.GetGeometryN(i), NG.LineString)
                    If ls Is Nothing OrElse ls.IsEmpty Then Continue For
                    Lines.Add(ls)
                    Rows.Add(f)
                    Share.Add(If(g.Length > 0, ls.Length / g.Length, 1.0))
                    FromNode.Add(NodeOf(ls.StartPoint.Coordinate))
                    ToNode.Add(NodeOf(ls.EndPoint.Coordinate))
                    NodeEdges(FromNode.Last()).Add(Lines.Count - 1)
                    If ToNode.Last() <> FromNode.Last() Then NodeEdges(ToNode.Last()).Add(Lines.Count - 1)
                Next
                f = cur.NextFeature()
            Loop
        End Sub

        Private Function NodeOf(c As NG.Coordinate) As Integer
            Dim k As New NG.Coordinate(c.X, c.Y)
            Dim n As Integer
            If Not Nodes.TryGetValue(k, n) Then
                n = Nodes.Count
                Nodes(k) = n
                NodeEdges.Add(New List(Of Integer))
            End If
            Return n
        End Function

        Friend Function Length(e As Integer) As Double
            Return Lines(e).Length
        End Function

        ''' <summary>Each edge's cost: its share of the impedance field's value, else its length.</summary>
        Friend Function Costs(impedance As String) As Double()
            Dim i = Source.FindField(impedance)
            If i >= 0 Then
                Select Case Source.Fields.Field(i).Type
                    Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble
                    Case Else : i = -1
                End Select
            End If
            Dim c(Lines.Count - 1) As Double
            For e As Integer = 0 To Lines.Count - 1
                Dim v As Object = If(i >= 0, Rows(e).Value(i), Nothing)
                c(e) = If(v Is Nothing OrElse IsDBNull(v), Length(e), CDbl(v) * Share(e))
            Next
            Return c
        End Function

        ''' <summary>
        ''' Dijkstra from a location: the least cost of every node (infinity where unreached) and the
        ''' edge each was reached by (-1 for the two ends of the location's own edge).
        ''' </summary>
        Friend Function Reach(loc As NALocation, costs As Double(), ByRef via As Integer()) As Double()
            Dim dist(NodeEdges.Count - 1) As Double
            ReDim via(NodeEdges.Count - 1)
            For n As Integer = 0 To dist.Length - 1
                dist(n) = Double.PositiveInfinity
                via(n) = -1
            Next
            Dim queue As New SortedSet(Of Tuple(Of Double, Integer))
            Dim e0 = loc.Edge
            Dim starts = {Tuple.Create(FromNode(e0), CostAlong(e0, costs, 0, loc.Along)), Tuple.Create(ToNode(e0), CostAlong(e0, costs, loc.Along, Length(e0)))}
            For Each s In starts
                If s.Item2 < dist(s.Item1) Then
                    queue.Remove(Tuple.Create(dist(s.Item1), s.Item1))
                    dist(s.Item1) = s.Item2
                    queue.Add(Tuple.Create(s.Item2, s.Item1))
                End If
            Next
            Do While queue.Count > 0
                Dim top = queue.Min
                queue.Remove(top)
                For Each e In NodeEdges(top.Item2)
                    Dim other = If(FromNode(e) = top.Item2, ToNode(e), FromNode(e))
                    Dim d = top.Item1 + costs(e)
                    If d < dist(other) Then
                        queue.Remove(Tuple.Create(dist(other), other))
                        dist(other) = d
                        via(other) = e
                        queue.Add(Tuple.Create(d, other))
                    End If
                Next
            Loop
            Return dist
        End Function

        ''' <summary>The cost of the stretch of an edge between two positions along it.</summary>
        Friend Function CostAlong(e As Integer, costs As Double(), a As Double, b As Double) As Double
            If Length(e) <= 0 Then Return 0
            Return costs(e) * System.Math.Abs(b - a) / Length(e)
        End Function

        ''' <summary>The vertices of an edge between two positions, in the order asked.</summary>
        Friend Function Stretch(e As Integer, a As Double, b As Double) As NG.Coordinate()
            Return New NetTopologySuite.LinearReferencing.LengthIndexedLine(Lines(e)).ExtractLine(a, b).Coordinates
        End Function

        ''' <summary>The least cost route between two locations (its cost and vertices), or Nothing.</summary>
        Friend Function Route(a As NALocation, b As NALocation, costs As Double(), ByRef cost As Double) As List(Of NG.Coordinate)
            Dim via As Integer() = Nothing
            Dim dist = Reach(a, costs, via)
            Dim eb = b.Edge
            Dim best = Double.PositiveInfinity, endNode = -1
            For Each n In {FromNode(eb), ToNode(eb)}
                Dim d = dist(n) + CostAlong(eb, costs, If(n = FromNode(eb), 0, Length(eb)), b.Along)
                If d < best Then best = d : endNode = n
            Next
            Dim coords As New List(Of NG.Coordinate)
            If a.Edge = eb AndAlso CostAlong(eb, costs, a.Along, b.Along) <= best Then
                cost = CostAlong(eb, costs, a.Along, b.Along)
                coords.AddRange(Stretch(eb, a.Along, b.Along))
                Return coords
            End If
            If Double.IsInfinity(best) Then Return Nothing
            cost = best
            ' The edges walked, back from the end node to one end of the start location's edge.
            Dim walked As New List(Of Integer)
            Dim n0 = endNode
            Do While via(n0) >= 0
                walked.Insert(0, via(n0))
                n0 = If(FromNode(via(n0)) = n0, ToNode(via(n0)), FromNode(via(n0)))
            Loop
            Append(coords, Stretch(a.Edge, a.Along, If(n0 = FromNode(a.Edge), 0, Length(a.Edge))))
            For Each e In walked
                Append(coords, If(FromNode(e) = n0, Stretch(e, 0, Length(e)), Stretch(e, Length(e), 0)))
                n0 = If(FromNode(e) = n0, ToNode(e), FromNode(e))
            Next
            Append(coords, Stretch(eb, If(endNode = FromNode(eb), 0, Length(eb)), b.Along))
            Return coords
        End Function

        Friend Shared Sub Append(coords As List(Of NG.Coordinate), more As IEnumerable(Of NG.Coordinate))
            For Each c In more
                If coords.Count = 0 OrElse Not coords.Last().Equals2D(c) Then coords.Add(c)
            Next
        End Sub

        ''' <summary>A polyline through the vertices given.</summary>
        Friend Function Polyline(coords As IList(Of NG.Coordinate)) As IGeometry
            If coords.Count = 1 Then coords = {coords(0), coords(0)}
            Return NtsBridge.FromNts(NtsBridge.Factory.CreateLineString(coords.ToArray()), 1, SR)
        End Function
    End Class

    ' ------------------------------------------------------------------------------------------
    ' The analysis classes of a context: stops, facilities, routes, service area lines.
    ' ------------------------------------------------------------------------------------------

    ''' <summary>An analysis class held in memory: object ID, shape, then its own fields.</summary>
    Friend Class NAClassTable
        Implements INAClass, IFeatureClass, ITable
        Friend ReadOnly TableFields As New FieldsClass
        Friend ReadOnly Rows As New List(Of NARow)
        Private ReadOnly Kind As esriGeometryType
        Private NextOID As Integer = 1

        ''' <summary>Fields named Name hold text, Sequence and names ending in ID integers, the others doubles.</summary>
        Friend Sub New(kind As esriGeometryType, fields As String())
            Me.Kind = kind
            TableFields.Items.Add(New FieldClass With {.FName = "ObjectID", .FType = esriFieldType.esriFieldTypeOID})
            TableFields.Items.Add(New FieldClass With {.FName = "Shape", .FType = esriFieldType.esriFieldTypeGeometry})
            For Each f In fields
                Dim t = If(f = "Name", esriFieldType.esriFieldTypeString, If(f.EndsWith("ID") OrElse f = "Sequence", esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble))
                TableFields.Items.Add(New FieldClass With {.FName = f, .FType = t})
            Next
        End Sub

        ''' <summary>A new row with the values given after the shape, in field order.</summary>
        Friend Function AddRow(shape As IGeometry, ParamArray values As Object()) As NARow
            Dim r = DirectCast(CreateFeature(), NARow)
            r.Shape = shape
            For i As Integer = 0 To values.Length - 1
                r.Values(i + 2) = values(i)
            Next
            Return r
        End Function

        Public Sub DeleteAllRows() Implements INAClass.DeleteAllRows
            Rows.Clear()
        End Sub
        Public Function FindField(Name As String) As Integer Implements IClass.FindField
            Return TableFields.FindField(Name)
        End Function
        Public ReadOnly Property Fields() As IFields Implements IClass.Fields
            Get
                Return TableFields
            End Get
        End Property
        Public Sub DeleteField(Field As IField) Implements IClass.DeleteField
            Throw NotYet()
        End Sub
        Public ReadOnly Property OIDFieldName() As String Implements IClass.OIDFieldName
            Get
                Return "ObjectID"
            End Get
        End Property
        Public Sub AddField(Field As IField) Implements IClass.AddField
            Throw NotYet()
        End Sub
        Public ReadOnly Property HasOID() As Boolean Implements IClass.HasOID
            Get
                Return True
            End Get
        End Property
        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Dim r As New NARow With {.Owner = Me, .OID = NextOID, .Values = New Object(TableFields.FieldCount - 1) {}}
            NextOID += 1
            Rows.Add(r)
            Return r
        End Function
        Public ReadOnly Property ShapeType() As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return Kind
            End Get
        End Property
        Public ReadOnly Property ShapeFieldName() As String Implements IFeatureClass.ShapeFieldName
            Get
                Return "Shape"
            End Get
        End Property
        Public Function FeatureCount(QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return Rows.Count
        End Function
        Public Function RowCount(QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Rows.Count
        End Function
        Public Function SearchFeatures(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New NACursor With {.Items = Rows.ToList()}
        End Function
        Public Function SearchRows(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor Implements ITable.Search
            Return New NACursor With {.Items = Rows.ToList()}
        End Function
        Public Function InsertFeatures(useBuffering As Boolean) As IFeatureCursor Implements IFeatureClass.Insert
            Throw NotYet()
        End Function
        Public Function InsertRows(useBuffering As Boolean) As ICursor Implements ITable.Insert
            Throw NotYet()
        End Function
        Public Function CreateFeatureBuffer() As IFeatureBuffer Implements IFeatureClass.CreateFeatureBuffer
            Throw NotYet()
        End Function
        Public Function CreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
            Throw NotYet()
        End Function
        Public Function UpdateFeatures(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Update
            Throw NotYet()
        End Function
        Public Function UpdateRows(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor Implements ITable.Update
            Throw NotYet()
        End Function
        Public Sub DeleteSearchedRows(QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            Throw NotYet()
        End Sub
    End Class

    ''' <summary>A row of an analysis class; it belongs to its class from CreateFeature on.</summary>
    Friend Class NARow
        Implements IFeature, IRowSubtypes, INALocationObject
        Friend Owner As NAClassTable
        Friend OID As Integer
        Friend Values As Object()
        Private Geom As IGeometry
        Public Property NALocation() As INALocation Implements INALocationObject.NALocation

        Public Property Value(Index As Integer) As Object Implements IRowBuffer.Value
            Get
                Select Case Owner.TableFields.Items(Index).Type
                    Case esriFieldType.esriFieldTypeOID : Return OID
                    Case esriFieldType.esriFieldTypeGeometry : Return Geom
                    Case Else : Return If(Values(Index), DBNull.Value)
                End Select
            End Get
            Set(newValue As Object)
                Select Case Owner.TableFields.Items(Index).Type
                    Case esriFieldType.esriFieldTypeOID
                    Case esriFieldType.esriFieldTypeGeometry : Shape = DirectCast(newValue, IGeometry)
                    Case Else : Values(Index) = newValue
                End Select
            End Set
        End Property
        Public ReadOnly Property Fields() As IFields Implements IRowBuffer.Fields
            Get
                Return Owner.TableFields
            End Get
        End Property
        Public Property Shape() As IGeometry Implements IFeature.Shape
            Get
                Return Geom
            End Get
            Set(newValue As IGeometry)
                Geom = If(newValue Is Nothing, Nothing, DirectCast(DirectCast(newValue, GeometryBase).Copy(), IGeometry))
            End Set
        End Property
        Public ReadOnly Property ShapeCopy() As IGeometry Implements IFeature.ShapeCopy
            Get
                Return If(Geom Is Nothing, Nothing, DirectCast(DirectCast(Geom, GeometryBase).Copy(), IGeometry))
            End Get
        End Property
        Public ReadOnly Property Extent() As IEnvelope Implements IFeature.Extent
            Get
                Return If(Geom Is Nothing, New EnvelopeClass, Geom.Envelope)
            End Get
        End Property
        Public Sub Store() Implements IRow.Store
        End Sub
        Public Sub Delete() Implements IRow.Delete
            Owner.Rows.Remove(Me)
        End Sub
        Public ReadOnly Property Table() As ITable Implements IRow.Table
            Get
                Return Owner
            End Get
        End Property
        Public Sub InitDefaultValues() Implements IRowSubtypes.InitDefaultValues
            Values = New Object(Values.Length - 1) {}
        End Sub
    End Class

    ''' <summary>A search cursor over the rows of an analysis class.</summary>
    Friend Class NACursor
        Implements ICursor, IFeatureCursor
        Friend Items As List(Of NARow)
        Private Position As Integer
        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return NextFeature()
        End Function
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            If Position >= Items.Count Then Return Nothing
            Position += 1
            Return Items(Position - 1)
        End Function
        Public Sub Flush() Implements ICursor.Flush, IFeatureCursor.Flush
        End Sub
        Public Sub UpdateRow(Row As IRow) Implements ICursor.UpdateRow
            Throw NotYet()
        End Sub
        Public Sub UpdateFeature(feature As IFeature) Implements IFeatureCursor.UpdateFeature
            Throw NotYet()
        End Sub
        Public Function InsertRow(buffer As IRowBuffer) As Object Implements ICursor.InsertRow
            Throw NotYet()
        End Function
        Public Function InsertFeature(buffer As IFeatureBuffer) As Object Implements IFeatureCursor.InsertFeature
            Throw NotYet()
        End Function
    End Class

    ''' <summary>The analysis classes of a context, by name (case ignored); Nothing for another name.</summary>
    Friend Class NAClassSet
        Implements INamedSet
        Friend ReadOnly Items As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property ItemByName(Name As String) As Object Implements INamedSet.ItemByName
            Get
                Dim o As Object = Nothing
                Items.TryGetValue(Name, o)
                Return o
            End Get
        End Property
    End Class

    ' ------------------------------------------------------------------------------------------
    ' Contexts, the locator, the solvers.
    ' ------------------------------------------------------------------------------------------

    ''' <summary>An analysis over one network: its classes, its locator and the solver that made it.</summary>
    Friend Class NAContext
        Implements INAContext, INAContextEdit
        Friend Network As NetworkDataset
        Friend SolverObj As INASolver
        Friend ReadOnly Classes As New NAClassSet
        Private GraphObj As NetworkGraph
        Private LocatorObj As NALocator

        Friend Function Graph() As NetworkGraph
            If GraphObj Is Nothing Then GraphObj = New NetworkGraph(Network.Lines)
            Return GraphObj
        End Function
        Public ReadOnly Property NAClasses() As INamedSet Implements INAContext.NAClasses
            Get
                Return Classes
            End Get
        End Property
        Public ReadOnly Property Locator() As INALocator Implements INAContext.Locator
            Get
                If LocatorObj Is Nothing Then LocatorObj = New NALocator With {.Context = Me}
                Return LocatorObj
            End Get
        End Property
        Public ReadOnly Property Solver() As INASolver Implements INAContext.Solver
            Get
                Return SolverObj
            End Get
        End Property
        Public Sub Bind(Network As INetworkDataset, messages As IGPMessages) Implements INAContextEdit.Bind
            Me.Network = DirectCast(Network, NetworkDataset)
            GraphObj = Nothing
        End Sub

        ''' <summary>Where a stop or facility lies: its own location, else where its shape is located.</summary>
        Friend Function LocationOf(r As NARow) As NALocation
            Dim loc = TryCast(r.NALocation, NALocation)
            If loc IsNot Nothing AndAlso loc.Edge >= 0 Then Return loc
            If r.Shape Is Nothing OrElse r.Shape.IsEmpty Then Return Nothing
            Dim found As INALocation = Nothing, pt As IPoint = Nothing, d As Double
            DirectCast(Locator, INALocator2).QueryLocationByPoint(DirectCast(r.Shape, IPoint), found, pt, d)
            Return If(pt Is Nothing, Nothing, DirectCast(found, NALocation))
        End Function
    End Class

    ''' <summary>Locates points on the nearest network line within the snap tolerance.</summary>
    Friend Class NALocator
        Implements INALocator2
        Friend Context As NAContext
        Public Property SnapTolerance() As Double = 5000 Implements INALocator2.SnapTolerance
        Public Property MaxSnapTolerance() As Double = 5000 Implements INALocator2.MaxSnapTolerance

        ''' <summary>
        ''' Fills the location (a new one where none is given), the nearest point on the network and
        ''' the distance to it; outPoint is Nothing when no line lies within the snap tolerance.
        ''' </summary>
        Public Sub QueryLocationByPoint(point As IPoint, ByRef location As INALocation, ByRef outPoint As IPoint, ByRef distanceFromPoint As Double) Implements INALocator2.QueryLocationByPoint
            Dim g = Context.Graph()
            Dim c As New NG.Coordinate(point.X, point.Y)
            Dim best = -1, bestAlong = 0.0, bestD = Double.PositiveInfinity
            Dim bestPt As NG.Coordinate = Nothing
            For e As Integer = 0 To g.Lines.Count - 1
                Dim lil As New NetTopologySuite.LinearReferencing.LengthIndexedLine(g.Lines(e))
                Dim along = lil.Project(c)
                Dim p = lil.ExtractPoint(along)
                If p.Distance(c) < bestD Then best = e : bestAlong = along : bestD = p.Distance(c) : bestPt = p
            Next
            distanceFromPoint = bestD
            If best < 0 OrElse bestD > System.Math.Min(SnapTolerance, MaxSnapTolerance) Then
                outPoint = Nothing
                Return
            End If
            Dim loc = TryCast(location, NALocation)
            If loc Is Nothing Then loc = New NALocation : location = loc
            loc.Edge = best
            loc.Along = bestAlong
            outPoint = GeometryBase.NewPoint(bestPt.X, bestPt.Y, g.SR)
        End Sub
    End Class

    Public Class NAClassLoader
        Implements INAClassLoader
        Public Property Locator() As INALocator Implements INAClassLoader.Locator
    End Class

    Public Class NAClassLoaderClass
        Inherits NAClassLoader
    End Class

    ''' <summary>A place on the network: an edge and the distance along it from its first vertex.</summary>
    Public Class NALocation
        Implements INALocation
        Friend Edge As Integer = -1
        Friend Along As Double
    End Class

    Public Class NALocationClass
        Inherits NALocation
    End Class

    ''' <summary>
    ''' Service areas: from each facility, the network lines (or their parts) reached within the
    ''' largest default break, each with the cost where it starts (FromCumul) and ends (ToCumul).
    ''' </summary>
    Public Class NAServiceAreaSolver
        Implements INASolver, INAServiceAreaSolver, INASolverSettings
        Public Function CreateContext(DENetworkDataset As IDENetworkDataset, contextName As String) As INAContext Implements INASolver.CreateContext
            Dim ctx As New NAContext With {.Network = DirectCast(DENetworkDataset, NetworkDataset), .SolverObj = Me}
            ctx.Classes.Items("Facilities") = New NAClassTable(esriGeometryType.esriGeometryPoint, {"Name"})
            Return ctx
        End Function
        Public Sub UpdateContext(NAContext As INAContext, DENetworkDataset As IDENetworkDataset, messages As IGPMessages) Implements INASolver.UpdateContext
        End Sub
        ''' <summary>Returns False: the solution is never partial.</summary>
        Public Function Solve(NAContext As INAContext, messages As IGPMessages, trackCancel As Object) As Boolean Implements INASolver.Solve
            Dim ctx = DirectCast(NAContext, NAContext)
            Dim g = ctx.Graph()
            Dim costs = g.Costs(ImpedanceAttributeName)
            Dim brk = DirectCast(DefaultBreaks, DoubleArray).Items.Max()
            Dim lines As New NAClassTable(esriGeometryType.esriGeometryPolyline, {"FacilityID", "FromCumul_" & ImpedanceAttributeName, "ToCumul_" & ImpedanceAttributeName})
            ctx.Classes.Items("SALines") = lines
            For Each f In DirectCast(ctx.Classes.Items("Facilities"), NAClassTable).Rows
                Dim loc = ctx.LocationOf(f)
                If loc Is Nothing Then Continue For
                Dim via As Integer() = Nothing
                Dim dist = g.Reach(loc, costs, via)
                For e As Integer = 0 To g.Lines.Count - 1
                    Dim L = g.Length(e)
                    If e = loc.Edge Then
                        Piece(g, lines, f.OID, e, costs, loc.Along, -1, 0, brk, L)
                        Piece(g, lines, f.OID, e, costs, loc.Along, 1, 0, brk, L)
                    ElseIf dist(g.FromNode(e)) <= dist(g.ToNode(e)) Then
                        Dim done = Piece(g, lines, f.OID, e, costs, 0, 1, dist(g.FromNode(e)), brk, L)
                        Piece(g, lines, f.OID, e, costs, L, -1, dist(g.ToNode(e)), brk, L - done)
                    Else
                        Dim done = Piece(g, lines, f.OID, e, costs, L, -1, dist(g.ToNode(e)), brk, L)
                        Piece(g, lines, f.OID, e, costs, 0, 1, dist(g.FromNode(e)), brk, L - done)
                    End If
                Next
            Next
            Return False
        End Function
        ''' <summary>
        ''' Adds the stretch of edge e from position start in direction dir (1 or -1) that costs at
        ''' most brk - startCost and is at most maxLength long; returns its length.
        ''' </summary>
        Private Function Piece(g As NetworkGraph, lines As NAClassTable, facility As Integer, e As Integer, costs As Double(), start As Double, dir As Integer, startCost As Double, brk As Double, maxLength As Double) As Double
            Dim L = g.Length(e)
            If L <= 0 OrElse startCost >= brk OrElse maxLength <= 0 Then Return 0
            Dim perLength = costs(e) / L
            Dim reach = System.Math.Min(maxLength, If(dir > 0, L - start, start))
            If perLength > 0 Then reach = System.Math.Min(reach, (brk - startCost) / perLength)
            If reach <= 0 Then Return 0
            lines.AddRow(g.Polyline(g.Stretch(e, start, start + dir * reach)), facility, startCost, startCost + reach * perLength)
            Return reach
        End Function
        Public Property DefaultBreaks() As IDoubleArray Implements INAServiceAreaSolver.DefaultBreaks
        Public Property OutputLines() As esriNAOutputLineType Implements INAServiceAreaSolver.OutputLines
        Public Property OutputPolygons() As esriNAOutputPolygonType Implements INAServiceAreaSolver.OutputPolygons
        Public Property OverlapLines() As Boolean Implements INAServiceAreaSolver.OverlapLines
        Public Property SplitLinesAtBreaks() As Boolean Implements INAServiceAreaSolver.SplitLinesAtBreaks
        Public Property TravelDirection() As esriNATravelDirection Implements INAServiceAreaSolver.TravelDirection
        Public Property RestrictionAttributeNames() As IStringArray = New StrArray Implements INASolverSettings.RestrictionAttributeNames
        Public Property MaxValueForHierarchy(Index As Integer) As Integer Implements INASolverSettings.MaxValueForHierarchy
            Get
                Return 0
            End Get
            Set(newValue As Integer)
            End Set
        End Property
        Public Property NumTransitionToHierarchy(Index As Integer) As Integer Implements INASolverSettings.NumTransitionToHierarchy
            Get
                Return 0
            End Get
            Set(newValue As Integer)
            End Set
        End Property
        Public Property ImpedanceAttributeName() As String = "" Implements INASolverSettings.ImpedanceAttributeName
        Public Property RestrictUTurns() As esriNetworkForwardStarBacktrack Implements INASolverSettings.RestrictUTurns
        Public Property UseHierarchy() As Boolean Implements INASolverSettings.UseHierarchy
        Public Property HierarchyAttributeName() As String Implements INASolverSettings.HierarchyAttributeName
        Public Property HierarchyLevelCount() As Integer Implements INASolverSettings.HierarchyLevelCount
        Public Property AccumulateAttributeNames() As IStringArray = New StrArray Implements INASolverSettings.AccumulateAttributeNames
    End Class

    Public Class NAServiceAreaSolverClass
        Inherits NAServiceAreaSolver
    End Class

    ''' <summary>
    ''' Routes: the least cost route through the stops in Sequence order, with its total cost
    ''' (Total_[impedance]) and its first and last stops' IDs. An unreachable stop throws "No
    ''' solution found".
    ''' </summary>
    Public Class NARouteSolver
        Implements INASolver, INARouteSolver, INASolverSettings
        Public Function CreateContext(DENetworkDataset As IDENetworkDataset, contextName As String) As INAContext Implements INASolver.CreateContext
            Dim ctx As New NAContext With {.Network = DirectCast(DENetworkDataset, NetworkDataset), .SolverObj = Me}
            ctx.Classes.Items("Stops") = New NAClassTable(esriGeometryType.esriGeometryPoint, {"Name", "Sequence"})
            Return ctx
        End Function
        Public Sub UpdateContext(NAContext As INAContext, DENetworkDataset As IDENetworkDataset, messages As IGPMessages) Implements INASolver.UpdateContext
        End Sub
        ''' <summary>Returns False: the solution is never partial.</summary>
        Public Function Solve(NAContext As INAContext, messages As IGPMessages, trackCancel As Object) As Boolean Implements INASolver.Solve
            Dim ctx = DirectCast(NAContext, NAContext)
            Dim g = ctx.Graph()
            Dim costs = g.Costs(ImpedanceAttributeName)
            Dim stopsClass = DirectCast(ctx.Classes.Items("Stops"), NAClassTable)
            Dim iSeq = stopsClass.FindField("Sequence"), iName = stopsClass.FindField("Name")
            Dim stops = stopsClass.Rows.OrderBy(Function(r) If(IsDBNull(r.Value(iSeq)), 0, CInt(r.Value(iSeq)))).ToList()
            Dim routes As New NAClassTable(esriGeometryType.esriGeometryPolyline, {"Name", "FirstStopID", "LastStopID", "Total_" & ImpedanceAttributeName})
            ctx.Classes.Items("Routes") = routes
            If stops.Count < 2 Then Throw New InvalidOperationException("No solution found. A route needs two stops at least.")
            Dim coords As New List(Of NG.Coordinate)
            Dim total = 0.0
            For k As Integer = 0 To stops.Count - 2
                Dim a = ctx.LocationOf(stops(k)), b = ctx.LocationOf(stops(k + 1))
                Dim cost As Double
                Dim leg = If(a Is Nothing OrElse b Is Nothing, Nothing, g.Route(a, b, costs, cost))
                If leg Is Nothing Then Throw New InvalidOperationException("No solution found. Stop " & stops(k + 1).OID & " cannot be reached.")
                total += cost
                NetworkGraph.Append(coords, leg)
            Next
            routes.AddRow(g.Polyline(coords), stops(0).Value(iName).ToString() & " - " & stops.Last().Value(iName).ToString(), stops(0).OID, stops.Last().OID, total)
            Return False
        End Function
        Public Property OutputLines() As esriNAOutputLineType Implements INARouteSolver.OutputLines
        Public Property CreateTraversalResult() As Boolean Implements INARouteSolver.CreateTraversalResult
        Public Property UseTimeWindows() As Boolean Implements INARouteSolver.UseTimeWindows
        Public Property FindBestSequence() As Boolean Implements INARouteSolver.FindBestSequence
        Public Property PreserveFirstStop() As Boolean Implements INARouteSolver.PreserveFirstStop
        Public Property PreserveLastStop() As Boolean Implements INARouteSolver.PreserveLastStop
        Public Property RestrictionAttributeNames() As IStringArray = New StrArray Implements INASolverSettings.RestrictionAttributeNames
        Public Property MaxValueForHierarchy(Index As Integer) As Integer Implements INASolverSettings.MaxValueForHierarchy
            Get
                Return 0
            End Get
            Set(newValue As Integer)
            End Set
        End Property
        Public Property NumTransitionToHierarchy(Index As Integer) As Integer Implements INASolverSettings.NumTransitionToHierarchy
            Get
                Return 0
            End Get
            Set(newValue As Integer)
            End Set
        End Property
        Public Property ImpedanceAttributeName() As String = "" Implements INASolverSettings.ImpedanceAttributeName
        Public Property RestrictUTurns() As esriNetworkForwardStarBacktrack Implements INASolverSettings.RestrictUTurns
        Public Property UseHierarchy() As Boolean Implements INASolverSettings.UseHierarchy
        Public Property HierarchyAttributeName() As String Implements INASolverSettings.HierarchyAttributeName
        Public Property HierarchyLevelCount() As Integer Implements INASolverSettings.HierarchyLevelCount
        Public Property AccumulateAttributeNames() As IStringArray = New StrArray Implements INASolverSettings.AccumulateAttributeNames
    End Class

    Public Class NARouteSolverClass
        Inherits NARouteSolver
    End Class
End Namespace
