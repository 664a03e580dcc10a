' Stand-in for the host program's library Mellaria.SAF.SAFParamsTypeLib: a named parameter set.
Namespace SAFParamsTypeLib

    ''' <summary>Named values, each with its own attributes (such as "mustexist"), names in the
    ''' order they were first set.</summary>
    Public Interface ISAFParams
        ''' <summary>The value of a name, or with an attribute that attribute's value; Nothing
        ''' when unset.</summary>
        Property Value(Name As String, Optional Attribute As String = "") As Object
        ReadOnly Property Names As IList(Of String)
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mNames As New List(Of String)
        Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Property Value(Name As String, Optional Attribute As String = "") As Object Implements ISAFParams.Value
            Get
                Dim result As Object = Nothing
                mValues.TryGetValue(Name & vbNullChar & Attribute, result)
                Return result
            End Get
            Set(newValue As Object)
                If Not mNames.Contains(Name, StringComparer.OrdinalIgnoreCase) Then mNames.Add(Name)
                mValues(Name & vbNullChar & Attribute) = newValue
            End Set
        End Property

        Public ReadOnly Property Names As IList(Of String) Implements ISAFParams.Names
            Get
                Return mNames.AsReadOnly()
            End Get
        End Property
    End Class

End Namespace
