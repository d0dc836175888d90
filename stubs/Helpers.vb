' Stand-in for the host program's helper libraries VB6Helper and ServFunctions.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace VB6Helper
    Public Module VB6Helper
        Private Class SAFParams
            Implements ISAFParams
            Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

            Public Property Value(ByVal Name As String) As Object Implements ISAFParams.Value
                Get
                    Value = Nothing
                    mValues.TryGetValue(Name, Value)
                End Get
                Set(ByVal NewValue As Object)
                    mValues(Name) = NewValue
                End Set
            End Property
        End Class

        Public Function CreateParams() As ISAFParams
            Return New SAFParams
        End Function

        ' VB6's Format for the formats called: "0.00" on numbers, "dd.mm.yyyy" on a date or on text in that pattern.
        Public Function Vb6Format(ByVal Value As Object, ByVal Format As String) As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
            ' Always writes a point as the decimal separator, whereas VB6's Format takes the
            ' separator from the system locale.
            If Format = "0.00" Then Return Convert.ToDouble(Value, CultureInfo.InvariantCulture).ToString(Format, CultureInfo.InvariantCulture)
            Format = Replace(Format, "mm", "MM")
            If TypeOf Value Is String Then Value = Date.ParseExact(Value, Format, CultureInfo.InvariantCulture)
            Return CDate(Value).ToString(Format, CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace

Namespace ServFunctions
    Public Module SAFServFunctions
        Public Property ParamsValue(ByVal Params As ISAFParams, ByVal Name As String) As Object
            Get
                Return Params.Value(Name)
            End Get
            Set(ByVal Value As Object)
                Params.Value(Name) = Value
            End Set
        End Property
    End Module
End Namespace
