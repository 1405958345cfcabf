' Stand-in for the host's server functions Mellaria.SAF.ServFunctions: parameter values, SQL
' literals for the stand-in host's SQLite database, and two look-ups in it.
Imports System.Globalization
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ServFunctions
    Public Module SAFServFunctions

        Public Property ParamsValue(Params As ISAFParams, Name As String, Optional Attribute As String = "") As Object
            Get
                Return Params(Name, Attribute)
            End Get
            Set(value As Object)
                Params(Name, Attribute) = value
            End Set
        End Property

        Public Property ParamsValue(Params As ISAFParams, Names As String()) As Object
            Get
                Return get_ParamsValue(Params, Names)
            End Get
            Set(value As Object)
                set_ParamsValue(Params, Names, value)
            End Set
        End Property

        ''' <summary>A quoted date literal as the stand-in host stores dates: with the time when asked.</summary>
        Public Function SQLDate(Value As Object, WithTime As Boolean, Optional WithSeconds As Boolean = False) As String
            Return "'" & CDate(Value).ToString(If(WithTime, If(WithSeconds, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm"), "yyyy-MM-dd"), CultureInfo.InvariantCulture) & "'"
        End Function

        Public Function SQLDouble(Value As Object) As String
            Return CDbl(Value).ToString("R", CultureInfo.InvariantCulture)
        End Function

        Public Function BaseCurrencyCode(SAFConnect As ISAFConnect, DocDate As Date) As String
            Dim currency As ISAFObject = SAFConnect.Parent.InitObject("SELECT Code FROM GRCurrency WHERE IsBase <> 0")
            Return If(currency.EOF, "", Convert.ToString(currency.Field("Code")))
        End Function

        Public Function GetEmployeeID(SAFConnect As ISAFConnect) As Integer
            Dim employee As ISAFObject = SAFConnect.Parent.InitObject("EREmployee")
            While Not employee.EOF
                If Convert.ToString(employee.Field("IDSAFUser")) = CStr(SAFConnect.UserID) Then Return CInt(employee.Field("ID"))
                employee.NextRec()
            End While
            Return 0
        End Function

    End Module
End Namespace
