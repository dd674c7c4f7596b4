Namespace Articoli

    ''' <summary>Articles (table Articoli).</summary>
    Public Class Articoli
        Implements IDisposable

        ''' <summary>State of an article, stored as a smallint.</summary>
        Public Enum CodStato As Short
            Attivo = 0
        End Enum

        ''' <summary>How an article is sold, stored as a smallint: 1 by the piece.</summary>
        Public Enum TipoVendArt As Short
            Riga = 1
        End Enum

        Public Class Articolo
            Public ID As Integer = -1
            Public IDAliquotaIVA As Integer = -1
        End Class

        Private _DBConn As SqlConnection

        Public Sub New(DBParams As MSSqlServer.DBParameters)
            _DBConn = New MSSqlServer().OpenDBConn(DBParams)
        End Sub

        ''' <summary>The article; ID -1 when there is none.</summary>
        Public Function GetItem(ID As Integer) As Articolo
            Dim Item As New Articolo
            Dim Row = GetRow(_DBConn, "SELECT IDArt, IDAliquotaIVA FROM Articoli WHERE IDArt = @p0", ID)
            If Row IsNot Nothing Then
                Item.ID = CInt(Row("IDArt"))
                Item.IDAliquotaIVA = CInt(Row("IDAliquotaIVA"))
            End If
            Return Item
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _DBConn IsNot Nothing Then _DBConn.Dispose()
            _DBConn = Nothing
        End Sub

    End Class

End Namespace
