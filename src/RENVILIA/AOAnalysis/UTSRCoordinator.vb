' Compares a raster spatial reference with a vector one, then projects geometries from the
' vector's system into the raster's. SetRasterVectorSpatialReferences must be called first. It
' records whether either reference is missing or unknown and whether their factory codes differ.
' When both references are present, it also stores them and sets Level to 1. ProjectGeometry reads
' these flags, which are only ever set to True, so a later call cannot clear them.
Option Strict On
Option Explicit On

Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

    Friend Class UTSRCoordinator

#Region "Class Member Variables"

        ''' <summary>
        ''' Index 0 holds the raster reference and index 1 the vector reference.
        ''' </summary>
        Private pSR() As ISpatialReference
        Private sName() As String
        Private Cnt As Integer = 0
        Private IndexTarget As Integer = 0
        Private bTargetLocked As Boolean = False

        Private bUnknown As Boolean = False
        Private bDifferent As Boolean = False
        ''' <summary>
        ''' Stays -1 until two non-null references are stored; ProjectGeometry projects only at 1.
        ''' </summary>
        Private Level As Integer = -1

#End Region

#Region "Class Constructor"

        Friend Sub New()
            ReDim pSR(1)
            ReDim sName(1)
        End Sub

#End Region

        Friend Sub SetRasterVectorSpatialReferences(ByVal pSRRaster As ISpatialReference, ByVal pSRVector As ISpatialReference)
            'Identify that there is atleast one unknown coordinate system
            If pSRRaster Is Nothing Or pSRVector Is Nothing Then
                bUnknown = True
            Else
                If TypeOf pSRRaster Is UnknownCoordinateSystem Or TypeOf pSRVector Is UnknownCoordinateSystem Then
                    bUnknown = True
                End If
                'Identify if the spatial references are different
                If pSRRaster.FactoryCode <> pSRVector.FactoryCode Then
                    bDifferent = True
                End If
                pSR(0) = pSRRaster
                pSR(1) = pSRVector
                Level = 1
            End If
        End Sub

        Friend ReadOnly Property HasUnknownCoordinateSystems() As Boolean
            Get
                HasUnknownCoordinateSystems = bUnknown
            End Get
        End Property

        Friend ReadOnly Property ProjectionsDifferent() As Boolean
            Get
                ProjectionsDifferent = bDifferent
            End Get
        End Property

        ''' <summary>
        ''' Returns False for missing or unknown references. Returns True with the geometry
        ''' untouched when the codes match. Otherwise it projects the geometry in place into the
        ''' raster's system.
        ''' </summary>
        Friend Function ProjectGeometry(ByRef pGeom As IGeometry) As Boolean
            If bUnknown = True Then
                ProjectGeometry = False
                Exit Function

            End If
            If bDifferent = False Then
                ProjectGeometry = True
                Exit Function
            End If
            Select Case Level
                Case 1
                    ' The vector reference is assigned first so that Project knows which system
                    ' the coordinates start in.
                    pGeom.SpatialReference = pSR(1)
                    pGeom.Project(pSR(0))
                    ProjectGeometry = True
                Case Else
                    ProjectGeometry = False
            End Select
        End Function

    End Class

End Namespace
