' Writes a delimited text file that pairs each feature of a first feature class with the features
' meeting a chosen spatial relationship with it. Those features come either from a second class or
' from the same class. Callers choose the inputs with one of the two setter methods, then set the
' output file and, if they wish, the delimiter and relationship, and finally call Calculate.
' Calculate walks the first class with a cursor, builds a spatial filter from each feature's
' simplified shape copy and searches the target class. It writes either one row per matched pair,
' or one row per input feature holding a count and the matched IDs.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis

'**************************************************************
'*** This module will list all features of the second input ***
'*** feature class that intersect each feature of the first ***
'*** input feature class.                                   ***
'**************************************************************
Friend Class VTListIntersectingFeatures
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Source of the features that drive each search; in one-layer mode it is also the class
    ''' searched.
    ''' </summary>
    Private FCI1 As UTFeatureClassInterface
    ''' <summary>
    ''' Class searched in two-layer mode; Calculate does not read it when bOneLayer is True.
    ''' </summary>
    Private FCI2 As UTFeatureClassInterface

    Private sFld1 As String = "" 'Feature 1 unique ID 
    Private sFld2 As String = "" 'Feature 2 unique ID 
    Private sOut  As String = "" 'Output file

    ''' <summary>
    ''' Relationship each candidate feature must have with the input shape; intersects unless
    ''' changed through SetSpatialRelationship.
    ''' </summary>
    Private pSpRel As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects

    ''' <summary>
    ''' True compares the first class with itself; only the two setter methods change it, so the
    ''' last one called decides the mode.
    ''' </summary>
    Private bOneLayer            As Boolean = True
    ''' <summary>
    ''' False gives one summary row per input feature, True gives one row per matching pair.
    ''' </summary>
    Private bLinearOutput        As Boolean = False
    Private sDelim               As String = ","

    Friend Sub SetOneInputFeatureClassInterface(ByVal FeatureClassInterface As UTFeatureClassInterface, _
                                                ByVal UIDField As String)
        ' FCI2 and sFld2 keep their earlier values; in this mode Calculate takes matched IDs from
        ' the same field index as the input IDs.
        FCI1 = FeatureClassInterface : sFld1 = UIDField : bOneLayer = True
    End Sub

    Friend Sub SetTwoInputFeatureClassInterfaces(ByVal FeatureClassInterface1 As UTFeatureClassInterface, _
                                                 ByVal UIDField1 As String, _
                                                 ByVal FeatureClassInterface2 As UTFeatureClassInterface, _
                                                 ByVal UIDField2 As String)
        FCI1 = FeatureClassInterface1 : sFld1 = UIDField1 
        FCI2 = FeatureClassInterface2 : sFld2 = UIDField2 : bOneLayer = False
    End Sub

    ''' <summary>
    ''' The file is opened with FileMode.Create when Calculate runs, so an existing file of this
    ''' name is overwritten.
    ''' </summary>
    Friend Sub SetOutput(ByVal sFile As String, Optional ByVal LinearOutputFormat As Boolean = False)
        sOut = sFile : bLinearOutput = LinearOutputFormat
    End Sub
    ''' <summary>
    ''' Placed between every value of the header and of each row; a comma unless set here.
    ''' </summary>
    Friend Property DelimitingCharacter() As String
        Get
            DelimitingCharacter = sDelim
        End Get
        Set(ByVal Value As String)
            sDelim = Value
        End Set
    End Property
    Friend WriteOnly Property SetSpatialRelationship() As esriSpatialRelEnum
        Set(ByVal Value As esriSpatialRelEnum)
            pSpRel = Value  'The spatial relationship
        End Set
    End Property

    ''' <summary>
    ''' Returns the number of input features processed, or 0 when an input or ID field is missing. A
    ''' cancel part way through returns the count reached so far. In debug mode an exception is
    ''' shown rather than rethrown, and one raised while searching for a single feature lets the
    ''' loop carry on with the next feature.
    ''' </summary>
    Friend Function Calculate() As Integer
        Dim pOutFile      As System.IO.FileStream = Nothing
        Dim pWriter       As System.IO.StreamWriter = Nothing

        Dim pInFeature    As IFeature = Nothing
        Dim pCursor       As IFeatureCursor = Nothing

        Dim lFld1         As Integer

        Dim pGeometry     As IGeometry
        Dim pSpFilter     As ISpatialFilter = Nothing
        Dim pFCursor      As IFeatureCursor = Nothing
        Dim pFeature      As IFeature = Nothing

        Dim lFld2         As Integer
        Dim lNumOfPoly    As Integer
        Dim lNumOfSlvrs   As Integer
        Dim llCnt         As Integer
        Dim sIDs          As String = ""
        Try

            ' These checks return before any cursor or file is opened, so only the outer Finally
            ' block runs on these paths.
            If (FCI1 Is Nothing) OrElse (FCI1.FeatureClass Is Nothing) Then
                ErrorCode = 1
                MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            ElseIf bOneLayer = False Then
                If (FCI2 Is Nothing) OrElse (FCI2.FeatureClass Is Nothing) Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The second input feature class has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                End If
            End If
            'Find the fields needed from each input data source
            lFld1 = FCI1.FeatureClass.FindField(sFld1)
            ' FindField gives -1 for a name it cannot find, and every later Value call depends on
            ' a valid index.
            If lFld1 = -1 Then
                MsgLog.AddMessage("The input unique ID field could not be located for the input feature data source", SEMessageType.mtError)
                Return 0
            End If
            If bOneLayer Then
                ' One-layer mode reads matched IDs with the same index, since matches come from
                ' the same class.
                lFld2 = lFld1
            Else
                lFld2 = FCI2.FeatureClass.FindField(sFld2)
                If lFld2 = -1 Then
                    MsgLog.AddMessage("The input unique ID field could not be located for the second input feature data source", SEMessageType.mtError)
                    Return 0
                End If
            End If

            pGeometry = Nothing
            pSpFilter = Nothing : pFCursor = Nothing : pFeature = Nothing
            sIDs = ""
            ' Passing Nothing asks for every feature of the first class; llCnt starts at 1 so the
            ' progress value counts the current feature.
            pCursor = FCI1.GetFeatureCursor(Nothing)

            pInFeature = pCursor.NextFeature
            llCnt = 1 : lNumOfPoly = FCI1.FeatureCount
            StatusMessage = "Processing..."

            Try
                'Set up the output file
                pOutFile = New IO.FileStream(sOut, IO.FileMode.Create)
                pWriter = New IO.StreamWriter(pOutFile)
                If bLinearOutput Then
                    ' Header row names the ID fields; the summary layout puts a COUNT column
                    ' between them.
                    pWriter.WriteLine(sFld1 & sDelim & sFld2)
                Else
                    pWriter.WriteLine(sFld1 & sDelim & "COUNT" & sDelim & sFld2)
                End If

                If bOneLayer Then
                    While Not pInFeature Is Nothing
                        ' With 200 features, the third one reports Int(300 / 200) = 1 percent and
                        ' the last reports 100.
                        InformProgress(Int(llCnt * 100 / lNumOfPoly))
                        ' ShapeCopy gives a geometry that can be simplified without touching the
                        ' stored feature.
                        pGeometry = pInFeature.ShapeCopy
                        If Not (FCI1.FeatureClass.ShapeType = esriGeometryType.esriGeometryPoint) Or _
                           (FCI1.FeatureClass.ShapeType = esriGeometryType.esriGeometryMultipoint) Then
                            Simplify(pGeometry)
                        End If

                        ' Use all the shapes in each polygon to set the spatial filter 
                        pSpFilter = New SpatialFilter
                        ' The filter names the shape field of the class being searched, which in
                        ' this mode is the first class itself.
                        pSpFilter.GeometryField = FCI1.FeatureClass.ShapeFieldName
                        pSpFilter.SpatialRel = pSpRel
                        pSpFilter.Geometry = pGeometry

                        Try
                            ' Recycling is off, so each returned feature is a separate object and
                            ' is released after it is read.
                            pFCursor = FCI1.FeatureClass.Search(pSpFilter, False)
                            ' Counters reset for each input feature so each summary row reflects
                            ' only its own matches.
                            lNumOfSlvrs = 0 : sIDs = ""
                            pFeature = pFCursor.NextFeature
                            While Not pFeature Is Nothing
                                If bLinearOutput Then
                                    ' Input feature 7 matching features 12 and 15 writes the rows
                                    ' 7,12 and 7,15 with the default comma.
                                    pWriter.WriteLine(pInFeature.Value(lFld1) & sDelim & pFeature.Value(lFld2))
                                Else
                                    ' Each ID is appended with a leading delimiter so the list
                                    ' follows straight after the count.
                                    lNumOfSlvrs += 1 : sIDs = sIDs & sDelim & pFeature.Value(lFld2)
                                End If
                                ReleaseCOMObject(pFeature)
                                pFeature = pFCursor.NextFeature
                                ' A cancel here ends only the match loop; the outer loop tests the
                                ' flag again after this feature's summary row is written.
                                If G_CANCEL_ALL_PROCESSING Then Exit While
                            End While
                            If bLinearOutput = False Then
                                ' Continuing the example, the summary row is 7,2,12,15; a feature
                                ' with no matches still gets a row, 7,0.
                                pWriter.WriteLine(pInFeature.Value(lFld1) & sDelim & lNumOfSlvrs & sIDs)
                            End If
                        Catch ex As System.Exception
                            G_ERROR = True
                            If G_DEBUG Then
                                ShowErrorMessage(ex)
                            Else : Throw
                            End If
                        Finally
                            ' pFeature is normally Nothing here, but after a cancel or an
                            ' exception it still holds the feature being read, so it is released
                            ' too.
                            ReleaseCOMObject(pSpFilter) : ReleaseCOMObject(pFeature) : ReleaseCOMObject(pFCursor)
                        End Try

                        ' Each input feature is released before the cursor moves on, so only one
                        ' feature from the outer cursor is held at a time.
                        ReleaseCOMObject(pInFeature)
                        pInFeature = pCursor.NextFeature : llCnt += 1
                        ' DoEvents keeps the window responsive between features; the cancel flag
                        ' is then tested to stop the outer loop.
                        Application.DoEvents() : If G_CANCEL_ALL_PROCESSING Then Exit While
                    End While

                Else 'Compare features from different layers

                    While Not pInFeature Is Nothing
                        InformProgress(Int(llCnt * 100 / lNumOfPoly))
                        pGeometry = pInFeature.ShapeCopy
                        If Not (FCI1.FeatureClass.ShapeType = esriGeometryType.esriGeometryPoint) Or _
                           (FCI1.FeatureClass.ShapeType = esriGeometryType.esriGeometryMultipoint) Then
                            Simplify(pGeometry)
                        End If

                        ' Use all the shapes in each polygon to set the spatial filter 
                        pSpFilter = New SpatialFilter
                        ' In two-layer mode the filter names the second class's shape field,
                        ' because that class is the one searched.
                        pSpFilter.GeometryField = FCI2.FeatureClass.ShapeFieldName  'Multiple layer case
                        pSpFilter.SpatialRel = pSpRel
                        pSpFilter.Geometry = pGeometry

                        Try
                            pFCursor = FCI2.FeatureClass.Search(pSpFilter, False)
                            lNumOfSlvrs = 0 : sIDs = ""
                            pFeature = pFCursor.NextFeature
                            While Not pFeature Is Nothing
                                If bLinearOutput Then
                                    pWriter.WriteLine(pInFeature.Value(lFld1) & sDelim & pFeature.Value(lFld2))
                                Else
                                    lNumOfSlvrs += 1 : sIDs = sIDs & sDelim & pFeature.Value(lFld2)
                                End If
                                ReleaseCOMObject(pFeature)
                                pFeature = pFCursor.NextFeature
                                If G_CANCEL_ALL_PROCESSING Then Exit While
                            End While
                            If bLinearOutput = False Then
                                pWriter.WriteLine(pInFeature.Value(lFld1) & sDelim & lNumOfSlvrs & sIDs)
                            End If
                        Catch ex As System.Exception
                            G_ERROR = True
                            If G_DEBUG Then
                                ShowErrorMessage(ex)
                            Else : Throw
                            End If
                        Finally
                            ReleaseCOMObject(pSpFilter) : ReleaseCOMObject(pFeature) : ReleaseCOMObject(pFCursor)
                        End Try

                        ReleaseCOMObject(pInFeature)
                        pInFeature = pCursor.NextFeature : llCnt += 1
                        ' Here the flag is tested before DoEvents, so a cancel raised during
                        ' DoEvents is picked up by the checks made while the next feature is
                        ' processed.
                        If G_CANCEL_ALL_PROCESSING Then Exit While
                        Application.DoEvents()
                    End While
                End If
            Catch ex As System.Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else : Throw
                End If
            Finally
                ' Closing the writer first flushes buffered rows to the stream before the stream
                ' itself is closed, even when an exception is leaving the block.
                If pWriter IsNot Nothing Then pWriter.Close()
                pWriter = Nothing
                If pOutFile IsNot Nothing Then pOutFile.Close()
                pOutFile = Nothing
            End Try

            ' llCnt rose by one after each processed feature, so subtracting 1 gives the processed
            ' count; 50 features leave llCnt at 51 and return 50.
            Return llCnt - 1

        Catch ex As System.Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else : Throw
            End If
        Finally
            ' Releases whatever input feature and cursor are still held, whether the loop
            ' finished, was cancelled or failed, then resets the status text and progress.
            ReleaseCOMObject(pInFeature) : ReleaseCOMObject(pCursor)
            StatusMessage = "" : InformProgress(0)
        End Try
    End Function

    ''' <summary>
    ''' Clearing IsKnownSimple first makes Simplify recompute the geometry rather than treat it as
    ''' already simple, so the filter uses a simplified shape.
    ''' </summary>
    Private Sub Simplify(ByRef pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator2)
        pTopoOp.IsKnownSimple = False : pTopoOp.Simplify()
    End Sub

End Class
End Namespace
