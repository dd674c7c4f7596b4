' Reads and writes header rows of the DocRifatTestata table over one SQL Server connection, which
' the constructor opens and keeps in _DBConn until Dispose. A single row travels as the
' DocRifatTestata structure. SetDefault fills it with sentinel values, GetItem overlays a row of
' the view, and CheckItem tests those sentinels. AddItem, UpdItem and DelItem then send it to
' stored procedures and carry the row timestamp forward between calls. Lists come from ItemList,
' or from GetPageCount and GetPageIDs, which take the same raw Filter text. The FatturaPA methods
' run direct UPDATE statements that move a row's transmission state, notes and identifiers.
Imports System.Data.SqlClient
Imports TPCommonDB
Imports TPCommonDB.MSSqlServer

Public Class DocRifatTestate
    Implements IDisposable

#Region "Const"

    ''' <summary>
    ''' GetItem and ItemList read ViewName, and GetNumeroDocTestata reads TableName. The FatturaPA
    ''' updates, GetPageCount, GetPageIDs and CheckDocRif write the table name literally, so
    ''' renaming this constant does not reach them.
    ''' </summary>
    Public Const TableName As String = "DocRifatTestata"
    Public Const ViewName As String = "viewDocRifatTestata"

    ''' <summary>
    ''' Primary key column. GetPageIDs reads it back by this name, and ItemList passes it to
    ''' GetDataTable.
    ''' </summary>
    Public Const TableField_ID As String = "IDDocRifatTestata"

    Public Const TableField_IDPV = "IDPV"
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_IDClienteFatt As String = "IDClienteFatt"
    Public Const TableField_IDSchemaPagClienteFatt As String = "IDSchemaPagClienteFatt"

    Public Const TableField_FatturaPA_CodStatoTrasm As String = "FatturaPA_CodStatoTrasm"
    Public Const TableField_FatturaPA_NoteTrasm As String = "FatturaPA_NoteTrasm"
    Public Const TableField_FatturaPA_ProgressivoInvio As String = "FatturaPA_ProgressivoInvio"
    Public Const TableField_FatturaPA_ProgressivoPortale As String = "FatturaPA_ProgressivoPortale"
    Public Const TableField_FatturaPA_IdentificativoSDI As String = "FatturaPA_IdentificativoSDI"

    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Numero As String = "Numero"
    Public Const TableField_Suffisso As String = "Suffisso"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_SubTotCostoAggVal As String = "SubTotCostoAggVal"
    Public Const TableField_SubTotCostoAggPerc As String = "SubTotCostoAggPerc"
    Public Const TableField_SubTotScontoVal As String = "SubTotScontoVal"
    Public Const TableField_SubTotScontoPerc As String = "SubTotScontoPerc"
    Public Const TableField_ValCostiScontiSubTot As String = "ValCostiScontiSubTot"
    Public Const TableField_SpeseTrasportoVal As String = "SpeseTrasportoVal"
    Public Const TableField_SpeseTrasportoPerc As String = "SpeseTrasportoPerc"
    Public Const TableField_SpeseTrasportoIVA As String = "SpeseTrasportoIVA"
    Public Const TableField_SpeseTrasportoCodIVA As String = "SpeseTrasportoCodIVA"
    Public Const TableField_Imponibile As String = "Imponibile"
    Public Const TableField_Imposta As String = "Imposta"
    Public Const TableField_FLIsDocRif As String = "FLIsDocRif"
    Public Const TableField_Nota As String = "Nota"

    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    'Fields from viewDocRifatTestata
    Public Const TableField_Totale = "Totale"

    ''' <summary>
    ''' These columns are read only through ViewName queries. GetPageCount and GetPageIDs query the
    ''' table, so a Filter or Sort used there cannot rely on them.
    ''' </summary>
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_CodFornitore As String = "CodFornitore"
    Public Const TableField_DescrFornitore As String = "DescrFornitore"
    Public Const TableField_ClienteFattRagioneSociale As String = "ClienteFattRagioneSociale"
    Public Const TableField_ClienteFattPartitaIVA As String = "ClienteFattPartitaIVA"
    Public Const TableField_ClienteFattCodiceFiscale As String = "ClienteFattCodiceFiscale"

    Public Const TableField_Cliente_FatturaPA_CodTipo As String = "Cliente_FatturaPA_CodTipo"

    Public Const TableField_CodPagato As String = "CodPagato"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_DescrStato As String = "DescrStato"
    ''' <summary>
    ''' Holds document IDs separated by "|". GetItem splits it into DocRifatTestata.IDsDocRif.
    ''' </summary>
    Public Const TableField_IDsDocRif As String = "IDsDocRif"
    Public Const TableField_FatturaPA_DescrStatoTrasm As String = "FatturaPA_DescrStatoTrasm"

    ''' <summary>
    ''' Captions for list headers. vbCrLf breaks a header over two lines, e.g. "Codice" above "Punto
    ''' Vendita".
    ''' </summary>
    Public Const CaptionField_DescrTipo = "Tipo"
    Public Const CaptionField_CodPV As String = "Codice" & vbCrLf & "Punto Vendita"
    Public Const CaptionField_DescrPV As String = "Descrizione" & vbCrLf & "Punto Vendita"
    Public Const CaptionField_CodFornitore As String = "Codice" & vbCrLf & "Fornitore"
    Public Const CaptionField_DescrFornitore As String = "Descrizione" & vbCrLf & "Fornitore"
    Public Const CaptionField_ClienteFattRagioneSociale As String = "Cliente" & vbCrLf & "Ragione Sociale"
    Public Const CaptionField_ClienteFattPartitaIVA As String = "Cliente" & vbCrLf & "Partita I.V.A."
    Public Const CaptionField_ClienteFattCodiceFiscale As String = "Cliente" & vbCrLf & "Codice Fiscale"

    Public Const CaptionField_Numero As String = "Numero"
    Public Const CaptionField_Suffisso As String = "Suffisso"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_DescrStato As String = "Stato"
    Public Const CaptionField_Imponibile As String = "Imponibile"
    Public Const CaptionField_Imposta As String = "Imposta"
    Public Const CaptionField_Totale As String = "Totale"
    Public Const CaptionField_Nota As String = "Nota"
    Public Const CaptionField_CodPagato As String = "Pagato"

