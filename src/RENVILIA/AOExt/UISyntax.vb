Namespace RENVILIA.AOExt
Module UISyntax


    ''' <summary>
    ''' Startup banner shown as the first log entry. It is returned as HTML because Write passes
    ''' text through unchanged, so the bold tags and links render in the viewer.
    ''' </summary>
    Friend Function GetStartupText() As String
        Dim strReturn As String = "<b>Geospatial Modelling Environment (" & G_Version & ")</b>" & _
            "<br>(c) Jane Doe 2009-2012 <a href=""http://www.gme-author.example/gme"" target=""_blank"">www.gme-author.example</a>, email: author@gme-author.example" & _
            "<br><br><b>Dependencies:</b> The statistical software R (<a href=""http://www.r-project.org"" target=""_blank"">www.r-project.org</a>) is used to drive some of the analytical, statistical and graphing functionality in GME." & _
            "<br><br><b>Projections: </b> This version does not perform on-the-fly projection changes, or test that projections are identical. You should therefore ensure that all data sources referenced by a single GME command share the same projection."
        Return strReturn
    End Function

End Module
End Namespace
