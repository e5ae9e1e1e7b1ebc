' Explodes each polygon feature of the input class into its vertices, writing one point feature
' per vertex with the polygon's UID value to a point output class. The points come from
' VUConvertGeometry.PolygonToPointCollection. Calculate streams input features through one cursor
' and inserts through a buffered insert cursor inside an edit session and load-only mode. It
' returns the number of input features read, not the number of points written.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
Friend Class VTConvertPolysToPoints
  Inherits BTProgressMonitor
  Private FCI As UTFeatureClassInterface
  Private FCIOut As UTFeatureClassInterface
  Private sUIDFld As String = ""

  Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      If Value Is Nothing = False Then
        FCI = Value
      End If
    End Set
  End Property

  Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      If Value Is Nothing = False Then
        FCIOut = Value
      End If
    End Set
  End Property

  Friend WriteOnly Property SetInputUIDField() As String
    Set(ByVal Value As String)
      sUIDFld = Value
    End Set
  End Property

  Friend Function Calculate() As Integer
    Dim ioinC As Integer
    Dim iUIDFld As Integer
    Dim pFeatureCursor As IFeatureCursor = Nothing
    Dim pFC2 As IFeatureCursor = Nothing
    Dim pFeature As IFeature = Nothing
    Dim pFeatBuf As IFeatureBuffer = Nothing
    Dim iCurrentField As Integer
    Dim pFieldManager As UTFieldManager
    Dim pConversionUtility As VUConvertGeometry
    Dim iFeatCount As Integer
    Dim j As Integer
    Dim iPtcount As Integer
    Dim pPtColl As IPointCollection
    Dim pPoly As IPolygon
    Dim bEditing As Boolean = False
    Dim bLoadOnly As Boolean = False

    ioinC = 0
    Try
      If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
        ErrorCode = 1
        MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
        Return 0
      End If

      If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
        ErrorCode = 1
        MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
        Return 0
      End If

      If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
        MsgLog.AddMessage("Output feature class is not a point feature class.", SEMessageType.mtError)
        Return 0
      End If

      StatusMessage = "Converting..."
      iUIDFld = FCI.FeatureClass.FindField(sUIDFld)

      If iUIDFld = -1 Then
        MsgLog.AddMessage("Input UID field could not be found.", SEMessageType.mtError)
        Return 0
      End If

      pFieldManager = New UTFieldManager(MsgLog)
      pFieldManager.FeatureClassInterface = FCIOut
      ' Output UID column, resolved from the input field's name and type.
      iCurrentField = pFieldManager.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(iUIDFld).Type, "", 30)
      pConversionUtility = New VUConvertGeometry
      pFeatureCursor = FCI.GetFeatureCursor(Nothing)
      iFeatCount = FCI.FeatureCount
      FCIOut.StartEditing()
      bEditing = True
      FCIOut.StartLoadOnlyMode()
      bLoadOnly = True
      pFC2 = FCIOut.FeatureClass.Insert(True)
      pFeatBuf = FCIOut.FeatureClass.CreateFeatureBuffer
      pFeature = pFeatureCursor.NextFeature
      Do While pFeature Is Nothing = False
        ' Progress tracks input polygons, not points: 30 of 120 reports 25.
        InformProgress(Int((ioinC * 100) / iFeatCount))

        If pFeature.Shape Is Nothing = False Then
          pPoly = pFeature.Shape
          ' A null or empty collection writes nothing for this feature.
          pPtColl = pConversionUtility.PolygonToPointCollection(pPoly)
          If pPtColl Is Nothing = False AndAlso pPtColl.PointCount <> 0 Then
            For j = 0 To pPtColl.PointCount - 1
              pFeatBuf.Shape = pPtColl.Point(j)
              ' Every point of one polygon gets the same UID through the reused buffer.
              pFeatBuf.Value(iCurrentField) = pFeature.Value(iUIDFld)
              pFC2.InsertFeature(pFeatBuf)
              iPtcount = iPtcount + 1
            Next
            ' Tested once per polygon after all its points, so a batch can exceed 500: three
            ' polygons of 200 points flush only after the third, at 600.
            If iPtcount > 500 Then
              pFC2.Flush()
              iPtcount = 0
              System.Windows.Forms.Application.DoEvents()
            End If
          End If
          pPtColl = Nothing
        End If

        ioinC += 1
        ReleaseCOMObject(pFeature)
        pFeature = pFeatureCursor.NextFeature

        ' Read after the next feature is fetched; points already inserted stay and are written by
        ' the final flush.
        If G_CANCEL_ALL_PROCESSING Then
          Exit Do
        End If
      Loop

      pConversionUtility = Nothing
      ' Writes the last partial batch before load-only mode and editing end.
      pFC2.Flush()
      bLoadOnly = False
      FCIOut.StopLoadOnlyMode()
      bEditing = False
      FCIOut.StopEditing()

    Catch myex As Exception
      G_ERROR = True
      ' Debug mode shows the error and returns the partial count; otherwise it is rethrown.
      If G_DEBUG Then
        ShowErrorMessage(myex)
      Else
        Throw
      End If
    Finally
      ReleaseCOMObject(pFeature)
      ReleaseCOMObject(pFeatBuf)
      ReleaseCOMObject(pFC2)
      ReleaseCOMObject(pFeatureCursor)
      ' Flags are reset as each shutdown runs, so the shutdown is not repeated.
      If bLoadOnly Then
        bLoadOnly = False
        FCIOut.StopLoadOnlyMode()
      End If
      If bEditing Then
        bEditing = False
        FCIOut.StopEditing()
      End If
      StatusMessage = ""
      InformProgress(0)
    End Try
    Return ioinC
  End Function
End Class
End Namespace
