' Splits the exterior rings of polygons into back and front polylines as seen from a single source
' point, and writes both lines for each ring to an output feature class. SetSourceCoordinates must
' be called before Calculate. Calculate checks the source and both interfaces, finds or adds the
' LineID, PolyFID and Front fields, and passes each exterior ring's coordinate array to one shared
' CGPolygonFrontBackSides instance built around that point. Its CoordsBack and CoordsFront arrays
' become polylines, which are inserted through a buffered cursor inside an edit session in
' load-only mode. Polygons that contain the source point are skipped, and the return value is the
' number of polylines written.
Imports System.Windows.Forms.Application
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports GardaTia.RENVILIA.Geometry

Namespace RENVILIA.AOAnalysis

  ' Calculates the Polyline features representing the leading and trailing
  ' edges of the polygon features, based on a source position.
  Friend Class VTPolygonFrontBackSides
    Inherits BTProgressMonitor

    Private FCIPoly As UTFeatureClassInterface 'input polygon feature class
    Private FCIOut As UTFeatureClassInterface

    Private pSR As ISpatialReference
    Private SX As Double = 0.0#
    Private SY As Double = 0.0#
    ''' <summary>
    ''' Calculate refuses to run until this is True, so the default 0,0 coordinates are never taken
    ''' as a source.
    ''' </summary>
    Private bSetSourceCoords As Boolean = False

    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal value As UTFeatureClassInterface)
        If value Is Nothing = False Then FCIOut = value
      End Set
    End Property

    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal value As UTFeatureClassInterface)
        If value Is Nothing = False Then FCIPoly = value
      End Set
    End Property

    ''' <summary>
    ''' The same coordinates drive both the containment test and the splitting object built in
    ''' Calculate.
    ''' </summary>
    Friend Sub SetSourceCoordinates(ByVal SourceX As Double, ByVal SourceY As Double)
      SX = SourceX
      SY = SourceY
      bSetSourceCoords = True
    End Sub

    Friend Function Calculate() As Integer

      Dim cntr As Integer
      Dim cnt As Integer
      Dim idx As Integer
      Dim fm As UTFieldManager

      Dim pFB As IFeatureBuffer = Nothing
      Dim pFtr As IFeature
      Dim pFCurIn As IFeatureCursor = Nothing
      Dim pFCurOut As IFeatureCursor = Nothing
      Dim pBack As GardaTia.RENVILIA.Geometry.CGPolygonFrontBackSides
      Dim dBackCoords(,) As Double

      Dim pGeomBag As IGeometryBag
      Dim pGeomColl As IGeometryCollection
      Dim pPt As IPoint
      Dim pPt2 As IPoint
      Dim pPolygon As IPolygon4 = Nothing
      Dim pPLOut As IPolyline
      Dim pPointCollOut As IPointCollection = Nothing
      Dim pRO As IRelationalOperator = Nothing

      Dim Cntr2 As Integer

      Dim polycnt As Integer
      Dim iPolyID As Integer
      Dim iLineID As Integer
      Dim iFrontID As Integer
      Dim iID As Integer
      Dim iGeomIdx As Integer
      Dim bEditing As Boolean = False
      Dim bLoadOnly As Boolean = False

      'intialize values
      polycnt = 0
      fm = New UTFieldManager(MsgLog)

      Try
        ' A missing source returns 0 without setting ErrorCode, unlike the missing-interface
        ' cases.
        If bSetSourceCoords = False Then
          MsgLog.AddMessage("Source coordinates have not been set.", SEMessageType.mtError)
          Return 0

        ElseIf FCIOut Is Nothing = True OrElse FCIOut.FeatureClass Is Nothing = True Then
          ErrorCode = 1
          MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
          Return 0

        ElseIf FCIPoly Is Nothing = True OrElse FCIPoly.FeatureClass Is Nothing = True Then
          ErrorCode = 1
          MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
          Return 0

        End If

        StatusMessage = "Processing..."
        fm.FeatureClassInterface = FCIOut
        ' The Front field later holds 0 for a back line and 1 for a front line.
        iLineID = fm.GetFieldIndex("LineID", esriFieldType.esriFieldTypeInteger, "", 30)
        iPolyID = fm.GetFieldIndex("PolyFID", esriFieldType.esriFieldTypeInteger, "", 30)
        iFrontID = fm.GetFieldIndex("Front", esriFieldType.esriFieldTypeInteger, "", 30)

        iLineID = fm.GetFieldIndex("LineID", esriFieldType.esriFieldTypeInteger, "", 30)
        iPolyID = fm.GetFieldIndex("PolyFID", esriFieldType.esriFieldTypeInteger, "", 30)
        iFrontID = fm.GetFieldIndex("Front", esriFieldType.esriFieldTypeInteger, "", 30)

        ' The value of the input field named FID is copied into PolyFID for both lines of each
        ' ring.
        iID = FCIPoly.FeatureClass.FindField("FID")

        pPt = New PointClass
        pPt.PutCoords(SX, SY)

        ' One instance serves every ring, and its CoordsBack and CoordsFront are read right after
        ' each call that returns True.
        pBack = New GardaTia.RENVILIA.Geometry.CGPolygonFrontBackSides(SX, SY)

        pFCurOut = FCIOut.FeatureClass.Insert(True)
        pFB = FCIOut.FeatureClass.CreateFeatureBuffer

        'start editing the output feature class
        FCIOut.StartEditing()
        bEditing = True
        FCIOut.StartLoadOnlyMode()
        bLoadOnly = True

        pFCurIn = FCIPoly.GetFeatureCursor(Nothing)
        polycnt = FCIPoly.FeatureCount
        pFtr = pFCurIn.NextFeature
        StatusMessage = "Processing..."

        Do Until pFtr Is Nothing
          ' cntr starts at 0, so the first feature reports 0 and, of 10 polygons, the third
          ' reports 20.
          InformProgress(CInt(Int((cntr * 100) / polycnt)))
          '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
          If pFtr.Shape Is Nothing = False AndAlso pFtr.Shape.IsEmpty = False Then

            pPolygon = CType(pFtr.Shape, IPolygon4)
            pPolygon.SimplifyPreserveFromTo()
            ' Each exterior ring is handled on its own, so a polygon with two outer parts can
            ' yield four lines.
            pGeomBag = pPolygon.ExteriorRingBag
            pGeomColl = CType(pGeomBag, IGeometryCollection)
            pRO = CType(pPolygon, IRelationalOperator)

            ' A polygon that contains the source point produces no lines, but it still advances
            ' the progress count.
            If pRO.Contains(CType(pPt, IGeometry)) = False Then
              For iGeomIdx = 0 To pGeomColl.GeometryCount - 1
                dBackCoords = ModVectorTools.GetCoordinateArray(CType(pGeomColl.Geometry(iGeomIdx), IRing))
                ' Rings for which this returns False are skipped without a message.
                If pBack.CreateFromCoordinateArray(dBackCoords) = True Then


                  'Output Back Line
                  pPLOut = New PolylineClass
                  pPointCollOut = CType(pPLOut, IPointCollection)
                  ' Each row is one vertex, with X in column 0 and Y in column 1, added to the
                  ' line in row order.
                  For idx = 0 To pBack.CoordsBack.GetUpperBound(0)
                    pPt2 = New PointClass
                    pPt2.PutCoords(pBack.CoordsBack(idx, 0), pBack.CoordsBack(idx, 1))
                    pPointCollOut.AddPoint(pPt2)
                  Next
                  pFB.Shape = CType(pPLOut, IGeometry)

                  ' cnt numbers lines across the whole run and rises by 2 for each ring, so a back
                  ' line always gets an even LineID and its front line the next odd one; two
                  ' successful rings give IDs 0 to 3 and a return of 4.
                  pFB.Value(iLineID) = cnt
                  pFB.Value(iPolyID) = pFtr.Value(iID)
                  pFB.Value(iFrontID) = 0
                  ' The buffer is reused for both lines, and every value is set again before each
                  ' insert.
                  pFCurOut.InsertFeature(pFB)
                  cnt += 1

                  'output Front Line
                  pPLOut = New PolylineClass
                  pPointCollOut = CType(pPLOut, IPointCollection)
                  For idx = 0 To pBack.CoordsFront.GetUpperBound(0)
                    pPt2 = New PointClass
                    pPt2.PutCoords(pBack.CoordsFront(idx, 0), pBack.CoordsFront(idx, 1))
                    pPointCollOut.AddPoint(pPt2)
                  Next
                  pFB.Shape = CType(pPLOut, IGeometry)
                  pFB.Value(iLineID) = cnt
                  pFB.Value(iPolyID) = pFtr.Value(iID)
                  pFB.Value(iFrontID) = 1

                  pFCurOut.InsertFeature(pFB)
                  cnt += 1

                  Cntr2 += 2
                  ' Cntr2 rises by 2 for each ring and is tested after the increment, so the first
                  ' flush follows 502 inserts, which is 251 rings.
                  If Cntr2 > 500 Then
                    pFCurOut.Flush()
                    Cntr2 = 0
                  End If
                End If
              Next iGeomIdx

            End If
          End If
          '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

          cntr += 1

          ReleaseCOMObject(pFtr)
          pFtr = pFCurIn.NextFeature

          If G_CANCEL_ALL_PROCESSING = True Then
            Exit Do
          End If

          ' DoEvents is reached unqualified through the Application import and lets the interface
          ' process messages between features.
          DoEvents()
        Loop
        pFCurOut.Flush()
        FCIOut.StopLoadOnlyMode()
        bLoadOnly = False
        FCIOut.StopEditing()
        bEditing = False


      Catch E As Exception
        G_ERROR = True
        If G_DEBUG = True Then
          Initialization.ShowErrorMessage(E)
        Else
          Throw
        End If
      Finally

        ReleaseCOMObject(pFB)
        ReleaseCOMObject(pFCurOut)
        ReleaseCOMObject(pFCurIn)

        ' The cursors are released first; the session is closed here only when an exception left
        ' it open, since the success path clears both flags.
        If bLoadOnly = True Then FCIOut.StopLoadOnlyMode()
        If bEditing = True Then FCIOut.StopEditing()

        StatusMessage = ""
        InformProgress(0)

      End Try

      ' cnt is also returned on the debug error path, giving the number of lines written before
      ' the failure.
      Return cnt
    End Function

  End Class
End Namespace