#End Region

#Region "FatturaPA"

    ''' <summary>
    ''' Records a transmission attempt. It writes the state as its integer code and the given
    ''' ProgressivoInvio, and clears FatturaPA_NoteTrasm. ProgressivoPortale and IdentificativoSDI
    ''' keep their values.
    ''' </summary>
    Public Sub FatturaPA_SetInfoTrasmissione(ByVal IDDocRifatTestata As Long,
                                           ByVal CodStatoTrasm As DocVendTestate.FatturaPA_StatoTrasm,
                                           ByVal ProgressivoInvio As String)

        ' A Nothing ProgressivoInvio is written as an empty string. Single quotes are doubled so
        ' the value stays inside its SQL literal, e.g. ab'c becomes ab''c.
        Dim SQL As String = String.Format("UPDATE DocRifatTestata SET FatturaPA_CodStatoTrasm = {1}, FatturaPA_ProgressivoInvio = '{2}', FatturaPA_NoteTrasm = '' WHERE IDDocRifatTestata = {0}",
                                          IDDocRifatTestata,
                                          CodStatoTrasm.ToString("D"),
                                          If(ProgressivoInvio, String.Empty).Replace("'", "''"))
        Dim DBM As New MSSqlServer
        ' Every method builds its own MSSqlServer but runs on the shared _DBConn, so the instance
        ' must not have been disposed.
        DBM.ExecuteNonQuery(SQL, _DBConn, 30)

    End Sub

    ''' <summary>
    ''' Puts a row back to DaTrasmettere and blanks the notes, both progressive values and
    ''' IdentificativoSDI, so nothing from an earlier transmission remains on the row.
    ''' </summary>
    Public Sub FatturaPA_ImpostaDaTrasmettere(ByVal IDDocRifatTestata As Long)

        ' {0} takes the row ID and {1} the numeric state code; the next statement fills both.
        Dim SQL As String = "UPDATE DocRifatTestata SET FatturaPA_CodStatoTrasm = {1}, FatturaPA_NoteTrasm = '', FatturaPA_ProgressivoInvio = '', FatturaPA_ProgressivoPortale = '', FatturaPA_IdentificativoSDI = '' WHERE IDDocRifatTestata = {0}"
        SQL = String.Format(SQL,
                                          IDDocRifatTestata,
                                          DocVendTestate.FatturaPA_StatoTrasm.DaTrasmettere.ToString("D"))
        Dim DBM As New MSSqlServer
        DBM.ExecuteNonQuery(SQL, _DBConn, 30)

    End Sub

    ''' <summary>
    ''' Sets the state to Errore and stores the validation message in the notes. The progressive
    ''' values and IdentificativoSDI are left as they were.
    ''' </summary>
    Public Sub FatturaPA_SetErroreValidazione(ByVal IDDocRifatTestata As Long,
                                           ByVal DescrErrore As String)

        ' A Nothing or empty message is replaced by fixed text, so a row put in this state always
        ' carries a note.
        If String.IsNullOrEmpty(DescrErrore) Then DescrErrore = "Errore Validazione File XML"

        Dim SQL As String = String.Format("UPDATE DocRifatTestata SET FatturaPA_CodStatoTrasm = {1}, FatturaPA_NoteTrasm = '{2}' WHERE IDDocRifatTestata = {0}",
                                          IDDocRifatTestata,
                                          DocVendTestate.FatturaPA_StatoTrasm.Errore.ToString("D"),
                                          DescrErrore.Replace("'", "''"))
        Dim DBM As New MSSqlServer
        DBM.ExecuteNonQuery(SQL, _DBConn, 30)

    End Sub

    ''' <summary>
    ''' Writes only ProgressivoPortale. State and notes stay unchanged, so this can be called
    ''' whatever the row's current transmission state is.
    ''' </summary>
    Public Sub FatturaPA_SetInfoPortale(ByVal IDDocRifatTestata As Long,
                                         ByVal ProgressivoPortale As String)

        Dim SQL As String = String.Format("UPDATE DocRifatTestata SET FatturaPA_ProgressivoPortale = '{1}' WHERE IDDocRifatTestata = {0}",
                                          IDDocRifatTestata,
                                          If(ProgressivoPortale, String.Empty).Replace("'", "''"))
        Dim DBM As New MSSqlServer
        DBM.ExecuteNonQuery(SQL, _DBConn, 30)

    End Sub

    ''' <summary>
    ''' FatturaPA_SetErroreSDI, FatturaPA_SetWarningSDI and FatturaPA_SetTrasmOK run the same UPDATE
    ''' and differ only in the state code written. Each overwrites IdentificativoSDI and the notes,
    ''' writing Nothing arguments as empty strings.
    ''' </summary>
    Public Sub FatturaPA_SetErroreSDI(ByVal IDDocRifatTestata As Long,
                                     ByVal IdentificativoSDI As String,
                                     ByVal NoteTrasm As String)

        Dim DBM As New MSSqlServer
        Dim SQL As String = String.Format("UPDATE DocRifatTestata SET FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3} WHERE IDDocRifatTestata = {0}",
                                          IDDocRifatTestata,
                                          If(IdentificativoSDI, String.Empty).Replace("'", "''"),
                                          If(NoteTrasm, String.Empty).Replace("'", "''"),
                                          DocVendTestate.FatturaPA_StatoTrasm.Errore.ToString("D"))
        DBM.ExecuteNonQuery(SQL, _DBConn, 30)

    End Sub

    ''' <summary>
    ''' Same statement as FatturaPA_SetErroreSDI, but the state written is Warning.
    ''' </summary>
    Public Sub FatturaPA_SetWarningSDI(ByVal IDDocRifatTestata As Long,
                                     ByVal IdentificativoSDI As String,
                                     ByVal NoteTrasm As String)

        Dim DBM As New MSSqlServer
        Dim SQL As String = String.Format("UPDATE DocRifatTestata SET FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3} WHERE IDDocRifatTestata = {0}",
                                          IDDocRifatTestata,
                                          If(IdentificativoSDI, String.Empty).Replace("'", "''"),
                                          If(NoteTrasm, String.Empty).Replace("'", "''"),
                                          DocVendTestate.FatturaPA_StatoTrasm.Warning.ToString("D"))
        DBM.ExecuteNonQuery(SQL, _DBConn, 30)

    End Sub

    ''' <summary>
    ''' Same statement again, with the state OK; the notes passed are stored even on success.
    ''' </summary>
    Public Sub FatturaPA_SetTrasmOK(ByVal IDDocRifatTestata As Long,
                                     ByVal IdentificativoSDI As String,
                                     ByVal NoteTrasm As String)

        Dim SQL As String = String.Format("UPDATE DocRifatTestata SET FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3} WHERE IDDocRifatTestata = {0}",
                                          IDDocRifatTestata,
                                          If(IdentificativoSDI, String.Empty).Replace("'", "''"),
                                          If(NoteTrasm, String.Empty).Replace("'", "''"),
                                          DocVendTestate.FatturaPA_StatoTrasm.OK.ToString("D"))
        Dim DBM As New MSSqlServer
        DBM.ExecuteNonQuery(SQL, _DBConn, 30)

    End Sub


