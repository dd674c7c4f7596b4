Imports System.Data.SqlClient

<Collection("db")>
Public Class ScontriniTests
    ''' <summary>
    ''' The fixture is shared by the "db" collection and supplies DBParams plus Exec for raw SQL.
    ''' </summary>
    Private ReadOnly F As DbFixture
    Public Sub New(F As DbFixture)
        Me.F = F
    End Sub

    ''' <summary>
    ''' Every receipt goes to this point of sale, so Reset can clear the 6000–6999 range without
    ''' touching other data.
    ''' </summary>
    Private Const PV As Integer = 6001

    ''' <summary>
    ''' Reset is called at the start of each test rather than in the constructor. Receipts are
    ''' deleted before the lookup rows are replaced. Registers 6001 and 6002 both belong to the
    ''' point of sale, while register 6003 is never inserted.
    ''' </summary>
    Private Sub Reset()
        F.Exec("DELETE FROM Scontrino WHERE IDPV BETWEEN 6000 AND 6999")
        F.Exec("DELETE FROM PuntiVendita WHERE IDPV = @p0", PV)
        F.Exec("INSERT INTO PuntiVendita (IDPV, Codice, Descrizione) VALUES (@p0, 'PV6001', 'Negozio Casse')", PV)
        F.Exec("DELETE FROM RegistratoriCassa WHERE IDRegCassa IN (6001, 6002)")
        F.Exec("INSERT INTO RegistratoriCassa (IDRegCassa, IDPV, Codice) VALUES (6001, @p0, 'C01'), (6002, @p0, 'C02')", PV)
        F.Exec("DELETE FROM OperatoriRegCassa WHERE IDOperatoreRegCassa = 6001")
        F.Exec("INSERT INTO OperatoriRegCassa (IDOperatoreRegCassa, Codice, Nome) VALUES (6001, 'OP1', 'Anna')")
        F.Exec("DELETE FROM RepartiCassa WHERE IDRepartoCassa = 6001")
        F.Exec("INSERT INTO RepartiCassa (IDRepartoCassa, Codice, Descrizione) VALUES (6001, 10, 'Alimentari')")
        F.Exec("DELETE FROM Articoli WHERE IDArt = 6001")
        F.Exec("INSERT INTO Articoli (IDArt, CodArt, Descrizione) VALUES (6001, 'A6001', 'Pane')")
    End Sub

    ''' <summary>
    ''' Adds a valid sale by default. NumFiscale is NumTrans + 100, so transaction 9 has fiscal
    ''' number 109. Fine is 40 seconds after Inizio. AddItem writes the ID and row version back into
    ''' the returned item.
    ''' </summary>
    Private Shared Function Add(S As Scontrini, RegCassa As Integer, NumTrans As Integer, Inizio As Date, Totale As Decimal,
                                Optional Tipo As Scontrini.Tipo = Scontrini.Tipo.Vendita,
                                Optional Stato As Scontrini.Stato = Scontrini.Stato.Valido) As Scontrini.Scontrino
        Dim Item As New Scontrini.Scontrino
        Item.SetDefault()
        Item.CodTipo = Tipo : Item.CodStato = Stato
        Item.IDPV = PV : Item.IDRegCassa = RegCassa : Item.IDOperatoreRegCassa = 6001
        Item.NumTransazione = NumTrans : Item.NumFiscale = NumTrans + 100
        Item.Inizio = Inizio : Item.Fine = Inizio.AddSeconds(40)
        Item.Totale = Totale : Item.NumPezzi = 1 : Item.Elaborato = True
        S.AddItem(Item)
        Return Item
    End Function

    ''' <summary>
    ''' Each line costs 4.5 at VAT 4 in department 6001. Only the code is given, and the list later
    ''' shows an IDArt of 6001 for "A6001" and -1 for an unknown code.
    ''' </summary>
    Private Shared Function AddRiga(D As ScontriniDettaglio, IDScontrino As Long, NumRiga As Integer, Codice As String,
                                    Optional Tipo As ScontriniDettaglio.Tipo = ScontriniDettaglio.Tipo.Vendita,
                                    Optional Stato As ScontriniDettaglio.Stato = ScontriniDettaglio.Stato.Valido) As ScontriniDettaglio.ScontrinoDettaglio
        Dim Riga As New ScontriniDettaglio.ScontrinoDettaglio
        Riga.SetDefault()
        Riga.IDScontrino = IDScontrino : Riga.NumRiga = NumRiga
        Riga.CodTipo = Tipo : Riga.CodStato = Stato
        Riga.Codice = Codice : Riga.Descrizione = "Art. " & Codice
        Riga.Importo = 4.5D : Riga.AliquotaIVA = 4D : Riga.Quantita = 1 : Riga.IDRepartoCassa = 6001
        D.AddItem(Riga)
        Return Riga
    End Function

    <Fact>
    Public Sub Scontrino_AddGetUpdDel()
        Reset()
        Using S As New Scontrini(F.DBParams), D As New ScontriniDettaglio(F.DBParams)
            ' The 250 milliseconds check that Inizio round-trips to the millisecond.
            Dim Inizio = New Date(2031, 1, 10, 9, 30, 15, 250)
            Dim Item = Add(S, 6001, 41, Inizio, 12.5D)
            Assert.True(Item.ID > 0)
            Assert.NotNull(Item.TimeStamp)

            Dim Read = S.GetItem(Item.ID)
            Assert.Equal(Inizio, Read.Inizio)
            Assert.Equal(Inizio.AddSeconds(40), Read.Fine)
            Assert.Equal(12.5D, Read.Totale)
            Assert.Equal(41, Read.NumTransazione)
            Assert.Equal(141, Read.NumFiscale)
            Assert.True(Read.Elaborato)
            ' GetItem joins the codes of the point of sale, register and operator.
            Assert.Equal(("PV6001", "C01", "OP1"), (Read.CodPV, Read.CodRegCassa, Read.CodOperatoreRegCassa))
            ' A missing ID returns an item with ID -1.
            Assert.Equal(-1L, S.GetItem(-5).ID)

            Dim OldTS = Read.TimeStamp
            Read.Totale = 20D : Read.Elaborato = False : Read.CodTessera = "FID-9"
            S.UpdItem(Read)
            ' UpdItem refreshes Read.TimeStamp, so OldTS is now stale.
            Assert.NotEqual(OldTS, Read.TimeStamp)
            Dim Upd = S.GetItem(Item.ID)
            Assert.Equal((20D, False, "FID-9"), (Upd.Totale, Upd.Elaborato, Upd.CodTessera))

            ' A stale timestamp is refused on update and delete.
            Dim Stale = Read : Stale.TimeStamp = OldTS : Stale.Totale = 1D
            Assert.Throws(Of SqlException)(Sub() S.UpdItem(Stale))
            Assert.Throws(Of SqlException)(Sub() S.DelItem(Stale))
            ' Neither the stale update nor the stale delete changed the stored total.
            Assert.Equal(20D, S.GetItem(Item.ID).Totale)

            ' Deleting the receipt takes its lines with it.
            AddRiga(D, Item.ID, 1, "A6001")
            S.DelItem(Read)
            Assert.Equal(0, S.Count("IDScontrino = " & Item.ID))
            ' S.Count and D.Count take a SQL filter. Both reach 0, so the line went with the
            ' receipt.
            Assert.Equal(0, D.Count("IDScontrino = " & Item.ID))
        End Using
    End Sub

    <Fact>
    Public Sub Scontrino_Lookups()
        Reset()
        Using S As New Scontrini(F.DBParams)
            Dim Day = New Date(2031, 2, 3)
            Dim A = Add(S, 6001, 7, Day.AddHours(10).AddMilliseconds(250), 5D)
            Dim B = Add(S, 6001, 9, Day.AddHours(11), 5D)
            Dim Late = Add(S, 6001, 8, Day.AddHours(23).AddMinutes(59).AddSeconds(30), 5D)
            ' Receipts started now and yesterday test the lookup that searches from today on.
            Dim Oggi = Add(S, 6002, 7, Now, 5D)
            Add(S, 6002, 8, Now.AddDays(-1), 5D)

            ' That day, to its end.
            Assert.Equal(A.ID, S.TPTouch_GetItemID(PV, 6001, 7, Day))
            ' Late starts 30 seconds before midnight and is still found for that day.
            Assert.Equal(Late.ID, S.TPTouch_GetItemID(PV, 6001, 8, Day))
            Assert.Equal(-1L, S.TPTouch_GetItemID(PV, 6001, 7, Day.AddDays(1)))
            ' From today on.
            Assert.Equal(Oggi.ID, S.GetItemID(PV, 6002, 7))
            Assert.Equal(-1L, S.GetItemID(PV, 6002, 8))
            ' Start to the millisecond.
            Assert.Equal(A.ID, S.GetItemID(PV, 6001, 7, A.Inizio))
            ' The start must match to the millisecond: 10 ms later finds nothing.
            Assert.Equal(-1L, S.GetItemID(PV, 6001, 7, A.Inizio.AddMilliseconds(10)))
            ' Fiscal number and start to the second, with or without the transaction number.
            Assert.Equal(B.ID, S.GetItemID(PV, 6001, 109, -1, B.Inizio))
            Assert.Equal(B.ID, S.GetItemID(PV, 6001, 109, 9, B.Inizio))
            Assert.Equal(-1L, S.GetItemID(PV, 6001, 109, 10, B.Inizio))
            Assert.Equal(-1L, S.GetItemID(PV, 6001, 109, -1, B.Inizio.AddSeconds(1)))

            ' GetItemIDs applies the given filter and sort, and an unmatched filter gives an empty
            ' result.
            Assert.Equal({A.ID, B.ID, Late.ID}, S.GetItemIDs("IDRegCassa = 6001", "Inizio"))
            Assert.Empty(S.GetItemIDs("IDPV = -6001"))

            ' Next transaction number: the latest started + 1, 1 on a new register, back to 1 after 99999.
            Assert.Equal(9, S.GetNumTrans(6001))
            Assert.Equal(1, S.GetNumTrans(6003))
            Add(S, 6003, 99999, Day, 0D)
            ' After 99999 the count wraps to 1.
            Assert.Equal(1, S.GetNumTrans(6003))
        End Using
    End Sub

    <Fact>
    Public Sub Scontrino_ListPagesCount()
        Reset()
        Using S As New Scontrini(F.DBParams)
            Dim Day = New Date(2031, 3, 4)
            Dim A1 = Add(S, 6002, 1, Day.AddHours(9), 1D)
            Dim A2 = Add(S, 6001, 2, Day.AddHours(10), 2D)
            Dim A3 = Add(S, 6001, 3, Day.AddHours(11), 3D)
            Dim Filter = "IDPV = 6001"

            ' A1 starts first, at 9:00, on register C02, so it is row 0 when sorted by Inizio. The
            ' list also joins type, state and point-of-sale descriptions.
            Dim DT = S.ItemList(Nothing, Filter, "Inizio")
            Assert.Equal(3, DT.Rows.Count)
            Assert.Equal("IDScontrino", DT.PrimaryKey.Single().ColumnName)
            Assert.Equal({"C02", "Vendita", "Valido", "Negozio Casse"},
                         {"CodRegCassa", "DescrTipo", "DescrStato", "DescrPV"}.Select(Function(c) CStr(DT.Rows(0)(c))))
            ' Named columns plus an extra condition on Totale: only A2 and A3 exceed 1.
            Assert.Equal(2, S.ItemList({"IDScontrino", "Totale"}, Filter & " AND Totale > 1").Rows.Count)

            Assert.Equal(3, S.Count(Filter))
            ' Three receipts at page size 2 give 2 pages, and an empty filter gives 0.
            Assert.Equal(2, S.GetPageCount(2, Filter))
            Assert.Equal(0, S.GetPageCount(2, "IDPV = -6001"))
            ' By register, then newest first.
            Assert.Equal({A3.ID.ToString, A2.ID.ToString}, S.GetPageIDs(1, 2, Filter))
            Assert.Equal({A1.ID.ToString}, S.GetPageIDs(2, 2, Filter))
        End Using
    End Sub

    <Fact>
    Public Sub Scontrino_Figures()
        Reset()
        Using S As New Scontrini(F.DBParams), D As New ScontriniDettaglio(F.DBParams)
            Dim Day = New Date(2031, 4, 5)
            Dim V1 = Add(S, 6001, 1, Day.AddHours(9), 10D)
            AddRiga(D, V1.ID, 1, "A1") : AddRiga(D, V1.ID, 2, "A2")
            Dim V2 = Add(S, 6001, 2, Day.AddHours(10), 15.5D)
            AddRiga(D, V2.ID, 1, "A1")
            AddRiga(D, V2.ID, 2, "A3", Stato:=ScontriniDettaglio.Stato.Annullato)
            AddRiga(D, V2.ID, 3, "A4", Tipo:=ScontriniDettaglio.Tipo.Reso)
            Dim Ann = Add(S, 6001, 3, Day.AddHours(11), 7D, Stato:=Scontrini.Stato.Annullato)
            AddRiga(D, Ann.ID, 1, "A5")
            Add(S, 6001, 4, Day.AddHours(12), 100D, Tipo:=Scontrini.Tipo.AperturaCassiere)
            Add(S, 6001, 5, Day.AddDays(1).AddHours(9), 3D)

            ' Between two instants, by type and state.
            Assert.Equal(25.5D, S.ComputeTotal(Day, Day.AddHours(23), Scontrini.Tipo.Vendita, Scontrini.Stato.Valido))
            ' A start of 9:30 leaves out V1, which began at 9:00, leaving 15.5.
            Assert.Equal(15.5D, S.ComputeTotal(Day.AddHours(9).AddMinutes(30), Day.AddHours(23), Scontrini.Tipo.Vendita, Scontrini.Stato.Valido))
            Assert.Equal(7D, S.ComputeTotal(Day, Day.AddHours(23), Scontrini.Tipo.Vendita, Scontrini.Stato.Annullato))
            Assert.Equal(0D, S.ComputeTotal(Day.AddDays(5), Day.AddDays(6), Scontrini.Tipo.Vendita, Scontrini.Stato.Valido))
            ' Valid sales only, with a filter.
            Assert.Equal(28.5D, S.ComputeTotal("IDPV = 6001"))
            Assert.Equal(25.5D, S.ComputeTotal("IDPV = 6001 AND Inizio < '20310406'"))
            Assert.Equal(0D, S.ComputeTotal("IDPV = -6001"))
            ' Distinct articles of the valid sale lines of valid sales.
            Assert.Equal(2, S.ComputeArtNumber("IDPV = 6001"))

            ' Two evening closings are placed far ahead of any other data. The one inserted second
            ' starts a day earlier, so the result is the latest start, not the last insert.
            Dim Chiusura = New Date(2098, 12, 31, 22, 0, 0)
            Add(S, 6001, 6, Chiusura, 0D, Tipo:=Scontrini.Tipo.ChiusuraSerale)
            Add(S, 6001, 7, Chiusura.AddDays(-1), 0D, Tipo:=Scontrini.Tipo.ChiusuraSerale)
            Assert.Equal(Chiusura, S.GetDataUltimaChiusuraSerale())
        End Using
    End Sub

    <Fact>
    Public Sub Scontrino_ExportFlags()
        Reset()
        Using S As New Scontrini(F.DBParams)
            Dim Day1 = New Date(2031, 5, 6), Day2 = New Date(2031, 5, 7)
            Dim A = Add(S, 6001, 1, Day1.AddHours(9), 1D)
            Add(S, 6001, 2, Day2.AddHours(9), 1D)
            ' This receipt starts half a second before the end of Day2 and still belongs to Day2.
            Add(S, 6001, 3, Day2.AddDays(1).AddMilliseconds(-500), 1D)
            ' DateToExport returns the days, as yyyyMMdd strings, that still hold receipts not yet
            ' exported.
            Assert.Equal({"20310506", "20310507"}, S.DateToExport(PV))

            ' Flagging a single receipt by ID removes Day1, which held only that receipt.
            S.SetExportFlag(A.ID)
            Assert.Equal({"20310507"}, S.DateToExport(PV))
            ' The whole day, up to its last second.
            S.SetExportFlag(Day2)
            Assert.Empty(S.DateToExport(PV))
            ' All three receipts are now flagged, including the one in the last half-second of
            ' Day2.
            Assert.Equal(3, S.Count("IDPV = 6001 AND FLEsportato = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub Scontrino_SetStatoAnullato()
        Reset()
        Using S As New Scontrini(F.DBParams), D As New ScontriniDettaglio(F.DBParams)
            Dim Day = New Date(2031, 6, 7)
            Dim A = Add(S, 6001, 1, Day.AddHours(9), 5D)
            AddRiga(D, A.ID, 1, "A1") : AddRiga(D, A.ID, 2, "A2", Stato:=ScontriniDettaglio.Stato.Annullato)
            ' Cancelling keeps the sale type, sets Elaborato to False, and leaves both lines with
            ' CodStato 2, the one already cancelled included.
            S.SetStatoAnullato(A.ID)
            Dim R = S.GetItem(A.ID)
            Assert.Equal((Scontrini.Tipo.Vendita, Scontrini.Stato.Annullato, False), (R.CodTipo, R.CodStato, R.Elaborato))
            Assert.Equal(2, D.Count("IDScontrino = " & A.ID & " AND CodStato = 2"))

            ' Cancelled at the tax office too: the lines already cancelled go, the others are cancelled.
            Dim B = Add(S, 6001, 2, Day.AddHours(10), 5D)
            AddRiga(D, B.ID, 1, "A1") : AddRiga(D, B.ID, 2, "A2", Stato:=ScontriniDettaglio.Stato.Annullato)
            S.SetStatoAnullato(B.ID, True)
            R = S.GetItem(B.ID)
            Assert.Equal((Scontrini.Tipo.AnnulloTelematico, Scontrini.Stato.Annullato, False), (R.CodTipo, R.CodStato, R.Elaborato))
            Assert.Equal(1, D.Count("IDScontrino = " & B.ID))
            Assert.Equal(1, D.Count("IDScontrino = " & B.ID & " AND NumRiga = 1 AND CodStato = 2"))
        End Using
    End Sub

    <Fact>
    Public Sub Dettaglio_SchemaAddGetUpdDelList()
        Reset()
        Using S As New Scontrini(F.DBParams), D As New ScontriniDettaglio(F.DBParams)
            ' GetTableSchema returns an empty table whose columns include IDArt and the joined
            ' department code.
            Dim Schema = D.GetTableSchema()
            Assert.Equal(0, Schema.Rows.Count)
            Assert.True(Schema.Columns.Contains("IDScontrinoDettaglio") AndAlso Schema.Columns.Contains("IDArt") AndAlso
                        Schema.Columns.Contains("CodRepartoCassa"))

            Dim T = Add(S, 6001, 1, New Date(2031, 7, 8, 9, 0, 0), 9D)
            Dim R1 = AddRiga(D, T.ID, 1, "A6001")
            AddRiga(D, T.ID, 2, "B2")
            Assert.True(R1.ID > 0)
            Assert.NotNull(R1.TimeStamp)

            Dim Read = D.GetItem(R1.ID)
            Assert.Equal(("A6001", "Art. A6001", 4.5D, 1, 6001), (Read.Codice, Read.Descrizione, Read.Importo, Read.Quantita, Read.IDRepartoCassa))
            ' Fields AddRiga did not set keep their defaults: -1 for IDRepStatPV and CodTipoOffer,
            ' and a manual price type.
            Assert.Equal((-1L, -1, ScontriniDettaglio.TipoPrezzo.Manuale), (Read.IDRepStatPV, CInt(Read.CodTipoOfferta), Read.CodTipoPrezzo))
            Assert.Equal(-1L, D.GetItem(-5).ID)

            Dim OldTS = Read.TimeStamp
            ' UpdItem also stores Peso, which AddRiga never set.
            Read.Importo = 6D : Read.Quantita = 2 : Read.Peso = 0.25D
            D.UpdItem(Read)
            Dim Upd = D.GetItem(R1.ID)
            Assert.Equal((6D, 2, 0.25D), (Upd.Importo, Upd.Quantita, Upd.Peso))
            Dim Stale = Read : Stale.TimeStamp = OldTS
            Assert.Throws(Of SqlException)(Sub() D.UpdItem(Stale))
            Assert.Throws(Of SqlException)(Sub() D.DelItem(Stale))

            ' Lines are keyed by receipt and line number. "A6001" resolves to article 6001, and
            ' "B2", which matches no article, gives -1. Department code 10 and its description are
            ' joined.
            Dim DT = D.ItemList(Nothing, "IDScontrino = " & T.ID, "NumRiga")
            Assert.Equal({"IDScontrino", "NumRiga"}, DT.PrimaryKey.Select(Function(c) c.ColumnName))
            Assert.Equal({"6001", "10", "Alimentari", "Vendita"},
                         {"IDArt", "CodRepartoCassa", "DescrRepartoCassa", "DescrTipo"}.Select(Function(c) CStr(DT.Rows(0)(c))))
            Assert.Equal(-1, CInt(DT.Rows(1)("IDArt")))
            Assert.Equal(2, D.Count("IDScontrino = " & T.ID))

            ' A line goes alone; the receipt's own figures stay.
            D.DelItem(Read)
            Assert.Equal(1, D.Count("IDScontrino = " & T.ID))
            ' The receipt's Totale of 9 was never recomputed from its lines.
            Assert.Equal(9D, S.GetItem(T.ID).Totale)
        End Using
    End Sub

End Class
