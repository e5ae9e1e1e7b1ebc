''' <summary>
''' Placeholder for parameter types without an input control; it reports no value.
''' </summary>
Public Class UIControlUnavailable

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

End Class
