Imports TPCommonDB

''' <summary>
''' LogicaGestDoc's jobs that read the database. Shop 8001 (price cluster 8001), suppliers 8001-8003,
''' rates L22 and L10, units PZ and CT8 (a carton), articles 8001-8003 (prices) and 8011-8013 (orders),
''' customer 8001 paying price 2.
''' </summary>
<Collection("db")>
Public Class LogicaGestDocTests

    ''' <summary>
    ''' A new instance is built for each test, so the constructor below resets the 8000-8999 rows
    ''' before every test.
    ''' </summary>
    Private ReadOnly F As DbFixture
    ''' <summary>
    ''' D is the date of every document made here; list validity dates are set relative to it.
    ''' </summary>
    Private Shared ReadOnly D As Date = #3/10/2024#
    Private Const PZ As Integer = 8001, CT As Integer = 8002

    Public Sub New(F As DbFixture)
        Me.F = F
        ' Sales rows are found through their header's IDPV, and they are deleted before their
        ' headers, which are cleared in the loop below.
        F.Exec("DELETE r FROM DocVendRighe r JOIN DocVendTestata t ON t.IDDocVendTestata = r.IDDocVendTestata WHERE t.IDPV = 8001")
        For Each T In {"DocVendTestata WHERE IDPV", "DocAcqTestata WHERE IDPV", "PuntiVendita WHERE IDPV", "Fornitori WHERE IDFornitore",
                       "AliquoteIVA WHERE IDAliquotaIVA", "UnitaMisura WHERE IDUnitaMisura", "Articoli WHERE IDArt", "ArtPrezziVendCluster WHERE IDArt",
                       "ClientiFatt WHERE IDClienteFatt", "Fornitore_Articoli WHERE IDArtForn", "ArticoliFornPV WHERE IDArtForn",
                       "ArtFornPrezziListino WHERE IDArtFornPrezzoListino", "FornitorePuntiVendita WHERE IDPV"}
            ' Each entry ends with its key column, so " BETWEEN 8000 AND 8999" completes the WHERE
            ' clause for that table.
            F.Exec("DELETE FROM " & T & " BETWEEN 8000 AND 8999")
        Next
        F.Exec("INSERT INTO PuntiVendita (IDPV, Codice, IDClusterPrezzi) VALUES (8001, 'PV8001', 8001)")
        F.Exec("INSERT INTO Fornitori (IDFornitore, Codice) VALUES (8001, 'F1'), (8002, 'F2'), (8003, 'F3')")
        F.Exec("INSERT INTO AliquoteIVA (IDAliquotaIVA, Codice, Aliquota) VALUES (8022, 'L22', 22), (8010, 'L10', 10)")
        F.Exec("INSERT INTO UnitaMisura (IDUnitaMisura, Sigla, FLImballo) VALUES (8001, 'PZ', 0), (8002, 'CT8', 1)")
        F.Exec("INSERT INTO Articoli (IDArt, CodArt, IDAliquotaIVA, NumPezzi) VALUES (8001, 'A1', 8022, 1), (8002, 'A2', 8022, 3), (8003, 'A3', 8010, 1), " &
               "(8011, 'A11', 8022, 1), (8012, 'A12', 8022, 1), (8013, 'A13', 8022, 1)")
        ' 8001: sold at 12.20 (VAT-inclusive) with 25% markup on cost 8, price 2 at 11, price 3 at
        ' 14.64 with 50%; 8003: 4.62 at 10% on cost 4.20 with no price 2 or 3; 8002 has no row, so
        ' it has no sale price.
        F.Exec("INSERT INTO ArtPrezziVendCluster (IDArt, IDClusterPrezzi, PrezzoVendIvato, PercRicarico, PrezzoAcq, PrezzoVendIvato2, PrezzoVendIvato3, PercRicarico3) VALUES " &
               "(8001, 8001, 12.2, 25, 8, 11, 14.64, 50), (8003, 8001, 4.62, 10, 4.2, 0, 0, 0)")
        F.Exec("INSERT INTO ClientiFatt (IDClienteFatt, RagioneSociale, IDClusterPrezzi, CodPrezzo) VALUES (8001, 'Cliente 8001', 8001, 2)")
        ' Article 8011 at suppliers 8001 (A11), 8002 (B11), 8003 (the shop does not reorder it) and 8001 again (inactive);
        ' 8012 at 8001 (only a future list) and 8002.
        F.Exec("INSERT INTO Fornitore_Articoli (IDArtForn, IDFornitore, IDArt, CodArtForn, PezziCartone, FLAttivo) VALUES " &
               "(8011, 8001, 8011, 'A11', 12, 1), (8012, 8002, 8011, 'B11', 6, 1), (8013, 8003, 8011, 'C11', 1, 1), (8014, 8001, 8011, 'X11', 1, 0), " &
               "(8015, 8001, 8012, 'A12', 1, 1), (8016, 8002, 8012, 'B12', 1, 1)")
        ' 8011 is orderable from depot 8091; 8012 comes from depot 8092 and is not orderable; 8013
        ' is not reorderable at the shop.
        F.Exec("INSERT INTO ArticoliFornPV (IDArtForn, IDPV, IDDepositoForn, FLOrdinabile, FLRiordinabile) VALUES " &
               "(8011, 8001, 8091, 1, 1), (8012, 8001, 8092, 0, 1), (8013, 8001, -1, 1, 0), (8014, 8001, -1, 1, 1), (8015, 8001, -1, 1, 1), (8016, 8001, -1, 1, 1)")
        ' @p0 to @p3 are D-100, D-10, D+1 and D-20. For 8011 (A11), list 8012 at D-10 (11 + 0.50,
        ' less 10%, net 10) replaces 8011 (net 12), and 8013 is not yet in force; 8014 is a type 2
        ' list of B11 at 13 less 2.60; 8017 (A12) is in the future; 8019 belongs to cluster 8002.
        F.Exec("INSERT INTO ArtFornPrezziListino (IDArtFornPrezzoListino, IDArtForn, IDClusterPrezzi, DataInizioValidita, CodTipo, Prezzo, CostoAggVal, ScontoVal, ScontoPerc, PrezzoNetto) VALUES " &
               "(8011, 8011, 8001, @p0, 1, 12, 0, 0, '', 12), (8012, 8011, 8001, @p1, 1, 11, 0.5, 0, '10', 10), (8013, 8011, 8001, @p2, 1, 1, 0, 0, '', 1), " &
               "(8014, 8012, 8001, @p3, 2, 13, 0, 2.6, '', 10.4), (8015, 8013, 8001, @p3, 1, 5, 0, 0, '', 5), (8016, 8014, 8001, @p3, 1, 1, 0, 0, '', 1), " &
               "(8017, 8015, 8001, @p2, 1, 1, 0, 0, '', 1), (8018, 8016, 8001, @p3, 1, 20, 0, 0, '', 20), (8019, 8012, 8002, @p3, 1, 9, 0, 0, '', 9)",
               D.AddDays(-100), D.AddDays(-10), D.AddDays(1), D.AddDays(-20))
        ' Priority 0 keeps supplier 8003 out of OrdineMF_GetDataSet, as the last test expects.
        F.Exec("INSERT INTO FornitorePuntiVendita (IDFornitore, IDPV, CodPrioritaForn) VALUES (8001, 8001, 1), (8002, 8001, 2), (8003, 8001, 0)")
    End Sub

    ''' <summary>
    ''' Costo and CostoNettoSconti are equal, and the rate is always 22; Descrizione "Art " &amp;
    ''' IDArt and CodArtForn "F" &amp; IDArt are asserted in the price tests.
    ''' </summary>
    Private Shared Function Riga(NumRiga As Integer, Tipo As DocAcqRighe.Tipo, IDArt As Integer, IDUM As Integer, Qta As Decimal, Costo As Decimal,
                                 Optional Pezzi As Integer = 1, Optional Omaggio As DocAcqRighe.TipoOmaggio = 0, Optional IDForn As Integer = -1) As DocAcqRighe.DocAcqRiga
        Dim R As New DocAcqRighe.DocAcqRiga
        R.SetDefault()
        R.NumRiga = NumRiga : R.CodTipo = Tipo : R.IDArt = IDArt : R.IDUnitaMisura = IDUM : R.IDUnitaMisuraAcq = IDUM
        R.Quantita = Qta : R.Costo = Costo : R.CostoNettoSconti = Costo : R.PezziCartone = Pezzi : R.TipoOmaggio = Omaggio
        R.IDFornitore = IDForn : R.AliquotaIVA = 22 : R.Descrizione = "Art " & IDArt : R.CodArtForn = "F" & IDArt
        Return R
    End Function

    ''' <summary>A purchase document of shop 8001 from supplier 8001 dated D, made as a caller makes it.</summary>
    Private Function NewDocAcq(Tipo As DocAcqTestate.Tipo, ParamArray Righe() As DocAcqRighe.DocAcqRiga) As Long
        Using T As New DocAcqTestate(F.DBParams), R As New DocAcqRighe(F.DBParams)
            Dim Doc As New DocAcqTestate.DocAcqTestata
            Doc.SetDefault()
            Doc.IDPV = 8001 : Doc.IDFornitore = 8001 : Doc.CodTipo = Tipo : Doc.Data = D : Doc.DataMov = D
            T.AddItem(Doc)
            For i = 0 To Righe.Length - 1
                ' The rows are reached by index, so the header ID that AddItem just set on Doc is
                ' written into the array's own elements before they are added.
                Righe(i).IDDocAcqTestata = Doc.ID
                R.AddItem(Righe(i))
            Next
            Return Doc.ID
        End Using
    End Function

    Private Function RigheAcq(ID As Long) As DataTable
        Using R As New DocAcqRighe(F.DBParams)
            ' Returns the stored rows of one document, ordered by NumRiga, as the price and order
            ' jobs take them.
            Return R.ItemList(Nothing, "IDDocAcqTestata = " & ID, "NumRiga", True)
        End Using
    End Function

    Private Shared Function Dec(R As DataRow, ParamArray Cols() As String) As Decimal()
        ' Values are rounded to two places so computed prices with long fractions compare with
        ' two-decimal literals.
        Return Cols.Select(Function(c) Math.Round(CDec(R(c)), 2)).ToArray()
    End Function

    ''' <summary>The child row of price 3 (price 2 is the customer's in DocAcq2DocVend).</summary>
    Private Shared Function Prezzo3(A As DataRow) As DataRow
        ' Single fails unless exactly one alternative-price child row has CodPrezzo 3.
        Return A.GetChildRows("Info-AlternativePrices").Single(Function(r) CInt(r("CodPrezzo")) = 3)
    End Function

    Private Shared Function Col(dt As DataTable, Name As String) As String
        ' Joins a column in table order, so these asserts check the order of rows as well as their
        ' values.
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r(Name).ToString()))
    End Function

    <Fact>
    Public Sub CalcolaRiepilogoIVA_OneRowPerRateOfAliquoteIVA_GiftsAndNotesOut_TransportAdded()
        Dim Righe As New DataTable
        For Each C In "CodTipo,CodOmaggio,AliquotaIVA,CodAliquotaIVA,Imponibile,Imposta,Totale,QtaMisura,Quantita,UnitaMisuraFLImballo,PezziImballo".Split(","c)
            Righe.Columns.Add(C, If(C = "CodAliquotaIVA", GetType(String), If(C = "UnitaMisuraFLImballo", GetType(Boolean), GetType(Decimal))))
        Next
        Righe.Rows.Add(1, 0, 22, "L22", 100, 22, 122, 0, 2, False, 1)
        Righe.Rows.Add(1, 0, 10, "L10", 10, 1, 11, 0, 1, True, 6)      ' one carton of 6 pieces
        Righe.Rows.Add(2, 0, 22, "L22", 20, 4.4D, 24.4D, 1.5D, 1, False, 1)
        Righe.Rows.Add(1, 1, 22, "XX", 50, 11, 61, 0, 1, False, 1)    ' a gift: no rate looked up
        Righe.Rows.Add(1, 2, 22, "XX", 50, 11, 61, 0, 1, False, 1)
        Righe.Rows.Add(3, 0, 0, "", 0, 0, 0, 0, 0, False, 1)           ' a note
        Using L As New LogicaGestDoc(F.DBParams)
            ' Goods 157.40; a transport below zero is left out.
            Dim dt = L.CalcolaRiepilogoIVA(0, 0, -1, 10, "L10", Righe)
            Assert.Equal(2, dt.Rows.Count)
            ' Rows are keyed by the IDAliquotaIVA looked up from rate and code. The 22% rate
            ' collects 100 + 20 = 120 (122 + 24.4 = 146.4); the gift rows coded "XX" are never
            ' looked up.
            Assert.Equal({22D, 120D, 146.4D}, Dec(dt.Rows.Find(8022), "AliquotaIVA", "Imponibile", "Totale"))
            Assert.Equal({10D, 10D, 11D}, Dec(dt.Rows.Find(8010), "AliquotaIVA", "Imponibile", "Totale"))
            ' A 15.74 subtotal discount takes 10% off each row; transport 10% of the goods less 4.74 = 11.00 joins the 10% rate.
            dt = L.CalcolaRiepilogoIVA(-15.74D, 10, -4.74D, 10, "L10", Righe)
            ' 10% off each row: 120 x 0.9 = 108 and 146.4 x 0.9 = 131.76; the 10% rate gets 9 + 10
            ' = 19 net and 9.9 + 11 = 20.9 gross.
            Assert.Equal({108D, 131.76D}, Dec(dt.Rows.Find(8022), "Imponibile", "Totale"))
            Assert.Equal({19D, 20.9D}, Dec(dt.Rows.Find(8010), "Imponibile", "Totale"))
            ' A rate whose value and code match no row of AliquoteIVA stops the summary.
            Righe.Rows(0)("CodAliquotaIVA") = "L10"
            ' Rate 22 with code L10 matches no AliquoteIVA row, and the lookup raises
            ' IndexOutOfRangeException instead of skipping the row.
            Assert.Throws(Of IndexOutOfRangeException)(Function() L.CalcolaRiepilogoIVA(0, 0, 0, 10, "L10", Righe))
        End Using
    End Sub

    <Fact>
    Public Sub DocAcq_GetInfoGestPrzVenditaArt_SpreadsCostsPerSaleUnit_RepricesOrKeepsPrices()
        ' Rows of 80.00, 24.00 (2 cartons of 6 at 12.00) and 16.00 share 12.00 of transport and a 6.00 discount.
        Dim Righe = RigheAcq(NewDocAcq(DocAcqTestate.Tipo.DDT, Riga(1, DocAcqRighe.Tipo.Articolo, 8001, PZ, 10, 8),
                                       Riga(2, DocAcqRighe.Tipo.Articolo, 8002, CT, 2, 12, Pezzi:=6), Riga(3, DocAcqRighe.Tipo.Articolo, 8003, PZ, 4, 4)))
        Using L As New LogicaGestDoc(F.DBParams)
            ' The rows total 80 + 24 + 16 = 120. 8001's share of 12 transport is 80 / 120 x 12 =
            ' 8, or 0.80 per piece, and of the 6 discount 0.40 per piece; 8003 gets 4.00 + 0.40 -
            ' 0.20 = 4.20, its old cost.
            Dim Info = L.DocAcq_GetInfoGestPrzVenditaArt(8001, 8001, D, -6, 12, Righe, True, False, True)
            Dim P = Info.Tables("Principale")
            ' 8003 costs 4.20 as before and has a sale price: left out. 8002 has no sale price: kept.
            Assert.Equal("8001,8002", Col(P, "IDArt"))
            ' 8001: 8.00 + 0.80 transport - 0.40 discount; sold at cost + 25%, price 3 at cost + 50%.
            Dim A = P.Select("IDArt = 8001")(0)
            ' Old cost 8 to 8.40 is +5%; 8.40 x 1.25 = 10.50, margin (10.50 - 8.40) / 10.50 = 20%,
            ' and 10.50 x 1.22 = 12.81 VAT-inclusive.
            Assert.Equal({8.4D, 0.4D, 5D, 10.5D, 20D, 12.81D}, Dec(A, "NewPrezzoAcq", "Ventilazioni", "PercDeltaPrezzoAcq", "PrezzoVend", "PercMargine", "PrezzoVendIvatoNew"))
            Assert.Equal(("Art 8001", "F8001"), (A("DescrArt").ToString, A("CodArtForn").ToString))
            Dim Info1 = A("InfoPrezzoAcq").ToString.Split("|"c)
            ' InfoPrezzoAcq is a ten-field "|"-separated string whose seventh field holds the new
            ' cost and whose last two hold the article ID and supplier code.
            Assert.Equal((10, 8.4D, "8001", "F8001"), (Info1.Length, CDec(Info1(6)), Info1(8), Info1(9)))
            ' Price 3 uses its own 50% markup: 8.40 x 1.5 = 12.60, margin 4.20 / 12.60 = 33.33%,
            ' and 12.60 x 1.22 = 15.37.
            Assert.Equal({8.4D, 12.6D, 33.33D, 15.37D}, Dec(Prezzo3(A), "NewPrezzoAcq", "PrezzoVend", "PercMargine", "PrezzoVendIvatoNew"))
            ' 8002: (12.00 + 0.60) / 6 pieces x 3 pieces per sale unit; no previous cost counts as +100%.
            Assert.Equal({6.3D, 0.1D, 100D, 6.3D, 7.69D}, Dec(P.Select("IDArt = 8002")(0), "NewPrezzoAcq", "Ventilazioni", "PercDeltaPrezzoAcq", "PrezzoVend", "PrezzoVendIvatoNew"))
            ' The rows come back with changes accepted, so later edits by a caller show as
            ' Modified.
            Assert.Equal(DataRowState.Unchanged, A.RowState)

            ' Keeping the prices: markup and margin follow the new cost; every article is shown.
            P = L.DocAcq_GetInfoGestPrzVenditaArt(8001, 8001, D, -6, 12, Righe, False, True, True).Tables("Principale")
            Assert.Equal("8001,8002,8003", Col(P, "IDArt"))
            A = P.Select("IDArt = 8001")(0)
            ' The kept price is 12.20 / 1.22 = 10.00 net, so the markup is 1.60 / 8.40 = 19.05%
            ' and the margin 1.60 / 10 = 16%.
            Assert.Equal({10D, 19.05D, 16D, 12.2D}, Dec(A, "PrezzoVend", "PercRicarico", "PercMargine", "PrezzoVendIvatoNew"))
            ' Price 3 kept at 14.64 / 1.22 = 12.00 gives a markup of 3.60 / 8.40 = 42.86%.
            Assert.Equal({12D, 42.86D, 14.64D}, Dec(Prezzo3(A), "PrezzoVend", "PercRicarico", "PrezzoVendIvatoNew"))

            ' An article with a price bought after the document's date is left out.
            P = L.DocAcq_GetInfoGestPrzVenditaArt(8001, 8001, D.AddDays(-1), -6, 12, Righe, True, False, False).Tables("Principale")
            Assert.Equal("8002", Col(P, "IDArt"))
        End Using
    End Sub

    <Fact>
    Public Sub DocProd_GetInfoGestPrzVendArt_CostFromTheRow_AlternativePricesOnlyWhenRepricing()
        Dim Righe As New DataTable
        For Each C In {"IDArt:Int32", "NumRiga:Int32", "CostoArt:Decimal", "AliquotaIVA:Decimal", "DescrArt:String"}
            Righe.Columns.Add(C.Split(":"c)(0), Type.GetType("System." & C.Split(":"c)(1)))
        Next
        Righe.Rows.Add(8001, 1, 8.4D, 22, "Prod 1")
        Righe.Rows.Add(8002, 2, 2.1D, 10, "Prod 2")     ' 3 pieces per sale unit
        Righe.Rows.Add(-1, 3, 0, 0, "Nota")
        Righe.Rows.Add(8003, 4, 4.2D, 10, "Prod 3")     ' cost as before: left out
        Using L As New LogicaGestDoc(F.DBParams)
            ' The cost comes straight from CostoArt with no spreading; the row with IDArt -1 is
            ' skipped, and 8003 at 4.20 equals its old cost and is left out.
            Dim P = L.DocProd_GetInfoGestPrzVendArt(8001, D, Righe, True, False, True).Tables("Principale")
            Assert.Equal("8001,8002", Col(P, "IDArt"))
            Dim A = P.Select("IDArt = 8001")(0)
            ' The same figures as for the purchase document: 8.40 against an old cost of 8 is +5%,
            ' priced at 10.50.
            Assert.Equal({8.4D, 5D, 10.5D, 20D, 12.81D}, Dec(A, "NewPrezzoAcq", "PercDeltaPrezzoAcq", "PrezzoVend", "PercMargine", "PrezzoVendIvatoNew"))
            ' A production row has no supplier, so CodArtForn is blank, and the description is
            ' taken from DescrArt.
            Assert.Equal(("Prod 1", ""), (A("DescrArt").ToString, A("CodArtForn").ToString))
            Assert.Equal({12.6D, 15.37D}, Dec(Prezzo3(A), "PrezzoVend", "PrezzoVendIvatoNew"))
            ' 2.10 per piece x 3 pieces = 6.30, grossed up by the row's 10% to 6.93, not by the
            ' article's 22%.
            Assert.Equal({6.3D, 6.3D, 6.93D}, Dec(P.Select("IDArt = 8002")(0), "NewPrezzoAcq", "PrezzoVend", "PrezzoVendIvatoNew"))
            ' Keeping the prices leaves the alternative prices as read.
            A = L.DocProd_GetInfoGestPrzVendArt(8001, D, Righe, False, False, True).Tables("Principale").Select("IDArt = 8001")(0)
            Assert.Equal({19.05D, 16D, 12.2D}, Dec(A, "PercRicarico", "PercMargine", "PrezzoVendIvatoNew"))
            ' With prices kept, price 3 shows its stored 50% markup, and its PrezzoVendIvatoNew is
            ' expected to be 0.
            Assert.Equal({50D, 0D}, Dec(Prezzo3(A), "PercRicarico", "PrezzoVendIvatoNew"))
        End Using
    End Sub

    <Fact>
    Public Sub DocAcq2DocVend_BillsTheCustomerAtHisPriceInPieces_EachRowItsOwnAmounts()
        F.Exec("DELETE FROM Configurazioni WHERE CodTipo = 1 AND Indice IN (1, 2, 12)")
        ' Suffixes are read from configuration type 1: index 1 for delivery notes, 2 and 12 for
        ' credit notes, as the asserts below expect.
        F.Exec("INSERT INTO Configurazioni (CodTipo, Indice, Valore) VALUES (1, 1, '/DV'), (1, 2, '/FV'), (1, 12, '/NC')")
        Dim IDs = {NewDocAcq(DocAcqTestate.Tipo.DDT, Riga(1, DocAcqRighe.Tipo.Articolo, 8001, PZ, 3, 5), Riga(2, DocAcqRighe.Tipo.Nota, -1, -1, 0, 0),
                             Riga(3, DocAcqRighe.Tipo.Articolo, 8003, CT, 2, 9, Pezzi:=6, Omaggio:=DocAcqRighe.TipoOmaggio.Omaggio),
                             Riga(4, DocAcqRighe.Tipo.Valorizzata, -1, -1, 0, 0)),
                   NewDocAcq(DocAcqTestate.Tipo.NoteCredito), NewDocAcq(DocAcqTestate.Tipo.Ordine)}
        Dim Vend As New List(Of DocVendTestate.DocVendTestata)
        Using L As New LogicaGestDoc(F.DBParams), T As New DocVendTestate(F.DBParams)
            For Each ID In IDs
                L.DocAcq2DocVend(ID, 8001)
                ' Each call is expected to add one sales header, so the highest ID of shop 8001 is
                ' the one just made.
                Vend.Add(T.GetItem(CLng(F.Scalar("SELECT MAX(IDDocVendTestata) FROM DocVendTestata WHERE IDPV = 8001"))))
            Next
        End Using
        Dim H = Vend(0)
        ' The sales header's Imponibile is 0 although its rows carry amounts, and the customer is
        ' 8001.
        Assert.Equal((DocVendTestate.Tipo.DDT, "/DV", 8001, "Cliente 8001", 0D), (H.CodTipo, H.Suffisso, H.IDClienteFatt, H.Cliente_Nominativo, H.Imponibile))
        Assert.True(H.Numero > 0)
        ' A credit note takes suffix 12; a type with no sales counterpart keeps none.
        Assert.Equal((DocVendTestate.Tipo.NotaCredito, "/NC"), (Vend(1).CodTipo, Vend(1).Suffisso))
        Assert.Equal((DocVendTestate.Tipo.Nessuno, ""), (Vend(2).CodTipo, Vend(2).Suffisso))
        Dim Righe As DataTable
        Using R As New DocVendRighe(F.DBParams)
            Righe = R.ItemList(Nothing, "IDDocVendTestata = " & H.ID, "NumRiga")
        End Using
        ' Row types become 1, 3, 1, 2: the note row and the valued row take other codes on the
        ' sales side.
        Assert.Equal("1,3,1,2", Col(Righe, "CodTipo"))
        ' 3 pieces at price 2 (11.00, VAT-inclusive); 2 cartons become 12 pieces at price 1 (4.62, as price 2 is 0), a gift.
        Dim R1 = Righe.Rows(0), R3 = Righe.Rows(2)
        Assert.Equal(("L22", "PZ", 0S), (R1("CodAliquotaIVA").ToString, R1("SiglaUnitaMisura").ToString, CShort(R1("CodOmaggio"))))
        ' Price 2 is 11.00 VAT-inclusive: 3 x 11 = 33, which splits into 27.05 net and 5.95 tax at
        ' 22%.
        Assert.Equal({11D, 11D, 3D, 27.05D, 5.95D}, Dec(R1, "Prezzo", "PrezzoNetto", "Quantita", "Imponibile", "Imposta"))
        Assert.Equal(("L10", "PZ", 1S), (R3("CodAliquotaIVA").ToString, R3("SiglaUnitaMisura").ToString, CShort(R3("CodOmaggio"))))
        ' 2 cartons x 6 = 12 pieces at 4.62 = 55.44, at 8003's 10% rate: 50.40 + 5.04. The gift
        ' keeps CodOmaggio 1 and still carries its amounts.
        Assert.Equal({4.62D, 12D, 50.4D, 5.04D}, Dec(R3, "Prezzo", "Quantita", "Imponibile", "Imposta"))
        ' The note and the valued row carry no amounts of the rows before them.
        Assert.Equal({0D, 0D, 0D, 0D}, {CDec(Righe.Rows(1)("Imponibile")), CDec(Righe.Rows(1)("Imposta")), CDec(Righe.Rows(3)("Imponibile")), CDec(Righe.Rows(3)("Imposta"))})
    End Sub

    <Fact>
    Public Sub OrdineMF_GetUsefulValidIDArtFornID_LowestCorrectedListPriceInForce()
        Dim Forn = {"8001", "8002", "8003"}
        Using L As New LogicaGestDoc(F.DBParams)
            ' 8011: 10.00 + 5% = 10.50 at 8001 against 10.40 at 8002; 8003 is not reordered by the shop,
            ' the inactive article and the lists not yet in force do not count.
            Assert.Equal(8012L, L.OrdineMF_GetUsefulValidIDArtFornID(Forn, {5D, 0D, 0D}, 8011, 8001, 8001, D))
            ' On a tie the supplier listed first keeps it.
            Assert.Equal(8011L, L.OrdineMF_GetUsefulValidIDArtFornID(Forn, {4D, 0D, 0D}, 8011, 8001, 8001, D))
            ' An article with no list in force stands only until one with a list comes.
            Assert.Equal(8016L, L.OrdineMF_GetUsefulValidIDArtFornID(Forn, {0D, 0D, 0D}, 8012, 8001, 8001, D))
            Assert.Equal(8015L, L.OrdineMF_GetUsefulValidIDArtFornID({"8001"}, {0D}, 8012, 8001, 8001, D))
            Assert.Equal(-1L, L.OrdineMF_GetUsefulValidIDArtFornID(Forn, {0D, 0D, 0D}, 8013, 8001, 8001, D))
            ' An empty supplier ID cannot be parsed, and a FormatException is expected.
            Assert.Throws(Of FormatException)(Function() L.OrdineMF_GetUsefulValidIDArtFornID({""}, {0D}, 8011, 8001, 8001, D))
        End Using
    End Sub

    <Fact>
    Public Sub OrdineMF_AssignRow2Forn_FillsTheRowFromSupplierArticleListAndShop()
        Dim Forn = {"8001", "8002"}, Perc = {5D, 0D}
        Dim Row = RigheAcq(NewDocAcq(DocAcqTestate.Tipo.Ordine, Riga(1, DocAcqRighe.Tipo.Articolo, 8011, PZ, 1, 0))).Rows(0)
        Using L As New LogicaGestDoc(F.DBParams)
            ' A Standard list, orderable, the supplier's correction on the net price.
            L.OrdineMF_AssignRow2Forn(Row, 8011, Forn, Perc, 8001, 8001, D)
            Assert.Equal((8001, "A11", 8091, 12, 1S, True, "10"), (CInt(Row("IDFornitore")), Row("CodArtForn").ToString, CInt(Row("IDDeposito")),
                         CInt(Row("PezziCartone")), CShort(Row("CodTipoListino")), CBool(Row("FLOrdinabile")), Row("ScontoPerc").ToString))
            ' Costo 11 and the 0.50 addition come from list 8012, and the net is 10.00 corrected
            ' by 5% = 10.50.
            Assert.Equal({11D, 0.5D, 10.5D}, Dec(Row, "Costo", "CostoAggVal", "CostoNettoSconti"))
            ' A supplier ID not written exactly as in the list finds no correction.
            Assert.Throws(Of IndexOutOfRangeException)(Sub() L.OrdineMF_AssignRow2Forn(Row, 8011, {" 8001"}, {0D}, 8001, 8001, D))

            ' A SellIn list of a supplier article the shop may not order.
            Dim Item As New DocAcqRighe.DocAcqRiga
            Item.SetDefault()
            ' This overload takes the supplier article, 8012, directly, and fills supplier 8002,
            ' depot 8092, 6 per carton and the type 2 list of 13 less 2.60.
            L.OrdineMF_AssignRow2Forn(Item, 8012, Forn, Perc, 8001, 8001, D)
            Assert.Equal((8002, "B11", 8092, 6, DocAcqRighe.TipoPrezzo.SellIn, False), (Item.IDFornitore, Item.CodArtForn, Item.IDDeposito, Item.PezziCartone, Item.CodTipoPrezzo, Item.Ordinabile))
            Assert.Equal({13D, 2.6D, 10.4D}, {Item.Costo, Item.ScontoVal, Item.CostoNettoSconti})

            ' Choosing the supplier: the cheapest after correction, or else the first supplier at no cost, not orderable.
            Item.SetDefault()
            Item.IDArt = 8011
            ' With no corrections, 10.00 at 8001 beats 10.40 at 8002.
            L.OrdineMF_AssignRow2Forn(Item, Forn, {0D, 0D}, 8001, 8001, D)
            Assert.Equal((8001, DocAcqRighe.TipoPrezzo.Listino, 10D, True), (Item.IDFornitore, Item.CodTipoPrezzo, Item.CostoNettoSconti, Item.Ordinabile))
            Item.IDArt = 8013
            L.OrdineMF_AssignRow2Forn(Item, {"8002", "8001"}, {0D, 0D}, 8001, 8001, D)
            ' Article 8013 has no supplier article, so the row gets the first listed supplier,
            ' 8002, with default codes and zero costs.
            Assert.Equal((8002, "", -1, 1, DocAcqRighe.TipoPrezzo.Nessuno, False), (Item.IDFornitore, Item.CodArtForn, Item.IDDeposito, Item.PezziCartone, Item.CodTipoPrezzo, Item.Ordinabile))
            Assert.Equal({0D, 0D, 0D}, {Item.Costo, Item.CostoAggVal, Item.CostoNettoSconti})
        End Using
    End Sub

    <Fact>
    Public Sub OrdineMF_GetArtValidSalesPriceList_ListsInForceOfTheShopsSuppliers()
        Using L As New LogicaGestDoc(F.DBParams)
            Dim dt = L.OrdineMF_GetArtValidSalesPriceList(8011, {"8001", "8002", "8003"}, 8001, 8001, D)
            ' Only the latest list in force of each of the shop's supplier articles is returned;
            ' 8003's is left out because the shop does not reorder that article.
            Assert.Equal("8012,8014", Col(dt, "IDArtFornPrezzoListino"))
            Assert.Equal(GetType(Integer), dt.Columns("IDArt").DataType)
            Assert.Equal(("A11", 8001, 10D), (dt.Rows(0)("CodArtForn").ToString, CInt(dt.Rows(0)("IDFornitore")), CDec(dt.Rows(0)("PrezzoNetto"))))
            ' Earlier, the older list of 8001 is in force; one supplier; another cluster; no supplier.
            Assert.Equal("8014,8011", Col(L.OrdineMF_GetArtValidSalesPriceList(8011, {"8001", "8002"}, 8001, 8001, D.AddDays(-15)), "IDArtFornPrezzoListino"))
            Assert.Equal("8014", Col(L.OrdineMF_GetArtValidSalesPriceList(8011, {"8002"}, 8001, 8001, D), "IDArtFornPrezzoListino"))
            ' Cluster 8002 has only list 8019.
            Assert.Equal("8019", Col(L.OrdineMF_GetArtValidSalesPriceList(8011, {"8001", "8002"}, 8001, 8002, D), "IDArtFornPrezzoListino"))
            ' An empty supplier array gives an empty table, not an error.
            Assert.Equal(0, L.OrdineMF_GetArtValidSalesPriceList(8011, {}, 8001, 8001, D).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub OrdineMF_GetDataSet_ShopSuppliersWithTheirRowsAndEachRowsLists()
        ' Rows 1 to 3 are for suppliers 8002, 8001 and 8001; article 8013 has no supplier article
        ' at all.
        Dim ID = NewDocAcq(DocAcqTestate.Tipo.Ordine, Riga(1, DocAcqRighe.Tipo.Articolo, 8011, PZ, 1, 0, IDForn:=8002),
                           Riga(2, DocAcqRighe.Tipo.Articolo, 8012, PZ, 1, 0, IDForn:=8001), Riga(3, DocAcqRighe.Tipo.Articolo, 8013, PZ, 1, 0, IDForn:=8001))
        Using L As New LogicaGestDoc(F.DBParams)
            Dim ds = L.OrdineMF_GetDataSet(8001, ID)
            Assert.Equal("OrdineMForn", ds.DataSetName)
            ' Supplier 8003 has no priority at the shop, so neither it nor its lists are there.
            Dim Forn = ds.Tables("Fornitore_PuntoVendita")
            Assert.Equal("8001,8002", Col(Forn, "IDFornitore"))
            ' Supplier 8001's child rows are rows 2 and 3, linked through the row's IDFornitore.
            Assert.Equal("2,3", String.Join(",", Forn.Rows(0).GetChildRows("FORNITORI-ORDINIRIGHE").Select(Function(r) r("NumRiga"))))
            Dim Righe = ds.Tables("DocAcqRighe").Rows
            Assert.Equal("8012,8014", String.Join(",", Righe(0).GetChildRows("ORDINIRIGHE-PREZZILISTINO").Select(Function(r) r("IDArtFornPrezzoListino"))))
            ' Row 2 (8012) has list 8018 only, since 8017 starts at D+1.
            Assert.Equal("8018", String.Join(",", Righe(1).GetChildRows("ORDINIRIGHE-PREZZILISTINO").Select(Function(r) r("IDArtFornPrezzoListino"))))
            Assert.Empty(Righe(2).GetChildRows("ORDINIRIGHE-PREZZILISTINO"))
        End Using
        ' A row of a supplier the shop does not use breaks the supplier relation.
        Using R As New DocAcqRighe(F.DBParams), L As New LogicaGestDoc(F.DBParams)
            Dim X = Riga(4, DocAcqRighe.Tipo.Articolo, 8011, PZ, 1, 0, IDForn:=8003)
            X.IDDocAcqTestata = ID
            R.AddItem(X)
            ' The new row's supplier 8003 has no parent row in Fornitore_PuntoVendita, so adding
            ' the relation fails with ArgumentException.
            Assert.Throws(Of ArgumentException)(Function() L.OrdineMF_GetDataSet(8001, ID))
        End Using
    End Sub

End Class
