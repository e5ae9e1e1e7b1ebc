' Derives a dispersal matrix and a per-location K value from location coordinates, populations, R0
' and a death rate, computing each lazily. Setting Locations rebuilds the distance matrix at once
' and marks both results stale; the other setters mark K stale, and the dispersal rate marks both.
' BetaMatrix and KConstant recompute on read when stale, so Locations, PopulationSizeS, DeathRate
' and one of the R0 setters must be set before KConstant is read.
Option Explicit On

Namespace RENVILIA.Epi
    Friend Class EpiBetaMatrix
        Private Locs(,) As Double, Pop() As Integer

        Private DM(,) As Double, BM(,) As Double
        ''' <summary>
        ''' A dR0 of -1 means the per-location R0 array is used instead of a constant.
        ''' </summary>
        Private dR0 As Double = -1, R0() As Double
        Private K() As Double
        Private rD As Double

        ''' <summary>
        ''' Unless DispersalProb_Exponential is set, CalcBM leaves BM all zeros.
        ''' </summary>
        Private bDP_Exp As Boolean = False, dDP_Exp As Double = 0.001
        'set up the recalculation flags
        Private bBMCalculated As Boolean = False, bKCalculated As Boolean = False


        Friend Property Locations() As System.Array
            Get
                Return Locs
            End Get
            Set(ByVal Value As System.Array)
                Locs = Value
                DM = CalcDistanceMatrix(Locs, 1)
                bBMCalculated = False
                bKCalculated = False
            End Set
        End Property
        Friend ReadOnly Property DistanceMatrix() As System.Array
            Get
                Return DM
            End Get
        End Property

        Friend WriteOnly Property R0_Constant() As Double
            Set(ByVal Value As Double)
                dR0 = Value
                bKCalculated = False
            End Set
        End Property
        Friend WriteOnly Property R0_Variable() As Array
            Set(ByVal Value As System.Array)
                R0 = Value : dR0 = -1
                bKCalculated = False
            End Set
        End Property

        Friend ReadOnly Property BetaMatrix() As System.Array
            Get
                If Not bBMCalculated Then CalcBM()
                Return BM
            End Get
        End Property

        Friend ReadOnly Property KConstant() As System.Array
            Get
                If Not bKCalculated Then CalcK()
                Return K
            End Get
        End Property

        Friend WriteOnly Property DispersalProb_Exponential() As Double
            Set(ByVal Value As Double)
                bDP_Exp = True : dDP_Exp = Value
                bBMCalculated = False : bKCalculated = False
            End Set
        End Property

        Friend WriteOnly Property DeathRate() As Double
            Set(ByVal Value As Double)
                rD = Value
                bKCalculated = False
            End Set
        End Property

        Friend Property PopulationSizeS() As Array
            Get
                Return Pop
            End Get
            Set(ByVal Value As Array)
                Pop = Value
                bKCalculated = False
            End Set
        End Property

        Private Sub CalcBM()
            Dim i As Integer, j As Integer

            ReDim BM(Locs.GetLength(0) - 1, Locs.GetLength(0) - 1)
            If bDP_Exp Then
                For i = 0 To Locs.GetLength(0) - 1
                    For j = 0 To Locs.GetLength(0) - 1
                        ' Exponential decay with distance: rate 0.001 and distance 1000 give
                        ' exp(-1), about 0.368.
                        BM(i, j) = System.Math.Exp(-dDP_Exp * DM(i, j)) : BM(j, i) = BM(i, j)
                    Next j
                Next i
            End If
            bBMCalculated = True
        End Sub

        Private Sub CalcK()
            Dim i As Integer, j As Integer, dTemp As Double, dR0_Temp As Double = dR0
            If Not bBMCalculated Then CalcBM()

            ReDim K(Locs.GetLength(0) - 1)
            For i = 0 To BM.GetUpperBound(0)
                ' The -1 sentinel is compared exactly, switching to R0(i) for each location.
                If dR0 = -1 Then dR0_Temp = R0(i)
                dTemp = 0
                For j = 0 To BM.GetUpperBound(1)
                    dTemp += BM(i, j) * Pop(j)
                Next j
                ' K(i) is R0 times the death rate over the dispersal-weighted population sum; e.g.
                ' R0 2, rD 0.1 and a weighted sum of 1000 give 2 / 10000 = 0.0002.
                K(i) = dR0_Temp / (dTemp / rD)
            Next i
            bKCalculated = True
        End Sub

    End Class
End Namespace
