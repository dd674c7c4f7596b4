Imports TPCommonDB
Imports TPCommonDB.MSSqlServer
Imports TPCommon
Imports System.Data.SqlClient

''' <summary>
''' Data-access class for sales document headers. Each instance opens one SQL Server connection in
''' its constructor, and every query and stored-procedure call below runs on that connection, so the
''' instance must be disposed to release it. Full reads, lists, counts and paging go through the
''' view, which adds joined codes and descriptions. Inserts, updates and flag changes target the
''' table. Records travel as the nested DocVendTestata structure, passed ByRef wherever the database
''' writes back ID, TimeStamp or Numero.
''' </summary>
Public Class DocVendTestate
	Implements IDisposable


	''' <summary>
	''' Shared by every method of the instance. It is set once by the constructor, and Dispose
	''' clears it only when the connection is open.
	''' </summary>
	Private _DBConn As SqlConnection = Nothing

	''' <summary>
	''' TableName is used by writes and by the single-table lookups. ViewName is used by GetItem,
	''' the lists, the counts and the paging queries, which need the extra joined columns.
	''' </summary>
	Public Const TableName As String = "DocVendTestata"
	Public Const ViewName As String = "viewDocVendTestata"

	Public Const TableField_ID As String = "IDDocVendTestata"

	' TP
	Public Const TableField_IDPV As String = "IDPV"
	Public Const TableField_IDClienteFatt As String = "IDClienteFatt"

	' FatturaPA
	Public Const TableField_FatturaPA_CodStatoTrasm As String = "FatturaPA_CodStatoTrasm"
	Public Const TableField_FatturaPA_NoteTrasm As String = "FatturaPA_NoteTrasm"
	Public Const TableField_FatturaPA_ProgressivoInvio As String = "FatturaPA_ProgressivoInvio"
	Public Const TableField_FatturaPA_ProgressivoPortale As String = "FatturaPA_ProgressivoPortale"
	Public Const TableField_FatturaPA_IdentificativoSDI As String = "FatturaPA_IdentificativoSDI"

	' Campi del cliente fatturazione
	Public Const TableField_Cliente_Nominativo As String = "Cliente_Nominativo"
	Public Const TableField_Cliente_Cognome As String = "Cliente_Cognome"
	Public Const TableField_Cliente_PartitaIVA As String = "Cliente_PartitaIVA"
	Public Const TableField_Cliente_CodiceFiscale As String = "Cliente_CodiceFiscale"
	Public Const TableField_Cliente_Indirizzo As String = "Cliente_Indirizzo"
	Public Const TableField_Cliente_Citta As String = "Cliente_Citta"
	Public Const TableField_Cliente_Provincia As String = "Cliente_Provincia"
	Public Const TableField_Cliente_CAP As String = "Cliente_CAP"
	Public Const TableField_Cliente_IDNazione As String = "Cliente_IDNazione"
	Public Const TableField_Cliente_IndirizzoEMail As String = "Cliente_IndirizzoEMail"
	Public Const TableField_Cliente_Telefono As String = "Cliente_Telefono"

	' Campi 'speciali' FatturaPA del cliente fatturazione
	Public Const TableField_Cliente_FatturaPA_CodTipo As String = "Cliente_FatturaPA_CodTipo"
	Public Const TableField_Cliente_FatturaPA_IDNazione As String = "Cliente_FatturaPA_IDNazione"
	Public Const TableField_Cliente_FatturaPA_Codice As String = "Cliente_FatturaPA_Codice"
	Public Const TableField_Cliente_FatturaPA_CodEsigibilitaIVA As String = "Cliente_FatturaPA_CodEsigibilitaIVA"
	Public Const TableField_Cliente_FatturaPA_IndirizzoPEC As String = "Cliente_FatturaPA_IndirizzoPEC"

	' Campi del cliente destinazione
	Public Const TableField_ClienteDest_Nominativo As String = "ClienteDest_Nominativo"
	Public Const TableField_ClienteDest_Indirizzo As String = "ClienteDest_Indirizzo"
	Public Const TableField_ClienteDest_Citta As String = "ClienteDest_Citta"
	Public Const TableField_ClienteDest_Provincia As String = "ClienteDest_Provincia"
	Public Const TableField_ClienteDest_CAP As String = "ClienteDest_CAP"
	Public Const TableField_ClienteDest_IndirizzoEMail As String = "ClienteDest_IndirizzoEMail"
	Public Const TableField_ClienteDest_Telefono As String = "ClienteDest_Telefono"

	Public Const TableField_IDVettore As String = "IDVettore"
	Public Const TableField_IDClienteFattDest As String = "IDClienteFattDest"
	Public Const TableField_IDSchemaPagClienteFatt As String = "IDSchemaPagClienteFatt"
	Public Const TableField_IDPVRitiro As String = "IDPVRitiro"

	' Dati di testata
	Public Const TableField_CodTipo As String = "CodTipo"
	Public Const TableField_CodAspettoBeni As String = "CodAspettoBeni"
	Public Const TableField_CodTipoPorto As String = "CodTipoPorto"
	Public Const TableField_CodTipoTrasporto As String = "CodTipoTrasporto"
	Public Const TableField_DataTrasporto As String = "DataTrasporto"
	Public Const TableField_CausaleTrasporto As String = "CausaleTrasporto"
	Public Const TableField_Numero As String = "Numero"
	Public Const TableField_Suffisso As String = "Suffisso"
	Public Const TableField_Data As String = "Data"
	Public Const TableField_DataConsegna As String = "DataConsegna"
	Public Const TableField_CodStato As String = "CodStato"

	' Costi e Riduzioni (a livello testata)
	Public Const TableField_SubTotCostoAggVal As String = "SubTotCostoAggVal"
	Public Const TableField_SubTotCostoAggPerc As String = "SubTotCostoAggPerc"
	Public Const TableField_SubTotScontoVal As String = "SubTotScontoVal"			' Sconto di Testata
	Public Const TableField_SubTotScontoPerc As String = "SubTotScontoPerc"			' Sconto di Testata
	Public Const TableField_ValCostiScontiSubTot As String = "ValCostiScontiSubTot"
	Public Const TableField_SpeseTrasportoVal As String = "SpeseTrasportoVal"
	Public Const TableField_SpeseTrasportoPerc As String = "SpeseTrasportoPerc"
	Public Const TableField_SpeseTrasportoIVA As String = "SpeseTrasportoIVA"
	Public Const TableField_SpeseTrasportoCodIVA As String = "SpeseTrasportoCodIVA"

	' Totali
	Public Const TableField_Imponibile As String = "Imponibile"
	Public Const TableField_Imposta As String = "Imposta"
	Public Const TableField_Acconto As String = "Acconto"

	' Campi aggiuntivi
	Public Const TableField_Peso As String = "Peso"
	Public Const TableField_NumColli As String = "NumColli"
	''' <summary>
	''' FLIsDocRif is set by CheckDocRif and FLEsportato by SetExportFlag. FLEsportaInfoFatturaPA is
	''' set to 1 by the SDI outcome methods and back to 0 by SetEsportaInfoFatturaPAFlag.
	''' </summary>
	Public Const TableField_FLIsDocRif As String = "FLIsDocRif"
	Public Const TableField_FLEsportato As String = "FLEsportato"
	Public Const TableField_FLEsportaInfoFatturaPA As String = "FLEsportaInfoFatturaPA"
	Public Const TableField_CodPagato As String = "CodPagato"

	' Campi per Ecommerce
	Public Const TableField_ECommEsportato As String = "ECommEsportato"
	Public Const TableField_ECommIDOrdine As String = "ECommIDOrdine"
	Public Const TableField_ECommIDCarrello As String = "ECommIDCarrello"
	Public Const TableField_ECommTrackingCode As String = "ECommTrackingCode"
	Public Const TableField_ECommNumOrdiniMultiShipping As String = "ECommNumOrdiniMultiShipping"

	' Note
	Public Const TableField_Nota As String = "Nota"

	' TimeStamp: colonna per il ricorso ottimistico
	Public Const TableField_TimeStampCol As String = "TimeStampCol"

	' Campi della vista principale
	Public Const TableField_Totale As String = "Totale"
	''' <summary>
	''' These names exist only in the view. GetItem copies them into the structure, while AddItem
	''' and UpdItem never send them and DataRow2Item does not read them.
	''' </summary>
	Public Const TableField_DescrTipo As String = "DescrTipo"
	Public Const TableField_DescrStato As String = "DescrStato"
	Public Const TableField_CodPV As String = "CodPV"
	Public Const TableField_CodClienteFatt As String = "CodClienteFatt"
	Public Const TableField_DescrPV As String = "DescrPV"
	Public Const TableField_CodVettore As String = "CodVettore"
	Public Const TableField_CodClienteFattModPag As String = "CodClienteFattModPag"
	Public Const TableField_IDDocVendTestataImport As String = "IDDocVendTestataImport"
	Public Const TableField_IDsDocRif As String = "IDsDocRif"
	Public Const TableField_CodForn As String = "CodForn"
	Public Const TableField_DescrForn As String = "DescrForn"
	Public Const TableField_Cliente_FatturaPA_SiglaNazione As String = "Cliente_FatturaPA_SiglaNazione"
	Public Const TableField_Cliente_SiglaNazione As String = "Cliente_SiglaNazione"
	Public Const TableField_FatturaPA_DescrStatoTrasm As String = "FatturaPA_DescrStatoTrasm"

	Public Const TableField_CodPVRitiro As String = "CodPVRitiro"
	Public Const TableField_DescrPVRitiro As String = "DescrPVRitiro"

	' Proprietà di "Caption" delle colonne
	Public Const CaptionField_DescrTipo As String = "Tipo"
	''' <summary>
	''' Captions embed ControlChars.NewLine so that a grid header can show the text on two lines.
	''' </summary>
	Public Const CaptionField_CodPV As String = "Codice" & ControlChars.NewLine & "Punto Vendita"
	Public Const CaptionField_DescrPV As String = "Descrizione" & ControlChars.NewLine & "Punto Vendita"
	Public Const CaptionField_Cliente_Nominativo As String = "Nominativo"
	Public Const CaptionField_Cliente_Cognome As String = "Cognome"
	Public Const CaptionField_Cliente_Indirizzo As String = "Indirizzo"
	Public Const CaptionField_Cliente_Citta As String = "Città"
	Public Const CaptionField_ClientePartitaIVA As String = "Partita I.V.A."
	Public Const CaptionField_ClienteCodiceFiscale As String = "Codice Fiscale "
	Public Const CaptionField_Numero As String = "Numero"
	Public Const CaptionField_Suffisso As String = "Suffisso"
	Public Const CaptionField_Data As String = "Data"
	Public Const CaptionField_DataConsegna As String = "Data" & ControlChars.NewLine & "Consegna"
	Public Const CaptionField_DescrStato As String = "Stato"
	Public Const CaptionField_SubTotScontoVal As String = "Sconto Val."
	Public Const CaptionField_Imponibile As String = "Imponibile"
	Public Const CaptionField_Imposta As String = "Imposta"
	Public Const CaptionField_Acconto As String = "Acconto"
	Public Const CaptionField_Totale As String = "Totale"
	Public Const CaptionField_Nota As String = "Nota"
	Public Const CaptionField_CodForn As String = "Cod." & ControlChars.NewLine & "Forn."
	Public Const CaptionField_DescrForn As String = "Descr." & ControlChars.NewLine & "Forn"

	' Enum generico per eventuale ritorno da parte di Sub/Function
	Public Enum CheckItemResult
		''' <summary>
		''' CheckItem returns the first of these codes whose test fails, in the order its tests run,
		''' so a document with several problems reports only one of them.
		''' </summary>
		OK = 0
		TipoObbligatorio = 1
		NumeroDocumentoObbligatorio = 2
		NumeroDocumentoGiaAssegnato = 3
		DataObbligatoria = 4
		DataConsErrata = 5
		ClienteFattObbligatorio = 6
		PuntoVenditaObbligatorio = 7
		ModalitaPagamentoObbligatoria = 8
		NominativoObbligatorio = 9
		ImponibileOltreLimite = 10
		ImpostaOltreLimite = 11
	End Enum

	''' <summary>
	''' Returns True when no document of the same numbering group already uses Numero on or after
	''' the first day of the current year. Orders, DDTs and credit notes are counted within their
	''' own CodTipo. The two invoice types share one sequence, so a FatturaAcc numbered 10 clashes
	''' with a FatturaDiff numbered 10. Any other type, Nessuno included, leaves strSQL Nothing and
	''' is reported as unique without querying.
	''' </summary>
	Private Function CheckUniqueItemNumber(ByVal CodTipo As Tipo, ByVal Numero As Long) As Boolean

		Dim strSQL As String = Nothing
		Select Case CodTipo
			Case Tipo.Ordine, Tipo.DDT, Tipo.NotaCredito
				' '{3:yyyy}0101' renders the year of Now followed by 0101, a yyyyMMdd literal for
				' the first of January. The year of the item's own Data plays no part.
				' CodTipo.ToString("D") writes the enum's numeric value rather than its name.
				strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE CodTipo = {1} AND Numero = {2} AND Data >= '{3:yyyy}0101'",
															 TableName, CodTipo.ToString("D"), Numero, Now)
			Case Tipo.FatturaAcc, Tipo.FatturaDiff
				' The literals 3 and 4 are the numeric values of Tipo.FatturaAcc and
				' Tipo.FatturaDiff, so renumbering the enum would change what this query counts.
				strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE CodTipo IN (3, 4) AND Numero = {1} AND Data >= '{2:yyyy}0101'",
															 TableName, Numero, Now)
		End Select
		If strSQL Is Nothing Then Return True

		Dim MSSqlSrv As New MSSqlServer

		' COUNT(*) without grouping yields exactly one row, and a count of zero means the number
		' is free. If the document itself is already stored with this number, its own row is part
		' of the count.
		Return (CInt(MSSqlSrv.ExecuteScalar(strSQL, _DBConn)) = 0)

	End Function

	' Prima cerca nella tabella 'Storico', e se non lo trova, cerca nella tabella 'DocVendTestata'
	Public Function GetItemID(PartitaIVA As String, CodiceFiscale As String, ByVal Numero As Long, ByVal Suffisso As String, ByVal Data As Date) As Long
		' N.B. Il Numero non è univoco se non per Anno, CodTipo e IDPV
		Dim strSQL As String = "SELECT {0} FROM {1} WHERE ((IDDocVendTestata < 0 AND CodTipo = 2) OR (IDDocVendTestata > 0 AND CodTipo in (3,4))) AND PartitaIVAPV = '{2}' AND CodiceFiscalePV = '{3}' AND Numero = {4} AND Suffisso = '{5}' AND Data = '{6:yyyyMMdd}'"

		' Text values have Nothing replaced by an empty string and single quotes doubled before
		' being embedded. Data is formatted as yyyyMMdd, so only the day is compared. The WHERE
		' accepts either a negative-ID row with CodTipo 2 (DDT) or a positive-ID row with CodTipo
		' 3 or 4 (the invoice types), matched through the point of sale's VAT and fiscal codes in
		' the view.
		strSQL = String.Format(strSQL, TableField_ID, ViewName, If(PartitaIVA, "").Replace("'", "''"), If(CodiceFiscale, "").Replace("'", "''"), Numero, If(Suffisso, "").Replace("'", "''"), Data)

		Dim MSSqlSrv As New MSSqlServer

		' -1 is the not-found result and stays in place whenever the scalar comes back as Nothing.
		' Only one ID is returned even if several rows match.
		Dim IDDocVendTestata As Long = -1

		Dim IDDocVendTestataObj As Object = MSSqlSrv.ExecuteScalar(strSQL, _DBConn)
		If Not (IDDocVendTestataObj Is Nothing) Then
			IDDocVendTestata = CLng(IDDocVendTestataObj)
		End If

		Return IDDocVendTestata

	End Function

	''' <summary>
	''' Looks up a header in the table by point of sale, type, number, suffix and day. Under the
	''' existing note, this combination is what keeps a number distinct across years. Returns -1
	''' when nothing matches.
	''' </summary>
	Public Function GetItemID(IDPV As Integer, CodTipo As Tipo, ByVal Numero As Long, ByVal Suffisso As String, ByVal Data As Date) As Long
		' N.B. Il Numero non è univoco se non per Anno, CodTipo e IDPV
		Dim strSQL As String = "SELECT {0} FROM {1} WHERE IDPV = {2} AND CodTipo = {3} AND Numero = '{4}' AND Suffisso = '{5}' AND Data = '{6:yyyyMMdd}'"

		' Suffisso is compared exactly after Nothing becomes an empty string. A document stored
		' with suffix "A" is therefore not found when the caller passes an empty suffix.
		strSQL = String.Format(strSQL, TableField_ID, TableName, IDPV, CodTipo.ToString("D"), Numero, If(Suffisso, "").Replace("'", "''"), Data)

		Dim MSSqlSrv As New MSSqlServer

		Dim IDDocVendTestata As Long = -1

		Dim IDDocVendTestataObj As Object = MSSqlSrv.ExecuteScalar(strSQL, _DBConn)
		If Not (IDDocVendTestataObj Is Nothing) Then
			IDDocVendTestata = CLng(IDDocVendTestataObj)
		End If

		Return IDDocVendTestata

	End Function


	' A differenza della Function precedente (con il Suffisso come parametro di input), in questo caso il Suffisso non è noto
	' quindi di deve basare su altri campi. Ora il Suffisso è gestito automaticamente e tenuto separato dal Numero che ora è un numero progressivo effettivo.
	' Questa Function va ad abbinare il documento confrontando Data, CodTipo, IDPV e Numero (che prima del refactoring della gestione del Numero e del suffisso era un "proto-numero").
	Public Function GetItemID(IDPV As Integer, CodTipo As Tipo, ByVal Numero As Long, ByVal Data As Date) As Long
		' N.B. Il Numero non è univoco se non per Anno, CodTipo e IDPV
		Dim strSQL As String = "SELECT {0} FROM {1} WHERE IDPV = {2} AND CodTipo = {3} AND Numero = '{4}' AND Data = '{5:yyyyMMdd}'"

		' Without the suffix, two documents on the same day that differ only by Suffisso both
		' satisfy the WHERE. Only one ID comes back, and no ORDER BY decides which one.
		strSQL = String.Format(strSQL, TableField_ID, TableName, IDPV, CodTipo.ToString("D"), Numero, Data)

		Dim MSSqlSrv As New MSSqlServer

		Dim IDDocVendTestata As Long = -1

		Dim IDDocVendTestataObj As Object = MSSqlSrv.ExecuteScalar(strSQL, _DBConn)
		If Not (IDDocVendTestataObj Is Nothing) Then
			IDDocVendTestata = CLng(IDDocVendTestataObj)
		End If

		Return IDDocVendTestata

	End Function

	''' <summary>
	''' Filter and Sort are SQL fragments written against the view's column names and appended after
	''' WHERE and ORDER BY. Blank or whitespace values are ignored. The result is an empty array,
	''' not Nothing, when no row matches.
	''' </summary>
	Public Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Long()

		Dim strSQL As String = String.Format("SELECT {0} FROM {1}", TableField_ID, ViewName)

		If Not String.IsNullOrWhiteSpace(Filter) Then
			strSQL &= " WHERE " & Filter
		End If

		If Not String.IsNullOrWhiteSpace(Sort) Then
			strSQL &= " ORDER BY " & Sort
		End If

		Dim Ids() As Long = {}

		Dim MSSqlSrv As New MSSqlServer
		Dim SqlReader As SqlDataReader = MSSqlSrv.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)

		While SqlReader.Read
			' Starting from {} the upper bound is -1, so the first ReDim creates a one-element
			' array, and each further row adds one slot at the end for its ID. The ID passes
			' through CInt before being stored in the Long array.
			ReDim Preserve Ids(Ids.GetUpperBound(0) + 1)
			Ids(Ids.GetUpperBound(0)) = CInt(SqlReader.Item(TableField_ID))
		End While

		' Closing the reader frees the shared connection for the next command, because a
		' SqlConnection serves one open reader at a time unless multiple active result sets are
		' enabled.
		SqlReader.Close()

		Return Ids

	End Function

	''' <summary>
	''' Reads the stored number of one header. AddItem calls it after an insert made with Numero -1,
	''' so that the caller's item carries the number actually stored.
	''' </summary>
	Public Function GetNumeroDocTestata(ByVal IDDocVendTestata As Long) As Long

		Dim strSQL As String = String.Format("SELECT Numero FROM {0} WHERE IDDocVendTestata = {1}",
																				 TableName, IDDocVendTestata)

		Dim MSSqlSrv As New MSSqlServer

		Return CLng(MSSqlSrv.ExecuteScalar(strSQL, _DBConn))

	End Function

	''' <summary>
	''' Loads one header from the view, including the joined codes and descriptions. The item is
	''' reset with SetDefault first, so when no row matches the caller receives the defaults with ID
	''' -1, which is how absence shows. The Finally block closes the reader even when a conversion
	''' throws.
	''' </summary>
	Public Function GetItem(ByVal IDDocVendTestata As Long) As DocVendTestata

		Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE IDDocVendTestata = {1}",
																				 ViewName, IDDocVendTestata)
		Dim MSSqlSrv As New MSSqlServer

		Dim SqlReader As SqlDataReader = MSSqlSrv.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow, 360)

		Dim Item As New DocVendTestata
		Item.SetDefault()

		Try
			If SqlReader.Read Then

				' Typed fields take the column values directly and so need non-null values of a
				' compatible type from the view. String fields go through ToString.Trim instead,
				' which turns DBNull into an empty string.
				Item.ID = SqlReader.Item(TableField_ID)
				Item.IDPV = SqlReader.Item(TableField_IDPV)
				Item.IDClienteFatt = SqlReader.Item(TableField_IDClienteFatt)

				' CType does not check enum membership, so a stored number with no matching member
				' is kept as that raw number.
				Item.FatturaPA_CodStatoTrasm = CType(SqlReader.Item(TableField_FatturaPA_CodStatoTrasm), FatturaPA_StatoTrasm)
				Item.FatturaPA_NoteTrasm = SqlReader.Item(TableField_FatturaPA_NoteTrasm).ToString.Trim
				Item.FatturaPA_ProgressivoInvio = SqlReader.Item(TableField_FatturaPA_ProgressivoInvio).ToString.Trim
				Item.FatturaPA_ProgressivoPortale = SqlReader.Item(TableField_FatturaPA_ProgressivoPortale).ToString.Trim
				Item.FatturaPA_IdentificativoSDI = SqlReader.Item(TableField_FatturaPA_IdentificativoSDI).ToString.Trim

				Item.Cliente_Nominativo = SqlReader.Item(TableField_Cliente_Nominativo).ToString.Trim
				Item.Cliente_Cognome = SqlReader.Item(TableField_Cliente_Cognome).ToString.Trim
				Item.Cliente_PartitaIVA = SqlReader.Item(TableField_Cliente_PartitaIVA).ToString.Trim
				Item.Cliente_CodiceFiscale = SqlReader.Item(TableField_Cliente_CodiceFiscale).ToString.Trim
				Item.Cliente_Indirizzo = SqlReader.Item(TableField_Cliente_Indirizzo).ToString.Trim
				Item.Cliente_Citta = SqlReader.Item(TableField_Cliente_Citta).ToString.Trim
				Item.Cliente_Provincia = SqlReader.Item(TableField_Cliente_Provincia).ToString.Trim
				Item.Cliente_CAP = SqlReader.Item(TableField_Cliente_CAP).ToString.Trim
				Item.Cliente_IDNazione = SqlReader.Item(TableField_Cliente_IDNazione)
				Item.Cliente_IndirizzoEMail = SqlReader.Item(TableField_Cliente_IndirizzoEMail).ToString.Trim
				Item.Cliente_Telefono = SqlReader.Item(TableField_Cliente_Telefono).ToString.Trim

				Item.Cliente_FatturaPA_CodTipo = SqlReader.Item(TableField_Cliente_FatturaPA_CodTipo)
				Item.Cliente_FatturaPA_IDNazione = SqlReader.Item(TableField_Cliente_FatturaPA_IDNazione)
				Item.Cliente_FatturaPA_Codice = SqlReader.Item(TableField_Cliente_FatturaPA_Codice).ToString.Trim
				Item.Cliente_FatturaPA_CodEsigibilitaIVA = SqlReader.Item(TableField_Cliente_FatturaPA_CodEsigibilitaIVA)
				Item.Cliente_FatturaPA_IndirizzoPEC = SqlReader.Item(TableField_Cliente_FatturaPA_IndirizzoPEC).ToString.Trim

				Item.ClienteDest_Nominativo = SqlReader.Item(TableField_ClienteDest_Nominativo).ToString.Trim
				Item.ClienteDest_Indirizzo = SqlReader.Item(TableField_ClienteDest_Indirizzo).ToString.Trim
				Item.ClienteDest_Citta = SqlReader.Item(TableField_ClienteDest_Citta).ToString.Trim
				Item.ClienteDest_Provincia = SqlReader.Item(TableField_ClienteDest_Provincia).ToString.Trim
				Item.ClienteDest_CAP = SqlReader.Item(TableField_ClienteDest_CAP).ToString.Trim
				Item.ClienteDest_IndirizzoEMail = SqlReader.Item(TableField_ClienteDest_IndirizzoEMail).ToString.Trim
				Item.ClienteDest_Telefono = SqlReader.Item(TableField_ClienteDest_Telefono).ToString.Trim

				Item.IDVettore = SqlReader.Item(TableField_IDVettore)
				Item.IDClienteFattDest = SqlReader.Item(TableField_IDClienteFattDest)
				Item.IDSchemaPagClienteFatt = SqlReader.Item(TableField_IDSchemaPagClienteFatt)
				Item.IDPVRitiro = SqlReader.Item(TableField_IDPVRitiro)

				Item.CodTipo = CType(SqlReader.Item(TableField_CodTipo), Tipo)
				Item.CodStato = CType(SqlReader.Item(TableField_CodStato), Stato)

				Item.CodAspettoBeni = CType(SqlReader.Item(TableField_CodAspettoBeni), AspettoBeni)
				Item.CodTipoPorto = CType(SqlReader.Item(TableField_CodTipoPorto), Porto)
				Item.CodTipoTrasporto = CType(SqlReader.Item(TableField_CodTipoTrasporto), TipoTrasporto)
				Item.DataTrasporto = SqlReader.Item(TableField_DataTrasporto)
				Item.CausaleTrasporto = SqlReader.Item(TableField_CausaleTrasporto).ToString.Trim

				Item.Numero = SqlReader.Item("Numero")
				Item.Suffisso = SqlReader.Item("Suffisso").ToString.Trim

				Item.Data = SqlReader.Item("Data")
				Item.DataCons = SqlReader.Item(TableField_DataConsegna)

				Item.SubTotCostoAggVal = SqlReader.Item(TableField_SubTotCostoAggVal)
				Item.SubTotCostoAggPerc = SqlReader.Item(TableField_SubTotCostoAggPerc)
				Item.SubTotScontoVal = SqlReader.Item(TableField_SubTotScontoVal)
				Item.SubTotScontoPerc = SqlReader.Item(TableField_SubTotScontoPerc)
				Item.ValCostiScontiSubTot = SqlReader.Item(TableField_ValCostiScontiSubTot)
				Item.SpeseTrasportoVal = SqlReader.Item(TableField_SpeseTrasportoVal)
				Item.SpeseTrasportoPerc = SqlReader.Item(TableField_SpeseTrasportoPerc)
				Item.SpeseTrasportoIVA = SqlReader.Item(TableField_SpeseTrasportoIVA)
				Item.SpeseTrasportoCodIVA = SqlReader.Item(TableField_SpeseTrasportoCodIVA).ToString.Trim

				Item.Imponibile = SqlReader.Item("Imponibile")
				Item.Imposta = SqlReader.Item("Imposta")
				Item.Acconto = SqlReader.Item("Acconto")
				Item.Peso = SqlReader.Item(TableField_Peso)
				Item.NumColli = SqlReader.Item(TableField_NumColli)
				Item.IsDocRif = SqlReader.Item(TableField_FLIsDocRif)
				Item.Esportato = SqlReader.Item(TableField_FLEsportato)

				Item.ECommEsportato = SqlReader.Item(TableField_ECommEsportato)
				' The e-commerce strings are kept untrimmed here, whereas DataRow2Item trims them.
				Item.ECommIDOrdine = SqlReader.Item(TableField_ECommIDOrdine).ToString
				Item.ECommIDCarrello = SqlReader.Item(TableField_ECommIDCarrello).ToString
				Item.ECommTrackingCode = SqlReader.Item(TableField_ECommTrackingCode).ToString

				Item.Nota = SqlReader.Item("Nota").ToString()

				' The row version is kept as an opaque object and later handed back unchanged by
				' UpdItem and DelItem.
				Item.TimeStamp = SqlReader.Item(TableField_TimeStampCol)

				Item.Pagato = SqlReader.Item(TableField_CodPagato)

				' Recupero dei campi letti dalla vista
				Item.CodPV = SqlReader.Item(TableField_CodPV).ToString()
				Item.CodClienteFatt = SqlReader.Item(TableField_CodClienteFatt).ToString()
				Item.CodVettore = SqlReader.Item(TableField_CodVettore).ToString
				Item.CodClienteFattModPag = SqlReader.Item(TableField_CodClienteFattModPag).ToString

				Item.IDDocVendTestataImport = SqlReader.Item(TableField_IDDocVendTestataImport)

				' The view delivers the referenced IDs as one pipe-separated string, so "12|40"
				' becomes {"12", "40"}. When the column is empty, the field keeps the zero-length
				' array set by SetDefault.
				Dim IDsDocRif As String = SqlReader.Item(TableField_IDsDocRif).ToString.Trim
				If Not String.IsNullOrEmpty(IDsDocRif) Then
					Item.IDsDocRif = IDsDocRif.Split({"|"c})
				End If

				Item.DescrTipo = SqlReader.Item(TableField_DescrTipo).ToString()

				Item.Cliente_SiglaNazione = SqlReader.Item(TableField_Cliente_SiglaNazione).ToString.Trim
				Item.FatturaPA_DescrStatoTrasm = SqlReader.Item(TableField_FatturaPA_DescrStatoTrasm).ToString.Trim
				Item.Cliente_FatturaPA_SiglaNazione = SqlReader.Item(TableField_Cliente_FatturaPA_SiglaNazione).ToString.Trim

				Item.CodPVRitiro = SqlReader.Item(TableField_CodPVRitiro).ToString.Trim
				Item.DescrPVRitiro = SqlReader.Item(TableField_DescrPVRitiro).ToString.Trim

			End If
		Finally
			SqlReader.Close()
		End Try

		Return Item

	End Function

	''' <summary>
	''' Inserts through uspInsDocVendTestata. ParametersName and ParametersValue are matched by
	''' position, so a column added to one list must go at the same index in the other. The last two
	''' entries are the TimeStamp and ID outputs named in the StoredProcedureProperty constructor;
	''' they are sent as Nothing and -1 and read back afterwards. Item is ByRef because the
	''' structure is a value type, and the new ID, TimeStamp and possibly Numero must reach the
	''' caller.
	''' </summary>
	Public Sub AddItem(ByRef Item As DocVendTestata)

		' Dichiarazione della Stored Procedure da utilizzare
		Dim SpParams As New StoredProcedureProperty("uspInsDocVendTestata", "@" & TableField_TimeStampCol, "@" & TableField_ID)

		' Dichiarazione dell'elenco dei parametri del sistema
		SpParams.ParametersName = {"@" & TableField_IDPV, "@" & TableField_IDClienteFatt,
															 "@" & TableField_FatturaPA_CodStatoTrasm, "@" & TableField_Cliente_Nominativo,
															 "@" & TableField_Cliente_Cognome, "@" & TableField_Cliente_PartitaIVA,
															 "@" & TableField_Cliente_CodiceFiscale, "@" & TableField_Cliente_Indirizzo,
															 "@" & TableField_Cliente_Citta, "@" & TableField_Cliente_Provincia,
															 "@" & TableField_Cliente_CAP, "@" & TableField_Cliente_IDNazione,
															 "@" & TableField_Cliente_IndirizzoEMail, "@" & TableField_Cliente_Telefono,
															 "@" & TableField_Cliente_FatturaPA_CodTipo, "@" & TableField_Cliente_FatturaPA_IDNazione,
															 "@" & TableField_Cliente_FatturaPA_Codice, "@" & TableField_Cliente_FatturaPA_CodEsigibilitaIVA,
															 "@" & TableField_Cliente_FatturaPA_IndirizzoPEC,
															 "@" & TableField_ClienteDest_Nominativo, "@" & TableField_ClienteDest_Indirizzo,
															 "@" & TableField_ClienteDest_Citta, "@" & TableField_ClienteDest_Provincia,
															 "@" & TableField_ClienteDest_CAP, "@" & TableField_ClienteDest_IndirizzoEMail,
															 "@" & TableField_ClienteDest_Telefono, "@" & TableField_IDVettore,
															 "@" & TableField_IDClienteFattDest, "@" & TableField_IDSchemaPagClienteFatt,
															 "@" & TableField_IDPVRitiro, "@" & TableField_CodTipo, "@" & TableField_CodStato,
															 "@" & TableField_CodAspettoBeni, "@" & TableField_CodTipoPorto, "@" & TableField_CodTipoTrasporto,
															 "@" & TableField_DataTrasporto, "@" & TableField_CausaleTrasporto, "@" & TableField_Numero,
															 "@" & TableField_Suffisso, "@" & TableField_Data, "@" & TableField_DataConsegna,
															 "@" & TableField_SubTotCostoAggVal, "@" & TableField_SubTotCostoAggPerc, "@" & TableField_SubTotScontoVal,
															 "@" & TableField_SubTotScontoPerc, "@" & TableField_ValCostiScontiSubTot,
															 "@" & TableField_SpeseTrasportoVal, "@" & TableField_SpeseTrasportoPerc,
															 "@" & TableField_SpeseTrasportoIVA, "@" & TableField_SpeseTrasportoCodIVA,
															 "@" & TableField_Imponibile, "@" & TableField_Imposta, "@" & TableField_Acconto,
															 "@" & TableField_Peso, "@" & TableField_NumColli, "@" & TableField_FLIsDocRif,
															 "@" & TableField_FLEsportato, "@" & TableField_ECommEsportato, "@" & TableField_ECommIDOrdine,
															 "@" & TableField_ECommIDCarrello, "@" & TableField_ECommTrackingCode, "@" & TableField_Nota,
															 "@" & TableField_TimeStampCol, "@" & TableField_ID}

		' Dichiarazione e popolamento dell'elenco dei valori dei parametri
		SpParams.ParametersValue = {Item.IDPV, Item.IDClienteFatt,
																Item.FatturaPA_CodStatoTrasm.ToString("D"), Item.Cliente_Nominativo,
																Item.Cliente_Cognome, Item.Cliente_PartitaIVA,
																Item.Cliente_CodiceFiscale, Item.Cliente_Indirizzo,
																Item.Cliente_Citta, Item.Cliente_Provincia,
																Item.Cliente_CAP, Item.Cliente_IDNazione,
																Item.Cliente_IndirizzoEMail, Item.Cliente_Telefono,
																Item.Cliente_FatturaPA_CodTipo.ToString("D"), Item.Cliente_FatturaPA_IDNazione,
																Item.Cliente_FatturaPA_Codice, Item.Cliente_FatturaPA_CodEsigibilitaIVA.ToString("D"),
																Item.Cliente_FatturaPA_IndirizzoPEC,
																Item.ClienteDest_Nominativo, Item.ClienteDest_Indirizzo,
																Item.ClienteDest_Citta, Item.ClienteDest_Provincia,
																Item.ClienteDest_CAP, Item.ClienteDest_IndirizzoEMail,
																Item.ClienteDest_Telefono, Item.IDVettore,
																Item.IDClienteFattDest, Item.IDSchemaPagClienteFatt,
																Item.IDPVRitiro, Item.CodTipo.ToString("D"),
																Item.CodStato.ToString("D"), Item.CodAspettoBeni.ToString("D"),
																Item.CodTipoPorto.ToString("D"), Item.CodTipoTrasporto.ToString("D"),
																Item.DataTrasporto, Item.CausaleTrasporto,
																Item.Numero, Item.Suffisso, Item.Data, Item.DataCons,
																Item.SubTotCostoAggVal, Item.SubTotCostoAggPerc, Item.SubTotScontoVal,
																Item.SubTotScontoPerc, Item.ValCostiScontiSubTot, Item.SpeseTrasportoVal,
																Item.SpeseTrasportoPerc, Item.SpeseTrasportoIVA, Item.SpeseTrasportoCodIVA,
																Item.Imponibile, Item.Imposta, Item.Acconto, Item.Peso, Item.NumColli,
																Item.IsDocRif, Item.Esportato, Item.ECommEsportato,
																Item.ECommIDOrdine, Item.ECommIDCarrello, Item.ECommTrackingCode, Item.Nota,
																Nothing, -1}

		' Esecuzione della Stored Procedure
		Dim MSSqlSrv As New MSSqlServer

		' Enum fields were sent as numeric text with ToString("D"), the same representation
		' GetItem casts back with CType.
		MSSqlSrv.ExecStoredProcedure(SpParams, _DBConn, ReturnValueType.None, 360)

		' IDFieldValue and TimeStampFieldValue hold the output values of the two parameters
		' registered in the constructor. The ID passes through CInt before landing in the Long
		' field.
		Item.ID = CInt(SpParams.IDFieldValue)
		Item.TimeStamp = SpParams.TimeStampFieldValue

		' The log is written after the insert so it records the generated ID. Numero may still be
		' -1 in this entry, since it is refreshed only below.
		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Database,
						 String.Format("Save testata DocVend ID:{0} IDCliente:{1} IDPV:{2} Numero:{3} Data:{4:dd/MM/yyyy} " &
													 "CodTipo:{5} FatturaPA_CodTipo:{6} FatturaPA_IDNazione:{7} FatturaPA_Codice:{8} FatturaPA_IndirizzoPEC:{9}",
													 Item.ID, Item.IDClienteFatt, Item.IDPV, Item.Numero, Item.Data,
													 Item.CodTipo.ToString("D"), Item.Cliente_FatturaPA_CodTipo.ToString("D"), Item.Cliente_FatturaPA_IDNazione,
													 Item.Cliente_FatturaPA_Codice, Item.Cliente_FatturaPA_IndirizzoPEC), Nothing, Nothing)

		' Numero -1 means the caller left numbering to the insert. In that case the stored number
		' is read back by ID, so a new order saved with -1 returns to the caller with the number
		' its row received.
		If Item.Numero.Equals(-1L) Then
			Item.Numero = GetNumeroDocTestata(Item.ID)
		End If

	End Sub

	Public Sub UpdItem(ByRef Item As DocVendTestata)

		' Dichiarazione della Stored Procedure da utilizzare
		Dim SpParams As New StoredProcedureProperty("uspUpdDocVendTestata", "@" & TableField_TimeStampCol, Nothing)

		' Dichiarazione dell'elenco dei parametri del sistema
		SpParams.ParametersName = {"@" & TableField_ID, "@" & TableField_IDPV, "@" & TableField_IDClienteFatt,
															 "@" & TableField_FatturaPA_CodStatoTrasm, "@" & TableField_Cliente_Nominativo,
															 "@" & TableField_Cliente_Cognome, "@" & TableField_Cliente_PartitaIVA,
															 "@" & TableField_Cliente_CodiceFiscale, "@" & TableField_Cliente_Indirizzo,
															 "@" & TableField_Cliente_Citta, "@" & TableField_Cliente_Provincia,
															 "@" & TableField_Cliente_CAP, "@" & TableField_Cliente_IDNazione,
															 "@" & TableField_Cliente_IndirizzoEMail, "@" & TableField_Cliente_Telefono,
															 "@" & TableField_Cliente_FatturaPA_CodTipo, "@" & TableField_Cliente_FatturaPA_IDNazione,
															 "@" & TableField_Cliente_FatturaPA_Codice, "@" & TableField_Cliente_FatturaPA_CodEsigibilitaIVA,
															 "@" & TableField_Cliente_FatturaPA_IndirizzoPEC,
															 "@" & TableField_ClienteDest_Nominativo, "@" & TableField_ClienteDest_Indirizzo,
															 "@" & TableField_ClienteDest_Citta, "@" & TableField_ClienteDest_Provincia,
															 "@" & TableField_ClienteDest_CAP, "@" & TableField_ClienteDest_IndirizzoEMail,
															 "@" & TableField_ClienteDest_Telefono, "@" & TableField_IDVettore,
															 "@" & TableField_IDClienteFattDest, "@" & TableField_IDSchemaPagClienteFatt,
															 "@" & TableField_IDPVRitiro, "@" & TableField_CodTipo, "@" & TableField_CodStato,
															 "@" & TableField_CodAspettoBeni, "@" & TableField_CodTipoPorto, "@" & TableField_CodTipoTrasporto,
															 "@" & TableField_DataTrasporto, "@" & TableField_CausaleTrasporto, "@" & TableField_Numero,
															 "@" & TableField_Suffisso, "@" & TableField_Data, "@" & TableField_DataConsegna,
															 "@" & TableField_SubTotCostoAggVal, "@" & TableField_SubTotCostoAggPerc, "@" & TableField_SubTotScontoVal,
															 "@" & TableField_SubTotScontoPerc, "@" & TableField_ValCostiScontiSubTot,
															 "@" & TableField_SpeseTrasportoVal, "@" & TableField_SpeseTrasportoPerc,
															 "@" & TableField_SpeseTrasportoIVA, "@" & TableField_SpeseTrasportoCodIVA,
															 "@" & TableField_Imponibile, "@" & TableField_Imposta, "@" & TableField_Acconto,
															 "@" & TableField_Peso, "@" & TableField_NumColli, "@" & TableField_FLIsDocRif,
															 "@" & TableField_FLEsportato, "@" & TableField_ECommEsportato, "@" & TableField_ECommIDOrdine,
															 "@" & TableField_ECommIDCarrello, "@" & TableField_ECommTrackingCode, "@" & TableField_Nota,
															 "@Original" & TableField_TimeStampCol, "@" & TableField_TimeStampCol}

		' Dichiarazione e popolamento dell'elenco dei valori dei parametri
		SpParams.ParametersValue = {Item.ID, Item.IDPV, Item.IDClienteFatt,
																Item.FatturaPA_CodStatoTrasm.ToString("D"), Item.Cliente_Nominativo,
																Item.Cliente_Cognome, Item.Cliente_PartitaIVA,
																Item.Cliente_CodiceFiscale, Item.Cliente_Indirizzo,
																Item.Cliente_Citta, Item.Cliente_Provincia,
																Item.Cliente_CAP, Item.Cliente_IDNazione,
																Item.Cliente_IndirizzoEMail, Item.Cliente_Telefono,
																Item.Cliente_FatturaPA_CodTipo.ToString("D"), Item.Cliente_FatturaPA_IDNazione,
																Item.Cliente_FatturaPA_Codice, Item.Cliente_FatturaPA_CodEsigibilitaIVA.ToString("D"),
																Item.Cliente_FatturaPA_IndirizzoPEC,
																Item.ClienteDest_Nominativo, Item.ClienteDest_Indirizzo,
																Item.ClienteDest_Citta, Item.ClienteDest_Provincia,
																Item.ClienteDest_CAP, Item.ClienteDest_IndirizzoEMail,
																Item.ClienteDest_Telefono, Item.IDVettore,
																Item.IDClienteFattDest, Item.IDSchemaPagClienteFatt,
																Item.IDPVRitiro, Item.CodTipo.ToString("D"),
																Item.CodStato.ToString("D"), Item.CodAspettoBeni.ToString("D"),
																Item.CodTipoPorto.ToString("D"), Item.CodTipoTrasporto.ToString("D"),
																Item.DataTrasporto, Item.CausaleTrasporto,
																Item.Numero, Item.Suffisso, Item.Data, Item.DataCons,
																Item.SubTotCostoAggVal, Item.SubTotCostoAggPerc, Item.SubTotScontoVal,
																Item.SubTotScontoPerc, Item.ValCostiScontiSubTot, Item.SpeseTrasportoVal,
																Item.SpeseTrasportoPerc, Item.SpeseTrasportoIVA, Item.SpeseTrasportoCodIVA,
																Item.Imponibile, Item.Imposta, Item.Acconto, Item.Peso, Item.NumColli,
																Item.IsDocRif, Item.Esportato, Item.ECommEsportato,
																Item.ECommIDOrdine, Item.ECommIDCarrello, Item.ECommTrackingCode, Item.Nota,
																Item.TimeStamp, Nothing}

		' Esecuzione della Stored Procedure
		Dim MSSqlSrv As New MSSqlServer

		' The constructor received Nothing as the ID output, since the key does not change on
		' update; only the timestamp is read back.
		MSSqlSrv.ExecStoredProcedure(SpParams, _DBConn, ReturnValueType.None, 360)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Database,
						 String.Format("Save testata DocVend ID:{0} IDCliente:{1} IDPV:{2} Numero:{3} Data:{4:dd/MM/yyyy} " &
													 "CodTipo:{5} FatturaPA_CodTipo:{6} FatturaPA_IDNazione:{7} FatturaPA_Codice:{8} FatturaPA_IndirizzoPEC:{9}",
													 Item.ID, Item.IDClienteFatt, Item.IDPV, Item.Numero, Item.Data,
													 Item.CodTipo.ToString("D"), Item.Cliente_FatturaPA_CodTipo.ToString("D"), Item.Cliente_FatturaPA_IDNazione,
													 Item.Cliente_FatturaPA_Codice, Item.Cliente_FatturaPA_IndirizzoPEC), Nothing, Nothing)

		' Set after logging. Nothing between the procedure call and here uses the new row version.
		Item.TimeStamp = SpParams.TimeStampFieldValue

	End Sub

	''' <summary>
	''' Deletes by ID together with the row version the item currently holds. Item is ByVal because
	''' nothing is written back to it.
	''' </summary>
	Public Sub DelItem(ByVal Item As DocVendTestata)

		' Dichiarazione della Stored Procedure da utilizzare
		Dim SpParams As New StoredProcedureProperty("uspDelDocVendTestata", Nothing, Nothing)

		' Dichiarazione dell'elenco dei parametri del sistema
		SpParams.ParametersName = {"@" & TableField_ID, "@" & TableField_TimeStampCol}

		' Dichiarazione e popolamento dell'elenco dei valori dei parametri
		SpParams.ParametersValue = {Item.ID, Item.TimeStamp}

		' Esecuzione della Stored Procedure
		Dim MSSqlSrv As New MSSqlServer

		MSSqlSrv.ExecStoredProcedure(SpParams, _DBConn, ReturnValueType.None, 360)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Database, String.Format("Delete testata DocVend ID:{0}", Item.ID), Nothing, Nothing)

	End Sub

	''' <summary>
	''' Returns view rows as a DataTable. Fields chooses the columns, and Nothing or an empty array
	''' selects all of them. Filter and Sort are appended as SQL only when they contain more than
	''' whitespace. The key column name is passed to GetDataTable together with the query.
	''' </summary>
	Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

		Dim strSQL As String = "SELECT {0} FROM {1}"

		If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
			strSQL = String.Format(strSQL, "*", ViewName)
		Else
			strSQL = String.Format(strSQL, String.Join(",", Fields), ViewName)
		End If

		If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then
			strSQL &= " WHERE " & Filter
		End If

		If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then
			strSQL &= " ORDER BY " & Sort
		End If

		Dim MSSqlSrv As New MSSqlServer

		Dim DT As DataTable = MSSqlSrv.GetDataTable(strSQL, _DBConn, TableField_ID, 360)

		' Colonna calcolata del Totale
		If DT.Columns.Contains(TableField_Imponibile) AndAlso DT.Columns.Contains(TableField_Imposta) Then
			' Totale is a DataColumn expression, so the DataTable computes Imponibile + Imposta
			' itself for every row; Imponibile 100 and Imposta 22 give Totale 122. It is added
			' only when both source columns are present, so Fields {"Numero", "Imponibile"} yields
			' no Totale.
			DT.Columns.Add(New DataColumn(TableField_Totale, GetType(Decimal), TableField_Imponibile & " + " & TableField_Imposta))
		End If

		Return DT

	End Function

	''' <summary>
	''' Counts the filtered view rows and turns the count into a number of pages of MaxPageRows rows
	''' each. Zero rows returns 0 without dividing. With rows present, MaxPageRows must be positive,
	''' or the integer division throws.
	''' </summary>
	Public Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer
		Dim strSQL As String = "SELECT COUNT(*) FROM viewDocVendTestata"

		If Not String.IsNullOrWhiteSpace(Filter) Then
			strSQL &= " WHERE " & Filter
		End If

		' The complete SQL, including the caller's filter text, is logged at Debug level.
		Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Database, "DocVendTestate.GetPageCount: '" & strSQL & "'", Nothing, Nothing)

		Dim PageCount As Integer = 0

		Dim MSSqlSrv As New MSSqlServer

		Dim NumRows As Integer = CInt(MSSqlSrv.ExecuteScalar(strSQL, _DBConn))

		If NumRows > 0 Then

			' Integer division gives the full pages and any remainder adds one more. For example,
			' 45 rows with 20 per page gives 45 \ 20 = 2 plus 1 for the remaining 5, so 3 pages,
			' while 40 rows gives exactly 2.
			PageCount = NumRows \ MaxPageRows

			If NumRows Mod MaxPageRows <> 0 Then
				PageCount += 1
			End If

		End If

		Return PageCount

	End Function

	''' <summary>
	''' Returns the IDs of one 1-based page as strings. ROW_NUMBER numbers the filtered view rows in
	''' Sort order inside a CTE, and the outer query keeps only the page's range, ordered by that
	''' row number. Filter is appended after FROM in the inner SELECT, so it can use only view
	''' columns, not RowNum.
	''' </summary>
	Public Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As String()

		Dim IDs() As String = {}

		If String.IsNullOrEmpty(Sort) Then
			Sort = "Data DESC"	' Imposto il default qui, perchè è condizionato dal numero di pagina diverso da 1
		End If

		' ROW_NUMBER() OVER requires an ORDER BY, so Sort must never reach this point empty. It
		' should also order rows uniquely, or rows sharing a sort value may move between pages
		' from one call to the next.
		Dim strSQL As String = String.Format("SELECT IDDocVendTestata, ROW_NUMBER() OVER (ORDER BY {0}) AS RowNum FROM viewDocVendTestata", Sort)

		If Not String.IsNullOrWhiteSpace(Filter) Then
			strSQL &= " WHERE " & Filter
		End If

		' For PageNumber 3 and MaxPageRows 20, FirstRow = 20 * 2 + 1 = 41 and LastRow = 60, while
		' page 1 covers rows 1 to 20. BETWEEN includes both ends, so a full page returns exactly
		' MaxPageRows IDs and the last page may return fewer.
		Dim FirstRow As Integer = (MaxPageRows * (PageNumber - 1)) + 1
		Dim LastRow As Integer = FirstRow + MaxPageRows - 1

		strSQL = String.Format("WITH tmp AS ({0}) SELECT IDDocVendTestata FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", strSQL, FirstRow, LastRow)

		Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Database, "DocVendTestate.GetPageIDs: '" & strSQL & "'", Nothing, Nothing)

		Dim MSSqlSrv As New MSSqlServer

		' The Using block disposes the reader even when reading fails, which frees the shared
		' connection.
		Using SqlReader As SqlDataReader = MSSqlSrv.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)

			While SqlReader.Read

				ReDim Preserve IDs(IDs.GetUpperBound(0) + 1)
				IDs(IDs.GetUpperBound(0)) = SqlReader.Item(TableField_ID).ToString

			End While

		End Using

		Return IDs

	End Function


	''' <summary>
	''' Validates a header before saving and returns the first failing rule, in the order below, or
	''' OK. NumDocRequired enables the two number checks, and they run before the type check: a
	''' Tipo.Nessuno item passes CheckUniqueItemNumber and then fails with TipoObbligatorio. The two
	''' optional IDs name the generic and e-commerce billing customers, and leaving either at -1
	''' switches off its nominativo check.
	''' </summary>
	Public Function CheckItem(ByRef Item As DocVendTestata,
														NumDocRequired As Boolean,
														Optional IDClienteFattGenerico As Integer = -1,
														Optional IDClienteFattEComm As Integer = -1) As CheckItemResult

		If NumDocRequired AndAlso Item.Numero.Equals(-1L) Then
			Return CheckItemResult.NumeroDocumentoObbligatorio
		End If

		' This runs a database query on every call with NumDocRequired set. The count covers
		' documents dated from the first of January of the current year, including this document's
		' own row if it is already stored with this number.
		If NumDocRequired AndAlso Not CheckUniqueItemNumber(Item.CodTipo, Item.Numero) Then
			Return CheckItemResult.NumeroDocumentoGiaAssegnato
		End If

		If Item.CodTipo = Tipo.Nessuno Then
			Return CheckItemResult.TipoObbligatorio
		End If

		' 1/1/1900 is the empty-date value SetDefault gives DataTrasporto. Data itself defaults to
		' today, so a new item passes unless the caller set that value.
		If Item.Data = #1/1/1900# Then
			Return CheckItemResult.DataObbligatoria
		End If

		' -1 is the unset value that SetDefault gives every ID field.
		If Item.IDPV = -1 Then
			Return CheckItemResult.PuntoVenditaObbligatorio
		End If

		If Item.IDClienteFatt = -1 Then
			Return CheckItemResult.ClienteFattObbligatorio
		End If

		' A payment scheme is required for every type except Ordine, NotaCredito, ResoMerce and
		' Preventivo. A DDT or either invoice type with IDSchemaPagClienteFatt -1 therefore stops
		' here.
		If Item.CodTipo <> Tipo.Ordine AndAlso Item.CodTipo <> Tipo.NotaCredito AndAlso Item.CodTipo <> Tipo.ResoMerce AndAlso Item.CodTipo <> Tipo.Preventivo AndAlso Item.IDSchemaPagClienteFatt = -1 Then
			Return CheckItemResult.ModalitaPagamentoObbligatoria
		End If

		' Only orders compare the delivery date with the document date. A delivery date one day
		' earlier fails, while the same day passes.
		If Item.CodTipo = Tipo.Ordine And Item.DataCons < Item.Data Then
			Return CheckItemResult.DataConsErrata
		End If

		' Caso "particolare":
		' Se è un Ordine del cliente GENERICO ed il nominativo è vuoto, allora segnalo all'utente
		If Item.CodTipo = Tipo.Ordine AndAlso
		   IDClienteFattGenerico <> -1 AndAlso
		   Item.IDClienteFatt = IDClienteFattGenerico AndAlso
		   String.IsNullOrEmpty(Item.Cliente_Nominativo) Then
			Return CheckItemResult.NominativoObbligatorio
		End If

		' Caso "particolare":
		' Se è un Ordine del cliente "E-COMMERCE" ed il nominativo è vuoto, allora segnalo all'utente
		If Item.CodTipo = Tipo.Ordine AndAlso
		   IDClienteFattEComm <> -1 AndAlso
		   Item.IDClienteFatt = IDClienteFattEComm AndAlso
		   String.IsNullOrEmpty(Item.Cliente_Nominativo) Then
			Return CheckItemResult.NominativoObbligatorio
		End If

		' Verifica che il valore dell'imponibile (con 2 decimali) sia < di 9.999.999.999.999,99 (max 13 cifre intere)
		If Item.Imponibile > 9999999999999.99 Then
			Return CheckItemResult.ImponibileOltreLimite
		End If

		' Verifica che il valore dell'imposta (con 2 decimali) sia < di 9.999.999,99 (max 7 cifre intere)
		If Item.Imposta > 9999999.99 Then
			Return CheckItemResult.ImpostaOltreLimite
		End If

		Return CheckItemResult.OK

	End Function

	' Funzione che verifica se il documento di Vendita ha uno o più documenti collegati come riferimento
	' e, se ne trova almeno uno, allora imposta lo stato a "Chiuso RiferimentoDoc" e setta il FLIsDocRif.
	' In questo modo viene segnalato solo il "riferimentamento" del documento ma non il progressivo
	Public Function CheckDocRif(ByVal IDDocVendTestata As Long) As Boolean

		' The WHERE requires FLIsDocRif = 0, so only the first call for a document changes the row
		' and returns True; later calls affect no rows and return False. Together with the flag,
		' an Ordine (CodTipo 1) in state Aperto or Pronto (1, 2) moves to Evaso (3), and every
		' other type or state keeps its CodStato. These literals mirror the Tipo and Stato enums.
		Dim strSQL As String = String.Format("UPDATE DocVendTestata SET FLIsDocRif = 1, " &
																				 "CodStato = (CASE WHEN CodTipo = 1 AND CodStato IN (1,2) THEN 3 ELSE CodStato END) " &
																				 "WHERE IDDocVendTestata = {0} AND FLIsDocRif = 0",
																				 IDDocVendTestata)

		Dim MSSqlSrv As New MSSqlServer

		Return MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30) > 0

	End Function

	''' <summary>
	''' Subroutine che verifica la consistenza fra i documenti promozionati come documenti di riferimento.
	''' Le verifiche sono: QtàTrasferita sul documento di riferimento e relativo Stato oppure QtàTrasferita sul documento di trasferimento relativo
	''' </summary>
	''' <param name="IDsDocVendRif">Array di stringhe contenente gli ID dei documenti di vendita da verificare.
	''' Normalmente gli ID sono positivi (numerici), ma nel caso di documenti "trasferiti" Tipo reso o preventivo in fattura, gli ID sono negativi (+ aggiunta una costante)
	''' </param>
	Public Sub CheckDocRifConsistence(ByVal IDsDocVendRif() As String)

		' A Nothing array returns here, and an empty one skips the block below, so neither reaches
		' the database.
		If IDsDocVendRif Is Nothing Then
			Exit Sub
		End If

		' Qta IDsDocVendRif array
		Dim IDsDocVendRifLen As Integer = IDsDocVendRif.Length

		' Imposta Arrays per i documenti di Vendita da aggiornare (con IDDocVend numerico positivo)
		' e per i documenti di Trasferimento merci da aggiornare
		If Not IDsDocVendRifLen.Equals(0) Then

			Dim IDsDocVendRifToUpdate() As String = {}
			Dim IDsDocTrasfMerciTestataToUpdate() As String = {}

			' Long.Parse throws on an element that is not integer text, and that exception stops
			' the call before the procedure runs.
			For Each IDDocRif As String In IDsDocVendRif
				Dim IDDocVendRif As Long = Long.Parse(IDDocRif)
				' IDs below the offset 999000000000000000 are sales headers and pass through as
				' given. Larger ones have the offset subtracted to obtain a transfer header ID:
				' "999000000000000042" becomes "42" in the transfer list, while "17" stays in the
				' sales list.
				If IDDocVendRif < 999000000000000000 Then
					ReDim Preserve IDsDocVendRifToUpdate(IDsDocVendRifToUpdate.GetUpperBound(0) + 1)
					IDsDocVendRifToUpdate(IDsDocVendRifToUpdate.GetUpperBound(0)) = IDDocRif
				Else
					' Se è un documento di Vendita "Derivato" in quanto Trasferito, allora recupero l'ID al documento di Trasferimento
					' togliendo la costante e allo stesso tempo eseguo la Conversion da Long a String
					ReDim Preserve IDsDocTrasfMerciTestataToUpdate(IDsDocTrasfMerciTestataToUpdate.GetUpperBound(0) + 1)
					IDsDocTrasfMerciTestataToUpdate(IDsDocTrasfMerciTestataToUpdate.GetUpperBound(0)) = (IDDocVendRif - 999000000000000000).ToString
				End If
			Next

			' Alla SP vengono passati due stringhe composte dalla concatenazione degli ID per documento (Vendita o Trasferimento)
			' Quindi vengono creati nella SP due record set temporanei, uno per ogni documento (Vendita o Trasferimento)
			Dim SpParams As New StoredProcedureProperty("uspCheckDocVendRifConsistence", Nothing, Nothing)

			SpParams.ParametersName = {"@IDsDocVendTestate", "@IDsDocTrasfMerciTestata"}

			' Each list is joined with commas. An empty list becomes an empty string that is still
			' sent, so a call carrying only sales IDs passes "" for the transfers.
			SpParams.ParametersValue = {String.Join(",", IDsDocVendRifToUpdate), String.Join(",", IDsDocTrasfMerciTestataToUpdate)}

			Dim MSSqlSrv As New MSSqlServer

			MSSqlSrv.ExecStoredProcedure(SpParams, _DBConn, ReturnValueType.None, 360)

		End If

	End Sub

	''' <summary>
	''' Marks the document as exported. The update does not test the current flag, so repeated calls
	''' write the same value.
	''' </summary>
	Public Sub SetExportFlag(ByVal IDDocVendTestata As Long)

		Dim strSQL As String = String.Format("UPDATE {0} SET FLEsportato = 1 WHERE IDDocVendTestata = {1}", TableName, IDDocVendTestata)

		Dim MSSqlSrv As New MSSqlServer

		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)

	End Sub

	''' <summary>
	''' Writes 0, clearing the FLEsportaInfoFatturaPA flag that FatturaPA_SetErroreSDI,
	''' FatturaPA_SetWarningSDI and FatturaPA_SetTrasmOK set to 1.
	''' </summary>
	Public Sub SetEsportaInfoFatturaPAFlag(IDDocVendTestata As Long)
		Dim MSSqlSrv As New MSSqlServer
		Dim strSQL As String = String.Format("UPDATE {0} SET FLEsportaInfoFatturaPA = 0 WHERE IDDocVendTestata = {1}",
																					TableName, IDDocVendTestata)
		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)
	End Sub

	''' <summary>
	''' Sets the ECommEsportato flag that GetItem and DataRow2Item read back into the structure.
	''' </summary>
	Public Sub SetECommExportFlag(ByVal IDDocVendTestata As Long)
		Dim MSSqlSrv As New MSSqlServer
		Dim strSQL As String = String.Format("UPDATE {0} SET ECommEsportato = 1 WHERE IDDocVendTestata = {1}",
																					TableName, IDDocVendTestata)
		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)
	End Sub

	''' <summary>
	''' Reads only the import link from the view. This is the same value GetItem loads into
	''' IDDocVendTestataImport, fetched here without loading the whole header.
	''' </summary>
	Public Function GetIDDocImport(ByVal IDDocVendTestata As Long) As Long

		Dim strSQL As String = String.Format("SELECT IDDocVendTestataImport FROM {0} WHERE IDDocVendTestata = {1} ",
																				 ViewName, IDDocVendTestata)
		Dim MSSqlSrv As New MSSqlServer

		Return CLng(MSSqlSrv.ExecuteScalar(strSQL, _DBConn))

	End Function

	''' <summary>
	''' Looks at the row table rather than at headers. A receipt counts as invoiced as soon as any
	''' document row references its IDScontrino, whatever the type or state of that document.
	''' </summary>
	Public Function ScontrinoGiaFatturato(ByVal IDScontrino As Long) As Boolean

		Dim strSQL As String = String.Format("SELECT COUNT(*) FROM DocVendRighe WHERE IDScontrino = {0}", IDScontrino)

		Dim MSSqlSrv As New MSSqlServer

		Return CInt(MSSqlSrv.ExecuteScalar(strSQL, _DBConn)) > 0

	End Function

	''' <summary>
	''' Follows the same filter convention as ItemList and GetPageCount: a WHERE fragment on the
	''' view, ignored when blank.
	''' </summary>
	Public Function Count(Optional ByVal Filter As String = Nothing) As Integer

		Dim strSQL As String = String.Format("SELECT COUNT(*) FROM {0}", ViewName)

		If Not String.IsNullOrWhiteSpace(Filter) Then
			strSQL &= " WHERE " & Filter
		End If

		Dim MSSqlSrv As New MSSqlServer

		Return CType(MSSqlSrv.ExecuteScalar(strSQL, _DBConn), Integer)

	End Function

	''' <summary>
	''' Builds a structure from a DataRow, such as one returned by ItemList, starting from
	''' SetDefault. Fields not read here keep their defaults: the FatturaPA fields, Cliente_Cognome,
	''' Cliente_IDNazione, IDPVRitiro, ValCostiScontiSubTot, SpeseTrasportoCodIVA, TimeStamp and the
	''' view-only fields. Every column read below must exist in the row, so a table built from a
	''' narrow Fields list raises an error here.
	''' </summary>
	Public Function DataRow2Item(ByVal ItemRow As DataRow) As DocVendTestata

		Dim DocVendTestata As New DocVendTestata
		DocVendTestata.SetDefault()

		DocVendTestata.ID = CInt(ItemRow(TableField_ID))
		' Negative IDs collapse to -1, the value marking an unsaved header, so a row with ID -7
		' yields ID -1.
		If DocVendTestata.ID < 0 Then
			DocVendTestata.ID = -1
		End If

		DocVendTestata.IDPV = ItemRow(TableField_IDPV)
		DocVendTestata.IDClienteFatt = ItemRow(TableField_IDClienteFatt)

		DocVendTestata.Cliente_Nominativo = ItemRow(TableField_Cliente_Nominativo).ToString.Trim
		DocVendTestata.Cliente_PartitaIVA = ItemRow(TableField_Cliente_PartitaIVA).ToString.Trim
		DocVendTestata.Cliente_CodiceFiscale = ItemRow(TableField_Cliente_CodiceFiscale).ToString.Trim
		DocVendTestata.Cliente_Indirizzo = ItemRow(TableField_Cliente_Indirizzo).ToString.Trim
		DocVendTestata.Cliente_Citta = ItemRow(TableField_Cliente_Citta).ToString.Trim
		DocVendTestata.Cliente_Provincia = ItemRow(TableField_Cliente_Provincia).ToString.Trim
		DocVendTestata.Cliente_CAP = ItemRow(TableField_Cliente_CAP).ToString.Trim
		DocVendTestata.Cliente_IndirizzoEMail = ItemRow(TableField_Cliente_IndirizzoEMail).ToString.Trim
		DocVendTestata.Cliente_Telefono = ItemRow(TableField_Cliente_Telefono).ToString.Trim

		DocVendTestata.ClienteDest_Nominativo = ItemRow(TableField_ClienteDest_Nominativo).ToString.Trim
		DocVendTestata.ClienteDest_Indirizzo = ItemRow(TableField_ClienteDest_Indirizzo).ToString.Trim
		DocVendTestata.ClienteDest_Citta = ItemRow(TableField_ClienteDest_Citta).ToString.Trim
		DocVendTestata.ClienteDest_Provincia = ItemRow(TableField_ClienteDest_Provincia).ToString.Trim
		DocVendTestata.ClienteDest_CAP = ItemRow(TableField_ClienteDest_CAP).ToString.Trim
		DocVendTestata.ClienteDest_IndirizzoEMail = ItemRow(TableField_ClienteDest_IndirizzoEMail).ToString.Trim
		DocVendTestata.ClienteDest_Telefono = ItemRow(TableField_ClienteDest_Telefono).ToString.Trim

		DocVendTestata.IDVettore = ItemRow(TableField_IDVettore)
		DocVendTestata.IDClienteFattDest = ItemRow(TableField_IDClienteFattDest)
		DocVendTestata.IDSchemaPagClienteFatt = ItemRow(TableField_IDSchemaPagClienteFatt)

		DocVendTestata.CodTipo = CType(ItemRow(TableField_CodTipo), Tipo)

		DocVendTestata.CodAspettoBeni = CType(ItemRow(TableField_CodAspettoBeni), AspettoBeni)
		DocVendTestata.CodTipoPorto = CType(ItemRow(TableField_CodTipoPorto), Porto)
		DocVendTestata.CodTipoTrasporto = CType(ItemRow(TableField_CodTipoTrasporto), TipoTrasporto)
		DocVendTestata.DataTrasporto = ItemRow(TableField_DataTrasporto)
		DocVendTestata.CausaleTrasporto = ItemRow(TableField_CausaleTrasporto).ToString.Trim

		DocVendTestata.Numero = ItemRow("Numero")
		' Negative numbers likewise become -1. AddItem treats that value as a number to read back
		' after insert, and CheckItem treats it as missing when a number is required.
		If DocVendTestata.Numero < 0 Then
			DocVendTestata.Numero = -1
		End If

		' Suffisso is kept untrimmed here, whereas GetItem trims it.
		DocVendTestata.Suffisso = ItemRow("Suffisso").ToString
		DocVendTestata.Data = ItemRow("Data")
		DocVendTestata.DataCons = ItemRow(TableField_DataConsegna)

		DocVendTestata.CodStato = CType(ItemRow(TableField_CodStato), Stato)

		DocVendTestata.SubTotCostoAggVal = ItemRow(TableField_SubTotCostoAggVal)
		DocVendTestata.SubTotCostoAggPerc = ItemRow(TableField_SubTotCostoAggPerc)
		DocVendTestata.SubTotScontoVal = ItemRow(TableField_SubTotScontoVal)
		DocVendTestata.SubTotScontoPerc = ItemRow(TableField_SubTotScontoPerc)
		DocVendTestata.SpeseTrasportoVal = ItemRow(TableField_SpeseTrasportoVal)
		DocVendTestata.SpeseTrasportoPerc = ItemRow(TableField_SpeseTrasportoPerc)
		DocVendTestata.SpeseTrasportoIVA = ItemRow(TableField_SpeseTrasportoIVA)

		DocVendTestata.Imponibile = ItemRow("Imponibile")
		DocVendTestata.Imposta = ItemRow("Imposta")
		DocVendTestata.Acconto = ItemRow("Acconto")
		DocVendTestata.Peso = ItemRow(TableField_Peso)
		DocVendTestata.NumColli = ItemRow(TableField_NumColli)
		DocVendTestata.IsDocRif = ItemRow(TableField_FLIsDocRif)
		DocVendTestata.Esportato = ItemRow(TableField_FLEsportato)
		DocVendTestata.Pagato = ItemRow(TableField_CodPagato)

		DocVendTestata.ECommEsportato = ItemRow(TableField_ECommEsportato)
		DocVendTestata.ECommIDOrdine = ItemRow(TableField_ECommIDOrdine).ToString.Trim
		DocVendTestata.ECommIDCarrello = ItemRow(TableField_ECommIDCarrello).ToString.Trim
		DocVendTestata.ECommTrackingCode = ItemRow(TableField_ECommTrackingCode).ToString.Trim

		DocVendTestata.Nota = ItemRow("Nota").ToString().Trim()

		Return DocVendTestata

	End Function

	''' <summary>
	''' Runs the VAT breakdown procedure for one header and copies its result set into a new
	''' DataTable. DataTable.Load reads the reader to the end, and the columns are whatever the
	''' procedure returns.
	''' </summary>
	Public Function GetCastellettoIVA(ByVal IDDocVendTestata As Long) As DataTable

		Dim SpParams As New StoredProcedureProperty("uspGetDocVendCastellettoIVA", Nothing, Nothing)

		SpParams.ParametersName = {"@" & TableField_ID}

		SpParams.ParametersValue = {IDDocVendTestata}

		Dim MSSqlSrv As New MSSqlServer

		Dim SqlReader As SqlDataReader = MSSqlSrv.ExecStoredProcedure(SpParams, _DBConn, ReturnValueType.IDataReader, 360)

		Dim DT As New DataTable
		DT.Load(SqlReader)

		Return DT

	End Function

	''' <summary>
	''' Loads the referenced-document list for one header the same way, through a procedure result
	''' copied with DataTable.Load.
	''' </summary>
	Public Function ItemListDocRif(ByVal IDDocVendTestata As Long) As DataTable

		Dim SpParams As New StoredProcedureProperty("uspGetElencoDocVendRif", Nothing, Nothing)

		SpParams.ParametersName = {"@" & TableField_ID}

		SpParams.ParametersValue = {IDDocVendTestata}

		Dim MSSqlSrv As New MSSqlServer

		Dim SqlReader As SqlDataReader = MSSqlSrv.ExecStoredProcedure(SpParams, _DBConn, ReturnValueType.IDataReader, 360)

		Dim DT As New DataTable
		DT.Load(SqlReader)

		Return DT

	End Function

	''' <summary>
	''' Queues a document for transmission again: the state becomes DaTrasmettere (999), and the
	''' notes, both progressives and the SDI identifier are cleared, so nothing from an earlier
	''' attempt remains. Placeholder {0} is the ID in the WHERE and {1} is the state in the SET,
	''' matching the argument order below.
	''' </summary>
	Public Sub FatturaPA_ImpostaDaTrasmettere(ByVal IDDocVendTestata As Long)

		Dim MSSqlSrv As New MSSqlServer
		Dim strSQL As String = "UPDATE DocVendTestata SET FatturaPA_CodStatoTrasm = {1}, FatturaPA_NoteTrasm = '', FatturaPA_ProgressivoInvio = '', FatturaPA_ProgressivoPortale = '', FatturaPA_IdentificativoSDI = '' WHERE IDDocVendTestata = {0}"
		strSQL = String.Format(strSQL, IDDocVendTestata, DocVendTestate.FatturaPA_StatoTrasm.DaTrasmettere.ToString("D"))
		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)

	End Sub

	''' <summary>
	''' Records a transmission attempt by setting the state and the sending progressive and clearing
	''' the notes. The portal progressive and SDI identifier stay as they were.
	''' </summary>
	Public Sub FatturaPA_SetInfoTrasmissione(ByVal IDDocVendTestata As Long, ByVal CodStatoTrasm As FatturaPA_StatoTrasm, ByVal ProgressivoInvio As String)

		Dim MSSqlSrv As New MSSqlServer
		Dim strSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_CodStatoTrasm = {1}, FatturaPA_ProgressivoInvio = '{2}', FatturaPA_NoteTrasm = '' WHERE IDDocVendTestata = {0}",
																				 IDDocVendTestata, CodStatoTrasm.ToString("D"), If(ProgressivoInvio, "").Replace("'", "''"))
		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)

	End Sub

	''' <summary>
	''' Marks a validation failure with state Errore (2) and a message, and a null or empty
	''' description is replaced by the default text. Unlike the SDI outcome methods, it leaves
	''' FLEsportaInfoFatturaPA and the SDI identifier untouched.
	''' </summary>
	Public Sub FatturaPA_SetErroreValidazione(ByVal IDDocVendTestata As Long, Optional ByVal DescrErrore As String = Nothing)

		If String.IsNullOrEmpty(DescrErrore) Then
			DescrErrore = "Errore Validazione File XML"
		End If

		Dim MSSqlSrv As New MSSqlServer
		Dim strSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_CodStatoTrasm = {1}, FatturaPA_NoteTrasm = '{2}' WHERE IDDocVendTestata = {0}",
																				 IDDocVendTestata, FatturaPA_StatoTrasm.Errore.ToString("D"), DescrErrore.Replace("'", "''"))
		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)

	End Sub

	''' <summary>
	''' Finds a header by its portal progressive. It returns 0, not the -1 used by GetItemID, both
	''' when nothing matches and when the value is DBNull, so callers must test for 0.
	''' </summary>
	Public Function FatturaPA_GetItemID(ProgressivoPortale As String) As Long
		Dim MSSqlSrv As New MSSqlServer
		Dim strSQL As String = String.Format("SELECT IDDocVendTestata FROM viewDocVendTestata WHERE FatturaPA_ProgressivoPortale = '{0}'", If(ProgressivoPortale, "").Replace("'", "''"))
		Dim obj As Object = MSSqlSrv.ExecuteScalar(strSQL, _DBConn)
		Dim IDDocVendTestata As Long = 0
		If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
			IDDocVendTestata = CLng(obj)
		End If
		Return IDDocVendTestata
	End Function

	''' <summary>
	''' Stores the portal progressive that FatturaPA_GetItemID later searches on. A Nothing value is
	''' stored as an empty string.
	''' </summary>
	Public Sub FatturaPA_SetInfoPortale(ByVal IDDocVendTestata As Long, ByVal ProgressivoPortale As String)
		Dim MSSqlSrv As New MSSqlServer
		Dim strSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_ProgressivoPortale = '{1}' WHERE IDDocVendTestata = {0}", IDDocVendTestata, If(ProgressivoPortale, "").Replace("'", "''"))
		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)
	End Sub

	''' <summary>
	''' The three SDI outcome methods run the same update and differ only in the state written:
	''' Errore (2) here, Warning (3) and OK (1) below. Each stores the SDI identifier and the notes
	''' and sets FLEsportaInfoFatturaPA to 1. NoteTrasm has Replace called on it directly, so it
	''' must not be Nothing, while IdentificativoSDI falls back to an empty string.
	''' </summary>
	Public Sub FatturaPA_SetErroreSDI(ByVal IDDocVendTestata As Long, ByVal IdentificativoSDI As String, ByVal NoteTrasm As String)
		Dim MSSqlSrv As New MSSqlServer
		Dim strSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3}, FLEsportaInfoFatturaPA = 1 WHERE IDDocVendTestata = {0}", IDDocVendTestata, If(IdentificativoSDI, "").Replace("'", "''"), NoteTrasm.Replace("'", "''"), FatturaPA_StatoTrasm.Errore.ToString("D"))
		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)
	End Sub

	''' <summary>
	''' Same update as FatturaPA_SetErroreSDI, writing state Warning (3).
	''' </summary>
	Public Sub FatturaPA_SetWarningSDI(ByVal IDDocVendTestata As Long, ByVal IdentificativoSDI As String, ByVal NoteTrasm As String)
		Dim MSSqlSrv As New MSSqlServer
		Dim strSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3}, FLEsportaInfoFatturaPA = 1 WHERE IDDocVendTestata = {0}", IDDocVendTestata, If(IdentificativoSDI, "").Replace("'", "''"), NoteTrasm.Replace("'", "''"), FatturaPA_StatoTrasm.Warning.ToString("D"))
		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)
	End Sub

	''' <summary>
	''' Same update as FatturaPA_SetErroreSDI, writing state OK (1).
	''' </summary>
	Public Sub FatturaPA_SetTrasmOK(ByVal IDDocVendTestata As Long, ByVal IdentificativoSDI As String, ByVal NoteTrasm As String)
		Dim MSSqlSrv As New MSSqlServer
		Dim strSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3}, FLEsportaInfoFatturaPA = 1 WHERE IDDocVendTestata = {0}", IDDocVendTestata, If(IdentificativoSDI, "").Replace("'", "''"), NoteTrasm.Replace("'", "''"), FatturaPA_StatoTrasm.OK.ToString("D"))
		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)
	End Sub

	''' <summary>
	''' Overwrites the FatturaPA state fields and the billing-customer snapshot in one statement.
	''' ProgressivoInvio, the VAT number, the fiscal code and the destination fields are left
	''' untouched. Every string parameter has its quotes doubled and is trimmed, so none may be
	''' Nothing. The enums are written as their numeric values and the two nation IDs as plain
	''' integers.
	''' </summary>
	Public Sub FatturaPA_UpdateInfo(ByVal IDDocVendTestata As Long,
																	ByVal FatturaPA_CodStatoTrasm As FatturaPA_StatoTrasm,
																	ByVal FatturaPA_ProgressivoPortale As String,
																	ByVal FatturaPA_IdentificativoSDI As String,
																	ByVal FatturaPA_NoteTrasm As String,
																	ByVal Cliente_Nominativo As String,
																	ByVal Cliente_Cognome As String,
																	ByVal Cliente_Indirizzo As String,
																	ByVal Cliente_Citta As String,
																	ByVal Cliente_Provincia As String,
																	ByVal Cliente_CAP As String,
																	ByVal Cliente_IDNazione As Integer,
																	ByVal Cliente_IndirizzoEMail As String,
																	ByVal Cliente_Telefono As String,
																	ByVal Cliente_FatturaPA_CodTipo As TPAnag.ClientiFatt.FatturaPA_Tipo,
																	ByVal Cliente_FatturaPA_IDNazione As Integer,
																	ByVal Cliente_FatturaPA_Codice As String,
																	ByVal Cliente_FatturaPA_CodEsigibilitaIVA As TPAnag.ClientiFatt.FatturaPA_EsigibilitaIVA,
																	ByVal Cliente_FatturaPA_IndirizzoPEC As String)

		Dim strSQL As String = "UPDATE DocVendTestata " &
														"SET FatturaPA_CodStatoTrasm = {1}, FatturaPA_ProgressivoPortale = '{2}', FatturaPA_IdentificativoSDI = '{3}', " &
														"FatturaPA_NoteTrasm = '{4}', " &
														"Cliente_Nominativo = '{5}', Cliente_Cognome = '{6}', Cliente_Indirizzo = '{7}', Cliente_Citta = '{8}', " &
														"Cliente_Provincia = '{9}', Cliente_CAP = '{10}', Cliente_IDNazione = {11}, Cliente_IndirizzoEMail = '{12}', " &
														"Cliente_Telefono = '{13}', Cliente_FatturaPA_CodTipo = {14}, Cliente_FatturaPA_IDNazione = {15}, " &
														"Cliente_FatturaPA_Codice = '{16}', Cliente_FatturaPA_CodEsigibilitaIVA = {17}, Cliente_FatturaPA_IndirizzoPEC = '{18}' " &
														"WHERE IDDocVendTestata = {0}"

		' {0} is the ID in the WHERE, and {1} to {18} follow the SET list in the order of the
		' arguments below. Adding a column in the middle means renumbering every later placeholder
		' and keeping the arguments in step.
		strSQL = String.Format(strSQL, IDDocVendTestata, FatturaPA_CodStatoTrasm.ToString("D"), FatturaPA_ProgressivoPortale.Replace("'", "''").Trim, FatturaPA_IdentificativoSDI.Replace("'", "''").Trim,
													 FatturaPA_NoteTrasm.Replace("'", "''").Trim,
													 Cliente_Nominativo.Replace("'", "''").Trim, Cliente_Cognome.Replace("'", "''").Trim,
													 Cliente_Indirizzo.Replace("'", "''").Trim, Cliente_Citta.Replace("'", "''").Trim,
													 Cliente_Provincia.Replace("'", "''").Trim, Cliente_CAP.Replace("'", "''").Trim, Cliente_IDNazione, Cliente_IndirizzoEMail.Replace("'", "''").Trim, Cliente_Telefono.Replace("'", "''").Trim,
													 Cliente_FatturaPA_CodTipo.ToString("D"), Cliente_FatturaPA_IDNazione, Cliente_FatturaPA_Codice.Replace("'", "''").Trim, Cliente_FatturaPA_CodEsigibilitaIVA.ToString("D"),
													 Cliente_FatturaPA_IndirizzoPEC.Replace("'", "''").Trim)

		Dim MSSqlSrv As New MSSqlServer
		MSSqlSrv.ExecuteNonQuery(strSQL, _DBConn, 30)

	End Sub

	''' <summary>
	''' Stored as a Short in CodAspettoBeni; SetDefault chooses Vista.
	''' </summary>
	Public Enum AspettoBeni As Short
		Nessuno = 0
		Vista = 1
		Scatole = 2
		Cartoni = 3
	End Enum

	''' <summary>
	''' These numeric values are what the FatturaPA methods write into FatturaPA_CodStatoTrasm.
	''' SetDefault starts a new item at NonTrasmessa (997), and FatturaPA_ImpostaDaTrasmettere sets
	''' DaTrasmettere (999).
	''' </summary>
	Public Enum FatturaPA_StatoTrasm As Short
		Nessuno = 0
		OK = 1
		Errore = 2
		Warning = 3
		NonTrasmissibile = 996
		NonTrasmessa = 997
		Trasmesso = 998
		DaTrasmettere = 999
	End Enum

	''' <summary>
	''' Porto has no zero member, so SetDefault picks Franco. A zero read from the database is kept
	''' as an unnamed value by CType.
	''' </summary>
	Public Enum Porto As Short
		Franco = 1
		Assegnato = 2
	End Enum
	''' <summary>
	''' The SQL in CheckDocRif uses the literals 1, 2 and 3 for Aperto, Pronto and Evaso, so
	''' renumbering these members would change its effect.
	''' </summary>
	Public Enum Stato As Short
		Nessuno = 0
		Aperto = 1
		Pronto = 2
		Evaso = 3
		Annullato = 4
		Chiuso_NonRitirato = 5
	End Enum

	''' <summary>
	''' These numbers also appear as literals inside SQL strings in this class (2, 3 and 4 in the
	''' lookups and numbering checks, 1 in CheckDocRif), so they must match the stored CodTipo
	''' values.
	''' </summary>
	Public Enum Tipo As Short
		Nessuno = 0
		Ordine = 1
		DDT = 2
		FatturaAcc = 3
		FatturaDiff = 4
		NotaCredito = 5
		ResoMerce = 6
		Preventivo = 7
	End Enum

	''' <summary>
	''' TipoTrasporto has no zero member; SetDefault selects Destinatario.
	''' </summary>
	Public Enum TipoTrasporto As Short
		Mittente = 1
		Destinatario = 2
		Vettore = 3
	End Enum

	' Struttura dati del record MSSQL

	Public Structure DocVendTestata

		''' <summary>
		''' -1 marks an unsaved header, and AddItem replaces it with the value returned by the
		''' insert procedure.
		''' </summary>
		Public ID As Long								' Campo IDENTITY

		' TP
		Public IDPV As Integer
		Public IDClienteFatt As Integer

		' FatturaPA
		Public FatturaPA_CodStatoTrasm As FatturaPA_StatoTrasm
		Public FatturaPA_NoteTrasm As String
		Public FatturaPA_ProgressivoInvio As String ' BigInt (in formato String per comodità)
		Public FatturaPA_ProgressivoPortale As String ' (gestito via Codice Tipo Documento ed Anno; Es. 1F2019). 
		Public FatturaPA_IdentificativoSDI As String

		' Campi del Cliente Fatturazione
		Public Cliente_Nominativo As String
		Public Cliente_Cognome As String
		Public Cliente_PartitaIVA As String
		Public Cliente_CodiceFiscale As String
		Public Cliente_Indirizzo As String
		Public Cliente_Citta As String
		Public Cliente_Provincia As String
		Public Cliente_CAP As String
		Public Cliente_IDNazione As Integer
		Public Cliente_IndirizzoEMail As String
		Public Cliente_Telefono As String

		' Campi 'speciali' FatturaPA del cliente fatturazione
		Public Cliente_FatturaPA_CodTipo As TPAnag.ClientiFatt.FatturaPA_Tipo
		Public Cliente_FatturaPA_IDNazione As Integer
		Public Cliente_FatturaPA_Codice As String
		Public Cliente_FatturaPA_CodEsigibilitaIVA As TPAnag.ClientiFatt.FatturaPA_EsigibilitaIVA

		Public Cliente_FatturaPA_IndirizzoPEC As String

		' Campi Cliente Fatturazione "Destinazione" (default = stesso del Cliente Fatturazione
		Public ClienteDest_Nominativo As String
		Public ClienteDest_Indirizzo As String
		Public ClienteDest_Citta As String
		Public ClienteDest_Provincia As String
		Public ClienteDest_CAP As String
		Public ClienteDest_IndirizzoEMail As String
		Public ClienteDest_Telefono As String

		Public IDVettore As Integer
		Public IDClienteFattDest As Integer
		Public IDSchemaPagClienteFatt As Integer
		Public IDPVRitiro As Integer

		' Dati di testata
		Public CodTipo As Tipo
		Public CodAspettoBeni As AspettoBeni
		Public CodTipoPorto As Porto
		Public CodTipoTrasporto As TipoTrasporto
		Public DataTrasporto As Date
		Public CausaleTrasporto As String

		''' <summary>
		''' -1 means no number yet. If it is still -1 after insertion, AddItem reads the stored
		''' number back.
		''' </summary>
		Public Numero As Long
		''' <summary>
		''' Suffisso is kept apart from Numero and matched exactly by the GetItemID overload that
		''' takes it.
		''' </summary>
		Public Suffisso As String

		''' <summary>
		''' SetDefault sets Data to today, and CheckItem rejects 1/1/1900 as a missing date.
		''' </summary>
		Public Data As Date
		Public DataCons As Date

		Public CodStato As Stato

		' Costi e Riduzioni (a livello testata)
		Public SubTotCostoAggVal As Decimal
		Public SubTotCostoAggPerc As Decimal
		Public SubTotScontoVal As Decimal				' Sconto di Testata
		Public SubTotScontoPerc As Decimal			' Sconto di Testata
		Public ValCostiScontiSubTot As Decimal	' Non è salvato su DB ma è la somma dei precedenti campi (utile per l'utilizzo in pagine di Web)
		Public SpeseTrasportoVal As Decimal
		Public SpeseTrasportoPerc As Decimal
		Public SpeseTrasportoIVA As Decimal
		Public SpeseTrasportoCodIVA As String

		' Totali
		Public Imponibile As Decimal
		Public Imposta As Decimal
		Public Acconto As Decimal

		Public Peso As Decimal
		Public NumColli As Integer
		Public IsDocRif As Boolean
		Public Esportato As Boolean

		Public ECommEsportato As Boolean
		Public ECommIDOrdine As String
		Public ECommIDCarrello As String
		Public ECommTrackingCode As String

		Public Nota As String

		''' <summary>
		''' Opaque row version, Nothing until AddItem or GetItem fills it. UpdItem sends it as the
		''' original value and replaces it with the new one, and DelItem sends it with the ID.
		''' </summary>
		Public TimeStamp As Object

		''' <summary>
		''' Stored in CodPagato. SetDefault does not assign it, so a freshly reset item holds 0.
		''' </summary>
		Public Pagato As Short

		' Campi calcolati/aggiornati da relazione con tabelle esterne
		Public CodPV As String
		Public CodClienteFatt As String
		Public CodVettore As String
		Public CodClienteFattModPag As String	' Codice ModalitàPag Cliente in Fattura
		Public IDDocVendTestataImport As Long
		''' <summary>
		''' Referenced document IDs kept as text. GetItem fills it from the pipe-separated view
		''' column, and SetDefault makes it an empty array rather than Nothing.
		''' </summary>
		Public IDsDocRif() As String

		' Campi in viste
		Public DescrTipo As String

		Public Cliente_SiglaNazione As String
		Public FatturaPA_DescrStatoTrasm As String
		Public Cliente_FatturaPA_SiglaNazione As String

		Public CodPVRitiro As String
		Public DescrPVRitiro As String

		''' <summary>
		''' Resets every field to the values the rest of the class treats as unset: -1 for IDs and
		''' Numero, String.Empty for text, 1/1/1900 for DataTrasporto and today for Data and
		''' DataCons. A structure created with New has Nothing strings and zero IDs, which is why
		''' GetItem and DataRow2Item call this first. Esportato and Pagato are not assigned here and
		''' keep False and 0.
		''' </summary>
		Public Sub SetDefault()

			ID = -1

			' TP
			IDPV = -1
			IDClienteFatt = -1

			' FatturaPA
			FatturaPA_CodStatoTrasm = FatturaPA_StatoTrasm.NonTrasmessa
			FatturaPA_NoteTrasm = String.Empty
			FatturaPA_ProgressivoInvio = String.Empty
			FatturaPA_ProgressivoPortale = String.Empty
			FatturaPA_IdentificativoSDI = String.Empty

			' Campi del Cliente Fatturazione
			Cliente_Nominativo = String.Empty
			Cliente_Cognome = String.Empty
			Cliente_PartitaIVA = String.Empty
			Cliente_CodiceFiscale = String.Empty
			Cliente_Indirizzo = String.Empty
			Cliente_Citta = String.Empty
			Cliente_Provincia = String.Empty
			Cliente_CAP = String.Empty
			Cliente_IDNazione = -1
			Cliente_IndirizzoEMail = String.Empty
			Cliente_Telefono = String.Empty

			' Campi Cliente Fatturazione Destinazione
			ClienteDest_Nominativo = String.Empty
			ClienteDest_Indirizzo = String.Empty
			ClienteDest_Citta = String.Empty
			ClienteDest_Provincia = String.Empty
			ClienteDest_CAP = String.Empty
			ClienteDest_IndirizzoEMail = String.Empty
			ClienteDest_Telefono = String.Empty

			' Campi 'speciali' FatturaPA del cliente fatturazione
			Cliente_FatturaPA_CodTipo = TPAnag.ClientiFatt.FatturaPA_Tipo.NonSpecificato
			Cliente_FatturaPA_IDNazione = -1
			Cliente_FatturaPA_Codice = String.Empty
			Cliente_FatturaPA_CodEsigibilitaIVA = TPAnag.ClientiFatt.FatturaPA_EsigibilitaIVA.NonSpecificato
			Cliente_FatturaPA_IndirizzoPEC = String.Empty

			' Altra parte dei Dati TP
			IDVettore = -1
			IDClienteFattDest = -1
			IDSchemaPagClienteFatt = -1
			IDPVRitiro = -1

			' Dati di testata
			CodTipo = Tipo.Nessuno
			' A new item defaults to Vista, Franco and Destinatario rather than to any Nessuno
			' value.
			CodAspettoBeni = AspettoBeni.Vista
			CodTipoPorto = Porto.Franco
			CodTipoTrasporto = TipoTrasporto.Destinatario
			DataTrasporto = #1/1/1900#
			CausaleTrasporto = String.Empty

			Numero = -1
			Suffisso = String.Empty

			Data = Now.Date
			DataCons = Now.Date

			CodStato = Stato.Nessuno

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
			Acconto = 0

			Peso = 0
			' A new item counts as one package, while Peso starts at 0.
			NumColli = 1
			IsDocRif = False

			Nota = String.Empty

			ECommEsportato = False
			ECommIDOrdine = String.Empty
			ECommIDCarrello = String.Empty
			ECommTrackingCode = String.Empty

			TimeStamp = Nothing

			CodPV = String.Empty
			CodClienteFatt = String.Empty
			CodVettore = String.Empty
			CodClienteFattModPag = String.Empty
			IDDocVendTestataImport = -1L
			' ReDim with -1 creates a zero-length array, so code can read IDsDocRif.Length without
			' first checking for Nothing.
			ReDim IDsDocRif(-1)

			DescrTipo = String.Empty

			Cliente_SiglaNazione = String.Empty
			FatturaPA_DescrStatoTrasm = String.Empty
			Cliente_FatturaPA_SiglaNazione = String.Empty

			CodPVRitiro = String.Empty
			DescrPVRitiro = String.Empty

		End Sub

	End Structure

#Region " IDisposable Support "

	''' <summary>
	''' Becomes True after the first Dispose call, so later calls skip the cleanup.
	''' </summary>
	Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				' The connection is closed, disposed and cleared only when its state is Open; in
				' any other state the field is left as it is.
				If _DBConn.State = ConnectionState.Open Then
					_DBConn.Close()
					_DBConn.Dispose()
					_DBConn = Nothing
				End If
			End If
		End If
		' Set outside the disposing test, so a call with disposing False also marks the instance
		' as disposed.
		Me.disposedValue = True
	End Sub

	' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
	Public Sub Dispose() Implements IDisposable.Dispose
		' NON modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

#End Region


	''' <summary>
	''' Opens the connection at construction and keeps it open for the object's whole life, and
	''' every method runs on it. The instance should therefore be created close to where it is used
	''' and disposed afterwards, for example in a Using block. The two numeric arguments are passed
	''' to OpenDBConn as they are.
	''' </summary>
	Public Sub New(ByVal DBParams As DBParameters)

		Dim MyMSSqlSrv As New MSSqlServer

		_DBConn = MyMSSqlSrv.OpenDBConn(DBParams, 400, 120)

	End Sub

End Class
