''' <summary>Components of a bill of materials.</summary>
Public Class ComponentiDistintaBase

    ''' <summary>Kind of component, stored as a smallint.</summary>
    Public Enum Tipo As Short
        Articolo = 1
    End Enum

End Class
