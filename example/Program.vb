''' <summary>
''' A caller of the library: sets up master data, makes a purchase document with two article rows
''' and a gift row, computes its totals, turns it into a sales document and prints what came back.
''' Usage: dotnet run --project example -- [server] [port] [database]   (default 127.0.0.1 1433 TPDocumenti)
''' </summary>
Module Program

    ''' <summary>
    ''' The order of steps matters. The master rows go in first because every row written later
    ''' points at the IDs 9001, 9002, 9010 and 9022. The purchase header must exist before its rows,
    ''' since they carry its ID. The totals are saved before the conversion runs, and the sales
    ''' document is read back only after the conversion.
    ''' </summary>
    Sub Main(Args As String())
        ' Arguments are read by position only, so a database can be given only after a server and
        ' a port. A port that is not numeric makes CInt throw before anything is written. User and
        ' password are always tpdoc.
        Dim DBParams As New MSSqlServer.DBParameters With {
            .Server = If(Args.Length > 0, Args(0), "127.0.0.1"),
            .Port = If(Args.Length > 1, CInt(Args(1)), 1433),
            .Database = If(Args.Length > 2, Args(2), "TPDocumenti"),
            .User = "tpdoc", .Password = "tpdoc"}

        ' Each master row is deleted and inserted again, so reruns start from the same master
        ' data. Documents made by earlier runs are not removed.
        SetUpMasterData(DBParams)

        ' The purchase document: a delivery note from supplier 9001, numbered by the database.
        Dim IDDocAcq As Long
        ' Both objects are built from the same DBParams and are disposed together at the end of
        ' the Using block.
        Using Testate As New DocAcqTestate(DBParams), Righe As New DocAcqRighe(DBParams)
            Dim Testata As New DocAcqTestate.DocAcqTestata
            Testata.SetDefault()
            Testata.IDPV = 9001 : Testata.IDFornitore = 9001 : Testata.CodTipo = DocAcqTestate.Tipo.DDT
            Testata.Numero = "-1" : Testata.Data = Today : Testata.DataMov = Today
            Testate.AddItem(Testata)
            IDDocAcq = Testata.ID

            ' The rate passed with each row matches the article's rate in the set-up: ACQUA (9001)
            ' has IDAliquotaIVA 9022, which is 22, and PASTA (9002) has 9010, which is 10. Row 1
            ' is 10 × 2.00 = 20.00 in unit 9001 (PZ). Row 2 is 3 × 4.50 = 13.50 in purchase unit
            ' 9002 (CT, a packaging unit) with 6 pieces per carton.
            Righe.AddItem(NewRigaAcq(IDDocAcq, 1, 9001, 9001, 1, 10, 2D, 22, DocAcqRighe.TipoOmaggio.Nessuno))       ' 10 pieces at 2.00
            Righe.AddItem(NewRigaAcq(IDDocAcq, 2, 9002, 9002, 6, 3, 4.5D, 10, DocAcqRighe.TipoOmaggio.Nessuno))      ' 3 cartons of 6 at 4.50
            Righe.AddItem(NewRigaAcq(IDDocAcq, 3, 9001, 9001, 1, 2, 2D, 22, DocAcqRighe.TipoOmaggio.Omaggio))        ' 2 pieces as a gift

            ' IDDocAcq is a Long, so concatenating it into the filter gives a plain number. The
            ' rows come back ordered by NumRiga, which gives 1, 2, 3 here.
            Dim RigheDoc = Righe.ItemList(Nothing, "IDDocAcqTestata = " & IDDocAcq, "NumRiga")
            Using Logica As New LogicaGestDoc(DBParams)
                Dim Totali = Logica.DocAcq_ComputeTotali(RigheDoc, 0, 0, 0, 0, 0, 5, 22, IDDocAcq)
                ' Rows.Find needs a primary key on the returned table. If no row has key 4 or 5,
                ' Find gives Nothing and reading "Valore" throws. Only these two totals are copied
                ' to the header; UpdItem then stores them over the values the header was added
                ' with.
                Testata.Imponibile = CDec(Totali.Rows.Find(4)("Valore"))
                Testata.Imposta = CDec(Totali.Rows.Find(5)("Valore"))
                Testate.UpdItem(Testata)

                Console.WriteLine("Purchase document {0} number {1} of {2:d}", Testata.ID, Testata.Numero, Testata.Data)
                For Each Riga As DataRow In RigheDoc.Rows
                    Console.WriteLine("  row {0}: {1} {2} x {3:0.00} = {4:0.00} (gift code {5})", Riga("NumRiga"), Riga("CodArt"), Riga("Quantita"), Riga("CostoNettoSconti"), Riga("ImportoRiga"), Riga("CodOmaggio"))
                Next
                For Each Totale As DataRow In Totali.Rows
                    Console.WriteLine("  total {0}: {1:0.00}", Totale("Codice"), Totale("Valore"))
                Next

                ' This runs after UpdItem, so the header already holds its totals. It also runs
                ' while the purchase objects are still open.
                Logica.DocAcq2DocVend(IDDocAcq, 9001)
            End Using
        End Using

        ' The sales document it made, read back with its rows and VAT summary.
        Using Testate As New DocVendTestate(DBParams), Righe As New DocVendRighe(DBParams)
            ' Sorting by ID descending and taking element 0 picks the highest IDDocVendTestata for
            ' point of sale 9001, so documents left by earlier runs are passed over. An empty
            ' result makes (0) throw.
            Dim IDDocVend = Testate.GetItemIDs("IDPV = 9001", "IDDocVendTestata DESC")(0)
            Dim Testata = Testate.GetItem(IDDocVend)
            ' The set-up stores "/D" in Configurazioni with CodTipo 1, which is
            ' SuffissoNumerazioneDoc, and Indice 1.
            Console.WriteLine("Sales document {0} number {1}{2} of {3:d} for {4}", Testata.ID, Testata.Numero, Testata.Suffisso, Testata.Data, Testata.Cliente_Nominativo)
            For Each Riga As DataRow In Righe.ItemList(Nothing, "IDDocVendTestata = " & IDDocVend, "NumRiga").Rows
                Console.WriteLine("  row {0}: {1} {2} x {3:0.00} net {4:0.00} VAT {5:0.00} (gift code {6})", Riga("NumRiga"), Riga("Descrizione"), Riga("Quantita"), Riga("Prezzo"), Riga("Imponibile"), Riga("Imposta"), Riga("CodOmaggio"))
            Next
            For Each Riepilogo As DataRow In Testate.GetCastellettoIVA(IDDocVend).Rows
                ' Every column of the summary row is printed as name and value, so this line does
                ' not depend on which columns GetCastellettoIVA returns.
                Console.WriteLine("  VAT " & String.Join(", ", Riepilogo.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & " " & Riepilogo(c).ToString)))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' SetDefault runs first so that only the fields set afterwards differ from the defaults. The
    ''' supplier and the base unit are always 9001. CostoNettoSconti equals Costo because the
    ''' example applies no discounts.
    ''' </summary>
    Private Function NewRigaAcq(IDDoc As Long, NumRiga As Integer, IDArt As Integer, IDUnitaMisuraAcq As Integer, PezziCartone As Integer,
                                Quantita As Decimal, Costo As Decimal, AliquotaIVA As Decimal, Omaggio As DocAcqRighe.TipoOmaggio) As DocAcqRighe.DocAcqRiga
        Dim Riga As New DocAcqRighe.DocAcqRiga
        Riga.SetDefault()
        Riga.IDDocAcqTestata = IDDoc : Riga.NumRiga = NumRiga : Riga.CodTipo = DocAcqRighe.Tipo.Articolo
        Riga.IDArt = IDArt : Riga.IDFornitore = 9001 : Riga.IDUnitaMisura = 9001 : Riga.IDUnitaMisuraAcq = IDUnitaMisuraAcq
        Riga.Descrizione = "Articolo " & IDArt : Riga.PezziCartone = PezziCartone
        Riga.Quantita = Quantita : Riga.Costo = Costo : Riga.CostoNettoSconti = Costo
        Riga.AliquotaIVA = AliquotaIVA : Riga.TipoOmaggio = Omaggio
        Return Riga
    End Function

    ''' <summary>Master rows the example needs, written as a user's set-up would (values as parameters).</summary>
    Private Sub SetUpMasterData(DBParams As MSSqlServer.DBParameters)
        ' Each entry is SQL text followed by its values, which are bound in order as @p0, @p1 and
        ' so on. For example, 9022, "22", 22D, 9010, "10", 10D fill @p0 to @p5 of the AliquoteIVA
        ' insert. Each DELETE comes right before its INSERT, so a rerun does not hit the same keys
        ' twice.
        Dim Statements = New Object()() {
            New Object() {"DELETE FROM PuntiVendita WHERE IDPV = @p0", 9001},
            New Object() {"INSERT INTO PuntiVendita (IDPV, Codice, Descrizione, IDClusterPrezzi) VALUES (@p0, @p1, @p2, @p3)", 9001, "PV1", "Negozio", 9001},
            New Object() {"DELETE FROM Fornitori WHERE IDFornitore = @p0", 9001},
            New Object() {"INSERT INTO Fornitori (IDFornitore, Codice, RagioneSociale) VALUES (@p0, @p1, @p2)", 9001, "F1", "Fornitore Srl"},
            New Object() {"DELETE FROM AliquoteIVA WHERE IDAliquotaIVA IN (@p0, @p1)", 9022, 9010},
            New Object() {"INSERT INTO AliquoteIVA (IDAliquotaIVA, Codice, Aliquota) VALUES (@p0, @p1, @p2), (@p3, @p4, @p5)", 9022, "22", 22D, 9010, "10", 10D},
            New Object() {"DELETE FROM UnitaMisura WHERE Sigla IN (@p0, @p1)", "PZ", "CT"},
            New Object() {"INSERT INTO UnitaMisura (IDUnitaMisura, Sigla, FLImballo) VALUES (@p0, @p1, @p2), (@p3, @p4, @p5)", 9001, "PZ", False, 9002, "CT", True},
            New Object() {"DELETE FROM Articoli WHERE IDArt IN (@p0, @p1)", 9001, 9002},
            New Object() {"INSERT INTO Articoli (IDArt, CodArt, Descrizione, IDAliquotaIVA, IDUnitaMisura) VALUES (@p0, @p1, @p2, @p3, @p4), (@p5, @p6, @p7, @p8, @p9)",
                          9001, "ACQUA", "Acqua naturale", 9022, 9001, 9002, "PASTA", "Pasta di semola", 9010, 9001},
            New Object() {"DELETE FROM ArtPrezziVendCluster WHERE IDArt IN (@p0, @p1)", 9001, 9002},
            New Object() {"INSERT INTO ArtPrezziVendCluster (IDArt, IDClusterPrezzi, PrezzoVendIvato) VALUES (@p0, @p1, @p2), (@p3, @p4, @p5)", 9001, 9001, 3.05D, 9002, 9001, 1.1D},
            New Object() {"DELETE FROM ClientiFatt WHERE IDClienteFatt = @p0", 9001},
            New Object() {"INSERT INTO ClientiFatt (IDClienteFatt, RagioneSociale, PartitaIVA, Citta, IDClusterPrezzi, CodPrezzo) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                          9001, "Cliente Spa", "01234567890", "Milano", 9001, 1},
            New Object() {"DELETE FROM Configurazioni WHERE CodTipo = @p0 AND Indice = @p1", 1, 1},
            New Object() {"INSERT INTO Configurazioni (CodTipo, Indice, Valore) VALUES (@p0, @p1, @p2)", 1, 1, "/D"}}

        ' All statements share one connection with no transaction. A statement that fails throws
        ' and stops the loop, and the statements already run stay applied.
        Using Conn = New MSSqlServer().OpenDBConn(DBParams)
            For Each Statement In Statements
                Using Cmd As New SqlCommand(CStr(Statement(0)), Conn)
                    For i = 1 To Statement.Length - 1
                        ' Array index i holds the value for @p(i-1), because index 0 is the SQL
                        ' text. AddWithValue takes the parameter type from the .NET value, such as
                        ' Integer, String, Decimal or Boolean.
                        Cmd.Parameters.AddWithValue("@p" & (i - 1), Statement(i))
                    Next
                    Cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

End Module