#End Region

#Region "Interface"

    ''' <summary>
    ''' Counts the table rows that match Filter, which is raw SQL appended after WHERE, and turns
    ''' the count into a number of pages of MaxPageRows rows. The last page is rounded up.
    ''' </summary>
    Public Function GetPageCount(ByVal MaxPageRows As Integer,
                                 Optional ByVal Filter As String = Nothing) As Integer

        Dim SQL As String = "SELECT COUNT(*) FROM DocRifatTestata"
        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
        ' The full statement, including the caller's Filter, is written to the file log.
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.None, TPCommon.Log.LoggerType.File, "DocRifatTestata.GetPageCount: '" & SQL & "'")

        ' No matching rows gives 0 pages, and the division below is skipped.
        GetPageCount = 0
        Dim RecordCount As Integer = CInt(New MSSqlServer().ExecuteScalar(SQL, _DBConn))
        If RecordCount > 0 Then
            ' With 25 rows and MaxPageRows 10, integer division gives 2 and the remainder 5 adds
            ' one more page, so the result is 3. With exactly 20 rows the result stays at 2.
            GetPageCount = (RecordCount \ MaxPageRows)
            If (RecordCount Mod MaxPageRows) <> 0 Then GetPageCount += 1
        End If

    End Function

    ''' <summary>
    ''' Returns, as strings, the IDs on page PageNumber (counting from 1). Rows are numbered with
    ''' ROW_NUMBER in a CTE, and only the wanted range is selected.
    ''' </summary>
    Public Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer,
                                 Optional ByVal Filter As String = Nothing,
                                 Optional ByVal Sort As String = Nothing) As String()

        ' Starts as a zero-length array, so a page past the end returns an empty array rather than
        ' Nothing.
        Dim IDs(-1) As String

        'Imposta il Sort di default
        If String.IsNullOrEmpty(Sort) Then Sort = "Data DESC"

        ' Sort is placed inside OVER (ORDER BY ...), so it must be valid ordering text for table
        ' columns. WHERE is applied before numbering, so RowNum counts only filtered rows; that
        ' matches GetPageCount when both get the same Filter.
        Dim SQL As String = String.Format("SELECT IDDocRifatTestata, ROW_NUMBER() OVER (ORDER BY {0}) AS RowNum FROM DocRifatTestata", Sort)
        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter

        ' For PageNumber 3 and MaxPageRows 10, MinLimit is 21 and MaxLimit 30. PageNumber 1 gives
        ' 1 to 10.
        Dim MinLimit As Integer = (MaxPageRows * (PageNumber - 1)) + 1
        Dim MaxLimit As Integer = MinLimit + MaxPageRows - 1

        ' The outer ORDER BY RowNum is what returns the IDs in Sort order, because the CTE itself
        ' does not fix an output order.
        SQL = String.Format("WITH tmp AS ({0}) SELECT IDDocRifatTestata FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum",
                                        SQL, MinLimit, MaxLimit)

        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.None, TPCommon.Log.LoggerType.File, "DocRifatTestata.GetPageIDs: '" & SQL & "'")

        Dim DBM As New MSSqlServer
        Using sdr As SqlDataReader = DBM.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult)
            Do While sdr.Read
                ' The array grows by one slot for each row read, and ReDim Preserve keeps the
                ' earlier entries.
                ReDim Preserve IDs(IDs.GetUpperBound(0) + 1)
                IDs(IDs.GetUpperBound(0)) = sdr(TableField_ID).ToString
            Loop
        End Using

        Return IDs

    End Function

    ''' <summary>
    ''' Returns the stored Numero as a Long, so the column must hold digits for the conversion to
    ''' succeed. AddItem calls it to pick up the number of a FatturaDiff document.
    ''' </summary>
    Public Function GetNumeroDocTestata(ByVal IDDocRifatTestata As Long) As Long

        Dim SQL As String = String.Format("SELECT Numero FROM {0} WHERE IDDocRifatTestata = {1}",
                                          TableName,
                                          IDDocRifatTestata)

        Return CLng(New MSSqlServer().ExecuteScalar(SQL, _DBConn))

    End Function

    ''' <summary>
    ''' Values are sent to the stored procedures as digits through ToString("D"), e.g. FatturaDiff
    ''' is sent as "2". CheckItem rejects Nessuno.
    ''' </summary>
    Public Enum Tipo As Short
        Nessuno = 0
        DDT = 1
        FatturaDiff = 2
    End Enum

    ''' <summary>
    ''' One header row, including columns that only the view supplies. IsDocRif, Pagato, the
    ''' FatturaPA members and IDDocRifatTestataImport are filled by GetItem but are not passed by
    ''' AddItem or UpdItem, so saving an Item leaves those columns to their own methods or to the
    ''' database.
    ''' </summary>
    Public Structure DocRifatTestata

        Public ID As Long
        Public IDPV As Integer
        Public IDFornitore As Integer
        Public IDClienteFatt As Integer
        Public IDSchemaPagClienteFatt As Integer
        Public FatturaPA_CodStatoTrasm As DocVendTestate.FatturaPA_StatoTrasm
        Public FatturaPA_NoteTrasm As String
        Public FatturaPA_ProgressivoInvio As String
        Public FatturaPA_ProgressivoPortale As String
        Public FatturaPA_IdentificativoSDI As String
        Public CodTipo As DocRifatTestate.Tipo
        Public Numero As String
        Public Suffisso As String
        Public Data As Date
        Public SubTotCostoAggVal As Decimal
        Public SubTotCostoAggPerc As Decimal
        Public SubTotScontoVal As Decimal
        Public SubTotScontoPerc As Decimal
        Public ValCostiScontiSubTot As Decimal
        Public SpeseTrasportoVal As Decimal
        Public SpeseTrasportoPerc As Decimal
        Public SpeseTrasportoIVA As Decimal
        Public SpeseTrasportoCodIVA As String
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public IsDocRif As Boolean
        Public Nota As String
        ''' <summary>
        ''' Raw value of TimeStampCol. UpdItem and DelItem send it back, and AddItem and UpdItem
        ''' replace it with the value the procedure returns.
        ''' </summary>
        Public TimeStamp As Object
        Public Pagato As Short
        Public DescrTipo As String
        Public IDDocRifatTestataImport As Long

        ''' <summary>
        ''' IDs of associated documents. It is a zero-length array when the view column is empty.
        ''' </summary>
        Public IDsDocRif() As String
        Public FatturaPA_DescrStatoTrasm As String

        ''' <summary>
        ''' Must run before the structure is used, because a new structure leaves its strings and
        ''' the array as Nothing. The -1 IDs and the 1/1/1900 date are the values CheckItem treats
        ''' as missing. CodTipo starts as DDT, so TipoObbligatorio appears only if a caller sets
        ''' Nessuno.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            IDFornitore = -1
            IDClienteFatt = -1
            IDSchemaPagClienteFatt = -1
            FatturaPA_CodStatoTrasm = DocVendTestate.FatturaPA_StatoTrasm.NonTrasmessa
            FatturaPA_NoteTrasm = String.Empty
            FatturaPA_ProgressivoInvio = String.Empty
            FatturaPA_ProgressivoPortale = String.Empty
            FatturaPA_IdentificativoSDI = String.Empty
            CodTipo = DocRifatTestate.Tipo.DDT
            Numero = String.Empty
            Suffisso = String.Empty
            Data = #1/1/1900#
            SubTotCostoAggVal = 0
            SubTotCostoAggPerc = 0
            SubTotScontoVal = 0
            SubTotScontoPerc = 0
            ValCostiScontiSubTot = 0
            SpeseTrasportoVal = 0
            SpeseTrasportoPerc = 0
            SpeseTrasportoIVA = 0
            SpeseTrasportoCodIVA = String.Empty
            Imponibile = 0
            Imposta = 0
            IsDocRif = False
            Nota = String.Empty
            TimeStamp = Nothing
            Pagato = 0
            DescrTipo = String.Empty
            IDDocRifatTestataImport = -1
            ' Zero-length rather than Nothing, so callers can read Length without a null check.
            ReDim IDsDocRif(-1)
            FatturaPA_DescrStatoTrasm = String.Empty
        End Sub

    End Structure

    ''' <summary>
    ''' Reads the row from the view. When no row matches, the defaulted structure is returned with
    ''' ID -1, which is how a caller can tell nothing was found.
    ''' </summary>
    Public Function GetItem(ByVal IDDocRifatTestata As Long) As DocRifatTestate.DocRifatTestata

        Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDDocRifatTestata = {1}",
                                          ViewName,
                                          IDDocRifatTestata)

        Dim DBM As New MSSqlServer
        ' The reader is not in a Using block; the Finally below closes it even when a conversion
        ' throws.
        Dim sdr As SqlDataReader = DBM.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow)

        Dim Item As DocRifatTestate.DocRifatTestata
        ' Defaults are set before reading, so a missing row still returns a fully initialised
        ' structure.
        Item.SetDefault()

        Try
            If sdr.Read Then
                Item.ID = CLng(sdr(TableField_ID))
                Item.IDPV = CInt(sdr(TableField_IDPV))
                Item.IDFornitore = CInt(sdr(TableField_IDFornitore))
                Item.IDClienteFatt = CInt(sdr(TableField_IDClienteFatt))
                Item.IDSchemaPagClienteFatt = CInt(sdr(TableField_IDSchemaPagClienteFatt))
                Item.FatturaPA_CodStatoTrasm = CType(sdr(TableField_FatturaPA_CodStatoTrasm), DocVendTestate.FatturaPA_StatoTrasm)
                Item.FatturaPA_NoteTrasm = sdr(TableField_FatturaPA_NoteTrasm).ToString.Trim
                Item.FatturaPA_ProgressivoInvio = sdr(TableField_FatturaPA_ProgressivoInvio).ToString.Trim
                Item.FatturaPA_ProgressivoPortale = sdr(TableField_FatturaPA_ProgressivoPortale).ToString.Trim
                Item.FatturaPA_IdentificativoSDI = sdr(TableField_FatturaPA_IdentificativoSDI).ToString.Trim
                Item.CodTipo = CType(sdr(TableField_CodTipo), DocRifatTestate.Tipo)
                Item.Numero = sdr("Numero").ToString
                Item.Suffisso = sdr("Suffisso").ToString.Trim
                Item.Data = CDate(sdr("Data"))
                Item.SubTotCostoAggVal = CDec(sdr(TableField_SubTotCostoAggVal))
                Item.SubTotCostoAggPerc = CDec(sdr(TableField_SubTotCostoAggPerc))
                Item.SubTotScontoVal = CDec(sdr(TableField_SubTotScontoVal))
                Item.SubTotScontoPerc = CDec(sdr(TableField_SubTotScontoPerc))
                Item.ValCostiScontiSubTot = CDec(sdr(TableField_ValCostiScontiSubTot))
                Item.SpeseTrasportoVal = CDec(sdr(TableField_SpeseTrasportoVal))
                Item.SpeseTrasportoPerc = CDec(sdr(TableField_SpeseTrasportoPerc))
                Item.SpeseTrasportoIVA = CDec(sdr(TableField_SpeseTrasportoIVA))
                Item.SpeseTrasportoCodIVA = sdr(TableField_SpeseTrasportoCodIVA).ToString.Trim
                Item.Imponibile = CDec(sdr("Imponibile"))
                Item.Imposta = CDec(sdr("Imposta"))
                Item.IsDocRif = CBool(sdr(TableField_FLIsDocRif))
                Item.Nota = sdr("Nota").ToString
                ' Kept as the raw column value, so it can be passed back unchanged to the update
                ' and delete procedures.
                Item.TimeStamp = sdr(TableField_TimeStampCol)
                Item.Pagato = CShort(sdr(TableField_CodPagato))
                Item.DescrTipo = sdr(TableField_DescrTipo).ToString.Trim
                Item.IDDocRifatTestataImport = CLng(sdr("IDDocRifatTestataImport"))

                Item.FatturaPA_DescrStatoTrasm = sdr(TableField_FatturaPA_DescrStatoTrasm).ToString.Trim

                'Decodifica gli IDs dei documenti rif. associati
                Dim sRifDocs As String = sdr(TableField_IDsDocRif).ToString.Trim
                ' "15|999000000000000042" becomes {"15", "999000000000000042"}. An empty column
                ' keeps the zero-length array from SetDefault.
                If Not String.IsNullOrEmpty(sRifDocs) Then Item.IDsDocRif = sRifDocs.Split("|"c)

            End If
        Finally
            sdr.Close()
        End Try

        Return Item

    End Function

    ''' <summary>
    ''' Inserts the row through uspInsDocRifatTestata. It then writes the new ID, the timestamp and,
    ''' for FatturaDiff, the stored Numero back into the ByRef Item.
    ''' </summary>
    Public Sub AddItem(ByRef Item As DocRifatTestate.DocRifatTestata)

        ' The second and third arguments name the parameters whose values are read back afterwards
        ' as TimeStampFieldValue and IDFieldValue.
        Dim SPP As New StoredProcedureProperty("uspInsDocRifatTestata", "@TimeStampCol", "@IDDocRifatTestata")
        ' Names and values pair up by index, so a new column has to be added to both arrays at the
        ' same position.
        SPP.ParametersName = {
                              "@IDPV",
                              "@IDFornitore",
                              "@IDClienteFatt",
                              "@IDSchemaPagClienteFatt",
                              "@CodTipo",
                              "@Numero",
                              "@Suffisso",
                              "@Data",
                              "@SubTotCostoAggVal",
                              "@SubTotCostoAggPerc",
                              "@SubTotScontoVal",
                              "@SubTotScontoPerc",
                              "@ValCostiScontiSubTot",
                              "@SpeseTrasportoVal",
                              "@SpeseTrasportoPerc",
                              "@SpeseTrasportoIVA",
                              "@SpeseTrasportoCodIVA",
                              "@Imponibile",
                              "@Imposta",
                              "@Nota",
                              "@TimeStampCol",
                              "@IDDocRifatTestata"}
        ' CodTipo is sent as its digit string. The last two entries pair with @TimeStampCol and
        ' @IDDocRifatTestata.
        SPP.ParametersValue = {
                               Item.IDPV,
                               Item.IDFornitore,
                               Item.IDClienteFatt,
                               Item.IDSchemaPagClienteFatt,
                               Item.CodTipo.ToString("D"),
                               Item.Numero,
                               Item.Suffisso,
                               Item.Data,
                               Item.SubTotCostoAggVal,
                               Item.SubTotCostoAggPerc,
                               Item.SubTotScontoVal,
                               Item.SubTotScontoPerc,
                               Item.ValCostiScontiSubTot,
                               Item.SpeseTrasportoVal,
                               Item.SpeseTrasportoPerc,
                               Item.SpeseTrasportoIVA,
                               Item.SpeseTrasportoCodIVA,
                               Item.Imponibile,
                               Item.Imposta,
                               Item.Nota,
                               Nothing,
                               -1}

        Dim DBM As New MSSqlServer
        DBM.ExecStoredProcedure(SPP, _DBConn)
        ' Read only after ExecStoredProcedure; Item is ByRef so the caller sees the new ID and
        ' timestamp.
        Item.ID = CInt(SPP.IDFieldValue)
        Item.TimeStamp = SPP.TimeStampFieldValue

        'Log
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.File, String.Format("Insert testata DocRifat ID:{0} IDFornitore:{1} IDCliente:{2} IDPV:{3} Numero:{4} Data:{5:dd/MM/yyyy} CodTipo:{6}",
                    Item.ID,
                    Item.IDFornitore,
                    Item.IDClienteFatt,
                    Item.IDPV,
                    Item.Numero,
                    Item.Data,
                    Item.CodTipo.ToString("D")))

        'Nel caso la numerazione sia di tipo automatico viene restituita dalla uspInsDocRifatTestata
        'Va sovrascritto il valore passato in fase di inserimento inserito dall'utente
        If Item.CodTipo = DocRifatTestate.Tipo.FatturaDiff Then
            ' Must come after the insert, because it needs Item.ID. If the caller passed Numero
            ' "7" and the row holds 120, Item.Numero ends up as "120".
            Item.Numero = GetNumeroDocTestata(Item.ID).ToString
        End If

    End Sub

    Public Sub UpdItem(ByRef Item As DocRifatTestate.DocRifatTestata)

        ' No ID parameter is named for reading back, so Item.ID is left as it is.
        Dim SPP As New StoredProcedureProperty("uspUpdDocRifatTestata", "@TimeStampCol", Nothing)
        SPP.ParametersName = {
                              "@IDDocRifatTestata",
                              "@IDPV",
                              "@IDFornitore",
                              "@IDClienteFatt",
                              "@IDSchemaPagClienteFatt",
                              "@CodTipo",
                              "@Numero",
                              "@Suffisso",
                              "@Data",
                              "@SubTotCostoAggVal",
                              "@SubTotCostoAggPerc",
                              "@SubTotScontoVal",
                              "@SubTotScontoPerc",
                              "@ValCostiScontiSubTot",
                              "@SpeseTrasportoVal",
                              "@SpeseTrasportoPerc",
                              "@SpeseTrasportoIVA",
                              "@SpeseTrasportoCodIVA",
                              "@Imponibile",
                              "@Imposta",
                              "@Nota",
                              "@OriginalTimeStampCol",
                              "@TimeStampCol"}
        SPP.ParametersValue = {
                               Item.ID,
                               Item.IDPV,
                               Item.IDFornitore,
                               Item.IDClienteFatt,
                               Item.IDSchemaPagClienteFatt,
                               Item.CodTipo.ToString("D"),
                               Item.Numero,
                               Item.Suffisso,
                               Item.Data,
                               Item.SubTotCostoAggVal,
                               Item.SubTotCostoAggPerc,
                               Item.SubTotScontoVal,
                               Item.SubTotScontoPerc,
                               Item.ValCostiScontiSubTot,
                               Item.SpeseTrasportoVal,
                               Item.SpeseTrasportoPerc,
                               Item.SpeseTrasportoIVA,
                               Item.SpeseTrasportoCodIVA,
                               Item.Imponibile,
                               Item.Imposta,
                               Item.Nota,
                               Item.TimeStamp,
                               Nothing}

        Dim DBM As New MSSqlServer
        DBM.ExecStoredProcedure(SPP, _DBConn)

        'Log
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.File, String.Format("Update testata DocRifat ID:{0} IDFornitore:{1} IDCliente:{2} IDPV:{3} Numero:{4} Data:{5:dd/MM/yyyy} CodTipo:{6}",
                                                Item.ID,
                                                Item.IDFornitore,
                                                Item.IDClienteFatt,
                                                Item.IDPV,
                                                Item.Numero,
                                                Item.Data,
                                                Item.CodTipo.ToString("D")))

        ' Replaces the timestamp after the call, so a later UpdItem or DelItem on this same Item
        ' sends the current value.
        Item.TimeStamp = SPP.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Sends only the ID and the last known timestamp. Item is ByVal, so the caller's copy is
    ''' unchanged afterwards.
    ''' </summary>
    Public Sub DelItem(ByVal Item As DocRifatTestate.DocRifatTestata)

        Dim SPP As New StoredProcedureProperty("uspDelDocRifatTestata", Nothing, Nothing)
        SPP.ParametersName = {"@IDDocRifatTestata", "@TimeStampCol"}
        SPP.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim DBM As New MSSqlServer
        DBM.ExecStoredProcedure(SPP, _DBConn)

        'Log
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.File, String.Format("Delete testata DocRifat ID:{0}",
                                                Item.ID))

    End Sub

    ''' <summary>
    ''' Builds a SELECT on the view. Fields is joined with commas, and Nothing or an empty array
    ''' selects *. Filter and Sort are raw SQL appended after WHERE and ORDER BY, and blank or
    ''' whitespace values are ignored.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                             Optional ByVal Filter As String = Nothing,
                             Optional ByVal Sort As String = Nothing) As DataTable

        Dim SQL As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQL = String.Format(SQL, "*", ViewName)
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
        End If
        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then SQL &= " WHERE " & Filter
        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then SQL &= " ORDER BY " & Sort

        Dim DT As DataTable = New MSSqlServer().GetDataTable(SQL, _DBConn, TableField_ID)

        ' Totale is added only when both source columns are present. Fields
        ' {"Numero","Imponibile"} gives no Totale. For a row with Imponibile 100 and Imposta 22,
        ' the DataTable computes 122.
        If DT.Columns.Contains(TableField_Imponibile) AndAlso DT.Columns.Contains(TableField_Imposta) Then
            DT.Columns.Add(New DataColumn(TableField_Totale, GetType(Decimal), TableField_Imponibile & " + " & TableField_Imposta))
        End If
        Return DT

    End Function

    ''' <summary>
    ''' Each value names the first rule that failed in CheckItem.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        TipoObbligatorio
        NumeroDocumentoObbligatorio
        DataObbligatoria
        ClienteFattObbligatorio
        PuntoVenditaObbligatorio
        FornitoreObbligatorio
        ModalitaPagamentoObbligatoria
        ImponibileOltreLimite
        ImpostaOltreLimite
    End Enum

    ''' <summary>
    ''' Checks run in a fixed order and the first failure is returned. An item with Numero set, Data
    ''' at 1/1/1900 and IDPV -1 returns DataObbligatoria. NumDocRequired only decides whether an
    ''' empty Numero counts as a failure.
    ''' </summary>
    Public Function CheckItem(ByRef Item As DocRifatTestate.DocRifatTestata,
                              ByVal NumDocRequired As Boolean,
                              Optional ByVal IDClienteFattGenerico As Integer = -1,
                              Optional ByVal IDClienteFattEComm As Integer = -1) As CheckItemResult

        If NumDocRequired AndAlso String.IsNullOrEmpty(Item.Numero) Then
            Return CheckItemResult.NumeroDocumentoObbligatorio
        ElseIf Item.CodTipo = DocRifatTestate.Tipo.Nessuno Then
            Return CheckItemResult.TipoObbligatorio
        ElseIf Item.Data = #1/1/1900# Then
            Return CheckItemResult.DataObbligatoria
        ElseIf Item.IDPV = -1 Then
            Return CheckItemResult.PuntoVenditaObbligatorio
        ElseIf Item.IDClienteFatt = -1 Then
            Return CheckItemResult.ClienteFattObbligatorio
        ElseIf Item.IDFornitore = -1 Then
            Return CheckItemResult.FornitoreObbligatorio
        ElseIf (Item.CodTipo = DocRifatTestate.Tipo.FatturaDiff AndAlso Item.IDSchemaPagClienteFatt = -1) Then
            Return CheckItemResult.ModalitaPagamentoObbligatoria
        ElseIf Item.Imponibile > 9999999999999.99 Then
            Return CheckItemResult.ImponibileOltreLimite
        ElseIf Item.Imposta > 9999999.99 Then
            Return CheckItemResult.ImpostaOltreLimite
        End If

        Return CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Splits the IDs into two lists at a fixed threshold and passes both to
    ''' uspCheckDocRifatRifConsistence as comma-joined strings. Nothing is read back from the call.
    ''' </summary>
    Public Sub CheckDocRifConsistence(ByVal IDsDocRif() As String)

        ' Nothing or an empty array returns without touching the database.
        If IDsDocRif Is Nothing Then Exit Sub
        Dim Cnt As Integer = IDsDocRif.Length
        If Cnt.Equals(0) Then Exit Sub

        Dim IDsDocRifatTestate(-1) As String
        Dim IDsDocAcqTestata(-1) As String

        Dim ID As Long
        Dim sID As String
        For Each sID In IDsDocRif
            ' Long.Parse throws FormatException on a non-numeric string and OverflowException on a
            ' value outside the Long range.
            ID = Long.Parse(sID)
            ' "15" goes to the first list unchanged. "999000000000000042" goes to the second list
            ' as "42", after the threshold is subtracted.
            If ID < 999000000000000000 Then
                ReDim Preserve IDsDocRifatTestate(IDsDocRifatTestate.GetUpperBound(0) + 1)
                IDsDocRifatTestate(IDsDocRifatTestate.GetUpperBound(0)) = sID
            Else
                ReDim Preserve IDsDocAcqTestata(IDsDocAcqTestata.GetUpperBound(0) + 1)
                IDsDocAcqTestata(IDsDocAcqTestata.GetUpperBound(0)) = (ID - 999000000000000000).ToString
            End If
        Next

        Dim SPP = New StoredProcedureProperty("uspCheckDocRifatRifConsistence", Nothing, Nothing)
        SPP.ParametersName = {"@IDsDocRifatTestate", "@IDsDocAcqTestata"}
        ' {"15","16"} becomes "15,16". A list with no entries joins to an empty string.
        SPP.ParametersValue = {String.Join(",", IDsDocRifatTestate), String.Join(",", IDsDocAcqTestata)}

        Dim DBM As New MSSqlServer
        DBM.ExecStoredProcedure(SPP, _DBConn)

    End Sub

    ''' <summary>
    ''' Sets FLIsDocRif only while it is still 0. The result is True when the update reports changed
    ''' rows, and False when the row is already flagged or the ID does not exist.
    ''' </summary>
    Public Function CheckDocRif(ByVal IDDocRifatTestata As Long) As Boolean

        Dim SQL As String = String.Format("UPDATE DocRifatTestata SET FLIsDocRif = 1 WHERE IDDocRifatTestata = {0} AND FLIsDocRif = 0",
                                          IDDocRifatTestata)

        Dim DBM As New MSSqlServer
        Return DBM.ExecuteNonQuery(SQL, _DBConn, 30) > 0

    End Function


#End Region

#Region "Dispose"

    ''' <summary>
    ''' The one connection every method uses. New opens it and Dispose closes it.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)

        Dim DBM As New MSSqlServer
        ' The connection is opened here, so it is open from construction, before any data method
        ' is called.
        _DBConn = DBM.OpenDBConn(DBParams, 400, 120)

    End Sub

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' The disposing False path does nothing. disposedValue makes calls after the first do no work.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The connection is closed, disposed and cleared only while its State is Open;
                ' otherwise _DBConn is left as it is.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' The finalizer is suppressed because the connection has already been released on this
        ' path.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
