''' <summary>Stock transfers between points of sale, used as the library's callers use them.</summary>
<Collection("db")>
Public Class TrasfTests

    ''' <summary>
    ''' Fixture shared by every test in the "db" collection, giving the connection parameters
    ''' (DBParams) and the raw SQL helper Exec.
    ''' </summary>
    Private ReadOnly F As DbFixture

    Public Sub New(F As DbFixture)
        Me.F = F
    End Sub

    Private Sub Reset()
        F.Exec("DELETE FROM DocTrasfMerciTestata WHERE IDPVSorg = 5011")
        F.Exec("DELETE FROM PuntiVendita WHERE IDPV IN (5011, 5012)")
        F.Exec("INSERT INTO PuntiVendita (IDPV, Codice, Descrizione) VALUES (5011, 'PV11', 'Centro'), (5012, 'PV12', 'Stazione')")
        F.Exec("DELETE FROM UnitaMisura WHERE IDUnitaMisura = 5011")
        F.Exec("INSERT INTO UnitaMisura (IDUnitaMisura, Sigla) VALUES (5011, 'PZ')")
        F.Exec("DELETE FROM Articoli WHERE IDArt = 5011")
        F.Exec("INSERT INTO Articoli (IDArt, CodArt, Descrizione, FLAbilitaGestLotti) VALUES (5011, 'LATTE', 'Latte', 1)")
        F.Exec("DELETE FROM ArticoloStoricoLotti WHERE IDLotto = 5011")
        F.Exec("INSERT INTO ArticoloStoricoLotti (IDLotto, IDArt, Lotto, CodTipo, DataLotto, DataScadenza) VALUES (5011, 5011, 'L7', 0, '2031-02-01', '2031-02-20')")
    End Sub

    ''' <summary>
    ''' Numero -1 asks AddItem to assign the next number. Imponibile 10 and Imposta 1 show up in the
    ''' list as Totale 11.
    ''' </summary>
    Private Shared Function NewTestata(Optional Numero As Integer = -1, Optional Suffisso As String = "") As DocTrasfMerciTestate.DocTrasfMerciTestata
        Dim T As DocTrasfMerciTestate.DocTrasfMerciTestata : T.SetDefault()
        T.IDPVSorg = 5011 : T.IDPVDest = 5012 : T.Numero = Numero : T.Suffisso = Suffisso
        T.Imponibile = 10D : T.Imposta = 1D : T.NumColli = 2
        Return T
    End Function

    ''' <summary>
    ''' One article row of 3 pieces at cost 2 with 10% VAT, so its list Totale is 3 × 2 × 1.10 =
    ''' 6.60.
    ''' </summary>
    Private Shared Function NewRiga(IDTestata As Long, NumRiga As Integer) As DocTrasfMerciRighe.DocTrasfMerciRiga
        Dim R As DocTrasfMerciRighe.DocTrasfMerciRiga : R.SetDefault()
        R.IDDocTrasfMerciTestata = IDTestata : R.NumRiga = NumRiga : R.CodTipo = DocTrasfMerciRighe.Tipo.Articolo
        R.IDArt = 5011 : R.IDLotto = 5011 : R.CodArt = "LATTE" : R.Descrizione = "Latte" : R.AliquotaIVA = 10D
        R.Costo = 2D : R.IDUnitaMisura = 5011 : R.Quantita = 3
        Return R
    End Function

    <Fact>
    Public Sub Testata_AddGetUpdDel()
        Reset()
        Using Cls As New DocTrasfMerciTestate(F.DBParams), Righe As New DocTrasfMerciRighe(F.DBParams)
            ' A new transfer dated now is numbered and found again by its day.
            Dim T = NewTestata()
            ' AddItem writes the new ID, Numero and timestamp back into T, which the asserts below
            ' read.
            Cls.AddItem(T)
            Assert.Equal(1, T.Numero)
            ' The lookup key is source point of sale, number and day. Number 2 was never issued,
            ' so that lookup gives -1.
            Assert.Equal(T.ID, Cls.GetItemID(5011, 1, Today))
            Assert.Equal(-1L, Cls.GetItemID(5011, 2, Today))
            Dim G = Cls.GetItem(T.ID)
            ' GetItem joins the shop codes of both ends, and an empty suffix comes back as "".
            Assert.Equal({"PV11", "PV12", ""}, {G.CodPVSorg, G.CodPVDest, G.Suffisso})
            Assert.Equal({Today, 10D, 1D, 2, False}, New Object() {G.Data, G.Imponibile, G.Imposta, G.NumColli, G.IsDocRif})
            G.CodStato = DocTrasfMerciTestate.Stato.DaVerificare : G.IsDocRif = True : G.Nota = "furgone"
            Cls.UpdItem(G)
            Dim U = Cls.GetItem(T.ID)
            Assert.Equal({DocTrasfMerciTestate.Stato.DaVerificare, True, "furgone"}, New Object() {U.CodStato, U.IsDocRif, U.Nota})
            Assert.Equal(1, Cls.GetNumeroDocTestata(T.ID))
            ' The rows go with the header.
            Righe.AddItem(NewRiga(T.ID, 1))
            Cls.DelItem(U)
            ' A missing header is returned as an item with ID -1, not as Nothing.
            Assert.Equal(-1L, Cls.GetItem(T.ID).ID)
            Assert.Equal(0, Righe.Count("IDDocTrasfMerciTestata = " & T.ID))
        End Using
    End Sub

    <Fact>
    Public Sub Testata_NumberingListsPagesStaleDocRifExport()
        Reset()
        Using Cls As New DocTrasfMerciTestate(F.DBParams)
            ' A keeps its given 7. B gets 8 although its date is earlier, so the next number
            ' follows the highest one rather than date order. C's suffix "B" starts its own run at
            ' 1.
            Dim A = NewTestata(7) : A.Data = #1/3/2031# : Cls.AddItem(A)
            Dim B = NewTestata() : B.Data = #1/1/2031# : Cls.AddItem(B)
            Dim C = NewTestata(-1, "B") : C.Data = #1/2/2031# : Cls.AddItem(C)
            ' Numbers run per source shop and suffix.
            Assert.Equal({7, 8, 1}, {A.Numero, B.Numero, C.Numero})
            ' Stale keeps B's timestamp from before the update. Both UpdItem and DelItem then
            ' raise SqlException, and B keeps the state written by the successful update.
            Dim Stale = Cls.GetItem(B.ID)
            B.CodStato = DocTrasfMerciTestate.Stato.DaVerificare : Cls.UpdItem(B)
            Assert.Throws(Of SqlClient.SqlException)(Sub() Cls.UpdItem(Stale))
            Assert.Throws(Of SqlClient.SqlException)(Sub() Cls.DelItem(Stale))
            Assert.Equal(DocTrasfMerciTestate.Stato.DaVerificare, Cls.GetItem(B.ID).CodStato)
            ' The list is keyed on the header ID, which is what lets Rows.Find work. Totale = 10 +
            ' 1.
            Dim Row = Cls.ItemList(Nothing, "IDPVSorg = 5011", "Data").Rows.Find(A.ID)
            Assert.Equal(11D, CDec(Row("Totale")))
            Assert.Equal({"Centro", "Stazione", "Verificato"}, {"DescrPVSorg", "DescrPVDest", "DescrStato"}.Select(Function(n) Row(n).ToString()))
            ' The filter may use the joined column CodPVSorg. Sorting by Data gives B (1 Jan), C
            ' (2 Jan), A (3 Jan).
            Assert.Equal({B.ID, C.ID, A.ID}, Cls.GetItemIDs("CodPVSorg = 'PV11'", "Data"))
            Assert.Empty(Cls.GetItemIDs("IDPVSorg = 5999"))
            ' Pages run over CodStato DESC, Data DESC.
            Assert.Equal(2, Cls.GetPageCount(2, "IDPVSorg = 5011"))
            Assert.Equal({B.ID.ToString(), A.ID.ToString()}, Cls.GetPageIDs(1, 2, "IDPVSorg = 5011"))
            Assert.Equal({C.ID.ToString()}, Cls.GetPageIDs(2, 2, "IDPVSorg = 5011"))
            ' An imported row keeps its number and date but brings no timestamp; negative ID and number mean new.
            Dim I = Cls.DataRow2Item(Row)
            Assert.Equal({A.ID, 7L, #1/3/2031#}, New Object() {I.ID, CLng(I.Numero), I.Data})
            Assert.Null(I.TimeStamp)
            ' Negative values read from a row are normalised to -1, so the item counts as new and
            ' unnumbered.
            Row("IDDocTrasfMerciTestata") = -5 : Row("Numero") = -3
            I = Cls.DataRow2Item(Row)
            Assert.Equal({-1L, -1L}, {I.ID, CLng(I.Numero)})
            ' Only the first reference takes the document.
            Assert.True(Cls.CheckDocRif(A.ID))
            Assert.False(Cls.CheckDocRif(A.ID))
            ' Both overloads are used, the array one and the single-ID one. Together they flag all
            ' three headers.
            Cls.SetExportFlag({A.ID, B.ID})
            Cls.SetExportFlag(C.ID)
            Assert.Equal(3, Cls.Count("IDPVSorg = 5011 AND FLEsportato = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckItem_HeaderAndRow()
        Using Cls As New DocTrasfMerciTestate(F.DBParams), Righe As New DocTrasfMerciRighe(F.DBParams)
            Dim T = NewTestata()
            ' Each step breaks one more rule, and the result is the rule checked first. The date
            ' outranks the source, the source outranks the destination, and a missing destination
            ' outranks identical shops.
            Assert.Equal(DocTrasfMerciTestate.CheckItemResult.OK, Cls.CheckItem(T))
            T.IDPVDest = 5011
            Assert.Equal(DocTrasfMerciTestate.CheckItemResult.PVDestSorgIdentici, Cls.CheckItem(T))
            T.IDPVDest = -1
            Assert.Equal(DocTrasfMerciTestate.CheckItemResult.PuntoVenditaDestObbligatorio, Cls.CheckItem(T))
            T.IDPVSorg = -1
            Assert.Equal(DocTrasfMerciTestate.CheckItemResult.PuntoVenditaSorgObbligatorio, Cls.CheckItem(T))
            T.Data = #1/1/1900#
            Assert.Equal(DocTrasfMerciTestate.CheckItemResult.DataObbligatoria, Cls.CheckItem(T))
            Dim R = NewRiga(1, 1)
            Assert.Equal(DocTrasfMerciRighe.CheckItemResult.OK, Righe.CheckItem(R))
            Assert.Equal(DocTrasfMerciRighe.CheckItemResult.QtaMisuraValoreErrato, Righe.CheckItem(R, True))
            R.Quantita = 0
            Assert.Equal(DocTrasfMerciRighe.CheckItemResult.QuantitaValoreErrato, Righe.CheckItem(R, True))
        End Using
    End Sub

    <Fact>
    Public Sub Righe_AddGetUpdDelClear()
        Reset()
        Using T As New DocTrasfMerciTestate(F.DBParams), Righe As New DocTrasfMerciRighe(F.DBParams)
            Dim H = NewTestata() : T.AddItem(H)
            Dim R = NewRiga(H.ID, 1)
            Righe.AddItem(R)
            Righe.AddItem(NewRiga(H.ID, 2))
            Dim G = Righe.GetItem(H.ID, 1)
            Assert.Equal({"LATTE", "Latte"}, {G.CodArt, G.Descrizione})
            ' A row that refers to no sales document reads back IDDocVendTestataRif -1.
            Assert.Equal({5011L, 3L, -1L}, {G.IDLotto, CLng(G.Quantita), G.IDDocVendTestataRif})
            G.QtaMisura = 1.5D : G.CodTipo = DocTrasfMerciRighe.Tipo.Valorizzata
            Righe.UpdItem(G)
            Dim U = Righe.GetItem(H.ID, 1)
            ' The Valorizzata type is stored as 2.
            Assert.Equal({1.5D, 2D}, {U.QtaMisura, CDec(U.CodTipo)})
            ' R still holds the timestamp from AddItem, which the update of G has made stale.
            Assert.Throws(Of SqlClient.SqlException)(Sub() Righe.UpdItem(R))
            Assert.Throws(Of SqlClient.SqlException)(Sub() Righe.DelItem(R))
            Righe.DelItem(U)
            ' A missing row comes back with NumRiga -1.
            Assert.Equal(-1, Righe.GetItem(H.ID, 1).NumRiga)
            Assert.Equal(1, Righe.Count("IDDocTrasfMerciTestata = " & H.ID))
            Righe.ClearAllRows(H.ID)
            Assert.Equal(0, Righe.Count("IDDocTrasfMerciTestata = " & H.ID))
        End Using
    End Sub

    <Fact>
    Public Sub Righe_ListAndDataRows()
        Reset()
        Using T As New DocTrasfMerciTestate(F.DBParams), Righe As New DocTrasfMerciRighe(F.DBParams), UM As New TPAnag.UnitaMisura(F.DBParams)
            Dim H = NewTestata() : T.AddItem(H)
            ' Lookup table of units, used by Item2DataRow to fill SiglaUnitaMisura.
            Dim UMs = UM.ItemList({"IDUnitaMisura", "Sigla"}, "IDUnitaMisura = 5011", Nothing)
            ' The grid's rows go back in through AddItems; a row without unit or with a blank lot is fine.
            Dim dt = Righe.ItemList(Nothing, "IDDocTrasfMerciTestata = -1")
            For n = 1 To 2
                Dim R = NewRiga(-1, n)
                If n = 2 Then R.IDUnitaMisura = -1 : R.IDLotto = -1 : R.QtaMisura = 0.5D
                Dim Row = dt.NewRow()
                DocTrasfMerciRighe.Item2DataRow(R, Row, UMs)
                If n = 2 Then Row("IDLotto") = DBNull.Value
                dt.Rows.Add(Row)
            Next
            Assert.Equal({"PZ", ""}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("SiglaUnitaMisura").ToString()))
            ' AddItems saves every row of dt under H.ID, although the rows were built with header
            ' -1.
            Righe.AddItems(H.ID, dt)
            Dim L = Righe.ItemList(Nothing, "IDDocTrasfMerciTestata = " & H.ID, "NumRiga")
            ' Priced by pieces, or by the measured quantity when there is one.
            Assert.Equal({6.6D, 1.1D}, L.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Totale"))))
            ' The list's key is (header ID, NumRiga).
            Dim Row1 = L.Rows.Find(New Object() {H.ID, 1})
            Dim I = DocTrasfMerciRighe.DataRow2Item(Row1)
            Assert.Equal({"L7", "PZ"}, {I.Lotto, Row1("SiglaUnitaMisura").ToString()})
            Assert.Equal({#2/1/2031#, #2/20/2031#}, {I.DataLotto, I.DataScadenzaLotto})
            Assert.True(I.FLAbilitaGestLotti)
            ' A list row carries the stored timestamp, so the item built from it can be saved
            ' again.
            Assert.Equal(Righe.GetItem(H.ID, 1).TimeStamp, I.TimeStamp)
            ' The second argument replaces the header ID. The null lot becomes -1, with an empty
            ' Lotto and a DataLotto of 1/1/1900.
            I = DocTrasfMerciRighe.DataRow2Item(L.Rows.Find(New Object() {H.ID, 2}), 7L)
            Assert.Equal({7L, -1L}, {I.IDDocTrasfMerciTestata, I.IDLotto})
            Assert.Equal({"", #1/1/1900#}, New Object() {I.Lotto, I.DataLotto})
        End Using
    End Sub

End Class
