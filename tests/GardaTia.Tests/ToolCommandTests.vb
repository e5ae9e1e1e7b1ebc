Imports System.Data.Common
Imports GardaTia.RENVILIA

<Collection("program")>
Public Class ToolCommandTests
    Private ReadOnly program As ProgramFixture

    Public Sub New(fixture As ProgramFixture)
        program = fixture
    End Sub

    ''' <summary>A new folder under the fixture's, made the input and output working folder.</summary>
    Private Function WorkingFolder(name As String) As String
        Dim folder As String = Directory.CreateDirectory(Path.Combine(program.WorkFolder, name)).FullName
        program.Submit("setwd(in=""" & folder & """, out=""" & folder & """);")
        Return folder
    End Function

    <Fact>
    Public Sub ConvertUnitsConvertsTheValueToEachTargetUnit()
        Dim log As String = program.Submit("convert.units(value=5, units=c(""km"",""m"",""mi""));")
        Assert.Contains("5 KILOMETERS = 5000 METERS", log)
        Assert.Contains("5 KILOMETERS = 3.10685596 MILES", log)
    End Sub

    <Fact>
    Public Sub JulianGivesTheDayOfTheYear()
        Assert.Contains("is Julian day 366", program.Submit("julian(date=""2012-12-31"");"))
    End Sub

    <Fact>
    Public Sub DelimiterSetsTheSeparatorTheTablesAreReadWith()
        Dim folder As String = WorkingFolder("delimiter")
        File.WriteAllLines(Path.Combine(folder, "bins.txt"), {"5" & vbTab & "6" & vbTab & "1"})
        Try
            Assert.Contains("Delimiter set", program.Submit("delimiter(char=""tab"");"))
            program.Submit("sample.empirical(in=""bins.txt"", out=""draws.csv"", sample=10);")
        Finally
            program.Submit("delimiter(char=""comma"");")
        End Try
        Dim draws As String() = File.ReadAllLines(Path.Combine(folder, "draws.csv")).Skip(1).ToArray()
        Assert.Equal(10, draws.Length)
        Assert.All(draws, Sub(d) Assert.InRange(CDbl(d), 5.0, 6.0))
    End Sub

    <Fact>
    Public Sub TimerSwitchesTheProcessTimerOnAndOff()
        Dim timerOn As Boolean
        program.Submit("timer(on=T);")
        program.OnUi(Sub() timerOn = Initialization.G_TIMER_ON)
        Assert.True(timerOn)
        program.Submit("timer(on=F);")
        program.OnUi(Sub() timerOn = Initialization.G_TIMER_ON)
        Assert.False(timerOn)
    End Sub

    <Fact>
    Public Sub SetparameterInterpretOnlyEchoesCommandsWithoutRunningThem()
        Dim log As String
        Try
            Assert.Contains("INTERPRETONLY = True", program.Submit("setparameter(interpretonly=T);"))
            log = program.Submit("julian(date=""2010-03-01"");")
        Finally
            program.Submit("setparameter(interpretonly=F);")
        End Try
        Assert.Contains("julian(date=""2010-03-01"");", log)
        Assert.DoesNotContain("Julian day", log)
    End Sub

    <Fact>
    Public Sub SampleEmpiricalDrawsFromTheBinsInProportionToTheirProbabilities()
        Dim folder As String = WorkingFolder("empirical")
        File.WriteAllLines(Path.Combine(folder, "bins.csv"), {"MIN,MAX,PROB", "0,10,1", "10,20,0", "20,30,2"})
        Dim log As String = program.Submit("sample.empirical(in=""bins.csv"", out=""draws.csv"", sample=200);")
        Assert.Contains("200 samples generated", log)
        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "draws.csv"))
        Assert.Equal("VALUES", lines(0))
        Dim draws As Double() = lines.Skip(1).Select(Function(d) CDbl(d)).ToArray()
        Assert.Equal(200, draws.Length)
        Assert.All(draws, Sub(d) Assert.True((d >= 0 AndAlso d < 10) OrElse (d >= 20 AndAlso d < 30), d.ToString()))
        Assert.True(draws.Count(Function(d) d >= 20) > draws.Count(Function(d) d < 10))
    End Sub

    <Fact>
    Public Sub RunRunsTheCommandsOfAScriptFile()
        Dim folder As String = WorkingFolder("run")
        File.WriteAllLines(Path.Combine(folder, "script.txt"), {"# two commands", "convert.units(value=2, units=c(""mi"",""km""));", "julian(date=""2011-02-01"");"})
        Dim log As String = program.Submit("run(in=""script.txt"");")
        Assert.Contains("2 MILES = 3.218688 KILOMETERS", log)
        Assert.Contains("is Julian day 32", log)
        Assert.Contains("Finished processing batch file", log)
    End Sub

    <Fact>
    Public Sub AccessSummaryCountsTheTablesRecordsAndFieldsOfADatabase()
        Dim folder As String = WorkingFolder("access")
        Dim database As String = Path.Combine(folder, "survey.mdb")
        DB.ModADO.ADOCreateDatabase(database)
        DB.ModADO.ADOCreateTable(database, "plots")
        DB.ModADO.ADOColumnCheckExistsAdd(database, "plots", "NAME", "TEXT(20)")
        DB.ModADO.ADOCreateTable(database, "visits", "VISITID")
        ' Rows go into the file directly: the Jet stand-in keeps an .mdb as a SQLite file.
        Using cn As DbConnection = CType(Activator.CreateInstance(Type.GetType("Mono.Data.Sqlite.SqliteConnection, Mono.Data.Sqlite"), "Data Source=" & database), DbConnection)
            cn.Open()
            Using cmd As DbCommand = cn.CreateCommand()
                cmd.CommandText = "INSERT INTO plots (NAME) VALUES (@name)"
                Dim name As DbParameter = cmd.CreateParameter()
                name.ParameterName = "@name"
                cmd.Parameters.Add(name)
                For Each plot In {"a", "b", "c"}
                    name.Value = plot
                    cmd.ExecuteNonQuery()
                Next
            End Using
        End Using
        Dim log As String = program.Submit("access.summary(file=""survey.mdb"");")
        Assert.Contains("Table count: 2", log)
        Assert.Contains("Table: plots<br>Record count: 3<br>Field count: 2<br>Fields: RECID, NAME", log)
        Assert.Contains("Table: visits<br>Record count: 0<br>Field count: 1<br>Fields: VISITID", log)
    End Sub
End Class
