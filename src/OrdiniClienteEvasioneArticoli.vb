Option Explicit On


Imports System.Data.SqlClient
Imports TPCommonDB
Imports TPCommonDB.MSSqlServer

''' <summary>
''' Marks customer order lines as fulfilled: lists pending order lines from a view and updates
''' delivered quantities on DocVendRighe, then the order status on DocVendTestata.
''' </summary>
Public Class OrdiniClienteEvasioneArticoli
	Implements System.IDisposable

	Private _DBConn As SqlConnection = Nothing

	'Fields
	Public Const ViewName = "viewOrdiniClienteEvasioneArticoli"
	Public Const TableField_IDPV As String = "IDPV"
	Public Const TableField_CodClienteFatt As String = "CodClienteFatt"
	Public Const TableField_Cliente_Nominativo As String = "Cliente_Nominativo"
	Public Const TableField_IDDocVendTestata As String = "IDDocVendTestata"
	Public Const TableField_Numero As String = "Numero"
	Public Const TableField_Data As String = "Data"
	Public Const TableField_DataConsegna As String = "DataConsegna"
	Public Const TableField_CodPVRitiro As String = "CodPVRitiro"
	Public Const TableField_DescrPVRitiro As String = "DescrPVRitiro"
	Public Const TableField_Imponibile As String = "Imponibile"
	Public Const TableField_Imposta As String = "Imposta"
	Public Const TableField_Acconto As String = "Acconto"
	Public Const TableField_NumRiga As String = "NumRiga"
	Public Const TableField_CodArt As String = "CodArt"
	Public Const TableField_Descrizione As String = "Descrizione"
	Public Const TableField_SiglaUnitaMisura As String = "SiglaUnitaMisura"
	Public Const TableField_Quantita As String = "Quantita"
	Public Const TableField_QtaMisura As String = "QtaMisura"
	Public Const TableField_QuantitaEvasa As String = "QuantitaEvasa"
	Public Const TableField_QtaMisuraEvasa As String = "QtaMisuraEvasa"
	Public Const TableField_QuantitaEvadere As String = "QuantitaEvadere"
	Public Const TableField_QtaMisuraEvadere As String = "QtaMisuraEvadere"
	Public Const TableField_FLEvaso As String = "FLEvaso"
	Public Const TableField_NumTagliandi As String = "NumTagliandi"
	Public Const TableField_Nota As String = "Nota"

	'Captions
	Public Const CaptionField_CodClienteFatt As String = "Codice"
	Public Const CaptionField_Cliente_Nominativo As String = "Nominativo"
	Public Const CaptionField_Numero As String = "Numero"
	Public Const CaptionField_Data As String = "Data"
	Public Const CaptionField_DataConsegna As String = "Consegna"
	Public Const CaptionField_CodArt As String = "Codice"
	Public Const CaptionField_Descrizione As String = "Descrizione"
	Public Const CaptionField_SiglaUnitaMisura As String = "U.M."
	Public Const CaptionField_Quantita As String = "Quantità"
	Public Const CaptionField_QtaMisura As String = "Q.tà Misura"
	Public Const CaptionField_QuantitaEvasa As String = "Quantità"
	Public Const CaptionField_QtaMisuraEvasa As String = "Q.tà Misura"
	Public Const CaptionField_QuantitaEvadere As String = "Quantità"
	Public Const CaptionField_QtaMisuraEvadere As String = "Q.tà Misura"
	Public Const CaptionField_FLEvaso As String = "Evaso"
	Public Const CaptionField_NumTagliandi As String = "Tagliandi"
	Public Const CaptionField_Nota As String = "Nota"


	''' <summary>
	''' Runs three statements in order: each one reads what the one before it wrote, so reordering
	''' them would leave lines or the order in an outdated state.
	''' </summary>
	Public Sub UpdItem(IDDocVendTestata As Long, NumRiga As Integer, QuantitaEvasa As Integer, QtaMisuraEvasa As Double, FLEvaso As Boolean)
		Dim mySQLServer As New MSSqlServer
		Dim SQLString As String

		' Quantities are added, not replaced, so repeated partial deliveries accumulate:
		' QuantitaEvasa 4 plus a call with 6 gives 10, while FLEvaso is overwritten with the
		' caller's value.
		SQLString = "UPDATE DocVendRighe SET QuantitaEvasa = QuantitaEvasa + {0}, QtaMisuraEvasa = QtaMisuraEvasa + {1}, FLEvaso = {2} WHERE IDDocVendTestata = {3} AND NumRiga = {4}"
		' Invariant culture keeps "." as the decimal separator in the SQL text; QtaMisuraEvasa is
		' rounded to three decimals (1.23456 becomes "1.235") and FLEvaso becomes 1 or 0.
		SQLString = String.Format(SQLString, QuantitaEvasa.ToString("##0", System.Globalization.CultureInfo.InvariantCulture), QtaMisuraEvasa.ToString("##0.000", System.Globalization.CultureInfo.InvariantCulture), IIf(FLEvaso, 1, 0), IDDocVendTestata, NumRiga)
		mySQLServer.ExecuteNonQuery(SQLString, _DBConn)

		'Evasione articolo di testata
		SQLString = "UPDATE DocVendRighe SET FLEvaso = 1 WHERE IDDocVendTestata = {0} AND NumRiga = {1} AND FLEvaso = 0 AND QuantitaEvasa >= Quantita AND QtaMisuraEvasa >= QtaMisura"
		SQLString = String.Format(SQLString, IDDocVendTestata, NumRiga)
		mySQLServer.ExecuteNonQuery(SQLString, _DBConn)

		'Evasione testata
		SQLString = "UPDATE DocVendTestata SET CodStato = 2 WHERE IDDocVendTestata = {0} AND (SELECT COUNT(*) FROM DocVendRighe WHERE IDDocVendTestata = {0} AND CodTipo = 1 AND FLEvaso = 0) = 0"
		SQLString = String.Format(SQLString, IDDocVendTestata)
		mySQLServer.ExecuteNonQuery(SQLString, _DBConn)
	End Sub

	''' <summary>
	''' Same query building as the VAT summary list; blank or whitespace Filter and Sort are
	''' ignored, and the returned table keeps its default name.
	''' </summary>
	Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
		Dim SQLString As String = "SELECT {0} FROM {1}"

		'Colonne
		If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
			SQLString = String.Format(SQLString, "*", ViewName)
		Else
			SQLString = String.Format(SQLString, String.Join(",", Fields), ViewName)
		End If

		'Filtro
		If Not String.IsNullOrWhiteSpace(Filter) Then SQLString &= " WHERE " & Filter
		'Ordinamento
		If Not String.IsNullOrWhiteSpace(Sort) Then SQLString &= " ORDER BY " & Sort

		Dim mySQLServer As New MSSqlServer
		Return mySQLServer.GetDataTable(SQLString, _DBConn, {TableField_IDDocVendTestata, TableField_NumRiga}, 360)
	End Function

	''' <summary>
	''' Opens the connection at construction; every method uses it and Dispose closes it.
	''' </summary>
	Public Sub New(ByVal DBParams As DBParameters)
		Dim mySQLServer As New MSSqlServer
		_DBConn = mySQLServer.OpenDBConn(DBParams)
	End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				' A connection that is no longer open is left as is.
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
		' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region
End Class
