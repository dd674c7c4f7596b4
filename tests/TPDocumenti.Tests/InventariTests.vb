Imports System.Data.SqlClient

''' <summary>Inventories, their count lists and counted articles, used as the library's callers use them.</summary>
<Collection("db")>
Public Class InventariTests

    ''' <summary>
    ''' Fixture shared by every class in the "db" collection, so these tests run one after another
    ''' against one database; it supplies Exec, Scalar and the DBParams each library class is built
    ''' with.
    ''' </summary>
    Private ReadOnly F As DbFixture

    Public Sub New(F As DbFixture)
        Me.F = F
    End Sub

    ' Each test has a point of sale of its own (its inventories go, with their lists and articles, and its
    ' purchase documents), in price cluster 7000; articles 7001-7003; units 7001 (pieces), 7002 (carton).
    Private Sub Reset(IDPV As Integer)
        ' Inventories and purchase documents of the shop are removed before the PuntiVendita row
        ' they carry the IDPV of, and the shop is then inserted again, so a rerun starts from the
        ' same rows.
        F.Exec("DELETE FROM Inventario WHERE IDPV = @p0", IDPV)
        F.Exec("DELETE FROM DocAcqTestata WHERE IDPV = @p0", IDPV)
        F.Exec("DELETE FROM PuntiVendita WHERE IDPV = @p0", IDPV)
        ' Codice "P" & IDPV and "Negozio " & IDPV are what GetItem is later expected to return as
        ' CodPV and DescrPV.
        F.Exec("INSERT INTO PuntiVendita (IDPV, Codice, Descrizione, IDClusterPrezzi) VALUES (@p0, @p1, @p2, 7000)", IDPV, "P" & IDPV, "Negozio " & IDPV)
        ' Units and articles are shared by all tests, so each Reset deletes and rewrites the same
        ' fixed rows instead of rows of its own shop.
        F.Exec("DELETE FROM UnitaMisura WHERE IDUnitaMisura IN (7001, 7002)")
        F.Exec("INSERT INTO UnitaMisura (IDUnitaMisura, Sigla, Descrizione, FLImballo) VALUES (7001, 'IPZ', 'Pezzi', 0), (7002, 'ICT', 'Cartone', 1)")
        F.Exec("DELETE FROM Articoli WHERE IDArt BETWEEN 7001 AND 7003")
        F.Exec("INSERT INTO Articoli (IDArt, CodArt, Descrizione, IDUnitaMisura) VALUES (7001, 'I7001', 'Acqua', 7001), (7002, 'I7002', 'Pasta', 7001), (7003, 'I7003', 'Olio', 7001)")
    End Sub

    ''' <summary>
    ''' The item is returned after AddItem so callers can read the ID and Numero that AddItem sets
    ''' on it; Stato defaults to DaVerificare, which the page order and CheckDataInventario tests
    ''' depend on.
    ''' </summary>
    Private Function NewInv(Cls As Inventari, IDPV As Integer, Tipo As Inventari.Tipo, Data As Date,
                            Optional Stato As Inventari.Stato = Inventari.Stato.DaVerificare) As Inventari.Inventario
        Dim Item As New Inventari.Inventario
        Item.SetDefault()
        Item.IDPV = IDPV : Item.CodTipo = Tipo : Item.CodStato = Stato : Item.Data = Data
        Cls.AddItem(Item)
        Return Item
    End Function

    ''' <summary>
    ''' Each call opens its own ListeInventario; a blank Codice lets AddItem number the list, as
    ''' ListeInventario_Jobs expects.
    ''' </summary>
    Private Function NewLista(IDInventario As Long, Codice As String) As ListeInventario.ListaInventario
        Dim Item As New ListeInventario.ListaInventario
        Item.SetDefault()
        Item.IDInventario = IDInventario : Item.Codice = Codice : Item.Descrizione = "Scaffale " & Codice
        Using Cls As New ListeInventario(F.DBParams)
            Cls.AddItem(Item)
        End Using
        Return Item
    End Function

    ''' <summary>
    ''' Adds one counted article to a list; the quantity and purchase price are the only figures the
    ''' value tests rely on.
    ''' </summary>
    Private Function NewArt(IDListaInv As Long, IDArt As Integer, Quantita As Decimal, PrezzoAcq As Decimal) As ArticoliListaInventario.ArticoloListaInventario
        Dim Item As New ArticoliListaInventario.ArticoloListaInventario
        Item.SetDefault()
        Item.IDListaInv = IDListaInv : Item.IDArt = IDArt : Item.Quantita = Quantita : Item.PrezzoAcq = PrezzoAcq
        Using Cls As New ArticoliListaInventario(F.DBParams)
            Cls.AddItem(Item)
        End Using
        Return Item
    End Function

    Private Function Rows(SQL As String, ParamArray Values() As Object) As Integer
        Return CInt(F.Scalar(SQL, Values))
    End Function

    <Fact>
    Public Sub Inventari_AddGetUpdDel()
        ' Each test uses its own shop ID, so rows left by one test cannot change the counts or
        ' numbers seen by another.
        Reset(7001)
        Using Cls As New Inventari(F.DBParams)
            Dim A = NewInv(Cls, 7001, Inventari.Tipo.Totale, #3/1/2024#)
            Dim B = NewInv(Cls, 7001, Inventari.Tipo.Rotazione, #3/8/2024#)
            ' Numero -1 gets the next number of the point of sale.
            Assert.Equal(1, A.Numero)
            Assert.Equal(2, B.Numero)
            ' GetNumeroInventario maps an ID back to its number; GetItemID needs shop, number and
            ' date together, so the same number on 3/9 finds nothing and returns -1.
            Assert.Equal(2, Cls.GetNumeroInventario(B.ID))
            Assert.Equal(B.ID, Cls.GetItemID(7001, 2, #3/8/2024#))
            Assert.Equal(-1L, Cls.GetItemID(7001, 2, #3/9/2024#))

            ' IDUtenteAtt is set on the in-memory item only; the checks below show whether UpdItem
            ' writes it and GetItem reads it back.
            A.IDUtenteAtt = 7005 : A.Nota = "prima"
            Cls.UpdItem(A)
            Dim Got = Cls.GetItem(A.ID)
            Assert.Equal(Inventari.Tipo.Totale, Got.CodTipo)
            Assert.Equal(Inventari.Stato.DaVerificare, Got.CodStato)
            Assert.Equal(#3/1/2024#, Got.Data)
            Assert.Equal("prima", Got.Nota)
            ' CodPV and DescrPV are not stored on the inventory; they come from the PuntiVendita
            ' row written by Reset.
            Assert.Equal("P7001", Got.CodPV)
            Assert.Equal("Negozio 7001", Got.DescrPV)
            ' The user of the actualisation survives a read and an update of the item read.
            Got.Nota = "dopo"
            Cls.UpdItem(Got)
            Got = Cls.GetItem(A.ID)
            Assert.Equal(7005, Got.IDUtenteAtt)
            Assert.Equal("dopo", Got.Nota)

            ' Its lists and their articles go with the inventory.
            Dim L = NewLista(A.ID, "")
            NewArt(L.ID, 7001, 1D, 1D)
            ' Got is deleted rather than A because Got was read after the last update and so holds
            ' the row's current timestamp, which DelItem needs according to
            ' StaleTimestampRefusedOnUpdateAndDelete.
            Cls.DelItem(Got)
            ' A missing inventory is reported by GetItem as an item with ID -1, not as Nothing.
            Assert.Equal(-1L, Cls.GetItem(A.ID).ID)
            Assert.Equal(0, Rows("SELECT COUNT(*) FROM Inventario_Liste WHERE IDListaInv = @p0", L.ID))
            Assert.Equal(0, Rows("SELECT COUNT(*) FROM Inventario_Lista_Articoli WHERE IDListaInv = @p0", L.ID))
            Assert.Equal(B.ID, Cls.GetItem(B.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub Inventari_ListsPagesCountAndExportFlag()
        Reset(7002)
        Using Cls As New Inventari(F.DBParams)
            Dim X = NewInv(Cls, 7002, Inventari.Tipo.Totale, #1/10/2024#)
            Dim Y = NewInv(Cls, 7002, Inventari.Tipo.Rotazione, #2/10/2024#)
            ' Z is dated before X and Y and is already actualised, so its place in the page order
            ' differs from its place in the date order.
            Dim Z = NewInv(Cls, 7002, Inventari.Tipo.Totale, #12/1/2023#, Inventari.Stato.Attualizzato)
            Const Filter = "IDPV = 7002"

            ' ItemList returns a DataTable keyed by ID, so Rows.Find works; NumArt is 0 for an
            ' inventory with no lists.
            Dim dt = Cls.ItemList(Nothing, Filter, "Data")
            Assert.Equal(3, dt.Rows.Count)
            Assert.Equal("P7002", CStr(dt.Rows.Find(X.ID)("CodPV")))
            Assert.Equal(0, CInt(dt.Rows.Find(X.ID)("NumArt")))
            ' Sorted by Data ascending: Z (12/1/2023), X (1/10/2024), Y (2/10/2024).
            Assert.Equal({Z.ID, X.ID, Y.ID}, Cls.GetItemIDs(Filter, "Data"))

            ' Pages: the ones to verify first, the latest first.
            Assert.Equal(2, Cls.GetPageCount(2, Filter))
            ' Page IDs come back as strings; the inventories still to verify come first, latest
            ' first (Y then X), and actualised Z moves to page 2 although it is the oldest.
            Assert.Equal({Y.ID.ToString, X.ID.ToString}, Cls.GetPageIDs(1, 2, Filter))
            Assert.Equal({Z.ID.ToString}, Cls.GetPageIDs(2, 2, Filter))
            ' A filter that matches nothing gives zero pages, not one empty page.
            Assert.Equal(0, Cls.GetPageCount(2, "IDPV = 7999"))

            Assert.Equal(3, Cls.Count(Filter))
            Cls.SetExportFlag(X.ID)
            ' Count takes a raw SQL filter, so the flag column can be added to it; only X was
            ' flagged.
            Assert.Equal(1, Cls.Count(Filter & " AND FLEsportato = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub Inventari_CheckItemAndCheckDataInventario()
        Reset(7003)
        Using Cls As New Inventari(F.DBParams)
            Dim Item As New Inventari.Inventario
            Item.SetDefault()
            ' CheckItem tests the type first, then the date, then the shop, and returns the first
            ' that is missing, so each field is filled in turn to reach the next result.
            Item.CodTipo = Inventari.Tipo.Nessuno
            Assert.Equal(Inventari.CheckItemResult.TipoObbligatorio, Cls.CheckItem(Item))
            Item.CodTipo = Inventari.Tipo.Totale
            Assert.Equal(Inventari.CheckItemResult.DataObbligatoria, Cls.CheckItem(Item))
            Item.Data = #6/30/2024#
            Assert.Equal(Inventari.CheckItemResult.PuntoVenditaObbligatorio, Cls.CheckItem(Item))

            Dim T1 = NewInv(Cls, 7003, Inventari.Tipo.Totale, #6/30/2024#, Inventari.Stato.Attualizzato)
            Dim T2 = NewInv(Cls, 7003, Inventari.Tipo.Totale, #6/25/2024#)
            ' Same point of sale, number and date: a duplicate, unless it is the item itself.
            Item.IDPV = 7003 : Item.Numero = T1.Numero
            Assert.Equal(Inventari.CheckItemResult.DocumentoDuplicato, Cls.CheckItem(Item))
            ' T1 matches itself on all three fields but is not reported, so the duplicate search
            ' must leave out the item's own ID.
            Assert.Equal(Inventari.CheckItemResult.OK, Cls.CheckItem(T1))
            Item.Numero = 7
            Assert.Equal(Inventari.CheckItemResult.OK, Cls.CheckItem(Item))

            ' A total inventory actualised at a later date; a total one to verify from 14 days before.
            Assert.Equal(Inventari.CheckDataInvResult.InvTotAttDataSup, Cls.CheckDataInventario(7003, Inventari.Tipo.Rotazione, #6/29/2024#))
            ' T2 (total, to verify, 6/25) plus 14 days is 7/9, which is still "similar"; 7/10 is
            ' 15 days later and passes. A rotation on 7/9 passes because T1's date is not later
            ' than 7/9 and the similarity check is only expected for totals.
            Assert.Equal(Inventari.CheckDataInvResult.InvTotSimile, Cls.CheckDataInventario(7003, Inventari.Tipo.Totale, #7/9/2024#))
            Assert.Equal(Inventari.CheckDataInvResult.OK, Cls.CheckDataInventario(7003, Inventari.Tipo.Totale, #7/10/2024#))
            Assert.Equal(Inventari.CheckDataInvResult.OK, Cls.CheckDataInventario(7003, Inventari.Tipo.Rotazione, #7/9/2024#))
        End Using
    End Sub

    <Fact>
    Public Sub Inventari_FiguresAttualizzaAndUpdValAcq()
        Reset(7004)
        F.Exec("DELETE FROM ArtPrezziVendCluster WHERE IDArt BETWEEN 7001 AND 7003 AND IDClusterPrezzi = 7000")
        ' Cluster master costs: 7001 at 5, 7002 at 0.75; 7003 has no row, so UpdValAcq can fall
        ' back to nothing for it.
        F.Exec("INSERT INTO ArtPrezziVendCluster (IDArt, IDClusterPrezzi, PrezzoAcq) VALUES (7001, 7000, 5), (7002, 7000, 0.75)")
        Using Cls As New Inventari(F.DBParams)
            Dim Inv = NewInv(Cls, 7004, Inventari.Tipo.Totale, #5/31/2024#)
            Assert.Equal(0, Cls.CountArticoli(Inv.ID))
            Assert.Equal(0D, Cls.ComputeValoreTotale(Inv.ID))

            ' 3 x 1.2345 + 2 x 0.9995 + 0 x 5 + 1 x 4 = 9.7025, of three articles; rounded half away from zero.
            Dim L1 = NewLista(Inv.ID, "")
            Dim L2 = NewLista(Inv.ID, "")
            ' Article 7001 appears in two lists, yet CountArticoli expects 3 for the four rows, so
            ' articles are counted once each.
            NewArt(L1.ID, 7001, 3D, 1.2345D)
            NewArt(L2.ID, 7001, 2D, 0.9995D)
            NewArt(L2.ID, 7002, 0D, 5D)
            NewArt(L2.ID, 7003, 1D, 4D)
            Assert.Equal(3, Cls.CountArticoli(Inv.ID))
            ' ComputeValoreTotale rounds 9.7025 to three places, giving 9.703, while the
            ' ValoreTotale read by GetItem below keeps 9.7025 unrounded.
            Assert.Equal(9.703D, Cls.ComputeValoreTotale(Inv.ID))
            Dim Got = Cls.GetItem(Inv.ID)
            Assert.Equal(3, Got.NumArt)
            Assert.Equal(9.7025D, Got.ValoreTotale)

            ' Attualizza changes the state and stamps DataAtt with the current time; the date part
            ' alone is compared so the time of day does not matter.
            Cls.Attualizza(Inv.ID)
            Got = Cls.GetItem(Inv.ID)
            Assert.Equal(Inventari.Stato.Attualizzato, Got.CodStato)
            Assert.Equal(Date.Today, Got.DataAtt.Date)

            ' Purchases of the point of sale: a delivery note up to the inventory date (a carton of 6 for 12),
            ' one after it, and an order, which brings no goods in.
            Using Doc As New DocAcqTestate(F.DBParams), Righe As New DocAcqRighe(F.DBParams)
                ' Tuples are (type, date, article, cost of one carton of 6). The 5/31 note gives
                ' 7001 a unit cost of 12 / 6 = 2; the 6/1 note falls after the inventory date and
                ' the order brings no goods, so 7003 keeps its counted 4.
                For Each d In {(DocAcqTestate.Tipo.DDT, #5/31/2024#, 7001, 12D), (DocAcqTestate.Tipo.DDT, #6/1/2024#, 7001, 99D),
                               (DocAcqTestate.Tipo.Ordine, #5/2/2024#, 7003, 50D)}
                    Dim T As New DocAcqTestate.DocAcqTestata
                    T.SetDefault()
                    ' Data and DataMov both get the document date; the test gives no way to tell
                    ' which one UpdValAcq reads.
                    T.IDPV = 7004 : T.CodTipo = d.Item1 : T.Data = d.Item2 : T.DataMov = d.Item2
                    Doc.AddItem(T)
                    Dim R As New DocAcqRighe.DocAcqRiga
                    R.SetDefault()
                    R.IDDocAcqTestata = T.ID : R.NumRiga = 1 : R.CodTipo = DocAcqRighe.Tipo.Articolo : R.IDArt = d.Item3
                    R.IDUnitaMisuraAcq = 7002 : R.PezziCartone = 6 : R.CostoNettoSconti = d.Item4 : R.Quantita = 1
                    Righe.AddItem(R)
                Next
            End Using
            ' Last purchase unit cost, else the master cost of the PV's cluster, else unchanged.
            Cls.UpdValAcq(Inv.ID)
            Using Art As New ArticoliListaInventario(F.DBParams)
                ' The articles are filtered by IDInventario although they belong to lists, so the
                ' list query must expose the inventory of each article's list.
                Dim dt = Art.ItemList(Nothing, "IDInventario = " & Inv.ID, Nothing)
                For Each Expected In {(7001, 2D), (7002, 0.75D), (7003, 4D)}
                    ' Both rows of 7001, one in each list, must get the same new cost 2; 7002 has
                    ' no purchase and takes the cluster cost 0.75.
                    For Each r As DataRow In dt.Select("IDArt = " & Expected.Item1)
                        Assert.Equal(Expected.Item2, CDec(r("PrezzoAcq")))
                    Next
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ListeInventario_Jobs()
        Reset(7005)
        Dim Inv As Inventari.Inventario
        Using InvCls As New Inventari(F.DBParams)
            Inv = NewInv(InvCls, 7005, Inventari.Tipo.Totale, #4/1/2024#)
        End Using
        ' A blank code gets the next number of the inventory; a given one stays.
        Dim L1 = NewLista(Inv.ID, "")
        ' A code of one blank counts as blank and takes the next number, 2, after L1's 1; the
        ' eight-digit code is kept as given.
        Dim L2 = NewLista(Inv.ID, " ")
        Dim L3 = NewLista(Inv.ID, "20240331")
        Assert.Equal({"1", "2", "20240331"}, {L1.Codice, L2.Codice, L3.Codice})
        NewArt(L2.ID, 7001, 1D, 1D)
        Using Cls As New ListeInventario(F.DBParams)
            Assert.Equal("2", Cls.GetCodiceListaInv(L2.ID))
            ' A code of eight digits that read as a date is found as text.
            Assert.Equal(L3.ID, Cls.GetItemID(Inv.ID, "20240331"))
            ' An unknown code gives -1, in the same way as the inventory lookups.
            Assert.Equal(-1L, Cls.GetItemID(Inv.ID, "Z"))

            Dim Got = Cls.GetItem(L3.ID)
            Assert.Equal((Inv.ID, "20240331", "Scaffale 20240331"), (Got.IDInventario, Got.Codice, Got.Descrizione))
            Got.Descrizione = "Banco frigo"
            Cls.UpdItem(Got)
            Assert.Equal("Banco frigo", Cls.GetItem(L3.ID).Descrizione)

            Got.Descrizione = " "
            ' A description of only blanks is refused, so CheckItem must trim before testing.
            Assert.Equal(ListeInventario.CheckItemResult.DescrizioneObbligatoria, Cls.CheckItem(Got))
            Got.Descrizione = "Banco"
            Assert.Equal(ListeInventario.CheckItemResult.OK, Cls.CheckItem(Got))

            ' A row of the list and the item pass into each other.
            Dim dt = Cls.ItemList(Nothing, "IDInventario = " & Inv.ID, "Codice")
            Assert.Equal(3, dt.Rows.Count)
            Dim Row = dt.Rows.Find(L3.ID)
            ' The row still holds "Banco frigo" from the database; Got's unsaved "Banco" only
            ' reaches the row through Item2DataRow.
            Assert.Equal("Banco frigo", ListeInventario.DataRow2Item(Row).Descrizione)
            ListeInventario.Item2DataRow(Got, Row)
            Assert.Equal("Banco", CStr(Row("Descrizione")))
            ' Item2DataRow also copies the timestamp into TimeStampCol, so a row edited this way
            ' can be saved without a stale-timestamp error.
            Assert.Equal(Got.TimeStamp, Row("TimeStampCol"))

            ' A list takes its articles with it; ClearAllRows empties the inventory.
            Cls.DelItem(Cls.GetItem(L2.ID))
            Assert.Equal(-1L, Cls.GetItem(L2.ID).ID)
            Assert.Equal(0, Rows("SELECT COUNT(*) FROM Inventario_Lista_Articoli WHERE IDListaInv = @p0", L2.ID))
            NewArt(L1.ID, 7001, 1D, 1D)
            ' ClearAllRows takes an inventory ID and removes all its lists together with their
            ' articles, including the one just added to L1.
            Cls.ClearAllRows(Inv.ID)
            Assert.Equal(0, Cls.ItemList(Nothing, "IDInventario = " & Inv.ID, Nothing).Rows.Count)
            Assert.Equal(0, Rows("SELECT COUNT(*) FROM Inventario_Lista_Articoli WHERE IDListaInv = @p0", L1.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ArticoliListaInventario_Jobs()
        Reset(7006)
        Dim Inv As Inventari.Inventario
        Using InvCls As New Inventari(F.DBParams)
            Inv = NewInv(InvCls, 7006, Inventari.Tipo.Rotazione, #4/2/2024#)
        End Using
        Dim L = NewLista(Inv.ID, "")
        Using Cls As New ArticoliListaInventario(F.DBParams)
            Dim A As New ArticoliListaInventario.ArticoloListaInventario
            A.SetDefault()
            A.IDListaInv = L.ID : A.IDArt = 7001 : A.CodCassa = "C1" : A.CodLetturaTerm = "800123" : A.QtaConf = 6D
            ' Every field of the item is set to a distinct value so the read-back below shows each
            ' column stored and returned on its own.
            A.IDUnitaMisuraConf = 7002 : A.Descrizione = "Acqua" : A.AliquotaIVA = 22D : A.Quantita = 2.5D : A.PrezzoAcq = 1.2D
            A.PrezzoVendIvato = 2D
            Cls.AddItem(A)
            ' Article 7999 does not exist in Articoli; the row is still stored, and its CodArt
            ' reads as blank.
            Dim B = NewArt(L.ID, 7999, 1D, 3D)

            Dim Got = Cls.GetItem(A.ID)
            Assert.Equal((L.ID, 7001, "C1", "800123", 6D, 7002), (Got.IDListaInv, Got.IDArt, Got.CodCassa, Got.CodLetturaTerm, Got.QtaConf, Got.IDUnitaMisuraConf))
            Assert.Equal(("Acqua", 22D, 2.5D, 1.2D, 2D), (Got.Descrizione, Got.AliquotaIVA, Got.Quantita, Got.PrezzoAcq, Got.PrezzoVendIvato))
            ' CodArt and the unit code "ICT" are read from Articoli and UnitaMisura; no cash
            ' department is set for 7001, and -1 is expected.
            Assert.Equal(("I7001", "ICT", -1), (Got.CodArt, Got.SiglaUnitaMisuraConf, Got.CodRepartoCassa))
            ' Reset inserts 7001 without a state, and the item is expected to read it as Attivo.
            Assert.Equal(TPAnag.Articoli.Articoli.CodStato.Attivo, Got.CodStatoArt)
            ' Row numbers: the default -1 gets the next one, and an update keeps it.
            Assert.Equal((1, 2), (Got.NumRiga, Cls.GetItem(B.ID).NumRiga))
            Got.Quantita = 3D
            Cls.UpdItem(Got)
            Assert.Equal(3D, Cls.GetItem(A.ID).Quantita)
            Assert.Equal(1, Cls.GetItem(A.ID).NumRiga)

            ' The list carries ImportoRiga = Quantita * PrezzoAcq, keyed by list and row.
            Dim dt = Cls.ItemList(Nothing, "IDListaInv = " & L.ID, "NumRiga")
            ' The article table's key is (IDListaInv, NumRiga), so Find needs both values in that
            ' order.
            Dim Row = dt.Rows.Find(New Object() {L.ID, 1})
            ' ImportoRiga is 3 x 1.2 = 3.6, using the quantity saved by the update above.
            Assert.Equal(3.6D, CDec(Row("ImportoRiga")))
            Assert.Equal("", Cls.GetItem(B.ID).CodArt)
            Assert.Equal(2, Cls.Count("IDListaInv = " & L.ID))

            Dim FromRow = ArticoliListaInventario.DataRow2Item(Row)
            Assert.Equal((A.ID, 3D, 1.2D), (FromRow.ID, FromRow.Quantita, FromRow.PrezzoAcq))
            FromRow.Quantita = 4D
            ' Item2DataRow works out ImportoRiga again: 4 x 1.2 = 4.8.
            ArticoliListaInventario.Item2DataRow(FromRow, Row)
            Assert.Equal(4.8D, CDec(Row("ImportoRiga")))

            Cls.DelItem(Cls.GetItem(B.ID))
            Assert.Equal(1, Cls.Count("IDListaInv = " & L.ID))
        End Using
    End Sub

    <Fact>
    Public Sub StaleTimestampRefusedOnUpdateAndDelete()
        Reset(7007)
        Using Cls As New Inventari(F.DBParams), Liste As New ListeInventario(F.DBParams), Art As New ArticoliListaInventario(F.DBParams)
            Dim Inv = NewInv(Cls, 7007, Inventari.Tipo.Totale, #4/3/2024#)
            Dim L = NewLista(Inv.ID, "")
            Dim A = NewArt(L.ID, 7001, 1D, 1D)
            ' The copies are taken before the three updates below, and the asserts expect them to
            ' keep the timestamps from before those updates while the stored rows move on.
            Dim InvOld = Inv, LOld = L, AOld = A
            Cls.UpdItem(Inv) : Liste.UpdItem(L) : Art.UpdItem(A)

            InvOld.Nota = "vecchio"
            ' Both the update and the delete with an old timestamp must raise SqlException and
            ' leave the row as it was, which the read that follows checks.
            Assert.Throws(Of SqlException)(Sub() Cls.UpdItem(InvOld))
            Assert.Throws(Of SqlException)(Sub() Cls.DelItem(InvOld))
            Assert.Equal("", Cls.GetItem(Inv.ID).Nota)
            LOld.Descrizione = "vecchio"
            Assert.Throws(Of SqlException)(Sub() Liste.UpdItem(LOld))
            Assert.Throws(Of SqlException)(Sub() Liste.DelItem(LOld))
            Assert.Equal(L.Descrizione, Liste.GetItem(L.ID).Descrizione)
            AOld.Quantita = 9D
            Assert.Throws(Of SqlException)(Sub() Art.UpdItem(AOld))
            Assert.Throws(Of SqlException)(Sub() Art.DelItem(AOld))
            Assert.Equal(1D, Art.GetItem(A.ID).Quantita)
        End Using
    End Sub

End Class
