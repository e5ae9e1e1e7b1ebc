' Checks the method of stages by sampling: for each sample and each stage count from 1 to M it
' sums that many exponential waits whose combined mean stays 1/Rate. WriteResultsToCSV reads the
' Results table, so Calc must run first.
Namespace RENVILIA.Epi
    Friend Class EpiMethodOfStagesTest
        ' Method-of-stages test
        Private PctDone As Integer

        Private M As Integer
        Private N As Integer
        Private nS As Integer
        Private nE1, nE2, nE3 As Integer
        Private nI As Integer
        Private R, rSE As Double
        Private rEI As Double
        Private CurrTime, TargetTime, t, TT, b As Double
        Private Results(,) As Double
        Private Times() As Double
        Private Events() As Integer
        Private EventCnt As Integer
        Private NTIMEINTVLS As Integer = 100

        Friend Sub New(ByVal Rate As Double, ByVal NStages As Integer, ByVal SampleSize As Integer)
            R = Rate
            N = SampleSize
            M = NStages
        End Sub
        Friend Sub Calc()
            Dim i, j, k As Integer
            ' Column j-1 holds the result for j stages, so column 0 is a single exponential wait.
            ReDim Results(N - 1, M - 1)
            For i = 0 To N - 1
                For j = 1 To M
                    ' Sample from Gamma distribution with M stages and k=j
                    CurrTime = 0
                    ' Each of the j stages has mean 1/(j*R), so the sum is Erlang with shape j and
                    ' mean 1/R for any j; R 2 and j 4 give stage means of 0.125 and a total mean
                    ' of 0.5, with spread shrinking as j grows.
                    Dim w As New Math.Exponential(1 / (j * R))
                    For k = 1 To j
                        t = w.NextValue()
                        CurrTime += t
                    Next
                    Results(i, j - 1) = CurrTime
                Next
            Next
        End Sub
        Friend Sub WriteResultsToCSV(ByVal sFilePath As String)
            Dim i, j As Long
            Dim fs As New System.IO.FileStream(sFilePath, IO.FileMode.Create)
            Dim sw As New System.IO.StreamWriter(fs)
            Dim sLine As String = ""

            ' Write header fields
            sLine = "SAMPLE"
            For i = 1 To M
                sLine &= ",M" & i
            Next
            sw.WriteLine(sLine)

            ' Write data
            For i = 0 To N - 1
                sLine = ""
                For j = 0 To M - 1
                    ' Values use the invariant culture, so the decimal separator is a period in
                    ' any locale.
                    sLine &= "," & Results(i, j).ToString(System.Globalization.CultureInfo.InvariantCulture)
                Next
                sw.WriteLine(i + 1 & sLine)
            Next
            sw.Close()
            fs.Close()

            sw = Nothing
            fs = Nothing
        End Sub
    End Class
End Namespace
