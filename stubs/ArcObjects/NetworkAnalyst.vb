' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.NetworkAnalyst): the types and members the program calls.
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
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem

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

    Public Class NAClassLoader
        Implements INAClassLoader
        Public Property Locator() As INALocator Implements INAClassLoader.Locator
            Get
                Throw NotYet()
            End Get
            Set(newValue As INALocator)
                Throw NotYet()
            End Set
        End Property
    End Class

    Public Class NAClassLoaderClass
        Inherits NAClassLoader
    End Class

    Public Class NALocation
        Implements INALocation
    End Class

    Public Class NALocationClass
        Inherits NALocation
    End Class

    Public Class NAServiceAreaSolver
        Implements INASolver, INAServiceAreaSolver, INASolverSettings
        Public Function CreateContext(DENetworkDataset As IDENetworkDataset, contextName As String) As INAContext Implements INASolver.CreateContext
            Throw NotYet()
        End Function
        Public Sub UpdateContext(NAContext As INAContext, DENetworkDataset As IDENetworkDataset, messages As IGPMessages) Implements INASolver.UpdateContext
            Throw NotYet()
        End Sub
        Public Function Solve(NAContext As INAContext, messages As IGPMessages, trackCancel As Object) As Boolean Implements INASolver.Solve
            Throw NotYet()
        End Function
        Public Property DefaultBreaks() As IDoubleArray Implements INAServiceAreaSolver.DefaultBreaks
            Get
                Throw NotYet()
            End Get
            Set(newValue As IDoubleArray)
                Throw NotYet()
            End Set
        End Property
        Public Property OutputLines() As esriNAOutputLineType Implements INAServiceAreaSolver.OutputLines
            Get
                Throw NotYet()
            End Get
            Set(newValue As esriNAOutputLineType)
                Throw NotYet()
            End Set
        End Property
        Public Property OutputPolygons() As esriNAOutputPolygonType Implements INAServiceAreaSolver.OutputPolygons
            Get
                Throw NotYet()
            End Get
            Set(newValue As esriNAOutputPolygonType)
                Throw NotYet()
            End Set
        End Property
        Public Property OverlapLines() As Boolean Implements INAServiceAreaSolver.OverlapLines
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property SplitLinesAtBreaks() As Boolean Implements INAServiceAreaSolver.SplitLinesAtBreaks
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property TravelDirection() As esriNATravelDirection Implements INAServiceAreaSolver.TravelDirection
            Get
                Throw NotYet()
            End Get
            Set(newValue As esriNATravelDirection)
                Throw NotYet()
            End Set
        End Property
        Public Property RestrictionAttributeNames() As IStringArray Implements INASolverSettings.RestrictionAttributeNames
            Get
                Throw NotYet()
            End Get
            Set(newValue As IStringArray)
                Throw NotYet()
            End Set
        End Property
        Public Property MaxValueForHierarchy(Index As Integer) As Integer Implements INASolverSettings.MaxValueForHierarchy
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property NumTransitionToHierarchy(Index As Integer) As Integer Implements INASolverSettings.NumTransitionToHierarchy
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property ImpedanceAttributeName() As String Implements INASolverSettings.ImpedanceAttributeName
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Property RestrictUTurns() As esriNetworkForwardStarBacktrack Implements INASolverSettings.RestrictUTurns
            Get
                Throw NotYet()
            End Get
            Set(newValue As esriNetworkForwardStarBacktrack)
                Throw NotYet()
            End Set
        End Property
        Public Property UseHierarchy() As Boolean Implements INASolverSettings.UseHierarchy
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property HierarchyAttributeName() As String Implements INASolverSettings.HierarchyAttributeName
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Property HierarchyLevelCount() As Integer Implements INASolverSettings.HierarchyLevelCount
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property AccumulateAttributeNames() As IStringArray Implements INASolverSettings.AccumulateAttributeNames
            Get
                Throw NotYet()
            End Get
            Set(newValue As IStringArray)
                Throw NotYet()
            End Set
        End Property
    End Class

    Public Class NAServiceAreaSolverClass
        Inherits NAServiceAreaSolver
    End Class

    Public Class NARouteSolver
        Implements INASolver, INARouteSolver, INASolverSettings
        Public Function CreateContext(DENetworkDataset As IDENetworkDataset, contextName As String) As INAContext Implements INASolver.CreateContext
            Throw NotYet()
        End Function
        Public Sub UpdateContext(NAContext As INAContext, DENetworkDataset As IDENetworkDataset, messages As IGPMessages) Implements INASolver.UpdateContext
            Throw NotYet()
        End Sub
        Public Function Solve(NAContext As INAContext, messages As IGPMessages, trackCancel As Object) As Boolean Implements INASolver.Solve
            Throw NotYet()
        End Function
        Public Property OutputLines() As esriNAOutputLineType Implements INARouteSolver.OutputLines
            Get
                Throw NotYet()
            End Get
            Set(newValue As esriNAOutputLineType)
                Throw NotYet()
            End Set
        End Property
        Public Property CreateTraversalResult() As Boolean Implements INARouteSolver.CreateTraversalResult
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property UseTimeWindows() As Boolean Implements INARouteSolver.UseTimeWindows
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property FindBestSequence() As Boolean Implements INARouteSolver.FindBestSequence
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property PreserveFirstStop() As Boolean Implements INARouteSolver.PreserveFirstStop
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property PreserveLastStop() As Boolean Implements INARouteSolver.PreserveLastStop
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property RestrictionAttributeNames() As IStringArray Implements INASolverSettings.RestrictionAttributeNames
            Get
                Throw NotYet()
            End Get
            Set(newValue As IStringArray)
                Throw NotYet()
            End Set
        End Property
        Public Property MaxValueForHierarchy(Index As Integer) As Integer Implements INASolverSettings.MaxValueForHierarchy
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property NumTransitionToHierarchy(Index As Integer) As Integer Implements INASolverSettings.NumTransitionToHierarchy
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property ImpedanceAttributeName() As String Implements INASolverSettings.ImpedanceAttributeName
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Property RestrictUTurns() As esriNetworkForwardStarBacktrack Implements INASolverSettings.RestrictUTurns
            Get
                Throw NotYet()
            End Get
            Set(newValue As esriNetworkForwardStarBacktrack)
                Throw NotYet()
            End Set
        End Property
        Public Property UseHierarchy() As Boolean Implements INASolverSettings.UseHierarchy
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property HierarchyAttributeName() As String Implements INASolverSettings.HierarchyAttributeName
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Property HierarchyLevelCount() As Integer Implements INASolverSettings.HierarchyLevelCount
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property AccumulateAttributeNames() As IStringArray Implements INASolverSettings.AccumulateAttributeNames
            Get
                Throw NotYet()
            End Get
            Set(newValue As IStringArray)
                Throw NotYet()
            End Set
        End Property
    End Class

    Public Class NARouteSolverClass
        Inherits NARouteSolver
    End Class
End Namespace
