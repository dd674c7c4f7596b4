' A stand-in for SQL Server, for development and tests: it speaks just enough TDS 7.4 on 127.0.0.1 for
' System.Data.SqlClient (login, SQL batches, stored procedure calls, sp_executesql) and hands each
' statement on to MariaDB through MySqlConnector, rewriting the T-SQL that MariaDB reads differently
' (TSqlRewriter.vb).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>Listens on 127.0.0.1 and serves each client connection on a thread of its own.</summary>
Public Class TdsServer
    Implements IDisposable

    Private ReadOnly _RequestedPort As Integer
    Private ReadOnly _MariaDb As String
    Private ReadOnly _Clients As New List(Of TcpClient)
    Private _Listener As TcpListener
    Private _Port As Integer
    Private _NextSpid As Integer = 50

    ''' <param name="Port">TCP port; 0 picks a free one.</param>
    ''' <param name="MariaDbConnectionString">Server, port, user and password of MariaDB (no database: each login names its own).</param>
    Public Sub New(Port As Integer, MariaDbConnectionString As String)
        _RequestedPort = Port
        _MariaDb = MariaDbConnectionString
    End Sub

    ''' <summary>The port listened on (after Start).</summary>
    Public ReadOnly Property Port As Integer
        Get
            Return _Port
        End Get
    End Property

    ''' <summary>Starts listening and accepting in the background; returns at once.</summary>
    Public Sub Start()
        _Listener = New TcpListener(IPAddress.Loopback, _RequestedPort)
        _Listener.Start()
        _Port = CType(_Listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "TdsServer accept"}
        t.Start()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim Client As TcpClient
            Try
                Client = _Listener.AcceptTcpClient()
            Catch
                Exit Do
            End Try
            SyncLock _Clients
                _Clients.Add(Client)
            End SyncLock
            Dim Spid = Interlocked.Increment(_NextSpid)
            Dim t As New Thread(Sub()
                                    Try
                                        Client.NoDelay = True
                                        Call New TdsSession(Client, _MariaDb, Spid).Run()
                                    Catch
                                        Client.Dispose()
                                    End Try
                                    SyncLock _Clients
                                        _Clients.Remove(Client)
                                    End SyncLock
                                End Sub) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ''' <summary>Stops listening and closes the client connections.</summary>
    Public Sub [Stop]()
        _Listener?.Stop()
        SyncLock _Clients
            For Each c In _Clients
                c.Dispose()
            Next
            _Clients.Clear()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

End Class

''' <summary>dotnet run --project stubs/SqlServer -- [--port 1433] [--mariadb "Server=…;Port=…;User ID=…;Password=…"]</summary>
Module Program

    Sub Main(Args As String())
        Dim Port = 1433
        Dim MariaDb = If(Environment.GetEnvironmentVariable("MARIADB_CONNECTION"), "Server=127.0.0.1;Port=3306;User ID=tpdoc;Password=tpdoc")
        For i = 0 To Args.Length - 2
            If Args(i) = "--port" Then Port = CInt(Args(i + 1))
            If Args(i) = "--mariadb" Then MariaDb = Args(i + 1)
        Next
        Dim Server As New TdsServer(Port, MariaDb)
        Server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1,{0} (Enter stops it)", Server.Port)
        ' With no console input (e.g. nohup … &) it runs until killed.
        If Console.ReadLine() Is Nothing Then Thread.Sleep(Timeout.Infinite)
        Server.Stop()
    End Sub

End Module
