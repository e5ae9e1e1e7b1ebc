' Builds convex hull polygons around point features from an input feature class and writes them to
' a polygon output feature class. Callers set the input, the output and an optional grouping field
' through write-only properties, then call Calculate. With no grouping field, all points go into
' one hull. With a grouping field, one hull is built per distinct value of that field, and that
' value is copied into an output field of the same type. Inserts run inside an edit session and
' load-only mode, which the Finally block stops if an exception leaves them open.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace RENVILIA.AOAnalysis
Friend Class VTMinimumConvexPolygon
  Inherits GardaTia.RENVILIA.BTProgressMonitor

  Private FCI As UTFeatureClassInterface
  Private FCIOut As UTFeatureClassInterface
  ''' <summary>
  ''' An empty string means no grouping, and Calculate builds a single hull from every point.
  ''' </summary>
  Private sUIDFld As String

  Friend Sub New()
    sUIDFld = ""
  End Sub

  Friend WriteOnly Property InputFeatureClassInterface() As GardaTia.RENVILIA.AOAnalysis.UTFeatureClassInterface
    Set(ByVal Value As GardaTia.RENVILIA.AOAnalysis.UTFeatureClassInterface)

      ' A Nothing value is ignored, so any previously assigned interface is kept.
      If Not Value Is Nothing Then
        FCI = Value
      End If

    End Set
  End Property

  Friend WriteOnly Property OutputFeatureClassInterface() As GardaTia.RENVILIA.AOAnalysis.UTFeatureClassInterface
    Set(ByVal Value As GardaTia.RENVILIA.AOAnalysis.UTFeatureClassInterface)

      If Not Value Is Nothing Then
        FCIOut = Value
      End If

    End Set
  End Property

  Friend WriteOnly Property SetUIDField() As String
    Set(ByVal Value As String)
      ' Setting Nothing acts like an empty string, because VB string comparison treats Nothing as
      ' equal to "".
      sUIDFld = Value
    End Set
  End Property

  ''' <summary>
  ''' Returns the number of polygons inserted. It returns 0 when validation fails, and sets
  ''' ErrorCode when the input or output is missing.
  ''' </summary>
  Friend Function Calculate() As Integer
    Dim lReturnVal As Integer
    Dim oCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
    Dim oOutFeatureBuffer As ESRI.ArcGIS.Geodatabase.IFeatureBuffer = Nothing
    Dim oOutCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
    Dim oFeature As ESRI.ArcGIS.Geodatabase.IFeature
    Dim oPtColl As ESRI.ArcGIS.Geometry.IPointCollection
    Dim oPolygon As ESRI.ArcGIS.Geometry.IPolygon
    Dim oTopo As ESRI.ArcGIS.Geometry.ITopologicalOperator
    Dim oFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
    Dim vValues() As String
    Dim lCounter As Integer
    Dim lPointCount As Integer
    Dim lUIDFieldIndex As Integer
    Dim lOutUIDFieldIndex As Integer
    Dim oOutFieldMgr As UTFieldManager
    Dim bEditing As Boolean = False
    Dim bLoadOnly As Boolean = False

    oFeature = Nothing
    lReturnVal = 0

    Try
      ' The output field is resolved before the validity checks below, so it exists before any
      ' insert cursor is opened.
      If sUIDFld <> "" AndAlso FCI IsNot Nothing AndAlso FCI.FeatureClass IsNot Nothing Then
        oOutFieldMgr = New UTFieldManager(MsgLog)
        oOutFieldMgr.FeatureClassInterface = FCIOut
        lUIDFieldIndex = -1
        lOutUIDFieldIndex = -1

        'Check the input field to see if it is text or numeric - we need to know for
        'the output field, as it needs to be the same type.
        lUIDFieldIndex = FCI.FeatureClass.FindField(sUIDFld)

        If lUIDFieldIndex > -1 Then
          lOutUIDFieldIndex = oOutFieldMgr.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(lUIDFieldIndex).Type, "", 30)
        End If

      End If

      If (FCIOut Is Nothing) OrElse (FCIOut.FeatureClass Is Nothing) Then
        ErrorCode = 1
        MsgLog.AddMessage("The output feature class has not been correctly specified.", GardaTia.RENVILIA.SEMessageType.mtError)
        Return 0
      End If

      If (FCI Is Nothing) OrElse (FCI.FeatureClass Is Nothing) Then
        ErrorCode = 1
        MsgLog.AddMessage("The input feature class has not been correctly specified.", GardaTia.RENVILIA.SEMessageType.mtError)
        Return 0
      End If

      'Check the geometry type (GeometryType is from geometry interface)
      If (FCIOut.FeatureClass.ShapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon) Then
        MsgLog.AddMessage("Output feature class is not a polygon feature class.", GardaTia.RENVILIA.SEMessageType.mtError)
        Return 0
      End If

      StatusMessage = "Processing..."

      ' The flags record which modes are active, so Finally stops only those that an exception
      ' left running.
      FCIOut.StartEditing()
      bEditing = True
      FCIOut.StartLoadOnlyMode()
      bLoadOnly = True

      ' A buffered insert cursor may hold rows until Flush, and the single feature buffer is
      ' reused for every insert.
      oOutCursor = FCIOut.FeatureClass.Insert(True)
      oOutFeatureBuffer = FCIOut.FeatureClass.CreateFeatureBuffer

      If sUIDFld = "" Then

        InformProgress(50)

        oCursor = FCI.GetFeatureCursor(Nothing)

        lCounter = FCI.FeatureCount
        oPtColl = New ESRI.ArcGIS.Geometry.Multipoint

        ' The test uses the feature count, so features with empty shapes still count toward it.
        ' With too few real points, the hull is not a polygon and the warning branch below is
        ' taken.
        If lCounter > 2 Then

          oFeature = oCursor.NextFeature
          While oFeature Is Nothing = False

            If (oFeature.Shape Is Nothing = False) AndAlso (oFeature.Shape.IsEmpty = False) Then
              ' The cast assumes point shapes, and any other shape type throws into the Catch
              ' block.
              oPtColl.AddPoint(CType(oFeature.Shape, ESRI.ArcGIS.Geometry.IPoint))
            End If

            ReleaseCOMObject(oFeature)
            oFeature = oCursor.NextFeature
          End While

          oTopo = CType(oPtColl, ESRI.ArcGIS.Geometry.ITopologicalOperator)
          ' ConvexHull returns a point or polyline for fewer than three distinct or for collinear
          ' points, and TryCast then yields Nothing.
          oPolygon = TryCast(oTopo.ConvexHull(), ESRI.ArcGIS.Geometry.IPolygon)

          If (oPolygon Is Nothing = False) AndAlso (oPolygon.IsEmpty = False) Then
            oOutFeatureBuffer.Shape = oPolygon
            oOutCursor.InsertFeature(oOutFeatureBuffer)
            lReturnVal = lReturnVal + 1
          Else
            MsgLog.AddMessage("Unable to create MCP: null output geometry detected. Please check the output of this command carefully.", GardaTia.RENVILIA.SEMessageType.mtWarning)
          End If

        End If

      Else

        oFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
        ' Each distinct value drives one query and one hull.
        vValues = Utilities.VectorUniqueValues(FCI, sUIDFld, 0)

        For lCounter = 0 To vValues.GetUpperBound(0)

          ' Progress is a percentage of groups started; for example, four values report 0, 25, 50
          ' and 75.
          Call InformProgress(CInt(Int(lCounter * 100 / ((vValues.GetUpperBound(0) + 1)))))

          ' String values are quoted with embedded quotes doubled, so A'B becomes 'A''B'. Numeric
          ' values are inserted bare. The input's own WhereClause is ANDed in parentheses so that
          ' any OR inside it cannot escape the UID test.
          If FCI.FeatureClass.Fields.Field(lUIDFieldIndex).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then

            If FCI.WhereClause = "" Then
              oFilter.WhereClause = sUIDFld & " = '" & Replace(vValues(lCounter), "'", "''") & "'"
            Else
              oFilter.WhereClause = sUIDFld & " = '" & Replace(vValues(lCounter), "'", "''") & "' AND (" & FCI.WhereClause & ")"
            End If

          Else

            If FCI.WhereClause = "" Then
              oFilter.WhereClause = sUIDFld & " = " & vValues(lCounter)
            Else
              oFilter.WhereClause = sUIDFld & " = " & vValues(lCounter) & " AND (" & FCI.WhereClause & ")"
            End If

          End If

          oCursor = FCI.FeatureClass.Search(oFilter, False)
          lPointCount = 0

          oPtColl = New ESRI.ArcGIS.Geometry.Multipoint

          oFeature = oCursor.NextFeature
          While oFeature Is Nothing = False

            If (oFeature.Shape Is Nothing = False) AndAlso (oFeature.Shape.IsEmpty = False) Then
              lPointCount = lPointCount + 1
              oPtColl.AddPoint(CType(oFeature.Shape, ESRI.ArcGIS.Geometry.IPoint))
            End If

            ReleaseCOMObject(oFeature)
            oFeature = oCursor.NextFeature
          End While

          ' Only groups with at least three non-empty points are hulled; smaller groups are
          ' skipped without a message.
          If lPointCount > 2 Then

            oTopo = CType(oPtColl, ESRI.ArcGIS.Geometry.ITopologicalOperator)
            oPolygon = TryCast(oTopo.ConvexHull(), ESRI.ArcGIS.Geometry.IPolygon)
            ' Simplifying runs before the emptiness test, so a hull that collapses during
            ' simplification is reported as a warning rather than written.
            If oPolygon IsNot Nothing Then oPolygon.SimplifyPreserveFromTo()

            If (oPolygon Is Nothing = False) AndAlso (oPolygon.IsEmpty = False) Then
              oOutFeatureBuffer.Shape = oPolygon
              ' The grouping value is written as the string returned by VectorUniqueValues into
              ' the output UID field.
              oOutFeatureBuffer.Value(lOutUIDFieldIndex) = vValues(lCounter)
              oOutCursor.InsertFeature(oOutFeatureBuffer)
              ' Flushing per group writes each polygon to disk immediately, so groups already
              ' finished survive a later cancel or exception.
              oOutCursor.Flush()
              lReturnVal = lReturnVal + 1
            Else
              MsgLog.AddMessage("Unable to create MCP: null output geometry detected. Please check the output of this command carefully.", GardaTia.RENVILIA.SEMessageType.mtWarning)
            End If

          End If

          ReleaseCOMObject(oCursor)

          ' DoEvents lets the UI repaint and set the cancel flag, which is checked only between
          ' groups.
          Application.DoEvents()

          If G_CANCEL_ALL_PROCESSING = True Then
            Exit For
          End If

        Next lCounter

      End If

      ' This flush pushes any rows still buffered, including the single hull, before load-only
      ' mode and editing stop.
      oOutCursor.Flush()

      FCIOut.StopLoadOnlyMode()
      bLoadOnly = False
      FCIOut.StopEditing()
      bEditing = False

    Catch ex As System.Exception
      ' In debug mode the error is shown and the partial count is returned. Otherwise the
      ' exception is rethrown after Finally runs.
      G_ERROR = True
      If G_DEBUG Then
        Call ShowErrorMessage(ex)
      Else
        Throw
      End If
    Finally
      ReleaseCOMObject(oFeature)
      ReleaseCOMObject(oOutFeatureBuffer)
      ReleaseCOMObject(oOutCursor)
      ReleaseCOMObject(oCursor)
      ' The flags are cleared on the normal path, so the modes are never stopped twice.
      If bLoadOnly Then FCIOut.StopLoadOnlyMode()
      If bEditing Then FCIOut.StopEditing()
      StatusMessage = ""
      ' Progress and status are reset on every exit path.
      InformProgress(0)
    End Try

    Return lReturnVal

  End Function

End Class
End Namespace
