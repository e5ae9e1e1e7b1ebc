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
End Class
