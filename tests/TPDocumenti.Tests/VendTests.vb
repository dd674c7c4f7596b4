''' <summary>Sales documents: headers, rows, VAT summaries, references, FatturaPA state, order fulfilment.</summary>
<Collection("db")>
Public Class VendTests
    Private ReadOnly F As DbFixture
    ''' <summary>
    ''' Shared across instances because xUnit builds a new instance for each test. The master rows
    ''' are therefore written once per run.
    ''' </summary>
    Private Shared MasterDone As Boolean

    Public Sub New(F As DbFixture)
        Me.F = F
        If MasterDone Then Return
        ' Each string joins a table to its key column, so appending " BETWEEN 3000 AND 3999"
        ' completes the WHERE clause and clears every master row in that range.
        For Each T In {"PuntiVendita WHERE IDPV", "ClientiFatt WHERE IDClienteFatt", "AliquoteIVA WHERE IDAliquotaIVA",
                       "UnitaMisura WHERE IDUnitaMisura", "Articoli WHERE IDArt", "Nazioni WHERE IDNazione",
                       "SchemiPagClienteFatt WHERE IDSchemaPagClienteFatt"}
            F.Exec("DELETE FROM " & T & " BETWEEN 3000 AND 3999")
        Next
        For P = 3000 To 3008
            F.Exec("INSERT INTO PuntiVendita (IDPV, Codice, Descrizione, PartitaIVA, CodiceFiscale) VALUES (@p0, @p1, 'Negozio', @p2, @p3)",
                   P, "PV" & P, "0" & P & "000000", "CF" & P)
        Next
        F.Exec("INSERT INTO ClientiFatt (IDClienteFatt, Codice, RagioneSociale) VALUES (3000, 'C3000', 'Rossi')")
        F.Exec("INSERT INTO AliquoteIVA (IDAliquotaIVA, Codice, Aliquota) VALUES (3000, 'V22', 22), (3001, 'V10', 10)")
        F.Exec("INSERT INTO UnitaMisura (IDUnitaMisura, Sigla, FLImballo) VALUES (3000, 'PZ', 0)")
        ' Article 3000 is taxed at 22% (V22) and article 3001 at 10% (V10).
        F.Exec("INSERT INTO Articoli (IDArt, CodArt, IDAliquotaIVA, IDUnitaMisura) VALUES (3000, 'A3000', 3000, 3000), (3001, 'A3001', 3001, 3000)")
        F.Exec("INSERT INTO Nazioni (IDNazione, Sigla) VALUES (3000, 'IT')")
        F.Exec("INSERT INTO SchemiPagClienteFatt (IDSchemaPagClienteFatt, Codice) VALUES (3000, 'RB30')")
        MasterDone = True
    End Sub

    ''' <summary>Removes what earlier runs left for this point of sale.</summary>
    Private Sub Clean(IDPV As Integer)
        For Each T In {"DocVendRighe", "DocVendRiepilogoIVA"}
            F.Exec("DELETE FROM " & T & " WHERE IDDocVendTestata IN (SELECT IDDocVendTestata FROM DocVendTestata WHERE IDPV = @p0)", IDPV)
        Next
        F.Exec("DELETE FROM DocVendTestata WHERE IDPV = @p0", IDPV)
    End Sub

    ''' <summary>
    ''' Numero -1 leaves numbering to AddItem. The suffix "V" is what the GetItemID lookups match.
    ''' </summary>
    Private Shared Function NewDoc(IDPV As Integer, CodTipo As DocVendTestate.Tipo, Optional Numero As Long = -1) As DocVendTestate.DocVendTestata
        Dim D As New DocVendTestate.DocVendTestata
        D.SetDefault()
        D.IDPV = IDPV : D.IDClienteFatt = 3000 : D.IDSchemaPagClienteFatt = 3000 : D.Cliente_Nominativo = "Rossi"
        D.CodTipo = CodTipo : D.CodStato = DocVendTestate.Stato.Aperto : D.Numero = Numero : D.Suffisso = "V"
        Return D
    End Function

    ''' <summary>
    ''' Prezzo is VAT-inclusive, and the tax is the remainder after the net amount is rounded.
    ''' Example: 10 × 12.20 at 22% gives round(122 × 100 / 122, 2) = 100.00 net and 22.00 tax.
    ''' </summary>
    Private Shared Function NewRiga(ID As Long, NumRiga As Integer, IDArt As Integer, Qta As Decimal, Prezzo As Decimal,
                                    Optional Aliquota As Decimal = 22) As DocVendRighe.DocVendRiga
        Dim R As New DocVendRighe.DocVendRiga
        R.SetDefault()
        R.IDDocVendTestata = ID : R.NumRiga = NumRiga : R.IDArt = IDArt : R.IDUnitaMisura = 3000 : R.Descrizione = "Riga " & NumRiga
        R.CodAliquotaIVA = "V" & CInt(Aliquota) : R.AliquotaIVA = Aliquota : R.Prezzo = Prezzo : R.PrezzoNetto = Prezzo : R.Quantita = Qta
        R.Imponibile = Math.Round(Qta * Prezzo * 100 / (100 + Aliquota), 2) : R.Imposta = Qta * Prezzo - R.Imponibile
        Return R
    End Function

    ''' <summary>
    ''' Returns D as AddItem left it, with ID and Numero filled in.
    ''' </summary>
    Private Function Add(T As DocVendTestate, D As DocVendTestate.DocVendTestata) As DocVendTestate.DocVendTestata
        T.AddItem(D)
        Return D
    End Function

    <Fact>
    Public Sub Testata_AddGetUpdDel_NumbersNewDocsAndRefusesStaleTimestamps()
        Clean(3001)
        Using T As New DocVendTestate(F.DBParams), R As New DocVendRighe(F.DBParams)
            Dim D = NewDoc(3001, DocVendTestate.Tipo.DDT)
            D.IDClienteFattDest = 3000 : D.Cliente_IDNazione = 3000 : D.Imponibile = 100 : D.Imposta = 22 : D.Nota = "prima"
            T.AddItem(D)
            Assert.True(D.ID > 0)
            Assert.Equal(1L, D.Numero)
            Dim G = T.GetItem(D.ID)
            Assert.Equal({"PV3001", "C3000", "RB30", "DDT", "IT", "prima"}, {G.CodPV, G.CodClienteFatt, G.CodClienteFattModPag, G.DescrTipo, G.Cliente_SiglaNazione, G.Nota})
            Assert.Equal({100D, 22D}, {G.Imponibile, G.Imposta})
            Assert.Equal(DocVendTestate.FatturaPA_StatoTrasm.NonTrasmessa, G.FatturaPA_CodStatoTrasm)
            Assert.Equal(-1L, G.IDDocVendTestataImport)
            Assert.Empty(G.IDsDocRif)
            ' Numbering: per year, point of sale and type; the two invoice types share one sequence;
            ' a number given by the caller is kept.
            Assert.Equal(2L, Add(T, NewDoc(3001, DocVendTestate.Tipo.DDT)).Numero)
            Assert.Equal(1L, Add(T, NewDoc(3001, DocVendTestate.Tipo.FatturaAcc)).Numero)
            Assert.Equal(2L, Add(T, NewDoc(3001, DocVendTestate.Tipo.FatturaDiff)).Numero)
            Assert.Equal(50L, Add(T, NewDoc(3001, DocVendTestate.Tipo.DDT, 50)).Numero)
            ' 51 follows the given 50, so a new number is the highest so far plus one, not a
            ' count.
            Assert.Equal(51L, Add(T, NewDoc(3001, DocVendTestate.Tipo.DDT)).Numero)
            Dim LastYear = NewDoc(3001, DocVendTestate.Tipo.DDT)
            LastYear.Data = Today.AddYears(-1)
            Assert.Equal(1L, Add(T, LastYear).Numero)

            G.Nota = "seconda"
            ' The assertion below relies on Stale being a separate copy that still holds the old
            ' timestamp.
            Dim Stale = G
            T.UpdItem(G)
            Assert.NotEqual(Stale.TimeStamp, G.TimeStamp)
            Assert.Equal("seconda", T.GetItem(D.ID).Nota)
            Assert.Throws(Of SqlClient.SqlException)(Sub() T.UpdItem(Stale))
            ' Any write to the row, e.g. a flag, makes an earlier read stale as well.
            T.SetExportFlag(D.ID)
            Assert.Throws(Of SqlClient.SqlException)(Sub() T.UpdItem(G))
            Assert.Throws(Of SqlClient.SqlException)(Sub() T.DelItem(G))

            R.AddItem(NewRiga(D.ID, 1, 3000, 1, 10))
            ' A fresh read is needed before deleting. Esportato shows the flag did land.
            G = T.GetItem(D.ID)
            Assert.True(G.Esportato)
            T.DelItem(G)
            Assert.Equal(-1L, T.GetItem(D.ID).ID)
            Assert.Equal(0, CInt(F.Scalar("SELECT COUNT(*) FROM DocVendRighe WHERE IDDocVendTestata = @p0", D.ID)))
        End Using
    End Sub

    <Fact>
    Public Sub Testata_LookupsListsPagesAndDataRow2Item()
        Clean(3002)
        Using T As New DocVendTestate(F.DBParams)
            Dim IDs(2) As Long
            For i = 0 To 2
                Dim D = NewDoc(3002, DocVendTestate.Tipo.FatturaAcc)
                ' Totals become 11, 22 and 33. Destination client 3999 does not exist and still
                ' comes back unchanged.
                D.Imponibile = 10 * (i + 1) : D.Imposta = i + 1 : D.IDClienteFattDest = 3999 : D.Cliente_Citta = "Como"
                IDs(i) = Add(T, D).ID
            Next
            Const Flt = "IDPV = 3002"
            Assert.Equal(IDs(1), T.GetItemID(3002, DocVendTestate.Tipo.FatturaAcc, 2, "V", Today))
            Assert.Equal(-1L, T.GetItemID(3002, DocVendTestate.Tipo.FatturaAcc, 2, "W", Today))
            ' This overload omits the suffix.
            Assert.Equal(IDs(2), T.GetItemID(3002, DocVendTestate.Tipo.FatturaAcc, 3, Today))
            ' This overload finds the shop by VAT number and fiscal code instead of its ID.
            Assert.Equal(IDs(0), T.GetItemID("03002000000", "CF3002", 1, "V", Today))
            Assert.Equal(3L, T.GetNumeroDocTestata(IDs(2)))
            Assert.Equal({IDs(2), IDs(1), IDs(0)}, T.GetItemIDs(Flt, "Numero DESC"))
            Assert.Equal(3, T.Count(Flt))

            Dim DT = T.ItemList(Nothing, Flt, "Numero")
            Assert.Equal({"IDDocVendTestata"}, DT.PrimaryKey.Select(Function(k) k.ColumnName))
            Assert.Equal({11D, 22D, 33D}, DT.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Totale"))))
            ' A narrowed column list leaves out the computed Totale.
            Assert.False(T.ItemList({"IDDocVendTestata", "Numero"}, Flt).Columns.Contains("Totale"))
            Dim Item = T.DataRow2Item(DT.Rows(0))
            Assert.Equal({IDs(0), 1L}, {Item.ID, Item.Numero})
            Assert.Equal({3000, 3999, 3000}, {Item.IDClienteFatt, Item.IDClienteFattDest, Item.IDSchemaPagClienteFatt})
            Assert.Equal("Como", Item.Cliente_Citta)

            Assert.Equal(2, T.GetPageCount(2, Flt))
            ' A filter with no matches gives 0 pages.
            Assert.Equal(0, T.GetPageCount(2, "IDPV = 3999"))
            Assert.Equal({IDs(2).ToString}, T.GetPageIDs(2, 2, Flt, "Numero"))
            Assert.Equal(2, T.GetPageIDs(1, 2, Flt).Length)
        End Using
    End Sub

    <Fact>
    Public Sub Testata_CheckItem_ReportsTheFirstBrokenRule()
        Clean(3003)
        Using T As New DocVendTestate(F.DBParams)
            ' A number large enough not to clash with the ones AddItem assigns.
            Const Taken = 3000123
            T.AddItem(NewDoc(3003, DocVendTestate.Tipo.NotaCredito, Taken))
            Dim Check = Function(X As DocVendTestate.DocVendTestata, NumDocRequired As Boolean) T.CheckItem(X, NumDocRequired)
            Dim Ok = NewDoc(3003, DocVendTestate.Tipo.NotaCredito, Taken + 100)
            Assert.Equal(DocVendTestate.CheckItemResult.OK, Check(Ok, True))
            Assert.Equal(DocVendTestate.CheckItemResult.NumeroDocumentoGiaAssegnato, Check(NewDoc(3003, DocVendTestate.Tipo.NotaCredito, Taken), True))
            Assert.Equal(DocVendTestate.CheckItemResult.NumeroDocumentoObbligatorio, Check(NewDoc(3003, DocVendTestate.Tipo.NotaCredito), True))
            Assert.Equal(DocVendTestate.CheckItemResult.OK, Check(NewDoc(3003, DocVendTestate.Tipo.NotaCredito), False))
            ' D starts as a copy of Ok, and each case below resets it from Ok before breaking one
            ' more field.
            Dim D = Ok : D.CodTipo = DocVendTestate.Tipo.Nessuno
            Assert.Equal(DocVendTestate.CheckItemResult.TipoObbligatorio, Check(D, True))
            ' Returns and quotes have no number rule to check.
            Assert.Equal(DocVendTestate.CheckItemResult.OK, Check(NewDoc(3003, DocVendTestate.Tipo.ResoMerce, Taken), True))
            D = Ok : D.CodTipo = DocVendTestate.Tipo.DDT : D.IDSchemaPagClienteFatt = -1
            Assert.Equal(DocVendTestate.CheckItemResult.ModalitaPagamentoObbligatoria, Check(D, False))
            ' An order whose delivery date falls before its document date is refused.
            D = Ok : D.CodTipo = DocVendTestate.Tipo.Ordine : D.DataCons = D.Data.AddDays(-1)
            Assert.Equal(DocVendTestate.CheckItemResult.DataConsErrata, Check(D, False))
            D = Ok : D.CodTipo = DocVendTestate.Tipo.Ordine : D.Cliente_Nominativo = ""
            Assert.Equal(DocVendTestate.CheckItemResult.NominativoObbligatorio, T.CheckItem(D, False, 3000))
            ' The tax amount has an upper limit, and 10,000,000 is over it.
            D = Ok : D.Imposta = 10000000
            Assert.Equal(DocVendTestate.CheckItemResult.ImpostaOltreLimite, Check(D, False))
        End Using
    End Sub

    <Fact>
    Public Sub Righe_AddGetUpdDelListAndChecks()
        Clean(3005)
        Using T As New DocVendTestate(F.DBParams), R As New DocVendRighe(F.DBParams)
            Dim ID = Add(T, NewDoc(3005, DocVendTestate.Tipo.DDT)).ID
            ' One row reused as LogicaGestDoc.DocAcq2DocVend does: SetDefault, then amounts added.
            Dim Riga As New DocVendRighe.DocVendRiga
            For n = 1 To 2
                Riga.SetDefault()
                Riga.IDDocVendTestata = ID : Riga.NumRiga = n : Riga.IDArt = 2999 + n : Riga.IDUnitaMisura = 3000
                ' The row is reused in the loop. SetDefault must zero the amounts, otherwise the
                ' += on the second pass would give 30 and 6.6 instead of 20 and 4.4.
                Riga.Quantita = n : Riga.AliquotaIVA = 22 : Riga.CodAliquotaIVA = "V22" : Riga.ScontoPerc = "10+5"
                Riga.Imponibile += 10 * n : Riga.Imposta += 2.2D * n
                R.AddItem(Riga)
                Assert.NotNull(Riga.TimeStamp)
            Next
            Dim G = R.GetItem(ID, 2)
            Assert.Equal({20D, 4.4D}, {G.Imponibile, G.Imposta})
            Assert.Equal({"A3001", "10+5"}, {G.CodArt, G.ScontoPerc})
            ' The row is found by article code. A code containing a quote just yields -1.
            Assert.Equal(2, R.GetNumRiga(ID, "A3001"))
            Assert.Equal(-1, R.GetNumRiga(ID, "X'Y"))
            Assert.Equal(-1, R.GetItem(ID, 9).NumRiga)

            Dim Stale = G
            G.Quantita = 5
            R.UpdItem(G)
            Assert.Equal(5D, R.GetItem(ID, 2).Quantita)
            Assert.Throws(Of SqlClient.SqlException)(Sub() R.UpdItem(Stale))
            Assert.Throws(Of SqlClient.SqlException)(Sub() R.DelItem(Stale))

            Dim DT = R.ItemList(Nothing, "IDDocVendTestata = " & ID, "NumRiga")
            Assert.Equal("DocVendRighe", DT.TableName)
            Assert.Equal({"IDDocVendTestata", "NumRiga"}, DT.PrimaryKey.Select(Function(k) k.ColumnName))
            ' Totale is Imponibile + Imposta: 10 + 2.2 and 20 + 4.4.
            Assert.Equal({12.2D, 24.4D}, DT.Rows.Cast(Of DataRow).Select(Function(x) CDec(x("Totale"))))
            Assert.Equal("PZ", DT.Rows(0)("SiglaUnitaMisura").ToString)
            ' A row of the list carries the current timestamp, so it can be saved again.
            Dim FromRow = DocVendRighe.DataRow2Item(DT.Rows(1), ID)
            Assert.Equal({5D, 20D}, {FromRow.Quantita, FromRow.Imponibile})
            FromRow.Nota = "da lista"
            R.UpdItem(FromRow)
            Assert.Equal("da lista", R.GetItem(ID, 2).Nota)

            ' A hand-built unit lookup keyed on IDUnitaMisura, which includes the FLImballo
            ' column.
            Dim UM As New DataTable
            UM.Columns.Add("IDUnitaMisura", GetType(Integer)) : UM.Columns.Add("Sigla") : UM.Columns.Add("FLImballo", GetType(Boolean))
            UM.PrimaryKey = {UM.Columns(0)}
            UM.Rows.Add(3000, "PZ", False)
            Dim NewRow = DT.NewRow()
            ' 2 × 6.10 at 22% gives 10.00 net and 2.20 tax, so Totale is 12.20.
            Dim Pack = NewRiga(ID, 3, 3000, 2, 6.1D) : Pack.PezziImballo = 6
            DocVendRighe.Item2DataRow(Pack, NewRow, UM)
            Assert.Equal({"PZ", "6"}, {NewRow("SiglaUnitaMisura").ToString, NewRow("PezziImballo").ToString})
            Assert.Equal(12.2D, CDec(NewRow("Totale")))

            R.DelItem(R.GetItem(ID, 1))
            Assert.Equal(-1, R.GetItem(ID, 1).NumRiga)
            R.ClearAllRows(ID)
            Assert.Equal(0, R.ItemList(Nothing, "IDDocVendTestata = " & ID).Rows.Count)

            Dim C = NewRiga(ID, 1, 3000, 1, 1)
            Assert.Equal(DocVendRighe.CheckItemResult.OK, R.CheckItem(C))
            Assert.Equal(DocVendRighe.CheckItemResult.QtaMisuraValoreErrato, R.CheckItem(C, True))
            C.IDUnitaMisura = -1
            Assert.Equal(DocVendRighe.CheckItemResult.UnitaMisuraObbligatoria, R.CheckItem(C))
            C.Quantita = 0
            ' With quantity zero and no unit, the quantity error is reported first.
            Assert.Equal(DocVendRighe.CheckItemResult.QuantitaValoreErrata, R.CheckItem(C))
        End Using
    End Sub

    <Fact>
    Public Sub RiepilogoIVA_StoredRowsAndCastellettoFromTheRows()
        Clean(3006)
        Using T As New DocVendTestate(F.DBParams), R As New DocVendRighe(F.DBParams), V As New DocVendRiepiloghiIVA(F.DBParams)
            Dim D = NewDoc(3006, DocVendTestate.Tipo.FatturaAcc)
            ' 12.20 subtotal discount spread over 177.00 of goods; 12.20 transport at 22%.
            D.ValCostiScontiSubTot = -12.2D : D.SpeseTrasportoVal = 12.2D : D.SpeseTrasportoIVA = 22 : D.SpeseTrasportoCodIVA = "V22"
            Dim ID = Add(T, D).ID
            ' Net 100.00 at 22%.
            R.AddItem(NewRiga(ID, 1, 3000, 10, 12.2D))
            ' 5 × 11 at 10% gives net 50.00.
            R.AddItem(NewRiga(ID, 2, 3001, 5, 11, 10))
            ' The gift row and the note row below add nothing to the summary.
            Dim Gift = NewRiga(ID, 3, 3000, 1, 50) : Gift.TipoOmaggio = DocVendRighe.TipoOmaggio.Omaggio
            R.AddItem(Gift)
            Dim Nota = NewRiga(ID, 4, -1, 1, 0) : Nota.CodTipo = DocVendRighe.Tipo.Nota
            R.AddItem(Nota)

            ' Computed from the rows and header costs, not from stored summaries, which do not
            ' exist yet. At 22%: the discount share is 12.20 × 122 / 177 ≈ 8.41 gross, or 6.89
            ' net. Transport 12.20 gross adds 10.00 net. So 100 − 6.89 + 10 = 103.11.
            Dim C = T.GetCastellettoIVA(ID)
            Dim Rows = C.Rows.Cast(Of DataRow).ToArray()
            Assert.Equal({3000, 3001}, Rows.Select(Function(x) CInt(x("IDAliquotaIVA"))))
            Assert.Equal({103.11D, 22.68D, 125.79D}, {CDec(Rows(0)("Imponibile")), CDec(Rows(0)("Imposta")), CDec(Rows(0)("Totale"))})
            ' At 10%: the share is 12.20 × 55 / 177 ≈ 3.79 gross, or 3.45 net. So 50 − 3.45 =
            ' 46.55, the tax is 4.66 and the total 51.21.
            Assert.Equal({46.55D, 4.66D, 51.21D}, {CDec(Rows(1)("Imponibile")), CDec(Rows(1)("Imposta")), CDec(Rows(1)("Totale"))})

            For Each x In Rows
                Dim S As New DocVendRiepiloghiIVA.DocVendRiepilogoIVA
                S.SetDefault()
                S.IDDocVendTestata = ID : S.IDAliquotaIVA = CInt(x("IDAliquotaIVA")) : S.Imponibile = CDec(x("Imponibile")) : S.Imposta = CDec(x("Imposta"))
                V.AddItem(S)
                Assert.NotNull(S.TimeStamp)
            Next
            Dim L = V.ItemList(Nothing, "IDDocVendTestata = " & ID, "IDAliquotaIVA")
            Assert.Equal(2, L.PrimaryKey.Length)
            ' CodAliquota and Aliquota come from the joined rate table. Ordering by ID puts V22
            ' (3000) first.
            Assert.Equal({"V22", "V10"}, L.Rows.Cast(Of DataRow).Select(Function(x) x("CodAliquota").ToString))
            Assert.Equal(10D, CDec(L.Rows(1)("Aliquota")))
            V.ClearAllRows(ID)
            Assert.Equal(0, V.ItemList(Nothing, "IDDocVendTestata = " & ID).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Riferimenti_FlagListAndConsistence()
        Clean(3007)
        Using T As New DocVendTestate(F.DBParams), R As New DocVendRighe(F.DBParams)
            Dim Ordine = Add(T, NewDoc(3007, DocVendTestate.Tipo.Ordine)).ID
            R.AddItem(NewRiga(Ordine, 1, 3000, 1, 1))
            Dim DDT = Add(T, NewDoc(3007, DocVendTestate.Tipo.DDT)).ID
            Dim Fattura = Add(T, NewDoc(3007, DocVendTestate.Tipo.FatturaDiff)).ID
            ' A stock transfer is referred to by its ID + 999000000000000000.
            F.Exec("DELETE FROM DocTrasfMerciTestata WHERE IDPVSorg = 3007")
            ' The transfer is inserted already flagged as referenced, which is why the loop exits
            ' before calling CheckDocRif for it.
            F.Exec("INSERT INTO DocTrasfMerciTestata (IDPVSorg, IDPVDest, Numero, Data, FLIsDocRif) VALUES (3007, 3008, 7, @p0, 1)", Today)
            Dim Trasf = 999000000000000000 + CLng(F.Scalar("SELECT MAX(IDDocTrasfMerciTestata) FROM DocTrasfMerciTestata WHERE IDPVSorg = 3007"))
            Dim Rifs = {DDT, Ordine, Trasf}
            For n = 0 To 2
                Dim Riga = NewRiga(Fattura, n + 1, 3000, 1, 1)
                ' The receipt number lets ScontrinoGiaFatturato find this invoice later.
                Riga.IDDocVendTestataRif = Rifs(n) : Riga.IDScontrino = 3000999
                R.AddItem(Riga)
                If n = 2 Then Exit For
                ' The first call claims the document and the second finds it already taken.
                Assert.True(T.CheckDocRif(Rifs(n)))
                Assert.False(T.CheckDocRif(Rifs(n)))
            Next
            Assert.Equal(DocVendTestate.Stato.Evaso, T.GetItem(Ordine).CodStato)
            Assert.Equal(DocVendTestate.Stato.Aperto, T.GetItem(DDT).CodStato)
            ' The references come back as strings in ascending order, so the large transfer ID
            ' comes last.
            Assert.Equal(Rifs.OrderBy(Function(x) x).Select(Function(x) x.ToString), T.GetItem(Fattura).IDsDocRif)
            ' Gives the invoice that references the DDT.
            Assert.Equal(Fattura, T.GetIDDocImport(DDT))
            Dim Elenco = T.ItemListDocRif(Fattura).Rows.Cast(Of DataRow).ToDictionary(Function(x) CLng(x("IDDocVendTestata")), Function(x) CLng(x("Numero")))
            Assert.Equal(Rifs.OrderBy(Function(x) x), Elenco.Keys.OrderBy(Function(x) x))
            Assert.Equal(7L, Elenco(Trasf))
            Assert.True(T.ScontrinoGiaFatturato(3000999))
            Assert.False(T.ScontrinoGiaFatturato(3000998))

            ' The invoice loses the DDT row: only the DDT gets its flag back; an order also its state.
            R.DelItem(R.GetItem(Fattura, 1))
            ' Takes the IDs as strings. Each one is rechecked against the rows that still refer to
            ' it.
            T.CheckDocRifConsistence({DDT.ToString, Ordine.ToString, Trasf.ToString})
            Assert.False(T.GetItem(DDT).IsDocRif)
            Assert.True(T.GetItem(Ordine).IsDocRif)
            Dim TrasfFlag = Function() CBool(F.Scalar("SELECT FLIsDocRif FROM DocTrasfMerciTestata WHERE IDDocTrasfMerciTestata = @p0", Trasf - 999000000000000000))
            Assert.True(TrasfFlag())
            R.ClearAllRows(Fattura)
            ' Once no rows remain, the order is released and reopened, and the transfer's flag is
            ' cleared.
            T.CheckDocRifConsistence({Ordine.ToString, Trasf.ToString})
            Dim O = T.GetItem(Ordine)
            Assert.False(O.IsDocRif)
            Assert.Equal(DocVendTestate.Stato.Aperto, O.CodStato)
            Assert.False(TrasfFlag())
        End Using
    End Sub

    <Fact>
    Public Sub FatturaPA_TransmissionStateAndExportFlags()
        Clean(3008)
        Using T As New DocVendTestate(F.DBParams)
            Dim ID = Add(T, NewDoc(3008, DocVendTestate.Tipo.FatturaDiff)).ID
            ' Ticks make the portal value unique, so the lookup can only find this document.
            Dim Portale = "3F" & Now.Ticks
            Dim State = Function() T.GetItem(ID)
            Dim FLInfo = Function() CBool(F.Scalar("SELECT FLEsportaInfoFatturaPA FROM DocVendTestata WHERE IDDocVendTestata = @p0", ID))

            T.FatturaPA_SetInfoTrasmissione(ID, DocVendTestate.FatturaPA_StatoTrasm.Trasmesso, "42")
            T.FatturaPA_SetInfoPortale(ID, Portale)
            Assert.Equal({"42", Portale}, {State().FatturaPA_ProgressivoInvio, State().FatturaPA_ProgressivoPortale})
            Assert.Equal(ID, T.FatturaPA_GetItemID(Portale))
            ' An unknown portal value returns 0, not -1.
            Assert.Equal(0L, T.FatturaPA_GetItemID("nessuno"))
            T.FatturaPA_ImpostaDaTrasmettere(ID)
            Dim S = State()
            Assert.Equal(DocVendTestate.FatturaPA_StatoTrasm.DaTrasmettere, S.FatturaPA_CodStatoTrasm)
            Assert.Equal({"", "", "Da trasmettere"}, {S.FatturaPA_ProgressivoInvio, S.FatturaPA_ProgressivoPortale, S.FatturaPA_DescrStatoTrasm})

            T.FatturaPA_SetErroreValidazione(ID)
            ' The "D" format shows the numeric code: 2 for a validation error, with a fixed note.
            Assert.Equal({"2", "Errore Validazione File XML"}, {State().FatturaPA_CodStatoTrasm.ToString("D"), State().FatturaPA_NoteTrasm})
            T.FatturaPA_SetErroreSDI(ID, "SDI1", "scartata l'1")
            Assert.Equal({"2", "SDI1", "scartata l'1"}, {State().FatturaPA_CodStatoTrasm.ToString("D"), State().FatturaPA_IdentificativoSDI, State().FatturaPA_NoteTrasm})
            ' Recording an SDI error sets FLEsportaInfoFatturaPA, and SetEsportaInfoFatturaPAFlag
            ' clears it. A successful transmission sets it again.
            Assert.True(FLInfo())
            T.SetEsportaInfoFatturaPAFlag(ID)
            Assert.False(FLInfo())
            T.FatturaPA_SetWarningSDI(ID, "SDI2", "avviso")
            Assert.Equal(DocVendTestate.FatturaPA_StatoTrasm.Warning, State().FatturaPA_CodStatoTrasm)
            T.FatturaPA_SetTrasmOK(ID, "SDI3", "ok")
            Assert.Equal({"1", "SDI3"}, {State().FatturaPA_CodStatoTrasm.ToString("D"), State().FatturaPA_IdentificativoSDI})
            Assert.True(FLInfo())

            ' Overwrites state and client data in one call. Nation ID 3000 reads back as "IT"
            ' through the join.
            T.FatturaPA_UpdateInfo(ID, DocVendTestate.FatturaPA_StatoTrasm.OK, "P1", "SDI9", "nota", "Bianchi", "Anna", "via Roma 1",
                                   "Milano", "MI", "20100", 3000, "a@b.it", "02", TPAnag.ClientiFatt.FatturaPA_Tipo.NonSpecificato,
                                   3000, "ABCDEFG", TPAnag.ClientiFatt.FatturaPA_EsigibilitaIVA.NonSpecificato, "pec@b.it")
            S = State()
            Assert.Equal({"P1", "SDI9", "Bianchi", "Anna", "Milano", "IT", "IT", "ABCDEFG", "pec@b.it"},
                         {S.FatturaPA_ProgressivoPortale, S.FatturaPA_IdentificativoSDI, S.Cliente_Nominativo, S.Cliente_Cognome,
                          S.Cliente_Citta, S.Cliente_SiglaNazione, S.Cliente_FatturaPA_SiglaNazione, S.Cliente_FatturaPA_Codice, S.Cliente_FatturaPA_IndirizzoPEC})

            T.SetExportFlag(ID)
            T.SetECommExportFlag(ID)
            Assert.Equal({True, True}, {State().Esportato, State().ECommEsportato})
        End Using
    End Sub

    <Fact>
    Public Sub OrdiniCliente_FulfilledQuantitiesCloseRowsAndOrder()
        Clean(3000)
        Using T As New DocVendTestate(F.DBParams), R As New DocVendRighe(F.DBParams), E As New OrdiniClienteEvasioneArticoli(F.DBParams)
            Dim ID = Add(T, NewDoc(3000, DocVendTestate.Tipo.Ordine)).ID
            R.AddItem(NewRiga(ID, 1, 3000, 5, 1))
            Dim Kg = NewRiga(ID, 2, 3001, 1, 1) : Kg.QtaMisura = 1.5D
            R.AddItem(Kg)
            Dim Nota = NewRiga(ID, 3, -1, 1, 0) : Nota.CodTipo = DocVendRighe.Tipo.Nota
            R.AddItem(Nota)

            ' The note row does not appear, so the list holds only the two article rows.
            Dim L = E.ItemList(Nothing, "IDDocVendTestata = " & ID, "NumRiga")
            Assert.Equal(2, L.Rows.Count)
            Assert.Equal({"A3000", "PZ", "C3000"}, {L.Rows(0)("CodArt").ToString, L.Rows(0)("SiglaUnitaMisura").ToString, L.Rows(0)("CodClienteFatt").ToString})

            ' Fulfilled quantities add up: 3 leaves 2 to fulfil, and another 2 reaches 5 and
            ' closes the row.
            E.UpdItem(ID, 1, 3, 0, False)
            Dim Row = E.ItemList(Nothing, "IDDocVendTestata = " & ID & " AND NumRiga = 1").Rows(0)
            Assert.Equal({3D, 2D}, {CDec(Row("QuantitaEvasa")), CDec(Row("QuantitaEvadere"))})
            Assert.False(CBool(Row("FLEvaso")))
            E.UpdItem(ID, 1, 2, 0, False)
            Assert.True(CBool(E.ItemList(Nothing, "IDDocVendTestata = " & ID & " AND NumRiga = 1").Rows(0)("FLEvaso")))
            ' The weighed row closes only when its measured quantity is reached too.
            E.UpdItem(ID, 2, 1, 1, False)
            Assert.Equal(DocVendTestate.Stato.Aperto, T.GetItem(ID).CodStato)
            ' Another 0.5 brings the measured total to 1.5. With both rows closed, the order turns
            ' Pronto.
            E.UpdItem(ID, 2, 0, 0.5, False)
            Assert.Equal(1.5D, CDec(E.ItemList({"IDDocVendTestata", "NumRiga", "QtaMisuraEvasa"}, "IDDocVendTestata = " & ID & " AND NumRiga = 2").Rows(0)("QtaMisuraEvasa")))
            Assert.Equal(DocVendTestate.Stato.Pronto, T.GetItem(ID).CodStato)
        End Using
    End Sub
End Class
