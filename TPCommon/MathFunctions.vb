''' <summary>
''' VAT, markup and margin arithmetic on Decimal values. Rounding is away from zero; a number of
''' decimals of 0 leaves the value unrounded, so that only a final sum is rounded.
''' </summary>
Public Class MathFunctions

    ''' <summary>Value plus VAT at the rate given in percent.</summary>
    Public Shared Function PiuIVA(Valore As Decimal, AliquotaIVA As Decimal, Decimali As Integer) As Decimal
        Return Arrotonda(Valore * (100 + AliquotaIVA) / 100, Decimali)
    End Function

    ''' <summary>Net value of a VAT-inclusive amount.</summary>
    Public Shared Function MenoIVA(Valore As Decimal, AliquotaIVA As Decimal, Decimali As Integer) As Decimal
        Return Arrotonda(Valore * 100 / (100 + AliquotaIVA), Decimali)
    End Function

    ''' <summary>Value increased by a percentage (a sale price from cost and markup).</summary>
    Public Shared Function PiuPercentuale(Valore As Decimal, Percentuale As Decimal) As Decimal
        Return Valore * (100 + Percentuale) / 100
    End Function

    ''' <summary>Margin in percent of the sale price.</summary>
    Public Shared Function CalcolaMargine(Prezzo As Decimal, Costo As Decimal) As Decimal
        If Prezzo = 0 Then Return 0
        Return Math.Round((Prezzo - Costo) * 100 / Prezzo, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>Markup in percent of the cost.</summary>
    Public Shared Function CalcolaRicarico(Prezzo As Decimal, Costo As Decimal) As Decimal
        If Costo = 0 Then Return 0
        Return Math.Round((Prezzo - Costo) * 100 / Costo, 2, MidpointRounding.AwayFromZero)
    End Function

    Private Shared Function Arrotonda(Valore As Decimal, Decimali As Integer) As Decimal
        If Decimali <= 0 Then Return Valore
        Return Math.Round(Valore, Decimali, MidpointRounding.AwayFromZero)
    End Function

End Class
