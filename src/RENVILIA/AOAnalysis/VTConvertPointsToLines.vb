' Joins point features into polylines by grouping them on a UID field and ordering each group by a
' numeric order field. The result is either one multi-vertex line per group or one two-point
' segment per consecutive pair of points. Calculate validates the classes and fields and makes
' sure the output has a UID field of the input's type. It then queries each distinct UID value,
' collects and sorts that group's points, and inserts the lines through a buffered cursor inside
' an edit session in load-only mode.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
Friend Class VTConvertPointsToLines
    Inherits BTProgressMonitor

    Private FCI As UTFeatureClassInterface
    Private FCIOut As UTFeatureClassInterface
    ''' <summary>
    ''' Field that groups points into lines; it must repeat across the points of one line rather
    ''' than identify single points.
    ''' </summary>
    Private sUIDFld As String = ""
    ''' <summary>
    ''' Field whose numeric values set vertex order within a group.
    ''' </summary>
    Private sOrderFld As String = ""
    ''' <summary>
    ''' When True, a group of n points yields n - 1 separate two-point lines instead of one line.
    ''' </summary>
    Private bSplit As Boolean = False

    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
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
            sUIDFld = Value
        End Set

    End Property

    Friend WriteOnly Property SetInputOrderField() As String
        Set(ByVal Value As String)
            sOrderFld = Value
        End Set
    End Property

    Friend WriteOnly Property SplitLinesIntoSegments() As Boolean
        Set(ByVal Value As Boolean)
            bSplit = Value
        End Set
    End Property

    Friend Function Calculate() As Integer
        Dim pInFeat As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
        Dim pFeatBuf As ESRI.ArcGIS.Geodatabase.IFeatureBuffer = Nothing
        Dim pFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFeatCur2 As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        ' nFldIndex and nFldIndex2 are the input UID and order fields; lOutputIndex is the UID
        ' field in the output; nCnt is the returned number of lines.
        Dim nCnt As Integer = 0, nFldIndex As Integer, lOutputIndex As Integer
        Dim nFldIndex2 As Integer
        Dim bEditing As Boolean = False, bLoadOnly As Boolean = False
        Try
            ' These checks sit inside the Try, so Finally still runs on each early return of 0,
            ' with no edit modes open yet.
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
            If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
                MsgLog.AddMessage("Output feature class is not a polyline feature class.", SEMessageType.mtError)
                Return 0
            End If
            StatusMessage = "Converting..."


            nFldIndex = FCI.FeatureClass.FindField(sUIDFld)
            nFldIndex2 = FCI.FeatureClass.FindField(sOrderFld)
            If nFldIndex = -1 Then
                MsgLog.AddMessage("Input UID field could not be found.", SEMessageType.mtError)
                Return 0
            End If

            If nFldIndex2 = -1 Then
                MsgLog.AddMessage("Input order field could not be found.", SEMessageType.mtError)
                Return 0
            End If

            ' Only string, date and geometry order fields are rejected; the values are read into a
            ' Double array for sorting.
            If FCI.FeatureClass.Fields.Field(nFldIndex2).Type = esriFieldType.esriFieldTypeString Or FCI.FeatureClass.Fields.Field(nFldIndex2).Type = esriFieldType.esriFieldTypeGeometry Or FCI.FeatureClass.Fields.Field(nFldIndex2).Type = esriFieldType.esriFieldTypeDate Then
                MsgLog.AddMessage("The order field must be numeric.", SEMessageType.mtError)
                Return 0
            End If
            Dim pFldMgr As New UTFieldManager(MsgLog)
            pFldMgr.FeatureClassInterface = FCIOut

            ' The output UID field is looked up by the input's UID field name and type, so each
            ' output line can carry the group's value.
            lOutputIndex = pFldMgr.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(nFldIndex).Type, "", 30)
            Dim pConverter As New VUConvertGeometry
            Dim j As Integer, lCount2 As Integer, lCntFeat As Integer
            Dim pPntArr() As IPoint, pLine As IPolyline, pColl As IPointCollection
            Dim dblArr() As Double, pQueryFilter As IQueryFilter
            pQueryFilter = New QueryFilter
            FCIOut.StartEditing()
            bEditing = True
            FCIOut.StartLoadOnlyMode()
            bLoadOnly = True
            pFeatCur = FCIOut.FeatureClass.Insert(True)
            pFeatBuf = FCIOut.FeatureClass.CreateFeatureBuffer
            ' The distinct UID values come back as strings and are used both to build the queries
            ' and as the value written to each output line.
            Dim sWhere() As String = Utilities.VectorUniqueValues(FCI, sUIDFld, 0)
            For i As Integer = 0 To sWhere.GetUpperBound(0)
                ' Progress counts groups, not points; for example, the second of four groups (i =
                ' 1) reports 25.
                InformProgress(CInt(Int(i * 100 / (sWhere.GetUpperBound(0) + 1))))

                If FCI.FeatureClass.Fields.Field(nFldIndex).Type = esriFieldType.esriFieldTypeString Then
                    ' String UIDs are quoted, with embedded single quotes doubled, so a value such
                    ' as A'B becomes 'A''B'. Numeric values are inserted unquoted.
                    pQueryFilter.WhereClause = sUIDFld & " = '" & sWhere(i).Replace("'", "''") & "'"

                Else
                    pQueryFilter.WhereClause = sUIDFld & " = " & sWhere(i)
                End If
                pFeatCur2 = FCI.FeatureClass.Search(pQueryFilter, False)
                ' The count uses the same filter as the cursor and sizes the point and order
                ' arrays for this group.
                lCount2 = FCI.FeatureClass.FeatureCount(pQueryFilter)
                If lCount2 = 1 Then
                    MsgLog.AddMessage("Warning: a unique ID corresponded to only one record in the point dataset, so a line could not be created. Please ensure the uidfield you specified corresponds to the collection of points that make up a line, and is not a unique ID for each point", SEMessageType.mtWarning)
                Else
                    ReDim pPntArr(lCount2 - 1)
                    ReDim dblArr(lCount2 - 1)
                    lCntFeat = 0
                    pInFeat = pFeatCur2.NextFeature
                    While Not pInFeat Is Nothing
                        If Not pInFeat.Shape Is Nothing Then
                            ' Points with an empty or null shape, or a null order value, are left
                            ' out of the line.
                            If pInFeat.Shape.IsEmpty = False AndAlso Not IsDBNull(pInFeat.Value(nFldIndex2)) Then
                                pPntArr(lCntFeat) = pInFeat.ShapeCopy
                                dblArr(lCntFeat) = pInFeat.Value(nFldIndex2)
                                lCntFeat += 1
                            End If
                        End If
                        ReleaseCOMObject(pInFeat)
                        pInFeat = pFeatCur2.NextFeature
                    End While
                    ' Trimming the arrays to the points actually kept stops unfilled slots, which
                    ' hold a 0 key and a Nothing point, from being sorted in with the rest. For
                    ' example, 5 records with one null order value become 4 entries.
                    If lCntFeat < lCount2 Then
                        ReDim Preserve pPntArr(lCntFeat - 1)
                        ReDim Preserve dblArr(lCntFeat - 1)
                        lCount2 = lCntFeat
                    End If
                    ' Sorting the order keys reorders the point array the same way. For example,
                    ' order values 3, 1, 2 on points C, A, B give A, B, C; equal order values have
                    ' no guaranteed relative order.
                    Array.Sort(dblArr, pPntArr)
                    If bSplit = True Then
                        Dim lTmp As Integer = 0
                        ' Each pass joins point j to point j + 1, so three sorted points A, B, C
                        ' give the segments A–B and B–C.
                        For j = 0 To lCount2 - 2
                            pLine = New PolylineClass
                            pLine.FromPoint = pPntArr(j)
                            pLine.ToPoint = pPntArr(j + 1)
                            pFeatBuf.Shape = pLine
                            pFeatBuf.Value(lOutputIndex) = sWhere(i)
                            pFeatCur.InsertFeature(pFeatBuf)
                            nCnt += 1
                            lTmp += 1
                            ' Segments are flushed every 500 and once more after the group, so a
                            ' large group does not hold all its inserts in memory.
                            If lTmp = 500 Then
                                pFeatCur.Flush()
                                lTmp = 0
                            End If
                        Next j
                        pFeatCur.Flush()
                    Else
                        pLine = New PolylineClass
                        pColl = pLine
                        For j = 0 To lCount2 - 1
                            pColl.AddPoint(pPntArr(j))
                        Next j
                        ' A group whose points were all skipped produces an empty point
                        ' collection, which is reported instead of being written as an empty line.
                        If Not pColl Is Nothing Then
                            If Not pColl.PointCount = 0 Then
                                pFeatBuf.Shape = pLine
                                pFeatBuf.Value(lOutputIndex) = sWhere(i)
                                pFeatCur.InsertFeature(pFeatBuf)
                                pFeatCur.Flush()
                                nCnt += 1
                            Else
                                MsgLog.AddMessage("Unable to create line: no points detected. Please check the output of this command carefully.", SEMessageType.mtWarning)
                            End If
                        Else
                            MsgLog.AddMessage("Unable to create line: no points detected. Please check the output of this command carefully.", SEMessageType.mtWarning)
                        End If


                    End If
                End If
                ReleaseCOMObject(pFeatCur2)
                Application.DoEvents()
                ' Cancellation is checked after each group; the code after the loop still flushes
                ' and closes the edit session.
                If G_CANCEL_ALL_PROCESSING = True Then Exit For
            Next i
            ' The mode flags are cleared after each successful stop, so Finally only closes modes
            ' left open by an exception.
            pFeatCur.Flush()
            FCIOut.StopLoadOnlyMode()
            bLoadOnly = False
            FCIOut.StopEditing()
            bEditing = False
        Catch ex As System.Exception
            G_ERROR = True
            ' In debug mode the error is shown and execution continues to the final Return, which
            ' reports the lines inserted before the failure.
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            ReleaseCOMObject(pInFeat)
            ReleaseCOMObject(pFeatBuf)
            ReleaseCOMObject(pFeatCur)
            If bLoadOnly Then FCIOut.StopLoadOnlyMode()
            If bEditing Then FCIOut.StopEditing()
            ReleaseCOMObject(pFeatCur2)
            StatusMessage = ""
            InformProgress(0)
        End Try
        Return nCnt
    End Function

End Class
End Namespace
