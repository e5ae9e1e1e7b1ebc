Imports System.IO
Imports System.Data.OleDb
Imports GardaTia.RENVILIA.Math
Imports System.Windows.Forms

Namespace RENVILIA.Epi
''' <summary>
''' This class will hold the simple SEIR+V model that is being developed
''' </summary>
Friend Class EpiSimpleSEIRVModel

  Private PctDone As Integer 'progress indicator...
  'counters:
  Private nS As Integer, nE As Integer, nI As Integer, nR As Integer
  Private initnS As Integer, initnE As Integer, initnI As Integer, initnR As Integer
  'total number:
  Private N As Integer
  'transition rates:
  Private rB As Double 'birth rate
  Private rD As Double 'natural death rate
  Private rDD As Double 'disease-induced death rate, b
  Private rR As Double 'recovery rate
  Private rI As Double 'contact/infection rate, lambda, susc to inf
  Private rSE As Double 'S to E rate
  Private rEI As Double 'E to I rate
  'Time distributions:
  Private currTime As Double, t As Double, TT As Double, b As Double 'b = 1/(mu+b)
  'Iterations:
  Private Iters As Integer
  'Log files...
  Private aPLog() As EventLogSimpleSEIRV 'main event log for single iteation of model
  Private StatsPLog As StatsEventLogSimpleSEIRV 'statistics aggregated for multiple model runs...
  Private sOutFile As String = ""
  ''' <summary>Default constructor for a SEIR(V)Model</summary>
  Friend Sub New() 'parameterless constructor

  End Sub
  ''' <summary>This is the constructer that we use to create a SEIR(V)Model object. 
  ''' (The constructor we want outside users to use!</summary>
  Friend Sub New(ByVal nSusceptible As Integer, ByVal nExposed As Integer, ByVal nInfected As Integer, ByVal nRecovered As Integer, ByVal BirthRate As Double, ByVal DeathRate As Double, ByVal rStoE As Double, ByVal rEtoI As Double, ByVal RecoveryRate As Double, ByVal DiseaseDeathRate As Double, ByVal SimulationDuration As Double, ByVal Iterations As Integer)
    ' Initial counts are kept separately because every iteration resets the working counts from
    ' them.
    initnS = nSusceptible
    initnE = nExposed
    initnI = nInfected
    initnR = nRecovered
    rB = BirthRate
    rD = DeathRate
    rSE = rStoE
    rEI = rEtoI
    rR = RecoveryRate
    rDD = DiseaseDeathRate
    TT = SimulationDuration
    Iters = Iterations
    ' One event log per iteration.
    ReDim aPLog(Iters - 1)
  End Sub
  Friend Sub SetOutputFile(ByVal sFile As String)
    sOutFile = sFile
  End Sub
  ''' <summary>This function does the main calculations for the SEIR+V model</summary>
  Friend Sub Calc()
    ' Event-driven simulation. Each step picks one event with probability proportional to its
    ' rate, and the clock advances by an exponential wait based on the total rate. An iteration
    ' ends when no exposed or infectious individuals remain, or when no event can happen.
    Dim myRand As Double
    Dim bFound As Boolean
    Dim i As Integer
    Dim Iter As Integer
    Dim mySum As Double
    Dim bFade As Boolean
    Dim eventIndex As Integer 'to allow us to track event that model selects as next
    Try
      ' Summary file with one row per iteration.
      Dim pStream As New System.IO.FileStream(sOutFile, IO.FileMode.Create)
      Dim pSW As New System.IO.StreamWriter(pStream)
      pSW.WriteLine("ITER,TIMETOEXT,MAXI,PROPPOPINF")

      ' The event trace, debug.csv, goes into the folder of the summary file.
      Dim pStream2 As New System.IO.FileStream(sOutFile.Substring(0, sOutFile.LastIndexOfAny({"\"c, "/"c}) + 1) & "debug.csv", IO.FileMode.Create)
      Dim pSW2 As New System.IO.StreamWriter(pStream2)
      pSW2.WriteLine("ITER,TIME,EVENT,S,E,I")

      Dim myExponential As New Exponential(1.0)
      Dim myRates(2) As Double ' one for each process where use of process at index
      'reflects eventIndex()'s values
      '0 = transmission, 1 = E->I, 2 = I->R
      bFade = False
      For Iter = 0 To Iters - 1
        'Reset initial conditions:
        nS = initnS : nI = initnI : nE = initnE : nR = initnR
        Dim maxI As Integer = nI
        aPLog(Iter) = New EventLogSimpleSEIRV
        aPLog(Iter).AddValues(0, nS, nE, nI, nR, 0)
        currTime = 0
        bFade = False

        pSW2.WriteLine(Iter & "," & currTime & ",0," & nS & "," & nE & "," & nI)
        Do While bFade = False
          ' Mass-action transmission. With rSE = 0.001, S = 990 and I = 10, the rate is 9.9.
          myRates(0) = rSE * nS * nI
          myRates(1) = rEI * nE
          myRates(2) = (rR + rDD) * nI
          'Calculate the event rates
          'Calculate total rate
          mySum = 0.0
          For i = 0 To myRates.GetUpperBound(0)
            mySum += myRates(i)
          Next i
          ' A total of 0 means no event can happen, e.g. with rR and rDD 0 once S and E are empty.
          If mySum = 0 Then Exit Do
          'Normalize the rates
          For i = 0 To myRates.GetUpperBound(0)
            myRates(i) = myRates(i) / mySum
          Next i
          'Generate the time to next event (exp distribution)
          t = myExponential.NextValue(1 / mySum)
          currTime += t
          ' This row holds the normalised rates and their total, so the debug file mixes two row
          ' layouts.
          pSW2.WriteLine(myRates(0) & "," & myRates(1) & "," & myRates(2) & "," & mySum)
          'Generate a random number (0, 1)
          bFound = False
          ' Picks an event from cumulative intervals. Rates 0.5, 0.3, 0.2 with myRand = 0.65 fall
          ' in [0.5, 0.8), which selects event 1. If rounding leaves the draw outside every
          ' interval, a new number is drawn.
          Do While bFound = False
            myRand = G_MASTER_RANDOM.NextDouble
            'Determine which event gets executed
            Dim from, toe As Double
            from = 0 : toe = 0
            eventIndex = 0
            For i = 0 To myRates.GetUpperBound(0)
              from = toe
              toe += myRates(i)
              eventIndex = i
              If myRand >= from And myRand < toe Then
                bFound = True
                Exit For
              End If
            Next i
          Loop
          If bFound = False Then
            MsgBox("FOUND = FALSE")
            Exit Sub
          End If
          Select Case eventIndex
            Case 0 'Infection event... (S->E)
              nS -= 1 : nE += 1
            Case 1 'Latent state ends... (E->I)
              nE -= 1 : nI += 1
              If nI > maxI Then maxI = nI
            ' Removal only lowers I. nR is never changed here.
            Case 2 'Removal event...
              nI -= 1
          End Select
          pSW2.WriteLine(Iter & "," & currTime & "," & eventIndex & "," & nS & "," & nE & "," & nI)
          aPLog(Iter).AddValues(currTime, nS, nE, nI, nR, 0)
          ' At this point currTime is the time to extinction that goes to the summary file. When
          ' no event can happen, it is the time of the last event.
          If nE + nI = 0 Then bFade = True
        Loop
        ' Proportion infected, e.g. initS = 1000 and S = 700 gives 0.3.
        pSW.WriteLine(Iter & "," & currTime & "," & maxI & "," & CDbl(initnS - nS) / CDbl(initnS))
      Next Iter
      pSW.Close() : pSW = Nothing : pStream.Close() : pStream = Nothing
      pSW2.Close() : pSW2 = Nothing : pStream2.Close() : pStream2 = Nothing

    Catch ex As Exception
      ' Errors are shown and not rethrown, so the caller cannot detect a failed run.
      MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
    End Try
  End Sub
  Friend ReadOnly Property SIRNTArray() As Array
    Get
      Return aPLog
    End Get
  End Property
  Friend ReadOnly Property StatsPopLog() As StatsEventLogSimpleSEIRV
    Get
      Return StatsPLog
    End Get
  End Property
End Class
End Namespace
