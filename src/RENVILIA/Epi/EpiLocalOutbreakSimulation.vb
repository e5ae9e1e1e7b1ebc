' Runs repeated event-by-event stochastic outbreaks in one well-mixed population of susceptible,
' exposed and infectious individuals, and keeps one summary row per run. The constructor fixes the
' starting counts and rates and sizes the result arrays. Calc resets the state from those starting
' values at the top of every run, so runs are independent. GetTimes, GetCounts and
' WriteResultsToCSV read the arrays Calc fills, so they hold meaningful rows only after Calc.
Imports System.IO

Namespace RENVILIA.Epi
    Friend Class EpiLocalOutbreakSimulation
        ' Runs a stochastic, stage-structured SEI model with variable infection and recovery rates of an unstructured population
        ' Infection rate and recovery rates change at fixed points in time, modeling control of the outbreak
        Private PctDone As Integer

        ' Initial conditions
        Private nS As Integer
        Private nI As Integer
        Private nE As Integer
        Private initnS As Integer
        Private initnI As Integer
        Private initnE As Integer
        Private N As Integer

        ' Rates
        Private rDD As Double
        Private rI As Double
        Private rI2 As Double
        Private initrI As Double
        Private rEI As Double
        Private SwitchTime As Integer

        '
        Private currTime As Double
        Private t As Double
        Private TT As Double
        Private b As Double
        Private Iters As Integer
        Private STimes(,) As Double
        Private SCounts(,) As Integer

        Friend Sub New()
            'empty constructor
        End Sub

        Friend Sub New(ByVal nSusceptible As Integer, ByVal nInfected As Integer, ByVal nExposed As Integer, ByVal InfectionRate1 As Double, ByVal InfectionRate2 As Double, ByVal TimeofSwitch As Integer, ByVal IncubationDuration As Integer, ByVal DiseaseDeathRate As Double, ByVal Iterations As Integer)
            initnS = nSusceptible
            initnE = nExposed
            initnI = nInfected
            rI = InfectionRate1
            ' Kept apart from rI because Calc overwrites rI with the second rate after the switch
            ' time and must restore the first rate for every run.
            initrI = InfectionRate1
            rI2 = InfectionRate2
            rDD = DiseaseDeathRate
            ' The incubation length becomes a per-individual E-to-I rate; a duration of 5 gives
            ' rEI = 0.2.
            rEI = 1 / IncubationDuration
            SwitchTime = TimeofSwitch
            Iters = Iterations
            ReDim STimes(Iters - 1, 1)
            ReDim SCounts(Iters - 1, 4)
        End Sub
        Friend Function PercentDone() As Integer
            Return PctDone
        End Function
        Friend Sub Calc()
            Dim bTransition As Boolean
            Dim bIsInfected As Boolean
            Dim Rates() As Double
            Dim dice As Double
            Dim i As Integer, j As Integer
            Dim MaxI As Integer
            Dim rTot As Double
            Dim rateSI, rateID, rateEI As Double
            Dim TmpTime As Double
            Dim TotDead As Double
            Dim NewInf As Integer
            Try
                Dim w As New Math.Exponential(b)
                Dim rrnd As New Math.RandomNumberGenerator(0, 1)
                Dim rInit As New Math.RandomNumberGenerator()
                ReDim Rates(2)
                For i = 0 To Iters - 1
                    nS = initnS
                    nE = initnE
                    nI = initnI
                    rI = initrI
                    ' N counts only individuals still present; it drops on each removal from I,
                    ' which changes the infection pressure rI*nS*nI/N.
                    N = nS + nE + nI
                    b = 1 / (rI * nS * nI / N + rDD * nI + rEI * nE)
                    w = New Math.Exponential(b)
                    currTime = 0
                    MaxI = nI
                    ' NewInf starts at the initial infectious count and grows by one per E-to-I
                    ' event, so it counts everyone infectious at any point in the run.
                    NewInf = nI
                    TmpTime = 0
                    TotDead = 0
                    If nI > 0 Then bIsInfected = True Else bIsInfected = False
                    ' With no infectious individuals the S-to-E rate is zero, so the run continues
                    ' only through E-to-I events; a run starting with nI and nE both zero skips
                    ' the loop and records time 0.
                    Do While nI + nE <> 0
                        ' The wait is drawn from w as set at the start of the run or at the end of
                        ' the previous pass, with argument 1/rTot.
                        t = w.NextValue()
                        currTime += t
                        ' The switch is one-way within a run: once the clock passes SwitchTime,
                        ' every later event uses the second infection rate.
                        If currTime > SwitchTime Then
                            rI = rI2
                        End If
                        rateSI = rI * nS * nI / N
                        rateID = rDD * nI
                        rateEI = rEI * nE
                        rTot = rateSI + rateID + rateEI
                        ' Rates holds cumulative thresholds on [0,1]: rateSI 2, rateID 1 and
                        ' rateEI 1 give rTot 4 and thresholds 0.5, 0.75 and 1, so a dice of 0.6
                        ' picks removal and 0.8 picks E-to-I.
                        Rates(0) = rateSI / rTot
                        Rates(1) = Rates(0) + rateID / rTot
                        Rates(2) = Rates(1) + rateEI / rTot
                        ' Built from the rates before this pass's event is applied; it supplies
                        ' the wait at the top of the next pass.
                        w = New Math.Exponential(1 / rTot)
                        ' Advance to new transition event
                        dice = rrnd.NextValue()
                        If dice < Rates(0) Then
                            ' S->E
                            nS -= 1
                            nE += 1
                            bTransition = True
                        ElseIf dice < Rates(1) Then
                            ' I->R
                            nI -= 1
                            N -= 1
                            bTransition = True
                        Else
                            ' Else E->I
                            nI += 1
                            nE -= 1
                            bTransition = True
                            If nI > MaxI Then
                                MaxI = nI
                            End If
                            NewInf += 1
                        End If
                        ' Tracks periods with at least one infectious individual: a period closes
                        ' when nI reaches zero and reopens at the next E-to-I event.
                        If nI = 0 Then
                            If bIsInfected Then
                                ' Accumulate time with infectious individuals
                                TotDead += (currTime - TmpTime)
                                bIsInfected = False
                            End If
                        ElseIf Not bIsInfected Then
                            TmpTime = currTime
                            bIsInfected = True
                        End If
                    Loop
                    SCounts(i, 0) = nS
                    SCounts(i, 1) = nE
                    SCounts(i, 2) = nI
                    SCounts(i, 3) = MaxI
                    SCounts(i, 4) = NewInf
                    STimes(i, 0) = currTime
                    STimes(i, 1) = TotDead
                Next
            Catch ex As Exception
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
            End Try
        End Sub
        Friend ReadOnly Property GetTimes() As Double(,)
            Get
                Return STimes
            End Get
        End Property
        Friend ReadOnly Property GetCounts() As Integer(,)
            Get
                Return SCounts
            End Get
        End Property
        Friend Sub WriteResultsToCSV(ByVal sFilePath As String)
            Dim i As Long, j As Long
            Dim fs As New FileStream(sFilePath, FileMode.Create)
            Dim sw As New StreamWriter(fs)

            ' Write header fields
            sw.WriteLine("ITER,nS,nE,nI,MaxInf,InfCnt,ExtnTime,TimeInf,PropTimeInf")

            ' Write data
            For i = 0 To Iters - 1
                ' PropTimeInf is the share of the run spent with infectious individuals, e.g. 30
                ' of 40 time units gives 0.75; a run of zero length gives 0/0, which is NaN.
                ' Numbers use the current culture's format.
                sw.WriteLine(i + 1 & "," & SCounts(i, 0) & "," & SCounts(i, 1) & "," & SCounts(i, 2) & "," & SCounts(i, 3) & "," & SCounts(i, 4) & "," & STimes(i, 0) & "," & STimes(i, 1) & "," & STimes(i, 1) / STimes(i, 0))
            Next

            sw.Close()
            fs.Close()

            sw = Nothing
            fs = Nothing
        End Sub
    End Class
End Namespace
