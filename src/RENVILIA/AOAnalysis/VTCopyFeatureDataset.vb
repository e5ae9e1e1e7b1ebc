' Copies features from an input class to an output class, with an optional attribute filter and an
' optional field copy. The field copy uses a map built by CopyFCFieldsToNewFC. Each feature's
' geometry is copied and, when mapping is on, each mapped input value is written to its mapped
' output field. Calculate inserts through a buffered insert cursor inside an edit session and
' load-only mode and returns the number of features copied.
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
Friend Class VTCopyFeatureDataset
  Inherits BTProgressMonitor
  Private FCI As UTFeatureClassInterface
  Private FCIOut As UTFeatureClassInterface
  ''' <summary>
  ''' Defaults to copying attributes; Calculate clears it when no field map comes back, and it then
  ''' stays cleared for later calls.
  ''' </summary>
  Private bCopyFields As Boolean = True
  Private sWhere As String = ""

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

  Friend WriteOnly Property CopyFields() As Boolean
    Set(ByVal Value As Boolean)
      bCopyFields = Value
    End Set
  End Property

  Friend WriteOnly Property WhereClause() As String
    Set(ByVal Value As String)
      sWhere = Value
    End Set
  End Property

  Friend Function Calculate() As Integer
    Dim iRecordCount As Integer
    Dim ic As Integer
    Dim pFeature As IFeature = Nothing
    Dim pFeatBuf As IFeatureBuffer = Nothing
    Dim pFeatCursor As IFeatureCursor = Nothing
    Dim pFeatCursor2 As IFeatureCursor = Nothing
    Dim i As Integer 'Counter of number of features copied
    Dim j As Integer 'Field map loop counter
    Dim p As Integer 'Counter used to flush every 500 features
    Dim bEditing As Boolean = False
    Dim bLoadOnly As Boolean = False

    iRecordCount = 0
    Try
      If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
        ErrorCode = 1
        MsgLog.AddMessage("The output feature class has not been specified correctly.", SEMessageType.mtError)
        Return 0
      End If

      If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
        ErrorCode = 1
        MsgLog.AddMessage("The input feature class has not been specified correctly.", SEMessageType.mtError)
        Return 0
      End If

      StatusMessage = "Copying..."
      ' Row j maps input field index FieldMap(j,0) to output index FieldMap(j,1); ic holds the
      ' last row index.
      Dim FieldMap As Integer(,) = Nothing
      If bCopyFields = True Then
        'first, create the output fields
        bCopyFields = False
        ' The flag is cleared first and restored only if a map comes back, so a failed mapping
        ' gives a geometry-only copy.
        FieldMap = CopyFCFieldsToNewFC(FCI, FCIOut)
        If FieldMap Is Nothing = False Then
          bCopyFields = True
          ic = FieldMap.GetUpperBound(0)
        End If
      End If

      ' An empty clause leaves the input interface's existing where clause unchanged.
      If sWhere <> "" Then
        ' Set on the input interface before the cursor and the count are taken below.
        FCI.WhereClause = sWhere
      End If

      pFeatCursor = FCI.GetFeatureCursor(Nothing)
      iRecordCount = FCI.FeatureCount
      i = 0
      FCIOut.StartEditing()
      bEditing = True
      FCIOut.StartLoadOnlyMode()
      bLoadOnly = True
      pFeatCursor2 = FCIOut.FeatureClass.Insert(True)
      pFeatBuf = FCIOut.FeatureClass.CreateFeatureBuffer
      pFeature = pFeatCursor.NextFeature
      Do While pFeature Is Nothing = False
        InformProgress(Int((i * 100) / iRecordCount))
        ' ShapeCopy gives the buffer its own geometry instead of the input feature's.
        pFeatBuf.Shape = pFeature.ShapeCopy

        If bCopyFields Then
          For j = 0 To ic
            pFeatBuf.Value(FieldMap(j, 1)) = pFeature.Value(FieldMap(j, 0))
          Next
        End If
        pFeatCursor2.InsertFeature(pFeatBuf)
        p += 1
        ' Buffered inserts are flushed every 501 features, and pending UI messages are processed.
        If p > 500 Then
          pFeatCursor2.Flush()
          p = 0
          System.Windows.Forms.Application.DoEvents()
        End If
        i += 1
        ReleaseCOMObject(pFeature)
        pFeature = pFeatCursor.NextFeature
        If G_CANCEL_ALL_PROCESSING Then
          Exit Do
        End If
      Loop
      ' Writes the last partial batch before load-only mode and editing end.
      pFeatCursor2.Flush()
      FCIOut.StopLoadOnlyMode()
      bLoadOnly = False
      FCIOut.StopEditing()
      bEditing = False

    Catch myex As Exception
      G_ERROR = True
      If G_DEBUG Then
        ShowErrorMessage(myex)
      Else
        Throw
      End If
    Finally
      ' A flag is still set only when an exception skipped the normal shutdown.
      If bLoadOnly Then
        FCIOut.StopLoadOnlyMode()
      End If
      If bEditing Then
        FCIOut.StopEditing()
      End If
      ReleaseCOMObject(pFeature)
      ReleaseCOMObject(pFeatBuf)
      ReleaseCOMObject(pFeatCursor2)
      ReleaseCOMObject(pFeatCursor)
      StatusMessage = ""
      InformProgress(0)
    End Try
    ' i counts inserted features; after a cancel, or an error swallowed in debug mode, it is the
    ' partial count.
    Return i
  End Function
End Class
End Namespace
