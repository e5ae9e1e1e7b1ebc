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
    Public Sub GatedCommandAnswersThatNoLicenceCouldBeAcquired()
        Dim log As String = program.Submit("buffer(in=""a.shp"", out=""b.shp"", dist=5);")
        Assert.Contains("ESRI license could not be acquired", log)
    End Sub
End Class
