' Draws a random sample from the features of a feature class and marks each chosen feature with 1
' in a small-integer output field. Callers configure VTSample through its setters and its
' SelectProportion, SelectNumber, StrataLimitCount and StratifiedSelection methods, then call
' Calculate. Calculate checks the input and the field types, recreates the output field, and then
' takes one of three paths: per-stratum sampling over the distinct values of a stratification
' field, weighted sampling over the whole class, or plain sampling over the whole class. Sample
' positions come from R_Sample.SampleSequence, and each path writes its flags inside an edit
' session opened with StartEditing and closed with StopEditing in a Finally. Progress is reported
' through InformProgress, and the global cancel flag is checked between features.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis

    Friend Class VTSample
        Inherits BTProgressMonitor

#Region "Global variables"


        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Input wrapper that Calculate reads for the feature class, feature count, where clause,
        ''' cursors and edit session. Calculate stops with ErrorCode 1 if this or its FeatureClass
        ''' is Nothing.
        ''' </summary>
        Private FCI As UTFeatureClassInterface
        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' A Nothing value is ignored, so an earlier input stays in place rather than being
                ' cleared.
                If Not Value Is Nothing Then
                    FCI = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Name of the output flag field, RNDSAMP unless set. Depending on bOverwrite, Calculate
        ''' either deletes and recreates an existing field of this name or refuses to run.
        ''' </summary>
        Private sFld As String = "RNDSAMP"
        Friend WriteOnly Property OutputField() As String
            Set(ByVal Value As String)
                sFld = Value
            End Set
        End Property

        ''' <summary>
        ''' Each b-prefixed flag records that the matching setter was called. If both
        ''' SelectProportion and SelectNumber are used, the proportion wins, because Calculate
        ''' overwrites Cnt from Prop wherever bProp is set. If neither is used, Cnt stays 0 and
        ''' Calculate only warns.
        ''' </summary>
        Private bProp As Boolean = False
        Private Prop As Double
        Private Cnt As Integer
        Private bCnt As Boolean = False
        Private sStrat As String
        Private bStrat As Boolean = False
        ''' <summary>
        ''' Starts True and is cleared by Calculate when the stratification field is a string. When
        ''' cleared, stratum values are quoted in the where clause.
        ''' </summary>
        Private bStratIsNumeric As Boolean = True
        ''' <summary>
        ''' When False, an existing output field stops Calculate with an overwrite-protection
        ''' message instead of being deleted.
        ''' </summary>
        Private bOverwrite As Boolean = False
        Friend WriteOnly Property OverWrite() As Boolean
            Set(ByVal Value As Boolean)
                bOverwrite = Value
            End Set
        End Property

        ''' <summary>
        ''' When True, Calculate logs the chosen strata and the sampled positions or object IDs as
        ''' plain text.
        ''' </summary>
        Private bVerbose As Boolean = False
        Friend WriteOnly Property Verbose() As Boolean
            Set(ByVal Value As Boolean)
                bVerbose = Value
            End Set
        End Property

        ''' <summary>
        ''' Samples a share of the features in each stratum or in the whole class. The value is
        ''' clamped into 0..1, so 1.5 becomes 1 and -0.2 becomes 0.
        ''' </summary>
        Friend Sub SelectProportion(ByVal Proportion As Double)
            bProp = True
            Prop = Proportion
            If Prop > 1 Then
                Prop = 1
            End If
            If Prop < 0 Then
                Prop = 0
            End If
        End Sub

        ''' <summary>
        ''' Sets a fixed sample size, and in stratified mode the same count applies to every
        ''' stratum. The count is not range-checked here: Calculate warns on 0 and flags every
        ''' feature when the count reaches the stratum or class size.
        ''' </summary>
        Friend Sub SelectNumber(ByVal Count As Integer)
            bCnt = True
            Cnt = Count
        End Sub

        Private StrataLimit As Integer
        Private bStrataLimit As Boolean
        ''' <summary>
        ''' Only consulted in stratified mode. When set, Calculate first picks Count of the distinct
        ''' strata at random and samples only within those.
        ''' </summary>
        Friend Sub StrataLimitCount(ByVal Count As Integer)
            bStrataLimit = True
            StrataLimit = Count
        End Sub

        ''' <summary>
        ''' Turns on per-stratum sampling over the distinct values of the named field. Calculate
        ''' requires that field to be an integer, small integer or string field.
        ''' </summary>
        Friend Sub StratifiedSelection(ByVal StratificationField As String)
            bStrat = True
            sStrat = StratificationField
        End Sub

        Private sWeightFld As String = ""
        Private bWeights As Boolean = False
        ''' <summary>
        ''' Setting any name turns weighting on. Weighting is only applied when no stratification
        ''' field is set, and the field must be integer, small integer, double or single.
        ''' </summary>
        Friend WriteOnly Property WeightField() As String
            Set(ByVal Value As String)
                sWeightFld = Value
                bWeights = True
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Runs the configured sampling and returns the number of features flagged. That is the sum
        ''' over strata in stratified mode, FCSize when the whole class is flagged, and Cnt
        ''' otherwise. Failed checks log a message and return 0. Exceptions set G_ERROR and are
        ''' shown when G_DEBUG is set, otherwise they are rethrown.
        ''' </summary>
        Friend Function Calculate() As Integer

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                ErrorCode = 1
                MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            Dim FCSize As Integer
            Dim ID As Integer
            Dim IDWeight As Integer

            ' The stratification field must exist and be integer, small integer or string, so that
            ' its distinct values can be compared in an equality where clause.
            If bStrat Then
                ID = FCI.FeatureClass.FindField(sStrat)
                If ID = -1 Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The specified stratification field could not be found.", SEMessageType.mtError)
                    Return 0
                End If
                If FCI.FeatureClass.Fields.Field(ID).Type <> esriFieldType.esriFieldTypeInteger And FCI.FeatureClass.Fields.Field(ID).Type <> esriFieldType.esriFieldTypeSmallInteger And FCI.FeatureClass.Fields.Field(ID).Type <> esriFieldType.esriFieldTypeString Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The specified stratification field is not an integer or string field and is therefore not supported as an ID field.", SEMessageType.mtError)
                    Return 0
                End If
            End If
            ' String strata are quoted and escaped when the per-stratum where clause is built,
            ' while numeric strata are inserted as they are.
            If FCI.FeatureClass.Fields.Field(ID).Type = esriFieldType.esriFieldTypeString Then
                bStratIsNumeric = False
            End If

            If bWeights Then
                IDWeight = FCI.FeatureClass.FindField(sWeightFld)
                If IDWeight = -1 Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The specified weight field could not be found.", SEMessageType.mtError)
                    Return 0
                End If
                If FCI.FeatureClass.Fields.Field(IDWeight).Type <> esriFieldType.esriFieldTypeInteger And FCI.FeatureClass.Fields.Field(IDWeight).Type <> esriFieldType.esriFieldTypeSmallInteger And FCI.FeatureClass.Fields.Field(IDWeight).Type <> esriFieldType.esriFieldTypeDouble And FCI.FeatureClass.Fields.Field(IDWeight).Type <> esriFieldType.esriFieldTypeSingle Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The specified stratification field is not a numeric field and is therefore not supported as a weight field.", SEMessageType.mtError)
                    Return 0
                End If
            End If

            ' The output field must be absent before AddNewField runs. An existing one is either
            ' deleted, with its absence confirmed by a second lookup, or left alone and the run
            ' stopped.
            Dim OID As Integer = FCI.FeatureClass.FindField(sFld)
            If OID <> -1 Then
                If bOverwrite Then
                    FCI.FeatureClass.DeleteField(FCI.FeatureClass.Fields.Field(OID))
                    OID = FCI.FeatureClass.FindField(sFld)
                    If OID <> -1 Then 'The field has NOT been successfully deleted. Exit the process with an error message
                        MsgLog.AddMessage("Could not delete the specified field when running the sample command. The table may be locked.", SEMessageType.mtError)
                        Return 0
                    End If
                Else
                    MsgLog.AddMessage("(overwrite protection): the sample field already exists. Delete this field or specify a different field or set overwrite=TRUE when running the sample command", SEMessageType.mtError)
                    Return 0
                End If
            End If
            ' Recreated as a small integer field. Its index OID is the column that every path
            ' writes 1 into.
            OID = AddNewField(sFld, FCI, esriFieldType.esriFieldTypeSmallInteger, 0, 0)
            If OID = -1 Then 'The field has NOT been successfully added. Exit the process with an error message
                MsgLog.AddMessage("Could not add the specified field when running the sample command. The table may be locked.", SEMessageType.mtError)
                Return 0
            End If
            ' Deleting the old output field can shift the weight field's index, so it is found again.
            If bWeights Then IDWeight = FCI.FeatureClass.FindField(sWeightFld)

            Dim i As Integer
            Dim j As Integer
            Dim pFeature As IFeature = Nothing
            Dim pFeatureCursor As IFeatureCursor = Nothing
            ' Source of every sample. SampleSequence(low, high, n, weights) returns positions in
            ' low..high, or Nothing when the call fails, which stops Calculate with 0.
            Dim [oR] As New RENVILIA.R.R_Sample
            Dim sList As String = ""
            Dim SampleSize As Integer
            ' Holds zero-based positions within the current stratum or class. They are later
            ' matched against cursor order or looked up in the OIDs array.
            Dim Recs() As Integer = Nothing

            Try
                StatusMessage = "Sampling..."
                If bStrat Then
                    'Separate the table by strata and sample each stratum
                    Dim Strata() As String = VectorUniqueValues(FCI, sStrat, 0)
                    ' The filter is reused for every stratum, and only its WhereClause changes per
                    ' iteration. AddField limits the returned fields to the stratum and output
                    ' fields, which are all the updates below read or write.
                    Dim pQueryFilter As IQueryFilter = New QueryFilter
                    pQueryFilter.AddField(sStrat)
                    pQueryFilter.AddField(sFld)
                    If bStrataLimit Then
                        ' Picks StrataLimit indices into Strata from 0..Strata.Length-1. With 10
                        ' strata and a limit of 3, it returns three indices in 0..9.
                        Dim SelectedStrata() As Integer = [oR].SampleSequence(0, Strata.Length - 1, StrataLimit, Nothing)
                        If SelectedStrata Is Nothing Then
                            MsgLog.AddMessage("Failed to call R.", SEMessageType.mtError)
                            Return 0
                        End If
                        If bVerbose Then
                            sList = "Strata: " & Strata(SelectedStrata(0))
                            For i = 1 To SelectedStrata.GetUpperBound(0)
                                sList &= ", " & Strata(SelectedStrata(i))
                            Next
                            MsgLog.AddMessage(sList, SEMessageType.mtPlainText)
                        End If
                        For i = 0 To SelectedStrata.GetUpperBound(0) 'For each defined stratum
                            ' Progress is the share of strata already done. For example, the
                            ' second of three strata reports CInt(1 * 100 / 3) = 33.
                            InformProgress(CInt(i * 100 / SelectedStrata.GetLength(0)))
                            If bStratIsNumeric Then
                                ' Numeric strata go in unquoted, as in CODE = 3. The string branch
                                ' doubles single quotes, so a value a'b becomes 'a''b'.
                                pQueryFilter.WhereClause = sStrat & " = " & Strata(SelectedStrata(i))
                            Else
                                pQueryFilter.WhereClause = sStrat & " = '" & Replace(Strata(SelectedStrata(i)), "'", "''") & "'"
                            End If
                            ' The input's own where clause is appended in parentheses, so each
                            ' stratum is restricted to the subset the input defines, e.g. CODE = 3
                            ' AND (AREA > 10).
                            If FCI.WhereClause <> "" Then
                                pQueryFilter.WhereClause &= " AND (" & FCI.WhereClause & ")"
                            End If
                            ' The stratum size is counted with the same filter the update cursor
                            ' uses, so positions from SampleSequence fall within that cursor's
                            ' range of features.
                            FCSize = FCI.FeatureClass.FeatureCount(pQueryFilter)
                            ' With a proportion, the count is recomputed per stratum. Math.Round
                            ' rounds halves to even, so 0.25 of 10 features gives 2 (2.5 to even)
                            ' and 0.25 of 14 gives 4 (3.5 to even).
                            If bProp Then
                                Cnt = CInt(Math.Round(Prop * FCSize))
                            End If
                            'Check property numbers
                            If Cnt = 0 Then
                                ' A zero count skips the stratum and adds nothing to SampleSize.
                                MsgLog.AddMessage("The specified number of features to sample is 0 for this stratum (" & Strata(SelectedStrata(i)) & "). No sampling has occurred.", SEMessageType.mtWarning)
                                GoTo LoopfromSelectedStrata
                            End If
                            ' When the requested count covers the stratum, every feature in it is
                            ' flagged instead of sampled, and the whole stratum size is added to
                            ' SampleSize.
                            If Cnt >= FCSize Then
                                MsgLog.AddMessage("The number of features specified is greater than or equal to the number of features in the stratum. No sampling has occurred.", SEMessageType.mtWarning)
                                Try
                                    FCI.StartEditing()
                                    pFeatureCursor = FCI.FeatureClass.Update(pQueryFilter, False)
                                    pFeature = pFeatureCursor.NextFeature
                                    Do Until pFeature Is Nothing
                                        pFeature.Value(OID) = 1
                                        pFeatureCursor.UpdateFeature(pFeature)
                                        ReleaseCOMObject(pFeature)
                                        pFeature = pFeatureCursor.NextFeature
                                        If Initialization.G_CANCEL_ALL_PROCESSING Then
                                            ' Jumping to CancelProcessing leaves the Try, so its
                                            ' Finally still releases the cursor and ends the edit
                                            ' session before the remaining strata are skipped.
                                            GoTo CancelProcessing
                                        End If
                                    Loop
                                    SampleSize = SampleSize + FCSize
                                Catch ex As Exception
                                    G_ERROR = True
                                    ' In debug mode the error is shown and the loop goes on with
                                    ' the next stratum. Otherwise it is rethrown to the outer
                                    ' handler.
                                    If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                                Finally
                                    ReleaseCOMObject(pFeatureCursor)
                                    ReleaseCOMObject(pFeature)
                                    FCI.StopEditing()
                                End Try
                                GoTo LoopfromSelectedStrata
                            End If
                            ' Draws Cnt positions from 0..FCSize-1 for this stratum. For example,
                            ' Cnt = 2 over 6 features might give 2 and 5.
                            Recs = [oR].SampleSequence(0, FCSize - 1, Cnt, Nothing)
                            If Recs Is Nothing Then
                                MsgLog.AddMessage("Failed to call R.", SEMessageType.mtError)
                                Return 0
                            End If
                            If bVerbose Then
                                sList = "Sampled records (stratum: " & Strata(SelectedStrata(i)) & "): " & CStr(Recs(0))
                                For j = 1 To Recs.GetUpperBound(0)
                                    sList &= ", " & CStr(Recs(j))
                                Next
                                MsgLog.AddMessage(sList, SEMessageType.mtPlainText)
                            End If
                            Try
                                FCI.StartEditing()
                                ' Positions are matched by walking this cursor forward. y is the
                                ' index of the feature currently held, starting at 0 for the first
                                ' feature.
                                pFeatureCursor = FCI.FeatureClass.Update(pQueryFilter, False)
                                pFeature = pFeatureCursor.NextFeature
                                j = 0
                                Dim y As Integer = 0
                                For j = 0 To Recs.GetUpperBound(0)
                                    ' Advances until the held feature is the one at the sampled
                                    ' position. The walk only moves forward, so it depends on Recs
                                    ' being in ascending order. With Recs = {2, 5}, it advances
                                    ' twice and flags the third feature, then three more times and
                                    ' flags the sixth.
                                    Do Until y = Recs(j)
                                        ReleaseCOMObject(pFeature)
                                        pFeature = pFeatureCursor.NextFeature
                                        y = y + 1
                                        ' Stops advancing once y passes FCSize, which ends the
                                        ' inner loop even if the cursor has not reached Recs(j).
                                        If y > FCSize Then Exit Do
                                    Loop
                                    pFeature.Value(OID) = 1
                                    pFeatureCursor.UpdateFeature(pFeature)
                                    If Initialization.G_CANCEL_ALL_PROCESSING Then
                                        Exit For
                                    End If
                                Next
                                ' The walk stops at the last sampled feature, short of the
                                ' cursor's end, so the flags are flushed out.
                                pFeatureCursor.Flush()
                                ReleaseCOMObject(pFeature)
                                ' Counts the positions sampled in this stratum and adds them to
                                ' the running total across strata.
                                SampleSize = SampleSize + Recs.GetLength(0)
                            Catch ex As Exception
                                G_ERROR = True
                                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                            Finally
                                ReleaseCOMObject(pFeatureCursor)
                                ReleaseCOMObject(pFeature)
                                FCI.StopEditing()
                            End Try
