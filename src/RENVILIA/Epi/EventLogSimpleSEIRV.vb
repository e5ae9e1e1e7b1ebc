' Stores one simulation run as parallel arrays with one slot per recorded event, with Cnt being
' the number filled. AddValues writes the next slot and grows all arrays by INCREMENT as the count
' nears their size. Each getter copies the first Cnt entries into a fresh array on every call and
' returns Nothing when no event has been recorded.
Namespace RENVILIA.Epi
	'*****************************************************************
	'Class provides the model and model information for the event log
	'file that tracks the numbers of Susceptible, Exposed, Infected, and
	'Recovered with Vaccination (SEIRV) individuals during a single
	'simulation run.
	'*****************************************************************
	Friend Class EventLogSimpleSEIRV
		''' <summary>
		''' The arrays are parallel: index k of each holds the same event, and N holds the sum of
		''' the five compartments computed in AddValues.
		''' </summary>
		Private nS() As Integer, nE() As Integer, nI() As Integer, nR() As Integer, nV() As Integer, N() As Integer, t() As Double
		Private Cnt As Integer = 0, INCREMENT As Integer = 1000

		Friend Sub New()
			' ReDim with INCREMENT as the upper bound gives 1001 slots, indices 0 to 1000.
			ReDim nS(INCREMENT), nE(INCREMENT), nI(INCREMENT), nR(INCREMENT), nV(INCREMENT), N(INCREMENT), t(INCREMENT)
		End Sub

		Friend Sub AddValues(ByVal simulationtime As Double, ByVal nSusceptible As Integer, _
			ByVal nExposed As Integer, ByVal nInfected As Integer, _
			ByVal nRecovered As Integer, ByVal nVaccinated As Integer)
			' Growth happens when Cnt equals the upper bound, before that last slot is written, so
			' with 1001 slots the 1001st event triggers the resize.
			If Cnt = nS.GetUpperBound(0) Then
				ReDim Preserve nS(nS.GetUpperBound(0) + INCREMENT), nE(nS.GetUpperBound(0) + INCREMENT), _
					nI(nI.GetUpperBound(0) + INCREMENT), nR(nR.GetUpperBound(0) + INCREMENT), _
					nV(nS.GetUpperBound(0) + INCREMENT), N(N.GetUpperBound(0) + INCREMENT), _
					t(t.GetUpperBound(0) + INCREMENT)
			End If
			nS(Cnt) = nSusceptible : nE(Cnt) = nExposed : nI(Cnt) = nInfected
			nR(Cnt) = nRecovered : nV(Cnt) = nVaccinated : N(Cnt) = nSusceptible + nExposed + nInfected + _
				nRecovered + nVaccinated : t(Cnt) = simulationtime : Cnt += 1
		End Sub

		''' <summary>
		''' A copy is built on each call, so indexing the property inside a loop copies the whole
		''' series each time.
		''' </summary>
		Friend ReadOnly Property NSusceptible() As Array
			Get
				If Cnt > 0 Then
					Dim TotArr(Cnt - 1) As Integer, i As Long
					For i = 0 To Cnt - 1
						TotArr(i) = nS(i)
					Next i
					Return TotArr
				Else
					Return Nothing
				End If
			End Get
		End Property

		Friend ReadOnly Property NExposed() As Array
			Get
				If Cnt > 0 Then
					Dim TotArr(Cnt - 1) As Integer, i As Long
					For i = 0 To Cnt - 1
						TotArr(i) = nE(i)
					Next i
					Return TotArr
				Else
					Return Nothing
				End If
			End Get
		End Property

		Friend ReadOnly Property NInfected() As Array
			Get
				If Cnt > 0 Then
					Dim TotArr(Cnt - 1) As Integer, i As Long
					For i = 0 To Cnt - 1
						TotArr(i) = nI(i)
					Next i
					Return TotArr
				Else
					Return Nothing
				End If
			End Get
		End Property

		Friend ReadOnly Property NRecovered() As Array
			Get
				If Cnt > 0 Then
					Dim TotArr(Cnt - 1) As Integer, i As Long
					For i = 0 To Cnt - 1
						TotArr(i) = nR(i)
					Next i
					Return TotArr
				Else
					Return Nothing
				End If
			End Get
		End Property

		Friend ReadOnly Property NVaccinated() As Array
			Get
				If Cnt > 0 Then
					Dim TotArr(Cnt - 1) As Integer, i As Long
					For i = 0 To Cnt - 1
						TotArr(i) = nV(i)
					Next i
					Return TotArr
				Else
					Return Nothing
				End If
			End Get
		End Property

		Friend ReadOnly Property NTotal() As Array
			Get
				If Cnt > 0 Then
					Dim TotArr(Cnt - 1) As Integer, i As Long
					For i = 0 To Cnt - 1
						TotArr(i) = N(i)
					Next i
					Return TotArr
				Else
					Return Nothing
				End If
			End Get
		End Property

		''' <summary>
		''' Behaves like the count getters, but with Double elements for simulation times.
		''' </summary>
		Friend ReadOnly Property TimeSeries() As Array
			Get
				If Cnt > 0 Then
					Dim TotArr(Cnt - 1) As Double, i As Long
					For i = 0 To cnt - 1
						TotArr(i) = t(i)
					Next i
					Return TotArr
				Else
					Return Nothing
				End If
			End Get
		End Property

	End Class
End Namespace
