' Builds pairwise matrices over point locations and estimates the probability of a major outbreak
' from current exposed and infected counts. The matrix functions read columns 0 and 1 of each
' Locations row as a coordinate pair and fill a symmetric square result. The outbreak function
' works from the rates and the per-stage counts alone.
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Epi

    ''' <summary>
    ''' Epi class  - contains general mathematics functions for the epidemiology network
    ''' </summary>
    Friend Module EpiFunctions

#Region "Functions"

        ''' <summary>
        ''' The loop visits every pair in both orders, so each cell is written twice with the same
        ''' value, and Multiplier scales every cell.
        ''' </summary>
        Friend Function CalcDistanceMatrix(ByVal Locations(,) As Double, Optional ByVal Multiplier As Double = 1.0) As Array
            Dim result(Locations.GetUpperBound(0), Locations.GetUpperBound(0)) As Double
            Dim i, j As Integer
            For i = 0 To Locations.GetUpperBound(0)
                For j = 0 To Locations.GetUpperBound(0)
                    result(i, j) = MathFunctions.DistanceBetweenPoints(Locations(i, 0), Locations(i, 1), Locations(j, 0), Locations(j, 1)) * Multiplier
                    result(j, i) = result(i, j)
                Next j
            Next i
            Return result
        End Function

        ''' <summary>
        ''' Each cell is exp(-A·d), where d is the scaled distance; for d = 2 and A = 0.5 a cell
        ''' holds exp(-1) ≈ 0.368. The diagonal is set to 0 rather than exp(0) = 1.
        ''' </summary>
        Friend Function CalcBetaMatrix1(ByVal Locations(,) As Double, ByVal A As Double, ByVal DistanceMultiplier As Double) As Double(,)
            Dim result(Locations.GetUpperBound(0), Locations.GetUpperBound(0)) As Double
            Dim i, j As Integer
            Dim p As Double
            For i = 0 To Locations.GetUpperBound(0)
                result(i, i) = 0.0
                For j = i + 1 To Locations.GetUpperBound(0)
                    p = MathFunctions.DistanceBetweenPoints(Locations(i, 0), Locations(i, 1), Locations(j, 0), Locations(j, 1)) * DistanceMultiplier
                    result(i, j) = System.Math.Exp(-A * p)
                    result(j, i) = result(i, j)
                Next j
            Next i
            Return result
        End Function

        ''' <summary>
        ''' Finds the smallest x in [0, 1] where x(1 + r(1 − x))^m reaches 1 and returns 1 − x^N0.
        ''' On error it shows the grid and returns −1.
        ''' </summary>
        Friend Function AWProbabilityMajorOutbreak(ByVal beta As Double, ByVal gamma As Double, ByVal m As Integer, ByVal NE() As Integer, ByVal NI() As Integer) As Double
            Dim epsilon As Double = 0.0001
            Dim FX(10) As Double
            Dim x(10) As Double
            Dim j As Integer
            Dim i, N0, r As Double
            Dim a, b, c As Double
            Dim result As Double
            Dim message As String

            Try
                r = beta / (m * gamma)
                N0 = 0.0 ' sum_(j = 0)^(m - 1)(m - j) I_j + sum_(j = 0)^(m - 1) E_j
                For i = 0 To NI.GetUpperBound(0)
                    ' Infected in 0-based stage i get weight m − i before the division by m, so
                    ' stage 0 counts fully and the last stage counts 1/m.
                    N0 += (m - (i + 1) + 1) * NI(i)
                Next
                N0 = N0 / m
                For i = 0 To NE.GetUpperBound(0)
                    N0 += NE(i)
                Next

                ' The function is exactly 0 at x = 1; if it is negative just below 1, 0 is
                ' returned. For example, m = 1 and r = 0.5 give about −0.00005.
                If ((1 - epsilon) * ((1 + r * (1 - (1 - epsilon))) ^ m) - 1) < 0 Then
                    Return 0.0
                Else
                    a = 0
                    c = 1
                    b = (c - a) / 10
                    ' Each pass scans 11 grid points and shrinks the bracket tenfold. For m = 1
                    ' and r = 2 the crossing is 0.5, and the brackets run [0.4, 0.5], [0.49, 0.5],
                    ' [0.499, 0.5], [0.4999, 0.5].
                    Do While b >= epsilon
                        For i = 0 To 10
                            x(i) = a + i * b
                            FX(i) = x(i) * ((1 + r * (1 - x(i))) ^ m) - 1
                            If FX(i) >= 0 Then
                                a = x(i - 1)
                                c = x(i)
                                b = (c - a) / 10
                                Exit For
                            End If
                        Next
                    Loop
                End If
                ' In that example, with N0 = 2, the midpoint 0.49995 gives about 0.75.
                result = 1 - ((c + a) / 2) ^ N0

            Catch ex As Exception
                message = "Error: "
                For j = 0 To 10
                    message &= x(j) & ": " & FX(j) & ", "
                Next
                message &= "minbnd: " & a & ", maxbnd: " & c & ", last i: " & i
                MsgBox(message)
                Return -1.0
            End Try
            Return result
        End Function

#End Region

    End Module

End Namespace
