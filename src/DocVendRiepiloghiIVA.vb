Option Explicit On


Imports System.Data.SqlClient
Imports TPCommonDB
Imports TPCommonDB.MSSqlServer

''' <summary>
''' Wraps one open SQL Server connection for reading and writing a sales document's VAT summary
''' rows, one row per document and VAT rate pair.
''' </summary>
Public Class DocVendRiepiloghiIVA
	Implements System.IDisposable

	Private _DBConn As SqlConnection = Nothing
	Private _DBParams As DBParameters

	''' <summary>
	''' One VAT summary row: taxable amount and tax for one rate on one document, plus the row
	''' timestamp returned by the database after an insert.
	''' </summary>
	Public Structure DocVendRiepilogoIVA
		Public IDDocVendTestata As Long
		Public IDAliquotaIVA As Integer
		Public Imponibile As Decimal
		Public Imposta As Decimal
		Public TimeStamp As Object

		''' <summary>
		''' Uses -1 for IDs that are not yet set, zero amounts and no timestamp.
		''' </summary>
		Public Sub SetDefault()
			IDDocVendTestata = -1
			IDAliquotaIVA = -1
			Imponibile = 0
			Imposta = 0
			TimeStamp = Nothing
		End Sub
	End Structure

	Public Const TableName As String = "DocVendRiepilogoIVA"
	Public Const ViewName As String = "viewDocVendRiepilogoIVA"
	Public Const TableField_IDDocVendTestata = "IDDocVendTestata"
	Public Const TableField_IDAliquotaIVA = "IDAliquotaIVA"
	Public Const TableField_Imponibile = "Imponibile"
	Public Const TableField_Imposta = "Imposta"
	Public Const TableField_FLEsportato = "FLEsportato"
	Public Const TableField_CodAliquota = "CodAliquota"
	Public Const TableField_Aliquota = "Aliquota"
	Public Const TableField_FatturaPA_CodNatura = "FatturaPA_CodNatura"
	Public Const TableField_FatturaPA_RifNormativo = "FatturaPA_RifNormativo"

	''' <summary>
	''' Item is ByRef so the timestamp produced by uspInsDocVendRiepilogoIVA can be written back
	''' into the caller's structure.
	''' </summary>
	Public Sub AddItem(ByRef Item As DocVendRiepilogoIVA)
		Dim SPInfo As New StoredProcedureProperty("uspInsDocVendRiepilogoIVA", "@TimeStampCol")
		SPInfo.ParametersName = {"@IDDocVendTestata", "@IDAliquotaIVA", "@Imponibile", "@Imposta", "@TimeStampCol"}
		' The timestamp is passed as Nothing; it is an output value, named as such in the
		' StoredProcedureProperty constructor and read back below.
		SPInfo.ParametersValue = {Item.IDDocVendTestata, Item.IDAliquotaIVA, Item.Imponibile, Item.Imposta, Nothing}

		Dim mySQLServer As New MSSqlServer
		mySQLServer.ExecStoredProcedure(SPInfo, _DBConn, , 360)
		Item.TimeStamp = SPInfo.TimeStampFieldValue
	End Sub

	''' <summary>
	''' Removes every VAT summary row of the given document in one statement; the Long ID is written
	''' straight into the SQL text.
	''' </summary>
	Public Sub ClearAllRows(IDDocVendTestata As Long)
		Dim SQLString As String = String.Format("DELETE FROM {0} WHERE IDDocVendTestata = {1}", TableName, IDDocVendTestata)

		Dim mySQLServer As New MSSqlServer
		mySQLServer.ExecuteNonQuery(SQLString, _DBConn)
	End Sub

	''' <summary>
	''' Builds a SELECT on the view, not the table; Filter and Sort are appended as raw SQL, e.g.
	''' Filter "IDDocVendTestata = 5" gives "SELECT * FROM viewDocVendRiepilogoIVA WHERE
	''' IDDocVendTestata = 5".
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
		If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then SQLString &= " WHERE " & Filter
		'Ordinamento
		If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then SQLString &= " ORDER BY " & Sort

		Dim mySQLServer As New MSSqlServer
		ItemList = mySQLServer.GetDataTable(SQLString, _DBConn, {TableField_IDDocVendTestata, TableField_IDAliquotaIVA}, 360)
		' The result is renamed after the base table even though its data comes from the view.
		ItemList.TableName = TableName
	End Function

	''' <summary>
	''' The connection is opened here and stays open until Dispose.
	''' </summary>
	Public Sub New(ByVal DBParams As DBParameters)
		_DBParams = DBParams

		Dim mySQLServer As New MSSqlServer
		_DBConn = mySQLServer.OpenDBConn(DBParams)
	End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				' Only an open connection is closed and released; disposedValue is set afterwards
				' either way, so a later call does nothing.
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
