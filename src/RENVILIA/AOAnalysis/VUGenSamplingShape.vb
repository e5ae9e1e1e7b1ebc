Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Builds a sampling polygon centred on the reference point. Dimension1 is the half-width and
''' Dimension2 the half-height, both defaulting to 1, with no rotation by default.
''' </summary>
Friend Class VUGenSamplingShape

#Region " Declarations "
    ''' <summary>
    ''' Keeps the caller's point object, not a copy of its coordinates. Changes made to that object
    ''' show up in the next GetShape. It must be set before GetShape.
    ''' </summary>
    Private pPnt As ESRI.ArcGIS.Geometry.IPoint
    Dim dX As Double = 1
    Dim dY As Double = 1
    Dim dR As Double = 0
    Private pShape As ModVectorTools.SE_POLYGON_SHAPE
#End Region

#Region " Properties "
    Friend Sub SetReferencePoint(ByVal pReferencePoint As ESRI.ArcGIS.Geometry.IPoint)
        pPnt = pReferencePoint
    End Sub
    Friend Property Dimension1() As Double
        Get
            Return dX
        End Get
        Set(ByVal Value As Double)
            ' Zero and negative values are ignored, and the previous size is kept.
            If Value > 0 Then dX = Value
        End Set
    End Property
    Friend Property Dimension2() As Double
        Get
            Return dY
        End Get
        Set(ByVal Value As Double)
            If Value > 0 Then dY = Value
        End Set
    End Property
    'This property takes Degrees
    Friend WriteOnly Property RotationDegrees() As Double
        Set(ByVal Value As Double)
            ' Rotation is always stored in radians. Setting either rotation property replaces the
            ' other.
            dR = ModVectorTools.DegreesToRadians(Value)
        End Set
    End Property
    'This property takes radians
    Friend WriteOnly Property RotationRadians() As Double
        Set(ByVal Value As Double)
            dR = Value
        End Set
    End Property
    Friend WriteOnly Property SetShape() As ModVectorTools.SE_POLYGON_SHAPE
        Set(ByVal Value As ModVectorTools.SE_POLYGON_SHAPE)
            pShape = Value
        End Set
    End Property
#End Region