' Reached after each stratum, whether it was sampled, skipped for a zero count, or fully flagged.
' A cancel request here stops the loop before the next stratum.
LoopFromSelectedStrata:
                            If Initialization.G_CANCEL_ALL_PROCESSING Then
                                Exit For
                            End If
                        Next
' Reached both after the last selected stratum and on a cancel from the full-stratum loop. It
' clears the status and progress.
CancelProcessing:
                        StatusMessage = ""
                        InformProgress(0)
                    Else
                        If bVerbose Then
                            sList = "Strata: " & Strata(0)
                            For i = 1 To Strata.GetUpperBound(0)
                                sList &= ", " & Strata(i)
                            Next
                            MsgLog.AddMessage(sList, SEMessageType.mtPlainText)
                        End If
                        For i = 0 To Strata.GetUpperBound(0) 'For each defined stratum
                            InformProgress(CInt(i * 100 / Strata.GetLength(0)))
                            If bStratIsNumeric Then
                                pQueryFilter.WhereClause = sStrat & " = " & Strata(i)
                            Else
                                pQueryFilter.WhereClause = sStrat & " = '" & Replace(Strata(i), "'", "''") & "'"
                            End If
                            If FCI.WhereClause <> "" Then
                                pQueryFilter.WhereClause &= " AND (" & FCI.WhereClause & ")"
                            End If
                            ' Counted with the filter just built, so Cnt and the sampled positions
                            ' apply to stratum i only.
                            FCSize = FCI.FeatureClass.FeatureCount(pQueryFilter)
                            If bProp Then
                                Cnt = CInt(Math.Round(Prop * FCSize))
                            End If
                            'Check property numbers
                            If Cnt = 0 Then
                                MsgLog.AddMessage("The specified number of features to sample is 0 for this stratum (" & Strata(i) & "). No sampling has occurred.", SEMessageType.mtWarning)
                                GoTo LoopFromSelectedStrata2
                            End If
                            If Cnt >= FCSize Then
                                MsgLog.AddMessage("The number of features specified is greater than or equal to the number of features in the stratum. No sampling has occurred.", SEMessageType.mtWarning)
                                Try
                                    FCI.StartEditing()
                                    pFeatureCursor = FCI.FeatureClass.Update(pQueryFilter, False)
                                    pFeature = pFeatureCursor.NextFeature
                                    Do Until pFeature Is Nothing
                                        pFeature.Value(OID) = 1
                                        pFeatureCursor.UpdateFeature(pFeature)
                                        ReleaseCOMObject(pFeature)
                                        pFeature = pFeatureCursor.NextFeature
                                        If Initialization.G_CANCEL_ALL_PROCESSING Then
                                            ' As in the limited branch, this leaves the Try
                                            ' through its Finally and skips every remaining
                                            ' stratum.
                                            GoTo CancelProcessing2
                                        End If
                                    Loop
                                    SampleSize = SampleSize + FCSize
                                Catch ex As Exception
                                    G_ERROR = True
                                    If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                                Finally
                                    ReleaseCOMObject(pFeatureCursor)
                                    ReleaseCOMObject(pFeature)
                                    FCI.StopEditing()
                                End Try
                                GoTo LoopFromSelectedStrata2
                            End If
                            ' Same sampling and forward walk as the limited branch, now indexed by
                            ' i directly rather than through a selected index.
                            Recs = [oR].SampleSequence(0, FCSize - 1, Cnt, Nothing)
                            If Recs Is Nothing Then
                                MsgLog.AddMessage("Failed to call R.", SEMessageType.mtError)
                                Return 0
                            End If
                            If bVerbose Then
                                sList = "Sampled records (stratum: " & Strata(i) & "): " & CStr(Recs(0))
                                For j = 1 To Recs.GetUpperBound(0)
                                    sList &= ", " & CStr(Recs(j))
                                Next
                                MsgLog.AddMessage(sList, SEMessageType.mtPlainText)
                            End If
                            Try
                                FCI.StartEditing()
                                pFeatureCursor = FCI.FeatureClass.Update(pQueryFilter, False)
                                pFeature = pFeatureCursor.NextFeature
                                j = 0
                                Dim y As Integer = 0
                                For j = 0 To Recs.GetUpperBound(0)
                                    Do Until y = Recs(j)
                                        ReleaseCOMObject(pFeature)
                                        pFeature = pFeatureCursor.NextFeature
                                        y = y + 1
                                        If y > FCSize Then Exit Do
                                    Loop
                                    pFeature.Value(OID) = 1
                                    pFeatureCursor.UpdateFeature(pFeature)
                                    If Initialization.G_CANCEL_ALL_PROCESSING Then
                                        Exit For
                                    End If
                                Next
                                ' The walk stops at the last sampled feature, short of the
                                ' cursor's end, so the flags are flushed out.
                                pFeatureCursor.Flush()
                                ReleaseCOMObject(pFeature)
                                SampleSize = SampleSize + Recs.GetLength(0)
                            Catch ex As Exception
                                G_ERROR = True
                                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                            Finally
                                ReleaseCOMObject(pFeatureCursor)
                                ReleaseCOMObject(pFeature)
                                FCI.StopEditing()
                            End Try
