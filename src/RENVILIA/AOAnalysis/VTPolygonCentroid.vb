' Writes one point for each non-empty input polygon into a point feature class, using either the
' polygon's centroid or its label point, and can copy attribute values across. The setters store
' the two feature class interfaces and the options. Calculate then validates both classes, maps
' fields, and streams points through a buffered insert cursor inside an edit session in load-only
' mode. It reports progress through the inherited monitor and polls the global cancel flag after
' each feature.
Option Strict OFF
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

  Friend Class VTPolygonCentroid
    Inherits BTProgressMonitor

    Private FCI As UTFeatureClassInterface
    Private FCIOut As UTFeatureClassInterface
    Private bCopyFlds As Boolean = False
    Private bCentroid As Boolean = False
    Private bLabel As Boolean = False

    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal value As UTFeatureClassInterface)
        ' Nothing is ignored, so a previously set interface stays in place.
        If value Is Nothing = False Then FCI = value
      End Set
    End Property

    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal value As UTFeatureClassInterface)
        If value Is Nothing = False Then FCIOut = value
      End Set
    End Property

    Friend WriteOnly Property CopyAttributeFields() As Boolean
      Set(ByVal value As Boolean)
        bCopyFlds = value
      End Set
    End Property

    ''' <summary>
    ''' The two point options are set as opposites, so whichever setter runs last decides; if
    ''' neither is set, bCentroid stays False and label points are written.
    ''' </summary>
    Friend WriteOnly Property PointsAsCentroids() As Boolean
      Set(ByVal value As Boolean)
        bCentroid = value
        bLabel = Not (value)
      End Set
    End Property

    Friend WriteOnly Property PointsAsLabels() As Boolean
      Set(ByVal value As Boolean)
        bCentroid = Not (value)
        bLabel = value
      End Set
    End Property

    ''' <summary>
    ''' Returns the number of points written, 0 when an interface is missing or the input is empty,
    ''' and -1 when a geometry type is wrong.
    ''' </summary>
    Friend Function Calculate() As Integer

      If FCIOut Is Nothing = True OrElse FCIOut.FeatureClass Is Nothing = True Then
        ErrorCode = 1
        MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
        Return 0

      ElseIf FCI Is Nothing = True OrElse FCI.FeatureClass Is Nothing = True Then
        ErrorCode = 1
        MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
        Return 0

      End If

      ' The wrong-geometry cases return -1 without setting ErrorCode, unlike the missing-interface
      ' cases above.
      If FCI.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
        MsgLog.AddMessage("The input feature class is not a polygon feature class.", SEMessageType.mtError)
        Return -1
      End If

      If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
        MsgLog.AddMessage("The output feature class is not a point feature class.", SEMessageType.mtError)
        Return -1
      End If


      Dim index As Integer
      Dim cntr As Integer
      Dim i As Integer
      Dim pArea As IArea
      Dim pFeature As IFeature
      Dim pPoly As IPolygon

      Dim pFT As IFeatureCursor = Nothing
      Dim pFB As IFeatureBuffer = Nothing
      Dim pFCur As IFeatureCursor = Nothing
      Dim bEditing As Boolean = False
      Dim bLoadOnly As Boolean = False

      Try
        Dim Cntr2 As Integer
        Dim FeatureCnt As Integer
        Dim polycnt As Integer
        Dim aFlds(,) As Integer

        pFT = FCI.GetFeatureCursor(Nothing)
        polycnt = FCI.FeatureCount
        If polycnt = 0 Then
          Return 0
        End If

        aFlds = Nothing
        If bCopyFlds = True Then
          ' The flag is cleared first and restored only when a field map comes back, so after a
          ' failed copy this call and later ones write points without attributes unless the
          ' property is set again.
          bCopyFlds = False  'assume failure
          aFlds = ModVectorTools.CopyFCFieldsToNewFC(FCI, FCIOut)
          If aFlds Is Nothing = False Then
            bCopyFlds = True
            ' Each row of aFlds pairs an input field index in column 0 with an output field index
            ' in column 1; Cntr2 holds the last row index.
            Cntr2 = aFlds.GetUpperBound(0)
            MsgLog.AddMessage( _
                "The values in the copied fields may not accurately reflect the characteristics associated " _
                & "with that point location. It is recommended you review those fields and update them if " _
                & "appropriate.", SEMessageType.mtWarning)
          End If
        End If

        pFCur = FCIOut.FeatureClass.Insert(True)
        pFB = FCIOut.FeatureClass.CreateFeatureBuffer
        FCIOut.StartEditing()
        bEditing = True
        FCIOut.StartLoadOnlyMode()
        bLoadOnly = True

        pFeature = pFT.NextFeature()
        StatusMessage = "Calculating points..."
        cntr = 0
        index = 1
        FeatureCnt = 0
        Do Until pFeature Is Nothing
          ' index counts every feature read, including skipped ones, so the first of 3 features
          ' reports CInt(100 / 3) = 33.
          InformProgress(CInt((index * 100) / polycnt))
          If pFeature.Shape Is Nothing = False AndAlso pFeature.Shape.IsEmpty = False Then
            pPoly = CType(pFeature.Shape, IPolygon)
            ' The polygon is simplified before the area-based point is taken from it.
            pPoly.SimplifyPreserveFromTo()
            pArea = CType(pPoly, IArea)
            If bCentroid = True Then
              pFB.Shape = pArea.Centroid
            Else
              pFB.Shape = pArea.LabelPoint
            End If
            If bCopyFlds = True Then
              For i = 0 To Cntr2
                pFB.Value(aFlds(i, 1)) = pFeature.Value(aFlds(i, 0))
              Next i
            End If
            pFCur.InsertFeature(pFB)
            ' cntr is tested before it is incremented, so the first flush follows the 501st insert
            ' and later flushes follow every 500 inserts.
            If cntr = 500 Then
              pFCur.Flush()
              cntr = 0
              System.Windows.Forms.Application.DoEvents()
            End If
            cntr += 1
            FeatureCnt += 1
          End If

          ReleaseCOMObject(pFeature)
          pFeature = pFT.NextFeature()
          index += 1
          If G_CANCEL_ALL_PROCESSING = True Then
            Exit Do
          End If
        Loop

        pFCur.Flush()
        FCIOut.StopLoadOnlyMode()
        bLoadOnly = False
        FCIOut.StopEditing()
        bEditing = False
        ' FeatureCnt excludes empty shapes, and after a cancel it holds the partial count.
        Return FeatureCnt

      Catch E As Exception
        G_ERROR = True
        If G_DEBUG = True Then
          Initialization.ShowErrorMessage(E)
        Else
          ' With G_DEBUG set, the error is shown instead of rethrown, and the function yields 0
          ' after the Finally block.
          Throw
        End If

      Finally
        ' Both flags are cleared on success, so these lines close the session only when an
        ' exception left it open.
        If bLoadOnly = True Then FCIOut.StopLoadOnlyMode()
        If bEditing = True Then FCIOut.StopEditing()
        ReleaseCOMObject(pFCur)
        ReleaseCOMObject(pFB)
        ReleaseCOMObject(pFT)
        StatusMessage = ""
        InformProgress(0)
      End Try

    End Function

  End Class

End Namespace
