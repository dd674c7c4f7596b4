' Works out totals, tax and VAT summaries for purchase and sales documents held as in-memory
' DataTables. It also prepares sale-price review data for purchase and production documents, turns
' a stored purchase document into a sales document, and picks supplier articles and price lists
' for merchandise orders. The totals methods filter rows by CodTipo and CodOmaggio, compute a
' goods total first, then spread subtotal costs or discounts over the rows in proportion to their
' amounts. All database access goes through helper classes and MSSqlServer, each built from the
' DBParameters given to the constructor. The two totals tables are built on the first call and
' refilled on each later call, so every call returns the same instance.
Imports System.Data.SqlClient
Imports TPAnag
Imports TPAnag.Articoli
Imports TPCommon
Imports TPCommonDB
Imports TPPosConfigurazioni

''' <summary>
''' Dispose releases the price-list helper that OrdineMF_GetDataSet keeps in a field while it runs;
''' everything else lives in locals or in the two cached totals tables.
''' </summary>
Public Class LogicaGestDoc
    Implements IDisposable

#Region "Declarations"

    ''' <summary>
    ''' Connection parameters handed to every helper and MSSqlServer connection this class creates;
    ''' only the constructor sets them.
    ''' </summary>
    Private _DBParams As MSSqlServer.DBParameters
    ''' <summary>
    ''' Set at the start of OrdineMF_GetDataSet, then disposed and cleared at its end; if that
    ''' method exits early with an exception, Dispose of this class releases it.
    ''' </summary>
    Private _ArticoliFornitorePrezziListino As TPAnag.Articoli.ArtFornPrezziListino

    ''' <summary>
    ''' Cached result of DocAcq_ComputeTotali, built with keys 0 to 6 on the first call; later calls
    ''' only overwrite its Valore cells, so a caller that kept the table from an earlier call sees
    ''' it change.
    ''' </summary>
    Private _dtDocAcqTotali As DataTable
    ''' <summary>
    ''' Cached result of DocVend_ComputeTotali, with the same build-once, overwrite-later behaviour
    ''' as the purchase totals table.
    ''' </summary>
    Private _dtDocVendTotali As DataTable

#End Region

#Region "Utilities"

    ''' <summary>
    ''' Sums the tax of a purchase document. It starts from the tax on transport costs, then adds
    ''' the tax of each article, valued or display row whose ImportoRiga is not zero, taken as
    ''' PiuIVA of the row's taxable amount minus that amount. Plain rows first receive their share
    ''' of ValoreCostoAggSconto. An IDDocAcqTestata of -1 means every row in the table is used.
    ''' </summary>
    Private Function DocAcq_ComputeImposta(ByVal RigheDocAcq As DataTable,
                                            ByVal ValoreCostoAggSconto As Decimal,
                                            ByVal ValoreSpeseTrasp As Decimal,
                                            ByVal AliquotaIVASpeseTrasp As Decimal,
                                            Optional ByVal IDDocAcqTestata As Long = -1) As Decimal

        'Imposta delle spese di trasporto
        Dim Imposta As Decimal = MathFunctions.PiuIVA(ValoreSpeseTrasp, AliquotaIVASpeseTrasp, 2) - ValoreSpeseTrasp

        ' Goods total over plain rows with the same header filter. It is the denominator of each
        ' row's share below, so if the plain rows' amounts cancel out to zero, the division raises
        ' DivideByZeroException.
        Dim TotaleMerce As Decimal = DocAcq_ComputeTotaleMerce(RigheDocAcq, IDDocAcqTestata)

        Dim Perc As Decimal
        Dim ValoreCostoAggScontoArt As Decimal
        Dim ImponibileRiga As Decimal
        Dim ImportoRiga As Decimal
        Dim ImportoRigaIvato As Decimal
        Dim AliquotaIVA As Decimal

        Dim expr As String

        ' ToString("D") gives the numeric value of each row type, so the filter compares CodTipo
        ' with the enum values and not with their names.
        expr = String.Join(",", {DocAcqRighe.Tipo.Articolo.ToString("D"),
                                 DocAcqRighe.Tipo.Valorizzata.ToString("D"),
                                 DocAcqRighe.Tipo.Espositore.ToString("D")})
        expr = "CodTipo IN (" & expr & ") AND CodOmaggio IN (0, 2)"
        ' The header ID is appended only when one is given; -1 is the value that means no header
        ' filter.
        If Not IDDocAcqTestata.Equals(-1) Then expr &= " AND IDDocAcqTestata = " & IDDocAcqTestata

        ' Rows are visited in NumRiga order and each one's tax is computed on its own and added,
        ' so the result is a sum of per-row amounts, not the tax of a summed amount.
        For Each Riga As DataRow In RigheDocAcq.Select(expr, "NumRiga")

            ' Rows with a null, DBNull or zero amount add no tax.
            If Not Riga("ImportoRiga") Is Nothing AndAlso
               Not IsDBNull(Riga("ImportoRiga")) Then

                ImportoRiga = CDec(Riga("ImportoRiga"))

                If Not ImportoRiga = 0 Then

                    AliquotaIVA = CDec(Riga("AliquotaIVA"))

                    ' Rows that pass the filter but match neither case below add nothing.
                    Select Case CShort(Riga("CodOmaggio"))

                        Case DocAcqRighe.TipoOmaggio.Nessuno

                            ValoreCostoAggScontoArt = 0
                            ' Only rows without a gift code share ValoreCostoAggSconto, weighted
                            ' by ImportoRiga over the goods total, which counts only those rows.
                            ' Example: -10.00 over rows of 60.00 and 40.00 puts -6.00 on the
                            ' first. OmaggioRivalsaIVA rows are taxed on ImportoRiga alone.
                            Perc = ImportoRiga / TotaleMerce

                            If Not ValoreCostoAggSconto = 0 Then
                                ValoreCostoAggScontoArt += ValoreCostoAggSconto * Perc
                            End If

                            ' The taxable amount is the row amount plus its share. In the example
                            ' above, 60.00 - 6.00 = 54.00, and the row's tax is PiuIVA of 54.00
                            ' minus 54.00.
                            ImponibileRiga = ImportoRiga + ValoreCostoAggScontoArt
                            ImportoRigaIvato = MathFunctions.PiuIVA(ImponibileRiga, AliquotaIVA, 2)
                            Imposta += ImportoRigaIvato - ImponibileRiga

                        Case DocAcqRighe.TipoOmaggio.OmaggioRivalsaIVA

                            ImportoRigaIvato = MathFunctions.PiuIVA(ImportoRiga, AliquotaIVA, 2)
                            Imposta += ImportoRigaIvato - ImportoRiga

                    End Select

                End If

            End If

        Next

        Return Imposta

    End Function

#End Region

#Region "Gest Doc Acquisto"

    ''' <summary>
    ''' Sums ImportoRiga over article, valued and display rows with CodOmaggio 0, for one header or,
    ''' with -1, for all rows. Compute returns DBNull when no row matches, and that case yields 0.
    ''' </summary>
    Public Function DocAcq_ComputeTotaleMerce(ByVal RigheDoc As DataTable,
                                              Optional ByVal IDDocAcqTestata As Long = -1) As Decimal

        Dim expr As String
        Dim filter As String
        Dim valTotaleMerce As Decimal = 0

        expr = String.Format("SUM({0})", "ImportoRiga")

        filter = String.Join(",", {DocAcqRighe.Tipo.Articolo.ToString("D"),
                                   DocAcqRighe.Tipo.Valorizzata.ToString("D"),
                                   DocAcqRighe.Tipo.Espositore.ToString("D")})
        filter = "CodTipo IN (" & filter & ") AND CodOmaggio = 0"
        If Not IDDocAcqTestata.Equals(-1) Then filter &= " AND IDDocAcqTestata = " & IDDocAcqTestata

        Dim TotaleMerce As Object = RigheDoc.Compute(expr, filter)
        If Not TotaleMerce Is Nothing AndAlso Not IsDBNull(TotaleMerce) Then
            valTotaleMerce = CDec(TotaleMerce)
        End If

        Return valTotaleMerce

    End Function

    ''' <summary>
    ''' Fills the cached purchase totals table. The subtotal discount, the extra cost and the
    ''' transport are each a percentage of the goods total, rounded to 2 decimals away from zero,
    ''' plus a fixed value. The tax comes from DocAcq_ComputeImposta. Example: goods 200.00 with a
    ''' discount of 10% plus 5.00 gives 25.00, and transport of 0% plus 10.00 gives 10.00, so Totale
    ''' = 200.00 + 10.00 - 25.00 = 185.00.
    ''' </summary>
    Public Function DocAcq_ComputeTotali(ByVal RigheDoc As DataTable,
                                         ByVal SubTotCostoAggPerc As Decimal,
                                         ByVal SubTotCostoAggVal As Decimal,
                                         ByVal SubTotScontoPerc As Decimal,
                                         ByVal SubTotScontoVal As Decimal,
                                         ByVal SpeseTraspPerc As Decimal,
                                         ByVal SpeseTraspVal As Decimal,
                                         ByVal AliquotaIVASpeseTrasp As Decimal,
                                         Optional ByVal IDDocAcqTestata As Long = -1) _
                                         As DataTable

        Dim Perc As Decimal

        'Totale merce
        Dim TotaleMerce As Decimal

        'Subtotale sconto
        Dim SubTotaleSconto As Decimal

        'Subtotale costi agg
        Dim SubTotaleCostiAgg As Decimal

        'Spese trasporto
        Dim SpeseTrasp As Decimal

        'Totale
        Dim Totale As Decimal

        'Imposta
        Dim Imposta As Decimal

        'Quantità
        Dim Quantita As Integer

        ' The table is built once per instance with fixed Codice keys 0 to 6 and a primary key on
        ' Codice; the Find calls below depend on both.
        If _dtDocAcqTotali Is Nothing Then

            _dtDocAcqTotali = New DataTable
            _dtDocAcqTotali.Columns.Add(New DataColumn("Codice", GetType(Integer)))
            _dtDocAcqTotali.Columns.Add(New DataColumn("Descrizione", GetType(String)))
            _dtDocAcqTotali.Columns.Add(New DataColumn("Valore", GetType(Decimal)))
            _dtDocAcqTotali.PrimaryKey = {_dtDocAcqTotali.Columns("Codice")}
            _dtDocAcqTotali.LoadDataRow({0, String.Empty, 0D}, True)    'Numero di articoli
            _dtDocAcqTotali.LoadDataRow({1, String.Empty, 0D}, True)    'Totale merce
            _dtDocAcqTotali.LoadDataRow({2, String.Empty, 0D}, True)    'Sub totale costo/scontto
            _dtDocAcqTotali.LoadDataRow({3, String.Empty, 0D}, True)    'Spese trasporto
            _dtDocAcqTotali.LoadDataRow({4, String.Empty, 0D}, True)    'Totale
            _dtDocAcqTotali.LoadDataRow({5, String.Empty, 0D}, True)    'Imposta
            _dtDocAcqTotali.LoadDataRow({6, String.Empty, 0D}, True)    'Totale a pagare

        End If

        TotaleMerce = DocAcq_ComputeTotaleMerce(RigheDoc, IDDocAcqTestata)
        Perc = SubTotScontoPerc
        SubTotaleSconto = 0

        If Not Perc = 0 Then
            ' Rounding is away from zero, so 0.5% of 1.00, which is 0.005, becomes 0.01 (rounding
            ' half to even would give 0.00).
            SubTotaleSconto = Math.Round((TotaleMerce * Perc) / 100, 2, MidpointRounding.AwayFromZero)
        End If

        SubTotaleSconto += SubTotScontoVal

        Perc = SubTotCostoAggPerc
        SubTotaleCostiAgg = 0
        If Not Perc = 0 Then
            SubTotaleCostiAgg = Math.Round((TotaleMerce * Perc) / 100, 2, MidpointRounding.AwayFromZero)
        End If

        SubTotaleCostiAgg += SubTotCostoAggVal

        Perc = SpeseTraspPerc
        SpeseTrasp = 0
        If Not Perc = 0 Then
            SpeseTrasp = Math.Round((TotaleMerce * Perc) / 100, 2, MidpointRounding.AwayFromZero)
        End If

        SpeseTrasp += SpeseTraspVal

        ' Extra cost and transport add to the total and the discount subtracts from it; tax is not
        ' included here and is added only in row 6.
        Totale = TotaleMerce + SpeseTrasp + SubTotaleCostiAgg - SubTotaleSconto

        ' Extra cost minus discount is passed as one net value, so a discount larger than the
        ' extra cost arrives negative and lowers each plain row's taxable amount.
        Imposta = DocAcq_ComputeImposta(RigheDoc,
                                        SubTotaleCostiAgg - SubTotaleSconto,
                                        SpeseTrasp,
                                        AliquotaIVASpeseTrasp,
                                        IDDocAcqTestata)

        ' Like the other totals, this count covers only the rows of IDDocAcqTestata when it is given.
        ' CInt rounds a fractional sum half to even.
        Dim SommaQuantita As Object = RigheDoc.Compute("SUM(Quantita)", "CodTipo = 1" & If(IDDocAcqTestata.Equals(-1), "", " AND IDDocAcqTestata = " & IDDocAcqTestata))
        If SommaQuantita Is Nothing OrElse IsDBNull(SommaQuantita) Then
            Quantita = 0
        Else
            Quantita = CInt(SommaQuantita)
        End If

        ' Find locates each row through the primary key on Codice; Descrizione stays empty in this
        ' table.
        _dtDocAcqTotali.Rows.Find(0).Item("Valore") = Quantita                  'Num Articoli
        _dtDocAcqTotali.Rows.Find(1).Item("Valore") = TotaleMerce               'Totale merce
        _dtDocAcqTotali.Rows.Find(2).Item("Valore") = SubTotaleCostiAgg - SubTotaleSconto             'Sub Totale Costo/Sconto
        _dtDocAcqTotali.Rows.Find(3).Item("Valore") = SpeseTrasp                'Spese Trasporto
        _dtDocAcqTotali.Rows.Find(4).Item("Valore") = Totale                    'Totale
        _dtDocAcqTotali.Rows.Find(5).Item("Valore") = Imposta                   'IVA
        _dtDocAcqTotali.Rows.Find(6).Item("Valore") = Totale + Imposta          'Totale a pagare

        Return _dtDocAcqTotali

    End Function

    ''' <summary>
    ''' Builds the sale-price review data for a purchase document. It loads price data for every
    ''' article in the rows, then works out each row's unit cost including its share of transport
    ''' and of subtotal costs or discounts. Unless VisualizzaTuttiArt is set, articles that need no
    ''' review are dropped. It then fills cost, delta, markup and margin on table Principale and,
    ''' when asked, on its alternative-price child rows.
    ''' </summary>
    Public Function DocAcq_GetInfoGestPrzVenditaArt(ByVal IDClusterPrezzi As Integer,
                                                    ByVal IDFornitore As Integer,
                                                    ByVal DataDoc As Date,
                                                    ByVal ValoreCostoAggScontoSubTotale As Decimal,
                                                    ByVal ValoreSpeseTrasporto As Decimal,
                                                    ByVal RigheDoc As DataTable,
                                                    ByVal RicalcolaPrezziVendArt As Boolean,
                                                    ByVal VisualizzaTuttiArt As Boolean,
                                                    ByVal ManageAlternativePrices As Boolean) As DataSet

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.TPDocumenti, "DocAcq_GetInfoGestPrzVenditaArt Inizio", Nothing, Nothing)

        Dim dsInfo As DataSet

        Dim dtUnitaMisura As DataTable

        Dim IDArts() As String
        Dim item As String
        Dim exp As String

        Dim FoundRows() As DataRow
        Dim IDUnitaMisuraAcq As Integer
        Dim PrezzoAcq As Decimal
        Dim PrezzoVend As Decimal
        Dim CostoArt As Decimal
        Dim CostoRiga As Decimal
        Dim PrezzoVendNew As Decimal
        Dim DeltaPerc As Decimal
        Dim PercRicaricoNew As Decimal
        Dim AliquotaIVA As Decimal
        Dim QtaMisuraArticolo As Decimal
        Dim CostiScontiSullaMerce As Decimal
        Dim CostiScontiSullaSpeseExtra As Decimal
        Dim Ventilazioni As Decimal
        Dim PezziCartone As Decimal
        Dim DataUltimoAcq As Date
        Dim NumPezzi As Integer
        Dim PercTotFatturato As Decimal
        Dim Val As Object
        Dim ImportoRigaArt As Decimal

        'Recupero tabella unita di misura
        Using ArtUnitaMisura As New TPAnag.UnitaMisura(Me._DBParams)

            ' Units of measure are read once here. Rows.Find below looks them up by IDUnitaMisura,
            ' so this table needs that column as its primary key, and a unit missing from it makes
            ' Find return Nothing.
            dtUnitaMisura = ArtUnitaMisura.ItemList({"IDUnitaMisura",
                                                     "Sigla",
                                                     "FLImballo"},
                                                    Nothing,
                                                    Nothing)

        End Using

        ' Collects each distinct IDArt once, as text, in order of first appearance by NumRiga,
        ' leaving out rows with IDArt -1; ReDim Preserve grows the array by one slot for each new
        ' article.
        item = "IDArt"
        IDArts = {}
        exp = item & " <> -1"
        For Each R As DataRow In RigheDoc.Select(exp, "NumRiga")
            Val = R(item)
            If Array.IndexOf(IDArts, Val.ToString) = -1 Then
                ReDim Preserve IDArts(IDArts.GetUpperBound(0) + 1)
                IDArts(IDArts.GetUpperBound(0)) = Val.ToString
            End If
        Next

        Using clsArtPrezziVendCluster As New ArtPrezziVendCluster(Me._DBParams)

            dsInfo = clsArtPrezziVendCluster.GetInfoGestionePrzVendArtDoc(IDClusterPrezzi,
                                                                          IDArts, ManageAlternativePrices)

        End Using

        exp = "CodTipo = " & DocAcqRighe.Tipo.Articolo.ToString("D")
        ' ImportoRigaArt sums ImportoRiga over every article-type row, whatever its gift code or
        ' header, and is the base of each row's share below.
        Val = RigheDoc.Compute("SUM(ImportoRiga)", exp)
        ImportoRigaArt = 0
        If Not Val Is Nothing AndAlso Not IsDBNull(Val) Then ImportoRigaArt = CDec(Val)

        item = "IDArt"
        exp = item & " <> -1"

        ' A row whose article has no entry in Principale finds nothing and is skipped. When the
        ' same article is on several rows, each later row overwrites the values written for the
        ' earlier one, unless that entry was already removed.
        For Each R As DataRow In RigheDoc.Select(exp, "NumRiga")

            exp = item & " = " & R(item).ToString

            FoundRows = dsInfo.Tables("Principale").Select(exp)

            For Each RowInfoArt As DataRow In FoundRows

                DataUltimoAcq = CDate(RowInfoArt("DataUltimoAcqAssoluta"))
                NumPezzi = CInt(RowInfoArt("NumPezzi"))

                IDUnitaMisuraAcq = CInt(R("IDUnitaMisuraAcq"))

                ' CostoNettoSconti is the starting unit cost. Costo stays free of the spread
                ' amounts and is used only in InfoPrezzoAcq.
                CostoArt = CDec(R("CostoNettoSconti"))

                CostoRiga = CDec(R("Costo"))

                QtaMisuraArticolo = CDec(R("QtaMisura"))
                ' QtaMisura is used first; Quantita serves only when QtaMisura is 0.
                If QtaMisuraArticolo = 0 Then QtaMisuraArticolo = CDec(R("Quantita"))

                ' Spreads are skipped when either base is zero, which also avoids dividing by
                ' zero. Example: transport 12.00 and a row amount of 30.00 out of 120.00 give a
                ' share of 0.25, so 3.00 spread over Quantita 6 adds 0.500 to the unit cost.
                If ImportoRigaArt <> 0 AndAlso QtaMisuraArticolo <> 0 Then

                    PercTotFatturato = CDec(R("ImportoRiga")) / ImportoRigaArt

                    'Costi/Sconti delle spese extra associate al documento
                    CostiScontiSullaSpeseExtra = ValoreSpeseTrasporto * PercTotFatturato
                    ' Each spread is rounded per unit to 3 decimals before it is added;
                    ' Ventilazioni keeps the sum of the two per-unit amounts.
                    CostiScontiSullaSpeseExtra = Math.Round(CostiScontiSullaSpeseExtra / QtaMisuraArticolo, 3, MidpointRounding.AwayFromZero)

                    CostoArt += CostiScontiSullaSpeseExtra

                    'Costi/Sconti del subtotale associati al documento
                    CostiScontiSullaMerce = ValoreCostoAggScontoSubTotale * PercTotFatturato
                    CostiScontiSullaMerce = Math.Round(CostiScontiSullaMerce / QtaMisuraArticolo, 3, MidpointRounding.AwayFromZero)

                    CostoArt += CostiScontiSullaMerce

                    Ventilazioni = CostiScontiSullaSpeseExtra + CostiScontiSullaMerce

                Else

                    Ventilazioni = 0

                End If

                'Info unita di misura
                If CBool(dtUnitaMisura.Rows.Find(IDUnitaMisuraAcq).Item("FLImballo")) Then

                    ' For packaging units, cost, row cost and spreads become per-piece values by
                    ' dividing by PezziCartone and rounding to 3 decimals; a PezziCartone of 0
                    ' raises DivideByZeroException.
                    PezziCartone = CDec(R("PezziCartone"))
                    CostoArt = CostoArt / PezziCartone
                    CostoArt = Math.Round(CostoArt, 3, MidpointRounding.AwayFromZero)
                    CostoRiga = CostoRiga / PezziCartone
                    CostoRiga = Math.Round(CostoRiga, 3, MidpointRounding.AwayFromZero)
                    Ventilazioni = Ventilazioni / PezziCartone
                    Ventilazioni = Math.Round(Ventilazioni, 3, MidpointRounding.AwayFromZero)

                End If

                ' NumPezzi above 1 scales the costs up by the number of pieces, for example 0.250
                ' with NumPezzi 4 gives 1.000. Ventilazioni is not scaled.
                If NumPezzi > 1 Then
                    CostoArt = Math.Round(CostoArt * NumPezzi, 3, MidpointRounding.AwayFromZero)
                    CostoRiga = Math.Round(CostoRiga * NumPezzi, 3, MidpointRounding.AwayFromZero)
                End If

                PrezzoAcq = CDec(RowInfoArt("PrezzoAcq"))
                PrezzoVend = CDec(RowInfoArt("PrezzoVend"))

                ' When not every article is shown, an article that already has a sale price is
                ' dropped if its new cost equals the stored PrezzoAcq or its last purchase is
                ' dated after this document. Removal inside the loop works because FoundRows is a
                ' fixed array returned by Select.
                If Not VisualizzaTuttiArt AndAlso Not PrezzoVend = 0 Then

                    If CostoArt = PrezzoAcq OrElse DataUltimoAcq > DataDoc Then

                        dsInfo.Tables("Principale").Rows.Remove(RowInfoArt)
                        Continue For

                    End If

                End If

                RowInfoArt("AliquotaIVA") = R("AliquotaIVA")

                RowInfoArt("CodArtForn") = R("CodArtForn")

                RowInfoArt("DescrArt") = R("Descrizione")

                RowInfoArt("Ventilazioni") = Ventilazioni

                RowInfoArt("NewPrezzoAcq") = CostoArt

                ' InfoPrezzoAcq is a pipe-separated record of ten fields in a fixed order.
                ' Decimals are written in invariant culture, so the separator is always '.', and
                ' any reader must split the fields in this same order. Other CodTipo values get an
                ' empty string.
                If RowInfoArt("CodTipo").ToString.Equals("1") Then
                    Dim Values() As Object = {CostoRiga.ToString(Globalization.CultureInfo.InvariantCulture),
                                              CDec(R("CostoAggVal")).ToString(Globalization.CultureInfo.InvariantCulture),
                                              CDec(R("CostoAggPerc")).ToString(Globalization.CultureInfo.InvariantCulture),
                                              CDec(R("ScontoVal")).ToString(Globalization.CultureInfo.InvariantCulture),
                                              R("ScontoPerc").ToString.Trim,
                                              R("ScontoMerce").ToString.Trim,
                                              CostoArt.ToString(Globalization.CultureInfo.InvariantCulture),
                                              Ventilazioni.ToString(Globalization.CultureInfo.InvariantCulture),
                                              IDFornitore,
                                              R("CodArtForn").ToString.Trim}
                    RowInfoArt("InfoPrezzoAcq") = String.Join("|", Values)
                Else
                    RowInfoArt("InfoPrezzoAcq") = String.Empty
                End If

                ' A zero stored purchase price reports a 100% delta. Otherwise, for example going
                ' from 2.00 to 2.10, the delta is (0.10 / 2.00) * 100 = 5.00.
                If PrezzoAcq = 0D Then
                    RowInfoArt("PercDeltaPrezzoAcq") = 100D
                Else
                    DeltaPerc = Math.Round((((CostoArt - PrezzoAcq) / PrezzoAcq) * 100D), 2,
                                           MidpointRounding.AwayFromZero)
                    RowInfoArt("PercDeltaPrezzoAcq") = DeltaPerc
                End If

                ' With recalculation, the stored markup is kept and a new sale price is derived
                ' from the new cost with PiuPercentuale, and margin and taxed price follow from
                ' it. Without recalculation, the stored sale price is kept and markup and margin
                ' are recomputed against the new cost.
                If RicalcolaPrezziVendArt Then

                    PercRicaricoNew = CDec(RowInfoArt("PercRicarico"))
                    AliquotaIVA = CDec(R("AliquotaIVA"))

                    PrezzoVendNew = MathFunctions.PiuPercentuale(CostoArt, PercRicaricoNew)
                    RowInfoArt("PrezzoVend") = PrezzoVendNew

                    RowInfoArt("PercMargine") = MathFunctions.CalcolaMargine(PrezzoVendNew, CostoArt)

                    RowInfoArt("PrezzoVendIvatoNew") = MathFunctions.PiuIVA(PrezzoVendNew, AliquotaIVA, 2)

                    If ManageAlternativePrices Then

                        ' Gestione Prezzi Alternativi
                        FoundRows = RowInfoArt.GetChildRows("Info-AlternativePrices")
                        ' Each alternative-price child row gets the same cost and rate as its
                        ' parent but keeps its own markup, so its sale price is recomputed
                        ' separately.
                        For Each rowPA As DataRow In FoundRows

                            rowPA("AliquotaIVA") = AliquotaIVA
                            rowPA("NewPrezzoAcq") = CostoArt

                            PercRicaricoNew = CDec(rowPA("PercRicarico"))
                            PrezzoVendNew = MathFunctions.PiuPercentuale(CostoArt, PercRicaricoNew)
                            rowPA("PrezzoVend") = PrezzoVendNew
                            rowPA("PercMargine") = MathFunctions.CalcolaMargine(PrezzoVendNew, CostoArt)
                            rowPA("PrezzoVendIvatoNew") = MathFunctions.PiuIVA(PrezzoVendNew, AliquotaIVA, 2)

                        Next

                    End If

                Else

                    'Nota: PrezzoVendIvato = PrezzoVend + IVA via Trg
                    PrezzoVend = CDec(RowInfoArt("PrezzoVend"))
                    ' AliquotaIVA was copied from the document row earlier in this pass, so this
                    ' is the row's own rate.
                    AliquotaIVA = CDec(RowInfoArt("AliquotaIVA"))

                    RowInfoArt("PercRicarico") = MathFunctions.CalcolaRicarico(PrezzoVend, CostoArt)

                    RowInfoArt("PercMargine") = MathFunctions.CalcolaMargine(PrezzoVend, CostoArt)

                    ' The sale price does not change in this branch, so PrezzoVendIvatoNew just
                    ' copies the stored taxed price.
                    RowInfoArt("PrezzoVendIvatoNew") = CDec(RowInfoArt("PrezzoVendIvato"))

                    If ManageAlternativePrices Then

                        ' Gestione Prezzi Alternativi
                        FoundRows = RowInfoArt.GetChildRows("Info-AlternativePrices")
                        For Each rowPA As DataRow In FoundRows
                            rowPA("AliquotaIVA") = AliquotaIVA
                            rowPA("NewPrezzoAcq") = CostoArt
                            PrezzoVend = CDec(rowPA("PrezzoVend"))
                            rowPA("PercRicarico") = MathFunctions.CalcolaRicarico(PrezzoVend, CostoArt)
                            rowPA("PercMargine") = MathFunctions.CalcolaMargine(PrezzoVend, CostoArt)
                            rowPA("PrezzoVendIvatoNew") = CDec(rowPA("PrezzoVendIvato"))
                        Next

                    End If

                End If

            Next

        Next

        ' AcceptChanges commits the edits and removals, so the caller gets Principale with no
        ' pending changes.
        dsInfo.Tables("Principale").AcceptChanges()

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.TPDocumenti, "DocAcq_GetInfoGestPrzVenditaArt Fine", Nothing, Nothing)

        Return dsInfo

    End Function

    ''' <summary>
    ''' Creates a sales document from a stored purchase document. It copies the point of sale from
    ''' the purchase header, fills customer and destination data from the billing customer, maps the
    ''' document type and saves the header. It then saves one sales row for each purchase row, in
    ''' NumRiga order and numbered from 1.
    ''' </summary>
    Public Sub DocAcq2DocVend(ByVal IDDocAcqTestata As Long, ByVal IDClienteFatt As Integer)

        Using ClsDocTestaAcq As New DocAcqTestate(Me._DBParams),
              ClsDocRigheAcq As New DocAcqRighe(Me._DBParams),
              ClsDocTestaVend As New DocVendTestate(Me._DBParams),
              ClsDocRigheVend As New DocVendRighe(Me._DBParams),
              ClsClientiFatt As New ClientiFatt(Me._DBParams),
              ClsConfigurazioni As New Configurazioni(Me._DBParams),
              ClsArt As New TPAnag.Articoli.Articoli(Me._DBParams),
              ClsAliquoteIVA As New AliquoteIVA(Me._DBParams),
              ClsArtPrezzi As New ArtPrezziVendCluster(Me._DBParams),
              clsUM As New TPAnag.UnitaMisura(Me._DBParams)

            Dim TestataAcq As DocAcqTestate.DocAcqTestata = ClsDocTestaAcq.GetItem(IDDocAcqTestata)
            Dim ClienteFatt As ClientiFatt.ClienteFatt = ClsClientiFatt.GetItem(IDClienteFatt)

            Dim TestataVend As New DocVendTestate.DocVendTestata
            TestataVend.SetDefault()

            'Informazioni dell'azienda
            TestataVend.IDPV = TestataAcq.IDPV

            ' Billing data and destination data both come from the same billing customer record.
            TestataVend.IDClienteFatt = IDClienteFatt
            TestataVend.Cliente_Nominativo = ClienteFatt.RagioneSociale
            TestataVend.Cliente_Cognome = ClienteFatt.Cognome
            TestataVend.Cliente_PartitaIVA = ClienteFatt.PartitaIVA
            TestataVend.Cliente_CodiceFiscale = ClienteFatt.CodiceFiscale
            TestataVend.Cliente_Indirizzo = ClienteFatt.Indirizzo
            TestataVend.Cliente_Citta = ClienteFatt.Citta
            TestataVend.Cliente_Provincia = ClienteFatt.Provincia
            TestataVend.Cliente_CAP = ClienteFatt.CAP
            TestataVend.Cliente_IDNazione = ClienteFatt.IDNazione
            TestataVend.Cliente_IndirizzoEMail = ClienteFatt.IndirizzoEMail
            TestataVend.Cliente_Telefono = ClienteFatt.Telefono
            'FatturaPA
            TestataVend.Cliente_FatturaPA_CodTipo = ClienteFatt.FatturaPA_CodTipo
            TestataVend.Cliente_FatturaPA_IDNazione = ClienteFatt.FatturaPA_IDNazione
            TestataVend.Cliente_FatturaPA_Codice = ClienteFatt.FatturaPA_Codice
            TestataVend.Cliente_FatturaPA_CodEsigibilitaIVA = ClienteFatt.FatturaPA_EsigibilitaIVA
            TestataVend.Cliente_FatturaPA_IndirizzoPEC = ClienteFatt.FatturaPA_IndirizzoPEC

            TestataVend.ClienteDest_Nominativo = ClienteFatt.RagioneSociale
            TestataVend.ClienteDest_Indirizzo = ClienteFatt.Indirizzo
            TestataVend.ClienteDest_Citta = ClienteFatt.Citta
            TestataVend.ClienteDest_Provincia = ClienteFatt.Provincia
            TestataVend.ClienteDest_CAP = ClienteFatt.CAP
            TestataVend.ClienteDest_IndirizzoEMail = ClienteFatt.IndirizzoEMail
            TestataVend.ClienteDest_Telefono = ClienteFatt.Telefono

            TestataVend.IDSchemaPagClienteFatt = ClienteFatt.IDSchemaPagClienteFatt

            TestataVend.Numero = -1

            ' Only DDT, FatturaAcc and NoteCredito headers are mapped; any other type keeps the
            ' CodTipo and Suffisso set by SetDefault. For the mapped types, the suffix is read
            ' from the configuration at a fixed index per type.
            Select Case TestataAcq.CodTipo
                Case DocAcqTestate.Tipo.DDT
                    TestataVend.CodTipo = DocVendTestate.Tipo.DDT
                    TestataVend.Suffisso = ClsConfigurazioni.GetConfValString(Configurazioni.TipoConf.SuffissoNumerazioneDoc, 1)
                Case DocAcqTestate.Tipo.FatturaAcc
                    TestataVend.CodTipo = DocVendTestate.Tipo.FatturaAcc
                    TestataVend.Suffisso = ClsConfigurazioni.GetConfValString(Configurazioni.TipoConf.SuffissoNumerazioneDoc, 2)
                Case DocAcqTestate.Tipo.NoteCredito
                    TestataVend.CodTipo = DocVendTestate.Tipo.NotaCredito
                    TestataVend.Suffisso = ClsConfigurazioni.GetConfValString(Configurazioni.TipoConf.SuffissoNumerazioneDoc, 12)
            End Select

            ' Header amounts start at zero; the rows below carry their own Imponibile and Imposta,
            ' and nothing in this method writes them back to the header.
            TestataVend.Imponibile = 0
            TestataVend.Imposta = 0

            ' The rows read TestataVend.ID after this call, so the header must be added before any
            ' row.
            ClsDocTestaVend.AddItem(TestataVend)

            Dim articolo As New TPAnag.Articoli.Articoli.Articolo
            Dim ArtPrezzo As New TPAnag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster
            ' One row object is reused for every purchase row, and SetDefault resets it at the top
            ' of each pass before it is filled and added.
            Dim RigaVend As New DocVendRighe.DocVendRiga
            Dim NumRiga As Integer = 1

            ' Every purchase row of the header yields a sales row. A row whose type is not handled
            ' below keeps only its header link, its number and the defaults.
            For Each RigaAcq As DataRow In ClsDocRigheAcq.ItemList(Nothing, String.Format("{0} = {1}", "IDDocAcqTestata", IDDocAcqTestata), "NumRiga", False).Rows

                RigaVend.SetDefault()

                RigaVend.IDDocVendTestata = TestataVend.ID
                RigaVend.NumRiga = NumRiga

                Select Case CType(RigaAcq("CodTipo"), DocAcqRighe.Tipo)
                    Case DocAcqRighe.Tipo.Articolo
                        RigaVend.CodTipo = DocVendRighe.Tipo.Articolo
                        articolo.ID = CInt(RigaAcq("IDArt"))
                        articolo = ClsArt.GetItem(articolo.ID)
                        ' The sale price comes from the article's price in the billing customer's
                        ' price cluster.
                        ArtPrezzo = ClsArtPrezzi.GetItem(articolo.ID, ClienteFatt.IDClusterPrezzi)
                        RigaVend.IDArt = articolo.ID
                        RigaVend.IDLotto = CLng(RigaAcq("IDLotto"))
                        RigaVend.Descrizione = RigaAcq("Descrizione").ToString
                        Dim tpAliquotaIVA As AliquoteIVA.AliquotaIVA = ClsAliquoteIVA.GetItem(articolo.IDAliquotaIVA)
                        RigaVend.CodAliquotaIVA = tpAliquotaIVA.Codice
                        RigaVend.AliquotaIVA = tpAliquotaIVA.Aliquota
                        tpAliquotaIVA = Nothing

                        ' Price codes 2 to 5 fall back to PrezzoVendIvato when their own price is
                        ' 0; any other code leaves the price set by SetDefault.
                        Select Case ClienteFatt.CodPrezzo
                            Case 1
                                RigaVend.Prezzo = ArtPrezzo.PrezzoVendIvato
                            Case 2
                                RigaVend.Prezzo = If((ArtPrezzo.PrezzoVendIvato2 = 0), ArtPrezzo.PrezzoVendIvato, ArtPrezzo.PrezzoVendIvato2)
                            Case 3
                                RigaVend.Prezzo = If((ArtPrezzo.PrezzoVendIvato3 = 0), ArtPrezzo.PrezzoVendIvato, ArtPrezzo.PrezzoVendIvato3)
                            Case 4
                                RigaVend.Prezzo = If((ArtPrezzo.PrezzoVendIvato4 = 0), ArtPrezzo.PrezzoVendIvato, ArtPrezzo.PrezzoVendIvato4)
                            Case 5
                                RigaVend.Prezzo = If((ArtPrezzo.PrezzoVendIvato5 = 0), ArtPrezzo.PrezzoVendIvato, ArtPrezzo.PrezzoVendIvato5)
                        End Select

                        RigaVend.PrezzoNetto = RigaVend.Prezzo

                        Dim tpUM As TPAnag.UnitaMisura.UnitaMisura = clsUM.GetItem(CInt(RigaAcq("IDUnitaMisuraAcq")))
                        ' A packaging unit is changed to the unit with sigla PZ and the quantity
                        ' to pieces: 3 cartons of 12 give 36.
                        If tpUM.Imballo Then
                            RigaVend.IDUnitaMisura = clsUM.GetItemIDBySigla("PZ")
                            RigaVend.Quantita = CInt(RigaAcq("PezziCartone")) * CDec(RigaAcq("Quantita"))
                        Else
                            RigaVend.IDUnitaMisura = tpUM.ID
                            RigaVend.Quantita = CDec(RigaAcq("Quantita"))
                        End If
                        tpUM = Nothing

                        RigaVend.QtaMisura = CDec(RigaAcq("QtaMisura"))

                        Dim ImportoRiga As Decimal
                        Dim ImportoRigaNetto As Decimal
                        ' The amount is QtaMisura times the price when QtaMisura is set, otherwise
                        ' the possibly converted Quantita times the price. MenoIVA gives the part
                        ' booked as Imponibile, and the rest is booked as Imposta.
                        If RigaVend.QtaMisura = 0 Then
                            ImportoRiga = RigaVend.Quantita * RigaVend.Prezzo
                        Else
                            ImportoRiga = RigaVend.QtaMisura * RigaVend.Prezzo
                        End If

                        ImportoRigaNetto = MathFunctions.MenoIVA(ImportoRiga, RigaVend.AliquotaIVA, 2)
                        RigaVend.Imponibile += ImportoRigaNetto
                        RigaVend.Imposta += ImportoRiga - ImportoRigaNetto
                        'Applicazione omaggi sul documento
                        Select Case CType(RigaAcq("CodOmaggio"), DocAcqRighe.TipoOmaggio)
                            ' Only Nessuno and Omaggio are mapped; any other gift code keeps the
                            ' default.
                            Case DocAcqRighe.TipoOmaggio.Nessuno
                                RigaVend.TipoOmaggio = DocVendRighe.TipoOmaggio.Nessuno
                            Case DocAcqRighe.TipoOmaggio.Omaggio
                                RigaVend.TipoOmaggio = DocVendRighe.TipoOmaggio.Omaggio
                        End Select
                    Case DocAcqRighe.Tipo.Valorizzata
                        RigaVend.CodTipo = DocVendRighe.Tipo.Valorizzata
                    Case DocAcqRighe.Tipo.Nota
                        RigaVend.CodTipo = DocVendRighe.Tipo.Nota
                End Select

                ClsDocRigheVend.AddItem(RigaVend)
                NumRiga += 1

            Next

        End Using

    End Sub

    ''' <summary>
    ''' Builds a VAT summary for sales rows, keyed by IDAliquotaIVA. Each non-note row without a
    ''' gift code adds its amount plus its share of ValCostiScontiSubTot to Totale, and a taxable
    ''' value to Imponibile. Transport costs are added afterwards under their own rate.
    ''' </summary>
    Public Function CalcolaRiepilogoIVA(ByVal ValCostiScontiSubTot As Decimal,
                                         ByVal SpeseTrasportoPerc As Decimal,
                                         ByVal SpeseTrasportoVal As Decimal,
                                         ByVal SpeseTrasportoIVA As Decimal,
                                         ByVal SpeseTrasportoCodIVA As String,
                                         ByVal RigheDoc As DataTable) As DataTable

        Dim ValoreImponibile As Decimal
        Dim ValoreTotale As Decimal
        Dim QtaArticolo As Integer
        Dim QtaMisura As Decimal

        ' The goods total, the sum of Totale over article and valued rows with gift code 0, is the
        ' base of each row's share.
        Dim ValoreMerce As Decimal = DocVend_ComputeTotaleMerce(RigheDoc)

        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn("IDAliquotaIVA", GetType(Integer)))
        dt.Columns.Add(New DataColumn("AliquotaIVA", GetType(Decimal)))
        dt.Columns.Add(New DataColumn("Imponibile", GetType(Decimal)))
        dt.Columns.Add(New DataColumn("Totale", GetType(Decimal)))
        dt.PrimaryKey = {dt.Columns("IDAliquotaIVA")}

        Dim RigaDoc As DataRow
        Dim RigaTot As DataRow
        Dim IDAliquotaIVA As Integer

        'Prima i consolido l'aliquota iva delle righe
        Dim clsAliquoteIVA As New AliquoteIVA(Me._DBParams)

        ' The rates table is read once. Each row's rate ID is found by rate and code, and if no
        ' rate matches, Select returns an empty array and indexing it raises
        ' IndexOutOfRangeException.
        Dim dtAliquoteIVA As DataTable = clsAliquoteIVA.ItemList({"IDAliquotaIVA", "Codice", "Aliquota"}, Nothing, Nothing)
        clsAliquoteIVA.Dispose()
        Dim Exp As String

        Dim AliquotaIVA As Decimal
        Dim ImportoRiga As Decimal

        For r As Integer = 0 To RigheDoc.Rows.Count - 1

            RigaDoc = RigheDoc.Rows(r)

            'Prendo le righe di tipo articolo no omaggio
            If CShort(RigaDoc.Item("CodTipo")) <> DocVendRighe.Tipo.Nota AndAlso CShort(RigaDoc.Item("CodOmaggio")) = DocVendRighe.TipoOmaggio.Nessuno Then

                ' This filter takes every type except Nota, so it can cover more rows than the
                ' goods total, which counts only article and valued rows.
                AliquotaIVA = CDec(RigaDoc.Item("AliquotaIVA"))
                ' The rate is written in InvariantCulture so the Select expression always gets '.'
                ' as the decimal separator.
                Exp = "Aliquota = " & AliquotaIVA.ToString(Globalization.CultureInfo.InvariantCulture) &
                      " AND Codice = '" & RigaDoc.Item("CodAliquotaIVA").ToString.Trim & "'"
                IDAliquotaIVA = CInt(dtAliquoteIVA.Select(Exp)(0).Item("IDAliquotaIVA"))

                ImportoRiga = Math.Round(CDec(RigaDoc.Item("Imponibile")) + CDec(RigaDoc.Item("Imposta")), 2, MidpointRounding.AwayFromZero)

                ' Example: ImportoRiga 50.00 with goods of 200.00 and ValCostiScontiSubTot of
                ' -20.00 gives 50.00 - 20.00 * 0.25 = 45.00. A zero row amount or a zero goods
                ' total gives 0.
                If Not ImportoRiga = 0 AndAlso Not ValoreMerce = 0 Then
                    ValoreTotale = ImportoRiga + ValCostiScontiSubTot * (ImportoRiga / ValoreMerce)
                Else
                    ValoreTotale = 0
                End If

                ' The taxable value is worked out per unit: rows without QtaMisura divide by
                ' Quantita, times PezziImballo for packaging units, and measured rows divide by
                ' QtaMisura. MenoIVA is applied to the unit value, which is then multiplied back
                ' by the quantity.
                If CDec(RigaDoc.Item("QtaMisura")).Equals(0D) Then
                    QtaArticolo = CInt(RigaDoc.Item("Quantita"))
                    If CBool(RigaDoc.Item("UnitaMisuraFLImballo")) Then
                        QtaArticolo *= CInt(RigaDoc.Item("PezziImballo"))
                    End If
                    If Not QtaArticolo = 0 AndAlso Not ValoreTotale = 0 Then
                        ValoreImponibile = MathFunctions.MenoIVA(ValoreTotale / QtaArticolo, AliquotaIVA, 0) * QtaArticolo
                    Else
                        ValoreImponibile = 0
                    End If

                Else
                    QtaMisura = CDec(RigaDoc.Item("QtaMisura"))
                    If Not QtaMisura = 0 AndAlso Not ValoreTotale = 0 Then
                        ValoreImponibile = MathFunctions.MenoIVA(ValoreTotale / QtaMisura, AliquotaIVA, 0) * QtaMisura
                    Else
                        ValoreImponibile = 0
                    End If
                End If

                ' Rows with the same rate ID are added into one summary row.
                RigaTot = dt.Rows.Find(IDAliquotaIVA)

                If RigaTot Is Nothing Then
                    RigaTot = dt.NewRow
                    RigaTot.Item("IDAliquotaIVA") = IDAliquotaIVA
                    RigaTot.Item("AliquotaIVA") = AliquotaIVA
                    RigaTot.Item("Imponibile") = ValoreImponibile
                    RigaTot.Item("Totale") = ValoreTotale
                    dt.Rows.Add(RigaTot)
                Else
                    RigaTot.Item("Imponibile") = CDec(RigaTot.Item("Imponibile")) + ValoreImponibile
                    RigaTot.Item("Totale") = CDec(RigaTot.Item("Totale")) + ValoreTotale
                End If
            End If

        Next

        'Ora considero le spese trasporto
        Dim ImportoSpeseTrasp As Decimal = 0
        ' Transport is a percentage of the goods total, rounded to 2 decimals away from zero, plus
        ' the fixed value; it enters the summary only when the result is positive.
        If Not SpeseTrasportoPerc = 0 Then
            ImportoSpeseTrasp = Math.Round((ValoreMerce * SpeseTrasportoPerc / 100), 2, MidpointRounding.AwayFromZero)
        End If
        ImportoSpeseTrasp += SpeseTrasportoVal

        If ImportoSpeseTrasp > 0 Then

            ' Transport is looked up by its own rate and code and merged into the summary row for
            ' that rate when one already exists.
            Exp = "Aliquota = " & SpeseTrasportoIVA.ToString(Globalization.CultureInfo.InvariantCulture) &
                  " AND Codice = '" & SpeseTrasportoCodIVA & "'"
            IDAliquotaIVA = CInt(dtAliquoteIVA.Select(Exp)(0).Item("IDAliquotaIVA"))

            RigaTot = dt.Rows.Find(IDAliquotaIVA)
            If RigaTot Is Nothing Then
                RigaTot = dt.NewRow
                RigaTot.Item("IDAliquotaIVA") = IDAliquotaIVA
                RigaTot.Item("AliquotaIVA") = SpeseTrasportoIVA
                RigaTot.Item("Imponibile") = MathFunctions.MenoIVA(ImportoSpeseTrasp, SpeseTrasportoIVA, 0)
                RigaTot.Item("Totale") = ImportoSpeseTrasp
                dt.Rows.Add(RigaTot)
            Else
                RigaTot.Item("Imponibile") = CDec(RigaTot.Item("Imponibile")) + MathFunctions.MenoIVA(ImportoSpeseTrasp, SpeseTrasportoIVA, 0)
                RigaTot.Item("Totale") = CDec(RigaTot.Item("Totale")) + ImportoSpeseTrasp
            End If

        End If

        Return dt

    End Function

