' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Geometry): the types and members the program calls.
' Members not yet given their behaviour throw NotImplementedException (see README).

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

    Public Class Point
        Implements IPoint, IClone, IRelationalOperator, ITopologicalOperator4, ITransform2D, IProximityOperator
        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw NotYet()
        End Sub
        Public Property X() As Double Implements IPoint.X
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
        Public Property Y() As Double Implements IPoint.Y
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
        Public Sub PutCoords(X As Double, Y As Double) Implements IPoint.PutCoords
            Throw NotYet()
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Throw NotYet()
        End Function
        Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Throw NotYet()
        End Function
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Throw NotYet()
        End Function
        Public Function Buffer(distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Throw NotYet()
        End Function
        Public Function Union(other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Throw NotYet()
        End Function
        Public Property IsKnownSimple() As Boolean Implements ITopologicalOperator.IsKnownSimple, ITopologicalOperator2.IsKnownSimple
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            Throw NotYet()
        End Sub
        Public Function Difference(other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Throw NotYet()
        End Function
        Public ReadOnly Property Boundary() As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Throw NotYet()
            End Get
        End Property
        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Throw NotYet()
        End Function
        Public Function Cut2(cutter As IPolyline) As IGeometryCollection Implements ITopologicalOperator4.Cut2
            Throw NotYet()
        End Function
        Public Sub Rotate(Origin As IPoint, rotationAngle As Double) Implements ITransform2D.Rotate
            Throw NotYet()
        End Sub
        Public Sub Move(dx As Double, dy As Double) Implements ITransform2D.Move
            Throw NotYet()
        End Sub
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Throw NotYet()
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Throw NotYet()
        End Function
    End Class

    Public Class PointClass
        Inherits Point
    End Class

    Public Class Envelope
        Implements IEnvelope, IClone, IRelationalOperator, IProximityOperator
        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw NotYet()
        End Sub
        Public Property XMin() As Double Implements IEnvelope.XMin
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
        Public Property XMax() As Double Implements IEnvelope.XMax
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
        Public Property YMin() As Double Implements IEnvelope.YMin
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
        Public Property YMax() As Double Implements IEnvelope.YMax
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
        Public Property LowerLeft() As IPoint Implements IEnvelope.LowerLeft
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Property UpperRight() As IPoint Implements IEnvelope.UpperRight
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Property Width() As Double Implements IEnvelope.Width
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
        Public Property Height() As Double Implements IEnvelope.Height
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
        Public Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double) Implements IEnvelope.PutCoords
            Throw NotYet()
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Throw NotYet()
        End Function
        Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Throw NotYet()
        End Function
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Throw NotYet()
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Throw NotYet()
        End Function
    End Class

    Public Class EnvelopeClass
        Inherits Envelope
    End Class

    Public Class Multipoint
        Implements IMultipoint, IPointCollection, IGeometryCollection, IClone, IRelationalOperator, ITopologicalOperator4, ITransform2D, IProximityOperator
        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw NotYet()
        End Sub
        Public Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Throw NotYet()
        End Sub
        Public ReadOnly Property PointCount() As Integer Implements IPointCollection.PointCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Point(i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddPointCollection(newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            Throw NotYet()
        End Sub
        Public ReadOnly Property Geometry(Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Throw NotYet()
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Throw NotYet()
        End Function
        Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Throw NotYet()
        End Function
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Throw NotYet()
        End Function
        Public Function Buffer(distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Throw NotYet()
        End Function
        Public Function Union(other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Throw NotYet()
        End Function
        Public Property IsKnownSimple() As Boolean Implements ITopologicalOperator.IsKnownSimple, ITopologicalOperator2.IsKnownSimple
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            Throw NotYet()
        End Sub
        Public Function Difference(other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Throw NotYet()
        End Function
        Public ReadOnly Property Boundary() As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Throw NotYet()
            End Get
        End Property
        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Throw NotYet()
        End Function
        Public Function Cut2(cutter As IPolyline) As IGeometryCollection Implements ITopologicalOperator4.Cut2
            Throw NotYet()
        End Function
        Public Sub Rotate(Origin As IPoint, rotationAngle As Double) Implements ITransform2D.Rotate
            Throw NotYet()
        End Sub
        Public Sub Move(dx As Double, dy As Double) Implements ITransform2D.Move
            Throw NotYet()
        End Sub
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Throw NotYet()
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Throw NotYet()
        End Function
    End Class

    Public Class MultipointClass
        Inherits Multipoint
    End Class

    Public Class Polyline
        Implements IPolyline, IPointCollection, IGeometryCollection, ISegmentCollection, IClone, IRelationalOperator, ITopologicalOperator4, ITransform2D, IProximityOperator
        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw NotYet()
        End Sub
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Sub SimplifyNetwork() Implements IPolyline.SimplifyNetwork
            Throw NotYet()
        End Sub
        Public Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Throw NotYet()
        End Sub
        Public ReadOnly Property PointCount() As Integer Implements IPointCollection.PointCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Point(i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddPointCollection(newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            Throw NotYet()
        End Sub
        Public ReadOnly Property Geometry(Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Throw NotYet()
        End Sub
        Public ReadOnly Property Segment(Index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property SegmentCount() As Integer Implements ISegmentCollection.SegmentCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            Throw NotYet()
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Throw NotYet()
        End Function
        Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Throw NotYet()
        End Function
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Throw NotYet()
        End Function
        Public Function Buffer(distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Throw NotYet()
        End Function
        Public Function Union(other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Throw NotYet()
        End Function
        Public Property IsKnownSimple() As Boolean Implements ITopologicalOperator.IsKnownSimple, ITopologicalOperator2.IsKnownSimple
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            Throw NotYet()
        End Sub
        Public Function Difference(other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Throw NotYet()
        End Function
        Public ReadOnly Property Boundary() As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Throw NotYet()
            End Get
        End Property
        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Throw NotYet()
        End Function
        Public Function Cut2(cutter As IPolyline) As IGeometryCollection Implements ITopologicalOperator4.Cut2
            Throw NotYet()
        End Function
        Public Sub Rotate(Origin As IPoint, rotationAngle As Double) Implements ITransform2D.Rotate
            Throw NotYet()
        End Sub
        Public Sub Move(dx As Double, dy As Double) Implements ITransform2D.Move
            Throw NotYet()
        End Sub
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Throw NotYet()
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Throw NotYet()
        End Function
    End Class

    Public Class PolylineClass
        Inherits Polyline
    End Class

    Public Class Polygon
        Implements IPolygon4, IArea, IPointCollection, IGeometryCollection, ISegmentCollection, IClone, IRelationalOperator, ITopologicalOperator4, ITransform2D, IProximityOperator
        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw NotYet()
        End Sub
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Sub SimplifyPreserveFromTo() Implements IPolygon.SimplifyPreserveFromTo
            Throw NotYet()
        End Sub
        Public Sub Close() Implements IPolygon.Close
            Throw NotYet()
        End Sub
        Public ReadOnly Property InteriorRingCount(exteriorRing As IRing) As Integer Implements IPolygon.InteriorRingCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property ExteriorRingCount() As Integer Implements IPolygon.ExteriorRingCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub QueryExteriorRings(ByRef exteriorRings As IRing) Implements IPolygon.QueryExteriorRings
            Throw NotYet()
        End Sub
        Public Sub QueryInteriorRings(exteriorRing As IRing, ByRef interiorRings As IRing) Implements IPolygon.QueryInteriorRings
            Throw NotYet()
        End Sub
        Public ReadOnly Property ExteriorRingBag() As IGeometryBag Implements IPolygon4.ExteriorRingBag
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property OutermostComponentBag() As IGeometryBag Implements IPolygon4.OutermostComponentBag
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property ConnectedComponentBag() As IGeometryBag Implements IPolygon4.ConnectedComponentBag
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property InteriorRingBag(exteriorRing As IRing) As IGeometryBag Implements IPolygon4.InteriorRingBag
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Area() As Double Implements IArea.Area
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Centroid() As IPoint Implements IArea.Centroid
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property LabelPoint() As IPoint Implements IArea.LabelPoint
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub QueryCentroid(Centroid As IPoint) Implements IArea.QueryCentroid
            Throw NotYet()
        End Sub
        Public Sub QueryLabelPoint(LabelPoint As IPoint) Implements IArea.QueryLabelPoint
            Throw NotYet()
        End Sub
        Public Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Throw NotYet()
        End Sub
        Public ReadOnly Property PointCount() As Integer Implements IPointCollection.PointCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Point(i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddPointCollection(newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            Throw NotYet()
        End Sub
        Public ReadOnly Property Geometry(Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Throw NotYet()
        End Sub
        Public ReadOnly Property Segment(Index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property SegmentCount() As Integer Implements ISegmentCollection.SegmentCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            Throw NotYet()
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Throw NotYet()
        End Function
        Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Throw NotYet()
        End Function
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Throw NotYet()
        End Function
        Public Function Buffer(distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Throw NotYet()
        End Function
        Public Function Union(other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Throw NotYet()
        End Function
        Public Property IsKnownSimple() As Boolean Implements ITopologicalOperator.IsKnownSimple, ITopologicalOperator2.IsKnownSimple
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            Throw NotYet()
        End Sub
        Public Function Difference(other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Throw NotYet()
        End Function
        Public ReadOnly Property Boundary() As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Throw NotYet()
            End Get
        End Property
        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Throw NotYet()
        End Function
        Public Function Cut2(cutter As IPolyline) As IGeometryCollection Implements ITopologicalOperator4.Cut2
            Throw NotYet()
        End Function
        Public Sub Rotate(Origin As IPoint, rotationAngle As Double) Implements ITransform2D.Rotate
            Throw NotYet()
        End Sub
        Public Sub Move(dx As Double, dy As Double) Implements ITransform2D.Move
            Throw NotYet()
        End Sub
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Throw NotYet()
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Throw NotYet()
        End Function
    End Class

    Public Class PolygonClass
        Inherits Polygon
    End Class

    Public Class Path
        Implements IPath, IPointCollection, ISegmentCollection, IClone, ITransform2D, IProximityOperator
        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw NotYet()
        End Sub
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Throw NotYet()
        End Sub
        Public ReadOnly Property PointCount() As Integer Implements IPointCollection.PointCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Point(i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddPointCollection(newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            Throw NotYet()
        End Sub
        Public ReadOnly Property Segment(Index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property SegmentCount() As Integer Implements ISegmentCollection.SegmentCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            Throw NotYet()
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
        Public Sub Rotate(Origin As IPoint, rotationAngle As Double) Implements ITransform2D.Rotate
            Throw NotYet()
        End Sub
        Public Sub Move(dx As Double, dy As Double) Implements ITransform2D.Move
            Throw NotYet()
        End Sub
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Throw NotYet()
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Throw NotYet()
        End Function
    End Class

    Public Class PathClass
        Inherits Path
    End Class

    Public Class Ring
        Implements IRing, IArea, IPointCollection, ISegmentCollection, IClone, ITransform2D, IProximityOperator, IRelationalOperator
        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw NotYet()
        End Sub
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property Area() As Double Implements IArea.Area
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Centroid() As IPoint Implements IArea.Centroid
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property LabelPoint() As IPoint Implements IArea.LabelPoint
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub QueryCentroid(Centroid As IPoint) Implements IArea.QueryCentroid
            Throw NotYet()
        End Sub
        Public Sub QueryLabelPoint(LabelPoint As IPoint) Implements IArea.QueryLabelPoint
            Throw NotYet()
        End Sub
        Public Sub AddPoint(inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Throw NotYet()
        End Sub
        Public ReadOnly Property PointCount() As Integer Implements IPointCollection.PointCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Point(i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddPointCollection(newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            Throw NotYet()
        End Sub
        Public ReadOnly Property Segment(Index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property SegmentCount() As Integer Implements ISegmentCollection.SegmentCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddSegment(inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            Throw NotYet()
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
        Public Sub Rotate(Origin As IPoint, rotationAngle As Double) Implements ITransform2D.Rotate
            Throw NotYet()
        End Sub
        Public Sub Move(dx As Double, dy As Double) Implements ITransform2D.Move
            Throw NotYet()
        End Sub
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Throw NotYet()
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Throw NotYet()
        End Function
        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Throw NotYet()
        End Function
        Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Throw NotYet()
        End Function
    End Class

    Public Class RingClass
        Inherits Ring
    End Class

    Public Class Line
        Implements ILine, IClone, IProximityOperator
        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw NotYet()
        End Sub
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
        Public Function ReturnDistance(other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Throw NotYet()
        End Function
        Public Function ReturnNearestPoint(p As IPoint, extension As esriSegmentExtension) As IPoint Implements IProximityOperator.ReturnNearestPoint
            Throw NotYet()
        End Function
    End Class

    Public Class LineClass
        Inherits Line
    End Class

    Public Class EllipticArc
        Implements IEllipticArc, IConstructEllipticArc, IClone
        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw NotYet()
        End Sub
        Public ReadOnly Property Length() As Double Implements ICurve.Length
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property FromPoint() As IPoint Implements ICurve.FromPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Property ToPoint() As IPoint Implements ICurve.ToPoint
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPoint)
                Throw NotYet()
            End Set
        End Property
        Public Sub ConstructEnvelope(boundingEnvelope As IEnvelope) Implements IConstructEllipticArc.ConstructEnvelope
            Throw NotYet()
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
    End Class

    Public Class EllipticArcClass
        Inherits EllipticArc
    End Class

    Public Class GeometryBag
        Implements IGeometryBag, IGeometryCollection, IEnumGeometry, IClone, ITopologicalOperator
        Public ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property IsEmpty() As Boolean Implements IGeometry.IsEmpty
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Throw NotYet()
        End Sub
        Public ReadOnly Property Geometry(Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            Throw NotYet()
        End Sub
        Public Function [Next]() As IGeometry Implements IEnumGeometry.[Next]
            Throw NotYet()
        End Function
        Public ReadOnly Property Count() As Integer Implements IEnumGeometry.Count
            Get
                Throw NotYet()
            End Get
        End Property
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Throw NotYet()
        End Function
        Public Function Buffer(distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Throw NotYet()
        End Function
        Public Function Union(other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Throw NotYet()
        End Function
        Public ReadOnly Property IsKnownSimple() As Boolean Implements ITopologicalOperator.IsKnownSimple
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            Throw NotYet()
        End Sub
        Public Function Difference(other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Throw NotYet()
        End Function
        Public ReadOnly Property Boundary() As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Throw NotYet()
            End Get
        End Property
        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Throw NotYet()
        End Function
    End Class

    Public Class GeometryBagClass
        Inherits GeometryBag
    End Class

    Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory3
        Public Function CreateESRISpatialReferenceFromPRJFile(prjFile As String) As ISpatialReference Implements ISpatialReferenceFactory.CreateESRISpatialReferenceFromPRJFile
            Throw NotYet()
        End Function
        Public Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            Throw NotYet()
        End Function
        Public Function CreateProjectedCoordinateSystem(pcsType As Integer) As IProjectedCoordinateSystem Implements ISpatialReferenceFactory.CreateProjectedCoordinateSystem
            Throw NotYet()
        End Function
    End Class

    Public Class SpatialReferenceEnvironmentClass
        Inherits SpatialReferenceEnvironment
    End Class

    Public Class UnknownCoordinateSystem
        Implements IUnknownCoordinateSystem, ISpatialReference2, IClone
        Public ReadOnly Property FactoryCode() As Integer Implements ISpatialReference.FactoryCode
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Name() As String Implements ISpatialReference.Name
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double) Implements ISpatialReference.SetDomain
            Throw NotYet()
        End Sub
        Public Function IsXYPrecisionEqual(otherSR As ISpatialReference) As Boolean Implements ISpatialReference2.IsXYPrecisionEqual
            Throw NotYet()
        End Function
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
    End Class

    Public Class UnknownCoordinateSystemClass
        Inherits UnknownCoordinateSystem
    End Class

    Public Class GeographicCoordinateSystem
        Implements IGeographicCoordinateSystem, ISpatialReference2, IClone
        Public ReadOnly Property FactoryCode() As Integer Implements ISpatialReference.FactoryCode
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Name() As String Implements ISpatialReference.Name
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double) Implements ISpatialReference.SetDomain
            Throw NotYet()
        End Sub
        Public Function IsXYPrecisionEqual(otherSR As ISpatialReference) As Boolean Implements ISpatialReference2.IsXYPrecisionEqual
            Throw NotYet()
        End Function
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
    End Class

    Public Class GeographicCoordinateSystemClass
        Inherits GeographicCoordinateSystem
    End Class

    Public Class ProjectedCoordinateSystem
        Implements IProjectedCoordinateSystem, ISpatialReference2, IClone
        Public ReadOnly Property FactoryCode() As Integer Implements ISpatialReference.FactoryCode
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Name() As String Implements ISpatialReference.Name
            Get
                Throw NotYet()
            End Get
        End Property
        Public Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double) Implements ISpatialReference.SetDomain
            Throw NotYet()
        End Sub
        Public Function IsXYPrecisionEqual(otherSR As ISpatialReference) As Boolean Implements ISpatialReference2.IsXYPrecisionEqual
            Throw NotYet()
        End Function
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
    End Class

    Public Class ProjectedCoordinateSystemClass
        Inherits ProjectedCoordinateSystem
    End Class
End Namespace
