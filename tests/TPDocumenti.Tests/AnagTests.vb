''' <summary>Master-data reads of TPAnag and TPPosConfigurazioni, made as the library's callers make them.</summary>
<Collection("db")>
Public Class AnagTests

    Private ReadOnly F As DbFixture

    Public Sub New(F As DbFixture)
        Me.F = F
    End Sub

    <Fact>
    Public Sub AliquoteIVA_RateFoundByValueAndCode()
        ' Delete-then-insert makes the test repeatable on a shared database. The IDs in the 1000s
        ' keep these rows apart from the rows of other tests.
        F.Exec("DELETE FROM AliquoteIVA WHERE IDAliquotaIVA IN (1001, 1002)")
        ' The fixture binds @p0 to @p7 in order from the trailing values, so the two rows are
        ' 1001/T22/22.5 and 1002/T10/10.
        F.Exec("INSERT INTO AliquoteIVA (IDAliquotaIVA, Codice, Descrizione, Aliquota) VALUES (@p0, @p1, @p2, @p3), (@p4, @p5, @p6, @p7)",
               1001, "T22", "Ordinaria", 22.5D, 1002, "T10", "Ridotta", 10D)
        Using Cls As New TPAnag.AliquoteIVA(F.DBParams)
            ' CalcolaRiepilogoIVA's lookup: a decimal rate and a text code.
            Dim dt = Cls.ItemList({"IDAliquotaIVA", "Codice", "Aliquota"}, Nothing, Nothing)
            ' The DataTable filter must match the decimal rate 22.5 and the text code together, so
            ' only row 1001 qualifies. Index (0) would throw if Select found nothing.
            Assert.Equal(1001, CInt(dt.Select("Aliquota = 22.5 AND Codice = 'T22'")(0)("IDAliquotaIVA")))
            ' Rate 10 belongs to T10, not T22, so combining both conditions must return no row.
            ' This shows that neither column alone decides the match.
            Assert.Empty(dt.Select("Aliquota = 10 AND Codice = 'T22'"))
            ' DocAcq2DocVend: the rate of an article.
            Dim Item = Cls.GetItem(1002)
            Assert.Equal("T10", Item.Codice)
            Assert.Equal(10D, Item.Aliquota)
            ' ID 1999 was never inserted. GetItem must then return an empty item, with Codice ""
            ' and Aliquota 0, rather than Nothing or an exception.
            Item = Cls.GetItem(1999)
            Assert.Equal("", Item.Codice)
            Assert.Equal(0D, Item.Aliquota)
        End Using
    End Sub

    <Fact>
    Public Sub UnitaMisura_PackagingFlagAndIDBySigla()
        F.Exec("DELETE FROM UnitaMisura WHERE IDUnitaMisura IN (1001, 1002)")
        ' The descriptions and the flags 0 and 1 are written inline, so only four values are
        ' bound: 1001/TPZ is not packaging and 1002/TCT is.
        F.Exec("INSERT INTO UnitaMisura (IDUnitaMisura, Sigla, Descrizione, FLImballo) VALUES (@p0, @p1, '', 0), (@p2, @p3, '', 1)",
               1001, "TPZ", 1002, "TCT")
        Using Cls As New TPAnag.UnitaMisura(F.DBParams)
            ' DocAcq_GetInfoGestPrzVenditaArt finds the row's unit by key.
            Dim dt = Cls.ItemList({"IDUnitaMisura", "Sigla", "FLImballo"}, Nothing, Nothing)
            ' Rows.Find works only on a table with a primary key, so this also requires ItemList
            ' to key its result on IDUnitaMisura.
            Assert.True(CBool(dt.Rows.Find(1002)("FLImballo")))
            Assert.False(CBool(dt.Rows.Find(1001)("FLImballo")))
            Assert.True(Cls.GetItem(1002).Imballo)
            Assert.Equal(1001, Cls.GetItem(1001).ID)
            ' An unknown ID gives an item with ID -1, and an unknown Sigla below gives -1 the same
            ' way.
            Assert.Equal(-1, Cls.GetItem(1999).ID)
            Assert.Equal(1001, Cls.GetItemIDBySigla("TPZ"))
            Assert.Equal(-1, Cls.GetItemIDBySigla("TXX"))
        End Using
    End Sub

    <Fact>
    Public Sub ClientiFatt_GetItem()
        F.Exec("DELETE FROM ClientiFatt WHERE IDClienteFatt = 1001")
        ' The eleven columns take @p0 to @p10 in the same order as the values on the next line.
        F.Exec("INSERT INTO ClientiFatt (IDClienteFatt, RagioneSociale, PartitaIVA, Citta, IDNazione, FatturaPA_CodTipo, FatturaPA_Codice, " &
               "FatturaPA_CodEsigibilitaIVA, IDSchemaPagClienteFatt, IDClusterPrezzi, CodPrezzo) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
               1001, "Rossi Srl", "01234567890", "Lodi", 1005, 2, "ABC1234", 1, 1006, 1007, 3)
        Using Cls As New TPAnag.ClientiFatt(F.DBParams)
            Dim C = Cls.GetItem(1001)
            ' Cognome was never set, so an unset text column must read back as "" rather than
            ' Nothing.
            Assert.Equal({"Rossi Srl", "01234567890", "Lodi", "ABC1234", ""}, {C.RagioneSociale, C.PartitaIVA, C.Citta, C.FatturaPA_Codice, C.Cognome})
            Assert.Equal({1005, 1006, 1007}, {C.IDNazione, C.IDSchemaPagClienteFatt, C.IDClusterPrezzi})
            ' ToString("D") prints the enum's underlying number. This checks that the stored 2 and
            ' 1 arrive unchanged, whatever the member names are.
            Assert.Equal("2", C.FatturaPA_CodTipo.ToString("D"))
            Assert.Equal("1", C.FatturaPA_EsigibilitaIVA.ToString("D"))
            Assert.Equal(3S, C.CodPrezzo)
            C = Cls.GetItem(1999)
            Assert.Equal("", C.RagioneSociale)
            ' For a missing client, text fields come back as "" and ID fields as -1.
            Assert.Equal(-1, C.IDClusterPrezzi)
        End Using
    End Sub

    <Fact>
    Public Sub Configurazioni_ValueByKindAndIndex()
        ' The same enum member is cast to Short for the CodTipo column and passed to
        ' GetConfValString, so the row and the lookup refer to the same kind.
        Dim Suffisso = TPPosConfigurazioni.Configurazioni.TipoConf.SuffissoNumerazioneDoc
        ' Index 1002 is cleared as well, so no leftover row can break the empty-string check
        ' below.
        F.Exec("DELETE FROM Configurazioni WHERE Indice IN (1001, 1002)")
        F.Exec("INSERT INTO Configurazioni (CodTipo, Indice, Valore) VALUES (@p0, @p1, @p2)", CShort(Suffisso), 1001, "/B")
        Using Cls As New TPPosConfigurazioni.Configurazioni(F.DBParams)
            Assert.Equal("/B", Cls.GetConfValString(Suffisso, 1001))
            ' No row exists for index 1002, and the expected result is "" instead of an error.
            Assert.Equal("", Cls.GetConfValString(Suffisso, 1002))
        End Using
    End Sub

    <Fact>
    Public Sub FornitorePuntiVendita_FilterAndSortFragments_RefusedFilterIsSqlException()
        F.Exec("DELETE FROM FornitorePuntiVendita WHERE IDPV IN (1011, 1012)")
        ' Shop 1011 has suppliers at priorities 2, 1 and 0, and shop 1012 has one. The filter must
        ' drop the priority-0 supplier and the other shop, leaving 1011 and 1012.
        F.Exec("INSERT INTO FornitorePuntiVendita (IDFornitore, IDPV, CodPrioritaForn) VALUES (1011, 1011, 2), (1012, 1011, 1), (1013, 1011, 0), (1014, 1012, 1)")
        Using Cls As New TPAnag.FornitorePuntiVendita(F.DBParams)
            ' OrdineMF_GetDataSet: the shop's suppliers with a priority, by priority.
            Dim dt = Cls.ItemList(Nothing, "IDPV = 1011 AND CodPrioritaForn <> 0", "CodPrioritaForn")
            ' The returned table must not belong to any DataSet, so a caller can add it to its
            ' own.
            Assert.Null(dt.DataSet)
            ' IDFornitore must arrive typed as Integer, not as a wider numeric type.
            Assert.Equal(GetType(Integer), dt.Columns("IDFornitore").DataType)
            ' Ascending CodPrioritaForn puts 1012 (priority 1) ahead of 1011 (priority 2).
            Assert.Equal({1012, 1011}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("IDFornitore"))))
            ' A fragment MariaDB refuses reaches the caller as a SqlException carrying its message.
            Dim Ex = Assert.Throws(Of SqlClient.SqlException)(Function() Cls.ItemList(Nothing, "NoSuchColumn = 1", Nothing))
            Assert.Contains("NoSuchColumn", Ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ArtFornPrezziListino_ListInForceIsTheLatestStartedInTheCluster()
        F.Exec("DELETE FROM ArtFornPrezziListino WHERE IDArtForn = 1031")
        ' In cluster 1031 the lists start on 2024-01-01, 2024-06-01 and 2025-01-01, and cluster
        ' 1032 has one list from 2024-07-01. The net price 7.695 is 9 × 0.90 × 0.95.
        F.Exec("INSERT INTO ArtFornPrezziListino (IDArtFornPrezzoListino, IDArtForn, IDClusterPrezzi, DataInizioValidita, CodTipo, Prezzo, ScontoPerc, PrezzoNetto) VALUES " &
               "(1031, 1031, 1031, '2024-01-01', 1, 10, '', 10), (1032, 1031, 1031, '2024-06-01', 2, 9, '10+5', 7.695), " &
               "(1033, 1031, 1031, '2025-01-01', 1, 11, '', 11), (1034, 1031, 1032, '2024-07-01', 1, 8, '', 8)")
        Using Cls As New TPAnag.Articoli.ArtFornPrezziListino(F.DBParams)
            ' The other cluster's later list and the list not yet started are passed over.
            Assert.Equal(1032L, Cls.GetValidItemID(1031, 1031, #8/15/2024#))
            ' A list is in force from its first day, whatever the time of day.
            Assert.Equal(1033L, Cls.GetValidItemID(1031, 1031, #1/1/2025 10:30:00 AM#))
            ' Before the first start date no list is in force, so the result is -1.
            Assert.Equal(-1L, Cls.GetValidItemID(1031, 1031, #12/31/2023#))
            ' Cluster 1039 has no lists, so the result is -1 even on a date when cluster 1031 has
            ' a list in force.
            Assert.Equal(-1L, Cls.GetValidItemID(1031, 1039, #8/15/2024#))
            Dim L = Cls.GetItem(1032)
            ' The stored CodTipo 2 must read back as SellIn.
            Assert.Equal(TPAnag.Articoli.ArtFornPrezziListino.TipoPrezzoListino.SellIn, L.CodTipo)
            Assert.Equal({9D, 7.695D}, {L.Prezzo, L.PrezzoNetto})
            ' The chained discount stays text, as "10+5", not a number.
            Assert.Equal("10+5", L.ScontoPerc)
            ' OrdineMF_AssignRow2Forn maps no list type when no list is in force.
            Assert.Equal("0", Cls.GetItem(-1).CodTipo.ToString("D"))
        End Using
    End Sub

    <Fact>
    Public Sub ArticoliFornPV_RefillableOnlyWhereTheShopSaysSo()
        F.Exec("DELETE FROM ArticoliFornPV WHERE IDArtForn IN (1041, 1042)")
        ' Article 1041 at shop 1041 is orderable and reorderable with depot 1045. Article 1042 at
        ' the same shop is neither.
        F.Exec("INSERT INTO ArticoliFornPV (IDArtForn, IDPV, IDDepositoForn, FLOrdinabile, FLRiordinabile) VALUES (1041, 1041, 1045, 1, 1), (1042, 1041, 1046, 0, 0)")
        Using Cls As New TPAnag.Articoli.ArticoliFornPV(F.DBParams)
            Assert.True(Cls.ItemRefillable(1041, 1041))
            Assert.False(Cls.ItemRefillable(1042, 1041))
            ' A shop with no settings for the supplier's article does not reorder it.
            Assert.False(Cls.ItemRefillable(1041, 1042))
            ' GetItem takes the article first and the shop second, in the same order as
            ' ItemRefillable.
            Dim PV = Cls.GetItem(1041, 1041)
            Assert.Equal(1045, PV.IDDepositoForn)
            Assert.True(PV.Ordinabile)
            ' Shop 1042 has no row for article 1041, so defaults come back: depot -1 and not
            ' orderable.
            PV = Cls.GetItem(1041, 1042)
            Assert.Equal(-1, PV.IDDepositoForn)
            Assert.False(PV.Ordinabile)
        End Using
    End Sub

    <Fact>
    Public Sub ArticoliForn_CodeLinkedToArticleOrMinusOne()
        F.Exec("DELETE FROM Fornitore_Articoli WHERE IDArtForn = 1051")
        F.Exec("INSERT INTO Fornitore_Articoli (IDArtForn, IDFornitore, IDArt, CodArtForn, PezziCartone, FLAttivo) VALUES (1051, 1051, 1052, 'F-1', 12, 1)")
        Using Cls As New TPAnag.Articoli.ArticoliForn(F.DBParams)
            ' Both the supplier article ID and the supplier code must match. A different code or a
            ' different ID gives -1.
            Assert.Equal(1052, Cls.GetItemIDArt(1051, "F-1"))
            Assert.Equal(-1, Cls.GetItemIDArt(1051, "F-2"))
            Assert.Equal(-1, Cls.GetItemIDArt(1053, "F-1"))
            Dim A = Cls.GetItem(1051)
            ' ID compares as a Long (1051L), while the other members compare as Integer and
            ' String.
            Assert.Equal((1051L, 1051, "F-1", 12), (A.ID, A.IDFornitore, A.CodArtForn, A.PezziCartone))
            Assert.Equal(-1L, Cls.GetItem(1059).ID)
        End Using
    End Sub

    <Fact>
    Public Sub ArtPrezziVendCluster_InfoGestionePrzVendArtDoc()
        F.Exec("DELETE FROM DocAcqTestata WHERE IDPV = 1021")
        F.Exec("DELETE FROM Articoli WHERE IDArt IN (1021, 1022)")
        F.Exec("DELETE FROM ArtPrezziVendCluster WHERE IDArt IN (1021, 1022)")
        F.Exec("DELETE FROM AliquoteIVA WHERE IDAliquotaIVA = 1021")
        F.Exec("INSERT INTO AliquoteIVA (IDAliquotaIVA, Codice, Aliquota) VALUES (1021, 'T22', 22)")
        ' Article 1021 is sold singly and 1022 in packs of six. Both use rate 1021, which is 22%.
        F.Exec("INSERT INTO Articoli (IDArt, CodArt, Descrizione, IDAliquotaIVA, NumPezzi) VALUES (1021, 'A21', 'Art 21', 1021, 1), (1022, 'A22', 'Art 22', 1021, 6)")
        ' Only article 1021 has prices. In cluster 1021 it sells at 12.20 gross with a 25% markup
        ' on cost 8, and its third price is 14.64 at 50%. The cluster 1022 row must be ignored
        ' when cluster 1021 is asked for.
        F.Exec("INSERT INTO ArtPrezziVendCluster (IDArt, IDClusterPrezzi, PrezzoVendIvato, PercRicarico, PrezzoAcq, PrezzoVendIvato3, PercRicarico3) VALUES " &
               "(1021, 1021, 12.2, 25, 8, 14.64, 50), (1021, 1022, 99, 1, 1, 0, 0)")
        ' The last purchase is the DDT's; the later order brings no goods.
        For Each D In {(2, #3/1/2024#), (1, #5/1/2024#)}
            ' The two passes add a type-2 header dated 2024-03-01 and a type-1 header dated
            ' 2024-05-01. Reusing @p1 sets Data and DataMov to the same date.
            F.Exec("INSERT INTO DocAcqTestata (IDPV, CodTipo, Data, DataMov) VALUES (1021, @p0, @p1, @p1)", D.Item1, D.Item2)
            ' MAX(IDDocAcqTestata) picks the header just inserted for shop 1021, giving each
            ' header one line for article 1021.
            F.Exec("INSERT INTO DocAcqRighe (IDDocAcqTestata, NumRiga, CodTipo, IDArt) SELECT MAX(IDDocAcqTestata), 1, 1, 1021 FROM DocAcqTestata WHERE IDPV = 1021")
        Next
        Using Cls As New TPAnag.Articoli.ArtPrezziVendCluster(F.DBParams)
            ' The articles are passed as strings. True asks for the alternative-price child rows.
            Dim Info = Cls.GetInfoGestionePrzVendArtDoc(1021, {"1021", "1022"}, True)
            Dim P = Info.Tables("Principale")
            Dim R = P.Select("IDArt = 1021")(0)
            ' The later May document has the other type and does not count, so the last purchase
            ' is March 1.
            Assert.Equal(#3/1/2024#, CDate(R("DataUltimoAcqAssoluta")))
            ' PrezzoVend is the net price: 12.2 / 1.22 = 10. The 22 comes from the article's VAT
            ' rate.
            Assert.Equal({8D, 12.2D, 10D, 25D, 22D}, {CDec(R("PrezzoAcq")), CDec(R("PrezzoVendIvato")), CDec(R("PrezzoVend")), CDec(R("PercRicarico")), CDec(R("AliquotaIVA"))})
            Assert.Equal(("1", 1), (R("CodTipo").ToString, CInt(R("NumPezzi"))))
            Dim Alt = R.GetChildRows("Info-AlternativePrices").Single()
            ' The alternative price uses PrezzoVendIvato3 with CodPrezzo 3: 14.64 / 1.22 = 12 net,
            ' at a 50% markup.
            Assert.Equal({3D, 14.64D, 12D, 50D}, {CDec(Alt("CodPrezzo")), CDec(Alt("PrezzoVendIvato")), CDec(Alt("PrezzoVend")), CDec(Alt("PercRicarico"))})
            ' Never bought and no price in the cluster: kept with zeros.
            R = P.Select("IDArt = 1022")(0)
            ' The date 1900-01-01 stands for "never purchased".
            Assert.Equal(#1/1/1900#, CDate(R("DataUltimoAcqAssoluta")))
            Assert.Equal((6, 0D), (CInt(R("NumPezzi")), CDec(R("PrezzoVend"))))
            Assert.Empty(R.GetChildRows("Info-AlternativePrices"))
            ' The columns the caller fills take decimals.
            For Each C In {"Ventilazioni", "NewPrezzoAcq", "PercDeltaPrezzoAcq", "PercMargine", "PrezzoVendIvatoNew"}
                ' These columns start unfilled and must accept decimal values that the caller
                ' computes later.
                Assert.Equal(GetType(Decimal), P.Columns(C).DataType)
            Next
            ' With False, no relation is added to the returned DataSet.
            Assert.Empty(Cls.GetInfoGestionePrzVendArtDoc(1021, {"1021"}, False).Relations)
        End Using
    End Sub

End Class
