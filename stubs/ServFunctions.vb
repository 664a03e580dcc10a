' Stand-in for the host program's library Mellaria.SAF.ServFunctions.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace ServFunctions

    Public Class SAFServFunctions

        ''' <summary>A parameter's value, or with an attribute that attribute's value.</summary>
        Public Shared Property ParamsValue(Params As ISAFParams, Name As String, Optional Attribute As String = "") As Object
            Get
                Return Params.Value(Name, Attribute)
            End Get
            Set(newValue As Object)
                Params.Value(Name, Attribute) = newValue
            End Set
        End Property

        ''' <summary>Rounds half away from zero. A value that is no number (DBNull) fails the
        ''' conversion; it never becomes 0.</summary>
        Public Shared Function Round(Value As Object, Digits As Integer) As Double
            Return Math.Round(CDbl(Value), Digits, MidpointRounding.AwayFromZero)
        End Function

    End Class

End Namespace
