' Fills numeric attribute fields of a feature class with values taken from each feature's
' geometry: area, perimeter or length scaled by a multiplier, or point coordinates optionally
' projected into another spatial reference. Each Table function first calls FindOrCreateField to
' get a Double field's index, then walks every row with an update cursor, writes the value and
' saves the row. A result of False means the field could not be prepared or an exception was shown
' to the user. True means the pass finished, including when the class has no features. The cursor
' is released in Finally so it is freed on every exit path.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
Module ModTableTools

    ''' <summary>
    ''' Writes each feature's shape area times dMultiplier into sFldName. The shape must support
    ''' IArea (polygons), or the assignment fails, the error is shown and False is returned.
    ''' </summary>
    Public Function TableAddArea(ByVal pFC As IFeatureClass, Optional ByVal sFldName As String = "AREA", Optional ByVal dMultiplier As Double = 1.0) As Boolean
        TableAddArea = False
        Dim pCursor As IFeatureCursor = Nothing
        Try
            ' A -1 index means FindOrCreateField has already shown its error, so the function
            ' stops and returns False without opening a cursor.
            Dim pAreaFld As Long = FindOrCreateField(pFC, sFldName, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            If pAreaFld = -1 Then
                TableAddArea = False
                Exit Function
            End If

            Dim lFCount As Long = pFC.FeatureCount(Nothing)
            ' With zero features nothing is written, but the field has still been created, and the
            ' result stays False.
            If lFCount = 0 Then
            Else
                Dim pArea As ESRI.ArcGIS.Geometry.IArea
                Dim pFeature As IFeature
                ' A Nothing filter selects every row, so existing values in the field are
                ' overwritten. The True argument asks for a recycling cursor.
                pCursor = pFC.Update(Nothing, True)
                pFeature = pCursor.NextFeature
                While Not pFeature Is Nothing
                    pArea = pFeature.Shape
                    ' For example, an area of 25000 in map units with dMultiplier 0.0001 stores
                    ' 2.5.
                    pFeature.Value(pAreaFld) = (pArea.Area * dMultiplier)
                    pCursor.UpdateFeature(pFeature)
                    pArea = Nothing
                    ReleaseCOMObject(pFeature)
                    pFeature = pCursor.NextFeature
                End While
                pFeature = Nothing
                ReleaseCOMObject(pCursor)
                ' Clearing the variable after the release keeps the Finally block from releasing
                ' the same cursor a second time.
                pCursor = Nothing
                TableAddArea = True
            End If
        Catch ex As Exception
            ' Errors are reported with a message box rather than rethrown, so callers see only the
            ' Boolean result.
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        Finally
            If Not pCursor Is Nothing Then ReleaseCOMObject(pCursor)
        End Try
    End Function

    ''' <summary>
    ''' Perimeter is the Length of the shape read as ICurve, so a polygon gives its boundary length.
    ''' Unlike TableAddArea, this function returns True when the class is empty.
    ''' </summary>
    Friend Function TableAddPerim(ByVal pFC As IFeatureClass, Optional ByVal sFldName As String = "PERIMETER", Optional ByVal dMultiplier As Double = 1.0) As Boolean
        TableAddPerim = False
        Dim pCursor As IFeatureCursor = Nothing
        Try
            Dim pLenFld As Long = FindOrCreateField(pFC, sFldName, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            If pLenFld = -1 Then
                TableAddPerim = False
                Exit Function
            End If

            Dim lFCount As Long = pFC.FeatureCount(Nothing)
            Dim pCurve As ESRI.ArcGIS.Geometry.ICurve
            Dim pFeature As IFeature
            If lFCount = 0 Then
            Else
                lFCount = 0
                pCursor = pFC.Update(Nothing, True)
                pFeature = pCursor.NextFeature
                While Not pFeature Is Nothing
                    ' A shape that does not implement ICurve, such as a point, raises a cast error
                    ' here, which ends the whole pass through the Catch block.
                    pCurve = CType(pFeature.Shape, ESRI.ArcGIS.Geometry.ICurve)
                    pFeature.Value(pLenFld) = (pCurve.Length * dMultiplier)
                    pCursor.UpdateFeature(pFeature)
                    pCurve = Nothing
                    ReleaseCOMObject(pFeature)
                    pFeature = pCursor.NextFeature
                End While
            End If
            pFeature = Nothing
            TableAddPerim = True
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        Finally
            If Not pCursor Is Nothing Then ReleaseCOMObject(pCursor)
        End Try

    End Function
   ''' <summary>
   ''' Writes a point's X and Y into two Double fields. When bReproject is set, the coordinates are
   ''' written in pOutSR rather than in the class's own spatial reference.
   ''' </summary>
   Public Function TableAddXY(ByVal pFC As IFeatureClass, ByVal sXFld As String, ByVal sYFld As String, ByVal bReproject As Boolean, ByVal pOutSR As ESRI.ArcGIS.Geometry.ISpatialReference) As Boolean
        TableAddXY = False
        Dim pFeatCursor As IFeatureCursor = Nothing
        Try
            Dim pXFld As Long = FindOrCreateField(pFC, sXFld, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            Dim pYFld As Long = FindOrCreateField(pFC, sYFld, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            If pXFld = -1 Or pYFld = -1 Then
                TableAddXY = False
                Exit Function
            End If
            Dim pFeature As IFeature
            Dim pGeoDS As IGeoDataset = pFC
            Dim pGeo As IGeometry
            Dim pPt, pNewPt As IPoint
            Dim pInSR As ISpatialReference = pGeoDS.SpatialReference
            ' A class with an unknown coordinate system cannot be projected, so reprojection is
            ' turned off and the raw coordinates are written instead.
            If TypeOf pInSR Is UnknownCoordinateSystem Then bReproject = False
            Dim lFCount As Long = pFC.FeatureCount(Nothing)
            If lFCount = 0 Then
            Else
                lFCount = 0
                pFeatCursor = pFC.Update(Nothing, True)
                pFeature = pFeatCursor.NextFeature
                While Not pFeature Is Nothing
                    If Not pFeature.Shape Is Nothing AndAlso Not pFeature.Shape.IsEmpty Then
                        ' ShapeCopy is used so that projecting the point never changes the stored
                        ' geometry. Assigning it to an IPoint makes this function work only for
                        ' point feature classes.
                        pPt = pFeature.ShapeCopy

                        If bReproject Then
                            pGeo = pPt
                            ' The copy is tagged with the class's spatial reference before
                            ' Project, so the transformation has a known source.
                            pGeo.SpatialReference = pInSR
                            pGeo.Project(pOutSR)
                            pNewPt = pGeo
                            pFeature.Value(pXFld) = pNewPt.X
                            pFeature.Value(pYFld) = pNewPt.Y
                            pNewPt = Nothing
                        Else
                            pFeature.Value(pXFld) = pPt.X
                            pFeature.Value(pYFld) = pPt.Y
                        End If
                        pFeatCursor.UpdateFeature(pFeature)
                        pGeo = Nothing
                    Else
                        ' Rows with a missing or empty shape get -999 in both fields, so every row
                        ' ends up with a value.
                        pFeature.Value(pXFld) = -999
                        pFeature.Value(pYFld) = -999
                        pFeatCursor.UpdateFeature(pFeature)
                    End If
                    pPt = Nothing
                    ReleaseCOMObject(pFeature)
                    pFeature = pFeatCursor.NextFeature
                End While
            End If
            TableAddXY = True
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        Finally
            If Not pFeatCursor Is Nothing Then ReleaseCOMObject(pFeatCursor)
        End Try

    End Function
    ''' <summary>
    ''' Same steps as TableAddPerim, applied to line features. It writes Length times dMultiplier
    ''' and also returns True for an empty class.
    ''' </summary>
    Friend Function TableAddLength(ByVal pFC As IFeatureClass, Optional ByVal sFldName As String = "LENGTH", Optional ByVal dMultiplier As Double = 1.0) As Boolean
        TableAddLength = False
        Dim pCursor As IFeatureCursor = Nothing
        Try
            Dim pLenFld As Long = FindOrCreateField(pFC, sFldName, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            If pLenFld = -1 Then
                TableAddLength = False
                Exit Function
            End If

            Dim lFCount As Long = pFC.FeatureCount(Nothing)
            If lFCount = 0 Then
            Else
                Dim pCurve As ESRI.ArcGIS.Geometry.ICurve
                Dim pFeature As IFeature
                pCursor = pFC.Update(Nothing, True)
                pFeature = pCursor.NextFeature
                While Not pFeature Is Nothing
                    pCurve = CType(pFeature.Shape, ESRI.ArcGIS.Geometry.ICurve)
                    pFeature.Value(pLenFld) = (pCurve.Length * dMultiplier)
                    pCursor.UpdateFeature(pFeature)
                    ReleaseCOMObject(pFeature)
                    pFeature = pCursor.NextFeature
                End While
            End If
            TableAddLength = True
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        Finally
            If Not pCursor Is Nothing Then ReleaseCOMObject(pCursor)
        End Try

    End Function
    ''' <summary>
    ''' Returns the index of a field named sName with type pFldType, reusing a matching field and
    ''' otherwise adding one. It returns -1 after showing an error.
    ''' </summary>
    Friend Function FindOrCreateField(ByVal pFC As IFeatureClass, ByVal sName As String, ByVal pFldType As ESRI.ArcGIS.Geodatabase.esriFieldType) As Integer

        Try
            ' The Table functions pass a plain feature class; AddNewField takes it in a wrapper.
            Dim FCI As New UTFeatureClassInterface With {.FeatureClass = pFC}

            'If the existing field's type differs, the field is deleted and recreated. Note: Length is not handled!
            Dim IsNewField As Boolean = True
            Dim lFieldIndx As Integer = FCI.FeatureClass.FindField(sName)
            If lFieldIndx <> -1 Then
                ' A type mismatch deletes the field together with all its data before a new field
                ' with the same name is added.
                If Not FCI.FeatureClass.Fields.Field(lFieldIndx).Type = pFldType Then
                    FCI.FeatureClass.DeleteField(FCI.FeatureClass.Fields.Field(lFieldIndx))
                Else
                    IsNewField = False
                End If
            End If

            If IsNewField = True Then
                ' The index comes from AddNewField, because deleting a field can shift the
                ' positions of the other fields.
                lFieldIndx = AddNewField(sName, FCI, pFldType, 0, 0)
            End If
            Return lFieldIndx

        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
            ' The -1 matches the "field not found" value of FindField, which is the value the
            ' Table functions check for.
            Return -1

        End Try

    End Function


End Module
End Namespace
