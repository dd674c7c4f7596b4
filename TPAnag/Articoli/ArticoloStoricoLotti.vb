Namespace Articoli

    ''' <summary>Lots of the articles (table ArticoloStoricoLotti).</summary>
    Public Class ArticoloStoricoLotti

        ''' <summary>Kind of lot, stored as a smallint.</summary>
        Public Enum Tipo As Short
            Nessuno = 0
        End Enum

    End Class

End Namespace
