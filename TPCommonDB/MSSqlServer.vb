Imports System.Data.SqlClient

''' <summary>
''' Data access over System.Data.SqlClient: connections, plain statements, tables and stored procedures.
''' Holds no state of its own.
''' </summary>
Public Class MSSqlServer

    ''' <summary>Where the database is.</summary>
    Public Class DBParameters
        Public Server As String = "127.0.0.1"
        Public Port As Integer = 1433
        Public Database As String
        Public User As String
        Public Password As String
    End Class

    ''' <summary>Kind of result ExecStoredProcedure gives back.</summary>
    Public Enum ReturnValueType
        None = 0
        ExecReturnValue
        Scalar
        NoValue
        NoReturnValue
        NoRecordset
        DataReader
        IDataReader
        Reader
    End Enum

    ''' <summary>A stored procedure call: its parameters, and the names of its timestamp and ID output parameters.</summary>
    Public Class StoredProcedureProperty
        Public Name As String
        Public TimeStampFieldName As String
        Public IDFieldName As String
        Public ParametersName() As String
        Public ParametersValue() As Object
        Public TimeStampFieldValue As Object
        Public IDFieldValue As Object

        Public Sub New(Name As String, Optional TimeStampFieldName As String = Nothing, Optional IDFieldName As String = Nothing)
            Me.Name = Name
            Me.TimeStampFieldName = TimeStampFieldName
            Me.IDFieldName = IDFieldName
        End Sub
    End Class

    Public Function GetConnString(DBParams As DBParameters, Optional LoadBalanceTimeout As Integer = 0, Optional ConnectTimeout As Integer = 15) As String
        Dim Builder As New SqlConnectionStringBuilder With {
            .DataSource = DBParams.Server & "," & DBParams.Port,
            .InitialCatalog = DBParams.Database,
            .UserID = DBParams.User,
            .Password = DBParams.Password,
            .Encrypt = False,
            .LoadBalanceTimeout = LoadBalanceTimeout,
            .ConnectTimeout = ConnectTimeout}
        Return Builder.ConnectionString
    End Function

    ''' <summary>An open connection.</summary>
    Public Function OpenDBConn(DBParams As DBParameters, Optional LoadBalanceTimeout As Integer = 0, Optional ConnectTimeout As Integer = 15) As SqlConnection
        Dim Conn As New SqlConnection(GetConnString(DBParams, LoadBalanceTimeout, ConnectTimeout))
        Conn.Open()
        Return Conn
    End Function

    Private Function NewCommand(SQL As String, Conn As SqlConnection, Timeout As Integer) As SqlCommand
        Dim Cmd As New SqlCommand(SQL, Conn)
        If Timeout > 0 Then Cmd.CommandTimeout = Timeout
        Return Cmd
    End Function

    ''' <summary>The first column of the first row, Nothing when there is no row.</summary>
    Public Function ExecuteScalar(SQL As String, Conn As SqlConnection, Optional Timeout As Integer = 0) As Object
        Using Cmd = NewCommand(SQL, Conn, Timeout)
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Rows affected.</summary>
    Public Function ExecuteNonQuery(SQL As String, Conn As SqlConnection, Optional Timeout As Integer = 0) As Integer
        Using Cmd = NewCommand(SQL, Conn, Timeout)
            Return Cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteReader(SQL As String, Conn As SqlConnection, Behavior As CommandBehavior, Optional Timeout As Integer = 0) As SqlDataReader
        Using Cmd = NewCommand(SQL, Conn, Timeout)
            Return Cmd.ExecuteReader(Behavior)
        End Using
    End Function

    ''' <summary>A reader on a connection of its own; pass CommandBehavior.CloseConnection so that closing the reader closes it.</summary>
    Public Function ExecuteReader(SQL As String, ConnString As String, Behavior As CommandBehavior, Optional Timeout As Integer = 0) As SqlDataReader
        Dim Conn As New SqlConnection(ConnString)
        Conn.Open()
        Return ExecuteReader(SQL, Conn, Behavior, Timeout)
    End Function

    ''' <summary>The rows of a query, with the key column as primary key.</summary>
    Public Function GetDataTable(SQL As String, Conn As SqlConnection, KeyField As String, Optional Timeout As Integer = 0) As DataTable
        Return GetDataTable(SQL, Conn, New String() {KeyField}, Timeout)
    End Function

    ''' <summary>The rows of a query, with the key columns (those the query returns) as primary key.</summary>
    Public Function GetDataTable(SQL As String, Conn As SqlConnection, KeyFields() As String, Optional Timeout As Integer = 0) As DataTable
        Dim Table As New DataTable
        Using Adapter As New SqlDataAdapter(NewCommand(SQL, Conn, Timeout))
            Adapter.Fill(Table)
        End Using
        Dim Keys As New List(Of DataColumn)
        For Each Key In KeyFields
            If Table.Columns.Contains(Key) Then Keys.Add(Table.Columns(Key))
        Next
        If Keys.Count > 0 Then Table.PrimaryKey = Keys.ToArray()
        Return Table
    End Function

    ''' <summary>The columns of a table or view, with no rows.</summary>
    Public Function GetTableSchema(TableName As String, Conn As SqlConnection) As DataTable
        Dim Table As New DataTable(TableName)
        Using Adapter As New SqlDataAdapter(NewCommand("SELECT * FROM " & TableName & " WHERE 1 = 0", Conn, 0))
            Adapter.Fill(Table)
        End Using
        Return Table
    End Function

    Private Shared Function SameName(A As String, B As String) As Boolean
        Return B IsNot Nothing AndAlso String.Equals(A.TrimStart("@"c), B.TrimStart("@"c), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Runs a stored procedure: ParametersName(i) gets ParametersValue(i); the timestamp and ID
    ''' parameters are sent as output parameters and read back into TimeStampFieldValue and IDFieldValue.
    ''' Returns the reader for DataReader, IDataReader and Reader, True for NoRecordset, else Nothing.
    ''' </summary>
    Public Function ExecStoredProcedure(SP As StoredProcedureProperty, Conn As SqlConnection,
                                        Optional ReturnValue As ReturnValueType = ReturnValueType.None,
                                        Optional Timeout As Integer = 0) As Object
        Dim Cmd = NewCommand(SP.Name, Conn, Timeout)
        Cmd.CommandType = CommandType.StoredProcedure
        Dim TimeStampParam As SqlParameter = Nothing
        Dim IDParam As SqlParameter = Nothing
        If SP.ParametersName IsNot Nothing Then
            For i = 0 To SP.ParametersName.Length - 1
                Dim Value As Object = If(i < SP.ParametersValue.Length, SP.ParametersValue(i), Nothing)
                Dim Param = Cmd.Parameters.AddWithValue(SP.ParametersName(i), If(Value, DBNull.Value))
                If SameName(SP.ParametersName(i), SP.TimeStampFieldName) Then
                    Param.SqlDbType = SqlDbType.VarBinary
                    Param.Size = 8
                    Param.Direction = ParameterDirection.InputOutput
                    TimeStampParam = Param
                ElseIf SameName(SP.ParametersName(i), SP.IDFieldName) Then
                    Param.SqlDbType = SqlDbType.BigInt
                    Param.Direction = ParameterDirection.InputOutput
                    IDParam = Param
                End If
            Next
        End If

        Select Case ReturnValue
            Case ReturnValueType.DataReader, ReturnValueType.IDataReader, ReturnValueType.Reader
                Return Cmd.ExecuteReader()
        End Select

        Cmd.ExecuteNonQuery()
        If TimeStampParam IsNot Nothing Then SP.TimeStampFieldValue = TimeStampParam.Value
        If IDParam IsNot Nothing Then SP.IDFieldValue = IDParam.Value
        Cmd.Dispose()
        If ReturnValue = ReturnValueType.NoRecordset Then Return True
        Return Nothing
    End Function

End Class
