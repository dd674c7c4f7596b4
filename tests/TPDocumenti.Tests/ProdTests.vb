''' <summary>Production documents, their rows and bill-of-materials components, used as the library's callers use them.</summary>
<Collection("db")>
Public Class ProdTests

    Private ReadOnly F As DbFixture

    Public Sub New(F As DbFixture)
        Me.F = F
    End Sub

    ' Master rows 5001.. and no document of PV 5001 left from an earlier run.
    Private Sub Reset()
        ' Clears PV 5001's documents first, so the first header added of a type and year is
        ' numbered "1" as Testata_AddGetUpdDel expects.
        F.Exec("DELETE FROM DocProdTestata WHERE IDPV = 5001")
        For Each T In {"RepartiProd (IDRepProd", "MagazziniProd (IDMagProd", "OperatoriProd (IDOperatoreProd", "PuntiVendita (IDPV"}
            F.Exec($"DELETE FROM {T.Replace(" (", " WHERE ")} = 5001")
            ' Every master row gets code 'PV51' and its own table name as description, which is
            ' why the header list shows "RepartiProd", "MagazziniProd" and so on as descriptions.
            F.Exec($"INSERT INTO {T}, Codice, Descrizione) VALUES (5001, 'PV51', @p0)", T.Split(" "c)(0))
        Next
        F.Exec("DELETE FROM UnitaMisura WHERE IDUnitaMisura IN (5001, 5002)")
        F.Exec("INSERT INTO UnitaMisura (IDUnitaMisura, Sigla) VALUES (5001, 'KG'), (5002, 'G')")
        F.Exec("DELETE FROM Articoli WHERE IDArt = 5001")
        F.Exec("INSERT INTO Articoli (IDArt, CodArt, Descrizione) VALUES (5001, 'PANE', 'Pane')")
        F.Exec("DELETE FROM ComponentiDistintaBase WHERE IDCompDistintaBase = 5001")
        ' Positional insert, so it depends on the table's column order; the component list later
        ' reads this component back as type "Articolo" with reference unit G (5002) and
        ' coefficient 1000.
        F.Exec("INSERT INTO ComponentiDistintaBase VALUES (5001, 'FAR', 'Farina', 1, 2, 5001, 5002, 1000)")
    End Sub

    ''' <summary>
    ''' A Numero of "-1" lets AddItem assign the next number; Imponibile 10 plus Imposta 2.2 gives
    ''' the listed Totale of 12.2.
    ''' </summary>
    Private Function NewTestata(Data As Date, Optional Numero As String = "-1") As DocProdTestate.DocProdTestata
        Dim T As DocProdTestate.DocProdTestata : T.SetDefault()
        T.IDPV = 5001 : T.IDRepProd = 5001 : T.IDMagProd = 5001 : T.IDOperatoreProd = 5001
        T.Numero = Numero : T.Data = Data : T.Imponibile = 10D : T.Imposta = 2.2D
        Return T
    End Function

    Private Shared Function NewRiga(IDTestata As Long, NumRiga As Integer) As DocProdRighe.DocProdRiga
        Dim R As DocProdRighe.DocProdRiga : R.SetDefault()
        R.IDDocProdTestata = IDTestata : R.NumRiga = NumRiga
        R.IDArt = 5001 : R.CodArt = "PANE" : R.DescrArt = "Pane" : R.IDUnitaMisuraArt = 5001
        ' Imponibile 6 plus Imposta 0.6 is the 6.6 the row list shows as Totale.
        R.QuantitaArt = 3 : R.QtaMisuraArt = 1.5D : R.CostoArt = 2D : R.AliquotaIVA = 10D : R.Imponibile = 6D : R.Imposta = 0.6D
        R.IDArtDistintaBase = 5001 : R.TempoOperatore = 15
        R.IDCompDistintaBase = 5001 : R.CodCompDistintaBase = "FAR" : R.DescrCompDistintaBase = "Farina"
        R.IDUnitaMisuraCompDistinaBase = 5001 : R.QuantitaCompDistintaBase = 2.5D
        Return R
    End Function

    Private Shared Function NewComp(IDTestata As Long) As DocProdRigaDistintaBaseComponenti.DocProdRigaDistintaBaseComponente
        Dim C As DocProdRigaDistintaBaseComponenti.DocProdRigaDistintaBaseComponente : C.SetDefault()
        ' These four fields form the key the component list is searched by: {ID, 1, 5001, 1}.
        C.IDDocProdTestata = IDTestata : C.NumRiga = 1 : C.IDCompDistintaBase = 5001 : C.NumRigaDistintaBase = 1
        C.DescrCompDistintaBase = "Farina" : C.IDUnitaMisuraCompDistintaBase = 5001 : C.IDUnitaMisura = 5001
        C.QuantitaCompDistintaBase = 2.5D : C.QtaCalcolataCompDistintaBase = 2.5D : C.Quantita = 2.5D
        ' Costo and the unit cost are stored as given, not computed here; QtaLordaScarto is left
        ' unset and is derived by the list.
        C.PercScartoCompDistintaBase = 20D : C.CostoUnitarioCompDistintaBase = 0.002D : C.CostoCompDistintaBase = 5D : C.Costo = 5D
        Return C
    End Function

    <Fact>
    Public Sub Testata_AddGetUpdDel()
        Reset()
        Using Cls As New DocProdTestate(F.DBParams)
            Dim T = NewTestata(#3/5/2031#)
            ' AddItem writes the new ID and the assigned number back into T.
            Cls.AddItem(T)
            Assert.Equal("1", T.Numero)
            Dim G = Cls.GetItem(T.ID)
            ' IDOperatoreProd is converted so that every element of the array is Long.
            Assert.Equal({T.ID, 5001L, 5001L, 5001L, 5001L}, {G.ID, G.IDPV, G.IDRepProd, G.IDMagProd, CLng(G.IDOperatoreProd)})
            Assert.Equal({"1", #3/5/2031#, 10D, 2.2D}, New Object() {G.Numero, G.Data, G.Imponibile, G.Imposta})
            G.CodStato = DocProdTestate.Stato.DaVerificare : G.CodTipo = DocProdTestate.Tipo.EntrataMagScaricoMateriePrime : G.Nota = "rivisto"
            Cls.UpdItem(G)
            Dim U = Cls.GetItem(T.ID)
            ' Format "D" gives the enum's numeric value: DaVerificare is 999 and
            ' EntrataMagScaricoMateriePrime is 2.
            Assert.Equal({"999", "2", "rivisto"}, {U.CodStato.ToString("D"), U.CodTipo.ToString("D"), U.Nota})
            Assert.Equal("1", Cls.GetNumeroDocTestata(T.ID))
            ' The rows and their components go with the header.
            Using Righe As New DocProdRighe(F.DBParams), Comp As New DocProdRigaDistintaBaseComponenti(F.DBParams)
                Righe.AddItem(NewRiga(T.ID, 1))
                Comp.AddItem(NewComp(T.ID))
            End Using
            Cls.DelItem(U)
            ' A missing header is returned as an item with ID -1, not as Nothing or an exception.
            Assert.Equal(-1L, Cls.GetItem(T.ID).ID)
            Assert.Equal(0, CInt(F.Scalar("SELECT COUNT(*) FROM DocProdRiga_DistintaBaseComp WHERE IDDocProdTestata = @p0", T.ID)))
        End Using
    End Sub

    <Fact>
    Public Sub Testata_NumberingListPagesAndStaleWrites()
        Reset()
        Using Cls As New DocProdTestate(F.DBParams)
            Dim A = NewTestata(#1/3/2031#, "7") : Cls.AddItem(A)
            ' B is dated before A, yet it gets 8: the number follows the highest one already
            ' stored for the type and year, not the date order.
            Dim B = NewTestata(#1/1/2031#) : Cls.AddItem(B)
            ' Numbers run per type and year; a blank number is stored as given.
            Dim C = NewTestata(#1/2/2031#) : C.CodTipo = DocProdTestate.Tipo.EntrataMagScaricoMateriePrime : Cls.AddItem(C)
            ' The 2032 document is read back from the database, so the blank is shown to be
            ' stored, not just left in the local copy.
            Dim D = NewTestata(#1/2/2032#, "") : Cls.AddItem(D)
            Assert.Equal({"7", "8", "1", ""}, {A.Numero, B.Numero, C.Numero, Cls.GetItem(D.ID).Numero})
            ' An update or delete with a timestamp read before another write is refused and changes nothing.
            Dim Stale = Cls.GetItem(B.ID)
            B.CodStato = DocProdTestate.Stato.DaVerificare : Cls.UpdItem(B)
            Assert.Throws(Of SqlClient.SqlException)(Sub() Cls.UpdItem(Stale))
            Assert.Throws(Of SqlClient.SqlException)(Sub() Cls.DelItem(Stale))
            Assert.Equal(DocProdTestate.Stato.DaVerificare, Cls.GetItem(B.ID).CodStato)
            ' Nothing as the column list returns all columns, including the derived Totale and the
            ' joined descriptions; Rows.Find works because the table has a primary key on the
            ' header ID.
            Dim dt = Cls.ItemList(Nothing, "IDPV = 5001", "Data")
            Assert.Equal(12.2D, CDec(dt.Rows.Find(A.ID)("Totale")))
            Assert.Equal({"PV51", "RepartiProd", "MagazziniProd", "OperatoriProd", "Da verificare"},
                         {"CodPV", "DescrRepProd", "DescrMagProd", "DescrOperatoreProd", "DescrStato"}.Select(Function(n) dt.Rows.Find(B.ID)(n).ToString()))
            ' When columns are named, the derived Totale is not added.
            Assert.False(Cls.ItemList({"IDDocProdTestata", "Numero"}, "IDPV = 5001").Columns.Contains("Totale"))
            ' Pages run over CodStato DESC, Data DESC.
            Assert.Equal(2, Cls.GetPageCount(3, "IDPV = 5001"))
            Assert.Equal(0, Cls.GetPageCount(3, "IDPV = 5999"))
            ' B sorts first with CodStato 999, then D (2032), A (3 Jan), and C (2 Jan) falls to
            ' page 2; IDs come back as strings.
            Assert.Equal({B.ID, D.ID, A.ID}.Select(Function(x) x.ToString()), Cls.GetPageIDs(1, 3, "IDPV = 5001"))
            Assert.Equal({C.ID.ToString()}, Cls.GetPageIDs(2, 3, "IDPV = 5001"))
            ' Pages count from 1, so page 0 returns nothing.
            Assert.Empty(Cls.GetPageIDs(0, 3, "IDPV = 5001"))
            Assert.Equal(1, Cls.Count("IDPV = 5001 AND CodStato = 999"))
        End Using
    End Sub

    ''' <summary>
    ''' Adds a header dated 1 April 2031 with rows numbered 1 to Righe and returns its ID.
    ''' </summary>
    Private Function AddTestata(Cls As DocProdTestate, Optional Righe As Integer = 0) As Long
        Dim T = NewTestata(#4/1/2031#)
        Cls.AddItem(T)
        Using R As New DocProdRighe(F.DBParams)
            For n = 1 To Righe : R.AddItem(NewRiga(T.ID, n)) : Next
        End Using
        Return T.ID
    End Function

    <Fact>
    Public Sub Righe_AddGetUpdDelClear()
        Reset()
        Using T As New DocProdTestate(F.DBParams), Righe As New DocProdRighe(), Comp As New DocProdRigaDistintaBaseComponenti(F.DBParams)
            Righe.InitDBConn(F.DBParams)
            Dim ID = AddTestata(T)
            Dim R = NewRiga(ID, 1)
            Righe.AddItem(R)
            Righe.AddItem(NewRiga(ID, 2))
            Comp.AddItem(NewComp(ID))
            Dim G = Righe.GetItem(ID, 1)
            Assert.Equal({"PANE", "Pane", "FAR", "Farina"}, {G.CodArt, G.DescrArt, G.CodCompDistintaBase, G.DescrCompDistintaBase})
            Assert.Equal({5001D, 3D, 15D, 1.5D, 2.5D}, {G.IDUnitaMisuraCompDistinaBase, G.QuantitaArt, G.TempoOperatore, G.QtaMisuraArt, G.QuantitaCompDistintaBase})
            ' A row read and saved back keeps its codes.
            G.QuantitaArt = 4
            Righe.UpdItem(G)
            Dim U = Righe.GetItem(ID, 1)
            Assert.Equal({"4", "PANE", "FAR", "Farina"}, {U.QuantitaArt.ToString(), U.CodArt, U.CodCompDistintaBase, U.DescrCompDistintaBase})
            Assert.Throws(Of SqlClient.SqlException)(Sub() Righe.UpdItem(R))
            Assert.Throws(Of SqlClient.SqlException)(Sub() Righe.DelItem(R))
            ' A deleted row takes its components with it.
            Righe.DelItem(U)
            ' A missing row comes back with NumRiga -1.
            Assert.Equal(-1, Righe.GetItem(ID, 1).NumRiga)
            Assert.Equal(1, Righe.Count("IDDocProdTestata = " & ID))
            Assert.Equal(0, Comp.ItemList(Nothing, "IDDocProdTestata = " & ID).Rows.Count)
            Righe.ClearAllRows(ID)
            Assert.Equal(0, Righe.Count("IDDocProdTestata = " & ID))
        End Using
    End Sub

    <Fact>
    Public Sub Righe_ListAndDataRows()
        Reset()
        Using T As New DocProdTestate(F.DBParams), Righe As New DocProdRighe(F.DBParams), UM As New TPAnag.UnitaMisura(F.DBParams)
            Dim ID = AddTestata(T)
            ' The unit table that Item2DataRow uses to fill in unit symbols.
            Dim UMs = UM.ItemList({"IDUnitaMisura", "Sigla"}, "IDUnitaMisura IN (5001, 5002)", Nothing)
            ' The grid's rows go back in through AddItems.
            Dim dt = Righe.ItemList(Nothing, "IDDocProdTestata = -1")
            For n = 1 To 2
                Dim Row = dt.NewRow()
                Dim R = NewRiga(-1, n)
                ' Row 2 has neither a unit for its article nor for its component.
                If n = 2 Then R.IDUnitaMisuraCompDistinaBase = -1 : R.IDUnitaMisuraArt = -1
                ' Unit -1 has no match in UMs, so its symbol column is set to "".
                DocProdRighe.Item2DataRow(R, Row, UMs)
                dt.Rows.Add(Row)
            Next
            Assert.Equal({"KG", ""}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("SiglaUMCompDistintaBase").ToString()))
            Assert.Equal({"KG", ""}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("SiglaUMArt").ToString()))
            Righe.AddItems(ID, dt)
            Dim L = Righe.ItemList(Nothing, "IDDocProdTestata = " & ID, "NumRiga")
            Dim Row1 = L.Rows.Find(New Object() {ID, 1})
            Assert.Equal(6.6D, CDec(Row1("Totale")))
            ' DescrEstesaArtDistintaBase joins the article's code and description as "CodArt -
            ' Descrizione"; CodTipoUtilizo comes from the master component inserted in Reset.
            Assert.Equal({"KG", "PANE - Pane", "2"}, {"SiglaUMArt", "DescrEstesaArtDistintaBase", "CodTipoUtilizoCompDistintaBase"}.Select(Function(c) Row1(c).ToString()))
            Dim Back = DocProdRighe.DataRow2Item(Row1)
            Assert.Equal({"PANE", "FAR", "Farina"}, {Back.CodArt, Back.CodCompDistintaBase, Back.DescrCompDistintaBase})
            Assert.Equal(-1, DocProdRighe.DataRow2Item(L.Rows.Find(New Object() {ID, 2})).IDUnitaMisuraCompDistinaBase)
            ' The optional second argument overrides the header ID read from the row.
            Assert.Equal(5L, DocProdRighe.DataRow2Item(Row1, 5L).IDDocProdTestata)
        End Using
    End Sub

    <Fact>
    Public Sub CheckItem_HeaderAndRow()
        ' No database rows are written here, so Reset is not needed.
        Using Cls As New DocProdTestate(F.DBParams), Righe As New DocProdRighe()
            Dim T = NewTestata(Today)
            Assert.Equal(DocProdTestate.CheckItemResult.OK, Cls.CheckItem(T))
            ' Each step breaks one more field, and the result names the last one broken. The
            ' checks therefore run Data, IDPV, IDRepProd, IDMagProd, IDOperatoreProd, and the
            ' first failure in that order is reported.
            T.IDOperatoreProd = -1
            Assert.Equal(DocProdTestate.CheckItemResult.IDOperatoreProdObbligatorio, Cls.CheckItem(T))
            T.IDMagProd = -1
            Assert.Equal(DocProdTestate.CheckItemResult.IDMagProdObbligatorio, Cls.CheckItem(T))
            T.IDRepProd = -1
            Assert.Equal(DocProdTestate.CheckItemResult.IDRepProdObbligatorio, Cls.CheckItem(T))
            T.IDPV = -1
            Assert.Equal(DocProdTestate.CheckItemResult.IDPVObbligatorio, Cls.CheckItem(T))
            ' 1 January 1900 counts as no date.
            T.Data = #1/1/1900#
            Assert.Equal(DocProdTestate.CheckItemResult.DataObbligatoria, Cls.CheckItem(T))
            Dim Uscita = DocProdTestate.Tipo.UscitaMagCaricoMateriePrime, Entrata = DocProdTestate.Tipo.EntrataMagScaricoMateriePrime
            Dim R = NewRiga(1, 1)
            Assert.Equal(DocProdRighe.CheckItemResult.OK, Righe.CheckItem(R, Uscita, True))
            ' Taking out raw materials needs the component and its quantity; bringing in the product needs its BOM.
            R.QuantitaCompDistintaBase = 0
            Assert.Equal(DocProdRighe.CheckItemResult.QuantitaComponenteDistintaBaseValoreErrato, Righe.CheckItem(R, Uscita))
            R.IDCompDistintaBase = -1
            Assert.Equal(DocProdRighe.CheckItemResult.IDCompDistintaBaseObbligatorio, Righe.CheckItem(R, Uscita))
            Assert.Equal(DocProdRighe.CheckItemResult.OK, Righe.CheckItem(R, Entrata))
            R.IDArtDistintaBase = -1
            Assert.Equal(DocProdRighe.CheckItemResult.IDArtDistintaBaseObbligatorio, Righe.CheckItem(R, Entrata))
            R.QtaMisuraArt = 0
            Assert.Equal(DocProdRighe.CheckItemResult.QtaMisuraArtValoreErrato, Righe.CheckItem(R, Entrata, True))
            R.QuantitaArt = 0
            Assert.Equal(DocProdRighe.CheckItemResult.QuantitaArtValoreErrato, Righe.CheckItem(R, Entrata, True))
        End Using
    End Sub

    <Fact>
    Public Sub Componenti_AddListAndDataRow()
        Reset()
        Using T As New DocProdTestate(F.DBParams), Comp As New DocProdRigaDistintaBaseComponenti(F.DBParams), Righe As New DocProdRighe(F.DBParams)
            ' Two headers with one row each: the second receives the copied components and is then
            ' cleared.
            Dim ID = AddTestata(T, 1), ID2 = AddTestata(T, 1)
            Dim C = NewComp(ID)
            Comp.AddItem(C)
            ' AddItem fills in the timestamp of the stored component.
            Assert.NotNull(C.TimeStamp)
            Dim L = Comp.ItemList(Nothing, "IDDocProdTestata = " & ID)
            Dim Row = L.Rows.Find(New Object() {ID, 1, 5001, 1})
            ' 20% waste on 2.5: 0.625 more, costing 1.25 at 0.002 a thousandth.
            Assert.Equal(0.625D, CDec(Row("QtaScartoCompDistintaBase")))
            Assert.Equal(1.25D, CDec(Row("CostoScartoCompDistintaBase")))
            Assert.Equal({"Articolo", "G", "1000"}, {Row("DescrTipoCompDistintaBase"), Row("SiglaUMRifCompDistintaBase"), CInt(Row("CoefConvUMRifCompDistintaBase"))}.Select(Function(x) x.ToString()))
            Dim D = DocProdRigaDistintaBaseComponenti.DataRow2Item(Row)
            ' QtaLordaScarto is 2.5 plus 0.625 waste, a value NewComp never set, taken from the
            ' list row.
            Assert.Equal({3.125D, 5D, 20D, 0.002D}, {D.QtaLordaScarto, D.Costo, D.PercScartoCompDistintaBase, D.CostoUnitarioCompDistintaBase})
            ' The listed components copied under another document.
            Comp.AddItems(ID2, L)
            Assert.Equal(3.125D, CDec(F.Scalar("SELECT QtaLordaScarto FROM DocProdRiga_DistintaBaseComp WHERE IDDocProdTestata = @p0", ID2)))
            ' Clearing the rows of ID2 also removes its components.
            Righe.ClearAllRows(ID2)
            Assert.Equal(0, Comp.ItemList(Nothing, "IDDocProdTestata = " & ID2).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Componenti_Costs()
        Reset()
        F.Exec("DELETE FROM ComponentiDistintaBaseCosti WHERE IDCompDistintaBase = 5001")
        ' Two costs for warehouse 5001, from January and from June, and one for warehouse 5002.
        F.Exec("INSERT INTO ComponentiDistintaBaseCosti (IDCompDistintaBase, IDRepProd, IDMagProd, DataInizioValidita, CostoUnitario) VALUES " &
               "(5001, 5001, 5001, '2031-01-01', 0.002), (5001, 5001, 5001, '2031-06-01', 0.003), (5001, 5001, 5002, '2031-01-01', 0.009)")
        Using Comp As New DocProdRigaDistintaBaseComponenti(F.DBParams)
            Assert.Equal(0.002D, Comp.ComputeCostoUnitarioComponente(#3/1/2031#, 5001, 5001, 5001))
            ' A cost starting on 1 June applies on that day even with a time of day, replacing the
            ' January one.
            Assert.Equal(0.003D, Comp.ComputeCostoUnitarioComponente(#6/1/2031 11:00:00 AM#, 5001, 5001, 5001))
            ' The third argument selects the warehouse-5002 cost of 0.009.
            Assert.Equal(0.009D, Comp.ComputeCostoUnitarioComponente(#3/1/2031#, 5001, 5002, 5001))
            ' No matching cost gives 0 rather than an error.
            Assert.Equal(0D, Comp.ComputeCostoUnitarioComponente(#3/1/2031#, 5001, 5001, 5999))
            ' In the reference unit (G) a thousandth at a time; in KG, 1000 G each. The quantity goes with 4 decimals.
            Assert.Equal(5D, Comp.ComputeCostoComponente(#3/1/2031#, 5001, 5001, 5001, 5002, 2.5D))
            Assert.Equal(5000D, Comp.ComputeCostoComponente(#3/1/2031#, 5001, 5001, 5001, 5001, 2.5D))
            ' 1.23456 rounds to 1.2346, and times 0.002 times 1000 gives 2.4692; unrounded it
            ' would be 2.46912.
            Assert.Equal(2.4692D, Comp.ComputeCostoComponente(#3/1/2031#, 5001, 5001, 5001, 5002, 1.23456D))
            ' No cost for the component gives a cost of 0.
            Assert.Equal(0D, Comp.ComputeCostoComponente(#3/1/2031#, 5001, 5001, 5999, 5002, 2.5D))
        End Using
    End Sub

End Class
