' Keeps named string variables in two parallel arrays. Values can be plain text, quoted strings or
' vectors written as c(a,b,c). Add stores a new name or overwrites an existing one. GetValue
' resolves either a plain name or a name[index] reference with a 1-based index, and strips
' surrounding quotes. IsVector and VectorLength inspect the same stored text. Every lookup is a
' linear scan by exact, case-sensitive name. Remove shifts later entries down so the used slots
' stay contiguous.
Namespace RENVILIA.AOExt
Friend Class UIVariables
    Inherits BTProgressMonitor

    ''' <summary>
    ''' VarName(i) and VarValue(i) always describe the same variable, and only slots 0 to VarCnt-1
    ''' are in use.
    ''' </summary>
    Private VarName() As String
    Private VarValue() As String
    Private VarCnt As Integer
    Friend Sub New()
        VarCnt = 0
        ' ReDim VarName(20) gives 21 slots (0 to 20), so the arrays first grow when the 22nd
        ' distinct name is added.
        ReDim VarName(20)
        ReDim VarValue(20)
    End Sub

    Friend ReadOnly Property Count() As Integer
        Get
            Return VarCnt
        End Get
    End Property

    ''' <summary>Add an item</summary>
    Friend Sub Add(ByVal VariableName As String, ByVal VariableValue As String)
        Dim i As Integer
        Dim IsExisting As Boolean = False

        ' The arrays grow by 20 slots whenever they are full, even when the name turns out to
        ' exist already.
        If VarCnt > VarName.GetUpperBound(0) Then
            ReDim Preserve VarName(VarName.GetUpperBound(0) + 20)
            ReDim Preserve VarValue(VarValue.GetUpperBound(0) + 20)
        End If

        For i = 0 To VarCnt - 1
            If VarName(i) = VariableName Then
                IsExisting = True
                Exit For
            End If
        Next i
        ' Only one trailing semicolon is dropped, and only before trimming. "5;" stores "5", but
        ' "5; " stores "5;".
        If VariableValue.EndsWith(";") Then VariableValue = VariableValue.Substring(0, VariableValue.Length - 1)

        If IsExisting Then
            ' Overwriting keeps the variable in its original slot, so ItemName and ItemValue
            ' indices do not shift.
            VarValue(i) = VariableValue.Trim
        Else
            VarName(VarCnt) = VariableName
            VarValue(VarCnt) = VariableValue.Trim
            VarCnt += 1
        End If
    End Sub

    ''' <summary>Check if a variable is a vector</summary>
    Friend Function IsVector(ByVal VariableName As String) As Boolean
        Dim i As Integer

        For i = 0 To VarCnt - 1
            ' A value counts as a vector purely because its stored text starts with "c(".
            If VarName(i) = VariableName AndAlso VarValue(i).StartsWith("c(") Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>Get the length of a character string</summary>
    Friend Function VectorLength(ByVal VariableName As String) As Integer
        Dim i As Integer
        Dim V As String = ""
        Dim VElemts() As String

        For i = 0 To VarCnt - 1
            If VarName(i) = VariableName Then
                ' Drops the first two characters, taken to be "c(". A value without a closing ")"
                ' yields 0. Example: "c(4,5,8)" becomes "4,5,8)", then "4,5,8", which gives 3.
                V = If(VarValue(i).Length >= 2, VarValue(i).Substring(2), "").Trim
                If V.EndsWith(")") Then
                    V = V.Substring(0, V.Length - 1)
                    VElemts = Split(V, ",")
                    ' The count is the number of commas plus one, so "c()" gives 1, and commas
                    ' inside quoted elements also split.
                    Return VElemts.GetUpperBound(0) + 1
                End If
            End If
        Next

        Return 0
    End Function

    ''' <summary>Return the value of a variable. 
    ''' There are no restrictions on data types, vectors are supported.
    ''' <example>A simple one-dimentional vector: V1 = c(4,5,8)</example>
    ''' <example>Access a vector element by name of the vector: V1[2] => returns 5 </example>
    ''' <returns>Returns a string with all the characters for this particular variable, or an empty string.</returns></summary>
    Friend Function GetValue(ByVal VariableName As String) As String
        Dim i As Integer
        Dim V As String = ""
        Dim VName As String = ""
        Dim VIndex As Integer
        Dim VElemts() As String

        If VariableName.Contains("[") AndAlso VariableName.Contains("]") Then
            'this string contains vector name and index, parse the string to get the vector name and index
            VName = VariableName.Substring(0, VariableName.IndexOf("["))
            For i = 0 To VarCnt - 1
                If VarName(i) = VName Then Exit For
            Next
            ' The search loop ends with i = VarCnt only when no name matched.
            If i = VarCnt Then
                MsgLog.AddMessage("Variable '" & VName & "' does not exist.", SEMessageType.mtError)
                Return ""
            End If
            If Not VarValue(i).StartsWith("c(") Then
                MsgLog.AddMessage("The specified variable is not a vector", SEMessageType.mtError)
                Return ""
            End If
            ' Takes the text between the first "[" and the next "]": "V1[2]" yields "2".
            V = VariableName.Substring(VariableName.IndexOf("[") + 1)
            V = V.Substring(0, V.IndexOf("]"))
            If Not IsNumeric(V) Then
                MsgLog.AddMessage("The vector index specified could not be interpreted as a number. Is the command formatted correctly?", SEMessageType.mtError)
                Return ""
            End If
            VIndex = CInt(V)
            V = VarValue(i).Substring(2).Trim
            If V.EndsWith(")") Then
                V = V.Substring(0, V.Length - 1)
                VElemts = Split(V, ",")
                ' The index is 1-based. For V1 = c(4,5,8), V1[2] reads element 1 and returns "5",
                ' while V1[4] fails because 3 exceeds the upper bound of 2.
                If ((VIndex - 1) > VElemts.GetUpperBound(0)) Then
                    MsgLog.AddMessage("The vector index specified is greater than the number of items in the vector", SEMessageType.mtError)
                    Return ""
                ElseIf VIndex <= 0 Then
                    MsgLog.AddMessage("Negative numbers and 0 are not permitted as vector indices", SEMessageType.mtError)
                    Return ""
                Else
                    ' A quoted element loses its first and last characters, so "a" in quotes
                    ' returns a.
                    If VElemts(VIndex - 1).Trim.StartsWith("""") Then
                        Return VElemts(VIndex - 1).Trim.Substring(1, VElemts(VIndex - 1).Trim.Length - 2)
                    Else
                        Return VElemts(VIndex - 1).Trim
                    End If
                End If
            Else
                MsgLog.AddMessage("The vector index specified could not be interpreted as a number. Is the command formatted correctly?", SEMessageType.mtError)
                Return ""
            End If
        Else
            For i = 0 To VarCnt - 1
                If VarName(i) = VariableName Then
                    ' Removes the first and last characters on the assumption that the value is
                    ' wrapped in quotes.
                    If VarValue(i).StartsWith("""") Then
                        Return VarValue(i).Substring(1, VarValue(i).Length - 2)
                    Else
                        Return VarValue(i)
                    End If
                End If
            Next

            MsgLog.AddMessage("Variable '" & VariableName & "' does not exist.", SEMessageType.mtError)
            Return ""
        End If
    End Function

    ''' <summary>Return the nname of the variable at the given array index</summary>
    Friend Function ItemName(ByVal index As Integer) As String
        ' Indices outside 0 to VarCnt-1 return an empty string instead of throwing.
        If index >= 0 And index < VarCnt Then Return VarName(index)
        Return ""
    End Function

    Friend Function ItemValue(ByVal index As Integer) As String
        If index >= 0 And index < VarCnt Then Return VarValue(index)
        Return ""
    End Function

    ''' <summary>Remove a variable with this name if it exists.</summary>
    Friend Sub Remove(ByVal VariableName As String)
        Dim i As Integer
        Dim j As Integer
        Dim IsExisting As Boolean = False

        For i = 0 To VarCnt - 1
            If VarName(i) = VariableName Then
                For j = i To VarCnt - 1
                    IsExisting = True
                    Exit For
                Next
                Exit For
            End If
        Next

        If IsExisting Then
            ' Moves each later pair down one slot, preserving order. The stale copy left in the
            ' old last slot lies beyond VarCnt and is ignored.
            For j = i To VarCnt - 2
                VarName(j) = VarName(j + 1)
                VarValue(j) = VarValue(j + 1)
            Next
            VarCnt -= 1
        Else
            MsgLog.AddMessage("Variable '" & VariableName & "' does not exist.", SEMessageType.mtError)
        End If
    End Sub
End Class
End Namespace