LoopFromSelectedStrata2:
                            If Initialization.G_CANCEL_ALL_PROCESSING Then
                                Exit For
                            End If
                        Next
' Reached after the last stratum or on a cancel during a fully flagged stratum. It resets status
' and progress.
CancelProcessing2:
                        StatusMessage = ""
                        InformProgress(0)
                    End If
                Else
                    ' Without strata the whole input is sampled. FCSize comes from the input
                    ' wrapper's own count, which the update cursors below walk.
                    FCSize = FCI.FeatureCount
                    Dim Stratum As Integer = 0 'For the computation of SYSTEMATIC samples
                    ' An empty input returns 0 without any message.
                    If FCSize = 0 Then
                        Return 0
                    End If
                    ' As in the stratified paths, a proportion overrides any fixed count.
                    If bProp Then
                        Cnt = CInt(Math.Round(Prop * FCSize))
                    End If
                    ' A zero count logs a warning and falls through to SampleSize = Cnt, so
                    ' Calculate returns 0.
                    If Cnt = 0 Then
                        MsgLog.AddMessage("The specified number of features to sample is 0. No sampling has occurred.", SEMessageType.mtWarning)
                    Else
                        If Cnt >= FCSize Then
                            MsgLog.AddMessage("The number of features specified is greater than or equal to the number of features in the dataset. No sampling has occurred.", SEMessageType.mtWarning)
                            Try
                                FCI.StartEditing()
                                pFeatureCursor = FCI.GetUpdateCursor(Nothing)
                                pFeature = pFeatureCursor.NextFeature
                                i = 0
                                Do Until pFeature Is Nothing
                                    ' Per-feature progress. With FCSize = 200, the 50th feature
                                    ' reports 25.
                                    InformProgress(CInt(i * 100 / FCSize))
                                    pFeature.Value(OID) = 1
                                    pFeatureCursor.UpdateFeature(pFeature)
                                    ReleaseCOMObject(pFeature)
                                    pFeature = pFeatureCursor.NextFeature
                                    i = i + 1
                                    If Initialization.G_CANCEL_ALL_PROCESSING Then
                                        Exit Do
                                    End If
                                Loop
                            Catch ex As Exception
                                G_ERROR = True
                                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                            Finally
                                ReleaseCOMObject(pFeatureCursor)
                                ReleaseCOMObject(pFeature)
                                FCI.StopEditing()
                                StatusMessage = ""
                                InformProgress(0)
                            End Try
                            ' Returns FCSize, the number of features this loop was set to flag.
                            Return FCSize
                        Else
                            If bWeights Then 'Do weighted sampling
                                'Get weights values
                                Dim OIDIndex As Integer = FCI.FeatureClass.FindField(FCI.FeatureClass.OIDFieldName)
                                ' First pass: reads every feature's object ID and weight, so that
                                ' sample positions can later be turned back into object IDs.
                                pFeatureCursor = FCI.GetFeatureCursor(Nothing)
                                ' Both arrays are sized from FCSize, and i indexes them in cursor
                                ' order.
                                Dim OIDs(FCSize - 1) As Integer
                                Dim Weights(FCSize - 1) As Double
                                Dim MaxW As Double
                                i = 0
                                pFeature = pFeatureCursor.NextFeature
                                Do Until pFeature Is Nothing
                                    OIDs(i) = pFeature.Value(OIDIndex)
                                    Weights(i) = pFeature.Value(IDWeight)
                                    ' MaxW starts at 0 and keeps the largest weight seen.
                                    If Weights(i) > MaxW Then
                                        MaxW = Weights(i)
                                    End If
                                    ' Checked after the weight is stored. A negative weight stops
                                    ' the run with G_ERROR set, after the output field has already
                                    ' been recreated.
                                    If Weights(i) < 0 Then
                                        MsgLog.AddMessage("Negative weight value detected. All weights must be positive.", SEMessageType.mtError)
                                        G_ERROR = True
                                        Return 0
                                    End If
                                    i = i + 1
                                    pFeature = pFeatureCursor.NextFeature
                                Loop
                                ReleaseCOMObject(pFeatureCursor)
                                'Rescale weights
                                For i = 0 To FCSize - 1
                                    Weights(i) = Weights(i) / MaxW
                                Next

                                ' With weights passed in, SampleSequence returns positions into
                                ' the OIDs and Weights arrays.
                                Recs = [oR].SampleSequence(0, FCSize - 1, Cnt, Weights)
                                If Recs Is Nothing Then
                                    MsgLog.AddMessage("Failed to call R.", SEMessageType.mtError)
                                    Return 0
                                End If
                                If bVerbose Then
                                    ' Verbose output lists object IDs rather than positions, by
                                    ' looking each position up in OIDs.
                                    sList = "Sampled records (" & FCI.FeatureClass.OIDFieldName & "): " & CStr(OIDs(Recs(0)))
                                    For j = 1 To Recs.GetUpperBound(0)
                                        sList &= ", " & CStr(OIDs(Recs(j)))
                                    Next
                                    MsgLog.AddMessage(sList, SEMessageType.mtPlainText)
                                End If
                                Try
                                    FCI.StartEditing()
                                    Dim pQueryFilter As IQueryFilter = New QueryFilter
                                    ' Each selected feature is fetched through its own update
                                    ' cursor filtered by object ID, so this path does not depend
                                    ' on the order of Recs.
                                    For i = 0 To Recs.GetUpperBound(0)
                                        ' Progress follows the sampled records. With Cnt = 4, it
                                        ' steps through 0, 25, 50 and 75.
                                        InformProgress(CInt(i * 100 / Cnt))
                                        ' Builds an equality filter on the object ID field, e.g.
                                        ' OBJECTID = 57 when position Recs(i) maps to ID 57.
                                        pQueryFilter.WhereClause = FCI.FeatureClass.OIDFieldName & " = " & OIDs(Recs(i))
                                        pFeatureCursor = FCI.FeatureClass.Update(pQueryFilter, False)
                                        pFeature = pFeatureCursor.NextFeature
                                        If Not pFeature Is Nothing Then
                                            pFeature.Value(OID) = 1
                                            pFeatureCursor.UpdateFeature(pFeature)
                                            ' Flushed per feature because each cursor is released
                                            ' before the next one is opened.
                                            pFeatureCursor.Flush()
                                            If Initialization.G_CANCEL_ALL_PROCESSING Then
                                                ' Exit Try skips the remaining records, and the
                                                ' Finally still releases the objects and ends the
                                                ' edit session.
                                                Exit Try
                                            End If
                                        End If
                                        ReleaseCOMObject(pFeature)
                                        ReleaseCOMObject(pFeatureCursor)
                                    Next
                                Catch ex As Exception
                                    G_ERROR = True
                                    If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                                Finally
                                    ReleaseCOMObject(pFeatureCursor)
                                    ReleaseCOMObject(pFeature)
                                    FCI.StopEditing()
                                    StatusMessage = ""
                                    InformProgress(0)
                                End Try
                            Else 'Do unweighted sampling
                                ' Unweighted positions are matched with the same forward cursor
                                ' walk as the stratified paths, here over the whole input.
                                Recs = [oR].SampleSequence(0, FCSize - 1, Cnt, Nothing)
                                If Recs Is Nothing Then
                                    MsgLog.AddMessage("Failed to call R.", SEMessageType.mtError)
                                    Return 0
                                End If
                                If bVerbose Then
                                    sList = "Sampled records: " & CStr(Recs(0))
                                    For j = 1 To Recs.GetUpperBound(0)
                                        sList &= ", " & CStr(Recs(j))
                                    Next
                                    MsgLog.AddMessage(sList, SEMessageType.mtPlainText)
                                End If
                                Try
                                    FCI.StartEditing()
                                    pFeatureCursor = FCI.GetUpdateCursor(Nothing)
                                    pFeature = pFeatureCursor.NextFeature
                                    j = 0
                                    Dim y As Integer = 0
                                    For j = 0 To Recs.GetUpperBound(0)
                                        ' Progress follows the sampled records, not the cursor
                                        ' position. With Cnt = 5, the third record reports 40.
                                        InformProgress(CInt(j * 100 / Cnt))
                                        Do Until y = Recs(j)
                                            ReleaseCOMObject(pFeature)
                                            pFeature = pFeatureCursor.NextFeature
                                            y = y + 1
                                            If y > FCSize Then Exit Do
                                        Loop
                                        ' After the walk, pFeature is the feature at position
                                        ' Recs(j), and it gets the flag.
                                        pFeature.Value(OID) = 1
                                        pFeatureCursor.UpdateFeature(pFeature)
                                        If Initialization.G_CANCEL_ALL_PROCESSING Then
                                            Exit For
                                        End If
                                    Next
                                    pFeatureCursor.Flush()
                                    ReleaseCOMObject(pFeature)
                                Catch ex As Exception
                                    G_ERROR = True
                                    If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                                Finally
                                    ReleaseCOMObject(pFeatureCursor)
                                    ReleaseCOMObject(pFeature)
                                    FCI.StopEditing()
                                    StatusMessage = ""
                                    InformProgress(0)
                                End Try
                            End If
                        End If
                    End If
                    ' The reported size is the requested count, which is 0 when nothing was
                    ' sampled.
                    SampleSize = Cnt
                End If
                ' Stratified paths return the summed per-stratum SampleSize, and the whole-class
                ' paths return Cnt.
                Return SampleSize
            Catch ex As Exception
                ' Inner handlers rethrow outside debug mode, so their errors also reach here and
                ' are handled the same way.
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
            Finally
                ' Runs on every exit from the Try, including the Return statements inside it, so
                ' status and progress are reset there too.
                ReleaseCOMObject(pFeatureCursor)
                ReleaseCOMObject(pFeature)
                StatusMessage = ""
                InformProgress(0)
            End Try

        End Function


    End Class

End Namespace
