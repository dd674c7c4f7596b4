Imports System.Data.SqlClient

''' <summary>Production documents, their rows and bill-of-materials components, used as the library's callers use them.</summary>
<Collection("db")>
Public Class ProdTests

    Private ReadOnly F As DbFixture

    Public Sub New(F As DbFixture)
        Me.F = F
    End Sub

    ' Master rows of IDs 5001.. and no document of PV 5001 left from an earlier run.
    Private Sub Reset()
        F.Exec("DELETE FROM DocProdTestata WHERE IDPV = 5001")
        For Each T In {"RepartiProd:IDRepProd", "MagazziniProd:IDMagProd", "OperatoriProd:IDOperatoreProd"}
            Dim p = T.Split(":"c)
            F.Exec($"DELETE FROM {p(0)} WHERE {p(1)} = 5001")
            F.Exec($"INSERT INTO {p(0)} ({p(1)}, Codice, Descrizione) VALUES (5001, 'X', @p0)", p(0))
        Next
        F.Exec("DELETE FROM PuntiVendita WHERE IDPV = 5001")
        F.Exec("INSERT INTO PuntiVendita (IDPV, Codice, Descrizione) VALUES (5001, 'PV51', 'Laboratorio')")
        F.Exec("DELETE FROM UnitaMisura WHERE IDUnitaMisura IN (5001, 5002)")
        F.Exec("INSERT INTO UnitaMisura (IDUnitaMisura, Sigla) VALUES (5001, 'KG'), (5002, 'G')")
        F.Exec("DELETE FROM Articoli WHERE IDArt = 5001")
        F.Exec("INSERT INTO Articoli (IDArt, CodArt, Descrizione) VALUES (5001, 'PANE', 'Pane')")
        F.Exec("DELETE FROM ComponentiDistintaBase WHERE IDCompDistintaBase = 5001")
        F.Exec("INSERT INTO ComponentiDistintaBase (IDCompDistintaBase, Codice, Descrizione, CodTipo, CodTipoUtilizzo, IDUnitaMisura, IDUnitaMisuraRif, CoefConvUMRif) " &
               "VALUES (5001, 'FAR', 'Farina', 1, 2, 5001, 5002, 1000)")
    End Sub

    Private Function NewTestata(Data As Date, Optional Numero As String = "-1") As DocProdTestate.DocProdTestata
        Dim T As New DocProdTestate.DocProdTestata
        T.SetDefault()
        T.IDPV = 5001 : T.IDRepProd = 5001 : T.IDMagProd = 5001 : T.IDOperatoreProd = 5001
        T.Numero = Numero : T.Data = Data : T.Imponibile = 10D : T.Imposta = 2.2D
        Return T
    End Function

    Private Shared Function NewRiga(IDTestata As Long, NumRiga As Integer) As DocProdRighe.DocProdRiga
        Dim R As New DocProdRighe.DocProdRiga
        R.SetDefault()
        R.IDDocProdTestata = IDTestata : R.NumRiga = NumRiga
        R.IDArt = 5001 : R.CodArt = "PANE" : R.DescrArt = "Pane" : R.IDUnitaMisuraArt = 5001
        R.QuantitaArt = 3 : R.QtaMisuraArt = 1.5D : R.CostoArt = 2D : R.AliquotaIVA = 10D : R.Imponibile = 6D : R.Imposta = 0.6D
        R.IDArtDistintaBase = 5001 : R.TempoOperatore = 15
        R.IDCompDistintaBase = 5001 : R.CodCompDistintaBase = "FAR" : R.DescrCompDistintaBase = "Farina"
        R.IDUnitaMisuraCompDistinaBase = 5001 : R.QuantitaCompDistintaBase = 2.5D
        Return R
    End Function

    Private Shared Function NewComp(IDTestata As Long, NumRiga As Integer, NumRigaDB As Integer) As DocProdRigaDistintaBaseComponenti.DocProdRigaDistintaBaseComponente
        Dim C As New DocProdRigaDistintaBaseComponenti.DocProdRigaDistintaBaseComponente
        C.SetDefault()
        C.IDDocProdTestata = IDTestata : C.NumRiga = NumRiga : C.IDCompDistintaBase = 5001 : C.NumRigaDistintaBase = NumRigaDB
        C.DescrCompDistintaBase = "Farina" : C.IDUnitaMisuraCompDistintaBase = 5001 : C.IDUnitaMisura = 5001
        C.QuantitaCompDistintaBase = 2.5D : C.QtaCalcolataCompDistintaBase = 2.5D : C.Quantita = 2.5D
        C.PercScartoCompDistintaBase = 20D : C.CostoUnitarioCompDistintaBase = 0.002D : C.CostoCompDistintaBase = 5D : C.Costo = 5D
        Return C
    End Function

    <Fact>
    Public Sub Testata_AddGetUpdDel()
        Reset()
        Using Cls As New DocProdTestate(F.DBParams)
            Dim T = NewTestata(#3/5/2031#)
            Cls.AddItem(T)
            Assert.True(T.ID > 0)
            Assert.Equal("1", T.Numero)
            Dim G = Cls.GetItem(T.ID)
            Assert.Equal({5001, 5001, 5001, 5001}, {G.IDPV, G.IDRepProd, G.IDMagProd, G.IDOperatoreProd})
            Assert.Equal({"1", #3/5/2031#, 10D, 2.2D}, New Object() {G.Numero, G.Data, G.Imponibile, G.Imposta})
            Assert.Equal(T.TimeStamp, G.TimeStamp)
            G.CodStato = DocProdTestate.Stato.DaVerificare : G.CodTipo = DocProdTestate.Tipo.EntrataMagScaricoMateriePrime : G.Nota = "rivisto"
            Cls.UpdItem(G)
            Assert.NotEqual(T.TimeStamp, G.TimeStamp)
            Dim U = Cls.GetItem(T.ID)
            Assert.Equal(DocProdTestate.Stato.DaVerificare, U.CodStato)
            Assert.Equal(DocProdTestate.Tipo.EntrataMagScaricoMateriePrime, U.CodTipo)
            Assert.Equal("rivisto", U.Nota)
            Assert.Equal("1", Cls.GetNumeroDocTestata(T.ID))
            ' The rows and their components go with the header.
            Using Righe As New DocProdRighe(F.DBParams), Comp As New DocProdRigaDistintaBaseComponenti(F.DBParams)
                Righe.AddItem(NewRiga(T.ID, 1))
                Comp.AddItem(NewComp(T.ID, 1, 1))
            End Using
            Cls.DelItem(U)
            Assert.Equal(-1L, Cls.GetItem(T.ID).ID)
            Assert.Equal(0, CInt(F.Scalar("SELECT COUNT(*) FROM DocProdRiga_DistintaBaseComp WHERE IDDocProdTestata = @p0", T.ID)))
        End Using
    End Sub

    <Fact>
    Public Sub Testata_NumberingAndStaleWritesRefused()
        Reset()
        Using Cls As New DocProdTestate(F.DBParams)
            Dim A = NewTestata(#1/10/2031#, "7")
            Cls.AddItem(A)
            Dim B = NewTestata(#2/10/2031#)
            Cls.AddItem(B)
            Assert.Equal("8", B.Numero)
            ' Numbers run per type and year; a blank number is numbered too.
            Dim C = NewTestata(#2/10/2031#) : C.CodTipo = DocProdTestate.Tipo.EntrataMagScaricoMateriePrime
            Cls.AddItem(C)
            Assert.Equal("1", C.Numero)
            Dim D = NewTestata(#2/10/2032#, "")
            Cls.AddItem(D)
            Assert.Equal("1", Cls.GetItem(D.ID).Numero)
            ' An update or delete with a timestamp read before another write is refused and changes nothing.
            Dim Stale = Cls.GetItem(B.ID)
            B.Nota = "prima" : Cls.UpdItem(B)
            Stale.Nota = "seconda"
            Assert.Throws(Of SqlException)(Sub() Cls.UpdItem(Stale))
            Assert.Throws(Of SqlException)(Sub() Cls.DelItem(Stale))
            Assert.Equal("prima", Cls.GetItem(B.ID).Nota)
        End Using
    End Sub

    <Fact>
    Public Sub Testata_ListPagesAndCount()
        Reset()
        Using Cls As New DocProdTestate(F.DBParams)
            Dim IDs As New List(Of Long)
            For Each d In {#1/1/2031#, #1/3/2031#, #1/2/2031#}
                Dim T = NewTestata(d) : Cls.AddItem(T) : IDs.Add(T.ID)
            Next
            Dim V = Cls.GetItem(IDs(0)) : V.CodStato = DocProdTestate.Stato.DaVerificare : Cls.UpdItem(V)
            Dim dt = Cls.ItemList(Nothing, "IDPV = 5001", "Data")
            Assert.Equal(3, dt.Rows.Count)
            Assert.Equal(12.2D, CDec(dt.Rows.Find(IDs(1))("Totale")))
            Assert.Equal({"PV51", "RepartiProd", "MagazziniProd", "OperatoriProd", "Da verificare"},
                         {"CodPV", "DescrRepProd", "DescrMagProd", "DescrOperatoreProd", "DescrStato"}.Select(Function(c) dt.Rows.Find(IDs(0))(c).ToString()))
            Dim Few = Cls.ItemList({"IDDocProdTestata", "Numero"}, "IDPV = 5001")
            Assert.False(Few.Columns.Contains("Totale"))
            Assert.Equal(2, Cls.GetPageCount(2, "IDPV = 5001"))
            Assert.Equal(0, Cls.GetPageCount(2, "IDPV = 5999"))
            ' Pages run over CodStato DESC, Data DESC.
            Assert.Equal({IDs(0).ToString(), IDs(1).ToString()}, Cls.GetPageIDs(1, 2, "IDPV = 5001"))
            Assert.Equal({IDs(2).ToString()}, Cls.GetPageIDs(2, 2, "IDPV = 5001"))
            Assert.Empty(Cls.GetPageIDs(0, 2, "IDPV = 5001"))
            Assert.Equal(3, Cls.Count("IDPV = 5001"))
            Assert.Equal(1, Cls.Count("IDPV = 5001 AND CodStato = 999"))
        End Using
    End Sub

    <Fact>
    Public Sub Testata_CheckItem()
        Using Cls As New DocProdTestate(F.DBParams)
            Dim T = NewTestata(Today)
            Assert.Equal(DocProdTestate.CheckItemResult.OK, Cls.CheckItem(T))
            Dim x = NewTestata(Today) : x.Data = #1/1/1900#
            Assert.Equal(DocProdTestate.CheckItemResult.DataObbligatoria, Cls.CheckItem(x))
            x = NewTestata(Today) : x.IDRepProd = -1
            Assert.Equal(DocProdTestate.CheckItemResult.IDRepProdObbligatorio, Cls.CheckItem(x))
            x = NewTestata(Today) : x.IDMagProd = -1
            Assert.Equal(DocProdTestate.CheckItemResult.IDMagProdObbligatorio, Cls.CheckItem(x))
            x = NewTestata(Today) : x.IDOperatoreProd = -1
            Assert.Equal(DocProdTestate.CheckItemResult.IDOperatoreProdObbligatorio, Cls.CheckItem(x))
            ' Only the first missing field is told.
            T.SetDefault()
            Assert.Equal(DocProdTestate.CheckItemResult.IDPVObbligatorio, Cls.CheckItem(T))
        End Using
    End Sub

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
            Comp.AddItem(NewComp(ID, 1, 1))
            Dim G = Righe.GetItem(ID, 1)
            Assert.Equal({"PANE", "Pane", "FAR", "Farina"}, {G.CodArt, G.DescrArt, G.CodCompDistintaBase, G.DescrCompDistintaBase})
            Assert.Equal({5001, 5001, 5001, 5001, 3, 15}, {G.IDArt, G.IDUnitaMisuraArt, G.IDCompDistintaBase, G.IDUnitaMisuraCompDistinaBase, G.QuantitaArt, G.TempoOperatore})
            Assert.Equal({1.5D, 2D, 10D, 6D, 0.6D, 2.5D}, {G.QtaMisuraArt, G.CostoArt, G.AliquotaIVA, G.Imponibile, G.Imposta, G.QuantitaCompDistintaBase})
            Assert.Equal(R.TimeStamp, G.TimeStamp)
            ' A row read and saved back keeps its codes.
            G.QuantitaArt = 4
            Righe.UpdItem(G)
            Dim U = Righe.GetItem(ID, 1)
            Assert.Equal(4, U.QuantitaArt)
            Assert.Equal({"PANE", "FAR", "Farina"}, {U.CodArt, U.CodCompDistintaBase, U.DescrCompDistintaBase})
            Assert.Throws(Of SqlException)(Sub() Righe.UpdItem(R))
            Assert.Throws(Of SqlException)(Sub() Righe.DelItem(R))
            Assert.Equal(2, Righe.Count("IDDocProdTestata = " & ID))
            ' A deleted row takes its components with it.
            Righe.DelItem(U)
            Assert.Equal(-1, Righe.GetItem(ID, 1).NumRiga)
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
            Dim UMs = UM.ItemList({"IDUnitaMisura", "Sigla"}, "IDUnitaMisura IN (5001, 5002)", Nothing)
            ' The grid's rows go back in through AddItems.
            Dim dt = Righe.ItemList(Nothing, "IDDocProdTestata = -1")
            For n = 1 To 2
                Dim Row = dt.NewRow()
                Dim R = NewRiga(-1, n)
                If n = 2 Then R.IDUnitaMisuraCompDistinaBase = -1
                DocProdRighe.Item2DataRow(R, Row, UMs)
                dt.Rows.Add(Row)
            Next
            Assert.Equal({"KG", ""}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("SiglaUMCompDistintaBase").ToString()))
            Righe.AddItems(ID, dt)
            Dim L = Righe.ItemList(Nothing, "IDDocProdTestata = " & ID, "NumRiga")
            Assert.Equal(2, L.Rows.Count)
            Dim Row1 = L.Rows.Find(New Object() {ID, 1})
            Assert.Equal(6.6D, CDec(Row1("Totale")))
            Assert.Equal({"KG", "PANE", "PANE - Pane", "1", "2"},
                         {"SiglaUMArt", "CodArtDistintaBase", "DescrEstesaArtDistintaBase", "CodTipoTestata", "CodTipoUtilizoCompDistintaBase"}.Select(Function(c) Row1(c).ToString()))
            Dim Back = DocProdRighe.DataRow2Item(Row1)
            Assert.Equal(ID, Back.IDDocProdTestata)
            Assert.Equal({"PANE", "FAR", "Farina"}, {Back.CodArt, Back.CodCompDistintaBase, Back.DescrCompDistintaBase})
            Assert.Equal(Righe.GetItem(ID, 1).TimeStamp, Back.TimeStamp)
            Assert.Equal(-1, DocProdRighe.DataRow2Item(L.Rows.Find(New Object() {ID, 2})).IDUnitaMisuraCompDistinaBase)
            Assert.Equal(5L, DocProdRighe.DataRow2Item(Row1, 5L).IDDocProdTestata)
        End Using
    End Sub

    <Fact>
    Public Sub Righe_CheckItem()
        Using Righe As New DocProdRighe()
            Dim Uscita = DocProdTestate.Tipo.UscitaMagCaricoMateriePrime, Entrata = DocProdTestate.Tipo.EntrataMagScaricoMateriePrime
            Dim R = NewRiga(1, 1)
            Assert.Equal(DocProdRighe.CheckItemResult.OK, Righe.CheckItem(R, Uscita, True))
            R.QtaMisuraArt = 0
            Assert.Equal(DocProdRighe.CheckItemResult.OK, Righe.CheckItem(R, Uscita))
            Assert.Equal(DocProdRighe.CheckItemResult.QtaMisuraArtValoreErrato, Righe.CheckItem(R, Uscita, True))
            R.QuantitaArt = 0
            Assert.Equal(DocProdRighe.CheckItemResult.QuantitaArtValoreErrato, Righe.CheckItem(R, Uscita, True))
            ' Taking out raw materials needs the component and its quantity; bringing in the product needs its BOM.
            R = NewRiga(1, 1) : R.QuantitaCompDistintaBase = 0
            Assert.Equal(DocProdRighe.CheckItemResult.QuantitaComponenteDistintaBaseValoreErrato, Righe.CheckItem(R, Uscita))
            R.IDCompDistintaBase = -1
            Assert.Equal(DocProdRighe.CheckItemResult.IDCompDistintaBaseObbligatorio, Righe.CheckItem(R, Uscita))
            Assert.Equal(DocProdRighe.CheckItemResult.OK, Righe.CheckItem(R, Entrata))
            R.IDArtDistintaBase = -1
            Assert.Equal(DocProdRighe.CheckItemResult.IDArtDistintaBaseObbligatorio, Righe.CheckItem(R, Entrata))
        End Using
    End Sub

    <Fact>
    Public Sub Componenti_AddListAndDataRow()
        Reset()
        Using T As New DocProdTestate(F.DBParams), Comp As New DocProdRigaDistintaBaseComponenti(F.DBParams)
            Dim ID = AddTestata(T, 1), ID2 = AddTestata(T, 1)
            Dim C = NewComp(ID, 1, 1)
            Comp.AddItem(C)
            Assert.NotNull(C.TimeStamp)
            Dim L = Comp.ItemList(Nothing, "IDDocProdTestata = " & ID)
            Dim Row = L.Rows.Find(New Object() {ID, 1, 5001, 1})
            ' 20% waste on 2.5: 0.625 more, costing 1.25 at 0.002 a thousandth.
            Assert.Equal(0.625D, CDec(Row("QtaScartoCompDistintaBase")))
            Assert.Equal(1.25D, CDec(Row("CostoScartoCompDistintaBase")))
            Assert.Equal({"Articolo", "KG", "G", "KG"},
                         {"DescrTipoCompDistintaBase", "SiglaUMCompDistintaBase", "SiglaUMRifCompDistintaBase", "SiglaUM"}.Select(Function(x) Row(x).ToString()))
            Assert.Equal(1000D, CDec(Row("CoefConvUMRifCompDistintaBase")))
            Dim D = DocProdRigaDistintaBaseComponenti.DataRow2Item(Row)
            Assert.Equal({3.125D, 5D, 20D, 0.002D}, {D.QtaLordaScarto, D.Costo, D.PercScartoCompDistintaBase, D.CostoUnitarioCompDistintaBase})
            ' The listed components copied under another document.
            Comp.AddItems(ID2, L)
            Dim L2 = Comp.ItemList({"IDDocProdTestata", "NumRiga", "IDCompDistintaBase", "NumRigaDistintaBase", "Quantita", "QtaLordaScarto", "PercScartoCompDistintaBase", "CostoUnitarioCompDistintaBase", "Costo"},
                                   "IDDocProdTestata = " & ID2)
            Assert.Equal(3.125D, CDec(L2.Rows(0)("QtaLordaScarto")))
            Using Righe As New DocProdRighe(F.DBParams)
                Righe.ClearAllRows(ID2)
            End Using
            Assert.Equal(0, Comp.ItemList(Nothing, "IDDocProdTestata = " & ID2).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Componenti_Costs()
        Reset()
        F.Exec("DELETE FROM ComponentiDistintaBaseCosti WHERE IDCompDistintaBase = 5001")
        F.Exec("INSERT INTO ComponentiDistintaBaseCosti (IDCompDistintaBase, IDRepProd, IDMagProd, DataInizioValidita, CostoUnitario) VALUES " &
               "(5001, 5001, 5001, '2031-01-01', 0.002), (5001, 5001, 5001, '2031-06-01', 0.003), (5001, 5001, 5002, '2031-01-01', 0.009)")
        Using Comp As New DocProdRigaDistintaBaseComponenti(F.DBParams)
            Assert.Equal(0.002D, Comp.ComputeCostoUnitarioComponente(#3/1/2031#, 5001, 5001, 5001))
            Assert.Equal(0.003D, Comp.ComputeCostoUnitarioComponente(#6/1/2031 11:00:00 AM#, 5001, 5001, 5001))
            Assert.Equal(0.009D, Comp.ComputeCostoUnitarioComponente(#3/1/2031#, 5001, 5002, 5001))
            Assert.Equal(0D, Comp.ComputeCostoUnitarioComponente(#12/31/2030#, 5001, 5001, 5001))
            Assert.Equal(0D, Comp.ComputeCostoUnitarioComponente(#3/1/2031#, 5001, 5001, 5999))
            ' In the reference unit (G) a thousandth at a time; in KG, 1000 G each. The quantity goes with 4 decimals.
            Assert.Equal(5D, Comp.ComputeCostoComponente(#3/1/2031#, 5001, 5001, 5001, 5002, 2.5D))
            Assert.Equal(5000D, Comp.ComputeCostoComponente(#3/1/2031#, 5001, 5001, 5001, 5001, 2.5D))
            Assert.Equal(2.4692D, Comp.ComputeCostoComponente(#3/1/2031#, 5001, 5001, 5001, 5002, 1.23456D))
            Assert.Equal(0D, Comp.ComputeCostoComponente(#3/1/2031#, 5001, 5001, 5999, 5002, 2.5D))
        End Using
    End Sub

End Class
