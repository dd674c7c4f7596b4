Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports MySqlConnector

''' <summary>A client parameter of an RPC request.</summary>
Friend Class TdsParam
    Public Name As String
    Public IsOutput As Boolean
    Public Type As TdsType
    Public Value As Object
End Class

''' <summary>One client connection: reads TDS requests and answers them from its own MariaDB connection.</summary>
Friend Class TdsSession
    Private Const TokDone As Byte = &HFD, TokDoneProc As Byte = &HFE, TokDoneInProc As Byte = &HFF
    Private Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttn As Integer = &H20
    Private Const CmdSelect As Integer = &HC1

    ''' <summary>Parameters (name, mode) of each procedure, by database and procedure name.</summary>
    Private Shared ReadOnly ProcParams As New ConcurrentDictionary(Of String, List(Of String()))(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly _Client As TcpClient
    Private ReadOnly _Stream As NetworkStream
    Private ReadOnly _W As TdsWriter
    Private ReadOnly _MariaDb As String
    Private _Db As MySqlConnection
    Private _DbName As String = ""

    Public Sub New(Client As TcpClient, MariaDb As String, Spid As Integer)
        _Client = Client
        _Stream = Client.GetStream()
        _W = New TdsWriter(_Stream) With {.Spid = Spid}
        _MariaDb = MariaDb
    End Sub

    Public Sub Run()
        Try
            Do
                Dim Type As Byte
                Dim Msg = ReadMessage(Type)
                ' A MariaDB connection lost meanwhile (server restart, idle time-out) is opened again.
                If _Db IsNot Nothing AndAlso (Type = 1 OrElse Type = 3) AndAlso Not _Db.Ping() Then
                    Try
                        _Db.Close() : _Db.Open()
                    Catch ex As Exception
                    End Try
                End If
                Select Case Type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(Msg)
                    Case &H1 : Batch(Msg)
                    Case &H3 : Rpc(Msg)
                    Case &H6 : WriteDone(TokDone, DoneAttn, 0, 0)
                    Case Else
                        ' Request types other than pre-login, login, batch, RPC and attention get
                        ' an error here. SQL Server also serves others, such as bulk load and
                        ' transaction manager requests.
                        WriteError(50000, String.Format("Request type {0} is not supported by the stand-in", Type), "")
                        WriteDone(TokDone, DoneError, 0, 0)
                End Select
                _W.Finish()
            Loop
        Catch ex As Exception
            ' The client went away (or the stream broke): the session ends.
        Finally
            _Db?.Dispose()
            _Client.Dispose()
        End Try
    End Sub

    ''' <summary>Reads the packets of one message up to EOM; status bits such as RESETCONNECTION are accepted.</summary>
    Private Function ReadMessage(ByRef Type As Byte) As Byte()
        Dim Body As New MemoryStream
        Dim Header(7) As Byte
        Dim First = True
        Do
            _Stream.ReadExactly(Header, 0, 8)
            If First Then Type = Header(0) : First = False
            Dim Len = (CInt(Header(2)) << 8) Or Header(3)
            If Len > 8 Then
                Dim Data(Len - 9) As Byte
                _Stream.ReadExactly(Data, 0, Len - 8)
                Body.Write(Data, 0, Data.Length)
            End If
        Loop While (Header(1) And 1) = 0
        Return Body.ToArray()
    End Function

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (not supported: no TLS), INSTOPT, THREADID, MARS (off).
        Dim Options = {New Byte() {&H10, 0, &HF, &HA0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim Offset = Options.Length * 5 + 1
        For i = 0 To Options.Length - 1
            _W.WriteByte(CByte(i)) : _W.WriteUInt16BE(Offset) : _W.WriteUInt16BE(Options(i).Length)
            Offset += Options(i).Length
        Next
        _W.WriteByte(&HFF)
        For Each o In Options
            _W.WriteBytes(o)
        Next
    End Sub

    ''' <summary>
    ''' Only the packet size and the database are read from the login. User name and password are
    ''' never checked, unlike SQL Server, which authenticates them. An empty database name falls
    ''' back to the database in the MariaDB connection string, not to a login's default database.
    ''' </summary>
    Private Sub Login(Msg As Byte())
        Dim r As New TdsReader(Msg)
        r.Pos = 8
        Dim PacketSize = r.ReadInt32()
        r.Pos = 68
        Dim DbOffset = r.ReadUInt16(), DbLen = r.ReadUInt16()
        _DbName = Encoding.Unicode.GetString(Msg, DbOffset, DbLen * 2)
        Try
            Dim csb As New MySqlConnectionStringBuilder(_MariaDb) With {.AllowUserVariables = True, .ConvertZeroDateTime = True}
            If _DbName <> "" Then csb.Database = _DbName
            _DbName = csb.Database
            _Db = New MySqlConnection(csb.ConnectionString)
            _Db.Open()
        Catch ex As Exception
            WriteError(4060, String.Format("Cannot open database ""{0}"" requested by the login. {1}", _DbName, ex.Message), "")
            WriteDone(TokDone, DoneError, 0, 0)
            Return
        End Try
        WriteEnvChange(1, _DbName, "master")
        ' SQL collation (type 7): 5 bytes, no old value.
        _W.WriteByte(&HE3) : _W.WriteUInt16(8) : _W.WriteByte(7) : _W.WriteByte(5) : _W.WriteBytes(TdsType.Collation) : _W.WriteByte(0)
        ' LOGINACK: interface SQL, TDS 7.4, program name, version 16.0.
        Const ProgName = "Microsoft SQL Server"
        _W.WriteByte(&HAD) : _W.WriteUInt16(1 + 4 + 1 + ProgName.Length * 2 + 4)
        _W.WriteByte(1) : _W.WriteBytes({&H74, 0, 0, 4}) : _W.WriteBVarchar(ProgName) : _W.WriteBytes({16, 0, 0, 0})
        If PacketSize < 512 OrElse PacketSize > 32767 Then PacketSize = 4096
        WriteEnvChange(4, PacketSize.ToString(), "4096")
        WriteDone(TokDone, 0, 0, 0)
        _W.PacketSize = PacketSize
    End Sub

    Private Sub WriteEnvChange(Type As Byte, NewValue As String, OldValue As String)
        _W.WriteByte(&HE3) : _W.WriteUInt16(3 + 2 * (NewValue.Length + OldValue.Length))
        _W.WriteByte(Type) : _W.WriteBVarchar(NewValue) : _W.WriteBVarchar(OldValue)
    End Sub

    Private Sub WriteDone(Token As Byte, Status As Integer, CurCmd As Integer, Count As Long)
        _W.WriteByte(Token) : _W.WriteUInt16(Status) : _W.WriteUInt16(CurCmd) : _W.WriteInt64(Count)
    End Sub

    Private Sub WriteError(Number As Integer, Message As String, ProcName As String)
        Message = If(Message, "")
        If Message.Length > 4000 Then Message = Message.Substring(0, 4000)
        Const Server = "SqlServerStandIn"
        ProcName = If(ProcName, "")
        _W.WriteByte(&HAA)
        _W.WriteUInt16(4 + 1 + 1 + 2 + Message.Length * 2 + 1 + Server.Length * 2 + 1 + Math.Min(255, ProcName.Length) * 2 + 4)
        _W.WriteInt32(Number) : _W.WriteByte(1) : _W.WriteByte(16)
        _W.WriteUsVarchar(Message) : _W.WriteBVarchar(Server) : _W.WriteBVarchar(ProcName) : _W.WriteInt32(1)
    End Sub

    Private Sub WriteError(ex As Exception, ProcName As String)
        Dim Number = 50000
        Dim my = TryCast(ex, MySqlException)
        If my IsNot Nothing AndAlso my.Number > 0 AndAlso my.SqlState <> "45000" Then Number = my.Number
        WriteError(Number, ex.Message, ProcName)
    End Sub

    Private Sub Batch(Msg As Byte())
        Dim r As New TdsReader(Msg)
        r.SkipAllHeaders()
        Dim Sql = r.ReadUnicode((Msg.Length - r.Pos) \ 2)
        Try
            Dim Count = RunSql(Sql, Nothing, False)
            WriteDone(TokDone, If(Count >= 0, DoneCount, 0), 0, Math.Max(Count, 0))
        Catch ex As Exception When Not TypeOf ex Is IOException
            WriteError(ex, "")
            WriteDone(TokDone, DoneError, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites and runs a T-SQL text on MariaDB and sends each result set followed by DONE (DONEINPROC in
    ''' an RPC). Returns MariaDB's rows affected (-1 when no statement changed rows).
    ''' </summary>
    Private Function RunSql(Sql As String, Params As IEnumerable(Of MySqlParameter), InProc As Boolean) As Integer
        Dim Bits As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim FmtOnly As Boolean
        Dim Text = TSqlRewriter.Rewrite(Sql, Bits, FmtOnly)
        If Text = "" Then Return -1
        Return RunMariaDb(Text, Params, InProc, Bits, FmtOnly)
    End Function

    Private Function RunMariaDb(Text As String, Params As IEnumerable(Of MySqlParameter), InProc As Boolean,
                                Optional Bits As ISet(Of String) = Nothing, Optional FmtOnly As Boolean = False) As Integer
        Using Cmd As New MySqlCommand(Text, _Db)
            Cmd.CommandTimeout = 0
            If Params IsNot Nothing Then Cmd.Parameters.AddRange(Params.ToArray())
            Using Rd = Cmd.ExecuteReader()
                Do
                    If Rd.FieldCount > 0 Then SendResultSet(Rd, If(InProc, TokDoneInProc, TokDone), Bits, FmtOnly)
                Loop While Rd.NextResult()
                Return Rd.RecordsAffected
            End Using
        End Using
    End Function

    Private Sub SendResultSet(Rd As MySqlDataReader, DoneToken As Byte, Bits As ISet(Of String), FmtOnly As Boolean)
        Dim Cols = Rd.GetColumnSchema()
        Dim Types = Cols.Select(Function(c) TdsType.FromColumn(c, Bits IsNot Nothing AndAlso Bits.Contains(c.ColumnName))).ToArray()
        _W.WriteByte(&H81) : _W.WriteUInt16(Cols.Count)
        For i = 0 To Cols.Count - 1
            _W.WriteInt32(0) : _W.WriteUInt16(&H9) ' user type; flags: nullable, updatable unknown
            Types(i).WriteInfo(_W)
            _W.WriteBVarchar(Cols(i).ColumnName)
        Next
        Dim Rows = 0L
        Dim Values(Cols.Count - 1) As Object
        While Not FmtOnly AndAlso Rd.Read()
            Rd.GetValues(Values)
            Dim Mark = _W.Length
            Try
                _W.WriteByte(&HD1)
                For i = 0 To Cols.Count - 1
                    Types(i).WriteValue(_W, Values(i))
                Next
            Catch
                _W.Truncate(Mark)
                Throw
            End Try
            Rows += 1
            _W.FlushFull()
        End While
        WriteDone(DoneToken, DoneMore Or DoneCount, CmdSelect, Rows)
    End Sub

    Private Sub Rpc(Msg As Byte())
        Dim Name = ""
        Try
            Dim r As New TdsReader(Msg)
            r.SkipAllHeaders()
            Dim NameLen = r.ReadUInt16()
            If NameLen = &HFFFF Then
                Dim ProcId = r.ReadUInt16()
                ' Only procedure id 10 (sp_executesql) is accepted. SQL Server also takes its
                ' other special procedure ids, such as those for sp_prepare and sp_execute.
                If ProcId <> 10 Then Throw New NotSupportedException(String.Format("Procedure id {0} is not supported by the stand-in", ProcId))
                Name = "sp_executesql"
            Else
                Name = r.ReadUnicode(NameLen)
            End If
            r.ReadUInt16() ' option flags
            Dim Params As New List(Of TdsParam)
            While Not r.AtEnd AndAlso r.Data(r.Pos) <> &HFF AndAlso r.Data(r.Pos) <> &H80
                Dim p As New TdsParam With {.Name = r.ReadBVarchar()}
                p.IsOutput = (r.ReadByte() And 1) <> 0
                p.Type = TdsType.Read(r)
                p.Value = p.Type.ReadValue(r)
                Params.Add(p)
            End While
            Dim Count As Integer
            If Name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Count = RunSql(CStr(Params(0).Value),
                               Params.Skip(2).Select(Function(p) New MySqlParameter(p.Name, p.Value)), True)
                WriteReturnStatus(0)
            Else
                Count = CallProcedure(Name, Params)
            End If
            WriteDone(TokDoneProc, If(Count >= 0, DoneCount, 0), 0, Math.Max(Count, 0))
        Catch ex As Exception When Not TypeOf ex Is IOException
            WriteError(ex, Name)
            WriteDone(TokDoneProc, DoneError, 0, 0)
        End Try
    End Sub

    Private Sub WriteReturnStatus(Value As Integer)
        _W.WriteByte(&H79) : _W.WriteInt32(Value)
    End Sub

    ''' <summary>
    ''' Runs a MariaDB procedure: client parameters matched by name (case-blind, without @) against the
    ''' procedure's; missing ones are NULL; OUT/INOUT go through user variables and come back as
    ''' RETURNVALUE for the client's output parameters; an OUT RETURN_VALUE is the return status.
    ''' </summary>
    Private Function CallProcedure(Name As String, Params As List(Of TdsParam)) As Integer
        Dim ProcName = Name.Replace("[", "").Replace("]", "")
        ProcName = ProcName.Substring(ProcName.LastIndexOf("."c) + 1)
        Try
            Return CallProcedure(ProcName, GetProcParams(ProcName), Params)
        Catch
            ' The procedure may have been redefined: its parameters are read again next time.
            ProcParams.TryRemove(_DbName & "." & ProcName, Nothing)
            Throw
        End Try
    End Function

    Private Function CallProcedure(ProcName As String, Declared As List(Of String()), Params As List(Of TdsParam)) As Integer
        Dim Sent As New Dictionary(Of String, TdsParam)(StringComparer.OrdinalIgnoreCase)
        For Each p In Params
            Dim Bare = p.Name.TrimStart("@"c)
            If Not Declared.Any(Function(d) d(0).Equals(Bare, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ArgumentException(String.Format("Procedure or function {0} has no parameter named {1}.", ProcName, p.Name))
            End If
            Sent(Bare) = p
        Next

        Dim Pre As New List(Of String), Args As New List(Of String), OutVars As New List(Of String)
        Dim MyParams As New List(Of MySqlParameter)
        Dim OutIndex As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To Declared.Count - 1
            Dim PName = Declared(i)(0), Mode = Declared(i)(1)
            Dim p As TdsParam = Nothing
            Sent.TryGetValue(PName, p)
            If p IsNot Nothing Then MyParams.Add(New MySqlParameter("@p" & i, p.Value))
            If Mode = "IN" Then
                Args.Add(If(p Is Nothing, "NULL", "@p" & i))
            Else
                Pre.Add(String.Format("SET @_o{0} = {1}", i, If(p IsNot Nothing AndAlso Mode = "INOUT", "@p" & i, "NULL")))
                Args.Add("@_o" & i)
                OutIndex(PName) = OutVars.Count
                OutVars.Add("@_o" & i)
            End If
        Next
        Pre.Add(String.Format("CALL `{0}`({1})", ProcName, String.Join(", ", Args)))
        Dim Count = RunMariaDb(String.Join("; ", Pre), MyParams, True)

        Dim OutValues(OutVars.Count - 1) As Object
        If OutVars.Count > 0 Then
            Using Cmd As New MySqlCommand("SELECT " & String.Join(", ", OutVars), _Db), Rd = Cmd.ExecuteReader()
                Rd.Read()
                Rd.GetValues(OutValues)
            End Using
        End If
        Dim Rv = 0
        If OutIndex.ContainsKey("RETURN_VALUE") AndAlso Not IsDBNull(OutValues(OutIndex("RETURN_VALUE"))) Then Rv = CInt(OutValues(OutIndex("RETURN_VALUE")))
        WriteReturnStatus(Rv)
        For i = 0 To Params.Count - 1
            Dim p = Params(i)
            If Not p.IsOutput Then Continue For
            Dim Bare = p.Name.TrimStart("@"c)
            Dim Value = If(OutIndex.ContainsKey(Bare), OutValues(OutIndex(Bare)), p.Value)
            _W.WriteByte(&HAC) : _W.WriteUInt16(i) : _W.WriteBVarchar(p.Name) : _W.WriteByte(1)
            _W.WriteInt32(0) : _W.WriteUInt16(1)
            p.Type.WriteInfo(_W)
            p.Type.WriteValue(_W, Value)
        Next
        Return Count
    End Function

    Private Function GetProcParams(ProcName As String) As List(Of String())
        Dim Key = _DbName & "." & ProcName
        Dim Found As List(Of String()) = Nothing
        If ProcParams.TryGetValue(Key, Found) Then Return Found
        Dim Exists = False
        Found = New List(Of String())
        Const Sql = "SELECT p.PARAMETER_NAME, p.PARAMETER_MODE FROM information_schema.ROUTINES r " &
                    "LEFT JOIN information_schema.PARAMETERS p ON p.SPECIFIC_SCHEMA = r.ROUTINE_SCHEMA AND p.SPECIFIC_NAME = r.ROUTINE_NAME " &
                    "AND p.ROUTINE_TYPE = 'PROCEDURE' AND p.ORDINAL_POSITION > 0 " &
                    "WHERE r.ROUTINE_SCHEMA = DATABASE() AND r.ROUTINE_NAME = @n AND r.ROUTINE_TYPE = 'PROCEDURE' ORDER BY p.ORDINAL_POSITION"
        Using Cmd As New MySqlCommand(Sql, _Db)
            Cmd.Parameters.AddWithValue("@n", ProcName)
            Using Rd = Cmd.ExecuteReader()
                While Rd.Read()
                    Exists = True
                    If Not Rd.IsDBNull(0) Then Found.Add({Rd.GetString(0), Rd.GetString(1).ToUpperInvariant()})
                End While
            End Using
        End Using
        If Not Exists Then Throw New ArgumentException(String.Format("Could not find stored procedure '{0}'.", ProcName))
        ProcParams(Key) = Found
        Return Found
    End Function

End Class
