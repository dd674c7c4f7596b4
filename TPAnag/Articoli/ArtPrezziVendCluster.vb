Namespace Articoli

    ''' <summary>
    ''' Sale prices of the articles per price cluster (table ArtPrezziVendCluster): the VAT-inclusive
    ''' price 1 and the alternative prices 2 to 5, each with its markup, and the purchase cost the
    ''' prices rest on.
    ''' </summary>
    Public Class ArtPrezziVendCluster
        Implements IDisposable

        Public Class ArtPrezzoVendCluster
            Public PrezzoVendIvato, PrezzoVendIvato2, PrezzoVendIvato3, PrezzoVendIvato4, PrezzoVendIvato5 As Decimal
        End Class

        Private _DBConn As SqlConnection

        Public Sub New(DBParams As MSSqlServer.DBParameters)
            _DBConn = New MSSqlServer().OpenDBConn(DBParams)
        End Sub

        ''' <summary>The prices of the article in the cluster; all 0 when there are none.</summary>
        Public Function GetItem(IDArt As Integer, IDClusterPrezzi As Integer) As ArtPrezzoVendCluster
            Dim Item As New ArtPrezzoVendCluster
            Dim Row = GetRow(_DBConn, "SELECT PrezzoVendIvato, PrezzoVendIvato2, PrezzoVendIvato3, PrezzoVendIvato4, PrezzoVendIvato5 " &
                                      "FROM ArtPrezziVendCluster WHERE IDArt = @p0 AND IDClusterPrezzi = @p1", IDArt, IDClusterPrezzi)
            If Row IsNot Nothing Then
                Item.PrezzoVendIvato = CDec(Row("PrezzoVendIvato"))
                Item.PrezzoVendIvato2 = CDec(Row("PrezzoVendIvato2"))
                Item.PrezzoVendIvato3 = CDec(Row("PrezzoVendIvato3"))
                Item.PrezzoVendIvato4 = CDec(Row("PrezzoVendIvato4"))
                Item.PrezzoVendIvato5 = CDec(Row("PrezzoVendIvato5"))
            End If
            Return Item
        End Function

        ''' <summary>
        ''' What a document needs to reprice its articles (IDArts, IDArt values as text) in the
        ''' cluster: table "Principale", one row per article, with the article's VAT rate, pieces per
        ''' sale unit (NumPezzi), last purchase date at any point of sale (1900-01-01 when never
        ''' bought), purchase cost, price 1 (PrezzoVend net, PrezzoVendIvato with VAT) and markup, all
        ''' 0 when the article has no price in the cluster, and zero columns for the caller's results.
        ''' With ManageAlternativePrices, table "PrezziAlternativi" holds the prices 2 to 5 that are
        ''' set (price or markup not 0), children of their article through relation
        ''' "Info-AlternativePrices".
        ''' </summary>
        Public Function GetInfoGestionePrzVendArtDoc(IDClusterPrezzi As Integer, IDArts As String(), ManageAlternativePrices As Boolean) As DataSet
            Const Results As String = "CAST(0 AS DECIMAL(19,4)) AS NewPrezzoAcq, CAST(0 AS DECIMAL(19,4)) AS PercMargine, " &
                                      "CAST(0 AS DECIMAL(19,4)) AS PrezzoVendIvatoNew"
            Dim Csv As String = String.Join(",", IDArts)
            Dim Info As New DataSet("InfoGestionePrzVendArtDoc")

            Dim Principale = GetTable(_DBConn,
                "SELECT a.IDArt, a.CodTipo, a.Descrizione AS DescrArt, CAST('' AS CHAR(50)) AS CodArtForn, a.NumPezzi, " &
                "IFNULL(u.DataUltimoAcqAssoluta, DATE '1900-01-01') AS DataUltimoAcqAssoluta, IFNULL(p.PrezzoAcq, 0) AS PrezzoAcq, " &
                "IFNULL(i.Aliquota, 0) AS AliquotaIVA, IFNULL(p.PercRicarico, 0) AS PercRicarico, " &
                "IFNULL(p.PrezzoVendIvato, 0) AS PrezzoVendIvato, " &
                "ROUND(IFNULL(p.PrezzoVendIvato, 0) * 100 / (100 + IFNULL(i.Aliquota, 0)), 4) AS PrezzoVend, " &
                "CAST(0 AS DECIMAL(19,4)) AS Ventilazioni, CAST(0 AS DECIMAL(19,4)) AS PercDeltaPrezzoAcq, " &
                "CAST('' AS CHAR(500)) AS InfoPrezzoAcq, " & Results & " " &
                "FROM Articoli a " &
                "LEFT JOIN ArtPrezziVendCluster p ON p.IDArt = a.IDArt AND p.IDClusterPrezzi = @p0 " &
                "LEFT JOIN AliquoteIVA i ON i.IDAliquotaIVA = a.IDAliquotaIVA " &
                "LEFT JOIN viewArticoli_UltimoAcq u ON u.IDArt = a.IDArt " &
                "WHERE ufnInCsv(@p1, a.IDArt) ORDER BY a.IDArt", IDClusterPrezzi, Csv)
            Principale.TableName = "Principale"
            Info.Tables.Add(Principale)

            If ManageAlternativePrices Then
                Dim Alternativi = GetTable(_DBConn,
                    "SELECT IDArt, CodPrezzo, AliquotaIVA, PercRicarico, PrezzoVendIvato, PrezzoVend, " & Results & " " &
                    "FROM viewArtPrezziVendAlternativi WHERE IDClusterPrezzi = @p0 AND ufnInCsv(@p1, IDArt) " &
                    "AND (PrezzoVendIvato <> 0 OR PercRicarico <> 0) ORDER BY IDArt, CodPrezzo", IDClusterPrezzi, Csv)
                Alternativi.TableName = "PrezziAlternativi"
                Info.Tables.Add(Alternativi)
                Info.Relations.Add("Info-AlternativePrices", Principale.Columns("IDArt"), Alternativi.Columns("IDArt"))
            End If

            Return Info
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _DBConn IsNot Nothing Then _DBConn.Dispose()
            _DBConn = Nothing
        End Sub

    End Class

End Namespace
