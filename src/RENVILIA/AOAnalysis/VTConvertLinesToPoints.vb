Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Writes one point per vertex of each input polyline. Every point carries the input feature's UID
''' value.
''' </summary>
Friend Class VTConvertLinesToPoints
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Both interfaces can be set only through the write-only properties below, and Calculate
    ''' checks each one before it does any work.
    ''' </summary>
    Private FCI As UTFeatureClassInterface
    Private FCIOut As UTFeatureClassInterface
    Private sUIDFld As String = ""

    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            ' Passing Nothing keeps any interface set earlier rather than clearing it.
            If Value Is Nothing Then Exit Property
            FCI = Value
        End Set
    End Property

    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Value Is Nothing Then Exit Property
            FCIOut = Value
        End Set
    End Property

    Friend WriteOnly Property SetInputUIDField() As String
        Set(ByVal Value As String)
            ' The name is not checked here; an empty or unknown name makes FindField in Calculate
            ' return -1, and the run stops there.
            sUIDFld = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the number of input features read, not points written; 0 if the inputs are not
    ''' usable.
    ''' </summary>
    Friend Function Calculate() As Integer
        Dim lFldIndex As Integer
        Dim pFeatBuf As ESRI.ArcGIS.Geodatabase.IFeatureBuffer = Nothing
        Dim pFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFeatCur2 As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pInFeat As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
        Dim nCnt As Integer = 0
        Dim lCnt As Integer = 0
        ' These flags record which modes have been entered, so the Finally block undoes only
        ' those.
        Dim bEditing As Boolean = False
        Dim bLoadOnly As Boolean = False
        Try
            ' All the checks run before any editing starts, so an early Return 0 leaves the
            ' Finally block nothing to stop.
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

            Dim pColl As IPointCollection
            Dim j As Integer, lCount As Integer
            Dim lOutputIndex As Integer

            lFldIndex = FCI.FeatureClass.FindField(sUIDFld)
            If lFldIndex = -1 Then
                MsgLog.AddMessage("Input UID field could not be found.", SEMessageType.mtError)
                Return 0
            End If
            Dim pFldMgr As New UTFieldManager(MsgLog)
            pFldMgr.FeatureClassInterface = FCIOut
            ' The output UID field takes the input field's type, so values copy across unchanged.
            lOutputIndex = pFldMgr.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(lFldIndex).Type, "", FCI.FeatureClass.Fields.Field(lFldIndex).Length)
            Dim pConverter As New VUConvertGeometry
            pFeatCur2 = FCI.GetFeatureCursor(Nothing)
            ' lCnt only scales the progress value; the cursor decides how many features are read.
            lCnt = FCI.FeatureCount
            ' The edit session opens before load-only mode, and the two are closed in reverse
            ' order. Each flag is set just after its call succeeds, so if StartLoadOnlyMode
            ' throws, only editing is stopped.
            FCIOut.StartEditing()
            bEditing = True
            FCIOut.StartLoadOnlyMode()
            bLoadOnly = True
            ' Passing True gives a buffering insert cursor, so rows are held until Flush writes
            ' them.
            pFeatCur = FCIOut.FeatureClass.Insert(True)
            ' One buffer serves every point; its shape and UID value are overwritten before each
            ' InsertFeature.
            pFeatBuf = FCIOut.FeatureClass.CreateFeatureBuffer
            pInFeat = pFeatCur2.NextFeature
            While Not pInFeat Is Nothing
                ' Example: after 3 of 8 features, Int gives 37 percent.
                InformProgress(CInt(Int(nCnt * 100 / lCnt)))
                ' A feature without a shape writes no points but is still counted in nCnt.
                If Not pInFeat.Shape Is Nothing Then
                    ' CType throws for a shape that is not a polyline, which ends the run through
                    ' the Catch block.
                    pColl = pConverter.PolyLineToPointCollection(CType(pInFeat.Shape, IPolyline))
                    If Not pColl Is Nothing Then
                        If Not pColl.PointCount = 0 Then
                            For j = 0 To pColl.PointCount - 1
                                pFeatBuf.Shape = pColl.Point(j)
                                ' All points taken from one line carry that line's UID value.
                                pFeatBuf.Value(lOutputIndex) = pInFeat.Value(lFldIndex)
                                pFeatCur.InsertFeature(pFeatBuf)
                                lCount += 1
                            Next j
                            ' The check runs once per input line, so a line with many vertices can
                            ' push the batch well past 500. For example, 480 rows plus a
                            ' 100-vertex line are flushed as 580.
                            If lCount > 500 Then
                                pFeatCur.Flush()
                                lCount = 0
                                ' This lets the application handle pending window messages between
                                ' batches.
                                Application.DoEvents()
                            End If
                        End If
                    End If
                    pColl = Nothing
                End If
                nCnt += 1
                ' Each input feature is released before the cursor fetches the next one.
                ReleaseCOMObject(pInFeat)
                pInFeat = pFeatCur2.NextFeature
                ' Cancelling is checked only after a whole line has been written, so rows inserted
                ' so far still get the final flush and normal shutdown.
                If G_CANCEL_ALL_PROCESSING = True Then Exit While
            End While
            pConverter = Nothing
            ' This writes the rows left after the last batch of more than 500 was flushed.
            pFeatCur.Flush()
            ' Each flag is cleared before its stop call, so the Finally block never repeats a stop
            ' that was already attempted.
            bLoadOnly = False
            FCIOut.StopLoadOnlyMode()
            bEditing = False
            FCIOut.StopEditing()
        Catch ex As System.Exception
            G_ERROR = True
            ' In debug mode the error is shown and not rethrown, so Calculate returns the count
            ' read before the failure.
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            ' This block runs on success, failure and cancel alike, releasing the COM objects and
            ' closing any mode still open.
            ReleaseCOMObject(pInFeat)
            ReleaseCOMObject(pFeatBuf)
            ReleaseCOMObject(pFeatCur)
            ReleaseCOMObject(pFeatCur2)
            If bLoadOnly Then FCIOut.StopLoadOnlyMode()
            If bEditing Then FCIOut.StopEditing()
            StatusMessage = ""
            InformProgress(0)
        End Try
        ' After a cancel, this is the number of lines handled before the loop exited.
        Return nCnt
    End Function

End Class
End Namespace
