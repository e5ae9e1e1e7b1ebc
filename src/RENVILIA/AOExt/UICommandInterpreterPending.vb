' Placeholders for the handlers not yet written (see shared DESIGN.md): each one says the command is not available yet.

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Placeholders"

    Private Sub Cmd_buffer()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_calcsharedborders()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_cliprasterbypolys()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_contour()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_convertlinestopoints()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_convertpointstolines()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_convertpointstopolygons()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_convertpolygonstolines()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_convertpolygonstopoints()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_converttabletolines()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_countpointsinpolygons()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_episimstartofoutbreak()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimpatchocc1()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimpatchocc1smc()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimpatchocc1smc2()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimpatchocc1smc3()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimpatchocc1smc4()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimpatchocc1smc5()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimseiivhi()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimseiivhi_r0grid()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimseiivhismc()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimseiivhismc_2()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimseiivhismc_3()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimseiivhismc_4()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimseir()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimseir2()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimsir()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimspseirthesis1()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimspseirthesis1_init1()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimspseirthesis1_r0grid()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimspseirthesis1_smc1()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimspseirthesis1_smc2()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimspseirv()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimvalvatec1()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimvalvatec1_2()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimvalvatec2()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimvalvatec2_2()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimvalvatec3()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimvalvatec3_2()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimvalvatec4()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_epistochsimvalvatec4_2()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_extractedge()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_gencirclesinpolys()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_gencondrandompnts()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_generalizeregions()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_genhexagonsinpolys()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_genmcp()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_genpointinpoly()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_genrandompnts()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_genregionsampleplots()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_genregularpntsinpolys()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_genshapes()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_genstratrandompnts()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_genvecgrid()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_geomclip()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_geomdifference()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_geomextractpolygoncomponents()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_geompolygonfetch()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_geompolygonfrontback()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_geompolygonintersections()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_geomsplitpolysbylines()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_importhdfaster()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_isectfeatures()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_isectlinerst()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_isectpntpoly()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_isectpntrst()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_isectpolypoly()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_isectpolyrst()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_isopleth()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_kde()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_kmeans()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_lineofsight2d()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_listintersectingfeatures()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_mergesampleplots()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_neighbourhoodstatistics()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_plssdividesections()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_pointdistances()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_rasterprofile()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_Rdeldir()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_regiongroup()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_ripleysk()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_Rsample()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_sampleperppointsalonglines()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_shiftrotate()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_simplify()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_SimRabies3()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_simulationgridspread()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_snappoints()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_sumlinelengthsinpolys()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_zonalplotselection()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_zonalplotsummary()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

#End Region

End Class
End Namespace
