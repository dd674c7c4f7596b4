Imports System.Data.SqlClient
Imports TPCommon

''' <summary>
''' Data access for inventory lists, each tied to a header through IDInventario. It follows the same
''' pattern: one connection owned by the instance, raw SQL reads from the base table, and stored
''' procedures for writes. DataRow2Item and Item2DataRow convert rows to and from the structure in
''' both directions.
''' </summary>
Public Class ListeInventario
    Implements IDisposable

#Region " Declare "

    Public Const TableName As String = "Inventario_Liste"

    Public Const TableField_ID As String = "IDListaInv"
    Public Const TableField_IDInventario As String = "IDInventario"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

#End Region

    Private _DBConn As SqlConnection = Nothing

#Region " Funzioni private "

#End Region

#Region " Funzioni pubbliche "

    ''' <summary>
    ''' AddItem calls this when the caller left Codice blank, to read the code the database
    ''' assigned. ToString turns the scalar into a string.
    ''' </summary>
    Public Function GetCodiceListaInv(IDListaInv As Long) As String

        Dim SQL As String = String.Format("SELECT Codice FROM {0} WHERE IDListaInv = {1}", TableName, IDListaInv)

        Return New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn).ToString

    End Function

    ''' <summary>
    ''' Returns -1 when no list with this code exists in the inventory. Nothing counts as an empty
    ''' code, and single quotes are doubled, so AB'C is sent as 'AB''C'.
    ''' </summary>
    Public Function GetItemID(IDInventario As Long, Codice As String) As Long

        Dim SQL As String = "SELECT {0} FROM {1} WHERE IDInventario = {2} AND Codice = '{3}' "

        SQL = String.Format(SQL, TableField_ID, TableName, IDInventario, If(Codice, String.Empty).Replace("'", "''"))

        Dim ItemID As Long = -1
        Dim objReturn As Object = New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn)

        If Not objReturn Is Nothing Then ItemID = CLng(objReturn)

        Return ItemID

    End Function


    ''' <summary>
    ''' Reads the base table. A missing ID leaves the SetDefault values, so ID stays -1.
    ''' </summary>
    Public Function GetItem(IDListaInv As Long) As ListaInventario

        Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDListaInv = {1}", TableName, IDListaInv)

        Dim dr As SqlDataReader = New TPCommonDB.MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As ListaInventario = Nothing

        Item.SetDefault()

        Try
            If dr.Read Then
                Item.ID = CLng(dr(TableField_ID))
                Item.IDInventario = CLng(dr(TableField_IDInventario))
                Item.Codice = dr(TableField_Codice).ToString
                Item.Descrizione = dr(TableField_Descrizione).ToString
                Item.Nota = dr(TableField_Nota).ToString
                Item.TimeStamp = dr(TableField_TimeStampCol)
            End If
        Finally
            dr.Close()
        End Try

        Return Item

    End Function


    ''' <summary>
    ''' Inserts through uspInsListaInventario. It writes back the new ID and TimeStamp and, when
    ''' Codice was blank, the code the database assigned.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ListaInventario)

        Dim SpInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsListaInventario", "@TimeStampCol", "@IDListaInv")

        With SpInfo
            .ParametersName = New String() {"@IDInventario",
                                            "@Codice",
                                            "@Descrizione",
                                            "@Nota",
                                            "@TimeStampCol",
                                            "@IDListaInv"}

            ' These values pair one-to-one with ParametersName. The last two are the starting
            ' values of the output slots.
            .ParametersValue = New Object() {Item.IDInventario,
                                             Item.Codice,
                                             Item.Descrizione,
                                             Item.Nota,
                                             Nothing,
                                             -1L}
        End With

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SpInfo, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.Scalar, 360)

        Item.ID = CInt(SpInfo.IDFieldValue)
        Item.TimeStamp = SpInfo.TimeStampFieldValue

        ' A blank or whitespace-only Codice is read as a request for a generated code, which is
        ' fetched with a second query.
        If String.IsNullOrWhiteSpace(Item.Codice) Then Item.Codice = GetCodiceListaInv(Item.ID)

        Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.LOG_FILE, String.Format("Save lista inventario ID: {0}", Item.ID), Nothing, Nothing)

    End Sub


    Public Sub UpdItem(ByRef Item As ListaInventario)

        Dim SpInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspUpdListaInventario", "@TimeStampCol", Nothing)

        With SpInfo
            .ParametersName = New String() {"@IDListaInv",
                                            "@IDInventario",
                                            "@Codice",
                                            "@Descrizione",
                                            "@Nota",
                                            "@OriginalTimeStampCol",
                                            "@TimeStampCol"}

            .ParametersValue = New Object() {Item.ID,
                                             Item.IDInventario,
                                             Item.Codice,
                                             Item.Descrizione,
                                             Item.Nota,
                                             Item.TimeStamp,
                                             Nothing}
        End With

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SpInfo, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.Scalar, 360)

        Item.TimeStamp = SpInfo.TimeStampFieldValue

        Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.LOG_FILE, String.Format("Save lista inventario ID: {0}", Item.ID), Nothing, Nothing)

    End Sub


    ''' <summary>
    ''' Deletes through uspDelListaInventario with the ID and TimeStamp, then logs the ID. The
    ''' structure is not changed.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ListaInventario)

        Dim SpInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspDelListaInventario", Nothing, Nothing)

        With SpInfo
            .ParametersName = New String() {"@IDListaInv",
                                            "@TimeStampCol"}

            .ParametersValue = New Object() {Item.ID,
                                             Item.TimeStamp}
        End With

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SpInfo, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.Scalar, 360)

        Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.LOG_FILE, String.Format("Delete lista iventario ID:{0}", Item.ID), Nothing, Nothing)

    End Sub


    ''' <summary>
    ''' Like Inventari.ItemList but over the base table. The field list, filter and sort go into the
    ''' SQL verbatim.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim SQL As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQL = String.Format(SQL, "*", TableName)
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), TableName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQL &= " ORDER BY " & Sort

        Return New TPCommonDB.MSSqlServer().GetDataTable(SQL, _DBConn, TableField_ID, 360)

    End Function


    ''' <summary>
    ''' The row must already contain all six columns, as rows from ItemList fetched with all fields
    ''' do.
    ''' </summary>
    Public Shared Sub Item2DataRow(Item As ListaInventario, ByRef ItemRow As DataRow)

        ItemRow.Item(TableField_ID) = Item.ID
        ItemRow.Item(TableField_IDInventario) = Item.IDInventario
        ItemRow.Item(TableField_Codice) = Item.Codice
        ItemRow.Item(TableField_Descrizione) = Item.Descrizione
        ItemRow.Item(TableField_Nota) = Item.Nota
        ItemRow.Item(TableField_TimeStampCol) = Item.TimeStamp

    End Sub


    ''' <summary>
    ''' The reverse of Item2DataRow. ID and IDInventario must not be DBNull, since CLng throws on
    ''' it, while DBNull in the string columns becomes an empty string.
    ''' </summary>
    Public Shared Function DataRow2Item(ItemRow As DataRow) As ListaInventario

        Dim Item As New ListaInventario
        Item.SetDefault()

        Item.ID = CLng(ItemRow.Item(TableField_ID))
        Item.IDInventario = CLng(ItemRow.Item(TableField_IDInventario))
        Item.Codice = ItemRow.Item(TableField_Codice).ToString
        Item.Descrizione = ItemRow.Item(TableField_Descrizione).ToString
        Item.Nota = ItemRow.Item(TableField_Nota).ToString
        Item.TimeStamp = ItemRow.Item(TableField_TimeStampCol)

        Return Item

    End Function


    ''' <summary>
    ''' Description is the only required field. Codice may stay blank because AddItem fills it from
    ''' the database.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ListaInventario) As CheckItemResult

        If String.IsNullOrWhiteSpace(Item.Descrizione) = True Then Return CheckItemResult.DescrizioneObbligatoria

        Return CheckItemResult.OK

    End Function


    ''' <summary>
    ''' Removes every list of the inventory with one DELETE, without timestamps and without the
    ''' delete procedure.
    ''' </summary>
    Public Sub ClearAllRows(IDInventario As Long)

        Dim sSQL As String = String.Format("DELETE FROM {0} WHERE IDInventario = {1}", TableName, IDInventario)

        Call New TPCommonDB.MSSqlServer().ExecuteNonQuery(sSQL, _DBConn, 30)

    End Sub

#End Region

#Region " Subs "

    ''' <summary>
    ''' The instance keeps this connection open until Dispose.
    ''' </summary>
    Public Sub New(DBParams As TPCommonDB.MSSqlServer.DBParameters)

        Dim DBSrv As New TPCommonDB.MSSqlServer
        _DBConn = DBSrv.OpenDBConn(DBParams, 400, 120)

    End Sub


    ''' <summary>
    ''' Closes the connection only when called through Dispose() and it is still open. disposedValue
    ''' makes repeated calls no-ops.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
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
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region

#Region " Enum "

    Public Enum CheckItemResult
        OK = 0
        DescrizioneObbligatoria = 1
    End Enum

#End Region

#Region " Struct "
    ''' <summary>
    ''' A list record passed ByRef so AddItem and UpdItem can write back ID, TimeStamp and Codice.
    ''' </summary>
    Structure ListaInventario

        Dim ID As Long

        Dim IDInventario As Long

        Dim Codice As String

        Dim Descrizione As String

        Dim Nota As String

        ''' <summary>
        ''' The row version, kept opaque. It is Nothing until the item is loaded or saved.
        ''' </summary>
        Dim TimeStamp As Object

        ' ---------------------------------------------------------------------------------------------------

        Public Sub SetDefault()
            ' An ID of -1 marks an unsaved list.
            ID = -1
            IDInventario = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub

    End Structure
#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti.

#End Region

End Class
