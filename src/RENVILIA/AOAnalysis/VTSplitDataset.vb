Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Math
Imports GardaTia.RENVILIA.AOExt

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Creates one output feature class per unique value of a field. Each matching feature's shape
    ''' and copied fields go into that output.
    ''' </summary>
    Friend Class VTSplitDataset
        Inherits BTProgressMonitor

        'A component for splititng a single geodataset into a set of parts according to a unique value field

        'internal variables
        Private FCI As UTFeatureClassInterface
        Private sOutWS As String = ""
        Private sPrefix As String = ""

        'constructor
        Friend Sub New()

        End Sub

        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCI = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property OutputWorkspaceLocation() As String
            Set(ByVal Value As String)
                sOutWS = Value
            End Set
        End Property

        Friend WriteOnly Property Prefix() As String
            Set(ByVal Value As String)
                sPrefix = Value
            End Set
        End Property

        Friend Function SplitByUniqueValueField(ByVal sField As String) As Integer

            'split method that creates a set of output datasets for each unique value in sField
            Dim UTFCI As UTFeatureClassInterface
            Dim lFieldPos As Integer
            Dim i As Integer
            Dim sOutName As String = ""
            Dim sSeed() As String
            Dim iCur As IFeatureCursor = Nothing
            Dim iFeat As IFeature
            Dim iBuf As IFeatureBuffer = Nothing
            Dim iQF As IQueryFilter
            Dim iCursor As IFeatureCursor = Nothing
            Dim iFlds(,) As Integer
            Dim IFldCount As Integer
            Dim j As Integer
            Dim k As Integer

            'check the input and set up a regular progress bar
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                ErrorCode = 1
                MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            'initialize variables
            StatusMessage = "Splitting datasource..."
            InformProgress(0)

            'find the input sfield
            lFieldPos = FCI.FeatureClass.FindField(sField)
            If lFieldPos = -1 Then
                MsgLog.AddMessage("Could not find specified unique ID field", SEMessageType.mtError)
                G_ERROR = True
                Return 0
            End If

            'create a unique workspace to dump to
            If Not (sOutWS.EndsWith("!") Or sOutWS.EndsWith("\")) Then
                sOutWS = sOutWS & "\"
            End If
            If sOutWS.EndsWith("\") Then
                sOutName = ".shp"
            End If

            'obtain seed classes from the unique values list
            sSeed = VectorUniqueValues(FCI, sField, 0)

            Try

                'copy the fields and their values to the new feature class.
                'warn the users again about these values though
                For j = 0 To sSeed.GetUpperBound(0)
                    ' Progress is taken before each value is processed, so 4 values report 0, 25,
                    ' 50 and 75.
                    InformProgress(j * 100 / sSeed.Length)

                    'set up the new filter
                    iQF = New QueryFilter
                    ' String values are quoted with embedded single quotes doubled, so it's
                    ' becomes 'it''s'. Other field types are inserted bare.
                    If FCI.FeatureClass.Fields.Field(lFieldPos).Type = esriFieldType.esriFieldTypeString Then
                        iQF.WhereClause = sField & " = '" & Replace(sSeed(j), "'", "''") & "'"
                    Else
                        iQF.WhereClause = sField & " = " & sSeed(j)
                    End If

                    'make output data object
                    UTFCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOutWS & sPrefix & sSeed(j), FCI.FeatureClass.ShapeType, False, True)
                    If UTFCI Is Nothing OrElse UTFCI.FeatureClass Is Nothing Then
                        MsgLog.AddMessage("An output feature data source could not be generated.", SEMessageType.mtError)
                        Return 0
                    End If

                    'extract the fields from the input to the output
                    iFlds = Nothing
                    iFlds = CopyFCFieldsToNewFC(FCI, UTFCI)
                    If Not iFlds Is Nothing Then
                        IFldCount = iFlds.GetUpperBound(0)
                    Else
                        IFldCount = -1
                    End If

                    'now dump the data
                    Try

                        iCursor = UTFCI.FeatureClass.Insert(True)
                        iBuf = UTFCI.FeatureClass.CreateFeatureBuffer
                        UTFCI.StartEditing()
                        UTFCI.StartLoadOnlyMode()
                        iCur = FCI.FeatureClass.Search(iQF, False)
                        i = 0
                        iFeat = iCur.NextFeature
                        Do Until iFeat Is Nothing
                            iBuf.Shape = iFeat.ShapeCopy
                            For k = 0 To IFldCount
                                iBuf.Value(iFlds(k, 1)) = iFeat.Value(iFlds(k, 0))
                            Next k
                            iCursor.InsertFeature(iBuf)
                            ' i counts inserts since the last flush. Every 500 inserts, the
                            ' buffered rows are written and the UI gets a chance to repaint.
                            If i = 500 Then
                                iCursor.Flush()
                                i = 0
                                System.Windows.Forms.Application.DoEvents()
                            End If
                            ReleaseCOMObject(iFeat)
                            iFeat = iCur.NextFeature
                            i = i + 1
                            ' This leaves the feature loop for the current value; the value is
                            ' still closed below and the split then ends.
                            If G_CANCEL_ALL_PROCESSING Then Exit Do
                        Loop
                        ReleaseCOMObject(iCur)
                        iCursor.Flush()
                        UTFCI.StopLoadOnlyMode()
                        UTFCI.StopEditing()

                    Catch ex As System.Exception
                        G_ERROR = True
                        If G_DEBUG Then
                            ShowErrorMessage(ex)
                            ReleaseCOMObject(iCur)
                            UTFCI.StopLoadOnlyMode()
                            UTFCI.StopEditing()
                        Else
                            Throw
                        End If
                        ' Reached only when G_DEBUG is set, after the error is shown. The failing
                        ' value is skipped and the next one is processed.
                        Continue For
                    Finally
                        ReleaseCOMObject(iCursor)
                        ReleaseCOMObject(iBuf)
                    End Try
                    ' A cancelled split writes no further value and counts the data sources
                    ' written so far.
                    If G_CANCEL_ALL_PROCESSING Then Return j + 1

                Next j

                ' This counts unique values, not features copied.
                Return sSeed.Length

            Catch ex As System.Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ReleaseCOMObject(iCur)
                StatusMessage = ""
                InformProgress(0)
            End Try


        End Function

    End Class
End Namespace
