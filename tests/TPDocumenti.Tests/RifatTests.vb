Imports System.Data.SqlClient

''' <summary>Reinvoice documents: headers, rows and VAT summary rows through their classes.</summary>
<Collection("db")>
Public Class RifatTests
    Private ReadOnly F As DbFixture
    ''' <summary>
    ''' Every lookup row these tests need uses the ID 4001, so one loop can delete and reinsert each
    ''' of them with the same parameter, and every document stays inside the 4000–4999 point-of-sale
    ''' range that the constructor clears.
    ''' </summary>
    Private Const PV As Integer = 4001, Forn As Integer = 4001, Cli As Integer = 4001
    Private Const UM As Integer = 4001, IVA As Integer = 4001, Art As Integer = 4001

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this setup runs before every test. Clearing
    ''' all headers in the range first gives the numbering test an empty sequence, so the first
    ''' invoice it adds gets "1".
    ''' </summary>
    Public Sub New(F As DbFixture)
        Me.F = F
        F.Exec("DELETE FROM DocRifatTestata WHERE IDPV BETWEEN 4000 AND 4999")
        F.Exec("DELETE FROM DocAcqTestata WHERE IDPV BETWEEN 4000 AND 4999")
        ' The queries come in DELETE/INSERT pairs, and each one runs with @p0 = 4001. Deleting
        ' before inserting means a rerun never hits an existing key. The VAT code '22R' at rate 22
        ' is the one NewRiga copies into rows. The article's CodTipoVendArt 2 is the value
        ' DataRow2Item is later expected to return.
        For Each Q In {"DELETE FROM PuntiVendita WHERE IDPV = @p0", "INSERT INTO PuntiVendita (IDPV, Codice, Descrizione) VALUES (@p0, 'PV4001', 'Punto 4001')",
                         "DELETE FROM Fornitori WHERE IDFornitore = @p0", "INSERT INTO Fornitori (IDFornitore, Codice, RagioneSociale) VALUES (@p0, 'F4001', 'Fornitore 4001')",
                         "DELETE FROM ClientiFatt WHERE IDClienteFatt = @p0", "INSERT INTO ClientiFatt (IDClienteFatt, RagioneSociale) VALUES (@p0, 'Cliente 4001')",
                         "DELETE FROM UnitaMisura WHERE IDUnitaMisura = @p0", "INSERT INTO UnitaMisura (IDUnitaMisura, Sigla) VALUES (@p0, 'PZ4')",
                         "DELETE FROM AliquoteIVA WHERE IDAliquotaIVA = @p0", "INSERT INTO AliquoteIVA (IDAliquotaIVA, Codice, Aliquota) VALUES (@p0, '22R', 22)",
                         "DELETE FROM Articoli WHERE IDArt = @p0", "INSERT INTO Articoli (IDArt, CodArt, Descrizione, CodTipoVendArt) VALUES (@p0, 'R4001', 'Articolo 4001', 2)"}
            F.Exec(Q, 4001)
        Next
    End Sub

    ''' <summary>
    ''' Fills a defaulted header with the fixed lookup IDs and amounts of 100 + 22, so list rows
    ''' show a Totale of 122. AddItem then stores it. Tests read Doc.ID, Doc.TimeStamp and
    ''' Doc.Numero from the returned object, so AddItem writes the new identity, the row version and
    ''' any assigned number back into it.
    ''' </summary>
    Private Function NewDoc(Docs As DocRifatTestate, CodTipo As DocRifatTestate.Tipo, Numero As String, Data As Date,
                            Optional Suffisso As String = "") As DocRifatTestate.DocRifatTestata
        Dim Doc As New DocRifatTestate.DocRifatTestata
        Doc.SetDefault()
        Doc.IDPV = PV : Doc.IDFornitore = Forn : Doc.IDClienteFatt = Cli : Doc.IDSchemaPagClienteFatt = 1
        Doc.CodTipo = CodTipo : Doc.Numero = Numero : Doc.Data = Data : Doc.Suffisso = Suffisso
        Doc.Imponibile = 100D : Doc.Imposta = 22D : Doc.Nota = "prima"
        Docs.AddItem(Doc)
        Return Doc
    End Function

    ''' <summary>
    ''' A row with IDRif = -1 carries no reference, and NumRigaRif is then -1 too. Any other IDRif
    ''' points at row 1 of that document. Imponibile 10 and Imposta 2.2 are fixed, so the list's
    ''' Totale reads 12.2 whatever Quantita holds.
    ''' </summary>
    Private Function NewRiga(Righe As DocRifatRighe, IDDoc As Long, NumRiga As Integer, Optional IDRif As Long = -1) As DocRifatRighe.DocRifatRiga
        Dim Riga As New DocRifatRighe.DocRifatRiga
        Riga.SetDefault()
        Riga.IDDocRifatTestata = IDDoc : Riga.NumRiga = NumRiga : Riga.IDArt = Art : Riga.Descrizione = "riga"
        Riga.IDUnitaMisura = UM : Riga.CodAliquotaIVA = "22R" : Riga.AliquotaIVA = 22D : Riga.Prezzo = 5D
        Riga.ScontoPerc = "10+5" : Riga.PrezzoNetto = 5D : Riga.Quantita = 2D : Riga.Imponibile = 10D : Riga.Imposta = 2.2D
        Riga.IDDocRifatTestataRif = IDRif : Riga.NumRigaRif = If(IDRif = -1, -1, 1)
        Righe.AddItem(Riga)
        Return Riga
    End Function

    <Fact>
    Public Sub Testata_AddGetUpdDel_StaleRefusedAndRowsGoWithIt()
        Using Docs As New DocRifatTestate(F.DBParams), Righe As New DocRifatRighe(F.DBParams)
            Dim Doc = NewDoc(Docs, DocRifatTestate.Tipo.DDT, "D12", #3/4/2024#)
            Assert.True(Doc.ID > 0)
            ' The row exists only so that deleting the header can be seen to remove it as well.
            NewRiga(Righe, Doc.ID, 1)

            Dim Letto = Docs.GetItem(Doc.ID)
            ' GetItem fills DescrTipo and the transmission description from the stored codes. A
            ' new header reads back as not transmitted, using the state enum that DocVendTestate
            ' shares.
            Assert.Equal({"D12", "prima", "DDT", "Non trasmessa"}, {Letto.Numero, Letto.Nota, Letto.DescrTipo, Letto.FatturaPA_DescrStatoTrasm})
            Assert.Equal(#3/4/2024#, Letto.Data)
            ' 100 + 22 checks that both amounts round-trip.
            Assert.Equal(122D, Letto.Imponibile + Letto.Imposta)
            Assert.Equal(DocVendTestate.FatturaPA_StatoTrasm.NonTrasmessa, Letto.FatturaPA_CodStatoTrasm)
            ' The row version read back equals the one AddItem wrote into Doc, which is what makes
            ' Doc stale after the update below.
            Assert.Equal(Doc.TimeStamp, Letto.TimeStamp)

            Letto.Nota = "dopo"
            Docs.UpdItem(Letto)
            Assert.Equal("dopo", Docs.GetItem(Doc.ID).Nota)
            ' Doc still holds the timestamp of the insert: update and delete are refused, nothing changes.
            Doc.Nota = "vecchia"
            Assert.Throws(Of SqlException)(Sub() Docs.UpdItem(Doc))
            Assert.Throws(Of SqlException)(Sub() Docs.DelItem(Doc))
            Assert.Equal("dopo", Docs.GetItem(Doc.ID).Nota)

            Docs.DelItem(Letto)
            ' A missing ID does not return Nothing or throw: GetItem returns an item whose ID is
            ' -1.
            Assert.Equal(-1L, Docs.GetItem(Doc.ID).ID)
            ' Deleting the header removed the row added above.
            Assert.Equal(0, Righe.ItemList(, "IDDocRifatTestata = " & Doc.ID).Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' The invoice numbering starts over for each point of sale, year and suffix. A blank, "-1" or
    ''' Nothing number is assigned as the highest number so far plus one, while an explicit number
    ''' is kept. Trace: 1, 2, then 1 for a document in the next year, then 3 back in the first year,
    ''' 1 under suffix "B", an explicit 50, then 51. DDT numbers are never assigned, so a blank DDT
    ''' stays blank.
    ''' </summary>
    <Fact>
    Public Sub Testata_FatturaDiffNumberedByPvYearAndSuffix_DdtKeepsItsNumber()
        Using Docs As New DocRifatTestate(F.DBParams)
            Assert.Equal("1", NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, "", #1/10/2024#).Numero)
            Dim Seconda = NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, "-1", #2/10/2024#)
            Assert.Equal("2", Seconda.Numero)
            ' GetNumeroDocTestata returns the stored number as a Long, 2 here.
            Assert.Equal(2L, Docs.GetNumeroDocTestata(Seconda.ID))
            Assert.Equal("1", NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, "", #1/10/2025#).Numero)
            Assert.Equal("3", NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, Nothing, #3/10/2024#).Numero)
            Assert.Equal("1", NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, "", #3/10/2024#, "B").Numero)
            Assert.Equal("50", NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, "50", #3/11/2024#).Numero)
            Assert.Equal("51", NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, "", #3/12/2024#).Numero)
            Assert.Equal("77", NewDoc(Docs, DocRifatTestate.Tipo.DDT, "77", #3/10/2024#).Numero)
            Dim Ddt = NewDoc(Docs, DocRifatTestate.Tipo.DDT, "", #3/10/2024#)
            Assert.Equal("", Docs.GetItem(Ddt.ID).Numero)
        End Using
    End Sub

    ''' <summary>
    ''' CheckItem reports only the first failing check, in a fixed order. Each call fixes one more
    ''' field, so the list records the order: number (when required), type, date, point of sale,
    ''' invoice customer, supplier, payment scheme, Imponibile limit, Imposta limit, then OK.
    ''' </summary>
    <Fact>
    Public Sub Testata_CheckItem_FirstFailureInOrder()
        Using Docs As New DocRifatTestate(F.DBParams)
            Dim Doc As New DocRifatTestate.DocRifatTestata
            Doc.SetDefault()
            Dim Results As New List(Of DocRifatTestate.CheckItemResult)
            ' The lambda reads Doc at each call, so every call checks the fields as they stand at
            ' that moment.
            Dim Check = Sub() Results.Add(Docs.CheckItem(Doc, True))
            Check()
            ' Tipo.Nessuno counts as no type, so it fails just as the default does.
            Doc.Numero = "1" : Doc.CodTipo = DocRifatTestate.Tipo.Nessuno : Check()
            Doc.CodTipo = DocRifatTestate.Tipo.FatturaDiff : Check()
            Doc.Data = #5/5/2024# : Check()
            Doc.IDPV = PV : Check()
            Doc.IDClienteFatt = Cli : Check()
            Doc.IDFornitore = Forn : Check()
            ' 10^13 for Imponibile and, below, 10^7 for Imposta are both rejected, so each limit
            ' lies below those values.
            Doc.IDSchemaPagClienteFatt = 1 : Doc.Imponibile = 10000000000000D : Check()
            Doc.Imponibile = 0 : Doc.Imposta = 10000000D : Check()
            Doc.Imposta = 0 : Check()
            Assert.Equal({DocRifatTestate.CheckItemResult.NumeroDocumentoObbligatorio, DocRifatTestate.CheckItemResult.TipoObbligatorio,
                          DocRifatTestate.CheckItemResult.DataObbligatoria, DocRifatTestate.CheckItemResult.PuntoVenditaObbligatorio,
                          DocRifatTestate.CheckItemResult.ClienteFattObbligatorio, DocRifatTestate.CheckItemResult.FornitoreObbligatorio,
                          DocRifatTestate.CheckItemResult.ModalitaPagamentoObbligatoria, DocRifatTestate.CheckItemResult.ImponibileOltreLimite,
                          DocRifatTestate.CheckItemResult.ImpostaOltreLimite, DocRifatTestate.CheckItemResult.OK}, Results)
            ' Without NumDocRequired a blank number passes; a DDT needs no payment scheme.
            Doc.Numero = "" : Doc.CodTipo = DocRifatTestate.Tipo.DDT : Doc.IDSchemaPagClienteFatt = -1
            Assert.Equal(DocRifatTestate.CheckItemResult.OK, Docs.CheckItem(Doc, False))
        End Using
    End Sub

    <Fact>
    Public Sub Testata_ItemListAddsTotale_PagesFilterAndSortTheTable()
        Using Docs As New DocRifatTestate(F.DBParams)
            ' The index passed to Select adds i days, so D1 is the oldest and D3 the newest. IDs
            ' are kept as strings because GetPageIDs returns strings.
            Dim IDs = {"D1", "D2", "D3"}.Select(Function(n, i) NewDoc(Docs, DocRifatTestate.Tipo.DDT, n, #6/1/2024#.AddDays(i)).ID.ToString).ToArray
            Dim Filtro = "IDPV = " & PV
            Dim DT = Docs.ItemList(, Filtro, "Numero")
            Assert.Equal(3, DT.Rows.Count)
            Assert.Equal("IDDocRifatTestata", DT.PrimaryKey.Single.ColumnName)
            ' The full list adds a Totale column (Imponibile + Imposta = 122) and joins the
            ' point-of-sale code, supplier name and customer name. Asking for named columns leaves
            ' Totale out.
            Assert.Equal({122D, "PV4001", "Fornitore 4001", "Cliente 4001"}, {DT.Rows(0)("Totale"), DT.Rows(0)("CodPV"), DT.Rows(0)("DescrFornitore"), DT.Rows(0)("ClienteFattRagioneSociale")})
            Assert.False(Docs.ItemList({"IDDocRifatTestata", "Imponibile"}, Filtro).Columns.Contains("Totale"))

            ' Three rows at page size 2 give 2 pages. A filter that matches nothing gives 0 pages,
            ' not 1.
            Assert.Equal(2, Docs.GetPageCount(2, Filtro))
            Assert.Equal(0, Docs.GetPageCount(2, "IDPV = -4001"))
            ' With no sort, page 1 returns D3 then D2. Date and ID both rise together here, so
            ' this test cannot tell which of the two decides the order. With an explicit Numero
            ' sort, page 2 holds only D3, and a page past the end is empty.
            Assert.Equal({IDs(2), IDs(1)}, Docs.GetPageIDs(1, 2, Filtro))
            Assert.Equal({IDs(2)}, Docs.GetPageIDs(2, 2, Filtro, "Numero"))
            Assert.Empty(Docs.GetPageIDs(3, 2, Filtro))
        End Using
    End Sub

    <Fact>
    Public Sub Testata_FatturaPA_TransmissionStates()
        Using Docs As New DocRifatTestate(F.DBParams)
            Dim ID = NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, "", #7/1/2024#).ID
            ' Rereads the header each time and joins the numeric state (format "D"), the two
            ' progressive numbers, the SDI identifier, the note and the state description into one
            ' comparable string.
            Dim Stato = Function()
                            Dim d = Docs.GetItem(ID)
                            Return String.Join("|", d.FatturaPA_CodStatoTrasm.ToString("D"), d.FatturaPA_ProgressivoInvio, d.FatturaPA_ProgressivoPortale,
                                               d.FatturaPA_IdentificativoSDI, d.FatturaPA_NoteTrasm, d.FatturaPA_DescrStatoTrasm)
                        End Function
            ' Each setter changes only its own fields. Setting the SDI error, warning or OK keeps
            ' both progressive numbers. A Nothing note reads back empty. A validation error with
            ' an empty message stores a fixed text and keeps the earlier SDI identifier.
            ' ImpostaDaTrasmettere clears every field.
            Docs.FatturaPA_SetInfoTrasmissione(ID, DocVendTestate.FatturaPA_StatoTrasm.Trasmesso, "00012")
            Docs.FatturaPA_SetInfoPortale(ID, "1F2024")
            Assert.Equal("998|00012|1F2024|||Trasmesso", Stato())
            Docs.FatturaPA_SetErroreSDI(ID, "SDI1", "l'errore")
            Assert.Equal("2|00012|1F2024|SDI1|l'errore|Errore", Stato())
            Docs.FatturaPA_SetWarningSDI(ID, "SDI2", Nothing)
            Assert.Equal("3|00012|1F2024|SDI2||Warning", Stato())
            Docs.FatturaPA_SetTrasmOK(ID, "SDI3", "ok")
            Assert.Equal("1|00012|1F2024|SDI3|ok|OK", Stato())
            Docs.FatturaPA_SetErroreValidazione(ID, "")
            Assert.Equal("2|00012|1F2024|SDI3|Errore Validazione File XML|Errore", Stato())
            Docs.FatturaPA_ImpostaDaTrasmettere(ID)
            Assert.Equal("999|||||Da trasmettere", Stato())
        End Using
    End Sub

    ''' <summary>
    ''' CheckDocRif marks a referenced document once and records which invoice imported it.
    ''' IDsDocRif lists the referenced IDs in row order, whether they belong to reinvoice or
    ''' purchase headers. CheckDocRifConsistence clears the mark only when no row refers to the
    ''' document any more.
    ''' </summary>
    <Fact>
    Public Sub Testata_CheckDocRif_SetsOnce_ConsistenceClearsWhenNoLongerReferenced()
        Using Docs As New DocRifatTestate(F.DBParams), Righe As New DocRifatRighe(F.DBParams)
            Dim Ddt = NewDoc(Docs, DocRifatTestate.Tipo.DDT, "D5", #8/1/2024#)
            Dim Fattura = NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, "", #8/2/2024#)
            ' The purchase header is inserted by SQL with FLIsDocRif already set to 1, so only the
            ' consistency check can clear it.
            F.Exec("INSERT INTO DocAcqTestata (IDPV, IDFornitore, Data, DataMov, FLIsDocRif) VALUES (@p0, @p1, '20240801', '20240801', 1)", PV, Forn)
            ' The constructor emptied this point of sale, so MAX returns the row just inserted.
            ' The row stores that ID plus the same constant that AcqIsDocRif subtracts to find the
            ' row again.
            Dim IDAcq = 999000000000000000 + CLng(F.Scalar("SELECT MAX(IDDocAcqTestata) FROM DocAcqTestata WHERE IDPV = @p0", PV))
            NewRiga(Righe, Fattura.ID, 1, Ddt.ID)
            NewRiga(Righe, Fattura.ID, 2, IDAcq)
            Assert.True(Docs.CheckDocRif(Ddt.ID))
            ' The second call returns False because the document is already marked.
            Assert.False(Docs.CheckDocRif(Ddt.ID))
            Dim LettoDdt = Docs.GetItem(Ddt.ID)
            Assert.True(LettoDdt.IsDocRif)
            Assert.Equal(Fattura.ID, LettoDdt.IDDocRifatTestataImport)
            Dim IDsDocRif = Docs.GetItem(Fattura.ID).IDsDocRif
            Assert.Equal({Ddt.ID.ToString, IDAcq.ToString}, IDsDocRif)

            ' Still referenced: the flag stays; once the rows are gone it is cleared.
            Dim AcqIsDocRif = Function() CBool(F.Scalar("SELECT FLIsDocRif FROM DocAcqTestata WHERE IDDocAcqTestata = @p0", IDAcq - 999000000000000000))
            ' Rows in the invoice still point at both documents, so both flags stay set.
            Docs.CheckDocRifConsistence(IDsDocRif)
            Assert.True(Docs.GetItem(Ddt.ID).IsDocRif)
            Assert.True(AcqIsDocRif())
            Righe.ClearAllRows(Fattura.ID)
            Docs.CheckDocRifConsistence(IDsDocRif)
            LettoDdt = Docs.GetItem(Ddt.ID)
            Assert.False(LettoDdt.IsDocRif)
            Assert.False(AcqIsDocRif())
            ' Clearing the mark also resets the importing invoice's ID to -1.
            Assert.Equal(-1L, LettoDdt.IDDocRifatTestataImport)
            ' Nothing and an empty array do nothing; an entry that is no number stops the check.
            Docs.CheckDocRifConsistence(Nothing)
            Docs.CheckDocRifConsistence({})
            Assert.Throws(Of FormatException)(Sub() Docs.CheckDocRifConsistence({Ddt.ID.ToString, "x"}))
        End Using
    End Sub

    <Fact>
    Public Sub Righe_AddGetUpdDelList_ReferenceKeptAndStaleRefused()
        Using Docs As New DocRifatTestate(F.DBParams), Righe As New DocRifatRighe(F.DBParams)
            Dim Ddt = NewDoc(Docs, DocRifatTestate.Tipo.DDT, "D9", #9/1/2024#)
            Dim IDDoc = NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, "", #9/2/2024#).ID
            Dim Riga = NewRiga(Righe, IDDoc, 1, Ddt.ID)
            NewRiga(Righe, IDDoc, 2)
            ' Both rows carry article R4001, and 1 is returned. An unknown code gives -1.
            Assert.Equal(1, Righe.GetNumRiga(IDDoc, "R4001"))
            Assert.Equal(-1, Righe.GetNumRiga(IDDoc, "nessuno"))

            Dim Letta = Righe.GetItem(IDDoc, 1)
            Assert.Equal({"riga", "10+5", "22R"}, {Letta.Descrizione, Letta.ScontoPerc, Letta.CodAliquotaIVA})
            Assert.Equal({Ddt.ID, 1L}, {Letta.IDDocRifatTestataRif, CLng(Letta.NumRigaRif)})
            Assert.Equal(Riga.TimeStamp, Letta.TimeStamp)
            Letta.Quantita = 3D
            Righe.UpdItem(Letta)
            Dim Riletta = Righe.GetItem(IDDoc, 1)
            Assert.Equal({3D, Ddt.ID}, {Riletta.Quantita, Riletta.IDDocRifatTestataRif})
            ' UpdItem wrote the new row version back into Letta, so it matches the reread. Riga
            ' keeps the insert's version and is refused.
            Assert.Equal(Letta.TimeStamp, Riletta.TimeStamp)
            Assert.Throws(Of SqlException)(Sub() Righe.UpdItem(Riga))
            Assert.Throws(Of SqlException)(Sub() Righe.DelItem(Riga))

            ' The list is keyed by header and row number, is named DocRifatRighe, and joins the
            ' article code and unit symbol. Totale is still 12.2 (10 + 2.2) after the quantity
            ' became 3.
            Dim DT = Righe.ItemList(, "IDDocRifatTestata = " & IDDoc, "NumRiga")
            Assert.Equal({"IDDocRifatTestata", "NumRiga"}, DT.PrimaryKey.Select(Function(c) c.ColumnName))
            Dim R0 = DT.Rows(0)
            Assert.Equal("DocRifatRighe|R4001|PZ4", String.Join("|", DT.TableName, R0("CodArt"), R0("SiglaUnitaMisura")))
            Assert.Equal({12.2D, 3D}, {CDec(R0("Totale")), CDec(R0("Quantita"))})
            ' DataRow2Item rebuilds an item from a grid row, taking TimeStampCol as the row
            ' version and CodTipoVendArt from the joined article. That is why the update that
            ' follows is accepted.
            Dim DaGriglia = DocRifatRighe.DataRow2Item(R0, IDDoc)
            Assert.Equal(2S, CShort(DaGriglia.CodTipoVendArt))
            Assert.Equal(R0("TimeStampCol"), DaGriglia.TimeStamp)
            DaGriglia.Nota = "da griglia"
            Righe.UpdItem(DaGriglia)
            Assert.Equal("da griglia", Righe.GetItem(IDDoc, 1).Nota)

            Righe.DelItem(Righe.GetItem(IDDoc, 2))
            ' A missing row comes back with NumRiga -1.
            Assert.Equal(-1, Righe.GetItem(IDDoc, 2).NumRiga)
            Righe.ClearAllRows(IDDoc)
            Assert.Equal(0, Righe.ItemList({"NumRiga"}, "IDDocRifatTestata = " & IDDoc).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Righe_CheckItem_AndItem2DataRowLooksUpCodes()
        Using Righe As New DocRifatRighe(F.DBParams)
            Dim Riga As New DocRifatRighe.DocRifatRiga
            Riga.SetDefault()
            ' A defaulted row fails first on quantity. Once Quantita is -1 the next failure is the
            ' missing unit. An AliquotaIVA of -1 is rejected and 0 is accepted.
            Dim Results As New List(Of DocRifatRighe.CheckItemResult) From {Righe.CheckItem(Riga)}
            Riga.Quantita = -1D : Results.Add(Righe.CheckItem(Riga))
            Riga.IDUnitaMisura = UM : Riga.AliquotaIVA = -1D : Results.Add(Righe.CheckItem(Riga))
            Riga.AliquotaIVA = 0D : Results.Add(Righe.CheckItem(Riga))
            Assert.Equal({DocRifatRighe.CheckItemResult.QuantitaValoreErrata, DocRifatRighe.CheckItemResult.UnitaMisuraObbligatoria,
                          DocRifatRighe.CheckItemResult.AliquotaIVAErrata, DocRifatRighe.CheckItemResult.OK}, Results)

            ' In-memory lookup tables stand in for the database. The unit table has a primary key
            ' so it can be searched by ID. The rate table maps 22.5 to "22R", although the
            ' database row for that code holds 22.
            Dim Unita As New DataTable
            Unita.Columns.Add("IDUnitaMisura", GetType(Integer)) : Unita.Columns.Add("Sigla", GetType(String))
            Unita.PrimaryKey = {Unita.Columns(0)}
            Unita.Rows.Add(UM, "PZ4")
            Dim Aliquote As New DataTable
            Aliquote.Columns.Add("Codice", GetType(String)) : Aliquote.Columns.Add("Aliquota", GetType(Decimal))
            Aliquote.Rows.Add("10R", 10D) : Aliquote.Rows.Add("22R", 22.5D)
            ' A filter that matches nothing yields an empty table with the list's columns, so
            ' NewRow has every column Item2DataRow fills.
            Dim DT = Righe.ItemList(, "1 = 0")
            Dim Row = DT.NewRow
            ' With the item's VAT code at its default, the code is taken from the rate table by
            ' matching 22.5. Totale is 10 + 2.25 = 12.25, and OmaggioRivalsaIVA is written as
            ' CodOmaggio 2.
            Riga.AliquotaIVA = 22.5D : Riga.Imponibile = 10D : Riga.Imposta = 2.25D : Riga.NumRiga = 1
            Riga.TipoOmaggio = DocRifatRighe.TipoOmaggio.OmaggioRivalsaIVA
            DocRifatRighe.Item2DataRow(Riga, Row, Unita, Aliquote)
            Assert.Equal("22R|PZ4", String.Join("|", Row("CodAliquotaIVA"), Row("SiglaUnitaMisura")))
            Assert.Equal({12.25D, 2D}, {CDec(Row("Totale")), CDec(Row("CodOmaggio"))})
            ' An item code of "X" is written as it stands instead of the looked-up one. Unit -1
            ' finds no row, so the symbol is left empty.
            Riga.IDUnitaMisura = -1 : Riga.CodAliquotaIVA = "X"
            DocRifatRighe.Item2DataRow(Riga, Row, Unita, Aliquote)
            Assert.Equal("X|", String.Join("|", Row("CodAliquotaIVA"), Row("SiglaUnitaMisura")))
        End Using
    End Sub

    <Fact>
    Public Sub RiepiloghiIVA_AddListClear()
        Using Docs As New DocRifatTestate(F.DBParams), Riepiloghi As New DocRifatRiepiloghiIVA(F.DBParams)
            Dim IDDoc = NewDoc(Docs, DocRifatTestate.Tipo.FatturaDiff, "", #10/1/2024#).ID
            Dim Riep As New DocRifatRiepiloghiIVA.DocRifatRiepilogoIVA
            Riep.SetDefault()
            Riep.IDDocRifatTestata = IDDoc : Riep.IDAliquotaIVA = IVA : Riep.Imponibile = 100D : Riep.Imposta = 22D
            Riepiloghi.AddItem(Riep)
            ' AddItem writes the row version back into the summary object.
            Assert.NotNull(Riep.TimeStamp)
            Dim DT = Riepiloghi.ItemList(, "IDDocRifatTestata = " & IDDoc)
            ' Summaries are keyed by header and VAT rate ID. Aliquota is joined from AliquoteIVA
            ' and reads 22, as inserted in the constructor.
            Assert.Equal({"IDDocRifatTestata", "IDAliquotaIVA"}, DT.PrimaryKey.Select(Function(c) c.ColumnName))
            Assert.Equal({100D, 22D, 22D}, {CDec(DT.Rows(0)("Imponibile")), CDec(DT.Rows(0)("Imposta")), CDec(DT.Rows(0)("Aliquota"))})
            Riepiloghi.ClearAllRows(IDDoc)
            Assert.Equal(0, Riepiloghi.ItemList({"IDAliquotaIVA"}, "IDDocRifatTestata = " & IDDoc).Rows.Count)
        End Using
    End Sub

End Class
