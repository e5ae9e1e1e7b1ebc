' Summarises many SEIRV event logs on a regular time grid. The constructor steps through grid
' times 0, timeintvl, 2 × timeintvl and so on. For each run it advances a per-run cursor to the
' first recorded event at or after the grid time and collects that event's counts. It then gets
' the mean, median and standard error across runs for each compartment from MAStatistics. Cursors
' only move forward, so each run's events are walked once over the whole grid, and the results are
' exposed as read-only properties that return the stored arrays themselves.
Option Explicit On

Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Epi

	Friend Class StatsEventLogSimpleSEIRV
		Private nS() As Double, nI() As Double, nE() As Double, nR() As Double, nV() As Double, N() As Double
		Private mdnS() As Double, mdnE() As Double, mdnI() As Double, mdnR() As Double, mdnV() As Double, mdN() As Double
		Private senS() As Double, senE() As Double, senI() As Double, senR() As Double, senV() As Double, seN() As Double
		Private t() As Double
		''' <summary>
		''' Cnt here is the last grid index, not a number of stored entries.
		''' </summary>
		Private Cnt As Integer = 0, INCREMENT As Integer = 1000

		Friend Sub New(ByVal poplogarray As Array, ByVal timeintvl As Double, ByVal maxtime As Double)
			Dim i As Integer, j As Integer

			'size arrays and set parameters
			Cnt = Int(maxtime / timeintvl)
			' Cnt = Int(maxtime / timeintvl) truncates: maxtime 10 and timeintvl 3 give Cnt 3,
			' grid times 0, 3, 6 and 9, and arrays of four entries, while maxtime 10 with interval
			' 2.5 includes 10 itself.
			ReDim nS(Cnt), nE(Cnt), nI(Cnt), nR(Cnt), nV(Cnt), N(Cnt)
			ReDim mdnS(Cnt), mdnE(Cnt), mdnI(Cnt), mdnR(Cnt), mdnV(Cnt), mdN(Cnt)
			ReDim senS(Cnt), senE(Cnt), senI(Cnt), senR(Cnt), senV(Cnt), seN(Cnt)
			ReDim t(Cnt)

			Dim objStat As New MAStatistics, state As Integer = 1
			' CntSty holds each run's cursor into its event log; before the loop it is resized to
			' one zeroed entry per run.
			Dim CntSty() As Integer = New Integer() {0}

			Try
				' These hold one value per run for the current grid time and are overwritten at
				' each step.
				Dim arrS(poplogarray.GetUpperBound(0)) As Integer, arrE(poplogarray.GetUpperBound(0)) As Integer
				Dim arrI(poplogarray.GetUpperBound(0)) As Integer, arrR(poplogarray.GetUpperBound(0)) As Integer
				Dim arrV(poplogarray.GetUpperBound(0)) As Integer, arrN(poplogarray.GetUpperBound(0)) As Integer
				Dim ELSEIRV As EventLogSimpleSEIRV

				'loop through the study times
				ReDim CntSty(poplogarray.GetUpperBound(0))

				state = 2
				For i = 0 To Cnt
					t(i) = timeintvl * i
					For j = 0 To poplogarray.GetUpperBound(0)
                        ' Every element must be an EventLogSimpleSEIRV; otherwise DirectCast
                        ' throws and the Catch rethrows.
                        ELSEIRV = DirectCast(poplogarray(j), EventLogSimpleSEIRV)
                        state = 3
                        ' Stops at the first event whose time is not below the grid time; with
                        ' events at 0, 2.5 and 7, grid time 5 reads the event at 7. A run that
                        ' ended earlier is clamped to its last event, so its final counts carry
                        ' forward. A run with no events has no time series, so indexing it throws.
                        Do While ELSEIRV.TimeSeries(CntSty(j)) < t(i)
                            state = 4
                            CntSty(j) += 1
                            If CntSty(j) > ELSEIRV.TimeSeries.GetUpperBound(0) Then
                                state = 5
                                CntSty(j) = ELSEIRV.TimeSeries.GetUpperBound(0)
                                Exit Do
                            End If
                        Loop
                        state = 6
                        arrS(j) = ELSEIRV.NSusceptible(CntSty(j))
                        arrE(j) = ELSEIRV.NExposed(CntSty(j))
                        arrI(j) = ELSEIRV.NInfected(CntSty(j))
                        arrR(j) = ELSEIRV.NRecovered(CntSty(j))
                        arrV(j) = ELSEIRV.NVaccinated(CntSty(j))
                        arrN(j) = ELSEIRV.NTotal(CntSty(j))
                    Next j
                    ' Each compartment's mean, median and standard error are read right after its
                    ' own InputData call, before the next compartment is fed in.
                    objStat.InputData(arrS, False, 0.025) : nS(i) = objStat.Mean : mdnS(i) = objStat.Median : senS(i) = objStat.StdErr
                    objStat.InputData(arrE, False, 0.025) : nE(i) = objStat.Mean : mdnE(i) = objStat.Median : senE(i) = objStat.StdErr
                    objStat.InputData(arrI, False, 0.025) : nI(i) = objStat.Mean : mdnI(i) = objStat.Median : senI(i) = objStat.StdErr
                    objStat.InputData(arrR, False, 0.025) : nR(i) = objStat.Mean : mdnR(i) = objStat.Median : senR(i) = objStat.StdErr
                    objStat.InputData(arrV, False, 0.025) : nV(i) = objStat.Mean : mdnV(i) = objStat.Median : senV(i) = objStat.StdErr
                    objStat.InputData(arrN, False, 0.025) : N(i) = objStat.Mean : mdN(i) = objStat.Median : seN(i) = objStat.StdErr
                Next i
            Catch f As Exception
                ' An error shows a message box and is then passed on to the caller, so no
                ' partly filled object is returned.
                MsgBox("Error: " & f.Message, MsgBoxStyle.Critical, "Error")
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The internal array is returned, not a copy, so a caller that changes it changes this
        ''' object's results; the same holds for every getter below.
        ''' </summary>
        Friend ReadOnly Property MeanNSusceptible() As Array
            Get
                Return nS
            End Get
        End Property

        Friend ReadOnly Property MeanNExposed() As Array
            Get
                Return nE
            End Get
        End Property

        Friend ReadOnly Property MeanNInfected() As Array
            Get
                Return nI
            End Get
        End Property

        Friend ReadOnly Property MeanNRecovered() As Array
            Get
                Return nR
            End Get
        End Property

        Friend ReadOnly Property MeanNVaccinated() As Array
            Get
                Return nV
            End Get
        End Property

		Friend ReadOnly Property MeanNTotal() As Array
			Get
				Return N
			End Get
		End Property

		Friend ReadOnly Property MedianNSusceptible() As Array
			Get
				Return mdnS
			End Get
		End Property

		Friend ReadOnly Property MedianNExposed() As Array
			Get
				Return mdnE
			End Get
		End Property

		Friend ReadOnly Property MedianNInfected() As Array
			Get
				Return mdnI
			End Get
		End Property

		Friend ReadOnly Property MedianNRecovered() As Array
			Get
				Return mdnR
			End Get
		End Property

		Friend ReadOnly Property MedianNVaccinated() As Array
			Get
				Return mdnV
			End Get
		End Property

		Friend ReadOnly Property MedianNTotal() As Array
			Get
				Return mdN
			End Get
		End Property

		Friend ReadOnly Property SErrNSusceptible() As Array
			Get
				Return senS
			End Get
		End Property

		Friend ReadOnly Property SErrNExposed() As Array
			Get
				Return senE
			End Get
		End Property

		Friend ReadOnly Property SErrNInfected() As Array
			Get
				Return senI
			End Get
		End Property

		Friend ReadOnly Property SErrNRecovered() As Array
			Get
				Return senR
			End Get
		End Property

		Friend ReadOnly Property SErrNVaccinated() As Array
			Get
				Return senV
			End Get
		End Property

		Friend ReadOnly Property SErrNTotal() As Array
			Get
				Return seN
			End Get
		End Property

		''' <summary>
		''' Holds the grid times, not the runs' event times.
		''' </summary>
		Friend ReadOnly Property TimeSeries() As Array
			Get
				Return t
			End Get
		End Property
	End Class
End Namespace
