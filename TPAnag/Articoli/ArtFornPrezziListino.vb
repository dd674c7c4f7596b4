Namespace Articoli

    ''' <summary>
    ''' Supplier price lists of a supplier's article per price cluster (table ArtFornPrezziListino);
    ''' each list is in force from its DataInizioValidita until the next one starts.
    ''' </summary>
    Public Class ArtFornPrezziListino
        Implements IDisposable

        ''' <summary>Kind of price list, stored in CodTipo (0 for none).</summary>
        Public Enum TipoPrezzoListino As Short
            Standard = 1
            SellIn = 2
        End Enum

        Public Class ArtFornPrezzoListino
            Public CodTipo As TipoPrezzoListino
            Public Prezzo, CostoAggVal, CostoAggPerc, ScontoVal, PrezzoNetto As Decimal
            ''' <summary>Discounts in percent as text, e.g. "10+5".</summary>
            Public ScontoPerc As String = String.Empty
        End Class

        Private _DBConn As SqlConnection

        Public Sub New(DBParams As MSSqlServer.DBParameters)
            _DBConn = New MSSqlServer().OpenDBConn(DBParams)
        End Sub

        ''' <summary>
        ''' The list of the cluster in force on Data: the latest that starts on or before it;
        ''' -1 when there is none.
        ''' </summary>
        Public Function GetValidItemID(IDArtForn As Long, IDClusterPrezzi As Integer, Data As Date) As Long
            Dim Value = GetScalar(_DBConn, "SELECT IDArtFornPrezzoListino FROM ArtFornPrezziListino WHERE IDArtForn = @p0 AND IDClusterPrezzi = @p1 " &
                                           "AND DataInizioValidita <= @p2 ORDER BY DataInizioValidita DESC, IDArtFornPrezzoListino DESC",
                                  IDArtForn, IDClusterPrezzi, Data.Date)
            Return If(Value Is Nothing, -1L, CLng(Value))
        End Function

        ''' <summary>The list; zero prices when there is none.</summary>
        Public Function GetItem(ID As Long) As ArtFornPrezzoListino
            Dim Item As New ArtFornPrezzoListino
            Dim Row = GetRow(_DBConn, "SELECT CodTipo, Prezzo, CostoAggVal, CostoAggPerc, ScontoVal, ScontoPerc, PrezzoNetto " &
                                      "FROM ArtFornPrezziListino WHERE IDArtFornPrezzoListino = @p0", ID)
            If Row IsNot Nothing Then
                Item.CodTipo = CType(CShort(Row("CodTipo")), TipoPrezzoListino)
                Item.Prezzo = CDec(Row("Prezzo"))
                Item.CostoAggVal = CDec(Row("CostoAggVal"))
                Item.CostoAggPerc = CDec(Row("CostoAggPerc"))
                Item.ScontoVal = CDec(Row("ScontoVal"))
                Item.ScontoPerc = Row("ScontoPerc").ToString
                Item.PrezzoNetto = CDec(Row("PrezzoNetto"))
            End If
            Return Item
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _DBConn IsNot Nothing Then _DBConn.Dispose()
            _DBConn = Nothing
        End Sub

    End Class

End Namespace
