Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis

    ''' <summary>
    ''' Class for adding length field to a polyline shapefile and calculating it.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class TTAddLength
        Inherits BTProgressMonitor

        Private FCI As UTFeatureClassInterface
        Private UC As UTUnitConverter

        Private sLength As String = ""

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
        ''' Set the name for the length field
        ''' </summary>
        ''' <remarks></remarks>
        Friend WriteOnly Property LengthField() As String
            Set(ByVal value As String)
                sLength = value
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
        ''' Add length field and calculate it
        ''' </summary>
        ''' <returns>
        ''' <para>Integer value: -1 if a non-polyline feature class has been provided, 0 if error has occurred, ie. NoOfFeatures in output >= 0</para>
        ''' </returns>
        ''' <remarks></remarks>
        Friend Function Calculate() As Integer
            ' No feature class has been specified
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                ErrorCode = 1
                MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            ' Input feature is not a polyline feature class
            If FCI.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
                MsgLog.AddMessage("The input feature class is not a polyline feature class.", SEMessageType.mtError)
                ' -1 tells a wrong geometry type apart from the 0 returned for every other
                ' failure.
                Return -1
            End If

            Dim N, c As Integer
            Dim LengthIdx As Integer

            Dim fCursor As IFeatureCursor = Nothing
            Dim feat As IFeature

            Dim pl As IPolyline
            Dim bEditing As Boolean = False

            Try
                ' Check the given output fields
                LengthIdx = FCI.FeatureClass.FindField(sLength)
                ' FindField returns -1 for a missing field, and a Double field is added only then.
                ' An existing field is reused only when UpdateField is True.
                If LengthIdx > -1 And Not bUpdate Then
                    MsgLog.AddMessage("A field with that name (" & sLength & ") already exists. Please specify a new name.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                Else
                    If LengthIdx = -1 Then LengthIdx = AddNewField(sLength, FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
                End If

                ' Start editing feature class
                Call FCI.StartEditing()
                bEditing = True
                FCI.StartLoadOnlyMode()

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

                    pl = feat.Shape
                    ' Missing or empty shapes are skipped and not counted in the result.
                    If (Not pl Is Nothing) AndAlso (Not pl.IsEmpty) Then
                        If UC Is Nothing Then
                            feat.Value(LengthIdx) = pl.Length
                        Else
                            feat.Value(LengthIdx) = UC.ConvertLength(pl.Length)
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
                        ReleaseCOMObject(feat)
                        Exit Do
                    End If
                Loop
                FCI.StopLoadOnlyMode()
                Call FCI.StopEditing()
                bEditing = False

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
                If bEditing Then
                    FCI.StopLoadOnlyMode()
                    Call FCI.StopEditing()
                End If

                StatusMessage = ""
                InformProgress(0)
            End Try
        End Function
    End Class

End Namespace
