Option Strict Off
Option Explicit On

Namespace RENVILIA.Math


''' <summary>
''' Defines a class for generating/sampling values from a user-specified 
''' empirical distribution (the distribution is loaded from a file).
''' Empirical distribution files are defined as ASCII comma, tab, or blank-
''' delimited files with 3 columns representing the minimum value, maximum 
''' value, and probability of each empirical bin width.
''' The minimum value makes up the left-most side of each bin (which is 
''' assumed to be closed on the left and open on the right), the maximum
''' value makes up the right-most side of the bin (which is assumed to be 
''' open on the right), and the probability is the 
''' probability that any value in the dataset to be sampled would be contained
''' within this interval. Probability values in the file are not assumed to add
''' up to any particular number; they are globally scaled such that the
''' maximum probability = 1 and all other probabilities are scaled to relative
''' values where 0 = no probability and 1 = max probability.
''' </summary>
Friend Class MAEmpiricalDistribution
    Inherits MABTDistribution

    ''' <summary>
    ''' Counts only the rows kept as bins. The arrays are usually longer, so every loop stops at
    ''' BinCnt - 1 and not at the array bound.
    ''' </summary>
    Private BinCnt As Integer

    Private DistribMin() As Double
    Private DistribMax() As Double
    Private DistribProb() As Double

    Dim sFilePath As String

    Friend Sub New()
        MyBase.New()
    End Sub

    Friend Sub LoadFromFile(ByVal FilePath As String)
        ' The reset happens before the existence check, so a missing file also discards any
        ' distribution loaded earlier. The arrays start with 101 slots and grow by 100.
        ReDim DistribMin(100)   'Reset to user file dimensions
        ReDim DistribMax(100)
        ReDim DistribProb(100)
        BinCnt = 0
        If System.IO.File.Exists(FilePath) Then
            sFilePath = FilePath
            Dim fs As New System.IO.FileStream(sFilePath, System.IO.FileMode.Open)
            Dim sFields() As String
            Dim sLine As String
            Dim tr As New System.IO.StreamReader(fs)
            Try
                While tr.EndOfStream = False
                    sLine = tr.ReadLine
                    ' Double quotes are stripped so that quoted numbers still pass IsNumeric.
                    If sLine.Contains(Chr(34)) Then
                        sLine = sLine.Replace(Chr(34), "")
                    End If
                    sFields = Split(sLine, G_DELIMITER)
                    ' Only lines that split into exactly three fields are read. Headers, blank
                    ' lines and lines with extra fields are skipped without a message.
                    If sFields.GetUpperBound(0) = 2 Then
                        If (IsNumeric(sFields(0))) And (IsNumeric(sFields(1))) And (IsNumeric(sFields(2))) Then
                            ' Grows before writing, so index BinCnt is always inside the arrays,
                            ' even when the row is dropped afterwards.
                            If BinCnt = DistribMin.GetUpperBound(0) Then
                                ReDim Preserve DistribMin(DistribMin.GetUpperBound(0) + 100)
                                ReDim Preserve DistribMax(DistribMax.GetUpperBound(0) + 100)
                                ReDim Preserve DistribProb(DistribProb.GetUpperBound(0) + 100)
                            End If
                            DistribMin(BinCnt) = CDbl(sFields(0))
                            DistribMax(BinCnt) = CDbl(sFields(1))
                            DistribProb(BinCnt) = CDbl(sFields(2))
                            ' A row with probability zero or below is written, but BinCnt does not
                            ' advance. The next row overwrites it, so it never becomes a bin.
                            If DistribProb(BinCnt) > 0 Then
                                BinCnt += 1
                            End If
                        End If
                    End If
                End While
                ' Every kept probability is above zero, so dblMax is too and the division below is
                ' never by zero. Example: 2, 5 and 10 become 0.2, 0.5 and 1.
                If BinCnt > 0 Then
                    Dim dblMax As Double = DistribProb(0)
                    For i As Integer = 1 To BinCnt - 1
                        If DistribProb(i) > dblMax Then
                            dblMax = DistribProb(i)
                        End If
                    Next i
                    For i As Integer = 0 To BinCnt - 1
                        DistribProb(i) = (DistribProb(i) / dblMax)
                    Next i
                Else
                    ' An empty result is only logged here; NextValue throws when it is called.
                    MsgLog.AddMessage("The specified empirical distribution file contained no valid records:" & vbCrLf & sFilePath, SEMessageType.mtMessage)
                End If
            Catch ex As Exception
                G_ERROR = True
                ' With G_DEBUG set the error is shown and not rethrown; otherwise it propagates
                ' after G_ERROR is set.
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' Runs on every exit path, so the file is closed even when parsing throws.
                tr.Close()
                tr = Nothing
                fs.Close()
                fs = Nothing
            End Try
        Else
            MsgLog.AddMessage("The specified empirical distribution file does not exist:" & vbCrLf & FilePath, SEMessageType.mtMessage)
        End If
    End Sub

    Friend ReadOnly Property BinCount() As Integer
        Get
            BinCount = BinCnt
        End Get
    End Property

    ''' <summary>
    ''' Rejection sampling picks a bin uniformly and keeps it with a chance equal to its scaled
    ''' probability. Bins are therefore drawn in proportion to the file's probabilities, whatever
    ''' their width. Example: scaled values 1 and 0.25 give the first bin 1 / 1.25 = 80% of the
    ''' values.
    ''' </summary>
    Friend Overrides Function NextValue() As Double
        Dim intBin As Integer
        Dim dblValue As Double
        Dim intAttempts As Integer = 0
        Try
            If BinCnt = 0 Then
                Throw New Exception("The specified empirical distribution file contained no valid records:" & _
                    vbCrLf & sFilePath)
            End If
            Do
                intBin = CInt(System.Math.Truncate(G_MASTER_RANDOM.NextDouble() * BinCnt))
                ' Redraws if the product ever equals BinCnt, which would index past the last bin.
                If intBin = BinCnt Then
                    Do While intBin >= BinCnt
                        intBin = CInt(System.Math.Truncate(G_MASTER_RANDOM.NextDouble() * BinCnt))
                    Loop
                End If
                ' Uses <= so that a bin with scaled probability 1 is always accepted once it is
                ' picked.
                If G_MASTER_RANDOM.NextDouble() <= DistribProb(intBin) Then
                    ' Picks a uniform position inside the bin: min 10, max 20 and a draw of 0.3
                    ' give 13.
                    dblValue = DistribMin(intBin) + _
                        (DistribMax(intBin) - DistribMin(intBin)) * G_MASTER_RANDOM.NextDouble()
                    Exit Do
                Else
                    intAttempts += 1
                    ' Rejections are capped at one million, so the loop ends with an error instead
                    ' of spinning.
                    If intAttempts = 1000000 Then
                        Throw New Exception("More than one million attempts to sample a value from " & _
                            "the specified empirical distribution file:" & vbCrLf & sFilePath)
                    End If
                End If
            Loop
            Return dblValue
        Catch ex As Exception
            G_ERROR = True
            ' With G_DEBUG set the error is shown and the function returns 0, the default Double.
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Function

