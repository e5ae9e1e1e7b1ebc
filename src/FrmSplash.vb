''' <summary>
''' Splash form with an empty load handler, so it adds no behaviour in code.
''' </summary>
Public NotInheritable Class FrmSplash

  Private Sub FrmSplash_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
  End Sub

End Class
