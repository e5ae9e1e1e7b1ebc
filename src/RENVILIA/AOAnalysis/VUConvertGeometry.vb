' Provides geometry interface casts and a polygon-to-polyline conversion built on ArcObjects
' geometry collections. PolygonToPolyline copies each part of the polygon into a new Path and adds
' it to an output Polyline, so a polygon with two rings yields a polyline with two paths. Each
' method sets the global error flag on failure and, when not debugging, rethrows.
Option Strict Off
Option Explicit On 

Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

	Friend Class VUConvertGeometry

		'Convert a polygon geometry to a point collection
		Friend Function PolygonToPointCollection(ByRef pPoly As IPolygon) As IPointCollection
			Try
				Return CType(pPoly, IPointCollection)
			Catch ex As Exception
				G_ERROR = True
				If G_DEBUG = True Then
					ShowErrorMessage(ex)
				Else
					Throw
				End If
			End Try
			
		End Function
		
		'Convert a polyline geometry to a point collection
		Friend Function PolyLineToPointCollection(ByRef pPLine As IPolyline) As IPointCollection
			Try
				Return CType(pPLine, IPointCollection)
			Catch ex As Exception
				G_ERROR = True
				If G_DEBUG = True Then
					ShowErrorMessage(ex)
				Else
					Throw
				End If
			End Try
		End Function
		
		'Convert a polygon to a polyline
		Friend Function PolygonToPolyline(ByRef pPoly As IPolygon4) As IPolyline
			Dim i As Integer
			Dim pGeoCol As IGeometryCollection
			Dim pPLine As IPolyline
			Dim pPts, pPtsTemp As IPointCollection
			Dim pGeoColOut As IGeometryCollection = New Polyline
			Try
				pGeoCol = CType(pPoly, IGeometryCollection)
				For i = 0 To (pGeoCol.GeometryCount - 1)
					pPtsTemp = CType(pGeoCol.Geometry(i), IPointCollection)
					' Each ring's points go into a fresh Path, so the output holds paths rather
					' than rings.
					pPts = New Path
					pPts.AddPointCollection(pPtsTemp)
					pGeoColOut.AddGeometry(CType(pPts, IGeometry))
				Next i
				pPLine = CType(pGeoColOut, IPolyline)
			Catch ex As Exception
				G_ERROR = True
				If G_DEBUG = True Then
					ShowErrorMessage(ex)
				Else
					Throw
				End If
			End Try
			' If a caught exception is shown in debug mode, pPLine was never assigned and Nothing
			' is returned.
			Return pPLine
		End Function
		
	End Class

End Namespace
