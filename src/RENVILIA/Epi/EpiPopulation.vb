Namespace RENVILIA.Epi
Friend Class EpiPopulation

    '****************************Properties:*******************************

    Private SimStepIntvl As Double
    ''' <summary>
    ''' Index of the latest time-series slot written; TimeSeriesICnt counts into this slot, and
    ''' after EndSimulation it is the last index of every series.
    ''' </summary>
    Private SimStep As Integer

    Private CurrS As Integer
    Private CurrR As Integer
    Private CurrV() As Integer

    ''' <summary>
    ''' Total living members across all compartments; vaccinated and recovered members are included.
    ''' </summary>
    Private CurrN As Integer

    ''' <summary>
    ''' CurrE, CurrI and CurrV share one layout: stage k (1-based) sits at index k-1 and index
    ''' Stages holds the total, so each array has Stages+1 elements.
    ''' </summary>
    Private CurrE() As Integer
    Private CurrI() As Integer

    Private TimeSeriesS() As Integer
    ''' <summary>
    ''' Jagged series with one row per index of the matching Curr array, so row Stages holds the
    ''' compartment total over time.
    ''' </summary>
    Private TimeSeriesE()() As Integer
    Private TimeSeriesI()() As Integer
    Private TimeSeriesR() As Integer
    Private TimeSeriesV()() As Integer
    Private TimeSeriesN() As Integer
    Private TimeSeriesICnt() As Integer

    Private EStages As Integer = 1
    Private IStages As Integer = 1
    Private VStages As Integer = 1

    'POPULATION COUNTS BEGIN HERE..

    Private OutbreakCnt As Integer
    ''' <summary>
    ''' Parallel arrays indexed by outbreak number, from 0 to OutbreakCnt-1; all three grow by 20
    ''' together when full.
    ''' </summary>
    Private OutbreakStart() As Double
    Private OutbreakEnd() As Double
    Private OutbreakPopSize() As Integer
    ''' <summary>
    ''' While True, OutbreakEnd(OutbreakCnt - 1) is the entry still waiting for an end time.
    ''' </summary>
    Private bInOutbreak As Boolean = False
    Private Caller As Integer

    '*************************//Properties:********************************
    '************************Methods - public:*****************************
    Public Sub New(ByVal nS As Integer, ByVal nE As Integer, ByVal nI As Integer, ByVal nR As Integer, ByVal nV As Integer, _
                    ByVal StagesE As Integer, ByVal StagesI As Integer, ByVal StagesV As Integer, ByVal StepInterval As Double)

        Dim i As Integer
        Try
            ' Width of one time-series slot in simulation time; SetSimTime divides event times by
            ' it.
            SimStepIntvl = StepInterval

            EStages = StagesE
            IStages = StagesI
            VStages = StagesV

            ' An upper bound of Stages gives Stages+1 elements: one per stage plus the total slot.
            ReDim CurrE(EStages)
            ReDim CurrI(IStages)
            ReDim CurrV(VStages)

            ' Series start with slots 0..99 and grow by 100 at a time through
            ' RedimTimeSeriesArrays.
            ReDim TimeSeriesS(99)
            ReDim TimeSeriesR(99)
            ReDim TimeSeriesN(99)

            ReDim TimeSeriesE(99)
            ReDim TimeSeriesI(99)
            ReDim TimeSeriesV(99)

            ReDim TimeSeriesICnt(99)

            CurrS = nS
            CurrR = nR

            ' All initially exposed members start in stage 1 (index 0), and the total slot is set
            ' to the same count.
            CurrE(0) = nE
            CurrE(EStages) = nE

            CurrI(0) = nI
            CurrI(IStages) = nI

            CurrV(0) = nV
            CurrV(VStages) = nV

            CurrN = nS + nV + nE + nI + nR

            TimeSeriesS(0) = CurrS
            TimeSeriesR(0) = CurrR
            TimeSeriesN(0) = CurrN

            For i = 0 To EStages
                ReDim TimeSeriesE(i)(99)
                TimeSeriesE(i)(0) = CurrE(i)
            Next i

            For i = 0 To IStages
                ReDim TimeSeriesI(i)(99)
                TimeSeriesI(i)(0) = CurrI(i)
            Next i

            For i = 0 To VStages
                ReDim TimeSeriesV(i)(99)
                TimeSeriesV(i)(0) = CurrV(i)
            Next i

            ' Room for 21 outbreaks (upper bound 20) before the first growth.
            ReDim OutbreakStart(20)
            ReDim OutbreakEnd(20)
            ReDim OutbreakPopSize(20)

            ' An initially infectious population opens outbreak 0 at once, with OutbreakStart(0)
            ' left at its default of 0, and its infectious count is logged as new entries in slot
            ' 0.
            If (CurrI(IStages) > 0) Then
                OutbreakPopSize(0) = CurrS
                OutbreakCnt = OutbreakCnt + 1
                bInOutbreak = True

                TimeSeriesICnt(0) += CurrI(IStages)
            End If

        Catch ex As Exception
            Call ShowErrorMessage(ex)
        End Try
    End Sub

    Friend ReadOnly Property CurrentN() As Integer
        Get
            Return CurrN
        End Get
    End Property

    Friend ReadOnly Property CurrentS() As Integer
        Get
            Return CurrS
        End Get
    End Property

    Friend ReadOnly Property CurrentR() As Integer
        Get
            Return CurrR
        End Get
    End Property

    ''' <summary>
    ''' Default property: gives end minus start for a recorded outbreak and -999 for any index
    ''' outside 0..OutbreakCnt-1.
    ''' </summary>
    Default Friend ReadOnly Property OutbreakDuration(ByVal index As Integer) As Double
        Get
            If (index >= 0) And (index < OutbreakCnt) Then
                Return OutbreakEnd(index) - OutbreakStart(index)
            End If

            Return -999
        End Get
    End Property

    ''' <summary>
    ''' An out-of-range index falls through the Get and returns 0, the Integer default.
    ''' </summary>
    Friend ReadOnly Property OutbreakNS(ByVal index As Integer) As Integer
        Get
            If (index >= 0) And (index < OutbreakCnt) Then
                Return OutbreakPopSize(index)
            End If
        End Get
    End Property

    Friend ReadOnly Property OutbreakCount() As Integer
        Get
            Return OutbreakCnt
        End Get
    End Property

    Friend ReadOnly Property TimeSeriesSteps() As Integer
        Get
            Return SimStep
        End Get
    End Property

    Friend ReadOnly Property TimeSeriesCountsI() As Integer()
        Get
            Return TimeSeriesI(IStages)
        End Get
    End Property

    Friend ReadOnly Property TimeSeriesCountsE() As Integer()
        Get
            Return TimeSeriesE(EStages)
        End Get
    End Property

    Friend ReadOnly Property TimeSeriesCountsV() As Integer()
        Get
            Return TimeSeriesV(VStages)
        End Get
    End Property

    Friend ReadOnly Property TimeSeriesCountsR() As Integer()
        Get
            Return TimeSeriesR
        End Get
    End Property

    Friend ReadOnly Property TimeSeriesCountsS() As Integer()
        Get
            Return TimeSeriesS
        End Get
    End Property

    Friend ReadOnly Property TimeSeriesCountsN() As Integer()
        Get
            Return TimeSeriesN
        End Get
    End Property

    'time series for I to I * stagecnt
    Friend ReadOnly Property TimeSeriesCountsICnt() As Integer()
        Get
            Return TimeSeriesICnt
        End Get
    End Property

    ''' <summary>
    ''' Stage -1, the default, gives the total; stages 1..EStages read index Stage-1, so with
    ''' EStages = 3, Stage 3 reads CurrE(2). Any other value shows a message box and returns -99999.
    ''' </summary>
    Friend ReadOnly Property CurrentE(Optional ByVal Stage As Integer = -1) As Integer
        Get
            If (Stage = -1) Then
                Return CurrE(EStages)
            ElseIf (Stage >= 1) AndAlso (Stage <= EStages) Then
                Return CurrE(Stage - 1)
            End If

            MsgBox("currentE return error")
            Return -99999
        End Get
    End Property

    Friend ReadOnly Property CurrentI(Optional ByVal Stage As Integer = -1) As Integer
        Get
            If (Stage = -1) Then
                Return CurrI(IStages)
            ElseIf (Stage >= 1) AndAlso (Stage <= IStages) Then
                Return CurrI(Stage - 1)
            End If

            MsgBox("currentI return error istages, stage: " & IStages & ", " & Stage)
            Return -99999
        End Get
    End Property

    Friend ReadOnly Property CurrentV(Optional ByVal Stage As Integer = -1) As Integer
        Get
            If (Stage = -1) Then
                Return CurrV(VStages)
            ElseIf (Stage >= 1) AndAlso (Stage <= VStages) Then
                Return CurrV(Stage - 1)
            End If

            MsgBox("currentV return error")
            Return -99999
        End Get
    End Property

    ''' <summary>
    ''' Newborns enter S and raise N.
    ''' </summary>
    Friend Sub EventBirth(ByVal t As Double)
        Call SetSimTime(t)

        CurrS += 1
        CurrN = CurrN + 1
    End Sub

    Friend Sub EventDeathS(ByVal t As Double)
        Call SetSimTime(t)

        CurrS -= 1
        CurrN = CurrN - 1
    End Sub

    ''' <summary>
    ''' Infection inside this population moves one S member into exposed stage 1 and raises the E
    ''' total; it leaves outbreak state untouched.
    ''' </summary>
    Friend Sub EventTransWithinPop(ByVal t As Double)
        Call SetSimTime(t)

        CurrS -= 1
        CurrE(0) += 1
        CurrE(EStages) += 1
    End Sub

    Friend Sub EventTransFromOtherPopulation(ByVal t As Double, ByVal Stage As Integer)
        Call SetSimTime(t)

        If (Not bInOutbreak) Then
            ' Grows the arrays once OutbreakCnt passes the upper bound: with slots 0..20, the 22nd
            ' outbreak (OutbreakCnt = 21) extends each array to upper bound 40.
            If (OutbreakCnt > OutbreakStart.GetUpperBound(0)) Then
                ReDim Preserve OutbreakStart(OutbreakStart.GetUpperBound(0) + 20)
                ReDim Preserve OutbreakEnd(OutbreakEnd.GetUpperBound(0) + 20)
                ReDim Preserve OutbreakPopSize(OutbreakPopSize.GetUpperBound(0) + 20)
            End If

            OutbreakStart(OutbreakCnt) = t
            OutbreakPopSize(OutbreakCnt) = CurrS
            OutbreakCnt = OutbreakCnt + 1
            bInOutbreak = True
        End If

        CurrS -= 1
        CurrE(0) += 1
        CurrE(EStages) += 1

        CurrI(Stage - 1) += 1
        CurrI(IStages) += 1

        CurrN += 1

        TimeSeriesICnt(SimStep) += 1
    End Sub

    Friend Sub EventTransFromOtherPopulation(ByVal t As Double)
        Call SetSimTime(t)

        If (Not bInOutbreak) Then
            If (OutbreakCnt > OutbreakStart.GetUpperBound(0)) Then
                ReDim Preserve OutbreakStart(OutbreakStart.GetUpperBound(0) + 20)
                ReDim Preserve OutbreakEnd(OutbreakEnd.GetUpperBound(0) + 20)
                ReDim Preserve OutbreakPopSize(OutbreakPopSize.GetUpperBound(0) + 20)
            End If

            OutbreakStart(OutbreakCnt) = t
            OutbreakPopSize(OutbreakCnt) = CurrS
            OutbreakCnt = OutbreakCnt + 1
            bInOutbreak = True
        End If

        CurrS -= 1
        CurrE(0) += 1
        CurrE(EStages) += 1

        TimeSeriesICnt(SimStep) += 1
    End Sub

    ''' <summary>
    ''' Removes one infectious member, choosing a stage in proportion to its count, and returns that
    ''' stage as a 1-based number.
    ''' </summary>
    Friend Function EventTransToOtherPopulation(ByVal t As Double) As Integer
        Call SetSimTime(t)

        Dim bDecremented As Boolean = False
        Dim i As Integer = G_MASTER_RANDOM.NextDouble * CurrI(IStages)

        Dim j As Integer

        Dim ss As Integer = 0
        ' Walks the running sums of stage counts. For example, with CurrI = {2, 3, 5}, i = 3 fails
        ' at stage 1 (sum 2) and is taken at stage 2 (sum 5). The CurrI(j) > 0 test skips empty
        ' stages whose running sum already covers i.
        For j = 0 To IStages - 1
            ss += CurrI(j)

            If (i <= ss) And (CurrI(j) > 0) Then
                CurrI(j) -= 1

                ' From here ss holds the stage index, so the function returns j + 1.
                ss = j

                CurrI(IStages) -= 1
                CurrN -= 1

                ' Losing this member ends the open outbreak when no exposed or infectious members
                ' remain.
                If (bInOutbreak) AndAlso (CurrE(EStages) = 0) AndAlso (CurrI(IStages) = 0) Then
                    OutbreakEnd(OutbreakCnt - 1) = t
                    bInOutbreak = False
                End If

                bDecremented = True

                Exit For
            End If
        Next j

        If (Not bDecremented) Then
            MsgBox("Error: did not reduct the I population - fix me i: " & i & ", " & CurrI(IStages))
        End If

        Return ss + 1
    End Function

    ''' <summary>
    ''' Infection from an outside source makes the same S-to-E move as EventTransWithinPop, with no
    ''' outbreak bookkeeping.
    ''' </summary>
    Friend Sub EventTransExternal(ByVal t As Double)
        Call SetSimTime(t)

        CurrS -= 1
        CurrE(0) += 1
        CurrE(EStages) += 1
    End Sub

    Friend Sub EventDeathE(ByVal t As Double, ByVal Stage As Integer)
        Call SetSimTime(t)

        CurrE(Stage - 1) -= 1
        CurrE(EStages) -= 1
        CurrN -= 1

        If (bInOutbreak) Then
            If (CurrE(EStages) = 0) AndAlso (CurrI(IStages) = 0) Then
                OutbreakEnd(OutbreakCnt - 1) = t
                bInOutbreak = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' FromStage is 1-based. Before the last stage, one member moves from index FromStage-1 to
    ''' FromStage (with EStages = 3 and FromStage = 2, index 1 to index 2), and the E total stays
    ''' the same.
    ''' </summary>
    Friend Sub EventEStateTransission(ByVal t As Double, ByVal FromStage As Integer)
        Caller = 8
        Call SetSimTime(t)

        If (FromStage < EStages) Then
            CurrE(FromStage - 1) = CurrE(FromStage - 1) - 1
            CurrE(FromStage) = CurrE(FromStage) + 1
        Else

            'Current HU-virus

            CurrE(EStages - 1) -= 1
            CurrE(EStages) -= 1
            CurrI(0) += 1
            CurrI(IStages) += 1

            TimeSeriesICnt(SimStep) += 1

            If (Not bInOutbreak) Then
                If (OutbreakCnt > OutbreakStart.GetUpperBound(0)) Then
                    ReDim Preserve OutbreakStart(OutbreakStart.GetUpperBound(0) + 20)
                    ReDim Preserve OutbreakEnd(OutbreakEnd.GetUpperBound(0) + 20)
                    ReDim Preserve OutbreakPopSize(OutbreakPopSize.GetUpperBound(0) + 20)
                End If

                OutbreakStart(OutbreakCnt) = t
                OutbreakPopSize(OutbreakCnt) = CurrS
                OutbreakCnt = OutbreakCnt + 1
                bInOutbreak = True
            End If

        End If


    End Sub

    Friend Sub EventDeathI(ByVal t As Double, ByVal Stage As Integer)
        Caller = 9
        Call SetSimTime(t)

        CurrI(Stage - 1) = CurrI(Stage - 1) - 1
        CurrI(IStages) = CurrI(IStages) - 1
        CurrN = CurrN - 1

        If (bInOutbreak) Then
            If (CurrE(EStages) = 0) AndAlso (CurrI(IStages) = 0) Then
                OutbreakEnd(OutbreakCnt - 1) = t
                bInOutbreak = False
            End If
        End If
    End Sub

    Friend Sub EventIStateTransission(ByVal t As Double, ByVal FromStage As Integer, ByVal IsFatal As Boolean)
        'added to catch the error
        Caller = 10
        Try
            Call SetSimTime(t)

            If (FromStage < IStages) Then
                CurrI(FromStage - 1) = CurrI(FromStage - 1) - 1
                CurrI(FromStage) = CurrI(FromStage) + 1
            ElseIf IsFatal Then
                'Current HU-virus
                CurrI(IStages - 1) -= 1
                CurrI(IStages) -= 1
                CurrN -= 1
            Else
                'new R state
                CurrI(IStages - 1) -= 1
                CurrI(IStages) -= 1
                CurrR += 1
            End If

            If (bInOutbreak) Then
                If (CurrE(EStages) = 0) AndAlso (CurrI(IStages) = 0) Then
                    OutbreakEnd(OutbreakCnt - 1) = t
                    bInOutbreak = False
                End If
            End If
        Catch ex As Exception
            ' The diagnostic lists FromStage and every CurrI entry, including the total, before
            ' the shared error display.
            MsgBox("Fromstage, stagecnts, estages, outbreakcnt: " & FromStage & ", " & String.Join(", ", Array.ConvertAll(CurrI, Function(x As Integer) x.ToString())) & ", " & CurrE(1) & ", " & OutbreakCnt)
            Call ShowErrorMessage(ex)
        End Try
    End Sub


    ''' <summary>
    ''' A recovered death lowers R and N only.
    ''' </summary>
    Friend Sub EventDeathR(ByVal t As Double)
        Caller = 11
        Call SetSimTime(t)

        CurrR = CurrR - 1
        CurrN = CurrN - 1
    End Sub

    ''' <summary>
    ''' Stage is 1-based. V counts play no part in the outbreak test, so no outbreak check follows.
    ''' </summary>
    Friend Sub EventDeathV(ByVal t As Double, ByVal Stage As Integer)
        Caller = 12
        Call SetSimTime(t)

        CurrV(Stage - 1) = CurrV(Stage - 1) - 1
        CurrV(VStages) = CurrV(VStages) - 1

        CurrN = CurrN - 1
    End Sub

    ''' <summary>
    ''' Vaccinated members advance through the stages; leaving the last stage returns them to S, and
    ''' the V total falls.
    ''' </summary>
    Friend Sub EventVStateTransission(ByVal t As Double, ByVal FromStage As Integer)
        Caller = 13
        Call SetSimTime(t)

        If (FromStage < VStages) Then
            CurrV(FromStage - 1) = CurrV(FromStage - 1) - 1
            CurrV(FromStage) = CurrV(FromStage) + 1
        Else
            CurrV(VStages - 1) = CurrV(VStages - 1) - 1
            CurrV(VStages) = CurrV(VStages) - 1

            CurrS = CurrS + 1
        End If


    End Sub

    ''' <summary>
    ''' Moves Count members from S into V stage 1, capped at the current S: with CurrS = 5 and Count
    ''' = 8, 5 move and S drops to 0.
    ''' </summary>
    Friend Sub EventVaccination(ByVal t As Double, ByVal Count As Integer)
        Caller = 14
        Call SetSimTime(t)

        If (Count > CurrS) Then
            Count = CurrS
        End If

        CurrV(0) = CurrV(0) + Count
        CurrV(VStages) = CurrV(VStages) + Count

        CurrS = CurrS - Count
    End Sub

    '***************************END Methods - public***************************

    '************************ Metheods - PRIVATE/INTERNAL::.'

    Private Sub SetSimTime(ByVal t As Double)
        Dim s As Integer
        Dim j As Integer
        Dim i As Integer

        Try
            ' Slot of time t, offset by one. For example, with an interval of 1.0, t = 2.5 gives s
            ' = 3, and slots SimStep through 3 receive the current counts.
            s = Int(t / SimStepIntvl) + 1

            ' Slot SimStep is rewritten on each call, so it ends up holding the counts as they
            ' stood at the last event before time moved past it.
            For i = SimStep To s
                ' The arrays grow by 100 just before a write would pass the end, checked slot by
                ' slot, so a jump of more than 100 slots grows them again as needed.
                If (i > TimeSeriesN.GetUpperBound(0)) Then
                    Call RedimTimeSeriesArrays()
                End If

                TimeSeriesS(i) = CurrS
                TimeSeriesR(i) = CurrR
                TimeSeriesN(i) = CurrN

                For j = 0 To EStages
                    TimeSeriesE(j)(i) = CurrE(j)
                Next j

                For j = 0 To IStages
                    TimeSeriesI(j)(i) = CurrI(j)
                Next j

                For j = 0 To VStages
                    TimeSeriesV(j)(i) = CurrV(j)
                Next j
            Next i

            ' SimStep moves only once every write has succeeded; the empty Catch swallows any
            ' exception and leaves SimStep unchanged.
            SimStep = s
        Catch ex As Exception

        End Try
    End Sub

    Friend Sub EndSimulation(ByVal t As Double)
        Dim j As Integer

        Try
            Call SetSimTime(t)

            If (SimStep > TimeSeriesN.GetUpperBound(0)) Then
                Call RedimTimeSeriesArrays()
            End If

            ' Writes the final counts into slot SimStep after SetSimTime has filled the gap up to
            ' t.
            TimeSeriesS(SimStep) = CurrS
            TimeSeriesR(SimStep) = CurrR
            TimeSeriesN(SimStep) = CurrN

            For j = 0 To EStages
                TimeSeriesE(j)(SimStep) = CurrE(j)
            Next j

            For j = 0 To IStages
                TimeSeriesI(j)(SimStep) = CurrI(j)
            Next j

            For j = 0 To VStages
                TimeSeriesV(j)(SimStep) = CurrV(j)
            Next j

            ' An outbreak still open at the end of the run closes at t, so OutbreakDuration gives
            ' a value for every counted outbreak.
            If (bInOutbreak) Then
                OutbreakEnd(OutbreakCnt - 1) = t
                bInOutbreak = False
            End If

            ' Trims every series so SimStep becomes its last index, making each series SimStep + 1
            ' long.
            Call RedimTimeSeriesArrays(SimStep)
        Catch ex As Exception
            Call ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With index -1 the arrays grow by 100 slots. Any other index becomes the new upper bound,
    ''' keeping values up to that point and dropping the rest.
    ''' </summary>
    Private Sub RedimTimeSeriesArrays(Optional ByVal index As Integer = -1)

        Try
            Dim j As Integer

            If (index = -1) Then
                For j = 0 To EStages
                    ReDim Preserve TimeSeriesE(j)(TimeSeriesE(j).GetUpperBound(0) + 100)
                Next j

                For j = 0 To IStages
                    ReDim Preserve TimeSeriesI(j)(TimeSeriesI(j).GetUpperBound(0) + 100)
                Next j

                For j = 0 To VStages
                    ReDim Preserve TimeSeriesV(j)(TimeSeriesV(j).GetUpperBound(0) + 100)
                Next j

                ReDim Preserve TimeSeriesS(TimeSeriesS.GetUpperBound(0) + 100)
                ReDim Preserve TimeSeriesR(TimeSeriesR.GetUpperBound(0) + 100)
                ReDim Preserve TimeSeriesN(TimeSeriesN.GetUpperBound(0) + 100)
                ' TimeSeriesICnt grows together with the snapshot series, so EventTrans methods
                ' can always index it by SimStep.
                ReDim Preserve TimeSeriesICnt(TimeSeriesICnt.GetUpperBound(0) + 100)
            Else
                For j = 0 To EStages
                    ReDim Preserve TimeSeriesE(j)(index)
                Next j

                For j = 0 To IStages
                    ReDim Preserve TimeSeriesI(j)(index)
                Next j

                For j = 0 To VStages
                    ReDim Preserve TimeSeriesV(j)(index)
                Next j

                ReDim Preserve TimeSeriesS(index)
                ReDim Preserve TimeSeriesR(index)
                ReDim Preserve TimeSeriesN(index)
                ReDim Preserve TimeSeriesICnt(index)
            End If
        Catch ex As Exception
            Call ShowErrorMessage(ex)
        End Try
    End Sub

    '************************//Metheods - PRIVATE/INTERNAL::_.'
End Class
End Namespace
