Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis

    ''' <summary>
    ''' Class for adding area and perimeter fields to a polygon shapefile and calculating them.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class TTAddAreaPerim
        Inherits BTProgressMonitor

        Private FCI As UTFeatureClassInterface
        Private UC As UTUnitConverter

        Private sArea As String = ""
        Private sPerim As String = ""
        Private bArea As Boolean = False
        Private bPerim As Boolean = False

        Private bUpdate As Boolean = False

        ''' <summary>
        ''' Set the interface for the input feature class
        ''' </summary>
        ''' <remarks></remarks>
        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                ' Nothing is ignored, so a feature class set earlier stays in place.
                If value IsNot Nothing Then
                    FCI = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Set the unit converter to convert from input to output units
        ''' </summary>
        ''' <remarks></remarks>
        Friend WriteOnly Property UnitConverter() As UTUnitConverter
            Set(ByVal value As UTUnitConverter)
                UC = value
            End Set
        End Property

        ''' <summary>
        ''' Set the name for the area field
        ''' </summary>
        ''' <remarks></remarks>
        Friend WriteOnly Property AreaField() As String
            Set(ByVal value As String)
                sArea = value
                bArea = True ' Indicates that the area is to be calculated
            End Set
        End Property

        ''' <summary>
        ''' Set the name for the perimeter field
        ''' </summary>
        ''' <remarks></remarks>
        Friend WriteOnly Property PerimeterField() As String
            Set(ByVal value As String)
                sPerim = value
                bPerim = True ' Indicates that the perimeter/length is to be calculated
            End Set
        End Property

        Friend WriteOnly Property UpdateField() As Boolean
            Set(ByVal value As Boolean)
                ' When True, an existing field of the given name is overwritten. When False, its
                ' existence is an error.
                bUpdate = value
            End Set
        End Property

        ''' <summary>
        ''' Add area and perimeter fields and calculate them
        ''' </summary>
        ''' <returns>
        ''' <para>Integer value: -1 if a non-polygon feature class has been provided, 0 if error has occurred, ie. NoOfFeatures in output >= 0</para>
        ''' </returns>
        ''' <remarks></remarks>
        Friend Function Calculate() As Integer
            ' No area or perimeter fields have been provided
            If Not (bArea Or bPerim) Then Return 0

            ' No feature class has been specified
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                ' ErrorCode 1 marks a missing feature class; the wrong-type case below sets no
                ' code.
                ErrorCode = 1
                MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            ' Input feature is not a polygon feature class
            If FCI.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                MsgLog.AddMessage("The input feature class is not a polygon feature class.", SEMessageType.mtError)
                ' -1 tells a wrong geometry type apart from the 0 returned for every other
                ' failure.
                Return -1
            End If

            Dim i As Integer
            Dim AreaIdx, PerimIdx, N, c As Integer

            Dim ar As IArea
            Dim pl As ICurve

            Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim fCursor As IFeatureCursor = Nothing
            Dim feat As IFeature

            Dim poly As IPolygon
            Dim bEditing, bLoadOnly As Boolean

            Try
                ' Check the given output fields
                If bArea Then
                    AreaIdx = FCI.FeatureClass.FindField(sArea)
                    ' FindField gives -1 when the field does not exist, and a new Double field is
                    ' added only then.
                    If AreaIdx > -1 And Not bUpdate Then
                        MsgLog.AddMessage("A field with that name (" & sArea & ") already exists. Please specify a new name.", SEMessageType.mtError)
                        G_ERROR = True
                        Return 0
                    Else
                        If AreaIdx = -1 Then AreaIdx = AddNewField(sArea, FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
                    End If
                End If
                If bPerim Then
                    PerimIdx = FCI.FeatureClass.FindField(sPerim)
                    If PerimIdx <> -1 And Not bUpdate Then
                        MsgLog.AddMessage("A field with that name (" & sPerim & ") already exists. Please specify a new name.", SEMessageType.mtError)
                        G_ERROR = True
                        Return 0
                    Else
                        If PerimIdx = -1 Then PerimIdx = AddNewField(sPerim, FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
                    End If

                    ' Looked up again after the perimeter field may have been added, so both
                    ' indices come from the current field list.
                    If bArea Then AreaIdx = FCI.FeatureClass.FindField(sArea)
                End If

                ' Start editing feature class
                Call FCI.StartEditing()
                bEditing = True
                FCI.StartLoadOnlyMode()
                bLoadOnly = True

                fCursor = FCI.GetUpdateCursor(Nothing)
                N = FCI.FeatureCount

                ' Cancel if the feature class has no features
                If N = 0 Then
                    ' An empty feature class returns 0, the same value as a failure.
                    Return 0
                End If

                feat = fCursor.NextFeature()

                StatusMessage = "Updating table..."
                c = 1
                Dim j As Integer = 0

                Do Until feat Is Nothing
                    ' Update the progress bar
                    InformProgress((c * 100) / N)

                    poly = feat.Shape
                    ' Features with no shape or an empty one are neither written nor counted.
                    If (Not poly Is Nothing) AndAlso (Not poly.IsEmpty) Then
                        If bArea Then
                            ' The polygon is read through IArea here and through ICurve below; a
                            ' polygon implements both.
                            ar = poly
                            If UC Is Nothing Then
                                feat.Value(AreaIdx) = ar.Area
                            Else
                                feat.Value(AreaIdx) = UC.ConvertArea(ar.Area)
                            End If
                        End If
                        If bPerim Then
                            pl = poly
                            If UC Is Nothing Then
                                feat.Value(PerimIdx) = pl.Length
                            Else
                                feat.Value(PerimIdx) = UC.ConvertLength(pl.Length)
                            End If
                        End If
                        Call fCursor.UpdateFeature(feat)
                        j += 1
                    End If

                    ' Each feature is released before the next is fetched; the cursor is released
                    ' in Finally.
                    ReleaseCOMObject(feat)
                    feat = fCursor.NextFeature
                    c += 1

                    ' Cancelling only ends the loop; editing is still stopped and the count so far
                    ' is returned.
                    If G_CANCEL_ALL_PROCESSING = True Then
                        Exit Do
                    End If
                Loop
                bLoadOnly = False
                FCI.StopLoadOnlyMode()
                bEditing = False
                Call FCI.StopEditing()

                ' Can be below N when shapes were empty or the run was cancelled.
                Return j
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ReleaseCOMObject(fCursor)
                If bLoadOnly Then FCI.StopLoadOnlyMode()
                If bEditing Then Call FCI.StopEditing()

                StatusMessage = ""
                InformProgress(0)
            End Try
        End Function
    End Class

End Namespace
