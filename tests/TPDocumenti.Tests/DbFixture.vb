Imports System.Data.SqlClient
Imports TPCommonDB

''' <summary>
''' Starts the SQL Server stand-in on a free port of 127.0.0.1, in front of the MariaDB that db/setup.sh
''' started, and points DBParams at it. The database is $TPDOC_DB (default TPDocumenti).
''' </summary>
Public Class DbFixture
    Implements IDisposable

    Public ReadOnly DBParams As MSSqlServer.DBParameters
    Private ReadOnly _Server As SqlServerStandIn.TdsServer

    Public Sub New()
        _Server = New SqlServerStandIn.TdsServer(0, If(Environment.GetEnvironmentVariable("MARIADB_CONNECTION"),
                                                       "Server=127.0.0.1;Port=3306;User ID=tpdoc;Password=tpdoc"))
        _Server.Start()
        DBParams = New MSSqlServer.DBParameters With {.Server = "127.0.0.1", .Port = _Server.Port,
            .Database = If(Environment.GetEnvironmentVariable("TPDOC_DB"), "TPDocumenti"), .User = "tpdoc", .Password = "tpdoc"}
    End Sub

    ''' <summary>Runs a set-up statement whose values are @p0, @p1, …; returns the rows affected.</summary>
    Public Function Exec(SQL As String, ParamArray Values() As Object) As Integer
        Using Conn = New MSSqlServer().OpenDBConn(DBParams), Cmd = NewCommand(SQL, Conn, Values)
            Return Cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The first value of a query whose values are @p0, @p1, …</summary>
    Public Function Scalar(SQL As String, ParamArray Values() As Object) As Object
        Using Conn = New MSSqlServer().OpenDBConn(DBParams), Cmd = NewCommand(SQL, Conn, Values)
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Function NewCommand(SQL As String, Conn As SqlConnection, Values() As Object) As SqlCommand
        Dim Cmd As New SqlCommand(SQL, Conn)
        For i = 0 To Values.Length - 1
            Cmd.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
        Next
        Return Cmd
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Server.Stop()
    End Sub

End Class

<CollectionDefinition("db")>
Public Class DbCollection
    Implements ICollectionFixture(Of DbFixture)
End Class
