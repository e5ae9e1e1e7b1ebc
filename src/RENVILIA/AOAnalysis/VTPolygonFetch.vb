' Builds one two-point polyline for each non-empty input polygon and tags it with the polygon's ID
' value. The line joins the two vertices of the polygon's first outermost component that lie
' farthest apart while the segment between them stays inside the polygon. Calculate checks the
' inputs and requires both sources to share a spatial reference factory code. It then finds or
' adds the ID field on the output, reads the component's vertices into growable coordinate arrays,
' and tests non-adjacent vertex pairs by brute force. Lines are streamed through a buffered insert
' cursor inside an edit session in load-only mode, and the global cancel flag is polled after each
' feature.
Option Strict Off
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

  ' Computes and returns the longest line within each polygon feature
  Friend Class VTPolygonFetch
    Inherits BTProgressMonitor

    Private FCI As UTFeatureClassInterface
    Private FCIOut As UTFeatureClassInterface
    Private sPolyIDFld As String = ""
    Private dIntvl As Double = 0.0#

    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal value As UTFeatureClassInterface)
        If value Is Nothing = False Then FCI = value
      End Set
    End Property

    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal value As UTFeatureClassInterface)
        If value Is Nothing = False Then FCIOut = value
      End Set
    End Property

    Friend WriteOnly Property PolygonUIDField() As String
      Set(ByVal value As String)
        sPolyIDFld = value
      End Set
    End Property

    Friend WriteOnly Property SamplingInterval() As Double
      Set(ByVal value As Double)
        ' Values of zero or less are ignored, so the previous interval, initially 0, is kept.
        If value > 0 Then
          dIntvl = value
        End If

      End Set
    End Property

    Friend Function Calculate() As Integer

      Dim idx, idx2, idx3 As Integer
      Dim fm As UTFieldManager
      Dim fld, fld2 As Integer
      Dim cnt2 As Integer
      Dim cntr As Integer
      Dim cntr2 As Integer
      Dim pFCur As IFeatureCursor = Nothing
      Dim pFB As IFeatureBuffer = Nothing
      Dim pFCurInner As IFeatureCursor = Nothing
      Dim pFtr As IFeature = Nothing
      Dim bEditing As Boolean = False
      Dim bLoadOnly As Boolean = False

      Try
        If FCI Is Nothing = True Then
          ErrorCode = 1
          MsgLog.AddMessage("The input feature source has not been correctly specified.", SEMessageType.mtError)
          Return 0

        ElseIf FCIOut Is Nothing = True OrElse FCIOut.FeatureClass Is Nothing = True Then
          ErrorCode = 1
          MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
          Return 0

        ElseIf FCI.SpatialReference.FactoryCode <> FCIOut.SpatialReference.FactoryCode Then
          MsgLog.AddMessage("The projections of the input and output data sources must be identical for this tool.", SEMessageType.mtError)
          Return 0
        End If

        fm = New UTFieldManager(MsgLog)
        fld = FCI.FeatureClass.FindField(sPolyIDFld)
        If fld = -1 Then
          MsgLog.AddMessage("The unique polygon ID field could not be found.", SEMessageType.mtError)
          Return 0
        End If

        ' If the output has no field with this name, the field manager is asked for one with the
        ' input field's type; a result of -1 from either step stops the run.
        fld2 = FCIOut.FeatureClass.FindField(sPolyIDFld)
        If fld2 = -1 Then
          fm.FeatureClassInterface = FCIOut
          fld2 = fm.GetFieldIndex(sPolyIDFld, FCI.FeatureClass.Fields.Field(fld).Type, "", 30)
        End If
        If fld2 = -1 Then
          MsgLog.AddMessage("The unique polygon ID field could not be added to the output data source.", SEMessageType.mtError)
          Return 0
        End If

        Dim pConvert As New VUConvertGeometry
        ' The arrays start with upper bound 1000 and are reset to that size for each polygon, so
        ' idx always counts from 0 per polygon.
        Dim mX(1000) As Double
        Dim mY(1000) As Double
        StatusMessage = "Calculating fetches..."
        pFCur = FCI.GetFeatureCursor(Nothing)
        pFtr = pFCur.NextFeature
        cnt2 = FCI.FeatureCount

        pFCurInner = FCIOut.FeatureClass.Insert(True)
        pFB = FCIOut.FeatureClass.CreateFeatureBuffer
        FCIOut.StartEditing()
        bEditing = True
        FCIOut.StartLoadOnlyMode()
        bLoadOnly = True

        cntr = 1
        Do Until pFtr Is Nothing
          ' cntr is the 1-based position of the current feature, so feature 3 of 8 reports
          ' Int(37.5) = 37.
          InformProgress(CInt(Int((cntr * 100) / cnt2)))
          If pFtr.Shape Is Nothing = False AndAlso pFtr.Shape.IsEmpty = False Then

            Dim pPolygon4 As IPolygon4 = CType(pFtr.Shape, IPolygon4)
            pPolygon4.SimplifyPreserveFromTo()

            ReDim mX(1000)
            ReDim mY(1000)

            idx = 0
            Dim pGeomBag As IGeometryBag = pPolygon4.OutermostComponentBag
            Dim pGeomColl As IGeometryCollection = CType(pGeomBag, IGeometryCollection)
            idx2 = 0

            ' Only the first component of the outermost bag is read, so further outer parts of a
            ' multipart polygon contribute no vertices.
            Dim pOuter As IPolygon4 = CType(pGeomColl.Geometry(idx2), IPolygon4)
            Dim pPC As IPointCollection = pConvert.PolygonToPointCollection(pOuter)
            If pPC Is Nothing = False AndAlso pPC.PointCount Then
              For idx3 = 0 To pPC.PointCount - 1
                ' Before a write at the current upper bound, both arrays grow by 100; after 1000
                ' vertices, index 1000 is written into arrays now bounded at 1100.
                If idx = mX.GetUpperBound(0) Then
                  ReDim Preserve mX(mX.GetUpperBound(0) + 100)
                  ReDim Preserve mY(mY.GetUpperBound(0) + 100)
                End If
                mX(idx) = pPC.Point(idx3).X
                mY(idx) = pPC.Point(idx3).Y
                idx += 1
              Next idx3
            End If

            'Measure the Fetch
            Dim xy As Double() = mX
            Dim z As Double() = mY
            Dim d As Double
            Dim max As Double = 0.0#
            Dim minX As IPoint = New PointClass
            Dim maxX As IPoint = New PointClass
            Dim relOp As IRelationalOperator = CType(pPolygon4, IRelationalOperator)
            Dim p1 As IPoint = New PointClass
            Dim p2 As IPoint = New PointClass
            Dim pl As IPolyline = New PolylineClass
            ' Pairs start two vertices apart, so neighbouring vertices are never tested; with idx
            ' = 5 the pairs are (0,2), (0,3), (0,4), (1,3), (1,4) and (2,4). A pair replaces the
            ' best one only if it is longer and the polygon contains the segment, so the Contains
            ' test runs only for longer candidates.
            For idx2 = 0 To idx - 3
              For idx3 = idx2 + 2 To idx - 1
                d = ModVectorTools.DistanceBetweenCoords(xy(idx2), z(idx2), xy(idx3), z(idx3))
                If d > max Then
                  p1.PutCoords(xy(idx2), z(idx2))
                  p2.PutCoords(xy(idx3), z(idx3))
                  pl.FromPoint = p1
                  pl.ToPoint = p2
                  If relOp.Contains(pl) Then
                    minX.PutCoords(xy(idx2), z(idx2))
                    maxX.PutCoords(xy(idx3), z(idx3))
                    max = d
                  End If
                End If
              Next idx3
            Next idx2

            ' The same polyline object is reused: its endpoints are reset to the best pair before
            ' it becomes the feature's shape.
            pl.FromPoint = minX
            pl.ToPoint = maxX
            pFB.Shape = CType(pl, IGeometry)
            pFB.Value(fld2) = pFtr.Value(fld)
            pFCurInner.InsertFeature(pFB)
            ' cntr2 starts at 0 and is tested before it is incremented, so the first flush follows
            ' the 501st line and later flushes follow every 500.
            If cntr2 = 500 Then
              pFCurInner.Flush()
              cntr2 = 0
            End If
            cntr2 += 1
            System.Windows.Forms.Application.DoEvents()
          End If

          cntr += 1
          ReleaseCOMObject(pFtr)
          pFtr = pFCur.NextFeature
          If G_CANCEL_ALL_PROCESSING = True Then
            Exit Do
          End If
          System.Windows.Forms.Application.DoEvents()
        Loop

        pFCurInner.Flush()
        FCIOut.StopLoadOnlyMode()
        bLoadOnly = False
        FCIOut.StopEditing()
        bEditing = False

      Catch E As Exception
        G_ERROR = True
        ' The session is closed here on failure because the Finally block does not close it; the
        ' success path has already cleared both flags.
        If bLoadOnly = True Then FCIOut.StopLoadOnlyMode()
        If bEditing = True Then FCIOut.StopEditing()
        If G_DEBUG = True Then
          Initialization.ShowErrorMessage(E)
        Else
          Throw
        End If

      Finally
        ReleaseCOMObject(pFCur)
        ReleaseCOMObject(pFB)
        ReleaseCOMObject(pFCurInner)
        StatusMessage = ""
        InformProgress(0)
      End Try

      ' cntr starts at 1 and rises once for each feature read, including empty shapes, so reading
      ' 3 features returns 3. The debug error path also reaches this line, while the validation
      ' failures return 0 earlier.
      Return cntr - 1

    End Function

  End Class

End Namespace
