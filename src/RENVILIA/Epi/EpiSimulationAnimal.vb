' Tracks one animal moving through a fixed count of life stages until it steps past the last.
Namespace RENVILIA.Epi
    Friend Class EpiSimulationAnimal
        Friend Alive As Boolean = True
        Friend Age As Double
        Private LifeStageIndicator, LifeStageCnt As Integer

        Friend Sub New(ByVal LifeStageCount As Integer)
            LifeStageCnt = LifeStageCount
            LifeStageIndicator = 1
        End Sub

        Friend Sub ProgressLifeStage(ByVal CurrentSimulationTime As Double)
            ' Age holds the simulation time of the latest stage change, not a span since birth.
            Age = CurrentSimulationTime
            LifeStageIndicator += 1
            If LifeStageIndicator > LifeStageCnt Then
                Alive = False
            End If
        End Sub

    End Class

End Namespace
