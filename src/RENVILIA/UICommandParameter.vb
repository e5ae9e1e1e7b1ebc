' Describes one command parameter by name, description, type and flags, and tracks its value,
' keeping a default and an explicitly set value apart by flags. SetDefaultValue replaces the
' current value only when none has been set, and Reset returns to the default or to no value.
' GetParameterValueText renders the current value as text: TRUE or FALSE, bare numbers, c(...)
' vectors or double-quoted strings.
Option Explicit On 
Option Strict On

Namespace RENVILIA
Class UICommandParameter

    Private sName As String = ""
    Private sDesc As String = ""
    Private bOptional As Boolean = False
    Private bInput As Boolean = False
    Private eType As GME_PARAMETER_TYPE

    Private bHasDefault As Boolean = False
    Private bHasValue As Boolean = False
    Private oCurrentValue As Object = Nothing
    Private oDefaultValue As Object = Nothing

    Private bGetFields1 As Boolean
    Private bGetFields2 As Boolean
    Private bFieldMultichoice As Boolean

    Public Sub New()

    End Sub

    Friend Property Name() As String
        Get
            Return sName
        End Get
        Set(ByVal value As String)
            sName = value
        End Set
    End Property

    Friend Property Description() As String
        Get
            Return sDesc
        End Get
        Set(ByVal value As String)
            sDesc = value
        End Set
    End Property

    Friend Property OptionalParameter() As Boolean
        Get
            Return bOptional
        End Get
        Set(ByVal value As Boolean)
            bOptional = value
        End Set
    End Property

    Friend Property InputParameter() As Boolean
        Get
            Return bInput
        End Get
        Set(ByVal value As Boolean)
            bInput = value
        End Set
    End Property

    Friend Property ParameterType() As GME_PARAMETER_TYPE
        Get
            Return eType
        End Get
        Set(ByVal value As GME_PARAMETER_TYPE)
            eType = value
        End Set
    End Property

    ''' <summary>
    ''' Setting a default after SetCurrentValue keeps the set value. bHasValue is not touched here,
    ''' so a parameter with only a default reports HasValue as False.
    ''' </summary>
    Friend Sub SetDefaultValue(ByVal value As Object)
        oDefaultValue = value
        bHasDefault = True
        If bHasValue = False Then oCurrentValue = value
    End Sub

    Friend Sub SetCurrentValue(ByVal value As Object)
        oCurrentValue = value
        bHasValue = True
    End Sub

    ''' <summary>
    ''' With a default, bHasValue is left as it was, so a parameter that had a value set still
    ''' reports HasValue as True after Reset even though it now holds the default.
    ''' </summary>
    Friend Sub Reset()

        If bHasDefault = True Then
            oCurrentValue = oDefaultValue
        Else
            oCurrentValue = Nothing
            bHasValue = False
        End If

    End Sub

    Friend ReadOnly Property HasValue() As Boolean
        Get
            Return bHasValue
        End Get
    End Property

    Friend Property OptionGetFields1() As Boolean
        Get
            Return bGetFields1
        End Get
        Set(ByVal value As Boolean)
            bGetFields1 = value
        End Set
    End Property

    Friend Property OptionGetFields2() As Boolean
        Get
            Return bGetFields2
        End Get
        Set(ByVal value As Boolean)
            bGetFields2 = value
        End Set
    End Property

    Friend Property OptionFieldMultichoice() As Boolean
        Get
            Return bFieldMultichoice
        End Get
        Set(ByVal value As Boolean)
            bFieldMultichoice = value
        End Set
    End Property

    Friend Function GetParameterValueText() As String

        If bHasDefault = True OrElse bHasValue = True Then
            ' Every case except Boolean works from this text form.
            Dim s As String = CStr(oCurrentValue)

            Select Case eType

                Case GME_PARAMETER_TYPE.TYPE_BOOLEAN
                    If CBool(oCurrentValue) = True Then Return "TRUE" Else Return "FALSE"

                ' A value already written as c(...), in either case, or already in double quotes
                ' passes through unchanged. Anything else is wrapped in quotes, so 1 2 3 4 becomes
                ' "1 2 3 4".
                Case GME_PARAMETER_TYPE.TYPE_EXTENT
                    If s.ToUpper.StartsWith("C(") Then Return s
                    If s.StartsWith(Chr(34)) AndAlso s.EndsWith(Chr(34)) Then Return s
                    Return Chr(34) & s & Chr(34)

                Case GME_PARAMETER_TYPE.TYPE_INTEGER, GME_PARAMETER_TYPE.TYPE_REAL
                    Return s

                ' A comma-separated list is wrapped, so 1,2,3 becomes c(1,2,3). A single number
                ' such as 5 is returned bare.
                Case GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR
                    If s.ToUpper.StartsWith("C(") Then Return s
                    If s.Contains(",") Then Return "c(" + s + ")" Else Return s

                ' Other types are quoted unless they are already quoted or start with a lowercase
                ' c(. Unlike the cases above, that check is case-sensitive.
                Case Else
                    If s.StartsWith(Chr(34)) AndAlso s.EndsWith(Chr(34)) Then Return s
                    If s.StartsWith("c(") Then Return s
                    Return Chr(34) & s & Chr(34)

            End Select

        Else
            ' With neither a default nor a set value there is nothing to render.
            Return ""
        End If

    End Function

End Class
End Namespace
