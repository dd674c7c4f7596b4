' Reads and writes the per-rate IVA summary rows of a document header. The constructor opens one
' SQL Server connection and every method runs on it, so each instance must be disposed to close
' it. AddItem inserts through a stored procedure, ClearAllRows deletes through a DELETE on the
' table, and ItemList reads through the view, whose extra column names are the constants after the
' view-fields comment.
Option Explicit On

Public Class DocRifatRiepiloghiIVA
    Implements IDisposable

#Region " Const "
    ''' <summary>
    ''' Writes and deletes use TableName; ItemList reads from ViewName but still names the returned
    ''' DataTable after TableName.
    ''' </summary>
    Public Const TableName As String = "DocRifatRiepilogoIVA"
    Public Const ViewName As String = "viewDocRifatRiepilogoIVA"
    Public Const TableField_IDDocRifatTestata As String = "IDDocRifatTestata"
    Public Const TableField_IDAliquotaIVA As String = "IDAliquotaIVA"
    Public Const TableField_Imponibile As String = "Imponibile"
    Public Const TableField_Imposta As String = "Imposta"
    Public Const TableField_FLEsportato As String = "FLEsportato"

    'Campi da Vista
    Public Const TableField_Aliquota As String = "Aliquota"
    Public Const TableField_FatturaPA_CodNatura As String = "FatturaPA_CodNatura"
    Public Const TableField_FatturaPA_RifNormativo As String = "FatturaPA_RifNormativo"

#End Region

#Region " Structures "
    ''' <summary>
    ''' One summary row as passed to AddItem; TimeStamp is filled only after the insert returns.
    ''' </summary>
    Public Structure DocRifatRiepilogoIVA
        Public IDDocRifatTestata As Long
        Public IDAliquotaIVA As Integer
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public TimeStamp As Object

        Public Sub SetDefault()
            IDDocRifatTestata = -1
            IDAliquotaIVA = -1
            Imponibile = 0
            Imposta = 0
            TimeStamp = Nothing
        End Sub
    End Structure

#End Region

#Region " Properties "

#End Region

#Region " Methods "
    ''' <summary>
    ''' Item is ByRef because the timestamp slot is sent as Nothing and the value SPP holds after
    ''' execution is written back into the caller's structure; with ByVal the caller would keep a
    ''' Nothing TimeStamp.
    ''' </summary>
    Public Sub AddItem(ByRef Item As DocRifatRiepiloghiIVA.DocRifatRiepilogoIVA)
        Dim SPP As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsDocRifatRiepilogoIVA", "@TimeStampCol", Nothing)

        With SPP
            .ParametersName = {"@" & TableField_IDDocRifatTestata,
                               "@" & TableField_IDAliquotaIVA,
                               "@" & TableField_Imponibile,
                               "@" & TableField_Imposta, "@TimeStampCol"}
            .ParametersValue = {Item.IDDocRifatTestata, Item.IDAliquotaIVA, Item.Imponibile, Item.Imposta, Nothing}
        End With

        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        MSSqlSrv.ExecStoredProcedure(SPP, Me._DBConn, TPCommonDB.MSSqlServer.ReturnValueType.ExecReturnValue, 360)
        Item.TimeStamp = SPP.TimeStampFieldValue
    End Sub

    Public Sub ClearAllRows(ByVal IDDocRifatTestata As Long)
        ' Removes every summary row of one header in one statement, e.g. ID 42 gives DELETE FROM
        ' DocRifatRiepilogoIVA WHERE IDDocRifatTestata = 42.
        Dim SQLQuery As String = "DELETE FROM {0} WHERE IDDocRifatTestata = {1}"
        SQLQuery = String.Format(SQLQuery, TableName, IDDocRifatTestata)

        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        MSSqlSrv.ExecuteNonQuery(SQLQuery, Me._DBConn, 30)
    End Sub

    Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                             Optional ByVal Filter As String = Nothing,
                             Optional ByVal Sort As String = Nothing) As DataTable
        ' No fields means *, and Filter and Sort are appended as SQL text only when non-blank,
        ' e.g. Filter "IDDocRifatTestata = 42" gives SELECT * FROM viewDocRifatRiepilogoIVA WHERE
        ' IDDocRifatTestata = 42.
        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If

        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then
            SQLQuery += " WHERE " & Filter
        End If
        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then
            SQLQuery += " ORDER BY " & Sort
        End If

        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        Dim dt As DataTable = MSSqlSrv.GetDataTable(SQLQuery, Me._DBConn, {TableField_IDDocRifatTestata, TableField_IDAliquotaIVA}, 360)
        dt.TableName = TableName
        Return dt
    End Function


#End Region

#Region " New & Dispose "
    ''' <summary>
    ''' Opened by the constructor and shared by every method; Dispose closes it only if it is still
    ''' open.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing
    Private _DBParams As TPCommonDB.MSSqlServer.DBParameters

    Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)
        Me._DBParams = DBParams
        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        Me._DBConn = MSSqlSrv.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' disposedValue is set on every call, so a second Dispose does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Me._DBConn.State = ConnectionState.Open Then
                    Me._DBConn.Close()
                    Me._DBConn.Dispose()
                    Me._DBConn = Nothing
                End If
            End If
        End If

        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
