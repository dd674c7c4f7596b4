Imports TPCommonDB

''' <summary>Document totals and order checks, which need no database.</summary>
Public Class LogicaCalcoliTests

    ''' <summary>
    ''' Builds a typed table from "Name:Type" pairs; Type.GetType needs full names such as
    ''' System.Int32, and each ParamArray entry is one row's values in column order.
    ''' </summary>
    Private Shared Function Table(Columns As String, ParamArray Rows()() As Object) As DataTable
        Dim dt As New DataTable
        For Each Col In Columns.Split(","c)
            Dim Parts = Col.Split(":"c)
            dt.Columns.Add(Parts(0), Type.GetType(Parts(1)))
        Next
        For Each Row In Rows
            dt.Rows.Add(Row)
        Next
        Return dt
    End Function

    Private Shared Function Valori(dt As DataTable) As Decimal()
        ' Result rows are sorted by Codice before their Valore is taken, so asserts index values
        ' by code order, not by the order the library adds them.
        Return dt.Rows.Cast(Of DataRow).OrderBy(Function(r) r("Codice")).Select(Function(r) CDec(r("Valore"))).ToArray()
    End Function

    <Fact>
    Public Sub DocAcq_Totali_SpreadSubtotalDiscountAndTaxEachGiftCode()
        ' NumRiga, CodTipo, CodOmaggio, ImportoRiga, AliquotaIVA, Quantita, IDDocAcqTestata
        Dim Righe = Table("NumRiga:System.Int32,CodTipo:System.Int16,CodOmaggio:System.Int16,ImportoRiga:System.Decimal,AliquotaIVA:System.Decimal,Quantita:System.Decimal,IDDocAcqTestata:System.Int64",
                          {1, 1, 0, 60D, 22D, 2D, 7L},
                          {2, 2, 0, 40D, 10D, 3D, 7L},
                          {3, 1, 2, 10D, 22D, 1D, 7L},
                          {4, 1, 1, 5D, 22D, 1D, 7L},
                          {5, 3, 0, 0D, 0D, 0D, 7L},
                          {1, 1, 0, 99D, 22D, 4D, 8L})
        Using Logica As New LogicaGestDoc(New MSSqlServer.DBParameters)
            ' For header 7 only rows 1 and 2 count: 60 + 40 = 100. Gift rows with CodOmaggio 1 or
            ' 2 and the CodTipo 3 row add nothing; with no header given, header 8's 99 is added,
            ' making 199.
            Assert.Equal(100D, Logica.DocAcq_ComputeTotaleMerce(Righe, 7))
            Assert.Equal(199D, Logica.DocAcq_ComputeTotaleMerce(Righe))
            ' 10% discount on 100 goods, 5.00 transport at 22%. Tax: transport 1.10, row 1 on 54 at
            ' 22% 11.88, row 2 on 36 at 10% 3.60, the OmaggioRivalsaIVA row on 10 at 22% 2.20;
            ' the Omaggio row pays none. The article count covers header 7 only.
            Dim Totali = Logica.DocAcq_ComputeTotali(Righe, 0, 0, 10, 0, 0, 5, 22, 7)
            ' Seven values in code order: 4 rows (1 to 4 of header 7; the CodTipo 3 row is not
            ' counted), goods 100, discount -10, transport 5, then 100 - 10 + 5 = 95, tax 18.78
            ' and 95 + 18.78 = 113.78.
            Assert.Equal({4D, 100D, -10D, 5D, 95D, 18.78D, 113.78D}, Valori(Totali))
            ' Percentages are rounded before the fixed amounts are added.
            Totali = Logica.DocAcq_ComputeTotali(Righe, 1.005D, 1, 0, 0.5D, 2, 0, 0, 7)
            ' 1.005% of 100 is 1.005 and must round to 1.01, half away from zero, so the third
            ' value is 1.01 + 1 - 0.5 = 1.51 and the fourth is 2.
            Assert.Equal({1.01D + 1D - 0.5D, 2D}, {Valori(Totali)(2), Valori(Totali)(3)})
        End Using
    End Sub

    <Fact>
    Public Sub DocVend_Totali_TaxIsTheRemainderOfTheNetOfEachRow()
        Dim Righe = Table("NumRiga:System.Int32,CodTipo:System.Int16,CodOmaggio:System.Int16,Totale:System.Decimal,Imponibile:System.Decimal,AliquotaIVA:System.Decimal,Quantita:System.Decimal,QtaMisura:System.Decimal,CodTipoVendArt:System.Int16,UnitaMisuraFLImballo:System.Boolean,PezziImballo:System.Int32",
                          {1, 1, 0, 122D, 100D, 22D, 2D, 0D, 1, False, 1},
                          {2, 1, 0, 11D, 10D, 10D, 1D, 0D, 1, True, 6},
                          {3, 2, 0, 3.3D, 3D, 10D, 1D, 1.5D, 2, False, 1},
                          {4, 1, 2, 12.2D, 10D, 22D, 1D, 0D, 1, False, 1},
                          {5, 1, 1, 5D, 4.1D, 22D, 1D, 0D, 1, False, 1},
                          {6, 3, 0, 0D, 0D, 0D, 0D, 0D, 1, False, 1})
        Using Logica As New LogicaGestDoc(New MSSqlServer.DBParameters)
            ' Goods are rows 1 to 3 only: 122 + 11 + 3.3 = 136.3; the two gift rows and the
            ' CodTipo 3 row are left out, and the net amounts give 100 + 10 + 3 = 113.
            Assert.Equal(136.3D, Logica.DocVend_ComputeTotaleMerce(Righe))
            Assert.Equal(113D, Logica.DocVend_ComputeTotaleMerceNettoIVA(Righe))
            ' Transport is a percentage of the goods plus a fixed sum: 10% of 136.30 = 13.63, plus
            ' 2.50.
            Assert.Equal(13.63D + 2.5D, Logica.DocVend_ComputeSpeseTrasp(136.3D, 10, 2.5D))
            ' Net: 2 x 50.00, a package of 6 pieces 10.00, 1.5 kg at 2.00 = 3.00; gift rows are out.
            Dim Totali = Logica.DocVend_ComputeTotali(Righe, 0, 0, 0, 0, 0, 0, 22)
            ' Five rows are counted (the CodTipo 3 row is not), and the tax is total less net:
            ' 136.3 - 113 = 23.3.
            Assert.Equal({5D, 136.3D, 0D, 0D, 136.3D, 113D, 23.3D}, Valori(Totali))
            ' Transport 12.20 at 22% adds 10.00 net; a 6.00 discount takes 6.00 x share off each row.
            Totali = Logica.DocVend_ComputeTotali(Righe, 0, 0, 0, 6, 0, 12.2D, 22)
            Assert.Equal(136.3D + 12.2D - 6D, Valori(Totali)(4))
            ' Each row's VAT-inclusive total loses 6 x its share of 136.30 and is then divided by
            ' 1 + its rate; the transport adds 12.20 / 1.22 = 10.00, and the sum is rounded to two
            ' places.
            Assert.Equal(Math.Round(10D + (122D - 6D * 122D / 136.3D) / 1.22D + (11D - 6D * 11D / 136.3D) / 1.1D + (3.3D - 6D * 3.3D / 136.3D) / 1.1D, 2), Valori(Totali)(5))
        End Using
    End Sub

    <Fact>
    Public Sub LogicaOrdini_Verifica_ListsEachKindOfProblemLine()
        Dim Righe = Table("CodArt:System.String,IDArt:System.Int32,Costo:System.Decimal,FLOrdinabile:System.Boolean,Quantita:System.Decimal",
                          {"A", 1, 2D, True, 5D},
                          {"B", 2, 0D, True, 1D},
                          {"B", 2, 3D, False, 0D},
                          {"", -1, 1D, True, 20D},
                          {"C", 3, 1D, True, 12.5D},
                          {"D ", 4, 1D, True, 1D},
                          {"D ", 4, 1D, True, 2D})
        Using Ordini As New LogicaOrdini
            ' Maximum quantity 12, not multi-supplier: "" (IDArt -1, 20 pieces) is not found, not
            ' in the archive and over the maximum; C at 12.5 is over it; B's two rows and D's two
            ' rows are duplicates; B at cost 0 has no cost; B with the flag off is not orderable
            ' and has quantity 0.
            Ordini.Verifica(Righe, False, 12)
            ' Each problem table is turned into a sorted "CodArt:Quantita" string, so asserts do
            ' not depend on the order Verifica adds rows.
            Dim Cod = Function(dt As DataTable) String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r("CodArt").ToString() & ":" & r("Quantita").ToString()).OrderBy(Function(c) c))
            ' Codes are compared trimmed, as fixed-width codes carry trailing blanks.
            Assert.Equal("B:0,B:1,D :1,D :2", Cod(Ordini.ArtDuplicati))
            Assert.Equal(":20", Cod(Ordini.ArtNonTrovati))
            Assert.Equal("B:1", Cod(Ordini.ArtSenzaCosto))
            Assert.Equal("B:0", Cod(Ordini.ArtNonOrdinabili))
            Assert.Equal("B:0", Cod(Ordini.ArtQtaOrdZero))
            Assert.Equal(":20,C:12.5", Cod(Ordini.ArtQtaOrdMax))
            Assert.Equal(":20", Cod(Ordini.ArtNonInArchivio))
            ' With MultiForn the monosupplier checks keep their last result; with no maximum none is too many.
            Righe.Rows(4).Delete()
            Ordini.Verifica(Righe, True, 12)
            Assert.Equal(":20,C:12.5", Cod(Ordini.ArtQtaOrdMax))
            Ordini.Verifica(Righe)
            Assert.Equal(0, Ordini.ArtQtaOrdMax.Rows.Count)
        End Using
    End Sub

End Class
