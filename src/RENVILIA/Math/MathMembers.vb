Namespace RENVILIA.Math
    ''' <summary>
    ''' Inside Namespace RENVILIA the name Math means this namespace, not System.Math, so calls
    ''' written as Math.Exp, Math.PI, Math.Round and so on look here. This module passes on to
    ''' System.Math exactly the members and overloads those calls use.
    ''' </summary>
    Friend Module MathMembers
        Friend Const PI As Double = System.Math.PI

        Friend Function Abs(ByVal value As Double) As Double
            Return System.Math.Abs(value)
        End Function
        Friend Function Abs(ByVal value As Long) As Long
            Return System.Math.Abs(value)
        End Function
        Friend Function Max(ByVal val1 As Double, ByVal val2 As Double) As Double
            Return System.Math.Max(val1, val2)
        End Function
        Friend Function Max(ByVal val1 As Integer, ByVal val2 As Integer) As Integer
            Return System.Math.Max(val1, val2)
        End Function
        Friend Function Min(ByVal val1 As Double, ByVal val2 As Double) As Double
            Return System.Math.Min(val1, val2)
        End Function
        Friend Function Round(ByVal value As Double) As Double
            Return System.Math.Round(value)
        End Function
        Friend Function Round(ByVal value As Double, ByVal digits As Integer) As Double
            Return System.Math.Round(value, digits)
        End Function
        Friend Function Truncate(ByVal d As Double) As Double
            Return System.Math.Truncate(d)
        End Function
        Friend Function Exp(ByVal d As Double) As Double
            Return System.Math.Exp(d)
        End Function
        Friend Function Pow(ByVal x As Double, ByVal y As Double) As Double
            Return System.Math.Pow(x, y)
        End Function
        Friend Function Sin(ByVal a As Double) As Double
            Return System.Math.Sin(a)
        End Function
        Friend Function Cos(ByVal d As Double) As Double
            Return System.Math.Cos(d)
        End Function
        Friend Function Tan(ByVal a As Double) As Double
            Return System.Math.Tan(a)
        End Function
        Friend Function Atan(ByVal d As Double) As Double
            Return System.Math.Atan(d)
        End Function
    End Module
End Namespace
