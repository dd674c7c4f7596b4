Imports TPCommonDB
Imports TPCommonDB.MSSqlServer
Imports TPCommon
Imports System.Data.SqlClient
Imports System.IO

Public Class DocProdRighe
	Implements IDisposable

	''' <summary>
	''' Shared by every database method; it stays Nothing until the parameterized constructor or
	''' InitDBConn opens it, so calls made before then have no connection to use.
	''' </summary>
	Private _DBConn As SqlConnection = Nothing

	Public Const TableName As String = "DocProdRighe"
#Region "vista che compone i dati della riga di distinta base"
	''' <summary>
	''' GetItem and ItemList read from this view, while Count and ClearAllRows work on the table
	''' itself, so a filter passed to Count can only use the table's own columns.
	''' </summary>
	Public Const ViewName As String = "viewDocProdRighe"
#End Region

	''' <summary>
	''' Each of these names is used both as a column name and, prefixed with "@", as a stored
	''' procedure parameter name, so renaming one changes both.
	''' </summary>
	Public Const TableField_IDDocProdTestata As String = "IDDocProdTestata"
	Public Const TableField_NumRiga As String = "NumRiga"
	Public Const TableField_CodTipo As String = "CodTipo"
	Public Const TableField_IDArt As String = "IDArt"
	Public Const TableField_CodArt As String = "CodArt"
	Public Const TableField_DescrArt As String = "DescrArt"
	Public Const TableField_IDUnitaMisuraArt As String = "IDUnitaMisuraArt"
	Public Const TableField_QuantitaArt As String = "QuantitaArt"
	Public Const TableField_QtaMisuraArt As String = "QtaMisuraArt"
	Public Const TableField_CostoArt As String = "CostoArt"
	Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
	Public Const TableField_Imponibile As String = "Imponibile"
	Public Const TableField_Imposta As String = "Imposta"
	Public Const TableField_IDArtDistintaBase As String = "IDArtDistintaBase"
	Public Const TableField_TempoOperatore As String = "TempoOperatore"
	Public Const TableField_IDCompDistintaBase As String = "IDCompDistintaBase"
	Public Const TableField_CodCompDistintaBase As String = "CodCompDistintaBase"
	Public Const TableField_DescrCompDistintaBase As String = "DescrCompDistintaBase"
	Public Const TableField_IDUnitaMisuraCompDistinaBase As String = "IDUnitaMisuraCompDistinaBase"
	Public Const TableField_QuantitaCompDistintaBase As String = "QuantitaCompDistintaBase"
	Public Const TableField_Nota As String = "Nota"
	Public Const TableField_TimeStampCol As String = "TimeStampCol"

	''' <summary>
	''' This column is not stored; ItemList adds it as a computed column.
	''' </summary>
	Public Const TableField_Totale As String = "Totale"

	''' <summary>
	''' None of these columns is among the stored procedure parameters; the two SiglaUM columns are
	''' filled by Item2DataRow from a unit-of-measure lookup table.
	''' </summary>
	Public Const TableField_CodArtDistintaBase As String = "CodArtDistintaBase"
	Public Const TableField_DescrEstesaArtDistintaBase As String = "DescrEstesaArtDistintaBase"
	Public Const TableField_SiglaUMArt As String = "SiglaUMArt"
	Public Const TableField_SiglaUMCompDistintaBase As String = "SiglaUMCompDistintaBase"
	Public Const TableField_CodTipoTestata As String = "CodTipoTestata"
	Public Const TableField_CodTipoUtilizoCompDistintaBase As String = "CodTipoUtilizoCompDistintaBase"

	''' <summary>
	''' Header captions for displaying the columns; those built with vbNewLine split the header
	''' across two lines.
	''' </summary>
	Public Const CaptionField_CodArt As String = "Codice"
	Public Const CaptionField_DescrArt As String = "Descrizione"
	Public Const CaptionField_SiglaUMArt As String = "U.M."
	Public Const CaptionField_QuantitaArt As String = "Quantità"
	Public Const CaptionField_QtaMisuraArt As String = "Q.tà Misura"
	Public Const CaptionField_AliquotaIVA As String = "Aliquota" & vbNewLine & "I.V.A."
	Public Const CaptionField_CostoArt As String = "Costo"

	Public Const CaptionField_CodCompDistintaBase As String = "Codice"
	Public Const CaptionField_DescrCompDistintaBase As String = "Descrizione"
	Public Const CaptionField_SiglaUMCompDistintaBase As String = "U.M."
	Public Const CaptionField_QuantitaCompDistintaBase As String = "Quantità"

	Public Const CaptionField_Imponibile As String = "Imponibile"
	Public Const CaptionField_Imposta As String = "Imposta"
	Public Const CaptionField_Totale As String = "Totale"

	Public Const CaptionField_DescrEstesaArtDistintaBase As String = "Distinta Base"
	Public Const CaptionField_TempoOperatore As String = "Tempo (min.)" & vbNewLine & "Operatore"

	''' <summary>
	''' Stored as the numeric string of the value, so Articolo is sent as "1" and Nota as "3".
	''' </summary>
	Public Enum Tipo As Short
		Articolo = 1
		Nota = 3
	End Enum

	''' <summary>
	''' Opens the connection in the same way as the parameterized constructor; an instance built
	''' with the parameterless constructor needs this call before any database method.
	''' </summary>
	Public Sub InitDBConn(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)

		Dim objCommonDB As TPCommonDB.MSSqlServer = New TPCommonDB.MSSqlServer

		_DBConn = objCommonDB.OpenDBConn(DBParams, 400, 120)

	End Sub

	Public Sub AddItem(ByRef Item As DocProdRiga)

		' The second argument names the timestamp parameter; after execution its value is read
		' back through TimeStampFieldValue.
		Dim objSProp As StoredProcedureProperty = New StoredProcedureProperty("uspInsDocProdRighe", "@" & TableField_TimeStampCol, Nothing)

		' Names and values are paired by position, so a new field must go at the same index in
		' both arrays; the trailing Nothing value fills the timestamp slot.
		objSProp.ParametersName = New String() {"@" & TableField_IDDocProdTestata, "@" & TableField_NumRiga, "@" & TableField_CodTipo,
												"@" & TableField_IDArt, "@" & TableField_CodArt, "@" & TableField_DescrArt,
												"@" & TableField_IDUnitaMisuraArt, "@" & TableField_QuantitaArt, "@" & TableField_QtaMisuraArt,
												"@" & TableField_CostoArt, "@" & TableField_AliquotaIVA, "@" & TableField_Imponibile,
												"@" & TableField_Imposta, "@" & TableField_IDArtDistintaBase, "@" & TableField_TempoOperatore,
												"@" & TableField_IDCompDistintaBase, "@" & TableField_CodCompDistintaBase,
												"@" & TableField_DescrCompDistintaBase, "@" & TableField_IDUnitaMisuraCompDistinaBase,
												"@" & TableField_QuantitaCompDistintaBase, "@" & TableField_Nota,
												"@" & TableField_TimeStampCol}
		' ToString("D") sends the enum as its number in text, e.g. Tipo.Nota becomes "3".
		objSProp.ParametersValue = New Object() {Item.IDDocProdTestata, Item.NumRiga, Item.CodTipo.ToString("D"),
												Item.IDArt, Item.CodArt, Item.DescrArt,
												Item.IDUnitaMisuraArt, Item.QuantitaArt, Item.QtaMisuraArt,
												Item.CostoArt, Item.AliquotaIVA, Item.Imponibile,
												Item.Imposta, Item.IDArtDistintaBase, Item.TempoOperatore,
												Item.IDCompDistintaBase, Item.CodCompDistintaBase,
												Item.DescrCompDistintaBase, Item.IDUnitaMisuraCompDistinaBase,
												Item.QuantitaCompDistintaBase, Item.Nota, Nothing}

		Dim objCommonDB As MSSqlServer = New MSSqlServer()
		objCommonDB.ExecStoredProcedure(objSProp, _DBConn, ReturnValueType.None, 360)

		' The "#,##0" and "#,##0.000" formats follow the current culture, e.g. a QtaMisuraArt of
		' 2.5 is logged as "2.500" under an English culture.
		Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.File, String.Format("Save riga Prod IDDocProdTestata:{0} NumRiga:{1} CodTipo:{2} IDArt:{3} Quantita:{4:#,##0} QtaMisura:{5:#,##0.000} Costo:{6:#,##0.000} IDArtDistintaBase:{7} IDCompDistinaBase:{8} IDUnitaMisuraCompDistinaBase:{9} QuantitaCompDistintaBase:{10:#,##0.000}",
																			 Item.IDDocProdTestata, Item.NumRiga, Item.CodTipo.ToString("D"),
																			 Item.IDArt, Item.QuantitaArt, Item.QtaMisuraArt, Item.CostoArt,
																			 Item.IDArtDistintaBase, Item.IDCompDistintaBase, Item.IDUnitaMisuraCompDistinaBase,
																			 Item.QuantitaCompDistintaBase), Nothing, Nothing)

		' DocProdRiga is a Structure, so the ByRef parameter is what carries the new timestamp
		' back to the caller's copy; later UpdItem or DelItem calls need that value.
		Item.TimeStamp = objSProp.TimeStampFieldValue

	End Sub

	''' <summary>
	''' Converts each row with the given header ID in place of the row's own and inserts it with a
	''' separate stored procedure call. An empty table inserts nothing, and an exception on one row
	''' stops the loop, leaving the earlier rows already inserted.
	''' </summary>
	Public Sub AddItems(ByVal IDDocProdTestata As Long, ByVal Items As DataTable)

		Dim ItemRow As DataRow
		Dim Item As New DocProdRiga

		For Each ItemRow In Items.Rows
			Item = DataRow2Item(ItemRow, IDDocProdTestata)
			AddItem(Item)
		Next

	End Sub

	Public Sub UpdItem(ByRef Item As DocProdRiga)

		Dim objSProp As StoredProcedureProperty = New StoredProcedureProperty("uspUpdDocProdRighe", "@" & TableField_TimeStampCol, Nothing)

		' The component ID parameter name is written out literally here rather than built from its
		' constant, so renaming TableField_IDCompDistintaBase does not change it.
		objSProp.ParametersName = New String() {"@" & TableField_IDDocProdTestata, "@" & TableField_NumRiga, "@" & TableField_CodTipo,
												"@" & TableField_IDArt, "@" & TableField_CodArt, "@" & TableField_DescrArt,
												"@" & TableField_IDUnitaMisuraArt, "@" & TableField_QuantitaArt, "@" & TableField_QtaMisuraArt,
												"@" & TableField_CostoArt, "@" & TableField_AliquotaIVA, "@" & TableField_Imponibile,
												"@" & TableField_Imposta, "@" & TableField_IDArtDistintaBase, "@" & TableField_TempoOperatore,
												"@IDCompDistinaBase", "@" & TableField_CodCompDistintaBase,
												"@" & TableField_DescrCompDistintaBase, "@" & TableField_IDUnitaMisuraCompDistinaBase,
												"@" & TableField_QuantitaCompDistintaBase, "@" & TableField_Nota,
												"@OriginalTimeStampCol", "@" & TableField_TimeStampCol}
		objSProp.ParametersValue = New Object() {Item.IDDocProdTestata, Item.NumRiga, Item.CodTipo.ToString("D"),
												 Item.IDArt, Item.CodArt, Item.DescrArt,
												 Item.IDUnitaMisuraArt, Item.QuantitaArt, Item.QtaMisuraArt,
												 Item.CostoArt, Item.AliquotaIVA, Item.Imponibile,
												 Item.Imposta, Item.IDArtDistintaBase, Item.TempoOperatore,
												 Item.IDCompDistintaBase, Item.CodCompDistintaBase,
												 Item.DescrCompDistintaBase, Item.IDUnitaMisuraCompDistinaBase,
												 Item.QuantitaCompDistintaBase, Item.Nota, Item.TimeStamp, Nothing}

		Dim objCommonDB As MSSqlServer = New MSSqlServer()
		objCommonDB.ExecStoredProcedure(objSProp, _DBConn, ReturnValueType.None, 360)

		Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.File, String.Format("Save riga Prod IDDocProdTestata:{0} NumRiga:{1} CodTipo:{2} IDArt:{3} Quantita:{4:#,##0} QtaMisura:{5:#,##0.000} Costo:{6:#,##0.000} IDArtDistintaBase:{7} IDCompDistinaBase:{8} IDUnitaMisuraCompDistinaBase:{9} QuantitaCompDistintaBase:{10:#,##0.000}",
																			 Item.IDDocProdTestata, Item.NumRiga, Item.CodTipo.ToString("D"),
																			 Item.IDArt, Item.QuantitaArt, Item.QtaMisuraArt, Item.CostoArt,
																			 Item.IDArtDistintaBase, Item.IDCompDistintaBase, Item.IDUnitaMisuraCompDistinaBase,
																			 Item.QuantitaCompDistintaBase), Nothing, Nothing)

		' Through ByRef the caller's copy gets the fresh timestamp, so a second UpdItem on the
		' same item sends the current value rather than the one it had before.
		Item.TimeStamp = objSProp.TimeStampFieldValue


	End Sub

	''' <summary>
	''' Sends only the key and the timestamp last read; nothing is read back, so the item is passed
	''' ByVal.
	''' </summary>
	Public Sub DelItem(ByVal Item As DocProdRiga)

		Dim objSProp As StoredProcedureProperty = New StoredProcedureProperty("uspDelDocProdRighe", Nothing, Nothing)

		objSProp.ParametersName = New String() {"@" & TableField_IDDocProdTestata, "@" & TableField_NumRiga, "@" & TableField_TimeStampCol}
		objSProp.ParametersValue = New Object() {Item.IDDocProdTestata, Item.NumRiga, Item.TimeStamp}

		Dim objCommonDB As MSSqlServer = New MSSqlServer()
		objCommonDB.ExecStoredProcedure(objSProp, _DBConn, ReturnValueType.None, 360)

	End Sub


	''' <summary>
	''' When no row matches, the defaults from SetDefault are returned, so IDDocProdTestata and
	''' NumRiga come back as -1 and the caller can test for that. Both arguments are numeric, so the
	''' formatted SQL contains only numbers.
	''' </summary>
	Public Function GetItem(ByVal IDDocProdTestata As Long, ByVal NumRiga As Integer) As DocProdRiga

		Dim mySQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}", ViewName, TableField_IDDocProdTestata, IDDocProdTestata, TableField_NumRiga, NumRiga)

		Dim objCommonDB As MSSqlServer = New MSSqlServer()
		Dim ItemReader As SqlDataReader = objCommonDB.ExecuteReader(mySQL, _DBConn, CommandBehavior.SingleResult, 360)

		' Nothing on a Structure gives a zeroed value rather than a null reference, so SetDefault
		' can be called on it right away.
		Dim Item As DocProdRiga = Nothing

		Item.SetDefault()

		Try
			If ItemReader.Read Then

				Item.IDDocProdTestata = IDDocProdTestata
				Item.NumRiga = NumRiga
				' Columns other than the text ones are converted directly, so a DBNull in any of
				' them raises a conversion error; text columns go through ToString, which turns
				' DBNull into an empty string.
				Item.CodTipo = ItemReader.Item(TableField_CodTipo)
				Item.IDArt = ItemReader.Item(TableField_IDArt)
				Item.CodArt = ItemReader.Item(TableField_CodArt).ToString.Trim
				Item.DescrArt = ItemReader.Item(TableField_DescrArt).ToString.Trim
				Item.IDUnitaMisuraArt = ItemReader.Item(TableField_IDUnitaMisuraArt)
				Item.QuantitaArt = ItemReader.Item(TableField_QuantitaArt)
				Item.QtaMisuraArt = ItemReader.Item(TableField_QtaMisuraArt)
				Item.CostoArt = ItemReader.Item(TableField_CostoArt)
				Item.AliquotaIVA = ItemReader.Item(TableField_AliquotaIVA)
				Item.Imponibile = ItemReader.Item(TableField_Imponibile)
				Item.Imposta = ItemReader.Item(TableField_Imposta)
				Item.IDArtDistintaBase = ItemReader.Item(TableField_IDArtDistintaBase)
				Item.TempoOperatore = ItemReader.Item(TableField_TempoOperatore)
				Item.IDCompDistintaBase = ItemReader.Item(TableField_IDCompDistintaBase)
				Item.CodCompDistintaBase = ItemReader.Item(TableField_CodCompDistintaBase).ToString.Trim
				Item.DescrCompDistintaBase = ItemReader.Item(TableField_DescrCompDistintaBase).ToString.Trim
				Item.IDUnitaMisuraCompDistinaBase = ItemReader.Item(TableField_IDUnitaMisuraCompDistinaBase)
				Item.QuantitaCompDistintaBase = ItemReader.Item(TableField_QuantitaCompDistintaBase)
				Item.Nota = ItemReader.Item(TableField_Nota).ToString.Trim
				Item.TimeStamp = ItemReader.Item(TableField_TimeStampCol)

			End If
		Finally
			' The reader is closed even when a field conversion throws.
			ItemReader.Close()
		End Try

		Return Item

	End Function


	''' <summary>
	''' Fields are joined with commas, and Filter and Sort are appended verbatim, so they must be
	''' valid SQL fragments. For example, Fields {"CodArt","NumRiga"}, Filter "IDDocProdTestata = 5"
	''' and Sort "NumRiga" give "SELECT CodArt,NumRiga FROM viewDocProdRighe WHERE IDDocProdTestata
	''' = 5 ORDER BY NumRiga". Blank or whitespace-only Filter and Sort are ignored.
	''' </summary>
	Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

		Dim mySQL As String = "SELECT {0} FROM {1}"

		If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
			mySQL = String.Format(mySQL, "*", ViewName)
		Else
			mySQL = String.Format(mySQL, String.Join(",", Fields), ViewName)
		End If

		If Not Filter Is Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then
			mySQL &= " WHERE " & Filter
		End If

		If Not Sort Is Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then
			mySQL &= " ORDER BY " & Sort
		End If

		Dim objCommonDB As MSSqlServer = New MSSqlServer()
		Dim objTable As DataTable = objCommonDB.GetDataTable(mySQL, _DBConn, {TableField_IDDocProdTestata, TableField_NumRiga}, 360)
		' The table is named after the table rather than the view.
		objTable.TableName = TableName

		'gestione campi calcolati
		If objTable.Columns.Contains(TableField_Imposta) AndAlso _
			objTable.Columns.Contains(TableField_Imponibile) Then
			' Totale is added only when both source columns were selected; as an expression column
			' it is read-only and recomputes when either changes, e.g. Imponibile 100 and Imposta
			' 22 give Totale 122.
			Dim _expr As String = String.Format("[{0}] + [{1}]", TableField_Imposta, TableField_Imponibile)
			objTable.Columns.Add(New DataColumn(TableField_Totale, GetType(System.Decimal), _expr))
		End If

		Return objTable

	End Function

	''' <summary>
	''' Deletes every row of the header directly on the table, without a stored procedure or
	''' timestamp, and with a 30-second timeout instead of the 360 used elsewhere.
	''' </summary>
	Public Sub ClearAllRows(ByVal IDDocProdTestata As Long)

		Dim mySQL As String = String.Format("DELETE FROM {0} WHERE {1} = {2}",
											TableName, TableField_IDDocProdTestata, IDDocProdTestata)

		Dim objCommonDB As MSSqlServer = New MSSqlServer()
		objCommonDB.ExecuteNonQuery(mySQL, _DBConn, 30)

	End Sub

	''' <summary>
	''' Values returned by CheckItem; only the first failing check is reported.
	''' </summary>
	Public Enum CheckItemResult
		OK = 0
		QuantitaArtValoreErrato = 1
		QtaMisuraArtValoreErrato = 2
		QuantitaComponenteDistintaBaseValoreErrato = 3
		IDArtDistintaBaseObbligatorio = 4
		IDCompDistintaBaseObbligatorio = 5
	End Enum

	''' <summary>
	''' Checks run in a fixed order and the first failure is returned. Only zero counts as wrong, so
	''' negative quantities pass. For example, QuantitaArt 5, TipoDoc UscitaMagCaricoMateriePrime,
	''' IDCompDistintaBase 12 and QuantitaCompDistintaBase 0 return
	''' QuantitaComponenteDistintaBaseValoreErrato. The item is taken ByRef but not changed.
	''' </summary>
	Public Function CheckItem(ByRef Item As DocProdRiga, ByVal TipoDoc As DocProdTestate.Tipo, _
							  Optional ByVal QtaMisuraArtRichiesta As Boolean = False) As CheckItemResult

		If Item.QuantitaArt.Equals(0) Then

			Return CheckItemResult.QuantitaArtValoreErrato

		ElseIf QtaMisuraArtRichiesta AndAlso Item.QtaMisuraArt = 0D Then

			Return CheckItemResult.QtaMisuraArtValoreErrato

		End If

		' For this document type, the component must be set (not -1) and its quantity must be
		' non-zero.
		If TipoDoc = DocProdTestate.Tipo.UscitaMagCaricoMateriePrime Then

			If Item.IDCompDistintaBase.Equals(-1) Then

				Return CheckItemResult.IDCompDistintaBaseObbligatorio

			ElseIf Item.QuantitaCompDistintaBase = 0D Then

				Return CheckItemResult.QuantitaComponenteDistintaBaseValoreErrato

			End If

		End If

		' For this document type, the article must be set (not -1) in IDArtDistintaBase.
		If TipoDoc = DocProdTestate.Tipo.EntrataMagScaricoMateriePrime AndAlso Item.IDArtDistintaBase.Equals(-1) Then

			Return CheckItemResult.IDArtDistintaBaseObbligatorio

		End If


		Return CheckItemResult.OK
	End Function

	''' <summary>
	''' Counts on the table, not the view; the Filter text is appended as the WHERE clause unless it
	''' is blank, and the scalar result is converted implicitly to Integer.
	''' </summary>
	Public Function Count(Optional ByVal Filter As String = Nothing) As Integer

		Dim mySQL As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)

		If Not String.IsNullOrWhiteSpace(Filter) Then
			mySQL &= " WHERE " & Filter
		End If

		Dim objCommonDB As TPCommonDB.MSSqlServer = New TPCommonDB.MSSqlServer()

		Return objCommonDB.ExecuteScalar(mySQL, _DBConn)

	End Function

	''' <summary>
	''' Fills a grid row from an item. UnitaMisura must have a primary key that Rows.Find can search
	''' by unit ID, plus a "Sigla" column. An ID of -1 gives an empty sigla, and an ID missing from
	''' the table makes Find return Nothing, so reading "Sigla" throws.
	''' </summary>
	Public Shared Sub Item2DataRow(ByVal Item As DocProdRiga, ByRef ItemRow As DataRow, UnitaMisura As DataTable)

		ItemRow.Item(TableField_IDDocProdTestata) = Item.IDDocProdTestata
		ItemRow.Item(TableField_NumRiga) = Item.NumRiga
		ItemRow.Item(TableField_CodTipo) = Item.CodTipo
		ItemRow.Item(TableField_IDArt) = Item.IDArt
		ItemRow.Item(TableField_CodArt) = Item.CodArt
		ItemRow.Item(TableField_DescrArt) = Item.DescrArt
		ItemRow.Item(TableField_IDUnitaMisuraArt) = Item.IDUnitaMisuraArt
		ItemRow.Item(TableField_SiglaUMArt) = If(Item.IDUnitaMisuraArt.Equals(-1), String.Empty, UnitaMisura.Rows.Find(Item.IDUnitaMisuraArt).Item("Sigla").ToString)
		ItemRow.Item(TableField_QuantitaArt) = Item.QuantitaArt
		ItemRow.Item(TableField_QtaMisuraArt) = Item.QtaMisuraArt
		ItemRow.Item(TableField_CostoArt) = Item.CostoArt
		ItemRow.Item(TableField_AliquotaIVA) = Item.AliquotaIVA
		ItemRow.Item(TableField_Imponibile) = Item.Imponibile
		ItemRow.Item(TableField_Imposta) = Item.Imposta
		ItemRow.Item(TableField_IDArtDistintaBase) = Item.IDArtDistintaBase
		ItemRow.Item(TableField_TempoOperatore) = Item.TempoOperatore
		ItemRow.Item(TableField_IDCompDistintaBase) = Item.IDCompDistintaBase
		ItemRow.Item(TableField_CodCompDistintaBase) = Item.CodCompDistintaBase
		ItemRow.Item(TableField_DescrCompDistintaBase) = Item.DescrCompDistintaBase
		ItemRow.Item(TableField_IDUnitaMisuraCompDistinaBase) = Item.IDUnitaMisuraCompDistinaBase
		If Item.IDUnitaMisuraCompDistinaBase.Equals(-1) Then
			ItemRow.Item(TableField_SiglaUMCompDistintaBase) = String.Empty
		Else
			ItemRow.Item(TableField_SiglaUMCompDistintaBase) = UnitaMisura.Rows.Find(Item.IDUnitaMisuraCompDistinaBase).Item("Sigla").ToString
		End If
		ItemRow.Item(TableField_QuantitaCompDistintaBase) = Item.QuantitaCompDistintaBase
		ItemRow.Item(TableField_Nota) = Item.Nota
		ItemRow.Item(TableField_TimeStampCol) = Item.TimeStamp

	End Sub

	''' <summary>
	''' A header ID of -1 means the row's own IDDocProdTestata is kept; any other value replaces it,
	''' which is how AddItems attaches the rows to a header. The Sigla and Totale columns are not
	''' read, and a DBNull in a non-text column raises a conversion error.
	''' </summary>
	Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDDocProdTestata As Long = -1) As DocProdRiga

		Dim Item As DocProdRiga = Nothing

		Item.SetDefault()

		If (IDDocProdTestata.Equals(-1L)) Then
			Item.IDDocProdTestata = ItemRow.Item(TableField_IDDocProdTestata)
		Else
			Item.IDDocProdTestata = IDDocProdTestata
		End If
		Item.NumRiga = ItemRow.Item(TableField_NumRiga)
		Item.CodTipo = ItemRow.Item(TableField_CodTipo)
		Item.IDArt = ItemRow.Item(TableField_IDArt)
		Item.CodArt = ItemRow.Item(TableField_CodArt).ToString.Trim
		Item.DescrArt = ItemRow.Item(TableField_DescrArt).ToString.Trim
		Item.IDUnitaMisuraArt = ItemRow.Item(TableField_IDUnitaMisuraArt)
		Item.QuantitaArt = ItemRow.Item(TableField_QuantitaArt)
		Item.QtaMisuraArt = ItemRow.Item(TableField_QtaMisuraArt)
		Item.CostoArt = ItemRow.Item(TableField_CostoArt)
		Item.AliquotaIVA = ItemRow.Item(TableField_AliquotaIVA)
		Item.Imponibile = ItemRow.Item(TableField_Imponibile)
		Item.Imposta = ItemRow.Item(TableField_Imposta)
		Item.IDArtDistintaBase = ItemRow.Item(TableField_IDArtDistintaBase)
		Item.TempoOperatore = ItemRow.Item(TableField_TempoOperatore)
		Item.IDCompDistintaBase = ItemRow.Item(TableField_IDCompDistintaBase)
		Item.CodCompDistintaBase = ItemRow.Item(TableField_CodCompDistintaBase).ToString.Trim
		Item.DescrCompDistintaBase = ItemRow.Item(TableField_DescrCompDistintaBase).ToString.Trim
		Item.IDUnitaMisuraCompDistinaBase = ItemRow.Item(TableField_IDUnitaMisuraCompDistinaBase)
		Item.QuantitaCompDistintaBase = ItemRow.Item(TableField_QuantitaCompDistintaBase)
		Item.Nota = ItemRow.Item(TableField_Nota).ToString.Trim
		Item.TimeStamp = ItemRow.Item(TableField_TimeStampCol)

		Return Item

	End Function

	''' <summary>
	''' Opens the connection at construction, so the instance is ready for database calls.
	''' </summary>
	Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)

		Dim objCommonDB As TPCommonDB.MSSqlServer = New TPCommonDB.MSSqlServer

		_DBConn = objCommonDB.OpenDBConn(DBParams, 400, 120)

	End Sub

	''' <summary>
	''' Leaves the instance without a connection; InitDBConn must be called before any database
	''' method.
	''' </summary>
	Public Sub New()
		_DBConn = Nothing
	End Sub

