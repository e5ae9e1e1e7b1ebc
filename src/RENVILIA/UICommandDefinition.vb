' Describes one script command for the user interface: its name, its help texts and an ordered
' list of UICommandParameter objects. GetCommandText builds a call such as name(a=1, b=2); from
' the parameters that hold values, and ExecuteCommand passes that text to the interpreter given to
' the constructor. The same name and parameters also produce four help forms: plain-text syntax, a
' one-line stub, an HTML block, and styled text written into a RichTextBox. Syntax, Stub and
' HTMLSyntax are built on the first read while their field is empty and are reused after that, so
' add parameters before reading them.
Imports System.Windows.Forms

Namespace RENVILIA
Friend Class UICommandDefinition

#Region "private members"

    Private sName As String = ""
    Private sTitle As String = ""
    Private sShortDesc As String = ""
    Private sSyntax As String = ""
    Private sStub As String = ""
    Private sCategory As String = ""
    Private sHTMLSyntax As String = ""
    ''' <summary>
    ''' Only indexes below ParameterCnt hold parameters; the slots left over from the initial sizing
    ''' are Nothing.
    ''' </summary>
    Friend Parameters() As UICommandParameter
    Private ParameterCnt As Integer
    ''' <summary>
    ''' The interpreter that ExecuteCommand sends command text to; the constructor sets it.
    ''' </summary>
    Private CI As GardaTia.RENVILIA.AOExt.UICommandInterpreter
    ''' <summary>
    ''' The last text built by GetCommandText; CommandText and ExecuteCommand both rebuild it before
    ''' they use it.
    ''' </summary>
    Private sCmdText As String = ""
    Private bEnabledInGUI As Boolean = False
    ''' <summary>
    ''' Inserted after the closing parenthesis and before the semicolon in the syntax, stub, HTML
    ''' and rich-text forms, but never in the command text that is executed.
    ''' </summary>
    Private sSyntaxFinishText As String = ""

#End Region

#Region "Public properties"

    Friend Property Name() As String
        Get
            Return sName
        End Get
        Set(ByVal value As String)
            sName = value
        End Set
    End Property

    Friend Property Title() As String
        Get
            Return sTitle
        End Get
        Set(ByVal value As String)
            sTitle = value
        End Set
    End Property

    Friend Property ShortDescription() As String
        Get
            Return sShortDesc
        End Get
        Set(ByVal value As String)
            sShortDesc = value
        End Set
    End Property

    ''' <summary>
    ''' A value that has been set is returned unchanged. An empty value makes the next read rebuild
    ''' it from the current name, parameters and descriptions. Stub and HTMLSyntax follow the same
    ''' rule.
    ''' </summary>
    Friend Property Syntax() As String
        Get
            If sSyntax = "" Then
                ConstructSyntax()
            End If
            Return sSyntax
        End Get
        Set(ByVal value As String)
            sSyntax = value
        End Set
    End Property

    Friend Property Stub() As String
        Get
            If sStub = "" Then
                ConstructStub()
            End If
            Return sStub
        End Get
        Set(ByVal value As String)
            sStub = value
        End Set
    End Property

    Friend Property HTMLSyntax() As String
        Get
            If sHTMLSyntax = "" Then
                ConstructHTMLSyntax()
            End If
            Return sHTMLSyntax
        End Get
        Set(ByVal value As String)
            sHTMLSyntax = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt on every read, so it reflects the parameter values at that moment.
    ''' </summary>
    Friend ReadOnly Property CommandText() As String
        Get
            GetCommandText()
            Return sCmdText
        End Get
    End Property

    Friend Property SyntaxFinishText() As String
        Get
            Return sSyntaxFinishText
        End Get
        Set(ByVal value As String)
            sSyntaxFinishText = value
        End Set
    End Property

    Friend Property EnabledInGUI() As Boolean
        Get
            Return bEnabledInGUI
        End Get
        Set(ByVal value As Boolean)
            bEnabledInGUI = value
        End Set
    End Property

    Friend Property Category() As String
        Get
            Return sCategory
        End Get
        Set(ByVal value As String)
            sCategory = value
        End Set
    End Property

#End Region

    Public Sub New(ByRef value As GardaTia.RENVILIA.AOExt.UICommandInterpreter)

        ' Starts with six slots (bounds 0 to 5); after that, AddParameter grows the array one slot
        ' at a time.
        ReDim Parameters(5)

        CI = value

    End Sub

#Region "Friend Methods"

    ''' <summary>
    ''' Parameters keep the order they were added in, and that order is used in the command text and
    ''' in every help form.
    ''' </summary>
    Friend Sub AddParameter(ByRef Param As UICommandParameter)

        If ParameterCnt > Parameters.GetUpperBound(0) Then
            ReDim Preserve Parameters(Parameters.GetUpperBound(0) + 1)
        End If

        Parameters(ParameterCnt) = Param
        ParameterCnt = ParameterCnt + 1
    End Sub

    ''' <summary>
    ''' Every parameter with a matching name is updated, not just the first. An empty value resets
    ''' the parameter instead of setting it, and Nothing converts to a string that VB treats as
    ''' equal to "", so it resets too. A name that matches no parameter does nothing.
    ''' </summary>
    Friend Sub SetParameterValue(ByVal ParameterName As String, ByVal value As Object)
        For i As Integer = 0 To ParameterCnt - 1
            If ParameterName = Parameters(i).Name Then
                If CStr(value) = "" Then
                    Parameters(i).Reset()
                Else
                    Parameters(i).SetCurrentValue(value)
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Resets every parameter and clears the stored command text; the help strings and the
    ''' interpreter are left as they are.
    ''' </summary>
    Friend Sub Reset()
        For i As Integer = 0 To ParameterCnt - 1
            Parameters(i).Reset()
        Next i
        sCmdText = ""
    End Sub

    ''' <summary>
    ''' Example: name plot, with x holding 1, y holding no value and z holding 3, gives plot(x=1,
    ''' z=3);. A parameter whose value text is empty is skipped even when HasValue is true. The
    ''' separator depends on whether the text still ends with "(". With no values at all, the result
    ''' is plot();.
    ''' </summary>
    Private Sub GetCommandText()

        sCmdText = sName & "("

        Dim sTemp As String = ""
        For i As Integer = 0 To ParameterCnt - 1
            If Parameters(i).HasValue Then
                sTemp = Parameters(i).GetParameterValueText()
                If sTemp <> "" Then
                    If sCmdText.EndsWith("(") Then
                        sCmdText = sCmdText & Parameters(i).Name & "=" & sTemp
                    Else
                        sCmdText = sCmdText & ", " & Parameters(i).Name & "=" & sTemp
                    End If
                End If
            End If
        Next i

        sCmdText = sCmdText & ");"

    End Sub

    ''' <summary>
    ''' Rebuilt just before sending so the text matches the parameters' current values.
    ''' </summary>
    Friend Sub ExecuteCommand()
        GetCommandText()
        CI.Interpret(sCmdText)
    End Sub

#End Region

    ''' <summary>
    ''' Example: name draw, with required a, optional b and no finish text. The result starts with
    ''' draw(a, [b]); and a blank line, then the short description. Each parameter follows: its name
    ''' on one line (optional names in brackets, required names with four trailing spaces), its
    ''' description on the next, then a blank line. The trailing ", " is removed, so a command with
    ''' no parameters gives draw();.
    ''' </summary>
    Private Sub ConstructSyntax()

        sSyntax = sName & "("
        For i As Integer = 0 To ParameterCnt - 1
            If Parameters(i).OptionalParameter Then
                sSyntax = sSyntax & "[" & Parameters(i).Name & "], "
            Else
                sSyntax = sSyntax & Parameters(i).Name & ", "
            End If
        Next i

        If sSyntax.EndsWith(", ") Then
            sSyntax = sSyntax.Substring(0, sSyntax.Length - 2)
        End If

        If sSyntaxFinishText = "" Then
            sSyntax = sSyntax & ");" & vbCrLf & vbCrLf
        Else
            sSyntax = sSyntax & ") " & sSyntaxFinishText & ";" & vbCrLf & vbCrLf
        End If

        sSyntax = sSyntax & sShortDesc & vbCrLf & vbCrLf

        For i As Integer = 0 To ParameterCnt - 1
            If Parameters(i).OptionalParameter Then
                sSyntax = sSyntax & "[" & Parameters(i).Name & "]" & vbCrLf & Parameters(i).Description & vbCrLf & vbCrLf
            Else
                sSyntax = sSyntax & Parameters(i).Name & "    " & vbCrLf & Parameters(i).Description & vbCrLf & vbCrLf
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Only the call line of ConstructSyntax, with no line breaks or descriptions; for example
    ''' draw(a, [b]);.
    ''' </summary>
    Private Sub ConstructStub()

        sStub = sName & "("
        For i As Integer = 0 To ParameterCnt - 1
            If Parameters(i).OptionalParameter Then
                sStub = sStub & "[" & Parameters(i).Name & "], "
            Else
                sStub = sStub & Parameters(i).Name & ", "
            End If
        Next i

        If sStub.EndsWith(", ") Then
            sStub = sStub.Substring(0, sStub.Length - 2)
        End If

        If sSyntaxFinishText = "" Then
            sStub = sStub & ");"
        Else
            sStub = sStub & ") " & sSyntaxFinishText & ";"
        End If

    End Sub

    ''' <summary>
    ''' Builds the same call line as the stub, in bold, followed by a table with one row per
    ''' parameter: the name in a 90-pixel column and the description beside it. A link to an online
    ''' help page comes last; its file name is the command name with every "." removed.
    ''' </summary>
    Private Sub ConstructHTMLSyntax()

        Dim sTemp As String = ""

        sTemp = "<b>" & sName & "("
        For i As Integer = 0 To ParameterCnt - 1
            If Parameters(i).OptionalParameter Then
                sTemp = sTemp & "[" & Parameters(i).Name & "], "
            Else
                sTemp = sTemp & Parameters(i).Name & ", "
            End If
        Next i

        If sTemp.EndsWith(", ") Then
            sTemp = sTemp.Substring(0, sTemp.Length - 2)
        End If

        If sSyntaxFinishText = "" Then
            sTemp = sTemp & ");</b><br><table class=""syntax"" width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">"
        Else
            sTemp = sTemp & ") " & sSyntaxFinishText & ";</b><br><table class=""syntax"" width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">"
        End If

        For i As Integer = 0 To ParameterCnt - 1
            If Parameters(i).OptionalParameter Then
                sTemp = sTemp & "<tr><td width=""90"" valign=""top"">[" & Parameters(i).Name & "]</td><td valign=""top"">" & Parameters(i).Description & "</td></tr>"

            Else
                sTemp = sTemp & "<tr><td width=""90"" valign=""top"">" & Parameters(i).Name & "</td><td valign=""top"">" & Parameters(i).Description & "</td></tr>"

            End If
        Next i
        sTemp = sTemp & "</table><br><a href=""http://www.modelling-help.example/gme/" & sName.Replace(".", "") & ".htm"" target=""_blank"">Full online help: " & sName & "</a>"

        sHTMLSyntax = sTemp

    End Sub

    ''' <summary>
    ''' Writes the same content as Syntax into the box through AppendText. The call line and
    ''' parameter names are bold purple, descriptions are regular purple, and the help link line is
    ''' blue. Text is appended after whatever the box already holds.
    ''' </summary>
    Friend Sub WriteRTFSyntax(ByRef RTB As Windows.Forms.RichTextBox)

        Dim sTemp As String = ""

        sTemp = sName & "("
        For i As Integer = 0 To ParameterCnt - 1
            If Parameters(i).OptionalParameter Then
                sTemp = sTemp & "[" & Parameters(i).Name & "], "
            Else
                sTemp = sTemp & Parameters(i).Name & ", "
            End If
        Next i

        If sTemp.EndsWith(", ") Then
            sTemp = sTemp.Substring(0, sTemp.Length - 2)
        End If

        If sSyntaxFinishText = "" Then
            sTemp = sTemp & ");" & vbCrLf & vbCrLf
        Else
            sTemp = sTemp & ") " & sSyntaxFinishText & ";" & vbCrLf & vbCrLf
        End If

        AppendText(RTB, sTemp, Drawing.Color.Purple, Drawing.Color.White, True)
        AppendText(RTB, sShortDesc & vbCrLf & vbCrLf, Drawing.Color.Purple, Drawing.Color.White, False)
        AppendText(RTB, "Link to full online help:" & vbCrLf, Drawing.Color.Purple, Drawing.Color.White, False)
        AppendText(RTB, "http://www.modelling-help.example/gme/" & sName.Replace(".", "") & ".htm" & vbCrLf & vbCrLf, Drawing.Color.Blue, Drawing.Color.White, False)

        For i As Integer = 0 To ParameterCnt - 1
            If Parameters(i).OptionalParameter Then
                sTemp = "[" & Parameters(i).Name & "]" & vbCrLf
                AppendText(RTB, sTemp, Drawing.Color.Purple, Drawing.Color.White, True)
                sTemp = Parameters(i).Description & vbCrLf & vbCrLf
                AppendText(RTB, sTemp, Drawing.Color.Purple, Drawing.Color.White, False)
            Else
                sTemp = Parameters(i).Name & vbCrLf
                AppendText(RTB, sTemp, Drawing.Color.Purple, Drawing.Color.White, True)
                sTemp = Parameters(i).Description & vbCrLf & vbCrLf
                AppendText(RTB, sTemp, Drawing.Color.Purple, Drawing.Color.White, False)
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Styles only the text this call adds. The selection runs from the length before appending to
    ''' the length after; for example, 10 characters before and 25 after select 15 characters from
    ''' index 10. Each call creates a new Font based on the box's font. Setting SelectionLength to 0
    ''' then collapses the selection.
    ''' </summary>
    Private Sub AppendText(ByRef RTB As Windows.Forms.RichTextBox, ByVal text As String, ByVal ForegroundColor As Drawing.Color, ByVal BackgroundColor As Drawing.Color, ByVal BoolBold As Boolean)
        Dim lngIniStart As Integer = 0
        Dim lngLength As Integer = 0

        lngIniStart = RTB.TextLength
        RTB.AppendText(text)
        lngLength = RTB.TextLength
        RTB.[Select](lngIniStart, lngLength - lngIniStart)

        If BoolBold Then
            RTB.SelectionFont = New Drawing.Font(RTB.Font, Drawing.FontStyle.Bold)
        Else
            RTB.SelectionFont = New Drawing.Font(RTB.Font, Drawing.FontStyle.Regular)
        End If

        RTB.SelectionColor = ForegroundColor
        RTB.SelectionBackColor = BackgroundColor
        RTB.SelectionLength = 0
        RTB.Refresh()
    End Sub

    Private Delegate Sub Calculate()

End Class
End Namespace
