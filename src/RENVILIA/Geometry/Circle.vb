' Holds a circle's centre and radius together with its area and keeps the two consistent: setting
' the radius recomputes the area, and setting the area recomputes the radius. A zero radius marks
' the circle as not valid, and a circle that is not valid reports an area of 0.
Namespace RENVILIA.Geometry
Friend Class Circle
    Private CX As Double
    Private CY As Double
    Private Rad As Double
    Private Ar As Double
    Private bIsValid As Boolean

    Friend Sub New()
        'Initialize arguments - This circle defaults as not valid
        Rad = 0.0
        bIsValid = False
        CalcArea()
    End Sub
    Friend Sub New(ByVal X As Double, ByVal Y As Double, ByVal Radius As Double)
        CX = X
        CY = Y
        Rad = Radius
        bIsValid = (Rad <> 0.0)
        CalcArea()
    End Sub
    ''' <summary>
    ''' The area is computed only for a valid circle; a radius of 2 gives PI*4, about 12.566.
    ''' </summary>
    Private Sub CalcArea()
        If bIsValid = True Then
            Ar = System.Math.PI * Rad ^ 2
        Else
            Ar = 0.0
        End If
    End Sub
    Private Sub CalcRadius()
        Rad = (Ar / System.Math.PI) ^ 0.5
    End Sub
    Friend Property X() As Double
        Get
            X = CX
        End Get
        Set(ByVal Value As Double)
            CX = Value
        End Set
    End Property
    Friend Property Y() As Double
        Get
            Y = CY
        End Get
        Set(ByVal Value As Double)
            CY = Value
        End Set
    End Property
    Friend Property Radius() As Double
        Get
            Radius = Rad
        End Get
        Set(ByVal Value As Double)
            Rad = Value
            bIsValid = (Rad <> 0.0)
            CalcArea()
        End Set
    End Property
    Friend Property Area() As Double
        Get
            Area = Ar
        End Get
        Set(ByVal Value As Double)
            ' The area is stored as given and the radius is derived from it, so an area of PI
            ' gives a radius of 1; validity then follows the derived radius.
            Ar = Value
            CalcRadius()
            bIsValid = (Rad <> 0.0)
        End Set
    End Property
    Friend ReadOnly Property IsValid() As Boolean
        Get
            IsValid = bIsValid
        End Get
    End Property
End Class
End Namespace
