Imports System.Data.SqlClient

<Collection("db")>
Public Class FatturaPATests
    Private ReadOnly F As DbFixture
    Public Sub New(F As DbFixture)
        Me.F = F
    End Sub

    ''' <summary>
    ''' The shop and supplier IDs sit inside the 6000–6999 range that Reset clears.
    ''' </summary>
    Private Const PV As Integer = 6000
    Private Const Forn As Integer = 6000

    Private Sub Reset()
        ' This removes every header for shops or suppliers from 6000 to 6999, including one moved
        ' to shop 6002 by UpdInfoGestionale, before the joined shop and supplier rows are
        ' recreated.
        F.Exec("DELETE FROM FatturaPA_Testata WHERE IDPV BETWEEN 6000 AND 6999 OR IDFornitore BETWEEN 6000 AND 6999")
        F.Exec("DELETE FROM PuntiVendita WHERE IDPV = @p0", PV)
        F.Exec("INSERT INTO PuntiVendita (IDPV, Codice, Descrizione) VALUES (@p0, 'PV6000', 'Negozio Centro')", PV)
        F.Exec("DELETE FROM Fornitori WHERE IDFornitore = @p0", Forn)
        F.Exec("INSERT INTO Fornitori (IDFornitore, Codice, RagioneSociale) VALUES (@p0, 'F6000', 'Latteria Sociale')", Forn)
    End Sub

    Private Shared Function NewFattura(Numero As String, Data As Date) As FatturePA.FatturaPA
        Dim Item As New FatturePA.FatturaPA
        ' SetDefault runs first so it cannot overwrite the fields assigned after it.
        Item.SetDefault()
        Item.Numero = Numero : Item.Data = Data
        Item.IDPV = PV : Item.IDFornitore = Forn
        Item.ImportoTotale = 122D : Item.Causale = "Merce"
        Item.Cedente_IDCodice = "01234567890" : Item.Cedente_Denominazione = "Latteria Sociale"
        Return Item
    End Function

    <Fact>
    Public Sub Testata_AddGetFindUpdate()
        Reset()
        Using FPA As New FatturePA(F.DBParams)
            Dim Item = NewFattura("A/6001", New Date(2030, 3, 10))
            ' AddItem writes the new ID and TimeStamp back into Item, and the asserts read them
            ' there.
            FPA.AddItem(Item)
            Assert.True(Item.ID > 0)
            Assert.NotNull(Item.TimeStamp)

            ' Type, number and date must all match. Changing only the type, or moving the date by
            ' one day, gives -1.
            Assert.Equal(Item.ID, FPA.GetItemID(FatturePA.Tipo.Fattura, "A/6001", New Date(2030, 3, 10)))
            Assert.Equal(-1L, FPA.GetItemID(FatturePA.Tipo.NotaCredito, "A/6001", New Date(2030, 3, 10)))
            Assert.Equal(-1L, FPA.GetItemID(FatturePA.Tipo.Fattura, "A/6001", New Date(2030, 3, 11)))

            Dim Read = FPA.GetItem(Item.ID)
            Assert.Equal("A/6001", Read.Numero)
            Assert.Equal(New Date(2030, 3, 10), Read.Data)
            ' CodStato was never assigned, so the stored state must default to DaVerificare.
            Assert.Equal(FatturePA.Stato.DaVerificare, Read.CodStato)
            Assert.Equal(122D, Read.ImportoTotale)
            Assert.Equal("Latteria Sociale", Read.Cedente_Denominazione)
            ' An unset nation ID reads back as -1, and an unset Nota reads back as an empty
            ' string.
            Assert.Equal(-1, Read.Committente_SedeIDNazione)
            Assert.Equal(String.Empty, Read.Nota)
            ' A missing ID gives an item with ID -1, not an exception.
            Assert.Equal(-1L, FPA.GetItem(-5).ID)

            Dim OldTS = Read.TimeStamp
            Read.ImportoTotale = 150D : Read.CodTipo = FatturePA.Tipo.NotaCredito
            ' UpdItem writes the row's new timestamp back into Read.
            FPA.UpdItem(Read)
            Assert.NotEqual(OldTS, Read.TimeStamp)
            Assert.Equal(150D, FPA.GetItem(Item.ID).ImportoTotale)
            ' Changing CodTipo moves the header under the NotaCredito lookup for the same number
            ' and date.
            Assert.Equal(Item.ID, FPA.GetItemID(FatturePA.Tipo.NotaCredito, "A/6001", New Date(2030, 3, 10)))

            ' A stale timestamp is refused and changes nothing.
            Dim Stale = Read : Stale.TimeStamp = OldTS : Stale.ImportoTotale = 1D
            ' An update carrying the old timestamp must fail with SqlException. The next line
            ' confirms the amount is still 150.
            Assert.Throws(Of SqlException)(Sub() FPA.UpdItem(Stale))
            Assert.Equal(150D, FPA.GetItem(Item.ID).ImportoTotale)

            ' UpdInfoGestionale sets PV, supplier, state and note, and gives the row a new timestamp.
            FPA.UpdInfoGestionale(Item.ID, 6002, -1, FatturePA.Stato.Verificato_Trasmesso, "Controllata dall'ufficio")
            ' The fields set by UpdInfoGestionale are read back, including supplier -1.
            Dim Info = FPA.GetItem(Item.ID)
            Assert.Equal(6002, Info.IDPV)
            Assert.Equal(-1, Info.IDFornitore)
            Assert.Equal(FatturePA.Stato.Verificato_Trasmesso, Info.CodStato)
            Assert.Equal("Controllata dall'ufficio", Info.Nota)
            Assert.NotEqual(Read.TimeStamp, Info.TimeStamp)
        End Using
    End Sub

    <Fact>
    Public Sub Testata_ListPagesCount()
        Reset()
        Using FPA As New FatturePA(F.DBParams)
            Dim IDs As New List(Of Long)
            ' Three headers, L1 to L3, are dated 1, 2 and 3 April 2030.
            For i = 1 To 3
                Dim Item = NewFattura("L" & i, New Date(2030, 4, i))
                FPA.AddItem(Item)
                IDs.Add(Item.ID)
            Next
            Dim Filter = "IDPV = 6000"

            ' With no column list, the rows also carry the joined supplier, shop and state
            ' descriptions.
            Dim DT = FPA.ItemList(Nothing, Filter, "Data")
            Assert.Equal(3, DT.Rows.Count)
            Assert.Equal("IDFatturaPA", DT.PrimaryKey.Single().ColumnName)
            Assert.Equal("L1", CStr(DT.Rows(0)("Numero")))
            Assert.Equal("Latteria Sociale", CStr(DT.Rows(0)("Fornitore")))
            Assert.Equal("Negozio Centro", CStr(DT.Rows(0)("PuntoVendita")))
            Assert.Equal("Da verificare", CStr(DT.Rows(0)("DescrStato")))
            ' The date is compared as yyyymmdd text, so 20300402 keeps L2 and L3.
            Assert.Equal(2, FPA.ItemList({"IDFatturaPA", "Numero"}, Filter & " AND Data >= '20300402'").Rows.Count)

            Assert.Equal(3, FPA.Count(Filter))
            ' Page counts round up: 3 rows at 2 per page make 2 pages, and at 3 per page make 1. A
            ' filter matching nothing gives 0.
            Assert.Equal(2, FPA.GetPageCount(2, Filter))
            Assert.Equal(1, FPA.GetPageCount(3, Filter))
            Assert.Equal(0, FPA.GetPageCount(2, "IDPV = -6000"))
            ' Newest first by default; another order on request.
            Assert.Equal({IDs(2).ToString, IDs(1).ToString}, FPA.GetPageIDs(1, 2, Filter))
            ' IDs come back as strings. The second page of size 2 holds only the oldest header.
            Assert.Equal({IDs(0).ToString}, FPA.GetPageIDs(2, 2, Filter))
            ' Ordering by Numero ascending puts L1 before L2.
            Assert.Equal({IDs(0).ToString, IDs(1).ToString}, FPA.GetPageIDs(1, 2, Filter, "Numero"))
        End Using
    End Sub

    <Fact>
    Public Sub Righe_AddListRiepilogoIVA()
        Reset()
        Using FPA As New FatturePA(F.DBParams), Righe As New FatturaPARighe(F.DBParams)
            Dim Testata = NewFattura("R1", New Date(2030, 5, 2))
            FPA.AddItem(Testata)
            ' Each added line has quantity 2 and a unit price of half its total.
            Dim Add = Sub(NumRiga As Integer, Aliquota As Decimal, Totale As Decimal)
                          Dim Riga As New FatturaPARighe.FatturaPARiga
                          Riga.SetDefault()
                          Riga.IDFatturaPA = Testata.ID : Riga.NumRiga = NumRiga
                          Riga.Descrizione = "Riga " & NumRiga : Riga.Quantita = 2D
                          Riga.PrezzoUnitario = Totale / 2 : Riga.AliquotaIVA = Aliquota : Riga.PrezzoTotale = Totale
                          Righe.AddItem(Riga)
                          Assert.NotNull(Riga.TimeStamp)
                      End Sub
            ' Two lines are at 22% (100.50 and 50.25) and one is at 10% (40).
            Add(1, 22D, 100.5D)
            Add(2, 10D, 40D)
            Add(3, 22D, 50.25D)

            Dim DT = Righe.ItemList(Nothing, "IDFatturaPA = " & Testata.ID, "NumRiga")
            Assert.Equal(3, DT.Rows.Count)
            ' The line table is keyed on header and line number together.
            Assert.Equal({"IDFatturaPA", "NumRiga"}, DT.PrimaryKey.Select(Function(c) c.ColumnName))
            Assert.Equal("Riga 2", CStr(DT.Rows(1)("Descrizione")))
            ' DataInizioPeriodo was never set and reads back as 1900-01-01.
            Assert.Equal(New Date(1900, 1, 1), CDate(DT.Rows(1)("DataInizioPeriodo")))

            ' One line per VAT rate, Imposta rounded on the rate's total.
            Dim Riep = Righe.GetRiepilogoIVA(Testata.ID)
            ' Summary rows come ordered by rate, 10 then 22.
            Assert.Equal(2, Riep.Rows.Count)
            Assert.Equal(10D, CDec(Riep.Rows(0)("AliquotaIVA")))
            Assert.Equal(40D, CDec(Riep.Rows(0)("Imponibile")))
            Assert.Equal(4D, CDec(Riep.Rows(0)("Imposta")))
            Assert.Equal(150.75D, CDec(Riep.Rows(1)("Imponibile")))
            ' 150.75 × 0.22 = 33.165, which rounds to 33.17.
            Assert.Equal(33.17D, CDec(Riep.Rows(1)("Imposta")))
            ' An unknown header gives an empty summary, not an error.
            Assert.Equal(0, Righe.GetRiepilogoIVA(-1).Rows.Count)

            ' Deleting the header takes its rows with it.
            F.Exec("DELETE FROM FatturaPA_Testata WHERE IDFatturaPA = @p0", Testata.ID)
            ' Deleting the header directly must leave no lines for it.
            Assert.Equal(0, Righe.ItemList(Nothing, "IDFatturaPA = " & Testata.ID).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Pagamenti_AddList()
        Reset()
        Using FPA As New FatturePA(F.DBParams), Pag As New FatturaPAPagamenti(F.DBParams)
            Dim Testata = NewFattura("P1", New Date(2030, 6, 1))
            FPA.AddItem(Testata)
            Dim Item As New FatturaPAPagamenti.FatturaPAPagamento
            Item.SetDefault()
            Item.IDFatturaPA = Testata.ID
            ' The Bonifico mode must come back described as "MP05 bonifico".
            Item.CodModalita = FatturaPAPagamenti.Modalita.Bonifico
            Item.DataScadenza = New Date(2030, 7, 1) : Item.GGTermini = 30
            Item.Importo = 122D : Item.IBAN = "IT60X0542811101000000123456"
            Pag.AddItem(Item)
            Assert.True(Item.ID > 0)
            Assert.NotNull(Item.TimeStamp)

            Dim DT = Pag.ItemList(Nothing, "IDFatturaPA = " & Testata.ID)
            Assert.Equal("IDFatturaPAPagamento", DT.PrimaryKey.Single().ColumnName)
            ' Rows.Find relies on IDFatturaPAPagamento being the key, as checked just above.
            Dim Row = DT.Rows.Find(Item.ID)
            Assert.Equal(122D, CDec(Row("Importo")))
            Assert.Equal(New Date(2030, 7, 1), CDate(Row("DataScadenza")))
            ' No condition was assigned to the item, so this description comes from the defaults.
            Assert.Equal("TP02 pagamento completo", CStr(Row("DescrCondizione")))
            Assert.Equal("MP05 bonifico", CStr(Row("DescrModalita")))
        End Using
    End Sub

End Class
