Imports System.Data.SqlClient
Imports H = TPDocumenti.DocAcqTestate
Imports R = TPDocumenti.DocAcqRighe

''' <summary>Purchase documents (DocAcqTestate, DocAcqRighe) against the database.</summary>
<Collection("db")>
Public Class AcqTests
    ''' <summary>
    ''' Shared database fixture. xUnit runs the classes of the "db" collection one after another and
    ''' builds a new AcqTests for each test, so the constructor resets the 2000–2999 key range
    ''' before every test.
    ''' </summary>
    Private ReadOnly F As DbFixture
    ''' <summary>
    ''' Default document date. It must lie before today, because Testata_CheckItem expects a
    ''' movement date after today to give DataMovErrata.
    ''' </summary>
    Private Shared ReadOnly D0 As New Date(2024, 3, 5)

    Public Sub New(F As DbFixture)
        ' The tests rely on these rows. Supplier 2002 serves the duplicate and supplier-code
        ' cases. Unit 2002 is a package (FLImballo 1) for carton rows. Lot 2001 brings its expiry
        ' and ATM flag. Code F-2001 links supplier 2001 to article 2001.
        Me.F = F
        ' Master rows of the purchase range, and no documents of its point of sale left over.
        For Each Stmt In {"DELETE FROM DocAcqTestata WHERE IDPV BETWEEN 2000 AND 2999",
                         "DELETE FROM DocRifatTestata WHERE IDPV BETWEEN 2000 AND 2999",
                         "DELETE FROM PuntiVendita WHERE IDPV BETWEEN 2000 AND 2999",
                         "DELETE FROM Fornitori WHERE IDFornitore BETWEEN 2000 AND 2999",
                         "DELETE FROM UnitaMisura WHERE IDUnitaMisura BETWEEN 2000 AND 2999",
                         "DELETE FROM Articoli WHERE IDArt BETWEEN 2000 AND 2999",
                         "DELETE FROM ArticoloStoricoLotti WHERE IDLotto BETWEEN 2000 AND 2999",
                         "DELETE FROM Fornitore_Articoli WHERE IDArtForn BETWEEN 2000 AND 2999",
                         "INSERT INTO PuntiVendita (IDPV, Codice, Descrizione) VALUES (2001, 'PV2001', 'Negozio acquisti')",
                         "INSERT INTO Fornitori (IDFornitore, Codice, RagioneSociale) VALUES (2001, 'F2001', 'Fornitore uno'), (2002, 'F2002', 'Fornitore due')",
                         "INSERT INTO UnitaMisura (IDUnitaMisura, Sigla, FLImballo) VALUES (2001, 'PZ', 0), (2002, 'CT', 1)",
                         "INSERT INTO Articoli (IDArt, CodArt, Descrizione) VALUES (2001, 'A2001', 'Articolo uno'), (2002, 'A2002', 'Articolo due')",
                         "INSERT INTO ArticoloStoricoLotti (IDLotto, IDArt, Lotto, CodTipo, DataScadenza, FLConservazioneATM) VALUES (2001, 2001, 'L2001', 1, '2024-12-31', 1)",
                         "INSERT INTO Fornitore_Articoli (IDArtForn, IDFornitore, IDArt, CodArtForn) VALUES (2001, 2001, 2001, 'F-2001')"}
            F.Exec(Stmt)
        Next
    End Sub

    ''' <summary>
    ''' DataMov copies Data, so the movement-date rule of CheckItem holds. Imponibile 10 plus
    ''' Imposta 2.2 gives the 12.2 total that later tests check.
    ''' </summary>
    Private Shared Function NewDoc(CodTipo As H.Tipo, Numero As String, Optional Data As Date = Nothing) As H.DocAcqTestata
        Dim Item As New H.DocAcqTestata
        Item.SetDefault()
        Item.IDPV = 2001 : Item.IDFornitore = 2001 : Item.CodTipo = CodTipo : Item.Numero = Numero
        ' A Date cannot hold Nothing. An omitted Data keeps the default date, which compares equal
        ' to Nothing, so D0 is used.
        Item.Data = If(Data = Nothing, D0, Data) : Item.DataMov = Item.Data
        Item.Imponibile = 10 : Item.Imposta = 2.2D : Item.Nota = "nota"
        Return Item
    End Function

    ''' <summary>
    ''' An article row in piece units (2001) with 22% VAT, where Costo equals CostoNettoSconti;
    ''' QtaMisura is stored as given (the row tests use 0 and 1.5).
    ''' </summary>
    Private Shared Function NewRiga(IDDoc As Long, NumRiga As Integer, Quantita As Decimal, QtaMisura As Decimal, Costo As Decimal,
                                    Optional Omaggio As R.TipoOmaggio = R.TipoOmaggio.Nessuno) As R.DocAcqRiga
        Dim Item As New R.DocAcqRiga
        Item.SetDefault()
        Item.IDDocAcqTestata = IDDoc : Item.NumRiga = NumRiga : Item.CodTipo = R.Tipo.Articolo
        Item.IDArt = 2001 : Item.IDFornitore = 2001 : Item.IDUnitaMisura = 2001 : Item.IDUnitaMisuraAcq = 2001
        Item.Quantita = Quantita : Item.QtaMisura = QtaMisura : Item.CostoNettoSconti = Costo : Item.Costo = Costo
        Item.AliquotaIVA = 22 : Item.TipoOmaggio = Omaggio
        Return Item
    End Function

    <Fact>
    Public Sub Testata_AddItemNumbers_GetItem_UpdAndDelRefuseAStaleVersion()
        Using Cls As New H(F.DBParams), Righe As New R(F.DBParams)
            ' "-1": next number of the point of sale, type and year; a blank number is stored as given.
            Dim A = NewDoc(H.Tipo.DDT, "-1") : Cls.AddItem(A)
            Dim B = NewDoc(H.Tipo.DDT, "-1") : Cls.AddItem(B)
            Dim C = NewDoc(H.Tipo.DDT, "") : Cls.AddItem(C)
            Dim O = NewDoc(H.Tipo.Ordine, "-1") : Cls.AddItem(O)
            Dim Y = NewDoc(H.Tipo.DDT, "-1", New Date(2023, 12, 1)) : Cls.AddItem(Y)
            Assert.True(A.ID > 0)
            Dim Z = NewDoc(H.Tipo.DDT, "-1") : Cls.AddItem(Z)
            ' Worked numbering: A and B get 1 and 2. C keeps its blank and takes no number, so Z,
            ' added afterwards, gets 3. The order O starts again at 1 for its type, and Y at 1 for
            ' 2023. C's blank is read back with GetItem.
            Assert.Equal({"1", "2", "", "3", "1", "1"}, {A.Numero, B.Numero, Cls.GetItem(C.ID).Numero, Z.Numero, O.Numero, Y.Numero})

            Dim G = Cls.GetItem(A.ID)
            ' Fields never set come back as defaults: -1 for both import links, 0 for Pagato and
            ' 1900-01-01 for DataTrasmissione. CodPV and DescrForn carry the master rows inserted
            ' by the constructor.
            Assert.Equal({A.ID, 2001L, -1L, -1L, 0L}, {G.ID, G.IDFornitore, G.IDDocAcqTestataImport, G.IDDocRifatTestataImport, G.Pagato})
            Assert.Equal({"1", "DDT", "PV2001", "Fornitore uno", "nota"}, {G.Numero, G.DescrTipo, G.CodPV, G.DescrForn, G.Nota})
            Assert.Equal({D0, New Date(1900, 1, 1)}, {G.Data, G.DataTrasmissione})
            Assert.Equal(12.2D, G.Imponibile + G.Imposta)
            Assert.Empty(G.IDsDocRif)
            Assert.Equal(CType(A.TimeStamp, Byte()), CType(G.TimeStamp, Byte()))

            ' Stale keeps the version read before the update. Once UpdItem has given G a new
            ' TimeStamp, both UpdItem and DelItem with Stale must throw SqlException, and the
            ' stored header must still hold the first change.
            Dim Stale = G
            G.Nota = "cambiata" : G.CodStato = H.Stato.DaVerificare
            Cls.UpdItem(G)
            Assert.NotEqual(CType(Stale.TimeStamp, Byte()), CType(G.TimeStamp, Byte()))
            Stale.Nota = "persa"
            Assert.Throws(Of SqlException)(Sub() Cls.UpdItem(Stale))
            Assert.Throws(Of SqlException)(Sub() Cls.DelItem(Stale))
            Dim After = Cls.GetItem(A.ID)
            Assert.Equal({"cambiata", H.Stato.DaVerificare.ToString}, {After.Nota, After.CodStato.ToString})

            ' The rows go with the header.
            Dim Riga = NewRiga(A.ID, 1, 1, 0, 1) : Righe.AddItem(Riga)
            ' G carries the current TimeStamp, so this delete succeeds and must also remove the
            ' row added above. GetItem of a missing ID gives an item with ID -1 rather than
            ' failing.
            Cls.DelItem(G)
            Assert.Equal(0, Cls.Count("IDDocAcqTestata = " & A.ID))
            Assert.Equal(0, Righe.Count("IDDocAcqTestata = " & A.ID))
            Assert.Equal(-1L, Cls.GetItem(A.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub Testata_ListsPagesCountAndLookups()
        Using Cls As New H(F.DBParams)
            Dim Docs(3) As H.DocAcqTestata
            For i = 0 To 2
                Docs(i) = NewDoc(H.Tipo.DDT, "-1", D0.AddDays(i)) : Cls.AddItem(Docs(i))
            Next
            ' Three DDTs numbered 1 to 3, dated D0, D0+1 and D0+2, plus one order in state
            ' DaVerificare.
            Docs(3) = NewDoc(H.Tipo.Ordine, "-1") : Docs(3).CodStato = H.Stato.DaVerificare : Cls.AddItem(Docs(3))
            Dim PV = "IDPV = 2001", DDT = "IDPV = 2001 AND CodTipo = 2"

            Assert.Equal(4, Cls.Count(PV))
            Assert.Equal(3, Cls.Count(DDT))
            ' Pages run by CodStato DESC, Data DESC, Numero DESC.
            Assert.Equal(2, Cls.GetPageCount(3, PV))
            ' Worked order: DaVerificare puts Docs(3) first under CodStato DESC, then come the
            ' DDTs, latest date first. Four documents at 3 per page make 2 pages, and page 2
            ' (pages count from 1) holds only Docs(0). GetPageIDs returns the IDs as strings.
            Assert.Equal(1, Cls.GetPageCount(3, DDT))
            Assert.Equal({Docs(3).ID.ToString, Docs(2).ID.ToString, Docs(1).ID.ToString}, Cls.GetPageIDs(1, 3, PV))
            Assert.Equal({Docs(0).ID.ToString}, Cls.GetPageIDs(2, 3, PV))

            Assert.Equal({Docs(0).ID, Docs(1).ID, Docs(2).ID}, Cls.GetItemIDs(DDT, "Numero"))
            ' Point of sale, type, number and date must all match. Number 2 exists only on D0+1,
            ' so asking for it on D0 gives -1.
            Assert.Equal(Docs(1).ID, Cls.GetItemID(2001, H.Tipo.DDT, "2", D0.AddDays(1)))
            Assert.Equal(-1L, Cls.GetItemID(2001, H.Tipo.DDT, "2", D0))

            ' With Nothing as the column list, every column is returned. The primary key is the ID
            ' field, which makes Rows.Find work, and the Totale column adds Imponibile and Imposta
            ' (10 + 2.2).
            Dim Dt = Cls.ItemList(Nothing, DDT, "Numero DESC")
            Assert.Equal({"3", "2", "1"}, Dt.Rows.Cast(Of DataRow).Select(Function(x) x("Numero").ToString))
            Assert.Equal(H.TableField_ID, Dt.PrimaryKey.Single.ColumnName)
            Assert.Equal(12.2D, CDec(Dt.Rows.Find(Docs(0).ID)(H.TableField_Totale)))
            Dt = Cls.ItemList({"IDDocAcqTestata", "Numero"}, DDT)
            Assert.Equal(2, Dt.Columns.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Testata_CheckItem()
        Using Cls As New H(F.DBParams)
            ' E is stored as DDT number 7 of supplier 2001 at point of sale 2001; Base differs
            ' from it only by number 8.
            Dim E = NewDoc(H.Tipo.DDT, "7") : Cls.AddItem(E)
            Dim Base = NewDoc(H.Tipo.DDT, "8"), x As H.DocAcqTestata
            Assert.Equal(H.CheckItemResult.OK, Cls.CheckItem(Base))
            ' A stored document checked against itself is not reported as its own duplicate.
            Assert.Equal(H.CheckItemResult.OK, Cls.CheckItem(E))
            x = Base : x.Numero = "7" : Assert.Equal(H.CheckItemResult.DocumentoDuplicato, Cls.CheckItem(x))
            ' The same number is a duplicate only for the same supplier; with supplier 2002 it
            ' passes.
            x = Base : x.Numero = "7" : x.IDFornitore = 2002 : Assert.Equal(H.CheckItemResult.OK, Cls.CheckItem(x))
            x = Base : x.CodTipo = H.Tipo.Nessuno : Assert.Equal(H.CheckItemResult.TipoObbligatorio, Cls.CheckItem(x))
            x = Base : x.Numero = " " : Assert.Equal(H.CheckItemResult.NumeroObbligatorio, Cls.CheckItem(x))
            ' A number made of blanks counts as missing; with False as second argument the same
            ' item passes.
            Assert.Equal(H.CheckItemResult.OK, Cls.CheckItem(x, False))
            ' The date 1900-01-01 is treated as no date at all.
            x = Base : x.Data = New Date(1900, 1, 1) : Assert.Equal(H.CheckItemResult.DataObbligatoria, Cls.CheckItem(x))
            x = Base : x.DataMov = D0.AddDays(-1) : Assert.Equal(H.CheckItemResult.DataMovErrata, Cls.CheckItem(x))
            ' The movement date must fall between the document date and today: one day before D0
            ' and tomorrow are both refused.
            x = Base : x.DataMov = Now.Date.AddDays(1) : Assert.Equal(H.CheckItemResult.DataMovErrata, Cls.CheckItem(x))
            ' An order needs a supplier unless MultiFornitore is set.
            x = Base : x.CodTipo = H.Tipo.Ordine : x.IDFornitore = -1
            Assert.Equal(H.CheckItemResult.FornitoreObbligatorio, Cls.CheckItem(x))
            x.MultiFornitore = True : Assert.Equal(H.CheckItemResult.OK, Cls.CheckItem(x))
            x = Base : x.IDPV = -1 : Assert.Equal(H.CheckItemResult.PuntoVenditaObbligatorio, Cls.CheckItem(x))
        End Using
    End Sub

    <Fact>
    Public Sub Testata_DataRow2Item_FindsTheStoredDocumentAndTotalsItsRows()
        Using Cls As New H(F.DBParams), Righe As New R(F.DBParams)
            Dim A = NewDoc(H.Tipo.DDT, "-1") : Cls.AddItem(A)
            Dim R1 = NewRiga(A.ID, 1, 2, 0, 5) : Righe.AddItem(R1)
            Dim R2 = NewRiga(A.ID, 2, 1, 0, 20) : R2.AliquotaIVA = 10 : Righe.AddItem(R2)
            Dim Rows = Righe.ItemList(Nothing, "IDDocAcqTestata = " & A.ID, "NumRiga")
            Dim Row = Cls.ItemList(Nothing, "IDDocAcqTestata = " & A.ID).Rows(0)
            Row("Nota") = "importata"

            ' The stored header is found from the row, and its totals are recomputed from the
            ' rows. 2 × 5 at 22% and 1 × 20 at 10% give Imponibile 10 + 20 = 30 and Imposta 2.2 +
            ' 2 = 4.2, replacing the stored 10 and 2.2. Nota comes from the row.
            Dim Item = Cls.DataRow2Item(Row, Rows)
            Assert.Equal(A.ID, Item.ID)
            Assert.Equal({30D, 4.2D}, {Item.Imponibile, Item.Imposta})
            Assert.Equal("importata", Item.Nota)
            Cls.UpdItem(Item)
            Assert.Equal(30D, Cls.GetItem(A.ID).Imponibile)

            Row("Numero") = "999"
            ' With a number no stored document has, no header matches and the ID is -1.
            Assert.Equal(-1L, Cls.DataRow2Item(Row, Rows).ID)
        End Using
    End Sub

    <Fact>
    Public Sub Testata_CheckDocRif_CheckDocRifConsistence_SetExportFlag()
        Using Cls As New H(F.DBParams), Righe As New R(F.DBParams)
            Dim A = NewDoc(H.Tipo.Ordine, "-1") : Cls.AddItem(A)
            Dim B = NewDoc(H.Tipo.DDT, "-1") : Cls.AddItem(B)
            Dim Riga = NewRiga(B.ID, 1, 1, 0, 1) : Riga.IDDocAcqTestataRif = A.ID : Riga.NumRigaRif = 1 : Righe.AddItem(Riga)

            ' Test-and-set: only the first call flips the flag.
            Assert.True(Cls.CheckDocRif(A.ID))
            Assert.False(Cls.CheckDocRif(A.ID))
            ' B lists A, as a string ID, among the documents its rows refer to, and A records B as
            ' the document that imported it.
            Dim IDsRif = Cls.GetItem(B.ID).IDsDocRif
            Assert.Equal({A.ID.ToString}, IDsRif)
            Assert.Equal(B.ID, Cls.GetItem(A.ID).IDDocAcqTestataImport)

            ' Consistence: set while a row still refers to the document, cleared when none does.
            F.Exec("UPDATE DocAcqTestata SET FLIsDocRif = 0 WHERE IDDocAcqTestata = @p0", A.ID)
            ' The flag is cleared in the table first, so CheckDocRifConsistence has something to
            ' restore. Once ClearAllRows removes B's only row, it must clear the flag. An empty ID
            ' list must pass without error.
            Cls.CheckDocRifConsistence(IDsRif)
            Assert.True(Cls.GetItem(A.ID).IsDocRif)
            Righe.ClearAllRows(B.ID)
            Cls.CheckDocRifConsistence(IDsRif)
            Assert.False(Cls.GetItem(A.ID).IsDocRif)
            Cls.CheckDocRifConsistence(New String() {})

            ' A reinvoice row refers to a purchase document as 999000000000000000 + its ID.
            F.Exec("INSERT INTO DocRifatTestata (IDPV) VALUES (2001)")
            ' The constructor removed the other reinvoice headers of the range, so the highest ID
            ' is the one just inserted.
            Dim IDRifat = CLng(F.Scalar("SELECT MAX(IDDocRifatTestata) FROM DocRifatTestata WHERE IDPV = 2001"))
            F.Exec("INSERT INTO DocRifatRighe (IDDocRifatTestata, NumRiga, IDDocRifatTestataRif) VALUES (@p0, 1, @p1)", IDRifat, 999000000000000000L + A.ID)
            ' A reference from a reinvoice row alone sets IsDocRif again, and the reinvoice header
            ' is recorded as importer.
            Cls.CheckDocRifConsistence(IDsRif)
            Dim G = Cls.GetItem(A.ID)
            Assert.True(G.IsDocRif)
            Assert.Equal(IDRifat, G.IDDocRifatTestataImport)

            ' Only the given document is marked: A is exported and B stays unmarked.
            Cls.SetExportFlag(A.ID)
            Assert.Equal({True, False}, {A.ID, B.ID}.Select(Function(id) CBool(F.Scalar("SELECT FLEsportato FROM DocAcqTestata WHERE IDDocAcqTestata = @p0", id))))
        End Using
    End Sub

    <Fact>
    Public Sub Righe_AddGetUpdDel_OnAnInstanceMadeWithInitDBConn()
        Using Cls As New H(F.DBParams), Righe As New R()
            ' The parameterless instance gets its connection only here, and that must be enough
            ' for every call below.
            Righe.InitDBConn(F.DBParams)
            Dim A = NewDoc(H.Tipo.DDT, "-1") : Cls.AddItem(A)
            Dim Riga = NewRiga(A.ID, 1, 2, 0, 12)
            ' ScontoPerc is given with a decimal comma and must come back with a point. Unit 2002
            ' and lot 2001 come from the constructor's master rows.
            Riga.IDLotto = 2001 : Riga.IDUnitaMisuraAcq = 2002 : Riga.PezziCartone = 6 : Riga.ScontoPerc = "10,5"
            Riga.CodArtForn = "F-2001" : Riga.TipoOmaggio = R.TipoOmaggio.OmaggioRivalsaIVA : Riga.CodTipoPrezzo = R.TipoPrezzo.SellIn
            Righe.AddItem(Riga)

            Dim G = Righe.GetItem(A.ID, 1)
            ' GetItem adds the article and lot codes, and the lot's expiry and ATM flag, from the
            ' master rows.
            Assert.Equal({"A2001", "L2001", "10.5", "F-2001"}, {G.CodArt, G.Lotto, G.ScontoPerc, G.CodArtForn})
            Assert.Equal({2D, 2001D, 2002D, 6D}, {G.Quantita, G.IDLotto, G.IDUnitaMisuraAcq, G.PezziCartone})
            Assert.Equal({R.TipoOmaggio.OmaggioRivalsaIVA.ToString, R.TipoPrezzo.SellIn.ToString}, {G.TipoOmaggio.ToString, G.CodTipoPrezzo.ToString})
            Assert.True(G.ConservazioneATM)
            Assert.Equal(New Date(2024, 12, 31), G.DataScadenzaLotto)
            Assert.Equal(CType(Riga.TimeStamp, Byte()), CType(G.TimeStamp, Byte()))

            ' Same version rule as the header: after G gets a new TimeStamp, the older Stale is
            ' refused for update and delete, and quantity 3 must remain.
            Dim Stale = G
            G.Quantita = 3 : Righe.UpdItem(G)
            Assert.Equal(3D, Righe.GetItem(A.ID, 1).Quantita)
            Assert.Throws(Of SqlException)(Sub() Righe.UpdItem(Stale))
            Assert.Throws(Of SqlException)(Sub() Righe.DelItem(Stale))
            Assert.Equal(3D, Righe.GetItem(A.ID, 1).Quantita)

            Righe.DelItem(G)
            Assert.Equal(0, Righe.Count("IDDocAcqTestata = " & A.ID))
            ' GetItem of a deleted row gives NumRiga -1.
            Assert.Equal(-1, Righe.GetItem(A.ID, 1).NumRiga)
        End Using
    End Sub

    <Fact>
    Public Sub Righe_ItemListComputedColumns_AddItems_ClearAllRows_DataRowRoundTrip()
        Using Cls As New H(F.DBParams), Righe As New R(F.DBParams), Um As New TPAnag.UnitaMisura(F.DBParams)
            Dim A = NewDoc(H.Tipo.Ordine, "-1") : Cls.AddItem(A)
            Dim B = NewDoc(H.Tipo.DDT, "-1") : Cls.AddItem(B)
            ' 3 cartons of 12 at 0.50; a gift of 1.5 kg at 4.00; the same gift with VAT recharge.
            Dim R1 = NewRiga(A.ID, 1, 3, 0, 0.5D) : R1.IDUnitaMisuraAcq = 2002 : R1.PezziCartone = 12 : Righe.AddItem(R1)
            Dim R2 = NewRiga(A.ID, 2, 2, 1.5D, 4, R.TipoOmaggio.Omaggio) : Righe.AddItem(R2)
            Dim R3 = NewRiga(A.ID, 3, 2, 1.5D, 4, R.TipoOmaggio.OmaggioRivalsaIVA) : Righe.AddItem(R3)

            ' True as fourth argument adds a Boolean selection column; the call without it,
            ' checked below, has none.
            Dim Dt = Righe.ItemList(Nothing, "IDDocAcqTestata = " & A.ID, "NumRiga", True)
            Assert.Equal(R.TableName, Dt.TableName)
            Assert.Equal({"IDDocAcqTestata", "NumRiga"}, Dt.PrimaryKey.Select(Function(c) c.ColumnName))
            Assert.Equal(GetType(Boolean), Dt.Columns(R.TableField_SelectionColumn).DataType)
            Dim Col = Function(Name As String) Dt.Rows.Cast(Of DataRow).Select(Function(x) CDec(x(Name))).ToArray()
            ' ImportoRigaOrdine: 18 = 3 cartons × 12 pieces × 0.50 for R1, and 8 = 2 × 4.00 for
            ' each gift.
            Assert.Equal({18D, 8D, 8D}, Col(R.TableField_ImportoRigaOrdine))
            ' ImportoRiga: 1.5 = 3 × 0.50 for R1 and 0 for the plain gift. The VAT-recharge gift
            ' gives 6 = 1.5 × 4.00, its measured quantity 1.5 replacing the count 2.
            Assert.Equal({1.5D, 0D, 6D}, Col(R.TableField_ImportoRiga))
            ' ImpostaRiga is 22% of ImportoRiga: 1.5 × 0.22 = 0.33 and 6 × 0.22 = 1.32.
            Assert.Equal({0.33D, 0D, 1.32D}, Col(R.TableField_ImpostaRiga))
            ' Cost with 22% VAT, gifts included: 0.50 × 1.22 = 0.61 and 4.00 × 1.22 = 4.88.
            Assert.Equal({0.61D, 4.88D, 4.88D}, Col(R.TableField_CostoNettoScontiIvato))
            ' Unit cost: the carton row gives 0.50 / 12 = 0.04166…, which comes out as 0.042; the
            ' piece rows keep 4.
            Assert.Equal({0.042D, 4D, 4D}, Col(R.TableField_CostoUnitarioNettoSconti))
            Assert.False(Righe.ItemList(Nothing, "IDDocAcqTestata = " & A.ID).Columns.Contains(R.TableField_SelectionColumn))

            ' AddItems copies the rows under another header; ClearAllRows empties it again.
            Righe.AddItems(B.ID, Righe.ItemList(Nothing, "IDDocAcqTestata = " & A.ID, "NumRiga"))
            ' The copy keeps each row's fields, gift type included, and clearing B leaves A's
            ' three rows in place.
            Assert.Equal(3, Righe.Count("IDDocAcqTestata = " & B.ID))
            Assert.Equal(R.TipoOmaggio.OmaggioRivalsaIVA, Righe.GetItem(B.ID, 3).TipoOmaggio)
            Righe.ClearAllRows(B.ID)
            Assert.Equal(0, Righe.Count("IDDocAcqTestata = " & B.ID))
            Assert.Equal(3, Righe.Count("IDDocAcqTestata = " & A.ID))

            ' Item2DataRow fills a new row as the view would; DataRow2Item gives the item back.
            Dim Units = Um.ItemList({"IDUnitaMisura", "Sigla", "FLImballo"}, "IDUnitaMisura BETWEEN 2000 AND 2999")
            ' One units table serves both unit lookups. From it Item2DataRow must fill the PZ and
            ' CT symbols, the 0.042 unit cost and a false shelf-label flag.
            Dim Item = Righe.GetItem(A.ID, 1)
            Item.NumRiga = 4 : Item.IDLotto = 2001 : Item.Lotto = "L2001" : Item.CodBilanciaLotto = "B7"
            Dim Row = Dt.NewRow()
            Righe.Item2DataRow(Item, Row, Units, Units)
            Assert.Equal({"PZ", "CT"}, {Row(R.TableField_SiglaUnitaMisura).ToString, Row(R.TableField_SiglaUnitaMisuraAcq).ToString})
            Assert.Equal(0.042D, CDec(Row(R.TableField_CostoUnitarioNettoSconti)))
            Assert.False(CBool(Row(R.TableField_FLStampaEtichettaScaffale)))
            Dt.Rows.Add(Row)
            Assert.Equal(18D, CDec(Row(R.TableField_ImportoRigaOrdine)))
            ' Without a second argument, the header ID is taken from the row; with B.ID passed,
            ' that ID is used instead.
            Dim Back = Righe.DataRow2Item(Row)
            Assert.Equal({4L, 2001L, A.ID}, {Back.NumRiga, Back.IDLotto, Back.IDDocAcqTestata})
            Assert.Equal({"L2001", "B7"}, {Back.Lotto, Back.CodBilanciaLotto})
            Assert.Equal(Item.Quantita, Back.Quantita)
            Assert.Equal(B.ID, Righe.DataRow2Item(Row, B.ID).IDDocAcqTestata)
        End Using
    End Sub

    <Fact>
    Public Sub Righe_CheckItem_And_CodArtFornOK()
        Using Righe As New R()
            Righe.InitDBConn(F.DBParams)
            ' F-2001 of supplier 2001 belongs to article 2001.
            Assert.True(Righe.CodArtFornOK(2001, 2001, "F-2001"))
            ' The cases fix the argument order as supplier, article, code. The code is refused
            ' only for another article of the supplier that owns it. For supplier 2002, which
            ' lacks the code, or for a code no supplier has, any article passes.
            Assert.False(Righe.CodArtFornOK(2001, 2002, "F-2001"))
            Assert.True(Righe.CodArtFornOK(2002, 2002, "F-2001"))
            Assert.True(Righe.CodArtFornOK(2001, 2002, "NUOVO"))

            Dim Base = NewRiga(-1, 1, 1, 0, 1), x As R.DocAcqRiga
            Base.CodArtForn = "F-2001" : Base.PezziCartone = 6
            Assert.Equal(R.CheckItemResult.OK, Righe.CheckItem(Base, H.Tipo.DDT))
            ' F-2001 belongs to article 2001, so moving the row to article 2002 gives
            ' CodArtFornAssociato; with a blank code the check passes.
            x = Base : x.IDArt = 2002 : Assert.Equal(R.CheckItemResult.CodArtFornAssociato, Righe.CheckItem(x, H.Tipo.DDT))
            x.CodArtForn = "" : Assert.Equal(R.CheckItemResult.OK, Righe.CheckItem(x, H.Tipo.DDT))
            ' Zero pieces per carton is an error for a DDT but passes for ScartiRotture and
            ' CorrezioneGiacenze.
            x = Base : x.PezziCartone = 0 : Assert.Equal(R.CheckItemResult.PezziCartoneValoreErrato, Righe.CheckItem(x, H.Tipo.DDT))
            Assert.Equal(R.CheckItemResult.OK, Righe.CheckItem(x, H.Tipo.ScartiRotture))
            Assert.Equal(R.CheckItemResult.OK, Righe.CheckItem(x, H.Tipo.CorrezioneGiacenze))
            ' Only a zero quantity is refused; -1 passes.
            x = Base : x.Quantita = 0 : Assert.Equal(R.CheckItemResult.QuantitaValoreErrato, Righe.CheckItem(x, H.Tipo.DDT))
            x.Quantita = -1 : Assert.Equal(R.CheckItemResult.OK, Righe.CheckItem(x, H.Tipo.DDT))
            ' True as third argument makes QtaMisura required: Base has 0 and fails, and 1.5
            ' passes.
            x = Base : Assert.Equal(R.CheckItemResult.QtaMisuraValoreErrato, Righe.CheckItem(x, H.Tipo.DDT, True))
            x.QtaMisura = 1.5D : Assert.Equal(R.CheckItemResult.OK, Righe.CheckItem(x, H.Tipo.DDT, True))
            ' Any negative net cost, even -0.01, is refused; zero passes.
            x = Base : x.CostoNettoSconti = -0.01D : Assert.Equal(R.CheckItemResult.CostoNegativo, Righe.CheckItem(x, H.Tipo.DDT))
            x.CostoNettoSconti = 0 : Assert.Equal(R.CheckItemResult.OK, Righe.CheckItem(x, H.Tipo.DDT))
        End Using
    End Sub

End Class
