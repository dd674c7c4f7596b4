' Reads, lists, pages, counts and saves production document header rows in SQL Server, using the
' nested structure as the in-memory row. The constructor opens one connection that every method
' shares, and Dispose closes it, so an instance must be disposed once the calls are done. GetItem
' and ItemList read the view, while Count, GetPageCount and GetPageIDs query the table, so their
' filters may use only that object's columns. Inserts, updates and deletes go through stored
' procedures. AddItem writes the new ID and timestamp back into the caller's structure, and
' UpdItem sends the timestamp the structure holds as the original value and then keeps the
' returned one, so a row should come from GetItem or AddItem before it is updated or deleted.
Imports TPCommon
Imports TPCommonDB.MSSqlServer
Imports System.Data.SqlClient

Public Class DocProdTestate
    Implements IDisposable

    ''' <summary>
    ''' Set by the constructor and passed to every query and stored-procedure call; Dispose sets it
    ''' back to Nothing.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    ' Table und View
    Public Const TableName As String = "DocProdTestata"
    ''' <summary>
    ''' Source for GetItem and ItemList; the descriptive fields below are read from here rather than
    ''' from the table.
    ''' </summary>
    Public Const ViewName As String = "viewDocProdTestata"

    ' Fields
    Public Const TableField_ID As String = "IDDocProdTestata"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDRepProd As String = "IDRepProd"
    Public Const TableField_IDMagProd As String = "IDMagProd"
    Public Const TableField_IDOperatoreProd As String = "IDOperatoreProd"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_Numero As String = "Numero"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_Imponibile As String = "Imponibile"
    Public Const TableField_Imposta As String = "Imposta"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    '--- Campi View ---
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_DescrStato As String = "DescrStato"
    Public Const TableField_RagioneSocialePV As String = "RagioneSocialePV"
    Public Const TableField_PartitaIVAPV As String = "PartitaIVAPV"
    Public Const TableField_CodiceFiscalePV As String = "CodiceFiscalePV"
    Public Const TableField_IndirizzoPV As String = "IndirizzoPV"
    Public Const TableField_LocalitaPV As String = "LocalitaPV"
    Public Const TableField_IndirizzoPVSede As String = "IndirizzoPVSede"
    Public Const TableField_LocalitaPVSede As String = "LocalitaPVSede"
    Public Const TableField_DescrRepProd As String = "DescrRepProd"
    Public Const TableField_DescrMagProd As String = "DescrMagProd"
    Public Const TableField_DescrOperatoreProd As String = "DescrOperatoreProd"
    ''' <summary>
    ''' ItemList adds a computed column with this name to its result.
    ''' </summary>
    Public Const TableField_Totale As String = "Totale"

    ' Caption View
    Public Const CaptionField_CodPV As String = "Cod. PV"
    Public Const CaptionField_DescrPV As String = "Descr. PV"
    Public Const CaptionField_DescrTipo As String = "Tipo"
    Public Const CaptionField_DescrStato As String = "Stato"
    Public Const CaptionField_DescrRepProd As String = "Reparto"
    Public Const CaptionField_DescrMagProd As String = "Magazzino"
    Public Const CaptionField_DescrOperatoreProd As String = "Operatore"
    Public Const CaptionField_Numero As String = "Numero"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_Imponibile As String = "Imponibile"
    Public Const CaptionField_Imposta As String = "Imposta"
    Public Const CaptionField_Totale As String = "Totale"

    ''' <summary>
    ''' Sent to the stored procedures as numeric strings through ToString("D"), so DaVerificare
    ''' becomes "999"; GetPageIDs sorts CodStato descending, which puts 999 rows before 1 rows.
    ''' </summary>
    Public Enum Stato As Short
        Verificato = 1
        DaVerificare = 999
    End Enum
    ''' <summary>
    ''' Also sent as a numeric string, e.g. EntrataMagScaricoMateriePrime becomes "2".
    ''' </summary>
    Public Enum Tipo
        UscitaMagCaricoMateriePrime = 1
        EntrataMagScaricoMateriePrime = 2
    End Enum

    ''' <summary>
    ''' Each non-OK value names the first missing field that CheckItem finds, in the order it checks
    ''' them.
    ''' </summary>
    Public Enum CheckItemResult
        OK = 0
        DataObbligatoria = 1
        IDPVObbligatorio = 2
        IDRepProdObbligatorio = 3
        IDMagProdObbligatorio = 4
        IDOperatoreProdObbligatorio = 5
    End Enum

    Structure DocProdTestata
        Public ID As Long
        Public IDPV As Integer
        Public IDRepProd As Integer
        Public IDMagProd As Integer
        Public IDOperatoreProd As Integer
        Public CodTipo As DocProdTestate.Tipo
        Public CodStato As DocProdTestate.Stato
        Public Numero As String
        Public Data As Date
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public Nota As String
        Public TimeStamp As Object

        ''' <summary>
        ''' -1 marks an unset ID, and the "-1" Numero tells AddItem to read the number back from the
        ''' database after the insert.
        ''' </summary>
        Sub SetDefault()
            Me.ID = -1
            Me.IDPV = -1
            Me.IDRepProd = -1
            Me.IDMagProd = -1
            Me.IDOperatoreProd = -1
            Me.CodTipo = Tipo.UscitaMagCaricoMateriePrime
            Me.CodStato = Stato.Verificato
            Me.Numero = "-1"
            ' Today's date never equals the date CheckItem rejects, so a defaulted item passes the
            ' date check.
            Me.Data = Now.Date
            Me.Imponibile = 0
            Me.Imposta = 0
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Used by AddItem to fetch the Numero stored for a newly inserted row.
    ''' </summary>
    Function GetNumeroDocTestata(ByVal IDDocProdTestata As Long) As String
        Dim sSQL As String = String.Format("SELECT Numero FROM {0} WHERE IDDocProdTestata = {1}", TableName, IDDocProdTestata)

        Return New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn).ToString
    End Function
    Function GetItem(ByVal IDDocProdTestata As Long) As DocProdTestata
        Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE IDDocProdTestata = {1}", ViewName, IDDocProdTestata)
        Dim SQLDataReader As SqlDataReader = New TPCommonDB.MSSqlServer().ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleRow Or CommandBehavior.SingleResult, 360)
        Dim ret As DocProdTestate.DocProdTestata

        ret = New DocProdTestate.DocProdTestata
        ret.SetDefault()
        ' When no row matches, ret keeps its SetDefault values, so a caller can spot a missing row
        ' by ID = -1.
        Try
            If SQLDataReader.Read Then
                ' Numero and Nota pass through ToString, so a NULL there becomes an empty string;
                ' the other columns are converted directly from the reader value and are expected
                ' to be non-null.
                ret.ID = SQLDataReader(TableField_ID)
                ret.IDPV = SQLDataReader(TableField_IDPV)
                ret.IDRepProd = SQLDataReader(TableField_IDRepProd)
                ret.IDMagProd = SQLDataReader(TableField_IDMagProd)
                ret.IDOperatoreProd = SQLDataReader(TableField_IDOperatoreProd)
                ret.CodTipo = SQLDataReader(TableField_CodTipo)
                ret.CodStato = SQLDataReader(TableField_CodStato)
                ret.Numero = SQLDataReader(TableField_Numero).ToString
                ret.Data = SQLDataReader(TableField_Data)
                ret.Imponibile = SQLDataReader(TableField_Imponibile)
                ret.Imposta = SQLDataReader(TableField_Imposta)
                ret.Nota = SQLDataReader(TableField_Nota).ToString.Trim
                ret.TimeStamp = SQLDataReader(TableField_TimeStampCol)
            End If
        Finally
            ' Runs even if a conversion throws, so the shared connection is not left with an open
            ' reader.
            SQLDataReader.Close()
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' ByRef so the caller's structure receives the new ID and timestamp, and the stored Numero
    ''' when it was left at "-1".
    ''' </summary>
    Sub AddItem(ByRef Item As DocProdTestata)
        ' The timestamp and ID field names tell the procedure wrapper which output values to
        ' expose afterwards through TimeStampFieldValue and IDFieldValue.
        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsDocProdTestata", TableField_TimeStampCol, TableField_ID)

        ' Names and values are matched by position, so both arrays must keep the same length and
        ' order.
        SPInfo.ParametersName = New String() {"@" & TableField_IDPV, "@" & TableField_IDRepProd, "@" & TableField_IDMagProd, "@" & TableField_IDOperatoreProd, _
                                              "@" & TableField_CodTipo, "@" & TableField_CodStato, "@" & TableField_Numero, "@" & TableField_Data, _
                                              "@" & TableField_Imponibile, "@" & TableField_Imposta, "@" & TableField_Nota, _
                                              "@" & TableField_TimeStampCol, "@" & TableField_ID}
        ' The last two values, Nothing and -1, fill the timestamp and ID parameters whose results
        ' are read back after the call.
        SPInfo.ParametersValue = New Object() {Item.IDPV, Item.IDRepProd, Item.IDMagProd, Item.IDOperatoreProd, _
                                               Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.Numero, Item.Data, _
                                               Item.Imponibile, Item.Imposta, Item.Nota, _
                                               Nothing, -1}

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SPInfo, _DBConn)

        Item.ID = SPInfo.IDFieldValue
        Item.TimeStamp = SPInfo.TimeStampFieldValue
        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.ApplicationLogger, String.Format("Save testata Produzione ID:{0} IDPV:{1} IDRepProd:{2} IDMagProd:{3} IDOperatoreProd:{4} Numero:{5} Data:{6:dd/MM/yyyy}", _
                                                                                          Item.ID, Item.IDPV, Item.IDRepProd, Item.IDMagProd, Item.IDOperatoreProd, Item.Numero, Item.Data))

        ' Only a Numero still at the SetDefault marker is reloaded, using the ID just returned by
        ' the insert.
        If Item.Numero.Equals("-1") Then Item.Numero = GetNumeroDocTestata(Item.ID)
    End Sub
    Sub UpdItem(ByRef Item As DocProdTestata)
        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspUpdDocProdTestata", TableField_TimeStampCol)

        SPInfo.ParametersName = New String() {"@" & TableField_ID, "@" & TableField_IDPV, "@" & TableField_IDRepProd, "@" & TableField_IDMagProd, "@" & TableField_IDOperatoreProd, _
                                              "@" & TableField_CodTipo, "@" & TableField_CodStato, "@" & TableField_Numero, "@" & TableField_Data, _
                                              "@" & TableField_Imponibile, "@" & TableField_Imposta, "@" & TableField_Nota, _
                                              "@Original" & TableField_TimeStampCol, "@" & TableField_TimeStampCol}
        SPInfo.ParametersValue = New Object() {Item.ID, Item.IDPV, Item.IDRepProd, Item.IDMagProd, Item.IDOperatoreProd, _
                                               Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.Numero, Item.Data, _
                                               Item.Imponibile, Item.Imposta, Item.Nota, _
                                               Item.TimeStamp, Nothing}

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SPInfo, _DBConn)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.ApplicationLogger, String.Format("Save testata Produzione ID:{0} IDPV:{1} IDRepProd:{2} IDMagProd:{3} IDOperatoreProd:{4} Numero:{5} Data:{6:dd/MM/yyyy}", _
                                                                                          Item.ID, Item.IDPV, Item.IDRepProd, Item.IDMagProd, Item.IDOperatoreProd, Item.Numero, Item.Data))

        Item.TimeStamp = SPInfo.TimeStampFieldValue
    End Sub
    Sub DelItem(ByVal Item As DocProdTestata)
        ' No ID or timestamp field is named, because nothing is read back after a delete.
        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspDelDocProdTestata", Nothing, Nothing)

        SPInfo.ParametersName = New String() {"@" & TableField_ID, "@" & TableField_TimeStampCol}
        ' The item's timestamp is sent along with its ID, so it should be the value last returned
        ' by GetItem, AddItem or UpdItem.
        SPInfo.ParametersValue = New Object() {Item.ID, Item.TimeStamp}

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SPInfo, _DBConn)
    End Sub
    ''' <summary>
    ''' Filter and Sort are pasted in as raw SQL text after WHERE and ORDER BY; for example, Fields
    ''' {"Numero","Data"} with Filter "CodStato = 999" gives "SELECT Numero,Data FROM
    ''' viewDocProdTestata WHERE CodStato = 999".
    ''' </summary>
    Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim sSQL As String = "SELECT {0} FROM {1}"

        ' Nothing or an empty array selects every column of the view.
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            sSQL = String.Format(sSQL, "*", ViewName)
        Else
            sSQL = String.Format(sSQL, String.Join(",", Fields), ViewName)
        End If

        ' Blank or whitespace-only Filter and Sort are ignored.
        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then
            sSQL = String.Concat(sSQL, " WHERE ", Filter)
        End If
        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then
            sSQL = String.Concat(sSQL, " ORDER BY ", Sort)
        End If

        Dim dt As DataTable = New TPCommonDB.MSSqlServer().GetDataTable(sSQL, _DBConn, TableField_ID, 360)

        ' The expression column is added only when both source columns were selected, because its
        ' expression needs them; for example, 100.00 + 22.00 gives a Totale of 122.00.
        If dt.Columns.Contains(TableField_Imponibile) AndAlso dt.Columns.Contains(TableField_Imposta) Then
            dt.Columns.Add(New DataColumn(TableField_Totale, GetType(Decimal), String.Concat(TableField_Imponibile, " + ", TableField_Imposta)))
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Checks in a fixed order and returns on the first failure; the item is passed ByRef but never
    ''' changed.
    ''' </summary>
    Function CheckItem(ByRef Item As DocProdTestata) As CheckItemResult
        ' Only this exact date counts as missing.
        If Item.Data = #1/1/1900# Then
            Return CheckItemResult.DataObbligatoria
        ElseIf Item.IDPV.Equals(-1) Then
            Return CheckItemResult.IDPVObbligatorio
        ElseIf Item.IDRepProd.Equals(-1) Then
            Return CheckItemResult.IDRepProdObbligatorio
        ElseIf Item.IDMagProd.Equals(-1) Then
            Return CheckItemResult.IDMagProdObbligatorio
        ElseIf Item.IDOperatoreProd.Equals(-1) Then
            Return CheckItemResult.IDOperatoreProdObbligatorio
        Else
            Return CheckItemResult.OK
        End If
    End Function

    ''' <summary>
    ''' Rounds up the division: 45 rows at 20 per page gives 45 \ 20 = 2, and the remainder of 5
    ''' adds a page, so 3; zero rows gives 0 pages. MaxPageRows must be positive because it is used
    ''' as a divisor.
    ''' </summary>
    Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer
        Dim sSQL As String

        sSQL = "SELECT COUNT(*) FROM DocProdTestata"
        If String.IsNullOrWhiteSpace(Filter) = False Then
            sSQL &= " WHERE " & Filter
        End If

        Log.WriteLog(Log.LevelType.Trace, Log.LoggerType.ApplicationLogger, "DocProdTestate.GetPageCount: '" & sSQL & "'", Nothing, Nothing)

        Dim NumPages = 0
        ' The scalar result is converted implicitly to Integer.
        Dim NumRows As Integer = New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn)
        If NumRows > 0 Then
            NumPages = NumRows \ MaxPageRows
            If NumRows Mod MaxPageRows <> 0 Then NumPages += 1
        End If

        Return NumPages
    End Function
    ''' <summary>
    ''' PageNumber is 1-based and uses the same Filter and MaxPageRows as GetPageCount, so both
    ''' methods agree on which rows exist.
    ''' </summary>
    Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As String()
        Dim ids() As String = {}
        Dim sSQL As String

        ' Rows to check (CodStato 999) come first, newest Data first within each state; the Filter
        ' is applied before numbering, so RowNum counts only matching rows.
        sSQL = "SELECT IDDocProdTestata, ROW_NUMBER() OVER (ORDER BY CodStato DESC, Data DESC) AS RowNum FROM DocProdTestata"
        If String.IsNullOrWhiteSpace(Filter) = False Then
            sSQL &= " WHERE " & Filter
        End If

        ' For PageNumber 3 and MaxPageRows 20, FromRec is 41 and ToRec is 60; the last page may
        ' return fewer IDs.
        Dim FromRec = MaxPageRows * (PageNumber - 1) + 1
        Dim ToRec = FromRec + MaxPageRows - 1

        ' ROW_NUMBER cannot be used directly in WHERE, so the numbered query is wrapped in a CTE
        ' and filtered there.
        sSQL = String.Format("WITH tmp AS ({0}) SELECT IDDocProdTestata FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", sSQL, FromRec, ToRec)

        Log.WriteLog(Log.LevelType.Trace, Log.LoggerType.ApplicationLogger, "DocProdTestate.GetPageIDs: '" & sSQL & "'", Nothing, Nothing)
        Using SQLDataReader As SqlDataReader = New TPCommonDB.MSSqlServer().ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
            While SQLDataReader.Read
                ' The array starts empty with upper bound -1, so the first ReDim gives one slot at
                ' index 0 and each further row adds one more.
                ReDim Preserve ids(ids.GetUpperBound(0) + 1)
                ids(ids.GetUpperBound(0)) = SQLDataReader(TableField_ID).ToString
            End While
        End Using
        Return ids
    End Function
    ''' <summary>
    ''' Counts the base table, so the Filter may reference only table columns.
    ''' </summary>
    Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim sSQL As String
        sSQL = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If String.IsNullOrWhiteSpace(Filter) = False Then
            sSQL &= " WHERE " & Filter
        End If

        Return New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn)
    End Function

    Sub New(ByVal DBParams As DBParameters)
        Dim MSSqlSrv As TPCommonDB.MSSqlServer

        MSSqlSrv = New TPCommonDB.MSSqlServer
        ' All later methods depend on this connection, so construction fails if it cannot be
        ' opened.
        _DBConn = MSSqlSrv.OpenDBConn(DBParams, 400, 120)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose call so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The connection is closed, disposed and released only when its state is Open.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' Tells the runtime not to finalize this object, since its cleanup has already run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
