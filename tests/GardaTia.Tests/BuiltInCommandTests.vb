Imports GardaTia.RENVILIA

<Collection("program")>
Public Class BuiltInCommandTests
    Private ReadOnly program As ProgramFixture

    Public Sub New(fixture As ProgramFixture)
        program = fixture
    End Sub

    <Fact>
    Public Sub LicenceStatusReportsTheLicenceRefused()
        Dim log As String = program.Submit("licensestatus();")
        Assert.Contains("License Unavailable", log)
    End Sub

    <Fact>
    Public Sub LsListsTheAssignedVariablesWithTheirValues()
        program.Submit("plotcount <- 12;")
        Dim log As String = program.Submit("ls();")
        Assert.Contains("<td width=30%>plotcount</td><td>12</td>", log)
    End Sub

    <Fact>
    Public Sub SetwdCreatesTheMissingWorkingFoldersAndReportsThem()
        Dim inFolder As String = Path.Combine(program.WorkFolder, "setwd-in")
        Dim outFolder As String = Path.Combine(program.WorkFolder, "setwd-out")
        Dim log As String = program.Submit("setwd(in=""" & inFolder & """, out=""" & outFolder & """);")
        Assert.True(Directory.Exists(inFolder))
        Assert.True(Directory.Exists(outFolder))
        Assert.Contains("Current input working directory:<br>" & inFolder, log)
        Assert.Contains("Current output working directory:<br>" & outFolder, log)
    End Sub

    <Fact>
    Public Sub SaveCopiesTheLogToTheFolderAndGoesOnWritingThere()
        Dim target As String = Path.Combine(program.WorkFolder, "saved-log")
        program.Submit("julian(date=""2011-02-01"");")
        Assert.Contains("The log folder has been successfully changed.", program.Submit("save(out=""" & target & """);"))
        program.Submit("julian(date=""2011-02-02"");")
        Dim copy As String = Assert.Single(Directory.GetFiles(target, "Log_*.htm", SearchOption.AllDirectories))
        Dim folder As String = Nothing
        program.OnUi(Sub() folder = program.Form.OutputWriter.OutputFolder)
        Assert.Equal(Path.GetDirectoryName(copy), folder.Replace("\", "/"))
        Dim text As String = program.LogText()
        Assert.Contains("is Julian day 32", text)
        Assert.Contains("is Julian day 33", text)
        ' Saving into the same folder again cannot copy the log onto itself; the log goes on.
        program.Submit("save(out=""" & target & """);")
        program.Submit("julian(date=""2011-02-03"");")
        Assert.Contains("is Julian day 34", program.LogText())
    End Sub

    <Fact>
    Public Sub CitationGivesTheProgramsCitationAndRs()
        Dim log As String = program.Submit("citation();")
        Assert.Contains("The suggested citation for GME is:", log)
        Assert.Contains("R Foundation for Statistical Computing", log)
    End Sub

    <Fact>
    Public Sub GatedCommandAnswersThatNoLicenceCouldBeAcquired()
        Dim log As String = program.Submit("buffer(in=""a.shp"", out=""b.shp"", dist=5);")
        Assert.Contains("ESRI license could not be acquired", log)
    End Sub

    ''' <summary>A new working folder holding the script files given (name, text, name, text, ...).</summary>
    Private Function ScriptFolder(ParamArray scripts As String()) As String
        Dim folder As String = Path.Combine(program.WorkFolder, "scripts-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(folder)
        For i As Integer = 0 To scripts.Length - 1 Step 2
            File.WriteAllText(Path.Combine(folder, scripts(i)), scripts(i + 1))
        Next
        program.Submit("setwd(all=""" & folder & """);")
        Return folder
    End Function

    Private Shared Function Occurrences(text As String, part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    <Fact>
    Public Sub LoopVariableOfSeveralLettersIsReplacedAlsoAtTheEndOfACommand()
        ScriptFolder("days.txt", "for (day in 1:3) { julian(date=paste(""2010-01-0"", day, sep="""")); lastday <- day; }")
        Dim log As String = program.Submit("run(in=""days.txt"");")
        Assert.Equal({1, 1, 1}, {Occurrences(log, "is Julian day 1<"), Occurrences(log, "is Julian day 2<"), Occurrences(log, "is Julian day 3<")})
        Assert.Contains("<td width=30%>lastday</td><td>3</td>", program.Submit("ls();"))
    End Sub

    <Fact>
    Public Sub TwoLoopsInOneTextEachRunTheirOwnCommandsOnce()
        ScriptFolder("two.txt", "for (a in 1:2) { julian(date=""2010-01-05""); }" & vbLf & "for (b in 1:2) { julian(date=""2010-01-06""); }")
        Dim log As String = program.Submit("run(in=""two.txt"");")
        Assert.Equal(2, Occurrences(log, "is Julian day 5<"))
        Assert.Equal(2, Occurrences(log, "is Julian day 6<"))
    End Sub

    <Fact>
    Public Sub RunInsideALoopRunsTheScriptOnEachPass()
        ScriptFolder("inner.txt", "julian(date=""2010-01-07"");", "outer.txt", "for (p in 1:3) { run(in=""inner.txt""); }")
        Dim log As String = program.Submit("run(in=""outer.txt"");")
        Assert.Equal(3, Occurrences(log, "is Julian day 7<"))
        Assert.DoesNotContain("An important error has occurred", log)
    End Sub
End Class
