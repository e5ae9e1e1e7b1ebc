' Base distribution whose NextValue returns 1 unless a subclass overrides it.
Namespace RENVILIA.Math
    Friend Class MABTDistribution
        Inherits BTProgressMonitor

        Friend Sub New()
        End Sub

        Friend Overridable Function NextValue() As Double
            Return 1
        End Function
    End Class

End Namespace
