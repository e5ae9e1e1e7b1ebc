' Simulates a patch-occupancy model with colonization and extinction, both as a deterministic
' curve and as repeated stochastic event-driven runs, and writes them side by side to CSV. The
' constructor sizes Results, Calc fills it and WriteResultsToCSV reads it, so Calc must run first
' or the file holds zeros. Results row 0 holds the 101 grid times, row 1 the deterministic
' proportion, and rows 2 to Iters+1 one stochastic run each.
Imports GardaTia.RENVILIA.Math
Namespace RENVILIA.Epi
Friend Class EpiStochasticLogisticModel
  Private PctDone As Integer = 0
  'counters:
  Private nP As Integer, initnP As Integer, initP As Double
  'contact and recovery rates:
  Private rC As Double, rE As Double
  'Time distributions:
  Private CurrTime As Double, TargetTime As Double, t As Double, TT As Double, b As Double 'b = 1/(mu+b)
  'Iterations:
  Private Iters As Integer
  'Results data stream...
  Private Results(,) As Double, NTIMEINTVLS As Integer = 100

  Friend Sub New(ByVal NPatches As Integer, ByVal ProportionOccupiedAtStart As Double, ByVal ExtinctionRate As Double, ByVal ColonizationRate As Double, ByVal SimulationDuration As Double, ByVal Iterations As Integer)
    initnP = NPatches : initP = ProportionOccupiedAtStart : rE = ExtinctionRate : rC = ColonizationRate
    TargetTime = SimulationDuration : Iters = Iterations
    b = 1 / (rE + rC)
    ReDim Results(Iters + 1, NTIMEINTVLS)
  End Sub
  Friend Sub Calc()
    Try

      Dim myRandomNum As Double, GValue As Double, LValue As Double, CValue As Double, Iter As Integer, i As Integer
      Dim myExponential As New Exponential(b)
      Dim myG As New RandomNumberGenerator(0, 1), myL As New RandomNumberGenerator()
      For i = 0 To NTIMEINTVLS : Results(0, i) = i * (TargetTime / NTIMEINTVLS) : Next i
      Results(1, 0) = initP
      For i = 1 To NTIMEINTVLS
        ' Euler step of dp/dt = rC*p(1-p) - rE*p; with p 0.5, rC 1, rE 0.2 and step 0.5 this gives
        ' 0.5 + 0.125 - 0.05 = 0.575.
        Results(1, i) = Results(1, i - 1) + (rC * (TargetTime / NTIMEINTVLS) * Results(1, i - 1) * (1 - Results(1, i - 1)) - (rE * (TargetTime / NTIMEINTVLS)) * Results(1, i - 1))
      Next i
      For Iter = 2 To Iters + 1
        ' CInt rounds to a whole patch count, so the stochastic starting proportion can differ
        ' slightly from initP.
        GValue = initP : nP = CInt(initnP * GValue) : CurrTime = 0
        Dim aTime(1000) As Double, aProp(1000) As Double, tIndex As Integer
        aTime(0) = 0 : aProp(0) = GValue : tIndex = 0
        Do Until CurrTime > TargetTime 'Begin iteration...
          ' Zero occupancy is absorbing and would also make the total rate 0, so the run stops and
          ' its last proportion carries forward to the remaining grid points.
          If GValue = 0 Then Exit Do
          ' This is the chance that the next event is an extinction; at full occupancy the
          ' colonization term is 0, so it becomes 1 and a patch is always lost.
          LValue = (rE * GValue) / (rC * GValue * (1 - GValue) + rE * GValue)
          CValue = (rC * GValue * (1 - GValue)) / (rC * GValue * (1 - GValue) + rE * GValue)
          myExponential = New Exponential(1 / (initnP * (rE * GValue + rC * GValue * (1 - GValue))))
          t = myExponential.NextValue()
          CurrTime += t
          myRandomNum = myG.NextValue
          If myRandomNum < LValue Then
            If nP > 0 Then nP = nP - 1 : GValue = nP / initnP
          Else
            If nP < initnP Then nP = nP + 1 : GValue = nP / initnP
          End If
          tIndex += 1
          If tIndex > aTime.GetUpperBound(0) Then 'Redim the arrays...
            ReDim Preserve aTime(aTime.GetUpperBound(0) + 1000) : ReDim Preserve aProp(aTime.GetUpperBound(0) + 1000)
          End If
          aTime(tIndex) = CurrTime : aProp(tIndex) = GValue
        Loop  'End iteration...
        Dim nEvents As Integer = tIndex
        Results(Iter, 0) = initP
        tIndex = 0
        ' Each grid point takes the last recorded state at or before that time. tIndex carries
        ' over between grid points, so the events are scanned once.
        For i = 1 To NTIMEINTVLS
          ' With events at 0, 0.3 and 0.7 and a grid time of 0.5, the scan stops at index 1, so
          ' that point takes the state after the 0.3 event.
          Do While tIndex < nEvents AndAlso aTime(tIndex + 1) <= Results(0, i)
            tIndex += 1
          Loop
          Results(Iter, i) = aProp(tIndex)
        Next i
      Next Iter
    Catch ex As Exception
      MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
    End Try
  End Sub
  Friend ReadOnly Property GetResults() As Double(,)
    Get
      Return Results
    End Get
  End Property
  Friend Sub WriteResultsToCSV(ByVal sFilePath As String)
    Dim i As Long, j As Long, sLine As String, STOTAL As Double
    Dim pStream As New System.IO.FileStream(sFilePath, IO.FileMode.Create)
    Dim pSW As New System.IO.StreamWriter(pStream)
    sLine = ""
    sLine = "TIME,DETERMOD"
    For i = 1 To Iters
      sLine &= ",ITER" & i
    Next i : pSW.WriteLine(sLine & ",STOCHMEAN")
    For i = 0 To Results.GetUpperBound(1)
      sLine = Results(0, i) & "," & Results(1, i)
      STOTAL = 0
      For j = 2 To Results.GetUpperBound(0)
        STOTAL += Results(j, i)
        sLine &= "," & Results(j, i)
      Next j
      ' The stochastic mean divides by Iters, the number of stochastic rows, so 0.4 and 0.6 give
      ' 0.5.
      pSW.WriteLine(sLine & "," & STOTAL / Iters)
    Next i
    pSW.Close() : pStream.Close() : pSW = Nothing : pStream = Nothing
  End Sub 'WriteResultsToCSV...
End Class
End Namespace