#Region " GetShape Function "
    '
    ' Name:        GetShape
    '
    ' Description: Returns a polygon geometry (IPolygon) Class
    '
    ' Return - IPolygon
    '
    Friend Function GetShape() As ESRI.ArcGIS.Geometry.IGeometry
        'Local variables for creating feature
        Dim pPoly As ESRI.ArcGIS.Geometry.IPolygon = Nothing
        Dim pPnts As ESRI.ArcGIS.Geometry.IPoint
        Dim GoodPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim pPC As ESRI.ArcGIS.Geometry.IPointCollection

        'Initialize objects and variables
        'Create the point geometries
        GoodPnt = New ESRI.ArcGIS.Geometry.Point
        pPnts = New ESRI.ArcGIS.Geometry.Point
        'Create a polygon geometry
        pPoly = New ESRI.ArcGIS.Geometry.Polygon
        ' Same polygon object seen as a point collection. Points added here build pPoly.
        pPC = pPoly
        Try
            'Interpretering a user selected and defined Feature Shape
            'Create the Shape to be intersected with the other polygon
            'This routine could be made into public module, that returns
            'a polygon to the caller
            Select Case pShape
                Case ModVectorTools.SE_POLYGON_SHAPE.CIRCLE


                    Dim pBufferOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
                    pBufferOp = pPnt
                    ' Radius is Dimension1; Dimension2 and rotation do not apply to a circle.
                    Return pBufferOp.Buffer(dX)

                Case ModVectorTools.SE_POLYGON_SHAPE.DIAMOND
                    'Create the 4 points in diamond shape
                    'Return the polygon
                    'Create first perimeter point
                    GoodPnt.X = pPnt.X
                    GoodPnt.Y = pPnt.Y - dY
                    pPC.AddPoint(GoodPnt)
                    'Create first side point
                    pPnts.X = pPnt.X + dX
                    pPnts.Y = pPnt.Y
                    pPC.AddPoint(pPnts)
                    pPnts.X = pPnt.X
                    pPnts.Y = pPnt.Y + dY
                    pPC.AddPoint(pPnts)
                    pPnts.X = pPnt.X - dX
                    pPnts.Y = pPnt.Y
                    pPC.AddPoint(pPnts)

                    'Close the polygon to the first perimter point
                    pPC.AddPoint(GoodPnt)
                    pPoly.Close()
                    ' Simplified before rotating, so the rotation works on the finished ring.
                    pPoly.SimplifyPreserveFromTo()
                    'Rotate as needed
                    If dR <> 0 Then
                        Dim pTransPoly As ESRI.ArcGIS.Geometry.ITransform2D
                        pTransPoly = pPoly
                        pTransPoly.Rotate(pPnt, dR)
                    End If
                    Return pPoly
                    '
                Case ModVectorTools.SE_POLYGON_SHAPE.ELLIPSE

                    'Create the Ellipse shape
                    'Return the polygon
                    Dim pCirEnv As ESRI.ArcGIS.Geometry.IEnvelope
                    Dim pEllArc As ESRI.ArcGIS.Geometry.IConstructEllipticArc
                    Dim pSegCol As ESRI.ArcGIS.Geometry.ISegmentCollection
                    Dim pTransPoly As ESRI.ArcGIS.Geometry.ITransform2D
                    'The ellipse is built from an elliptic arc constructed
                    'from the envelope around the reference point.
                    '
                    pCirEnv = New ESRI.ArcGIS.Geometry.Envelope
                    ' Envelope is 2 x Dimension1 wide and 2 x Dimension2 tall. For example, 10 and
                    ' 5 give an ellipse 20 across and 10 high.
                    pCirEnv.PutCoords((pPnt.X - dX), (pPnt.Y - dY), (pPnt.X + dX), (pPnt.Y + dY))
                    pEllArc = New ESRI.ArcGIS.Geometry.EllipticArc
                    pEllArc.ConstructEnvelope(pCirEnv)
                    pSegCol = pPoly
                    pSegCol.AddSegment(pEllArc)
                    '
                    'Close the polygon to the first perimter point
                    pPoly.Close()
                    pPoly.SimplifyPreserveFromTo()
                    'Rotate as needed
                    If dR <> 0 Then
                        pTransPoly = pPoly
                        pTransPoly.Rotate(pPnt, dR)
                    End If
                    Return pPoly
                    '
                Case ModVectorTools.SE_POLYGON_SHAPE.HEXAGON
                    Dim dX2 As Double
                    ' The angle is 30 degrees in radians. Dimension1 is the distance from the
                    ' centre to the flat top and bottom sides. With Dimension1 = 10, those sides
                    ' run from x - 5.77 to x + 5.77 at y - 10 and y + 10. The side corners sit at
                    ' x +/- 11.55, which is 10 / cos 30. Dimension2 is not used.
                    dX2 = dX * Math.Tan(0.5235987755982988)
                    'Create the 6 points in hexagon shape
                    'Return the polygon
                    'Create first perimeter point
                    GoodPnt.X = pPnt.X - dX2
                    GoodPnt.Y = pPnt.Y - dX
                    pPC.AddPoint(GoodPnt)
                    'Create first side point
                    pPnts.X = pPnt.X + dX2
                    pPnts.Y = pPnt.Y - dX
                    pPC.AddPoint(pPnts)
                    ' Next is the point just to the right of the center
                    pPnts.X = pPnt.X + dX * (1 / Math.Cos(0.5235987755982988))
                    pPnts.Y = pPnt.Y
                    pPC.AddPoint(pPnts)
                    ' Next is the lower right point
                    pPnts.X = pPnt.X + dX2
                    pPnts.Y = pPnt.Y + dX
                    pPC.AddPoint(pPnts)
                    ' Next the lower left point
                    pPnts.X = pPnt.X - dX2
                    pPnts.Y = pPnt.Y + dX
                    pPC.AddPoint(pPnts)
                    ' Next is then left point
                    pPnts.X = pPnt.X - dX * (1 / Math.Cos(0.5235987755982988))
                    pPnts.Y = pPnt.Y
                    pPC.AddPoint(pPnts)

                    'Close the polygon to the first perimter point
                    pPC.AddPoint(GoodPnt)
                    pPoly.Close()
                    pPoly.SimplifyPreserveFromTo()
                    'Rotate as needed
                    If dR <> 0 Then
                        Dim pTransPoly As ESRI.ArcGIS.Geometry.ITransform2D
                        pTransPoly = pPoly
                        pTransPoly.Rotate(pPnt, dR)
                    End If
                    Return pPoly
                Case ModVectorTools.SE_POLYGON_SHAPE.RECTANGLE
                    'Create the 4 points of a rectangle shape
                    'Return the polygon
                    'Create upper left point
                    GoodPnt.X = pPnt.X - dX
                    GoodPnt.Y = pPnt.Y - dY
                    pPC.AddPoint(GoodPnt)
                    'Create upper right point
                    pPnts.X = pPnt.X + dX
                    pPnts.Y = pPnt.Y - dY
                    pPC.AddPoint(pPnts)
                    'Create lower right point
                    pPnts.X = pPnt.X + dX
                    pPnts.Y = pPnt.Y + dY
                    pPC.AddPoint(pPnts)
                    'Create lower left point
                    pPnts.X = pPnt.X - dX
                    pPnts.Y = pPnt.Y + dY
                    pPC.AddPoint(pPnts)

                    'Close the polygon to the first perimter point
                    pPC.AddPoint(GoodPnt)
                    pPoly.Close()
                    pPoly.SimplifyPreserveFromTo()
                    'Rotate as needed
                    If dR <> 0 Then
                        Dim pTransPoly As ESRI.ArcGIS.Geometry.ITransform2D
                        pTransPoly = pPoly
                        pTransPoly.Rotate(pPnt, dR)
                    End If
                    Return pPoly
                    '
                Case ModVectorTools.SE_POLYGON_SHAPE.SQUARE
                    'Create the 4 points of a square shape
                    'Return the polygon
                    'Create upper left point
                    GoodPnt.X = pPnt.X - dX
                    ' Square uses Dimension1 for both axes; Dimension2 is not used.
                    GoodPnt.Y = pPnt.Y - dX
                    pPC.AddPoint(GoodPnt)
                    'Create upper right point
                    pPnts.X = pPnt.X + dX
                    pPnts.Y = pPnt.Y - dX
                    pPC.AddPoint(pPnts)
                    'Create lower right point
                    pPnts.X = pPnt.X + dX
                    pPnts.Y = pPnt.Y + dX
                    pPC.AddPoint(pPnts)
                    'Create lower left point
                    pPnts.X = pPnt.X - dX
                    pPnts.Y = pPnt.Y + dX
                    pPC.AddPoint(pPnts)
                    'Close the polygon to the first perimter point
                    pPC.AddPoint(GoodPnt)
                    pPoly.Close()
                    pPoly.SimplifyPreserveFromTo()
                    'Rotate as needed
                    If dR <> 0 Then
                        Dim pTransPoly As ESRI.ArcGIS.Geometry.ITransform2D
                        pTransPoly = pPoly
                        pTransPoly.Rotate(pPnt, dR)
                    End If
                    Return pPoly
                    '
                Case ModVectorTools.SE_POLYGON_SHAPE.TRIANGLE
                    'Create the 3 points of a triangle shape
                    'Return the polygon
                    'Create the bottom left point
                    Dim dX2 As Double
                    ' The angle is 60 degrees in radians. With Dimension1 = 10, the base runs from
                    ' x - 17.32 to x + 17.32 at y - 10. The apex is at y + 20, which is 10 / cos
                    ' 60. This makes an equilateral triangle with side 34.64 whose centroid is the
                    ' reference point.
                    dX2 = dX * Math.Tan(1.0471975511965976)
                    GoodPnt.X = pPnt.X - dX2
                    GoodPnt.Y = pPnt.Y - dX
                    pPC.AddPoint(GoodPnt)
                    'Create the bottom right point
                    pPnts.X = pPnt.X + dX2
                    pPnts.Y = pPnt.Y - dX
                    pPC.AddPoint(pPnts)
                    'Reset the dx2 to the correct angle
                    dX2 = dX / Math.Cos(1.0471975511965976)
                    'Create the top (center) point
                    pPnts.X = pPnt.X
                    pPnts.Y = pPnt.Y + dX2
                    pPC.AddPoint(pPnts)
                    'Close the polygon to the first BottomLeft Point
                    pPC.AddPoint(GoodPnt)
                    pPoly.Close()
                    pPoly.SimplifyPreserveFromTo()
                    'Rotate as needed
                    If dR <> 0 Then
                        Dim pTransPoly As ESRI.ArcGIS.Geometry.ITransform2D
                        pTransPoly = pPoly
                        pTransPoly.Rotate(pPnt, dR)
                    End If
                    Return pPoly
            End Select
        Catch ex As Exception
            ' The error flag is raised in both modes. In debug mode the message is shown and the
            ' polygon built so far is returned. Otherwise the exception is rethrown with its
            ' original stack.
            Initialization.G_ERROR = True
            If Initialization.G_DEBUG Then Initialization.ShowErrorMessage(ex) Else Throw
        End Try
        Return pPoly
    End Function 'GetShape
#End Region

End Class
End Namespace