#Region "Compute Totals"

    ''' <summary>
    ''' Computes the tax of a sales document from row totals. It starts with transport minus MenoIVA
    ''' of transport. Each article or valued row with gift code Nessuno or OmaggioRivalsaIVA and a
    ''' non-zero Totale then takes its share of ValoreCostoAggSconto and adds its amount minus the
    ''' per-unit MenoIVA value multiplied back.
    ''' </summary>
    Private Function DocVend_ComputeImposta(ByVal RigheDoc As DataTable,
                                            ByVal TotaleMerce As Decimal,
                                            ByVal ValoreCostoAggSconto As Decimal,
                                            ByVal ValoreSpeseTrasp As Decimal,
                                            ByVal AliquotaIVASpeseTrasp As Decimal) As Decimal

        Dim Imposta As Decimal = ValoreSpeseTrasp - MathFunctions.MenoIVA(ValoreSpeseTrasp, AliquotaIVASpeseTrasp, 0)

        Dim PercTotFatturato As Decimal
        Dim ValoreCostoAggScontoArt As Decimal
        Dim ImportoRigaNetto As Decimal
        Dim AliquotaIVA As Decimal
        Dim ImportoNetto As Decimal

        Dim array() As String = {DocVendRighe.Tipo.Articolo.ToString("D"),
                                 DocVendRighe.Tipo.Valorizzata.ToString("D")}
        Dim arrayTipoOmaggio() As String = {DocVendRighe.TipoOmaggio.Nessuno.ToString("D"),
                                            DocVendRighe.TipoOmaggio.OmaggioRivalsaIVA.ToString("D")}

        Dim Filter As String = "CodTipo IN (" & String.Join(",", array) & ") AND CodOmaggio IN (" & String.Join(",", arrayTipoOmaggio) & ")"

        Dim QtaArticolo As Integer
        Dim QtaMisura As Decimal

        For Each riga As DataRow In RigheDoc.Select(Filter, "NumRiga")

            If Not riga("Totale") Is Nothing AndAlso Not IsDBNull(riga("Totale")) Then

                ImportoRigaNetto = CDec(riga("Totale"))

                If Not ImportoRigaNetto = 0 Then

                    AliquotaIVA = CDec(riga("AliquotaIVA"))

                    ValoreCostoAggScontoArt = 0

                    ' TotaleMerce comes from the caller; a zero value raises DivideByZeroException
                    ' for any row with a non-zero total.
                    PercTotFatturato = ImportoRigaNetto / TotaleMerce

                    'Costi/Sconti del subtotale associati al documento
                    If Not ValoreCostoAggSconto = 0 Then
                        ValoreCostoAggScontoArt = ValoreCostoAggSconto * PercTotFatturato
                    End If

                    ImportoRigaNetto += ValoreCostoAggScontoArt

                    'Considero Quantità se articolo oppure QtaMisura se Valorizzata
                    If CShort(riga.Item("CodTipoVendArt")) = TPAnag.Articoli.Articoli.TipoVendArt.Riga Then
                        ' Sale type Riga divides by Quantita, times PezziImballo for packaging
                        ' units; any other sale type divides by QtaMisura. A zero divisor in
                        ' either case raises DivideByZeroException.
                        QtaArticolo = CInt(riga.Item("Quantita"))
                        If CBool(riga.Item("UnitaMisuraFLImballo")) Then
                            QtaArticolo *= CInt(riga.Item("PezziImballo"))
                        End If
                        ImportoNetto = MathFunctions.MenoIVA(ImportoRigaNetto / QtaArticolo, AliquotaIVA, 0) * QtaArticolo
                    Else
                        QtaMisura = CDec(riga("QtaMisura"))
                        ImportoNetto = MathFunctions.MenoIVA(ImportoRigaNetto / QtaMisura, AliquotaIVA, 0) * QtaMisura
                    End If

                    Imposta += ImportoRigaNetto - ImportoNetto

                End If

            End If

        Next

        Return Imposta

    End Function

    ''' <summary>
    ''' Computes the taxable base for DocVend_ComputeTotali. It is MenoIVA of transport plus, for
    ''' each article or valued row with gift code Nessuno and a non-zero Totale, the row total with
    ''' its share of ValoreCostoAggSconto, reduced per unit with MenoIVA and multiplied back. The
    ''' sum is rounded to 2 decimals away from zero.
    ''' </summary>
    Private Function DocVend_ComputeImponibile(ByVal RigheDoc As DataTable,
                                            ByVal TotaleMerce As Decimal,
                                            ByVal ValoreCostoAggSconto As Decimal,
                                            ByVal ValoreSpeseTrasp As Decimal,
                                            ByVal AliquotaIVASpeseTrasp As Decimal) As Decimal

        Dim SubTotale As Decimal = MathFunctions.MenoIVA(ValoreSpeseTrasp, AliquotaIVASpeseTrasp, 2)

        Dim PercTotFatturato As Decimal
        Dim ValoreCostoAggScontoArt As Decimal
        Dim ImportoRigaNetto As Decimal
        Dim AliquotaIVA As Decimal
        Dim ImportoNetto As Decimal

        Dim array() As String = {DocVendRighe.Tipo.Articolo.ToString("D"),
                                 DocVendRighe.Tipo.Valorizzata.ToString("D")}

        Dim Filter As String = "CodTipo IN (" & String.Join(",", array) & ") AND CodOmaggio = " & DocVendRighe.TipoOmaggio.Nessuno.ToString("D")

        Dim QtaArticolo As Integer
        Dim QtaMisura As Decimal

        For Each riga As DataRow In RigheDoc.Select(Filter, "NumRiga")

            If Not riga("Totale") Is Nothing AndAlso Not IsDBNull(riga("Totale")) Then

                ImportoRigaNetto = CDec(riga("Totale"))

                If Not ImportoRigaNetto = 0 Then

                    AliquotaIVA = CDec(riga("AliquotaIVA"))

                    ValoreCostoAggScontoArt = 0

                    PercTotFatturato = ImportoRigaNetto / TotaleMerce

                    'Costi/Sconti del subtotale associati al documento
                    If Not ValoreCostoAggSconto = 0 Then
                        ValoreCostoAggScontoArt = ValoreCostoAggSconto * PercTotFatturato
                    End If

                    ImportoRigaNetto += ValoreCostoAggScontoArt

                    'Calcolo Quantità se articolo oppure QtaMisura se Valorizzata
                    If CDec(riga("QtaMisura")).Equals(0D) Then

                        ' Here the choice depends on whether QtaMisura is zero, and a zero
                        ' Quantita counts as 1, so a row without QtaMisura never divides by zero.
                        QtaArticolo = CInt(riga("Quantita"))
                        If QtaArticolo.Equals(0) Then
                            QtaArticolo = 1
                        End If
                        If CBool(riga("UnitaMisuraFLImballo")) Then
                            QtaArticolo *= CInt(riga("PezziImballo"))
                        End If
                        ImportoNetto = MathFunctions.MenoIVA(ImportoRigaNetto / QtaArticolo, AliquotaIVA, 0) * QtaArticolo

                    Else

                        QtaMisura = CDec(riga("QtaMisura"))
                        ImportoNetto = MathFunctions.MenoIVA(ImportoRigaNetto / QtaMisura, AliquotaIVA, 0) * QtaMisura

                    End If

                    SubTotale += ImportoNetto

                End If

            End If

        Next

        Return Math.Round(SubTotale, 2, MidpointRounding.AwayFromZero)

    End Function

    ''' <summary>
    ''' Sums Totale, not ImportoRiga, over article and valued rows with CodOmaggio 0 across the
    ''' whole table; it returns 0 when no row matches.
    ''' </summary>
    Public Function DocVend_ComputeTotaleMerce(ByVal RigheDoc As DataTable) As Decimal

        Dim expr As String
        Dim filter As String
        Dim valTotaleMerce As Decimal = 0

        expr = String.Format("SUM({0})", "Totale")

        filter = String.Join(",", {DocVendRighe.Tipo.Articolo.ToString("D"),
                                   DocVendRighe.Tipo.Valorizzata.ToString("D")})
        filter = "CodTipo IN (" & filter & ") AND CodOmaggio = 0"

        Dim TotaleMerce As Object = RigheDoc.Compute(expr, filter)
        If Not TotaleMerce Is Nothing AndAlso Not IsDBNull(TotaleMerce) Then
            valTotaleMerce = CDec(TotaleMerce)
        End If

        Return valTotaleMerce

    End Function

    ''' <summary>
    ''' Uses the same rows as DocVend_ComputeTotaleMerce but sums Imponibile instead of Totale.
    ''' </summary>
    Public Function DocVend_ComputeTotaleMerceNettoIVA(ByVal RigheDoc As DataTable) As Decimal

        Dim expr As String
        Dim filter As String
        Dim valTotaleMerceNettoIVA As Decimal = 0

        expr = String.Format("SUM({0})", "Imponibile")

        filter = String.Join(",", {DocVendRighe.Tipo.Articolo.ToString("D"),
                                   DocVendRighe.Tipo.Valorizzata.ToString("D")})
        filter = "CodTipo IN (" & filter & ") AND CodOmaggio = 0"

        Dim TotaleMerceNettoIVA As Object = RigheDoc.Compute(expr, filter)
        If Not TotaleMerceNettoIVA Is Nothing AndAlso Not IsDBNull(TotaleMerceNettoIVA) Then
            valTotaleMerceNettoIVA = CDec(TotaleMerceNettoIVA)
        End If

        Return valTotaleMerceNettoIVA

    End Function

    ''' <summary>
    ''' Example: goods of 123.45 at 3% give 3.7035, rounded to 3.70, and a fixed 2.00 on top gives
    ''' 5.70. A zero percentage skips the rounding step.
    ''' </summary>
    Public Function DocVend_ComputeSpeseTrasp(ByVal TotaleMerce As Decimal,
                                              ByVal SpeseTraspPerc As Decimal,
                                              ByVal SpeseTraspVal As Decimal) As Decimal

        Dim SpeseTrasp As Decimal = 0

        If Not SpeseTraspPerc = 0 Then
            SpeseTrasp = Math.Round((TotaleMerce * SpeseTraspPerc) / 100, 2, MidpointRounding.AwayFromZero)
        End If
        SpeseTrasp += SpeseTraspVal

        Return SpeseTrasp

    End Function

    ''' <summary>
    ''' Fills the cached sales totals table in the same steps as DocAcq_ComputeTotali, with three
    ''' differences. Transport comes from DocVend_ComputeSpeseTrasp, the taxable base from
    ''' DocVend_ComputeImponibile, and the tax row is Totale minus that base rather than a separate
    ''' sum of taxes.
    ''' </summary>
    Public Function DocVend_ComputeTotali(ByVal RigheDoc As DataTable,
                                          ByVal SubTotCostoAggPerc As Decimal,
                                          ByVal SubTotCostoAggVal As Decimal,
                                          ByVal SubTotScontoPerc As Decimal,
                                          ByVal SubTotScontoVal As Decimal,
                                          ByVal SpeseTraspPerc As Decimal,
                                          ByVal SpeseTraspVal As Decimal,
                                          ByVal AliquotaIVASpeseTrasp As Decimal) As DataTable

        'Totale merce
        Dim TotaleMerce As Decimal

        'Subtotale sconto
        Dim SubTotaleSconto As Decimal

        'Subtotale costi agg
        Dim SubTotaleCostiAgg As Decimal

        'Spese trasporto
        Dim SpeseTrasp As Decimal

        'Totale
        Dim Totale As Decimal

        'Imponibile
        Dim Imponibile As Decimal

        'Quantità
        Dim Quantita As Integer

        ' Keys 0 to 6 are fixed and each gets a label here; the Find calls below depend on these
        ' keys.
        If _dtDocVendTotali Is Nothing Then

            _dtDocVendTotali = New DataTable
            _dtDocVendTotali.Columns.Add(New DataColumn("Codice", GetType(Integer)))
            _dtDocVendTotali.Columns.Add(New DataColumn("Descrizione", GetType(String)))
            _dtDocVendTotali.Columns.Add(New DataColumn("Valore", GetType(Decimal)))
            _dtDocVendTotali.PrimaryKey = {_dtDocVendTotali.Columns("Codice")}
            _dtDocVendTotali.LoadDataRow({0, "Num. Pezzi", 0D}, True)
            _dtDocVendTotali.LoadDataRow({1, "Merce", 0D}, True)
            _dtDocVendTotali.LoadDataRow({2, "Costi\Sconti", 0D}, True)
            _dtDocVendTotali.LoadDataRow({3, "Spese Trasp.", 0D}, True)
            _dtDocVendTotali.LoadDataRow({4, "Totale", 0D}, True)
            _dtDocVendTotali.LoadDataRow({5, "Imponibile", 0D}, True)
            _dtDocVendTotali.LoadDataRow({6, "Imposta", 0D}, True)

        End If

        TotaleMerce = DocVend_ComputeTotaleMerce(RigheDoc)

        SubTotaleSconto = 0
        If Not SubTotScontoPerc = 0 Then
            SubTotaleSconto = Math.Round((TotaleMerce * SubTotScontoPerc) / 100, 2, MidpointRounding.AwayFromZero)
        End If
        SubTotaleSconto += SubTotScontoVal

        SubTotaleCostiAgg = 0
        If Not SubTotCostoAggPerc = 0 Then
            SubTotaleCostiAgg = Math.Round((TotaleMerce * SubTotCostoAggPerc) / 100, 2, MidpointRounding.AwayFromZero)
        End If
        SubTotaleCostiAgg += SubTotCostoAggVal

        SpeseTrasp = DocVend_ComputeSpeseTrasp(TotaleMerce, SpeseTraspPerc, SpeseTraspVal)

        Totale = TotaleMerce + SpeseTrasp + SubTotaleCostiAgg - SubTotaleSconto

        Imponibile = DocVend_ComputeImponibile(RigheDoc,
                                               TotaleMerce,
                                               SubTotaleCostiAgg - SubTotaleSconto,
                                               SpeseTrasp,
                                               AliquotaIVASpeseTrasp)

        ' The piece count sums Quantita over rows with CodTipo 1 in the whole table, with no
        ' header filter.
        Dim SommaQuantita As Object = RigheDoc.Compute("SUM(Quantita)", "CodTipo = 1")
        If SommaQuantita Is Nothing OrElse IsDBNull(SommaQuantita) Then
            Quantita = 0
        Else
            Quantita = CInt(SommaQuantita)
        End If

        _dtDocVendTotali.Rows.Find(0).Item("Valore") = Quantita
        _dtDocVendTotali.Rows.Find(1).Item("Valore") = TotaleMerce
        _dtDocVendTotali.Rows.Find(2).Item("Valore") = SubTotaleCostiAgg - SubTotaleSconto
        _dtDocVendTotali.Rows.Find(3).Item("Valore") = SpeseTrasp
        _dtDocVendTotali.Rows.Find(4).Item("Valore") = Totale
        _dtDocVendTotali.Rows.Find(5).Item("Valore") = Imponibile
        ' The tax follows from the total minus the base: a total of 122.00 with a base of 100.00
        ' reports 22.00.
        _dtDocVendTotali.Rows.Find(6).Item("Valore") = Totale - Imponibile

        Return _dtDocVendTotali

    End Function

#End Region

#End Region

#Region "Gest Doc Produzione"

    ''' <summary>
    ''' Production version of DocAcq_GetInfoGestPrzVenditaArt. Cost comes from each row's CostoArt
    ''' scaled by NumPezzi, with no spread of document costs and no packaging conversion; CodArtForn
    ''' is cleared and DescrArt is copied. The drop rule, the delta and the markup and margin
    ''' updates are the same, but alternative-price child rows are updated only when prices are
    ''' recalculated.
    ''' </summary>
    Public Function DocProd_GetInfoGestPrzVendArt(ByVal IDClusterPrezzi As Integer,
                                                  ByVal DataDoc As Date,
                                                  ByVal RigheDoc As DataTable,
                                                  ByVal RicalcolaPrezziVendArt As Boolean,
                                                  ByVal VisualizzaTuttiArt As Boolean,
                                                  ByVal ManageAlternativePrices As Boolean) As DataSet

        Dim IDArts() As String = {}
        Dim Val As String
        Dim dsInfo As DataSet
        Dim RowInfoArt As DataRow
        Dim CostoArt As Decimal
        Dim PrezzoAcq As Decimal
        Dim PercRicaricoNew As Decimal
        Dim PrezzoVend As Decimal
        Dim AliquotaIVA As Decimal
        Dim DataUltimoAcq As Date
        Dim NumPezzi As Integer

        ' Collects each distinct IDArt once, as text, in order of first appearance by NumRiga.
        For Each R As DataRow In RigheDoc.Select("IDArt <> -1", "NumRiga")
            Val = R("IDArt").ToString
            If Array.IndexOf(IDArts, Val) = -1 Then
                ReDim Preserve IDArts(IDArts.GetUpperBound(0) + 1)
                IDArts(IDArts.GetUpperBound(0)) = Val
            End If
        Next

        Using clsArtPrezziVendCluster As New ArtPrezziVendCluster(Me._DBParams)

            dsInfo = clsArtPrezziVendCluster.GetInfoGestionePrzVendArtDoc(IDClusterPrezzi,
                                                                          IDArts, ManageAlternativePrices)

        End Using

        For Each R As DataRow In RigheDoc.Select("IDArt <> -1", "NumRiga")

            ' Looping over a Select result, which is a fixed array, lets the loop remove the
            ' current row without affecting the iteration.
            For Each RowInfoArt In dsInfo.Tables("Principale").Select("IDArt = " & R("IDArt").ToString)

                DataUltimoAcq = CDate(RowInfoArt("DataUltimoAcqAssoluta"))
                NumPezzi = CInt(RowInfoArt("NumPezzi"))

                CostoArt = CDec(R("CostoArt"))

                If NumPezzi > 1 Then
                    CostoArt = Math.Round(CostoArt * NumPezzi, 3, MidpointRounding.AwayFromZero)
                End If

                PrezzoAcq = CDec(RowInfoArt("PrezzoAcq"))
                PrezzoVend = CDec(RowInfoArt("PrezzoVend"))

                If Not VisualizzaTuttiArt AndAlso Not PrezzoVend = 0 Then

                    If CostoArt = PrezzoAcq OrElse DataUltimoAcq > DataDoc Then

                        dsInfo.Tables("Principale").Rows.Remove(RowInfoArt)
                        Continue For

                    End If

                End If

                RowInfoArt("AliquotaIVA") = R("AliquotaIVA")

                RowInfoArt("CodArtForn") = String.Empty

                RowInfoArt("DescrArt") = R("DescrArt")

                RowInfoArt("NewPrezzoAcq") = CostoArt

                If PrezzoAcq = 0D Then
                    RowInfoArt("PercDeltaPrezzoAcq") = 100D
                Else
                    RowInfoArt("PercDeltaPrezzoAcq") = Math.Round((((CostoArt - PrezzoAcq) / PrezzoAcq) * 100D), 2,
                                                                  MidpointRounding.AwayFromZero)
                End If

                If RicalcolaPrezziVendArt Then

                    PercRicaricoNew = CDec(RowInfoArt("PercRicarico"))
                    AliquotaIVA = CDec(R("AliquotaIVA"))

                    PrezzoVend = MathFunctions.PiuPercentuale(CostoArt, PercRicaricoNew)
                    RowInfoArt("PrezzoVend") = PrezzoVend

                    RowInfoArt("PercMargine") = MathFunctions.CalcolaMargine(PrezzoVend, CostoArt)

                    RowInfoArt("PrezzoVendIvatoNew") = MathFunctions.PiuIVA(PrezzoVend, AliquotaIVA, 2)

                    If ManageAlternativePrices Then

                        ' Gestione Prezzi Alternativi
                        For Each rowPA As DataRow In RowInfoArt.GetChildRows("Info-AlternativePrices")

                            rowPA("AliquotaIVA") = AliquotaIVA
                            rowPA("NewPrezzoAcq") = CostoArt

                            PercRicaricoNew = CDec(rowPA("PercRicarico"))
                            PrezzoVend = MathFunctions.PiuPercentuale(CostoArt, PercRicaricoNew)
                            rowPA("PrezzoVend") = PrezzoVend
                            rowPA("PercMargine") = MathFunctions.CalcolaMargine(PrezzoVend, CostoArt)
                            rowPA("PrezzoVendIvatoNew") = MathFunctions.PiuIVA(PrezzoVend, AliquotaIVA, 2)

                        Next

                    End If

                Else

                    PrezzoVend = CDec(RowInfoArt("PrezzoVend"))

                    RowInfoArt("PercRicarico") = MathFunctions.CalcolaRicarico(PrezzoVend, CostoArt)

                    RowInfoArt("PercMargine") = MathFunctions.CalcolaMargine(PrezzoVend, CostoArt)

                    RowInfoArt("PrezzoVendIvatoNew") = CDec(RowInfoArt("PrezzoVendIvato"))

                End If

            Next

        Next

        dsInfo.Tables("Principale").AcceptChanges()

        Return dsInfo

    End Function

