Imports System.Math
Imports GardaTia.RENVILIA.R

Namespace RENVILIA.R
    ''' <summary>
    ''' A class of sampling routines.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class R_Sample

        Inherits BTProgressMonitor

        Friend Sub New()
        End Sub


        ''' <summary>
        ''' Create a sorted sample sequence without replacement from a sequence of integers.
        ''' </summary>
        ''' <param name="MinVal"></param>
        ''' <param name="MaxVal"></param>
        ''' <param name="n"></param>
        ''' <param name="Weights">An array of probability weights associated by element.</param>
        ''' <remarks></remarks>
        Friend Function SampleSequence(ByVal MinVal As Integer, ByVal MaxVal As Integer, ByVal n As Integer, _
                                       Optional ByVal Weights() As Double = Nothing) As Integer()

            Dim a() As Integer = Nothing

            ' n = 0 returns Nothing rather than an empty array.
            If (n = 0) Then Return Nothing

            Try
                ' The result is sorted ascending and also stays in the R session as sseq.
                If (Weights Is Nothing) Then
                    'sample without weights
                    '
                    a = G_RI.Evaluate_VectorInt32("sseq <- sort((" & CStr(MinVal) & ":" & CStr(MaxVal) & _
                                                         ")[sample.int(length(" & CStr(MinVal) & ":" & CStr(MaxVal) & _
                                                         "), size=" & CStr(n) & ")])")
                    Return a
                End If

                'set symbols if using weights
                '
                If (Not G_RI.SetSymbol("sseqw", Weights, "")) Then Return Nothing

                'sample with weights
                '
                a = G_RI.Evaluate_VectorInt32("sseq <- sort((" & CStr(MinVal) & ":" & CStr(MaxVal) & _
                                                     ")[sample.int(length(" & CStr(MinVal) & ":" & CStr(MaxVal) & _
                                                     "), size=" & CStr(n) & ", prob=sseqw)])")

            Catch E As Exception
                G_ERROR = True
                If (G_DEBUG) Then
                    ShowErrorMessage(E)
                Else
                    Throw
                End If
            End Try

            ' This line is reached after the weighted draw, or after an exception swallowed in
            ' debug mode, when a is Nothing.
            Return a

        End Function

    End Class

End Namespace
