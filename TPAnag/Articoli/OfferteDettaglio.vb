Namespace Articoli

    ''' <summary>Lines of the sales offers.</summary>
    Public Class OfferteDettaglio

        ''' <summary>Kind of offer, stored as a smallint; -1 when a sale is under no offer.</summary>
        Public Enum Tipo As Short
            Nessuno = -1
        End Enum

    End Class

End Namespace