#Region "IDisposable Support"
	''' <summary>
	''' Set once Dispose(disposing) has run, so repeated calls do nothing.
	''' </summary>
	Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' The connection is closed, disposed and cleared only when it is open and Dispose was
		' called with disposing True.
		If Not Me.disposedValue Then
			If disposing Then
				If Not _DBConn Is Nothing AndAlso _DBConn.State = ConnectionState.Open Then
					_DBConn.Close()
					_DBConn.Dispose()
					_DBConn = Nothing
				End If
			End If
		End If
		' Set even when disposing is False, so a later call no longer touches the connection.
		Me.disposedValue = True
	End Sub

	' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

#End Region

	''' <summary>
	''' A value type, so assignments and ByVal parameters work on copies; the methods that must
	''' change the caller's row (AddItem, UpdItem) take it ByRef. An ID of -1 means "not set", and
	''' CheckItem and Item2DataRow test for it.
	''' </summary>
	Public Structure DocProdRiga

		Dim IDDocProdTestata As Long
		Dim NumRiga As Integer
		Dim CodTipo As DocProdRighe.Tipo
		Dim IDArt As Integer
		Dim CodArt As String
		Dim DescrArt As String
		Dim IDUnitaMisuraArt As Integer
		Dim QuantitaArt As Integer
		Dim QtaMisuraArt As Decimal
		Dim CostoArt As Decimal
		Dim AliquotaIVA As Decimal
		Dim Imponibile As Decimal
		Dim Imposta As Decimal
		Dim IDArtDistintaBase As Integer
		Dim TempoOperatore As Integer
		Dim IDCompDistintaBase As Integer
		Dim CodCompDistintaBase As String
		Dim DescrCompDistintaBase As String
		Dim IDUnitaMisuraCompDistinaBase As Integer
		Dim QuantitaCompDistintaBase As Decimal
		Dim Nota As String
		''' <summary>
		''' Holds the row timestamp read from the database, or Nothing for a row not yet inserted;
		''' AddItem and UpdItem replace it after each call.
		''' </summary>
		Dim TimeStamp As Object

		''' <summary>
		''' Gives every field a known starting value; without this call the String fields stay
		''' Nothing and the IDs stay 0 rather than the -1 that the checks look for.
		''' </summary>
		Public Sub SetDefault()
			IDDocProdTestata = -1
			NumRiga = -1
			CodTipo = DocProdRighe.Tipo.Articolo
			IDArt = -1
			CodArt = String.Empty
			DescrArt = String.Empty
			IDUnitaMisuraArt = -1

			QuantitaArt = 0
			QtaMisuraArt = 0D
			CostoArt = 0D
			AliquotaIVA = 0D
			Imponibile = 0D
			Imposta = 0D
			IDArtDistintaBase = -1
			TempoOperatore = 0
			IDCompDistintaBase = -1
			CodCompDistintaBase = String.Empty
			DescrCompDistintaBase = String.Empty

			IDUnitaMisuraCompDistinaBase = -1
			QuantitaCompDistintaBase = 0D
			Nota = String.Empty
			TimeStamp = Nothing
		End Sub
	End Structure

End Class
