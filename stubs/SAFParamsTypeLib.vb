' Stand-in for the host's parameter library Mellaria.SAF.SAFParamsTypeLib: a set of named values,
' each with attributes such as "ReadOnly", "selectonly" or "DefaultValue".
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Default Property Value(Name As String, Optional Attribute As String = "") As Object
        ReadOnly Property Names As String()
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mValues As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)

        Public Property Value(Name As String, Optional Attribute As String = "") As Object Implements ISAFParams.Value
            Get
                Dim attributes As Dictionary(Of String, Object) = Nothing
                If Not mValues.TryGetValue(Name, attributes) OrElse Not attributes.ContainsKey(Attribute) Then Return Nothing
                Return attributes(Attribute)
            End Get
            Set(value As Object)
                If Not mValues.ContainsKey(Name) Then mValues.Add(Name, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
                mValues(Name)(Attribute) = value
            End Set
        End Property

        Public ReadOnly Property Names As String() Implements ISAFParams.Names
            Get
                Return mValues.Keys.ToArray()
            End Get
        End Property
    End Class

    ''' <summary>Reads and writes a value by a String() of its name and, second, an attribute.</summary>
    Public Module SAFParamsFunctions
        Public Function get_ParamsValue(Params As ISAFParams, Names As String()) As Object
            Return Params(Names(0), If(Names.Length > 1, Names(1), ""))
        End Function

        Public Sub set_ParamsValue(Params As ISAFParams, Names As String(), Value As Object)
            Params(Names(0), If(Names.Length > 1, Names(1), "")) = Value
        End Sub
    End Module

End Namespace
