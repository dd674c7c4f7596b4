Imports System.Data.SqlClient
Imports TPCommon
Imports TPCommonDB
Imports TPCommonDB.MSSqlServer

''' <summary>
''' Reads and writes the header rows of goods-transfer documents on SQL Server through a single
''' connection, which the constructor opens, every method shares and Dispose closes. Reads for
''' listings and single items go through the view, which adds columns such as CodPVSorg and
''' CodPVDest, while inserts, updates and deletes go through stored procedures. Data moves between
''' the database and the DocTrasfMerciTestata structure either by GetItem, which reads one row from
''' a data reader, or by DataRow2Item, which converts a row returned by ItemList. The TimeStamp that
''' insert and update return is sent back on later updates and deletes. Paging needs GetPageCount
''' and GetPageIDs to be called with the same page size and filter.
''' </summary>
Public Class DocTrasfMerciTestate : Implements IDisposable
    ''' <summary>
    ''' Opened once in the constructor and passed to every query in the class; Dispose closes and
    ''' releases it.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing
    ''' <summary>
    ''' Used by GetItemID, GetNumeroDocTestata, Count and the export-flag updates; GetItem,
    ''' GetItemIDs and ItemList read from ViewName instead.
    ''' </summary>
    Public Const TableName As String = "DocTrasfMerciTestata"
    Public Const ViewName As String = "viewDocTrasfMerciTestata"
    Public Const TableField_ID As String = "IDDocTrasfMerciTestata"
    Public Const TableField_IDPVSorg As String = "IDPVSorg"
    Public Const TableField_IDPVDest As String = "IDPVDest"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_Numero As String = "Numero"
    Public Const TableField_Suffisso As String = "Suffisso"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_Imponibile As String = "Imponibile"
    Public Const TableField_Imposta As String = "Imposta"
    Public Const TableField_NumColli As String = "NumColli"
    Public Const TableField_FLIsDocRif As String = "FLIsDocRif"
    Public Const TableField_FLEsportato As String = "FLEsportato"
    Public Const TableField_Nota As String = "Nota"
    ''' <summary>
    ''' Row version column; its value is carried in the structure's TimeStamp and passed back to the
    ''' update and delete procedures.
    ''' </summary>
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    ''' <summary>
    ''' No stored column is read under this name here; ItemList adds a computed column called
    ''' Totale.
    ''' </summary>
    Public Const TableField_Totale As String = "Totale"
    Public Const TableField_CodPVSorg As String = "CodPVSorg"
    Public Const TableField_DescrPVSorg As String = "DescrPVSorg"
    Public Const TableField_CodPVDest As String = "CodPVDest"
    Public Const TableField_DescrPVDest As String = "DescrPVDest"
    Public Const TableField_DescrStato As String = "DescrStato"

    Public Const CaptionField_CodPVSorg As String = "Cod. PV Sorg."
    Public Const CaptionField_DescrPVSorg As String = "Descr. PV Sorg."
    Public Const CaptionField_CodPVDest As String = "Cod. PV Dest."
    Public Const CaptionField_DescrPVDest As String = "Descr. PV Dest."
    Public Const CaptionField_DescrStato As String = "Stato"
    Public Const CaptionField_Numero As String = "Numero"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_Imponibile As String = "Imponibile"
    Public Const CaptionField_Imposta As String = "Imposta"
    Public Const CaptionField_Totale As String = "Totale"

    ''' <summary>
    ''' Returned by CheckItem; only the first failing check is reported.
    ''' </summary>
    Public Enum CheckItemResult
        OK = 0
        DataObbligatoria = 1
        PuntoVenditaSorgObbligatorio = 2
        PuntoVenditaDestObbligatorio = 3
        PVDestSorgIdentici = 4
    End Enum

    ''' <summary>
    ''' Stored as a Short and sent to the procedures as numeric text, so DaVerificare is sent as
    ''' "999". GetPageIDs sorts CodStato descending, so DaVerificare rows come before Verificato
    ''' rows.
    ''' </summary>
    Public Enum Stato As Short
        Verificato = 1
        DaVerificare = 999
    End Enum

    Public Enum TipoValorizzazione
        UltimoPrezzoAcq = 1
        PrezzoVendita = 2
        PrezzoVendita2 = 3
    End Enum

    ''' <summary>
    ''' In-memory copy of one header row; -1 in ID, Numero or either point-of-sale ID means "not
    ''' set".
    ''' </summary>
    Public Structure DocTrasfMerciTestata
        Public ID As Long
        Public IDPVSorg As Integer
        Public IDPVDest As Integer
        Public CodStato As Stato
        Public Numero As Integer
        Public Suffisso As String
        Public Data As Date
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public NumColli As Integer
        Public IsDocRif As Boolean
        Public Nota As String
        Public TimeStamp As Object
        Public CodPVSorg As String
        Public CodPVDest As String

        ''' <summary>
        ''' The -1 values are meaningful elsewhere: AddItem reads the number back when Numero is -1,
        ''' and CheckItem rejects -1 point-of-sale IDs. Data defaults to Now so the date check in
        ''' CheckItem passes.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPVSorg = -1
            IDPVDest = -1
            CodStato = Stato.Verificato
            Numero = -1
            Suffisso = String.Empty
            Data = Now
            Imponibile = 0
            Imposta = 0
            NumColli = 0
            IsDocRif = False
            Nota = String.Empty
            TimeStamp = Nothing
            CodPVSorg = String.Empty
            CodPVDest = String.Empty
        End Sub
    End Structure

    ''' <summary>
    ''' The date is formatted as a yyyyMMdd literal, so any time part of Data is dropped from the
    ''' comparison. The result stays -1 when the scalar result is Nothing.
    ''' </summary>
    Public Function GetItemID(ByVal IDPVSorg As Integer, ByVal Numero As Integer, ByVal Data As Date) As Long
        Dim sSQL As String = "SELECT {0} FROM {1} WHERE IDPVSorg = {2} AND Numero = {3} AND Data = '{4:yyyyMMdd}'"
        sSQL = String.Format(sSQL, TableField_ID, TableName, IDPVSorg, Numero, Data)

        GetItemID = -1
        Dim oRes As Object = New MSSqlServer().ExecuteScalar(sSQL, _DBConn)
        If oRes IsNot Nothing Then GetItemID = oRes
    End Function

    ''' <summary>
    ''' Filter and Sort are appended verbatim as WHERE and ORDER BY clauses against the view, so
    ''' they must use the view's column names.
    ''' </summary>
    Public Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Long()
        Dim sSQL As String = String.Format("SELECT {0} FROM {1}", TableField_ID, ViewName)
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then sSQL &= " ORDER BY " & Sort

        GetItemIDs = {}
        ' A 360-second command timeout is used; the reader is closed after the loop.
        Dim SqlRead As SqlDataReader = New MSSqlServer().ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
        While SqlRead.Read
            ' The array grows by one element for each row read, so an empty result returns a
            ' zero-length array.
            ReDim Preserve GetItemIDs(0 To GetItemIDs.GetUpperBound(0) + 1)
            ' Each ID passes through CInt before it is stored in the Long array, so it must fit in
            ' Integer range.
            GetItemIDs.SetValue(CInt(SqlRead.Item(TableField_ID)), GetItemIDs.GetUpperBound(0))
        End While
        SqlRead.Close()
    End Function

    ''' <summary>
    ''' Used by AddItem to read back the number stored for a row that was inserted with Numero -1.
    ''' </summary>
    Public Function GetNumeroDocTestata(ByVal IDDocTrasfMerciTestata As Long) As Integer
        Dim sSQL As String = String.Format("SELECT Numero FROM {0} WHERE IDDocTrasfMerciTestata = {1}", TableName, IDDocTrasfMerciTestata)
        GetNumeroDocTestata = New MSSqlServer().ExecuteScalar(sSQL, _DBConn)
    End Function

    ''' <summary>
    ''' Reads from the view, so the Cod columns are filled in. When no row matches, the defaults are
    ''' returned and ID stays -1, which callers can test.
    ''' </summary>
    Public Function GetItem(ByVal IDDocTrasfMerciTestata As Long) As DocTrasfMerciTestata
        Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE IDDocTrasfMerciTestata = {1}", ViewName, IDDocTrasfMerciTestata)
        Dim SqlRead As SqlDataReader = New MSSqlServer().ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow, 360)
        GetItem = New DocTrasfMerciTestata
        GetItem.SetDefault()
        ' The Finally clause closes the reader even when a column conversion throws.
        Try
            If SqlRead.Read Then
                GetItem.ID = SqlRead(TableField_ID)
                GetItem.IDPVSorg = SqlRead(TableField_IDPVSorg)
                GetItem.IDPVDest = SqlRead(TableField_IDPVDest)
                GetItem.CodStato = SqlRead(TableField_CodStato)
                GetItem.Numero = SqlRead("Numero")
                GetItem.Suffisso = SqlRead(TableField_Suffisso).ToString
                GetItem.Data = SqlRead("Data")
                GetItem.Imponibile = SqlRead("Imponibile")
                GetItem.Imposta = SqlRead("Imposta")
                GetItem.NumColli = SqlRead(TableField_NumColli)
                GetItem.Nota = SqlRead(TableField_Nota).ToString
                ' Kept as an Object so it can be passed back unchanged to UpdItem or DelItem.
                GetItem.TimeStamp = SqlRead(TableField_TimeStampCol)
                GetItem.CodPVSorg = SqlRead(TableField_CodPVSorg).ToString
                GetItem.CodPVDest = SqlRead(TableField_CodPVDest).ToString
                GetItem.IsDocRif = SqlRead(TableField_FLIsDocRif)
            End If
        Finally
            SqlRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Item is passed ByRef because ID, TimeStamp and possibly Numero are written back into the
    ''' caller's copy after the insert.
    ''' </summary>
    Public Sub AddItem(ByRef Item As DocTrasfMerciTestata)
        ' The constructor receives the names of the timestamp and ID parameters. After execution
        ' their values are read from TimeStampFieldValue and IDFieldValue.
        Dim SPParams As New MSSqlServer.StoredProcedureProperty("uspInsDocTrasfMerciTestata", "@TimeStampCol", "@IDDocTrasfMerciTestata")
        With SPParams
            ' Names and values are matched by position, so both arrays must keep the same order
            ' and length.
            .ParametersName = {"@IDPVSorg", _
                               "@IDPVDest", _
                               "@CodStato", _
                               "@Numero", _
                               "@Suffisso", _
                               "@Data", _
                               "@Imponibile", _
                               "@Imposta", _
                               "@NumColli", _
                               "@FLIsDocRif", _
                               "@Nota", _
                               "@TimeStampCol", _
                               "@IDDocTrasfMerciTestata"}
            ' The last two values, Nothing and -1L, fill the timestamp and ID slots that the
            ' procedure returns.
            .ParametersValue = {Item.IDPVSorg, _
                                Item.IDPVDest, _
                                Item.CodStato.ToString("D"), _
                                Item.Numero, _
                                Item.Suffisso, _
                                Item.Data, _
                                Item.Imponibile, _
                                Item.Imposta, _
                                Item.NumColli, _
                                Item.IsDocRif, _
                                Item.Nota, _
                                Nothing, -1L}
        End With
        Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        ' The returned ID goes through CInt, which narrows it to Integer range before it is stored
        ' in the Long field.
        Item.ID = CInt(SPParams.IDFieldValue)
        Item.TimeStamp = SPParams.TimeStampFieldValue

        Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.FileLog, String.Format("Save testata Trasf. Merci ID:{0} IDPVSorg:{1} IDPVDest:{2} Numero:{3} Data:{4:dd/MM/yyyy}", Item.ID, Item.IDPVSorg, Item.IDPVDest, Item.Numero, Item.Data), Nothing, Nothing)

        ' If the item was inserted with Numero -1, the stored number is read back by ID so the
        ' caller sees the saved value.
        If Item.Numero.Equals(-1) Then
            Item.Numero = GetNumeroDocTestata(Item.ID)
        End If
    End Sub

    Public Sub UpdItem(ByRef Item As DocTrasfMerciTestata)
        ' No ID output name is given because the ID does not change on update.
        Dim SPParams As New MSSqlServer.StoredProcedureProperty("uspUpdDocTrasfMerciTestata", "@TimeStampCol", Nothing)
        With SPParams
            ' This array has one more name than AddItem's because the ID comes first and both the
            ' original and the new timestamp are included; the values list below follows the same
            ' order.
            .ParametersName = {"@IDDocTrasfMerciTestata",
                               "@IDPVSorg", _
                               "@IDPVDest", _
                               "@CodStato", _
                               "@Numero", _
                               "@Suffisso", _
                               "@Data", _
                               "@Imponibile", _
                               "@Imposta", _
                               "@NumColli", _
                               "@FLIsDocRif", _
                               "@Nota", _
                               "@OriginalTimeStampCol",
                               "@TimeStampCol"}
            .ParametersValue = {Item.ID, _
                                Item.IDPVSorg, _
                                Item.IDPVDest, _
                                Item.CodStato.ToString("D"), _
                                Item.Numero, _
                                Item.Suffisso, _
                                Item.Data, _
                                Item.Imponibile, _
                                Item.Imposta, _
                                Item.NumColli, _
                                Item.IsDocRif, _
                                Item.Nota, _
                                Item.TimeStamp, Nothing}
        End With
        Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.FileLog, String.Format("Save testata Trasf. Merci ID:{0} IDPVSorg:{1} IDPVDest:{2} Numero:{3} Data:{4:dd/MM/yyyy}", Item.ID, Item.IDPVSorg, Item.IDPVDest, Item.Numero, Item.Data), Nothing, Nothing)

        ' Refreshed only after the procedure and the log write have both completed.
        Item.TimeStamp = SPParams.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Sends only the ID and the held TimeStamp; nothing is read back, so Item is passed ByVal.
    ''' </summary>
    Public Sub DelItem(ByVal Item As DocTrasfMerciTestata)
        Dim SPParams As New MSSqlServer.StoredProcedureProperty("uspDelDocTrasfMerciTestata", Nothing, Nothing)
        With SPParams
            .ParametersName = {"@IDDocTrasfMerciTestata", "@TimeStampCol"}
            .ParametersValue = {Item.ID, Item.TimeStamp}
        End With
        Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' The Fields names are joined with commas into the select list, and an empty or missing array
    ''' selects *. Filter and Sort are appended verbatim against the view.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim sSQL As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            sSQL = String.Format(sSQL, "*", ViewName)
        Else
            sSQL = String.Format(sSQL, String.Join(",", Fields), ViewName)
        End If

        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then sSQL &= " WHERE " & Filter
        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then sSQL &= " ORDER BY " & Sort

        ItemList = New MSSqlServer().GetDataTable(sSQL, _DBConn, TableField_ID, 360)
        ' Totale is added only when both source columns were selected. It is a DataTable
        ' expression column, so with Imponibile 100 and Imposta 22 Totale reads 122.
        If ItemList.Columns.Contains("Imponibile") AndAlso _
           ItemList.Columns.Contains("Imposta") Then
            ItemList.Columns.Add(New DataColumn("Totale", GetType(Decimal), "Imponibile" & " + " & "Imposta"))
        End If
    End Function

    ''' <summary>
    ''' Counts rows in the table rather than the view, so Filter must use the table's columns.
    ''' </summary>
    Public Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer
        Dim sSQL As String = "SELECT COUNT(*) FROM DocTrasfMerciTestata"
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter

        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.FileLog, "DocTrasfMerciTestate.GetPageCount: '" & sSQL & "'", Nothing, Nothing)
        GetPageCount = 0
        Dim Cnt As Integer = New MSSqlServer().ExecuteScalar(sSQL, _DBConn)
        ' Division rounded up. For example, 45 rows with 20 per page gives 45 \ 20 = 2, and the
        ' remainder of 5 adds one page, making 3. Zero rows gives 0 pages without dividing, so
        ' MaxPageRows must be above zero only when rows exist.
        If Cnt > 0 Then
            GetPageCount = Cnt \ MaxPageRows
            If Cnt Mod MaxPageRows <> 0 Then GetPageCount += 1
        End If

    End Function

    ''' <summary>
    ''' The filter is applied inside the CTE before rows are numbered, so numbering runs over the
    ''' filtered set only, ordered by CodStato and then Data, both descending.
    ''' </summary>
    Public Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As String()

        Dim PageIDs() As String = {}
        Dim sSQL As String = "SELECT IDDocTrasfMerciTestata, ROW_NUMBER() OVER (ORDER BY CodStato DESC, Data DESC) AS RowNum FROM DocTrasfMerciTestata"
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
        ' Page 3 with 20 rows per page gives a window of rows 41 to 60. A page past the end yields
        ' an empty array.
        Dim MinPageRowRecords As Integer = (MaxPageRows * (PageNumber - 1)) + 1
        Dim MaxPageRowRecords As Integer = MinPageRowRecords + MaxPageRows - 1
        sSQL = String.Format("WITH tmp AS ({0}) SELECT IDDocTrasfMerciTestata FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", sSQL, MinPageRowRecords, MaxPageRowRecords)
        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.FileLog, "DocTrasfMerciTestate.GetPageIDs: '" & sSQL & "'", Nothing, Nothing)

        Using SqlRead As SqlDataReader = New MSSqlServer().ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
            While SqlRead.Read
                ReDim Preserve PageIDs(0 To PageIDs.GetUpperBound(0) + 1)
                ' IDs are returned as strings in row-number order.
                PageIDs(PageIDs.GetUpperBound(0)) = SqlRead(TableField_ID).ToString
            End While
        End Using

        Return PageIDs
    End Function

    ''' <summary>
    ''' The checks run in order and the first failure is returned. If both point-of-sale IDs are -1,
    ''' the missing source is reported, not PVDestSorgIdentici.
    ''' </summary>
    Public Function CheckItem(ByRef Item As DocTrasfMerciTestata) As CheckItemResult
        ' A date of 1/1/1900 counts as "no date".
        If Item.Data = #1/1/1900# Then Return CheckItemResult.DataObbligatoria
        If Item.IDPVSorg.Equals(-1) Then Return CheckItemResult.PuntoVenditaSorgObbligatorio
        If Item.IDPVDest.Equals(-1) Then Return CheckItemResult.PuntoVenditaDestObbligatorio
        If Item.IDPVSorg.Equals(Item.IDPVDest) Then Return CheckItemResult.PVDestSorgIdentici
        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Counts against the table, so Filter must use the table's columns.
    ''' </summary>
    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer

        Dim sSQL As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter

        Return New MSSqlServer().ExecuteScalar(sSQL, _DBConn)
    End Function

    ''' <summary>
    ''' Works as a test-and-set: the update matches only while FLIsDocRif is 0. It returns True only
    ''' for the call that changes the flag, and False when the flag was already set or the ID does
    ''' not exist.
    ''' </summary>
    Public Function CheckDocRif(ByVal IDDocTrasfMerciTestata As Long) As Boolean
        Dim sSQL As String = String.Format("UPDATE DocTrasfMerciTestata " &
                                           "SET FLIsDocRif = 1 " &
                                           "WHERE IDDocTrasfMerciTestata = {0} " &
                                           "AND FLIsDocRif = 0", IDDocTrasfMerciTestata)
        Return New MSSqlServer().ExecuteNonQuery(sSQL, _DBConn, 30) > 0
    End Function

    ''' <summary>
    ''' A null or empty array does nothing. Each ID is updated by its own statement, so if one
    ''' statement throws, the IDs before it have already been flagged.
    ''' </summary>
    Public Sub SetExportFlag(ByVal IDsDocTrasfMerciTestata() As Long)
        If IDsDocTrasfMerciTestata Is Nothing OrElse Not IDsDocTrasfMerciTestata.Length > 0 Then
            Exit Sub
        End If

        Dim DBOSql As New MSSqlServer
        Dim sSQL As String = "UPDATE {0} SET FLEsportato = 1 WHERE IDDocTrasfMerciTestata = {1}"
        For Each IDDocTrasfMerciTestata As Long In IDsDocTrasfMerciTestata
            DBOSql.ExecuteNonQuery(String.Format(sSQL, TableName, IDDocTrasfMerciTestata), _DBConn, 30)
        Next
    End Sub

    ''' <summary>
    ''' Single-ID overload that runs the same statement as the array version.
    ''' </summary>
    Public Sub SetExportFlag(ByVal IDDocTrasfMerciTestata As Long)
        Dim DBOSql As New MSSqlServer
        Dim sSQL As String = "UPDATE {0} SET FLEsportato = 1 WHERE IDDocTrasfMerciTestata = {1}"
        DBOSql.ExecuteNonQuery(String.Format(sSQL, TableName, IDDocTrasfMerciTestata), _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Expects a row that contains every column read here, so an ItemList call with a restricted
    ''' Fields list must include them.
    ''' </summary>
    Public Function DataRow2Item(ByVal ItemRow As DataRow) As DocTrasfMerciTestata
        DataRow2Item = New DocTrasfMerciTestata
        DataRow2Item.SetDefault()
        DataRow2Item.ID = ItemRow.Item(TableField_ID)
        ' Any negative ID, such as -5, becomes -1 so the rest of the class treats the row as
        ' unsaved.
        If DataRow2Item.ID < 0 Then
            DataRow2Item.ID = -1
        End If
        DataRow2Item.IDPVSorg = ItemRow.Item(TableField_IDPVSorg)
        DataRow2Item.IDPVDest = ItemRow.Item(TableField_IDPVDest)
        DataRow2Item.CodStato = ItemRow.Item(TableField_CodStato)
        DataRow2Item.Numero = ItemRow.Item("Numero")
        If DataRow2Item.Numero < 0 Then
            DataRow2Item.Numero = -1
        End If
        DataRow2Item.Suffisso = ItemRow.Item(TableField_Suffisso).ToString.Trim
        DataRow2Item.Data = ItemRow.Item("Data")
        DataRow2Item.Imponibile = ItemRow.Item("Imponibile")
        DataRow2Item.Imposta = ItemRow.Item("Imposta")
        DataRow2Item.IsDocRif = ItemRow.Item(TableField_FLIsDocRif)
        DataRow2Item.NumColli = ItemRow.Item(TableField_NumColli)
        DataRow2Item.Nota = ItemRow.Item(TableField_Nota).ToString.Trim
        ' TimeStamp is left Nothing, and CodPVSorg and CodPVDest stay empty. Reload the row with
        ' GetItem when the row version is needed for UpdItem or DelItem.
        DataRow2Item.TimeStamp = Nothing
    End Function

    ''' <summary>
    ''' Opens the shared connection immediately, so every instance holds a connection until it is
    ''' disposed.
    ''' </summary>
    Sub New(ByVal DBParams As DBParameters)
        Dim DBO As New MSSqlServer
        _DBConn = DBO.OpenDBConn(DBParams, 400, 120)
    End Sub


    ''' <summary>
    ''' Keeps a repeated Dispose call from doing the cleanup twice.
    ''' </summary>
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The connection is closed, released and cleared only when it is still open.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Suppresses finalization because the cleanup has already been done here.
        GC.SuppressFinalize(Me)
    End Sub
End Class