End Class


''' <summary>
''' Defines a class for generating a frequency array and for retrieving
''' values from an existing frequency array.
''' </summary>
Friend Class MAFrequencyArray

    Private b As Integer    'Default # of intervals = 20
    Private min As Double
    Private max As Double
    Private intvl As Double
    ''' <summary>
    ''' Values exactly equal to this are left out of every bin.
    ''' </summary>
    Private NDV As Double 'No data value
    Private vals As Array

    Friend Sub New()
        NDV = -999999999
        b = 20
    End Sub

    Friend Sub New(ByVal bins As Integer)
        NDV = -999999999
        b = bins
    End Sub


    ''' <summary>
    ''' Gets or sets the array NoDataValue property.
    ''' </summary>
    Friend Property NoDataValue() As Double
        Get
            Return NDV
        End Get
        Set(ByVal NewValue As Double)
            NDV = NewValue
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the number of bins used to generate the frequency array.
    ''' </summary>
    Friend Property BinCount() As Integer
        Get
            Return b
        End Get
        Set(ByVal NewValue As Integer)
            b = NewValue
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the minimum value used to generate the frequency array.
    ''' </summary>
    Friend Property Minimum() As Double
        Get
            Return min
        End Get
        Set(ByVal NewValue As Double)
            ' GetFrequencyArray overwrites Minimum and Maximum from the data, so a value set here
            ' only affects a later GetMeanBinValues call.
            min = NewValue
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the maximum value used to generate the frequency array.
    ''' </summary>
    Friend Property Maximum() As Double
        Get
            Return max
        End Get
        Set(ByVal NewValue As Double)
            max = NewValue
        End Set
    End Property


    ''' <summary>
    ''' Gets the interval equal to (maximum - minimum)/(number of bins) used to 
    ''' generate the frequency array.
    ''' </summary>
    Friend ReadOnly Property BinInterval() As Double
        Get
            Return intvl
        End Get
    End Property


    ''' <summary>
    ''' Generates and returns a frequency array for the specified data array.
    ''' </summary>
    Friend Function GetFrequencyArray(ByVal input As Array) As Integer()

        Dim Freq() As Integer
        Dim counter1, counter2 As Integer
        Dim binIndex As Integer
        ' One counter per bin, indices 0 to b - 1, so b must be at least 1.
        ReDim Freq(b - 1)

        Dim Stat As New MAStatistics(input, False, 0.025)

        min = Stat.Minimum
        max = Stat.Maximum

        ' Example: minimum 0, maximum 100 and 20 bins give an interval of 5.
        intvl = (max - min) / b

        Stat = Nothing

        ' Only one- and two-dimensional arrays are counted; any other rank returns all zeros.
        If input.Rank = 1 Then
            For counter1 = input.GetLowerBound(0) To input.GetUpperBound(0)
                If input(counter1) <> NDV Then
                    ' Int rounds down, so with minimum 0 and interval 5 both 35 and 37 land in bin
                    ' 7.
                    If intvl <> 0 Then binIndex = CInt(Int((input(counter1) - min) / intvl)) Else binIndex = 0
                    ' The maximum itself gives index b (100 / 5 = 20), so it is folded into the
                    ' last bin, which is closed at both ends.
                    If binIndex >= b Then binIndex = b - 1
                    Freq(binIndex) += 1
                End If
            Next counter1
        ElseIf input.Rank = 2 Then
            For counter1 = input.GetLowerBound(0) To input.GetUpperBound(0)
                For counter2 = input.GetLowerBound(1) To input.GetUpperBound(1)
                    If input(counter1, counter2) <> NDV Then
                        If intvl <> 0 Then binIndex = CInt(Int((input(counter1, counter2) - min) / intvl)) Else binIndex = 0
                        If binIndex >= b Then binIndex = b - 1
                        Freq(binIndex) += 1
                    End If
                Next counter2
            Next counter1
        End If
        Return Freq
    End Function

    ''' <summary>
    ''' Calculates and returns an array of the middle value of each bin. 
    ''' </summary>
    Friend Function GetMeanBinValues() As Double()
        ' Uses the minimum and interval from the last GetFrequencyArray call. Before any call the
        ' interval is 0, so every entry equals Minimum. Example: minimum 0 and interval 5 give
        ' 2.5, 7.5, 12.5 and so on.
        Dim MeanVals(b - 1) As Double
        Dim start As Double = min + (intvl / 2)
        For counter As Integer = 0 To b - 1
            MeanVals(counter) = start + (counter * intvl)
        Next counter
        Return MeanVals
    End Function

End Class

End Namespace
