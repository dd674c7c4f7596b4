''' <summary>
''' Reads of the master-data classes on their own connection. The values of a statement are
''' parameters named @p0, @p1, … in the order given.
''' </summary>
Friend Module AnagDB

    Private Function NewCommand(Conn As SqlConnection, SQL As String, Values() As Object) As SqlCommand
        Dim Cmd As New SqlCommand(SQL, Conn)
        For i = 0 To Values.Length - 1
            Cmd.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
        Next
        Return Cmd
    End Function

    ''' <summary>The first value of the first row; Nothing when there is no row.</summary>
    Friend Function GetScalar(Conn As SqlConnection, SQL As String, ParamArray Values() As Object) As Object
        Using Cmd = NewCommand(Conn, SQL, Values)
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The first row of a query; Nothing when there is none.</summary>
    Friend Function GetRow(Conn As SqlConnection, SQL As String, ParamArray Values() As Object) As DataRow
        Dim Table = GetTable(Conn, SQL, Values)
        Return If(Table.Rows.Count = 0, Nothing, Table.Rows(0))
    End Function

    Friend Function GetTable(Conn As SqlConnection, SQL As String, ParamArray Values() As Object) As DataTable
        Dim Table As New DataTable
        Using Cmd = NewCommand(Conn, SQL, Values), Adapter As New SqlDataAdapter(Cmd)
            Adapter.Fill(Table)
        End Using
        Return Table
    End Function

    ''' <summary>
    ''' The rows of a table for ItemList: the Fields columns (all when Nothing), Filter and Sort
    ''' being SQL fragments for WHERE and ORDER BY; the key columns present become the primary key.
    ''' </summary>
    Friend Function ItemList(Conn As SqlConnection, TableName As String, Keys() As String,
                             Fields() As String, Filter As String, Sort As String) As DataTable
        Dim SQL = "SELECT " & If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(", ", Fields)) & " FROM " & TableName
        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQL &= " ORDER BY " & Sort
        Return New MSSqlServer().GetDataTable(SQL, Conn, Keys)
    End Function

End Module
