' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Geometry): the types and members the program calls.
' Geometry is held in memory with value semantics; its operators hand on to NetTopologySuite and
' spatial references are read and written through ProjNET. Members not yet given their behaviour
' throw NotImplementedException (see README).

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
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports NG = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryAny = 7
        esriGeometryRing = 11
        esriGeometryLine = 13
        esriGeometryEllipticArc = 16
        esriGeometryBag = 17
    End Enum

    Public Enum esriGeometryDimension
        esriGeometry0Dimension = 1
        esriGeometry1Dimension = 2
        esriGeometry2Dimension = 4
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension = 0
    End Enum

    Public Enum esriSRGeoCSType
        esriSRGeoCS_WGS1984 = 4326
    End Enum

    Public Interface ISpatialReference
        ReadOnly Property FactoryCode() As Integer
        ReadOnly Property Name() As String
        Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double)
    End Interface

    Public Interface ISpatialReference2
        Inherits ISpatialReference
        Function IsXYPrecisionEqual(otherSR As ISpatialReference) As Boolean
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface IUnknownCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface ISpatialReferenceFactory
        Function CreateESRISpatialReferenceFromPRJFile(prjFile As String) As ISpatialReference
        Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem
        Function CreateProjectedCoordinateSystem(pcsType As Integer) As IProjectedCoordinateSystem
    End Interface

    Public Interface ISpatialReferenceFactory3
        Inherits ISpatialReferenceFactory
    End Interface

    Public Interface IGeometry
        ReadOnly Property Envelope() As IEnvelope
        ReadOnly Property IsEmpty() As Boolean
        Property SpatialReference() As ISpatialReference
        ReadOnly Property GeometryType() As esriGeometryType
        Sub Project(newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X() As Double
        Property Y() As Double
        Sub PutCoords(X As Double, Y As Double)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin() As Double
        Property XMax() As Double
        Property YMin() As Double
        Property YMax() As Double
        Property LowerLeft() As IPoint
        Property UpperRight() As IPoint
        Property Width() As Double
        Property Height() As Double
        Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double)
    End Interface

    Public Interface IPointCollection
        Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        ReadOnly Property PointCount() As Integer
        ReadOnly Property Point(i As Integer) As IPoint
        Sub AddPointCollection(newPoints As IPointCollection)
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length() As Double
        Property FromPoint() As IPoint
        Property ToPoint() As IPoint
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
        Sub SimplifyNetwork()
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
        Sub SimplifyPreserveFromTo()
        Sub Close()
        ReadOnly Property InteriorRingCount(exteriorRing As IRing) As Integer
        ReadOnly Property ExteriorRingCount() As Integer
        Sub QueryExteriorRings(ByRef exteriorRings As IRing)
        Sub QueryInteriorRings(exteriorRing As IRing, ByRef interiorRings As IRing)
    End Interface

    Public Interface IPolygon4
        Inherits IPolygon
        ReadOnly Property ExteriorRingBag() As IGeometryBag
        ReadOnly Property OutermostComponentBag() As IGeometryBag
        ReadOnly Property ConnectedComponentBag() As IGeometryBag
        ReadOnly Property InteriorRingBag(exteriorRing As IRing) As IGeometryBag
    End Interface

    Public Interface IPath
        Inherits ICurve
    End Interface

    Public Interface IRing
        Inherits IPath
    End Interface

    Public Interface ISegment
        Inherits ICurve
    End Interface

    Public Interface ILine
        Inherits ISegment
    End Interface

    Public Interface IEllipticArc
        Inherits ISegment
    End Interface

    Public Interface IConstructEllipticArc
        Sub ConstructEnvelope(boundingEnvelope As IEnvelope)
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface IGeometryBag
        Inherits IGeometry
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property Geometry(Index As Integer) As IGeometry
        ReadOnly Property GeometryCount() As Integer
        Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IEnumGeometry
        Function [Next]() As IGeometry
        ReadOnly Property Count() As Integer
    End Interface

    Public Interface ISegmentCollection
        ReadOnly Property Segment(Index As Integer) As ISegment
        ReadOnly Property SegmentCount() As Integer
        Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IArea
        ReadOnly Property Area() As Double
        ReadOnly Property Centroid() As IPoint
        ReadOnly Property LabelPoint() As IPoint
        Sub QueryCentroid(Centroid As IPoint)
        Sub QueryLabelPoint(LabelPoint As IPoint)
    End Interface

    Public Interface IRelationalOperator
        Function Contains(other As IGeometry) As Boolean
        Function Disjoint(other As IGeometry) As Boolean
    End Interface

    Public Interface ITopologicalOperator
        Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry
        Function Buffer(distance As Double) As IGeometry
        Function Union(other As IGeometry) As IGeometry
        ReadOnly Property IsKnownSimple() As Boolean
        Sub Simplify()
        Function Difference(other As IGeometry) As IGeometry
        ReadOnly Property Boundary() As IGeometry
        Function ConvexHull() As IGeometry
    End Interface

    Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
        Property IsKnownSimple() As Boolean
    End Interface

    Public Interface ITopologicalOperator3
        Inherits ITopologicalOperator2
    End Interface

    Public Interface ITopologicalOperator4
        Inherits ITopologicalOperator3
        Function Cut2(cutter As IPolyline) As IGeometryCollection
    End Interface

    Public Interface ITransform2D
        Sub Rotate(Origin As IPoint, rotationAngle As Double)
        Sub Move(dx As Double, dy As Double)
    End Interface

    Public Interface IProximityOperator
        Function ReturnDistance(other As IGeometry) As Double
        Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint
    End Interface

    ' ------------------------------------------------------------------------------------------
    ' The classes below hold their shapes in memory. Points are copied when stored and when
    ' returned; parts (rings, paths) returned by IGeometryCollection.Geometry are views on the
    ' part held, as in ArcObjects. Rings are stored as ArcObjects does: exterior rings clockwise,
    ' holes counter-clockwise, the closing vertex included in the point collection once closed.
    ' Every operator hands on to NetTopologySuite through NtsBridge (the one place that
    ' converts between the two models).
    ' ------------------------------------------------------------------------------------------

    ''' <summary>State and behaviour shared by the geometry classes (not an ArcObjects type).</summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public MustInherit Class GeometryBase
        Implements IGeometry, IClone

        Friend SR As ISpatialReference
        Friend KnownSimple As Boolean

        Friend MustOverride ReadOnly Property Kind As esriGeometryType
        Friend MustOverride ReadOnly Property Empty As Boolean
        ''' <summary>Every vertex held.</summary>
        Friend MustOverride Function Vertices() As IEnumerable(Of NG.Coordinate)
        ''' <summary>Replaces every vertex by what f makes of it (move, rotate, project).</summary>
        Friend MustOverride Sub MapVertices(f As Func(Of NG.Coordinate, NG.Coordinate))

        Friend Overridable Function Copy() As GeometryBase
            Return DirectCast(MemberwiseClone(), GeometryBase)
        End Function

        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Dim e As New EnvelopeClass
                For Each c In Vertices()
                    e.Include(c.X, c.Y)
                Next
                e.SR = SR
                Return e
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Return Empty
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return SR
            End Get
            Set(newValue As ISpatialReference)
                SR = newValue
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return Kind
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReferences.ProjectGeometry(Me, newReferenceSystem)
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Return Copy()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim g = TryCast(other, GeometryBase)
            If g Is Nothing OrElse g.Kind <> Kind Then Return False
            Dim a = Vertices().ToList(), b = g.Vertices().ToList()
            If a.Count <> b.Count Then Return False
            For i As Integer = 0 To a.Count - 1
                If a(i).X <> b(i).X OrElse a(i).Y <> b(i).Y Then Return False
            Next
            Return True
        End Function

        ' ---- operators, offered through the interfaces of the classes that have them ----

        Friend Function OpContains(other As IGeometry) As Boolean
            Return NtsBridge.ToNts(Me).Contains(NtsBridge.ToNts(other))
        End Function
        Friend Function OpDisjoint(other As IGeometry) As Boolean
            Return NtsBridge.ToNts(Me).Disjoint(NtsBridge.ToNts(other))
        End Function
        Friend Function OpIntersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry
            Dim d As Integer = If(resultDimension = esriGeometryDimension.esriGeometry0Dimension, 0, If(resultDimension = esriGeometryDimension.esriGeometry1Dimension, 1, 2))
            Dim a = NtsBridge.ToNtsValid(Me), b = NtsBridge.ToNtsValid(other)
            Dim da = NtsBridge.DimensionOf(Me), db = NtsBridge.DimensionOf(other)
            ' Lower-dimension results of two areas (or of lines and areas, for points) come from
            ' their boundaries: shared edges, crossings.
            If (d = 1 AndAlso da = 2 AndAlso db = 2) OrElse (d = 0 AndAlso da > 0 AndAlso db > 0) Then
                If da = 2 Then a = a.Boundary
                If db = 2 Then b = b.Boundary
            End If
            Return NtsBridge.FromNts(NtsBridge.Overlay(a, b, NetTopologySuite.Operation.Overlay.SpatialFunction.Intersection), d, SR)
        End Function
        Friend Function OpBuffer(distance As Double) As IGeometry
            Return NtsBridge.FromNts(NtsBridge.ToNtsValid(Me).Buffer(distance), 2, SR)
        End Function
        Friend Function OpUnion(other As IGeometry) As IGeometry
            Dim d As Integer = Math.Max(NtsBridge.DimensionOf(Me), NtsBridge.DimensionOf(other))
            Return NtsBridge.FromNts(NtsBridge.Overlay(NtsBridge.ToNts(Me), NtsBridge.ToNts(other), NetTopologySuite.Operation.Overlay.SpatialFunction.Union), d, SR)
        End Function
        Friend Function OpDifference(other As IGeometry) As IGeometry
            Return NtsBridge.FromNts(NtsBridge.Overlay(NtsBridge.ToNts(Me), NtsBridge.ToNts(other), NetTopologySuite.Operation.Overlay.SpatialFunction.Difference), NtsBridge.DimensionOf(Me), SR)
        End Function
        Friend Function OpBoundary() As IGeometry
            Dim b = NtsBridge.ToNtsValid(Me).Boundary
            Return NtsBridge.FromNts(b, Math.Max(0, NtsBridge.DimensionOf(Me) - 1), SR)
        End Function
        Friend Function OpConvexHull() As IGeometry
            Dim h = NtsBridge.ToNts(Me).ConvexHull()
            Return NtsBridge.FromNts(h, Math.Max(0, CInt(h.Dimension)), SR)
        End Function
        ''' <summary>Cut2: the pieces the cutter splits this shape into (polygonized for areas).</summary>
        Friend Function OpCut2(cutter As IPolyline) As IGeometryCollection
            Dim bag As New GeometryBagClass
            bag.SR = SR
            Dim a = NtsBridge.ToNtsValid(Me), c = NtsBridge.ToNts(cutter)
            Dim d = NtsBridge.DimensionOf(Me)
            If d = 2 Then
                Dim noded = a.Boundary.Union(c)
                Dim pz As New NetTopologySuite.Operation.Polygonize.Polygonizer()
                pz.Add(noded)
                For Each piece As NG.Geometry In pz.GetPolygons()
                    If a.Contains(piece.InteriorPoint) Then bag.Items.Add(NtsBridge.FromNts(piece, 2, SR))
                Next
            ElseIf d = 1 Then
                Dim noded = a.Union(c)
                For i As Integer = 0 To noded.NumGeometries - 1
                    Dim piece = noded.GetGeometryN(i)
                    If piece.Dimension = NG.Dimension.Curve AndAlso a.Covers(piece) Then bag.Items.Add(NtsBridge.FromNts(piece, 1, SR))
                Next
            End If
            Return bag
        End Function
        Friend Sub OpRotate(origin As IPoint, angle As Double)
            Dim ox = origin.X, oy = origin.Y, cs = Math.Cos(angle), sn = Math.Sin(angle)
            MapVertices(Function(c) New NG.Coordinate(ox + (c.X - ox) * cs - (c.Y - oy) * sn, oy + (c.X - ox) * sn + (c.Y - oy) * cs))
        End Sub
        Friend Sub OpMove(dx As Double, dy As Double)
            MapVertices(Function(c) New NG.Coordinate(c.X + dx, c.Y + dy))
        End Sub
        Friend Function OpDistance(other As IGeometry) As Double
            Return NtsBridge.ToNts(Me).Distance(NtsBridge.ToNts(other))
        End Function
        Friend Function OpNearestPoint(p As IPoint) As IPoint
            Dim pts = NetTopologySuite.Operation.Distance.DistanceOp.NearestPoints(NtsBridge.ToNts(Me), NtsBridge.ToNts(p))
            Return NewPoint(pts(0).X, pts(0).Y, SR)
        End Function

        Friend Shared Function NewPoint(x As Double, y As Double, sr As ISpatialReference) As PointClass
            Dim p As New PointClass
            p.PX = x : p.PY = y : p.SR = sr
            Return p
        End Function
    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint, IRelationalOperator, ITopologicalOperator4, ITransform2D, IProximityOperator
        Friend PX As Double = Double.NaN
        Friend PY As Double = Double.NaN

        Friend Overrides ReadOnly Property Kind As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property
        Friend Overrides ReadOnly Property Empty As Boolean
            Get
                Return Double.IsNaN(PX) OrElse Double.IsNaN(PY)
            End Get
        End Property
        Friend Overrides Function Vertices() As IEnumerable(Of NG.Coordinate)
            If Empty Then Return New NG.Coordinate() {}
            Return New NG.Coordinate() {New NG.Coordinate(PX, PY)}
        End Function
        Friend Overrides Sub MapVertices(f As Func(Of NG.Coordinate, NG.Coordinate))
            If Empty Then Return
            Dim c = f(New NG.Coordinate(PX, PY))
            PX = c.X : PY = c.Y
        End Sub
        Public Property X() As Double Implements IPoint.X
            Get
                Return PX
            End Get
            Set(newValue As Double)
                PX = newValue
            End Set
        End Property
        Public Property Y() As Double Implements IPoint.Y
            Get
                Return PY
            End Get
            Set(newValue As Double)
                PY = newValue
            End Set
        End Property
        Public Sub PutCoords(X As Double, Y As Double) Implements IPoint.PutCoords
            PX = X : PY = Y
        End Sub
        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return OpContains(other)
        End Function
        Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Return OpDisjoint(other)
        End Function
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Return OpIntersect(other, resultDimension)
        End Function
        Public Function Buffer(distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return OpBuffer(distance)
        End Function
        Public Function Union(other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Return OpUnion(other)
        End Function
        Public Property IsKnownSimple() As Boolean Implements ITopologicalOperator.IsKnownSimple, ITopologicalOperator2.IsKnownSimple
            Get
                Return KnownSimple
            End Get
            Set(newValue As Boolean)
                KnownSimple = newValue
            End Set
        End Property
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            KnownSimple = True
        End Sub
        Public Function Difference(other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Return OpDifference(other)
        End Function
        Public ReadOnly Property Boundary() As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Return OpBoundary()
            End Get
        End Property
        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Return OpConvexHull()
        End Function
        Public Function Cut2(cutter As IPolyline) As IGeometryCollection Implements ITopologicalOperator4.Cut2
            Return OpCut2(cutter)
        End Function
        Public Sub Rotate(Origin As IPoint, rotationAngle As Double) Implements ITransform2D.Rotate
            OpRotate(Origin, rotationAngle)
        End Sub
        Public Sub Move(dx As Double, dy As Double) Implements ITransform2D.Move
            OpMove(dx, dy)
        End Sub
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Return OpDistance(other)
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Return OpNearestPoint(p)
        End Function
    End Class

    Public Class PointClass
        Inherits Point
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope, IRelationalOperator, IProximityOperator
        Friend X0 As Double = Double.NaN, Y0 As Double = Double.NaN, X1 As Double = Double.NaN, Y1 As Double = Double.NaN

        Friend Sub Include(x As Double, y As Double)
            If Empty Then
                X0 = x : X1 = x : Y0 = y : Y1 = y
            Else
                X0 = Math.Min(X0, x) : X1 = Math.Max(X1, x) : Y0 = Math.Min(Y0, y) : Y1 = Math.Max(Y1, y)
            End If
        End Sub
        Friend Overrides ReadOnly Property Kind As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property
        Friend Overrides ReadOnly Property Empty As Boolean
            Get
                Return Double.IsNaN(X0) OrElse Double.IsNaN(Y0) OrElse Double.IsNaN(X1) OrElse Double.IsNaN(Y1)
            End Get
        End Property
        Friend Overrides Function Vertices() As IEnumerable(Of NG.Coordinate)
            If Empty Then Return New NG.Coordinate() {}
            Return New NG.Coordinate() {New NG.Coordinate(X0, Y0), New NG.Coordinate(X1, Y1)}
        End Function
        Friend Overrides Sub MapVertices(f As Func(Of NG.Coordinate, NG.Coordinate))
            If Empty Then Return
            Dim corners = {f(New NG.Coordinate(X0, Y0)), f(New NG.Coordinate(X0, Y1)), f(New NG.Coordinate(X1, Y0)), f(New NG.Coordinate(X1, Y1))}
            X0 = Double.NaN
            For Each c In corners
                Include(c.X, c.Y)
            Next
        End Sub
        Public Property XMin() As Double Implements IEnvelope.XMin
            Get
                Return X0
            End Get
            Set(newValue As Double)
                X0 = newValue
            End Set
        End Property
        Public Property XMax() As Double Implements IEnvelope.XMax
            Get
                Return X1
            End Get
            Set(newValue As Double)
                X1 = newValue
            End Set
        End Property
        Public Property YMin() As Double Implements IEnvelope.YMin
            Get
                Return Y0
            End Get
            Set(newValue As Double)
                Y0 = newValue
            End Set
        End Property
        Public Property YMax() As Double Implements IEnvelope.YMax
            Get
                Return Y1
            End Get
            Set(newValue As Double)
                Y1 = newValue
            End Set
        End Property
        Public Property LowerLeft() As IPoint Implements IEnvelope.LowerLeft
            Get
                Return NewPoint(X0, Y0, SR)
            End Get
            Set(newValue As IPoint)
                X0 = newValue.X : Y0 = newValue.Y
            End Set
        End Property
        Public Property UpperRight() As IPoint Implements IEnvelope.UpperRight
            Get
                Return NewPoint(X1, Y1, SR)
            End Get
            Set(newValue As IPoint)
                X1 = newValue.X : Y1 = newValue.Y
            End Set
        End Property
        Public Property Width() As Double Implements IEnvelope.Width
            Get
                Return If(Empty, 0, X1 - X0)
            End Get
            Set(newValue As Double)
                X1 = X0 + newValue
            End Set
        End Property
        Public Property Height() As Double Implements IEnvelope.Height
            Get
                Return If(Empty, 0, Y1 - Y0)
            End Get
            Set(newValue As Double)
                Y1 = Y0 + newValue
            End Set
        End Property
        Public Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double) Implements IEnvelope.PutCoords
            X0 = Math.Min(XMin, XMax) : X1 = Math.Max(XMin, XMax) : Y0 = Math.Min(YMin, YMax) : Y1 = Math.Max(YMin, YMax)
        End Sub
        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return OpContains(other)
        End Function
        Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Return OpDisjoint(other)
        End Function
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Return OpDistance(other)
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Return OpNearestPoint(p)
        End Function
    End Class

    Public Class EnvelopeClass
        Inherits Envelope
    End Class

    ''' <summary>Geometries held as parts of vertices (not an ArcObjects type).</summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public MustInherit Class PartsGeometry
        Inherits GeometryBase
        Implements IPointCollection, ITransform2D, IProximityOperator
        Friend Parts As New List(Of List(Of NG.Coordinate))

        ''' <summary>True for rings and polygons: parts are closed, with a closing segment.</summary>
        Friend Overridable ReadOnly Property Closes As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>True where a disconnected segment starts a new part (polylines, polygons).</summary>
        Friend Overridable ReadOnly Property Multipart As Boolean
            Get
                Return False
            End Get
        End Property
        Friend Overrides ReadOnly Property Empty As Boolean
            Get
                Return Not Parts.Any(Function(p) p.Count > 0)
            End Get
        End Property
        Friend Overrides Function Vertices() As IEnumerable(Of NG.Coordinate)
            Return Parts.SelectMany(Function(p) p)
        End Function
        Friend Overrides Sub MapVertices(f As Func(Of NG.Coordinate, NG.Coordinate))
            For Each part In Parts
                For i As Integer = 0 To part.Count - 1
                    part(i) = f(part(i))
                Next
            Next
        End Sub
        Friend Overrides Function Copy() As GeometryBase
            Dim g = DirectCast(MemberwiseClone(), PartsGeometry)
            g.Parts = Parts.Select(Function(p) p.Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToList()).ToList()
            Return g
        End Function
        ''' <summary>A part as a closed ring where this shape closes its parts.</summary>
        Friend Function PartCoords(i As Integer) As List(Of NG.Coordinate)
            Dim p = Parts(i)
            If Closes AndAlso p.Count > 0 AndAlso Not p(0).Equals2D(p(p.Count - 1)) Then
                Dim c = New List(Of NG.Coordinate)(p)
                c.Add(p(0))
                Return c
            End If
            Return p
        End Function
        Friend Overridable Sub DoSimplify()
            For Each part In Parts
                For i As Integer = part.Count - 1 To 1 Step -1
                    If part(i).Equals2D(part(i - 1)) Then part.RemoveAt(i)
                Next
            Next
            Parts.RemoveAll(Function(p) p.Count < 2)
            KnownSimple = True
        End Sub
        Friend Sub DoClose()
            For Each part In Parts
                If part.Count > 0 AndAlso Not part(0).Equals2D(part(part.Count - 1)) Then part.Add(New NG.Coordinate(part(0).X, part(0).Y))
            Next
        End Sub

        ' ---- IPointCollection: the points of every part in turn ----
        Private Function Locate(index As Integer, ByRef partIndex As Integer, ByRef local As Integer) As Boolean
            For partIndex = 0 To Parts.Count - 1
                If index < Parts(partIndex).Count Then
                    local = index
                    Return True
                End If
                index -= Parts(partIndex).Count
            Next
            Return False
        End Function
        Private Shared Function Given(o As Object) As Boolean
            Return o IsNot Nothing AndAlso Not TypeOf o Is System.Reflection.Missing
        End Function
        Public Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Dim c As New NG.Coordinate(inPoint.X, inPoint.Y)
            Dim p, l As Integer
            If Given(before) AndAlso Locate(CInt(before), p, l) Then
                Parts(p).Insert(l, c)
            ElseIf Given(after) AndAlso Locate(CInt(after), p, l) Then
                Parts(p).Insert(l + 1, c)
            Else
                If Parts.Count = 0 Then Parts.Add(New List(Of NG.Coordinate))
                Parts(Parts.Count - 1).Add(c)
            End If
        End Sub
        Public ReadOnly Property PointCount() As Integer Implements IPointCollection.PointCount
            Get
                Return Parts.Sum(Function(p) p.Count)
            End Get
        End Property
        Public ReadOnly Property Point(i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Dim p, l As Integer
                If Not Locate(i, p, l) Then Throw New ArgumentOutOfRangeException("i", "There is no point " & i & " in this geometry.")
                Return NewPoint(Parts(p)(l).X, Parts(p)(l).Y, SR)
            End Get
        End Property
        Public Sub AddPointCollection(newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            For i As Integer = 0 To newPoints.PointCount - 1
                AddPoint(newPoints.Point(i))
            Next
        End Sub
        Public Sub Rotate(Origin As IPoint, rotationAngle As Double) Implements ITransform2D.Rotate
            OpRotate(Origin, rotationAngle)
        End Sub
        Public Sub Move(dx As Double, dy As Double) Implements ITransform2D.Move
            OpMove(dx, dy)
        End Sub
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Return OpDistance(other)
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Return OpNearestPoint(p)
        End Function

        ' ---- curves and segments ----
        Friend Function CurveLength() As Double
            Dim total As Double = 0
            For i As Integer = 0 To Parts.Count - 1
                Dim c = PartCoords(i)
                For j As Integer = 1 To c.Count - 1
                    total += c(j).Distance(c(j - 1))
                Next
            Next
            Return total
        End Function
        Friend Property EndPoint(last As Boolean) As IPoint
            Get
                If Empty Then Return New PointClass With {.SR = SR}
                Dim part = If(last, Parts.Last(Function(p) p.Count > 0), Parts.First(Function(p) p.Count > 0))
                Dim c = If(last, If(Closes, part(0), part(part.Count - 1)), part(0))
                Return NewPoint(c.X, c.Y, SR)
            End Get
            Set(value As IPoint)
                Dim c As New NG.Coordinate(value.X, value.Y)
                If Parts.Count = 0 Then Parts.Add(New List(Of NG.Coordinate))
                Dim part = If(last, Parts(Parts.Count - 1), Parts(0))
                ' A part of one point is its own from and to point: the other end is added to it.
                If part.Count = 0 OrElse (part.Count = 1 AndAlso last) Then
                    part.Add(c)
                ElseIf part.Count = 1 Then
                    part.Insert(0, c)
                ElseIf last Then
                    part(part.Count - 1) = c
                Else
                    part(0) = c
                End If
            End Set
        End Property
        Friend Function SegCount() As Integer
            Dim n As Integer = 0
            For i As Integer = 0 To Parts.Count - 1
                n += Math.Max(0, PartCoords(i).Count - 1)
            Next
            Return n
        End Function
        Friend Function SegmentAt(index As Integer) As ISegment
            For i As Integer = 0 To Parts.Count - 1
                Dim c = PartCoords(i)
                If index < c.Count - 1 Then
                    Dim s As New LineClass
                    s.A = New NG.Coordinate(c(index).X, c(index).Y)
                    s.B = New NG.Coordinate(c(index + 1).X, c(index + 1).Y)
                    s.SR = SR
                    Return s
                End If
                index -= Math.Max(0, c.Count - 1)
            Next
            Throw New ArgumentOutOfRangeException("Index", "There is no such segment in this geometry.")
        End Function
        Friend Sub AppendSegment(seg As ISegment)
            Dim pts = DirectCast(seg, SegmentBase).SegmentVertices()
            If pts.Count = 0 Then Return
            Dim last = If(Parts.Count = 0, Nothing, Parts(Parts.Count - 1))
            If last Is Nothing OrElse last.Count = 0 Then
                If last Is Nothing Then last = New List(Of NG.Coordinate) : Parts.Add(last)
                last.AddRange(pts)
            ElseIf last(last.Count - 1).Equals2D(pts(0)) Then
                last.AddRange(pts.Skip(1))
            ElseIf Multipart Then
                Parts.Add(New List(Of NG.Coordinate)(pts))
            Else
                last.AddRange(pts)
            End If
        End Sub
    End Class

    ''' <summary>Multipoints, polylines and polygons: parts, relations and topology (not an ArcObjects type).</summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public MustInherit Class TopoGeometry
        Inherits PartsGeometry
        Implements IGeometryCollection, IRelationalOperator, ITopologicalOperator4

        ''' <summary>The part at i as its own geometry: a view on the part held.</summary>
        Friend MustOverride Function PartGeometry(i As Integer) As IGeometry
        Friend MustOverride Function PartTotal() As Integer
        Friend MustOverride Sub AddPart(g As IGeometry)

        Public ReadOnly Property Geometry(Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return PartGeometry(Index)
            End Get
        End Property
        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return PartTotal()
            End Get
        End Property
        Public Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            AddPart(inGeometry)
        End Sub
        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return OpContains(other)
        End Function
        Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Return OpDisjoint(other)
        End Function
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Return OpIntersect(other, resultDimension)
        End Function
        Public Function Buffer(distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return OpBuffer(distance)
        End Function
        Public Function Union(other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Return OpUnion(other)
        End Function
        Public Property IsKnownSimple() As Boolean Implements ITopologicalOperator.IsKnownSimple, ITopologicalOperator2.IsKnownSimple
            Get
                Return KnownSimple
            End Get
            Set(newValue As Boolean)
                KnownSimple = newValue
            End Set
        End Property
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            DoSimplify()
        End Sub
        Public Function Difference(other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Return OpDifference(other)
        End Function
        Public ReadOnly Property Boundary() As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Return OpBoundary()
            End Get
        End Property
        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Return OpConvexHull()
        End Function
        Public Function Cut2(cutter As IPolyline) As IGeometryCollection Implements ITopologicalOperator4.Cut2
            Return OpCut2(cutter)
        End Function
    End Class

    Public Class Multipoint
        Inherits TopoGeometry
        Implements IMultipoint

        Friend Overrides ReadOnly Property Kind As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property
        Friend Overrides Function PartGeometry(i As Integer) As IGeometry
            Return Point(i)
        End Function
        Friend Overrides Function PartTotal() As Integer
            Return PointCount
        End Function
        Friend Overrides Sub AddPart(g As IGeometry)
            For Each c In DirectCast(g, GeometryBase).Vertices().ToList()
                AddPoint(NewPoint(c.X, c.Y, SR))
            Next
        End Sub
        Friend Overrides Sub DoSimplify()
            Dim seen As New HashSet(Of NG.Coordinate)
            For Each part In Parts
                part.RemoveAll(Function(c) Not seen.Add(New NG.Coordinate(c.X, c.Y)))
            Next
            KnownSimple = True
        End Sub
    End Class

    Public Class MultipointClass
        Inherits Multipoint
    End Class

    Public Class Polyline
        Inherits TopoGeometry
        Implements IPolyline, ISegmentCollection

        Friend Overrides ReadOnly Property Kind As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property
        Friend Overrides ReadOnly Property Multipart As Boolean
            Get
                Return True
            End Get
        End Property
        Friend Overrides Function PartGeometry(i As Integer) As IGeometry
            Dim p As New PathClass
            p.Parts.Add(Parts(i))
            p.SR = SR
            Return p
        End Function
        Friend Overrides Function PartTotal() As Integer
            Return Parts.Count
        End Function
        Friend Overrides Sub AddPart(g As IGeometry)
            If TypeOf g Is PartsGeometry Then
                For Each part In DirectCast(g, PartsGeometry).Parts
                    Parts.Add(part.Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToList())
                Next
            Else
                Parts.Add(DirectCast(g, SegmentBase).SegmentVertices())
            End If
        End Sub
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Return CurveLength()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Return EndPoint(False)
            End Get
            Set(newValue As IPoint)
                EndPoint(False) = newValue
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Return EndPoint(True)
            End Get
            Set(newValue As IPoint)
                EndPoint(True) = newValue
            End Set
        End Property
        Public Sub SimplifyNetwork() Implements IPolyline.SimplifyNetwork
            DoSimplify()
        End Sub
        Public ReadOnly Property Segment(Index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Return SegmentAt(Index)
            End Get
        End Property
        Public ReadOnly Property SegmentCount() As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return SegCount()
            End Get
        End Property
        Public Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            AppendSegment(inSegment)
        End Sub
    End Class

    Public Class PolylineClass
        Inherits Polyline
    End Class

    Public Class Polygon
        Inherits TopoGeometry
        Implements IPolygon4, IArea, ISegmentCollection

        Friend Overrides ReadOnly Property Kind As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property
        Friend Overrides ReadOnly Property Closes As Boolean
            Get
                Return True
            End Get
        End Property
        Friend Overrides ReadOnly Property Multipart As Boolean
            Get
                Return True
            End Get
        End Property
        Friend Overrides Function PartGeometry(i As Integer) As IGeometry
            Dim r As New RingClass
            r.Parts.Add(Parts(i))
            r.SR = SR
            Return r
        End Function
        Friend Overrides Function PartTotal() As Integer
            Return Parts.Count
        End Function
        Friend Overrides Sub AddPart(g As IGeometry)
            If TypeOf g Is Envelope Then g = NtsBridge.FromNts(NtsBridge.ToNts(g), 2, SR)
            If TypeOf g Is PartsGeometry Then
                For Each part In DirectCast(g, PartsGeometry).Parts
                    Parts.Add(part.Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToList())
                Next
            Else
                Parts.Add(DirectCast(g, SegmentBase).SegmentVertices())
            End If
        End Sub
        ''' <summary>Simplify: a valid polygon, exterior rings clockwise and holes counter-clockwise.</summary>
        Friend Overrides Sub DoSimplify()
            Dim fixedShape = NtsBridge.ToNtsValid(Me)
            Parts = DirectCast(NtsBridge.FromNts(fixedShape, 2, SR), PartsGeometry).Parts
            KnownSimple = True
        End Sub
        ''' <summary>Each exterior ring (index) with the holes inside it.</summary>
        Private Function RingGroups() As List(Of KeyValuePair(Of Integer, List(Of Integer)))
            Return NtsBridge.AssembleRings(Me)
        End Function
        Private Function IndexOfRing(ring As IRing) As Integer
            Dim r = DirectCast(ring, PartsGeometry)
            If r.Parts.Count = 0 Then Return -1
            For i As Integer = 0 To Parts.Count - 1
                If Parts(i) Is r.Parts(0) Then Return i
            Next
            For i As Integer = 0 To Parts.Count - 1
                If Parts(i).Count = r.Parts(0).Count AndAlso Parts(i).Zip(r.Parts(0), Function(a, b) a.Equals2D(b)).All(Function(x) x) Then Return i
            Next
            Return -1
        End Function
        Private Function HolesOf(ring As IRing) As List(Of Integer)
            Dim i = IndexOfRing(ring)
            For Each g In RingGroups()
                If g.Key = i Then Return g.Value
            Next
            Return New List(Of Integer)
        End Function
        Private Function MakeBag(items As IEnumerable(Of IGeometry)) As IGeometryBag
            Dim b As New GeometryBagClass
            b.SR = SR
            b.Items.AddRange(items)
            Return b
        End Function
        Private Function ComponentPolygon(group As KeyValuePair(Of Integer, List(Of Integer))) As IGeometry
            Dim p As New PolygonClass
            p.SR = SR
            p.Parts.Add(PartCoords(group.Key).Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToList())
            For Each h In group.Value
                p.Parts.Add(PartCoords(h).Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToList())
            Next
            Return p
        End Function

        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Return CurveLength()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Return EndPoint(False)
            End Get
            Set(newValue As IPoint)
                EndPoint(False) = newValue
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Return EndPoint(True)
            End Get
            Set(newValue As IPoint)
                EndPoint(True) = newValue
            End Set
        End Property
        Public Sub SimplifyPreserveFromTo() Implements IPolygon.SimplifyPreserveFromTo
            DoSimplify()
        End Sub
        Public Sub Close() Implements IPolygon.Close
            DoClose()
        End Sub
        Public ReadOnly Property InteriorRingCount(exteriorRing As IRing) As Integer Implements IPolygon.InteriorRingCount
            Get
                Return HolesOf(exteriorRing).Count
            End Get
        End Property
        Public ReadOnly Property ExteriorRingCount() As Integer Implements IPolygon.ExteriorRingCount
            Get
                Return RingGroups().Count
            End Get
        End Property
        ''' <summary>Fills the ring given (in ArcObjects, the first of an array) with the first exterior ring.</summary>
        Public Sub QueryExteriorRings(ByRef exteriorRings As IRing) Implements IPolygon.QueryExteriorRings
            Dim groups = RingGroups()
            If groups.Count > 0 Then exteriorRings = DirectCast(PartGeometry(groups(0).Key), IRing)
        End Sub
        Public Sub QueryInteriorRings(exteriorRing As IRing, ByRef interiorRings As IRing) Implements IPolygon.QueryInteriorRings
            Dim holes = HolesOf(exteriorRing)
            If holes.Count > 0 Then interiorRings = DirectCast(PartGeometry(holes(0)), IRing)
        End Sub
        Public ReadOnly Property ExteriorRingBag() As IGeometryBag Implements IPolygon4.ExteriorRingBag
            Get
                Return MakeBag(RingGroups().Select(Function(g) PartGeometry(g.Key)))
            End Get
        End Property
        ''' <summary>Polygons of the rings that lie inside no other exterior ring, each with all it encloses.</summary>
        Public ReadOnly Property OutermostComponentBag() As IGeometryBag Implements IPolygon4.OutermostComponentBag
            Get
                Dim groups = RingGroups()
                Dim shells = groups.Select(Function(g) NtsBridge.Factory.CreatePolygon(PartCoords(g.Key).ToArray())).ToList()
                Dim result As New List(Of IGeometry)
                For i As Integer = 0 To groups.Count - 1
                    Dim inside As Boolean = False
                    For j As Integer = 0 To groups.Count - 1
                        If i <> j AndAlso shells(j).Contains(shells(i)) Then inside = True
                    Next
                    If inside Then Continue For
                    Dim p As New PolygonClass
                    p.SR = SR
                    For j As Integer = 0 To groups.Count - 1
                        If i = j OrElse shells(i).Contains(shells(j)) Then p.Parts.AddRange(DirectCast(ComponentPolygon(groups(j)), PartsGeometry).Parts)
                    Next
                    result.Add(p)
                Next
                Return MakeBag(result)
            End Get
        End Property
        Public ReadOnly Property ConnectedComponentBag() As IGeometryBag Implements IPolygon4.ConnectedComponentBag
            Get
                Return MakeBag(RingGroups().Select(Function(g) ComponentPolygon(g)))
            End Get
        End Property
        Public ReadOnly Property InteriorRingBag(exteriorRing As IRing) As IGeometryBag Implements IPolygon4.InteriorRingBag
            Get
                Return MakeBag(HolesOf(exteriorRing).Select(Function(h) PartGeometry(h)))
            End Get
        End Property
        ''' <summary>Exterior rings count positive, holes negative.</summary>
        Public ReadOnly Property Area() As Double Implements IArea.Area
            Get
                Dim total As Double = 0
                For i As Integer = 0 To Parts.Count - 1
                    If Parts(i).Count > 2 Then total += NetTopologySuite.Algorithm.Area.OfRingSigned(PartCoords(i).ToArray())
                Next
                Return total
            End Get
        End Property
        Public ReadOnly Property Centroid() As IPoint Implements IArea.Centroid
            Get
                Return NtsBridge.PointOf(NtsBridge.ToNts(Me).Centroid, SR)
            End Get
        End Property
        Public ReadOnly Property LabelPoint() As IPoint Implements IArea.LabelPoint
            Get
                Return NtsBridge.PointOf(NtsBridge.ToNtsValid(Me).InteriorPoint, SR)
            End Get
        End Property
        Public Sub QueryCentroid(Centroid As IPoint) Implements IArea.QueryCentroid
            Dim c = Me.Centroid
            Centroid.PutCoords(c.X, c.Y)
        End Sub
        Public Sub QueryLabelPoint(LabelPoint As IPoint) Implements IArea.QueryLabelPoint
            Dim c = Me.LabelPoint
            LabelPoint.PutCoords(c.X, c.Y)
        End Sub
        Public ReadOnly Property Segment(Index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Return SegmentAt(Index)
            End Get
        End Property
        Public ReadOnly Property SegmentCount() As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return SegCount()
            End Get
        End Property
        Public Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            AppendSegment(inSegment)
        End Sub
    End Class

    Public Class PolygonClass
        Inherits Polygon
    End Class

    Public Class Path
        Inherits PartsGeometry
        Implements IPath, ISegmentCollection

        Friend Overrides ReadOnly Property Kind As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPath
            End Get
        End Property
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Return CurveLength()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Return EndPoint(False)
            End Get
            Set(newValue As IPoint)
                EndPoint(False) = newValue
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Return EndPoint(True)
            End Get
            Set(newValue As IPoint)
                EndPoint(True) = newValue
            End Set
        End Property
        Public ReadOnly Property Segment(Index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Return SegmentAt(Index)
            End Get
        End Property
        Public ReadOnly Property SegmentCount() As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return SegCount()
            End Get
        End Property
        Public Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            AppendSegment(inSegment)
        End Sub
    End Class

    Public Class PathClass
        Inherits Path
    End Class

    Public Class Ring
        Inherits PartsGeometry
        Implements IRing, IArea, ISegmentCollection, IRelationalOperator

        Friend Overrides ReadOnly Property Kind As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property
        Friend Overrides ReadOnly Property Closes As Boolean
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Return CurveLength()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Return EndPoint(False)
            End Get
            Set(newValue As IPoint)
                EndPoint(False) = newValue
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Return EndPoint(True)
            End Get
            Set(newValue As IPoint)
                EndPoint(True) = newValue
            End Set
        End Property
        ''' <summary>Positive for a clockwise (exterior) ring, negative for a hole.</summary>
        Public ReadOnly Property Area() As Double Implements IArea.Area
            Get
                If Empty OrElse Parts(0).Count < 3 Then Return 0
                Return NetTopologySuite.Algorithm.Area.OfRingSigned(PartCoords(0).ToArray())
            End Get
        End Property
        Public ReadOnly Property Centroid() As IPoint Implements IArea.Centroid
            Get
                Return NtsBridge.PointOf(NtsBridge.ToNts(Me).Centroid, SR)
            End Get
        End Property
        Public ReadOnly Property LabelPoint() As IPoint Implements IArea.LabelPoint
            Get
                Return NtsBridge.PointOf(NtsBridge.ToNtsValid(Me).InteriorPoint, SR)
            End Get
        End Property
        Public Sub QueryCentroid(Centroid As IPoint) Implements IArea.QueryCentroid
            Dim c = Me.Centroid
            Centroid.PutCoords(c.X, c.Y)
        End Sub
        Public Sub QueryLabelPoint(LabelPoint As IPoint) Implements IArea.QueryLabelPoint
            Dim c = Me.LabelPoint
            LabelPoint.PutCoords(c.X, c.Y)
        End Sub
        Public ReadOnly Property Segment(Index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Return SegmentAt(Index)
            End Get
        End Property
        Public ReadOnly Property SegmentCount() As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return SegCount()
            End Get
        End Property
        Public Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            AppendSegment(inSegment)
        End Sub
        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return OpContains(other)
        End Function
        Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Return OpDisjoint(other)
        End Function
    End Class

    Public Class RingClass
        Inherits Ring
    End Class

    ''' <summary>Segments: a line, or an elliptic arc held as its vertices (not an ArcObjects type).</summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public MustInherit Class SegmentBase
        Inherits GeometryBase
        Friend MustOverride Function SegmentVertices() As List(Of NG.Coordinate)
        Friend Overrides ReadOnly Property Empty As Boolean
            Get
                Return SegmentVertices().Count = 0
            End Get
        End Property
        Friend Overrides Function Vertices() As IEnumerable(Of NG.Coordinate)
            Return SegmentVertices()
        End Function
        Friend Function SegmentLength() As Double
            Dim v = SegmentVertices()
            Dim total As Double = 0
            For i As Integer = 1 To v.Count - 1
                total += v(i).Distance(v(i - 1))
            Next
            Return total
        End Function
    End Class

    Public Class Line
        Inherits SegmentBase
        Implements ILine, IProximityOperator
        Friend A As NG.Coordinate
        Friend B As NG.Coordinate

        Friend Overrides ReadOnly Property Kind As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryLine
            End Get
        End Property
        Friend Overrides Function SegmentVertices() As List(Of NG.Coordinate)
            If A Is Nothing OrElse B Is Nothing Then Return New List(Of NG.Coordinate)
            Return New List(Of NG.Coordinate) From {New NG.Coordinate(A.X, A.Y), New NG.Coordinate(B.X, B.Y)}
        End Function
        Friend Overrides Sub MapVertices(f As Func(Of NG.Coordinate, NG.Coordinate))
            If A IsNot Nothing Then A = f(A)
            If B IsNot Nothing Then B = f(B)
        End Sub
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Return SegmentLength()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Return If(A Is Nothing, New PointClass With {.SR = SR}, NewPoint(A.X, A.Y, SR))
            End Get
            Set(newValue As IPoint)
                A = New NG.Coordinate(newValue.X, newValue.Y)
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Return If(B Is Nothing, New PointClass With {.SR = SR}, NewPoint(B.X, B.Y, SR))
            End Get
            Set(newValue As IPoint)
                B = New NG.Coordinate(newValue.X, newValue.Y)
            End Set
        End Property
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Return OpDistance(other)
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Return OpNearestPoint(p)
        End Function
    End Class

    Public Class LineClass
        Inherits Line
    End Class

    ''' <summary>An elliptic arc, held as the vertices of its outline (one per degree).</summary>
    Public Class EllipticArc
        Inherits SegmentBase
        Implements IEllipticArc, IConstructEllipticArc
        Friend Outline As New List(Of NG.Coordinate)

        Friend Overrides ReadOnly Property Kind As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEllipticArc
            End Get
        End Property
        Friend Overrides Function SegmentVertices() As List(Of NG.Coordinate)
            Return Outline.Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToList()
        End Function
        Friend Overrides Sub MapVertices(f As Func(Of NG.Coordinate, NG.Coordinate))
            Outline = Outline.Select(f).ToList()
        End Sub
        Friend Overrides Function Copy() As GeometryBase
            Dim g = DirectCast(MyBase.Copy(), EllipticArc)
            g.Outline = SegmentVertices()
            Return g
        End Function
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Return SegmentLength()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Return If(Outline.Count = 0, New PointClass With {.SR = SR}, NewPoint(Outline(0).X, Outline(0).Y, SR))
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Return If(Outline.Count = 0, New PointClass With {.SR = SR}, NewPoint(Outline.Last().X, Outline.Last().Y, SR))
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        ''' <summary>The full ellipse inscribed in the envelope, starting at its rightmost point.</summary>
        Public Sub ConstructEnvelope(boundingEnvelope As IEnvelope) Implements IConstructEllipticArc.ConstructEnvelope
            Dim cx = (boundingEnvelope.XMin + boundingEnvelope.XMax) / 2, cy = (boundingEnvelope.YMin + boundingEnvelope.YMax) / 2
            Dim rx = boundingEnvelope.Width / 2, ry = boundingEnvelope.Height / 2
            Outline.Clear()
            For d As Integer = 0 To 360
                Dim a = -d * Math.PI / 180
                Outline.Add(New NG.Coordinate(cx + rx * Math.Cos(a), cy + ry * Math.Sin(a)))
            Next
            SR = boundingEnvelope.SpatialReference
        End Sub
    End Class

    Public Class EllipticArcClass
        Inherits EllipticArc
    End Class

    Public Class GeometryBag
        Inherits GeometryBase
        Implements IGeometryBag, IGeometryCollection, IEnumGeometry, ITopologicalOperator
        Friend Items As New List(Of IGeometry)
        Private NextIndex As Integer = 0

        Friend Overrides ReadOnly Property Kind As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryBag
            End Get
        End Property
        Friend Overrides ReadOnly Property Empty As Boolean
            Get
                Return Items.All(Function(g) g.IsEmpty)
            End Get
        End Property
        Friend Overrides Function Vertices() As IEnumerable(Of NG.Coordinate)
            Return Items.SelectMany(Function(g) DirectCast(g, GeometryBase).Vertices())
        End Function
        Friend Overrides Sub MapVertices(f As Func(Of NG.Coordinate, NG.Coordinate))
            For Each g In Items
                DirectCast(g, GeometryBase).MapVertices(f)
            Next
        End Sub
        Friend Overrides Function Copy() As GeometryBase
            Dim g = DirectCast(MyBase.Copy(), GeometryBag)
            g.Items = Items.Select(Function(x) DirectCast(DirectCast(x, GeometryBase).Copy(), IGeometry)).ToList()
            Return g
        End Function
        Public ReadOnly Property Geometry(Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return Items(Index)
            End Get
        End Property
        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Items.Count
            End Get
        End Property
        Public Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Items.Add(DirectCast(DirectCast(inGeometry, GeometryBase).Copy(), IGeometry))
        End Sub
        Public Function [Next]() As IGeometry Implements IEnumGeometry.[Next]
            If NextIndex >= Items.Count Then Return Nothing
            NextIndex += 1
            Return Items(NextIndex - 1)
        End Function
        Public ReadOnly Property Count() As Integer Implements IEnumGeometry.Count
            Get
                Return Items.Count
            End Get
        End Property
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Return OpIntersect(other, resultDimension)
        End Function
        Public Function Buffer(distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return OpBuffer(distance)
        End Function
        Public Function Union(other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Return OpUnion(other)
        End Function
        Public ReadOnly Property IsKnownSimple() As Boolean Implements ITopologicalOperator.IsKnownSimple
            Get
                Return KnownSimple
            End Get
        End Property
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            For Each g In Items.OfType(Of PartsGeometry)()
                g.DoSimplify()
            Next
            KnownSimple = True
        End Sub
        Public Function Difference(other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Return OpDifference(other)
        End Function
        Public ReadOnly Property Boundary() As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Return OpBoundary()
            End Get
        End Property
        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Return OpConvexHull()
        End Function
    End Class

    Public Class GeometryBagClass
        Inherits GeometryBag
    End Class

    ''' <summary>
    ''' The one place that converts between these geometries and NetTopologySuite's, and runs the
    ''' overlays.
    ''' </summary>
    Friend Module NtsBridge
        Friend ReadOnly Factory As New NG.GeometryFactory()

        ''' <summary>0 for points, 1 for lines, 2 for areas (bags: their highest).</summary>
        Friend Function DimensionOf(g As IGeometry) As Integer
            If g.GeometryType = esriGeometryType.esriGeometryBag Then
                Dim b = DirectCast(g, GeometryBag)
                Return If(b.Items.Count = 0, 0, b.Items.Max(Function(x) DimensionOf(x)))
            End If
            Return DimensionOfKind(g.GeometryType)
        End Function
        Friend Function DimensionOfKind(kind As esriGeometryType) As Integer
            Select Case kind
                Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                    Return 0
                Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryRing, esriGeometryType.esriGeometryEnvelope
                    Return 2
                Case Else
                    Return 1
            End Select
        End Function

        Private Function Coords(part As IEnumerable(Of NG.Coordinate)) As NG.Coordinate()
            Return part.Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToArray()
        End Function

        Private Function LineOf(part As IList(Of NG.Coordinate)) As NG.LineString
            If part.Count < 2 Then Return Nothing
            Return Factory.CreateLineString(Coords(part))
        End Function

        Private Function RingOf(part As IList(Of NG.Coordinate)) As NG.LinearRing
            Dim c = Coords(part).ToList()
            If c.Count > 0 AndAlso Not c(0).Equals2D(c(c.Count - 1)) Then c.Add(c(0).Copy())
            If c.Count < 4 Then Return Nothing
            Return Factory.CreateLinearRing(c.ToArray())
        End Function

        ''' <summary>
        ''' Groups a polygon's rings: each exterior ring (clockwise) with the holes
        ''' (counter-clockwise) that lie inside it. A hole inside no exterior ring, and every ring
        ''' of a polygon that has no clockwise ring, counts as an exterior ring.
        ''' </summary>
        Friend Function AssembleRings(p As PartsGeometry) As List(Of KeyValuePair(Of Integer, List(Of Integer)))
            Dim shells As New List(Of Integer), holes As New List(Of Integer)
            Dim rings As New Dictionary(Of Integer, NG.Coordinate())
            For i As Integer = 0 To p.Parts.Count - 1
                Dim r = RingOf(p.Parts(i))
                If r Is Nothing Then Continue For
                Dim sa = NetTopologySuite.Algorithm.Area.OfRingSigned(r.Coordinates)
                rings(i) = r.Coordinates
                If sa >= 0 Then shells.Add(i) Else holes.Add(i)
            Next
            If shells.Count = 0 Then
                shells.AddRange(holes)
                holes.Clear()
            End If
            Dim groups = shells.Select(Function(s) New KeyValuePair(Of Integer, List(Of Integer))(s, New List(Of Integer))).ToList()
            For Each h In holes
                Dim best As Integer = -1, bestArea As Double = Double.MaxValue
                For g As Integer = 0 To groups.Count - 1
                    Dim shell = rings(groups(g).Key)
                    Dim inside As Boolean = False
                    For Each c In rings(h)
                        Dim loc = NetTopologySuite.Algorithm.PointLocation.LocateInRing(c, shell)
                        If loc = NG.Location.Interior Then inside = True : Exit For
                        If loc = NG.Location.Exterior Then Exit For
                    Next
                    Dim a = Math.Abs(NetTopologySuite.Algorithm.Area.OfRingSigned(shell))
                    If inside AndAlso a < bestArea Then best = g : bestArea = a
                Next
                If best >= 0 Then
                    groups(best).Value.Add(h)
                Else
                    groups.Add(New KeyValuePair(Of Integer, List(Of Integer))(h, New List(Of Integer)))
                End If
            Next
            Return groups
        End Function

        Friend Function ToNts(g As IGeometry) As NG.Geometry
            If g Is Nothing Then Return NG.GeometryCollection.Empty
            If TypeOf g Is Point Then
                Dim p = DirectCast(g, Point)
                If p.Empty Then Return Factory.CreatePoint()
                Return Factory.CreatePoint(New NG.Coordinate(p.PX, p.PY))
            ElseIf TypeOf g Is Envelope Then
                Dim e = DirectCast(g, Envelope)
                If e.Empty Then Return Factory.CreatePolygon()
                Return Factory.ToGeometry(New NG.Envelope(e.X0, e.X1, e.Y0, e.Y1))
            ElseIf TypeOf g Is SegmentBase Then
                Dim l = LineOf(DirectCast(g, SegmentBase).SegmentVertices())
                Return If(l, DirectCast(Factory.CreateLineString(), NG.Geometry))
            ElseIf TypeOf g Is GeometryBag Then
                Return Factory.CreateGeometryCollection(DirectCast(g, GeometryBag).Items.Select(Function(x) ToNts(x)).ToArray())
            ElseIf TypeOf g Is Multipoint Then
                Return Factory.CreateMultiPointFromCoords(Coords(DirectCast(g, Multipoint).Vertices()))
            ElseIf TypeOf g Is Polygon OrElse TypeOf g Is Ring Then
                Dim pg = DirectCast(g, PartsGeometry)
                Dim polys As New List(Of NG.Polygon)
                For Each grp In AssembleRings(pg)
                    Dim holeRings = grp.Value.Select(Function(h) RingOf(pg.Parts(h))).ToArray()
                    polys.Add(Factory.CreatePolygon(RingOf(pg.Parts(grp.Key)), holeRings))
                Next
                If TypeOf g Is Ring Then Return If(polys.Count = 1, DirectCast(polys(0), NG.Geometry), Factory.CreatePolygon())
                Return Factory.CreateMultiPolygon(polys.ToArray())
            ElseIf TypeOf g Is Path Then
                Dim pg = DirectCast(g, PartsGeometry)
                Dim l = If(pg.Parts.Count = 0, Nothing, LineOf(pg.Parts(0)))
                Return If(l, DirectCast(Factory.CreateLineString(), NG.Geometry))
            ElseIf TypeOf g Is PartsGeometry Then
                Dim pg = DirectCast(g, PartsGeometry)
                Return Factory.CreateMultiLineString(pg.Parts.Select(Function(x) LineOf(x)).Where(Function(x) x IsNot Nothing).ToArray())
            End If
            Throw New NotSupportedException("The stand-in cannot convert a geometry of type " & g.GeometryType.ToString())
        End Function

        ''' <summary>As ToNts, made valid (a fixed polygon) for the operators that need it.</summary>
        Friend Function ToNtsValid(g As IGeometry) As NG.Geometry
            Dim n = ToNts(g)
            If n.Dimension = NG.Dimension.Surface AndAlso Not n.IsValid Then n = NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(n)
            Return n
        End Function

        Friend Function Overlay(a As NG.Geometry, b As NG.Geometry, op As NetTopologySuite.Operation.Overlay.SpatialFunction) As NG.Geometry
            If a.Dimension = NG.Dimension.Surface AndAlso Not a.IsValid Then a = NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(a)
            If b.Dimension = NG.Dimension.Surface AndAlso Not b.IsValid Then b = NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(b)
            If TypeOf a Is NG.GeometryCollection AndAlso a.GetType() Is GetType(NG.GeometryCollection) Then a = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(a)
            If TypeOf b Is NG.GeometryCollection AndAlso b.GetType() Is GetType(NG.GeometryCollection) Then b = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(b)
            Return NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(a, b, op)
        End Function

        Private Sub Flatten(g As NG.Geometry, into As List(Of NG.Geometry))
            If g Is Nothing Then Return
            If TypeOf g Is NG.GeometryCollection Then
                For i As Integer = 0 To g.NumGeometries - 1
                    Flatten(g.GetGeometryN(i), into)
                Next
            ElseIf Not g.IsEmpty Then
                into.Add(g)
            End If
        End Sub

        Friend Function PointOf(g As NG.Geometry, sr As ISpatialReference) As IPoint
            If g Is Nothing OrElse g.IsEmpty Then Return New PointClass With {.SR = sr}
            Return GeometryBase.NewPoint(g.Coordinate.X, g.Coordinate.Y, sr)
        End Function

        ''' <summary>
        ''' A geometry of the dimension asked for (0: multipoint, 1: polyline, 2: polygon) from the
        ''' components of g of that dimension. Polygon rings come out clockwise (exterior) and
        ''' counter-clockwise (holes), closed.
        ''' </summary>
        Friend Function FromNts(g As NG.Geometry, dimension As Integer, sr As ISpatialReference) As GeometryBase
            Dim comps As New List(Of NG.Geometry)
            Flatten(g, comps)
            Dim result As PartsGeometry
            Select Case dimension
                Case 0
                    result = New MultipointClass
                    result.Parts.Add(New List(Of NG.Coordinate))
                    For Each c In comps.OfType(Of NG.Point)()
                        result.Parts(0).Add(New NG.Coordinate(c.X, c.Y))
                    Next
                    If result.Parts(0).Count = 0 Then result.Parts.Clear()
                Case 1
                    result = New PolylineClass
                    For Each l In comps.OfType(Of NG.LineString)()
                        result.Parts.Add(Coords(l.Coordinates).ToList())
                    Next
                Case Else
                    result = New PolygonClass
                    For Each pg In comps.OfType(Of NG.Polygon)()
                        Dim shell = Coords(pg.Shell.Coordinates)
                        If NetTopologySuite.Algorithm.Orientation.IsCCW(shell) Then Array.Reverse(shell)
                        result.Parts.Add(shell.ToList())
                        For Each h In pg.Holes
                            Dim hole = Coords(h.Coordinates)
                            If Not NetTopologySuite.Algorithm.Orientation.IsCCW(hole) Then Array.Reverse(hole)
                            result.Parts.Add(hole.ToList())
                        Next
                    Next
                    result.KnownSimple = True
            End Select
            result.SR = sr
            Return result
        End Function
    End Module

    Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory3
        Public Function CreateESRISpatialReferenceFromPRJFile(prjFile As String) As ISpatialReference Implements ISpatialReferenceFactory.CreateESRISpatialReferenceFromPRJFile
            Return SpatialReferences.FromPrjFile(prjFile)
        End Function
        Public Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            Dim sr = TryCast(SpatialReferences.ByCode(gcsType), IGeographicCoordinateSystem)
            If sr Is Nothing Then Throw New ArgumentException("Code " & gcsType & " is not a geographic coordinate system.")
            Return sr
        End Function
        Public Function CreateProjectedCoordinateSystem(pcsType As Integer) As IProjectedCoordinateSystem Implements ISpatialReferenceFactory.CreateProjectedCoordinateSystem
            Dim sr = TryCast(SpatialReferences.ByCode(pcsType), IProjectedCoordinateSystem)
            If sr Is Nothing Then Throw New ArgumentException("Code " & pcsType & " is not a projected coordinate system.")
            Return sr
        End Function
    End Class

    Public Class SpatialReferenceEnvironmentClass
        Inherits SpatialReferenceEnvironment
    End Class

    ''' <summary>A spatial reference: its well-known text and ProjNET's reading of it (not an ArcObjects type).</summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public MustInherit Class SpatialReferenceBase
        Implements ISpatialReference2, IClone
        Friend CS As ProjNet.CoordinateSystems.CoordinateSystem
        Friend Wkt As String
        Friend SRName As String = "Unknown"
        Friend Code As Integer
        Friend Domain As Double()

        Public ReadOnly Property FactoryCode() As Integer Implements ISpatialReference.FactoryCode
            Get
                Return Code
            End Get
        End Property
        Public ReadOnly Property Name() As String Implements ISpatialReference.Name
            Get
                Return SRName
            End Get
        End Property
        Public Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double) Implements ISpatialReference.SetDomain
            Domain = {XMin, XMax, YMin, YMax}
        End Sub
        Public Function IsXYPrecisionEqual(otherSR As ISpatialReference) As Boolean Implements ISpatialReference2.IsXYPrecisionEqual
            Dim o = TryCast(otherSR, SpatialReferenceBase)
            If o Is Nothing Then Return False
            If Domain Is Nothing OrElse o.Domain Is Nothing Then Return Domain Is Nothing AndAlso o.Domain Is Nothing
            Return Domain.SequenceEqual(o.Domain)
        End Function
        Public Function Clone() As IClone Implements IClone.Clone
            Dim c = DirectCast(MemberwiseClone(), SpatialReferenceBase)
            If Domain IsNot Nothing Then c.Domain = DirectCast(Domain.Clone(), Double())
            Return c
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Return SpatialReferences.SameSystem(Me, TryCast(other, ISpatialReference))
        End Function
    End Class

    Public Class UnknownCoordinateSystem
        Inherits SpatialReferenceBase
        Implements IUnknownCoordinateSystem
    End Class

    Public Class UnknownCoordinateSystemClass
        Inherits UnknownCoordinateSystem
    End Class

    Public Class GeographicCoordinateSystem
        Inherits SpatialReferenceBase
        Implements IGeographicCoordinateSystem
    End Class

    Public Class GeographicCoordinateSystemClass
        Inherits GeographicCoordinateSystem
    End Class

    Public Class ProjectedCoordinateSystem
        Inherits SpatialReferenceBase
        Implements IProjectedCoordinateSystem
    End Class

    Public Class ProjectedCoordinateSystemClass
        Inherits ProjectedCoordinateSystem
    End Class

    ''' <summary>
    ''' Spatial references: .prj well-known text read and written through ProjNET, the EPSG code
    ''' where it is known (an EPSG authority in the text, or WGS 1984 and its UTM zones by name),
    ''' else 0, and reprojection of coordinates.
    ''' </summary>
    Friend Module SpatialReferences

        Friend Function FromCS(cs As ProjNet.CoordinateSystems.CoordinateSystem, wkt As String, Optional name As String = Nothing) As ISpatialReference
            Dim sr As SpatialReferenceBase
            If TypeOf cs Is ProjNet.CoordinateSystems.GeographicCoordinateSystem Then
                sr = New GeographicCoordinateSystemClass
            Else
                sr = New ProjectedCoordinateSystemClass
            End If
            sr.CS = cs
            sr.Wkt = If(wkt, cs.WKT)
            sr.SRName = If(name, cs.Name)
            sr.Code = CodeOf(cs)
            Return sr
        End Function

        Private Function CodeOf(cs As ProjNet.CoordinateSystems.CoordinateSystem) As Integer
            If String.Equals(cs.Authority, "EPSG", StringComparison.OrdinalIgnoreCase) AndAlso cs.AuthorityCode > 0 Then Return CInt(cs.AuthorityCode)
            Dim n = System.Text.RegularExpressions.Regex.Replace(cs.Name.ToUpperInvariant(), "[^A-Z0-9]", "")
            If n = "GCSWGS1984" OrElse n = "WGS1984" OrElse n = "WGS84" Then Return 4326
            Dim m = System.Text.RegularExpressions.Regex.Match(n, "^WGS(1984|84)UTMZONE([0-9]{1,2})([NS])$")
            If m.Success Then Return If(m.Groups(3).Value = "N", 32600, 32700) + CInt(m.Groups(2).Value)
            Return 0
        End Function

        Friend Function Unknown() As ISpatialReference
            Return New UnknownCoordinateSystemClass
        End Function

        Friend Function FromWkt(wkt As String) As ISpatialReference
            If String.IsNullOrWhiteSpace(wkt) Then Return Unknown()
            wkt = wkt.Trim()
            Try
                Dim cs = New ProjNet.CoordinateSystems.CoordinateSystemFactory().CreateFromWkt(wkt)
                If cs IsNot Nothing Then Return FromCS(cs, wkt)
            Catch ex As Exception
            End Try
            ' Text ProjNET cannot read still names a defined system: keep it as it is.
            Dim sr As SpatialReferenceBase = If(wkt.StartsWith("GEOGCS", StringComparison.OrdinalIgnoreCase), DirectCast(New GeographicCoordinateSystemClass, SpatialReferenceBase), New ProjectedCoordinateSystemClass)
            sr.Wkt = wkt
            Dim m = System.Text.RegularExpressions.Regex.Match(wkt, """([^""]*)""")
            sr.SRName = If(m.Success, m.Groups(1).Value, "Unknown")
            Return sr
        End Function

        ''' <summary>
        ''' Reads a .prj file. ArcGIS's own "Coordinate Systems" folder is not installed with the
        ''' stand-in: a file named there that is missing is made from its name where the name is
        ''' WGS 1984 or one of its UTM zones.
        ''' </summary>
        Friend Function FromPrjFile(prjFile As String) As ISpatialReference
            Dim path = StandInPaths.Normalize(prjFile)
            If System.IO.File.Exists(path) Then Return FromWkt(System.IO.File.ReadAllText(path))
            If prjFile.IndexOf("Coordinate Systems", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim n = System.Text.RegularExpressions.Regex.Replace(System.IO.Path.GetFileNameWithoutExtension(path).ToUpperInvariant(), "[^A-Z0-9]", "")
                Dim m = System.Text.RegularExpressions.Regex.Match(n, "^WGS1984UTMZONE([0-9]{1,2})([NS])$")
                If m.Success Then Return ByCode(If(m.Groups(2).Value = "N", 32600, 32700) + CInt(m.Groups(1).Value))
                If n = "WGS1984" Then Return ByCode(4326)
            End If
            Throw New System.IO.FileNotFoundException("The projection file does not exist: " & prjFile, prjFile)
        End Function

        ''' <summary>The systems the program asks for by code: WGS 1984 (4326) and its UTM zones (326nn, 327nn).</summary>
        Friend Function ByCode(code As Integer) As ISpatialReference
            If code = 4326 Then Return FromCS(ProjNet.CoordinateSystems.GeographicCoordinateSystem.WGS84, Nothing, "GCS_WGS_1984")
            If (code > 32600 AndAlso code <= 32660) OrElse (code > 32700 AndAlso code <= 32760) Then
                Dim north = code < 32700
                Return FromCS(ProjNet.CoordinateSystems.ProjectedCoordinateSystem.WGS84_UTM(code Mod 100, north), Nothing, "WGS_1984_UTM_Zone_" & (code Mod 100) & If(north, "N", "S"))
            End If
            Throw New ArgumentException("The stand-in does not know the coordinate system with code " & code & ".")
        End Function

        ''' <summary>The well-known text to write to a .prj, or Nothing for an unknown system.</summary>
        Friend Function WktOf(sr As ISpatialReference) As String
            Dim b = TryCast(sr, SpatialReferenceBase)
            If b Is Nothing OrElse TypeOf b Is UnknownCoordinateSystem Then Return Nothing
            Return b.Wkt
        End Function

        Friend Function SameSystem(a As ISpatialReference, b As ISpatialReference) As Boolean
            Dim x = TryCast(a, SpatialReferenceBase), y = TryCast(b, SpatialReferenceBase)
            If x Is Nothing OrElse y Is Nothing Then Return x Is y
            If TypeOf x Is UnknownCoordinateSystem OrElse TypeOf y Is UnknownCoordinateSystem Then Return TypeOf x Is UnknownCoordinateSystem AndAlso TypeOf y Is UnknownCoordinateSystem
            If x.CS IsNot Nothing AndAlso y.CS IsNot Nothing Then Return x.CS.EqualParams(y.CS)
            Return x.Wkt = y.Wkt
        End Function

        ''' <summary>Moves the geometry's vertices into the target system (where both are known) and gives it that system.</summary>
        Friend Sub ProjectGeometry(g As GeometryBase, target As ISpatialReference)
            Dim src = TryCast(g.SR, SpatialReferenceBase), dst = TryCast(target, SpatialReferenceBase)
            If src IsNot Nothing AndAlso dst IsNot Nothing AndAlso src.CS IsNot Nothing AndAlso dst.CS IsNot Nothing AndAlso Not SameSystem(src, dst) Then
                Dim t = New ProjNet.CoordinateSystems.Transformations.CoordinateTransformationFactory().CreateFromCoordinateSystems(src.CS, dst.CS).MathTransform
                g.MapVertices(Function(c)
                                  Dim r = t.Transform(New Double() {c.X, c.Y})
                                  Return New NG.Coordinate(r(0), r(1))
                              End Function)
            End If
            g.SR = target
        End Sub
    End Module
End Namespace
