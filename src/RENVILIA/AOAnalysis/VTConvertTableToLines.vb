' Turns each row of a non-spatial table into a two-point polyline, running from a from-X/Y pair of
' fields to a to-X/Y pair, and copies the row's UID into a polyline output class. The UID and the
' four coordinate field names are set through the write-only properties. Calculate first checks
' that all five fields exist, then streams rows through a table cursor and inserts through a
' buffered insert cursor inside an edit session and load-only mode. It returns the number of rows
' read.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing


Namespace RENVILIA.AOAnalysis
Friend Class VTConvertTableToLines
  Inherits BTProgressMonitor
  ''' <summary>
  ''' The input here is a plain table, so rows are read through ICursor rather than a feature
  ''' cursor.
  ''' </summary>
  Private TI As UTTableInterface
  Private FCIOut As UTFeatureClassInterface
  Private sUIDFld As String = ""
  Private sFldXF As String = ""
  Private sFldYF As String = ""
  Private sFldXT As String = ""
  Private sFldYT As String = ""

  Friend WriteOnly Property InputTableInterface() As UTTableInterface
    Set(ByVal Value As UTTableInterface)
      If Value Is Nothing = False Then
        TI = Value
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

  ''' <summary>
  ''' Field names for the start point; the end point uses SetFieldToX and SetFieldToY, and every
  ''' name is looked up only when Calculate runs.
  ''' </summary>
  Friend WriteOnly Property SetFieldFromX() As String
    Set(ByVal Value As String)
      sFldXF = Value
    End Set
  End Property

  Friend WriteOnly Property SetFieldFromY() As String
    Set(ByVal Value As String)
      sFldYF = Value
    End Set
  End Property

  Friend WriteOnly Property SetFieldToX() As String
    Set(ByVal Value As String)
      sFldXT = Value
    End Set
  End Property

  Friend WriteOnly Property SetFieldToY() As String
    Set(ByVal Value As String)
      sFldYT = Value
    End Set
  End Property

  ''' <summary>
  ''' A missing field sets G_ERROR as well as logging and returning 0, which the checks on the two
  ''' interfaces do not; all five lookups finish before anything is written.
  ''' </summary>
  Friend Function Calculate() As Integer
    Dim ioinC As Integer
    Dim iUIDFld As Integer
    Dim iFXFld As Integer
    Dim iFYFld As Integer
    Dim iTXFld As Integer
    Dim iTYFld As Integer
    Dim iCurrentField As Integer
    Dim enumTable As ICursor = Nothing
    Dim pFeatBuf As IFeatureBuffer = Nothing
    Dim pFeatCursor As IFeatureCursor = Nothing
    Dim pRow As IRow = Nothing
    Dim pFieldManager As UTFieldManager
    Dim iRecordCount As Integer
    Dim pPline As IPolyline
    Dim pFrom As IPoint
    Dim pTo As IPoint
    Dim i As Integer
    Dim bEditing As Boolean = False
    Dim bLoadOnly As Boolean = False

    ioinC = 0
    Try
      If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
        ErrorCode = 1
        MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
        Return 0
      End If

      If TI Is Nothing OrElse TI.Table Is Nothing Then
        ErrorCode = 1
        MsgLog.AddMessage("The input table has not been correctly specified.", SEMessageType.mtError)
        Return 0
      End If

      If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
        MsgLog.AddMessage("Output feature class is not a polyline feature class.", SEMessageType.mtError)
        Return 0
      End If

      StatusMessage = "Converting..."
      iUIDFld = TI.Table.FindField(sUIDFld)
      If iUIDFld = -1 Then
        MsgLog.AddMessage("Input UID field could not be found.", SEMessageType.mtError)
        G_ERROR = True
        Return 0
      End If

      iFXFld = TI.Table.FindField(sFldXF)
      If iFXFld = -1 Then
        MsgLog.AddMessage("Input from x field could not be found.", SEMessageType.mtError)
        G_ERROR = True
        Return 0
      End If

      iFYFld = TI.Table.FindField(sFldYF)
      If iFYFld = -1 Then
        MsgLog.AddMessage("Input from y field could not be found.", SEMessageType.mtError)
        G_ERROR = True
        Return 0
      End If

      iTXFld = TI.Table.FindField(sFldXT)
      If iTXFld = -1 Then
        MsgLog.AddMessage("Input to x field could not be found.", SEMessageType.mtError)
        G_ERROR = True
        Return 0
      End If

      iTYFld = TI.Table.FindField(sFldYT)
      If iTYFld = -1 Then
        MsgLog.AddMessage("Input to y field could not be found.", SEMessageType.mtError)
        G_ERROR = True
        Return 0
      End If

      pFieldManager = New UTFieldManager(MsgLog)
      pFieldManager.FeatureClassInterface = FCIOut
      ' Output UID column, resolved from the input field's name and type.
      iCurrentField = pFieldManager.GetFieldIndex(sUIDFld, TI.Table.Fields.Field(iUIDFld).Type, "", 30)
      enumTable = TI.GetCursor("")
      ' Only scales progress: 100 of 400 rows reports 25.
      iRecordCount = TI.RowCount

      FCIOut.StartEditing()
      bEditing = True
      FCIOut.StartLoadOnlyMode()
      bLoadOnly = True


      pFeatCursor = FCIOut.FeatureClass.Insert(True)
      pFeatBuf = FCIOut.FeatureClass.CreateFeatureBuffer
      pRow = enumTable.NextRow
      Do While pRow Is Nothing = False

        InformProgress(Int((ioinC * 100) / iRecordCount))

        ' New geometry objects are made for each row, so no feature shares a geometry with the one
        ' before it.
        pPline = New PolylineClass
        pFrom = New PointClass
        pTo = New PointClass

        ' Field values are converted to Double as they are passed; a null coordinate cannot be
        ' converted and ends the run through Catch.
        pFrom.PutCoords(pRow.Value(iFXFld), pRow.Value(iFYFld))
        pTo.PutCoords(pRow.Value(iTXFld), pRow.Value(iTYFld))
        ' Setting FromPoint and then ToPoint on the new polyline gives one segment between the two
        ' points.
        pPline.FromPoint = pFrom
        pPline.ToPoint = pTo
        pFeatBuf.Shape = pPline
        pFeatBuf.Value(iCurrentField) = pRow.Value(iUIDFld)
        pFeatCursor.InsertFeature(pFeatBuf)
        i = i + 1
        ' Buffered inserts are flushed once the counter passes 500, that is every 501 rows, and
        ' pending UI messages are processed.
        If i > 500 Then
          pFeatCursor.Flush()
          i = 0
          System.Windows.Forms.Application.DoEvents()
        End If
        pPline = Nothing
        ioinC += 1
        ReleaseCOMObject(pRow)
        pRow = enumTable.NextRow

        ' Read after the next row is fetched; a cancel keeps the lines already inserted.
        If G_CANCEL_ALL_PROCESSING Then
          Exit Do
        End If
      Loop
      ' Writes the last partial batch before load-only mode and editing end.
      pFeatCursor.Flush()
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
      ReleaseCOMObject(pRow)
      ReleaseCOMObject(pFeatBuf)
      ReleaseCOMObject(pFeatCursor)
      ReleaseCOMObject(enumTable)
      ' Reached with a flag still set only when an exception skipped the normal shutdown.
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