#End Region

#Region "Gest Doc Acquisto: Ordine Merci Forn"

    ''' <summary>
    ''' Returns the IDArtForn with the lowest list price, after that supplier's correction
    ''' percentage, valid at DataInizioValidita among the active, refillable supplier articles of
    ''' IDArt, or -1 when none qualifies. IDFornitori and PercCorrettive are parallel arrays read
    ''' with the same index.
    ''' </summary>
    Public Function OrdineMF_GetUsefulValidIDArtFornID(ByVal IDFornitori() As String,
                                                       ByVal PercCorrettive() As Decimal,
                                                       ByVal IDArt As Integer,
                                                       ByVal IDPV As Integer,
                                                       ByVal IDClusterPrezzi As Integer,
                                                       ByVal DataInizioValidita As Date) As Long

        'Restituisce l'IDArtForn con il prezzo di listino più basso (maggiorato dalla percentuale correttiva del fornitore)
        'valido alla data dell'ordine

        Dim sql As String
        Dim DB As New MSSqlServer
        Dim dr1 As SqlDataReader
        Dim dr2 As SqlDataReader
        Dim IDFornitore As String
        Dim PrezzoNetto As Decimal = 0
        Dim PrezzoNettoL As Decimal = 0
        Dim PercCorrettiva As Decimal = 0
        Dim IDArtForn As Long

        Dim IDArtFornL As Long = -1

        Using cls As New ArticoliFornPV(Me._DBParams)

            For i As Integer = 0 To IDFornitori.GetUpperBound(0)

                ' Each supplier ID is trimmed and parsed as Long, so a non-numeric entry raises
                ' FormatException; the query text gets the number as written back by ToString.
                IDFornitore = Long.Parse(IDFornitori(i).Trim).ToString
                PercCorrettiva = PercCorrettive(i)
                sql = String.Format("SELECT IDArtForn FROM {0} WHERE IDFornitore = {1} AND IDArt = {2} AND FLAttivo = 1",
                                    "Fornitore_Articoli", IDFornitore, IDArt)

                ' Each reader is opened with CloseConnection, so closing it below also closes its
                ' connection.
                dr1 = DB.ExecuteReader(sql, DB.GetConnString(Me._DBParams), CommandBehavior.SingleResult Or CommandBehavior.CloseConnection)

                Do While dr1.Read

                    IDArtForn = CLng(dr1("IDArtForn"))

                    'Verifico che l'articolo sia riordinabile dal pos
                    If cls.ItemRefillable(IDArtForn, IDPV) Then

                        ' TOP 1 with DataInizioValidita descending picks the most recent list that
                        ' starts on or before the date, which is written as yyyyMMdd.
                        sql = "SELECT TOP 1 IDArtFornPrezzoListino, PrezzoNetto FROM {0} WHERE IDArtForn = {1} AND IDClusterPrezzi = {2} AND DataInizioValidita <= '{3:yyyyMMdd}' ORDER BY DataInizioValidita DESC"

                        sql = String.Format(sql, "viewFornitore_Articoli_PrezziListino", IDArtForn, IDClusterPrezzi, DataInizioValidita)

                        dr2 = DB.ExecuteReader(sql, DB.GetConnString(Me._DBParams), CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)

                        If dr2.HasRows Then

                            Do While dr2.Read

                                PrezzoNettoL = CDec(dr2("PrezzoNetto"))

                                If Not PercCorrettiva = 0 Then
                                    ' The correction is rounded to 3 decimals with the default
                                    ' half-to-even rule: 10.00 at 5% becomes 10.50.
                                    PrezzoNettoL += Math.Round((PrezzoNettoL * PercCorrettiva) / 100, 3)
                                End If

                                'PrezzoNetto maggiorato dall'indice di corrrezione
                                If IDArtFornL = -1 OrElse PrezzoNetto = 0 OrElse PrezzoNettoL < PrezzoNetto Then
                                    ' The first priced candidate is taken, and a later one
                                    ' replaces it only if strictly cheaper, so on a tie the
                                    ' earlier supplier in array order stays. A current best price
                                    ' of 0 is always replaced.
                                    IDArtFornL = IDArtForn
                                    PrezzoNetto = PrezzoNettoL
                                End If

                            Loop

                        Else

                            ' An article with no valid list is taken only when nothing has been
                            ' chosen yet; because PrezzoNetto stays 0, the next priced candidate
                            ' replaces it.
                            If IDArtFornL = -1 Then
                                IDArtFornL = IDArtForn
                            End If

                        End If

                        dr2.Close()
                        dr2 = Nothing

                    End If

                Loop

                dr1.Close()
                dr1 = Nothing

            Next

        End Using

        Return IDArtFornL

    End Function

    ''' <summary>
    ''' Popola l'oggetto DataRow passato alla funzione con le informazioni 
    ''' provenienti da ArticoliForn e dai Listini Valididalla Data Ordine.
    ''' </summary>
    ''' <param name="IDFornitori"></param>
    ''' <param name="PercCorrettive"></param>
    ''' <param name="Item"></param>
    ''' <param name="IDArtForn"></param>
    Public Sub OrdineMF_AssignRow2Forn(ByRef Item As DataRow, ByVal IDArtForn As Long, ByVal IDFornitori() As String, ByVal PercCorrettive() As Decimal, ByVal IDPV As Integer, ByVal IDClusterPrezzi As Integer, ByVal DataInizioValidita As Date)

        ' Reads the supplier article, its list price valid at DataInizioValidita for the cluster
        ' and its point-of-sale settings, and writes them into the row's columns.
        Using clsArticoliForn As New ArticoliForn(Me._DBParams),
            clsArticoliFornPV As New ArticoliFornPV(Me._DBParams),
            clsArtFornPrezziListino As New ArtFornPrezziListino(Me._DBParams)

            Dim tpFornArt As ArticoliForn.ArticoloForn = clsArticoliForn.GetItem(IDArtForn)
            Dim tpArtPrezzoListP As ArtFornPrezziListino.ArtFornPrezzoListino = clsArtFornPrezziListino.GetItem(clsArtFornPrezziListino.GetValidItemID(tpFornArt.ID, IDClusterPrezzi, DataInizioValidita))

            Dim tpArtFornPV As ArticoliFornPV.ArticoloFornPV = clsArticoliFornPV.GetItem(tpFornArt.ID, IDPV)

            ' The correction is found by the supplier ID's text in IDFornitori. It matches only an
            ' entry written exactly as the number's ToString, with no spaces or leading zeros; no
            ' match gives index -1 and an IndexOutOfRangeException.
            Dim PercCorrettiva As Decimal = PercCorrettive(Array.IndexOf(IDFornitori, tpFornArt.IDFornitore.ToString))

            Item("IDFornitore") = tpFornArt.IDFornitore
            Item("CodArtForn") = tpFornArt.CodArtForn
            Item("IDDeposito") = tpArtFornPV.IDDepositoForn
            Item("PezziCartone") = tpFornArt.PezziCartone
            ' Only Standard and SellIn lists set CodTipoListino, stored as the numeric text of the
            ' purchase price type; any other list type leaves the column as it was.
            Select Case tpArtPrezzoListP.CodTipo
                Case ArtFornPrezziListino.TipoPrezzoListino.Standard
                    Item("CodTipoListino") = DocAcqRighe.TipoPrezzo.Listino.ToString("D")
                Case ArtFornPrezziListino.TipoPrezzoListino.SellIn
                    Item("CodTipoListino") = DocAcqRighe.TipoPrezzo.SellIn.ToString("D")
            End Select
            Item("Costo") = tpArtPrezzoListP.Prezzo
            Item("CostoAggVal") = tpArtPrezzoListP.CostoAggVal
            Item("CostoAggPerc") = tpArtPrezzoListP.CostoAggPerc
            Item("ScontoVal") = tpArtPrezzoListP.ScontoVal
            Item("ScontoPerc") = tpArtPrezzoListP.ScontoPerc
            ' Net cost is the list net price raised by the correction and rounded to 3 decimals
            ' half to even: 8.00 at 2.5% gives 8.20.
            Item("CostoNettoSconti") = Math.Round(tpArtPrezzoListP.PrezzoNetto + ((tpArtPrezzoListP.PrezzoNetto * PercCorrettiva) / 100), 3)
            Item("FLOrdinabile") = tpArtFornPV.Ordinabile

        End Using

    End Sub

    ''' <summary>
    ''' Does the same lookup as the DataRow overload but writes into a purchase row object; ByRef
    ''' lets the assignments reach the caller's variable.
    ''' </summary>
    Public Sub OrdineMF_AssignRow2Forn(ByRef Item As DocAcqRighe.DocAcqRiga,
                                       ByVal IDArtForn As Long,
                                       ByVal IDFornitori() As String,
                                       ByVal PercCorrettive() As Decimal,
                                       ByVal IDPV As Integer,
                                       ByVal IDClusterPrezzi As Integer,
                                       ByVal DataInizioValidita As Date)

        Using clsArticoliForn As New ArticoliForn(Me._DBParams),
                clsArticoliFornPV As New ArticoliFornPV(Me._DBParams),
                clsArtFornPrezziListino As New ArtFornPrezziListino(Me._DBParams)

            Dim tpFornArt As ArticoliForn.ArticoloForn = clsArticoliForn.GetItem(IDArtForn)
            Dim tpArtPrezzoListP As ArtFornPrezziListino.ArtFornPrezzoListino = clsArtFornPrezziListino.GetItem(clsArtFornPrezziListino.GetValidItemID(tpFornArt.ID, IDClusterPrezzi, DataInizioValidita))
            Dim tpArtFornPV As ArticoliFornPV.ArticoloFornPV = clsArticoliFornPV.GetItem(tpFornArt.ID, IDPV)
            Dim PercCorrettiva As Decimal = PercCorrettive(Array.IndexOf(IDFornitori, tpFornArt.IDFornitore.ToString))

            Item.IDFornitore = tpFornArt.IDFornitore
            Item.CodArtForn = tpFornArt.CodArtForn
            Item.IDDeposito = tpArtFornPV.IDDepositoForn
            Item.PezziCartone = tpFornArt.PezziCartone

            ' Any list type other than Standard or SellIn leaves CodTipoPrezzo unchanged.
            Select Case tpArtPrezzoListP.CodTipo
                Case ArtFornPrezziListino.TipoPrezzoListino.Standard
                    Item.CodTipoPrezzo = DocAcqRighe.TipoPrezzo.Listino
                Case ArtFornPrezziListino.TipoPrezzoListino.SellIn
                    Item.CodTipoPrezzo = DocAcqRighe.TipoPrezzo.SellIn
            End Select

            Item.Costo = tpArtPrezzoListP.Prezzo
            Item.CostoAggVal = tpArtPrezzoListP.CostoAggVal
            Item.CostoAggPerc = tpArtPrezzoListP.CostoAggPerc
            Item.ScontoVal = tpArtPrezzoListP.ScontoVal
            Item.ScontoPerc = tpArtPrezzoListP.ScontoPerc
            Item.CostoNettoSconti = Math.Round(tpArtPrezzoListP.PrezzoNetto + ((tpArtPrezzoListP.PrezzoNetto * PercCorrettiva) / 100), 3)
            Item.Ordinabile = tpArtFornPV.Ordinabile

        End Using

    End Sub

    ''' <summary>
    ''' Picks the cheapest valid supplier article for Item.IDArt and fills the row from it. When
    ''' none is found, the row gets the first supplier in IDFornitori, no supplier code, no price
    ''' type and zero costs, and is marked not orderable.
    ''' </summary>
    Public Sub OrdineMF_AssignRow2Forn(ByRef Item As DocAcqRighe.DocAcqRiga, ByVal IDFornitori() As String, ByVal PercCorrettive() As Decimal, ByVal IDPV As Integer, ByVal IDClusterPrezzi As Integer, ByVal DataInizioValidita As Date)

        'Assegna l'articolo fornitore con il costo di acquisto più basso

        Dim IDArtForn As Long

        IDArtForn = OrdineMF_GetUsefulValidIDArtFornID(IDFornitori, PercCorrettive, Item.IDArt, IDPV, IDClusterPrezzi, DataInizioValidita)

        If IDArtForn.Equals(-1) Then

            ' The first entry of IDFornitori is taken here; an empty array raises
            ' IndexOutOfRangeException.
            Item.IDFornitore = Integer.Parse(IDFornitori(0))
            Item.CodArtForn = String.Empty
            Item.IDDeposito = -1
            Item.PezziCartone = 1
            Item.CodTipoPrezzo = DocAcqRighe.TipoPrezzo.Nessuno
            Item.CostoNettoSconti = 0
            Item.CostoAggVal = 0
            Item.CostoAggPerc = 0
            Item.ScontoVal = 0
            Item.ScontoPerc = String.Empty
            Item.Costo = 0
            Item.Ordinabile = False

        Else

            OrdineMF_AssignRow2Forn(Item,
                                    IDArtForn,
                                    IDFornitori,
                                    PercCorrettive,
                                    IDPV,
                                    IDClusterPrezzi, DataInizioValidita)

        End If

    End Sub

    ''' <summary>
    ''' Runs uspGetArtPrezziListinoOrdineMF for one article, sending the supplier IDs as one
    ''' comma-separated string, and loads the result into a new DataTable.
    ''' </summary>
    Public Function OrdineMF_GetArtValidSalesPriceList(ByVal IDArt As Integer,
                                                       ByVal IDFornitori() As String,
                                                       ByVal IDPV As Integer,
                                                       ByVal IDClusterPrezzi As Integer,
                                                       ByVal Data As Date) As DataTable

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.TPDocumenti, "LogicaGestDoc.OrdineMF_GetArtValidSalesPriceList Inizio", Nothing, Nothing)

        Dim DB As New MSSqlServer
        Dim dt As New DataTable

        Using cn As SqlConnection = (New MSSqlServer).OpenDBConn(Me._DBParams, 400, 120)

            Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspGetArtPrezziListinoOrdineMF", Nothing, Nothing)

            With SPProperty

                .ParametersName = {"@IDart", "@IDFornitori", "@IDPV", "@IDClusterPrezzi", "@Data"}
                .ParametersValue = {IDArt, String.Join(",", IDFornitori), IDPV, IDClusterPrezzi, Data}

            End With

            ' Load reads the whole reader while the connection of the Using block is still open.
            dt.Load(CType(DB.ExecStoredProcedure(SPProperty, cn, MSSqlServer.ReturnValueType.DataReader, 360), SqlDataReader))

        End Using

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.TPDocumenti, "LogicaGestDoc.OrdineMF_GetArtValidSalesPriceList Fine", Nothing, Nothing)

        Return dt

    End Function

    ''' <summary>
    ''' Follows the same pattern for all the articles of one order header, through
    ''' uspGetPrezziListinoOrdineMF.
    ''' </summary>
    Private Function OrdineMF_GetValidSalesPriceList(ByVal IDDocAcqTestata As Long,
                                                       ByVal IDFornitori() As String) As DataTable

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.TPDocumenti, "LogicaGestDoc.OrdineMF_GetValidSalesPriceList Inizio", Nothing, Nothing)

        Dim DB As New MSSqlServer
        Dim dt As New DataTable
        Dim DTReader As SqlDataReader

        Using cn As SqlConnection = (New MSSqlServer).OpenDBConn(Me._DBParams, 400, 120)

            Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspGetPrezziListinoOrdineMF", Nothing, Nothing)

            With SPProperty

                .ParametersName = {"@IDDocAcqTestata", "@IDFornitori"}
                .ParametersValue = {IDDocAcqTestata, String.Join(",", IDFornitori)}

            End With

            DTReader = CType(DB.ExecStoredProcedure(SPProperty, cn, MSSqlServer.ReturnValueType.DataReader, 360), SqlDataReader)

            dt.Load(DTReader)

        End Using

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.TPDocumenti, "LogicaGestDoc.OrdineMF_GetValidSalesPriceList Fine", Nothing, Nothing)

        Return dt

    End Function

    ''' <summary>
    ''' Builds the order data set from three tables: the point of sale's priority suppliers, the
    ''' order's rows and the valid price lists of its articles. Suppliers are joined to rows by
    ''' IDFornitore with constraints, and rows are joined to price lists by IDArt without them.
    ''' </summary>
    Public Function OrdineMF_GetDataSet(ByVal IDPV As Integer, ByVal IDDocAcqTestata As Long) As DataSet

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.TPDocumenti, "LogicaGestDoc.OrdineMF_GetDataSet: Inizio", Nothing, Nothing)

        ' Created here and disposed at the end of this method; if anything throws in between,
        ' Dispose of this class releases it.
        _ArticoliFornitorePrezziListino = New TPAnag.Articoli.ArtFornPrezziListino(_DBParams)

        Dim dsOrdine As New DataSet("OrdineMForn")
        Dim Filter As String
        Dim OrderBy As String
        Dim dtFornitori As DataTable
        Dim dtRigheOrdine As DataTable
        Dim dtListiniArtInOrdine As DataTable
        Dim IDFornitori() As String = {}

        Log.WriteLog(Log.LevelType.Debug,
                     Log.LoggerType.TPDocumenti,
                     "LogicaGestDoc.OrdineMF_GetDataSet: Acquisizione Info Fornitori con Priorità",
                     Nothing,
                     Nothing)

        Using cls As New TPAnag.FornitorePuntiVendita(Me._DBParams)

            ' Suppliers with CodPrioritaForn 0 are left out. Ordering by priority puts the
            ' supplier IDs in IDFornitori in priority order.
            Filter = "IDPV = " & IDPV & " AND CodPrioritaForn <> 0"
            OrderBy = "CodPrioritaForn"

            dtFornitori = cls.ItemList(Nothing, Filter, OrderBy)
            dtFornitori.TableName = "Fornitore_PuntoVendita"

            ' Supplier IDs are collected as text, in the order the list returns them.
            For Each rw As DataRow In dtFornitori.Rows
                ReDim Preserve IDFornitori(IDFornitori.GetUpperBound(0) + 1)
                IDFornitori(IDFornitori.GetUpperBound(0)) = rw("IDFornitore").ToString
            Next

        End Using

        Log.WriteLog(Log.LevelType.Debug,
                     Log.LoggerType.TPDocumenti,
                     "LogicaGestDoc.OrdineMF_GetDataSet: Acquisizione Righe Ordine.",
                     Nothing,
                     Nothing)

        Using cls As New DocAcqRighe(Me._DBParams)

            Filter = "IDDocAcqTestata = " & IDDocAcqTestata
            OrderBy = "NumRiga"

            dtRigheOrdine = cls.ItemList(Nothing, Filter, OrderBy, True)
            dtRigheOrdine.TableName = "DocAcqRighe"

        End Using

        Log.WriteLog(Log.LevelType.Debug,
                     Log.LoggerType.TPDocumenti,
                     "LogicaGestDoc.OrdineMF_GetDataSet: Acquisizione Listini Validi alla Data Ordine.",
                     Nothing,
                     Nothing)

        ' When the point of sale has no priority supplier, IDFornitori is empty and is sent as an empty
        ' string.
        dtListiniArtInOrdine = OrdineMF_GetValidSalesPriceList(IDDocAcqTestata, IDFornitori)
        dtListiniArtInOrdine.TableName = "Fornitore_Articoli_PrezziListino"

        Log.WriteLog(Log.LevelType.Debug,
                     Log.LoggerType.TPDocumenti,
                     "LogicaGestDoc.OrdineMF_GetDataSet: Popolamento dataset e creazione relazioni.",
                     Nothing,
                     Nothing)

        dsOrdine.Tables.Add(dtFornitori)
        dsOrdine.Tables.Add(dtRigheOrdine)
        dsOrdine.Tables.Add(dtListiniArtInOrdine)

        ' This relation also creates constraints. Each IDFornitore must appear only once among the
        ' suppliers, and every non-null IDFornitore on the order rows must be one of them,
        ' otherwise Add raises an exception.
        dsOrdine.Relations.Add("FORNITORI-ORDINIRIGHE",
                               dsOrdine.Tables("Fornitore_PuntoVendita").Columns("IDFornitore"),
                               dsOrdine.Tables("DocAcqRighe").Columns("IDFornitore"))

        ' False skips constraints, so an IDArt may repeat on both sides and a row may have no
        ' price list.
        dsOrdine.Relations.Add("ORDINIRIGHE-PREZZILISTINO",
                               dsOrdine.Tables("DocAcqRighe").Columns("IDArt"),
                               dsOrdine.Tables("Fornitore_Articoli_PrezziListino").Columns("IDArt"),
                               False)

        Log.WriteLog(Log.LevelType.Debug,
                     Log.LoggerType.TPDocumenti,
                     "LogicaGestDoc.OrdineMF_GetDataSet: Fine",
                     Nothing,
                     Nothing)

        _ArticoliFornitorePrezziListino.Dispose()
        _ArticoliFornitorePrezziListino = Nothing

        Return dsOrdine

    End Function

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Set on the first Dispose call, so a second call releases nothing again.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposing flag is not checked; the field is released on the first call either way.
        If Not Me.disposedValue Then
            If _ArticoliFornitorePrezziListino IsNot Nothing Then _ArticoliFornitorePrezziListino.Dispose()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' GC.SuppressFinalize tells the runtime that no finalizer has to run for this object after
        ' an explicit Dispose.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only stores the parameters; no connection is opened until a method needs one.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)

        _DBParams = DBParams

    End Sub

#End Region

#End Region

End Class
