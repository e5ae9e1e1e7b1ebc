' Holds one node's integer ID and X, Y coordinates; CInt narrows the Long ID and throws
' OverflowException when it is outside the Integer range.
Namespace RENVILIA.Geometry
Friend Class CGNodeIC

    Friend ID As Integer
    Friend X As Integer
    Friend Y As Integer


    Public Sub New()

    End Sub

    Public Sub New(ByVal ID As Long, ByVal XC As Integer, ByVal YC As Integer)

        Me.ID = CInt(ID)
        X = XC
        Y = YC

    End Sub

End Class
End Namespace
