Imports TPCommonDB.MSSqlServer
Imports TPCommonDB

Public Class DocAcqTestate
    Implements IDisposable


#Region "Declarations"
    ''' <summary>
    ''' Opened once in the constructor and shared by every query and stored-procedure call in the
    ''' class, so an instance must be disposed to release it.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing
    ''' <summary>
    ''' Kept only so DataRow2Item can create the LogicaGestDoc that computes the totals.
    ''' </summary>
    Private _DBParams As DBParameters

    ''' <summary>
    ''' GetItem, GetItemIDs and ItemList read ViewName to get the Cod and Descr columns. Uniqueness
    ''' checks, counts, paging and flag updates use TableName, so any Filter passed in must name
    ''' columns of the object that method queries.
    ''' </summary>
    Public Const TableName = "DocAcqTestata"
    Public Const ViewName = "viewDocAcqTestata"
    Public Const TableField_ID = "IDDocAcqTestata"
    Public Const TableField_IDPV = "IDPV"
    Public Const TableField_IDFornitore = "IDFornitore"
    Public Const TableField_IDFornitoreCeDi = "IDFornitoreCeDi"
    Public Const TableField_IDSchemaPagForn = "IDSchemaPagForn"
    Public Const TableField_CodStato = "CodStato"
    Public Const TableField_CodTipo = "CodTipo"
    Public Const TableField_Numero = "Numero"
    Public Const TableField_Data = "Data"
    Public Const TableField_DataMov = "DataMov"
    Public Const TableField_SubTotCostoAggPerc = "SubTotCostoAggPerc"
    Public Const TableField_SubTotCostoAggVal = "SubTotCostoAggVal"
    Public Const TableField_SubTotScontoPerc = "SubTotScontoPerc"
    Public Const TableField_SubTotScontoVal = "SubTotScontoVal"
    Public Const TableField_SpeseTrasportoVal = "SpeseTrasportoVal"
    Public Const TableField_SpeseTrasportoPerc = "SpeseTrasportoPerc"
    Public Const TableField_SpeseTrasportoIVA = "SpeseTrasportoIVA"
    Public Const TableField_FLMultiForn = "FLMultiForn"
    Public Const TableField_DataTrasmissione = "DataTrasmissione"

    Public Const TableField_Nota = "Nota"
    Public Const TableField_FLIsDocRif = "FLIsDocRif"
    Public Const TableField_FLEsportato = "FLEsportato"
    Public Const TableField_TimeStampCol = "TimeStampCol"

    Public Const TableField_CodPV = "CodPV" 'field della viewDocAcqTestata
    Public Const TableField_CodForn = "CodForn" 'field della viewDocAcqTestata
    Public Const TableField_CodFornCeDi = "CodFornCeDi" 'field della viewDocAcqTestata
    Public Const TableField_DescrPV = "DescrPV" 'field della viewDocAcqTestata
    Public Const TableField_DescrForn = "DescrForn" 'field della viewDocAcqTestata
    Public Const TableField_DescrFornCeDi = "DescrFornCeDi" 'field della viewDocAcqTestata
    Public Const TableField_CodIDMercato = "CodIDMercato"
    Public Const TableField_DescrTipo = "DescrTipo" 'field della viewDocAcqTestata

    Public Const TableField_DescrStato = "DescrStato" 'field della viewDocAcqTestata
    Public Const TableField_Imponibile = "Imponibile" 'field della viewDocAcqTestata
    Public Const TableField_Imposta = "Imposta" 'field della viewDocAcqTestata

    ''' <summary>
    ''' Totale exists only as a DataColumn expression that ItemList adds to its DataTable, and no
    ''' query selects it.
    ''' </summary>
    Public Const TableField_Totale = "Totale" 'not field (virtual column of viewDocAcqTestata)

    Public Const TableField_IDDocAcqTestataImport = "IDDocAcqTestataImport"
    Public Const TableField_IDDocRifatTestataImport = "IDDocRifatTestataImport"
    ''' <summary>
    ''' IDsDocRif is read as one '|'-separated string that GetItem splits, and CodPagato is read
    ''' into Pagato.
    ''' </summary>
    Public Const TableField_IDsDocRif = "IDsDocRif"
    Public Const TableField_CodPagato = "CodPagato"

    ''' <summary>
    ''' Set by the first Dispose, so later calls skip the connection cleanup.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

#End Region

#Region "Constructor/Destructor"

    ''' <summary>
    ''' The connection opens here and stays open until Dispose. The two numeric arguments go
    ''' straight to OpenDBConn.
    ''' </summary>
    Public Sub New(DBParams As DBParameters)
        _DBParams = DBParams

        Dim MSSqlSrv As New MSSqlServer
        _DBConn = MSSqlSrv.OpenDBConn(DBParams, 400, 120)

    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only an explicit Dispose (disposing True) touches the connection, and only while it is
        ' open; it is then closed, disposed and cleared in that order.
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        ' Marked disposed even when disposing is False, so a later explicit Dispose will not retry
        ' the cleanup.
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Structures"

    ''' <summary>
    ''' Carries one header row between the database and callers. AddItem and UpdItem write back the
    ''' IDs, codes, amounts, dates and Nota. The Cod and Descr text fields, DescrTipo, the import
    ''' IDs, IDsDocRif and Pagato are filled only when GetItem reads from the view.
    ''' </summary>
    Public Structure DocAcqTestata
        Public ID As Long
        Public IDPV As Integer
        Public IDFornitore As Integer
        Public IDFornitoreCeDi As Integer
        Public IDSchemaPagForn As Integer
        Public CodIDMercato As String
        Public CodStato As Stato
        Public CodTipo As Tipo
        Public Numero As String
        Public Data As Date
        Public DataMov As Date
        Public SubTotCostoAggPerc As Decimal
        Public SubTotCostoAggVal As Decimal
        Public SubTotScontoPerc As Decimal
        Public SubTotScontoVal As Decimal
        Public SpeseTrasportoVal As Decimal
        Public SpeseTrasportoPerc As Decimal
        Public SpeseTrasportoIVA As Decimal
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public MultiFornitore As Boolean
        Public DataTrasmissione As Date
        Public IsDocRif As Boolean
        Public Nota As String
        ''' <summary>
        ''' An opaque row-version value. GetItem and AddItem fill it, UpdItem sends it as the
        ''' original value and replaces it with the returned one, and DelItem sends it along with
        ''' the ID.
        ''' </summary>
        Public TimeStamp As Object
        Public CodPV As String
        Public DescrPV As String
        Public CodForn As String
        Public DescrForn As String
        Public CodFornCeDi As String
        Public DescrFornCeDi As String
        Public IDDocAcqTestataImport As Long
        Public IDDocRifatTestataImport As Long
        ''' <summary>
        ''' Starts as an empty array through SetDefault and is filled by GetItem from a
        ''' '|'-separated column. CheckDocRifConsistence takes the same kind of string array.
        ''' </summary>
        Public IDsDocRif() As String
        Public DescrTipo As String
        Public Pagato As Int16

        ''' <summary>
        ''' A bare New DocAcqTestata leaves the strings and IDsDocRif as Nothing, so every method
        ''' here that builds an item calls SetDefault first. The sentinels matter elsewhere: ID -1
        ''' marks an item not yet stored, IDPV -1 fails CheckItem, and Numero "-1" makes AddItem
        ''' re-read the stored number.
        ''' </summary>
        Sub SetDefault()
            ID = -1
            IDPV = -1
            IDFornitore = -1
            IDFornitoreCeDi = -1
            IDSchemaPagForn = -1
            CodIDMercato = String.Empty
            CodStato = Stato.Verificato_Trasmesso
            CodTipo = Tipo.Nessuno
            ' Set to "-1" rather than empty so a default item passes the NumeroObbligatorio check;
            ' AddItem later replaces it with the value stored on the row.
            Numero = "-1"
            ' Today's date keeps a default item past the DataObbligatoria check and satisfies the
            ' DataMov >= Data rule.
            Data = Now.Date
            DataMov = Now.Date
            SubTotCostoAggPerc = 0
            SubTotCostoAggVal = 0
            SubTotScontoPerc = 0
            SubTotScontoVal = 0
            SpeseTrasportoVal = 0
            SpeseTrasportoPerc = 0
            SpeseTrasportoIVA = 0
            Imponibile = 0
            Imposta = 0
            MultiFornitore = False
            ' CheckItem treats this same date as a missing Data, but this default is only ever
            ' applied to DataTrasmissione.
            DataTrasmissione = New Date(1900, 1, 1)
            IsDocRif = False
            Nota = String.Empty
            TimeStamp = Nothing
            CodPV = String.Empty
            DescrPV = String.Empty
            CodForn = String.Empty
            DescrForn = String.Empty
            CodFornCeDi = String.Empty
            DescrFornCeDi = String.Empty
            IDDocAcqTestataImport = -1
            IDDocRifatTestataImport = -1
            IDsDocRif = New String() {}
            DescrTipo = String.Empty
            Pagato = 0
        End Sub

    End Structure

#End Region

#Region "Enumerators"

    ''' <summary>
    ''' Sent to stored procedures and embedded in SQL as numeric text via ToString("D"), so Tipo.DDT
    ''' becomes "2". The numbers must match the CodTipo values stored in the table.
    ''' </summary>
    Public Enum Tipo As Short
        Nessuno = 0
        Ordine = 1
        DDT = 2
        FatturaAcc = 3
        FatturaDiff = 4
        ResoMerce = 5
        ScartiRotture = 6
        CorrezioneGiacenze = 7
        NoteCredito = 8
    End Enum
    ''' <summary>
    ''' GetPageIDs orders by CodStato descending, so DaVerificare (999) rows come before
    ''' Verificato_Trasmesso (1) rows.
    ''' </summary>
    Public Enum Stato As Short

        Verificato_Trasmesso = 1

        DaVerificare = 999
    End Enum
    ''' <summary>
    ''' CheckItem tests these conditions in a fixed order and returns only the first one that fails.
    ''' </summary>
    Public Enum CheckItemResult
        OK = 0
        TipoObbligatorio = 1
        NumeroObbligatorio = 2
        DataObbligatoria = 3
        DataMovErrata = 4
        FornitoreObbligatorio = 5
        PuntoVenditaObbligatorio = 6
        DocumentoDuplicato = 7
    End Enum
    Public Enum TipoVal As Short
        UltimoCosto = 1
        PrezzoListino = 2
    End Enum

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True when no other row shares IDFornitore, CodTipo, Numero and Data. For a new item
    ''' (ID -1) every matching row counts. For a stored item its own row is excluded, so re-checking
    ''' an unchanged document is not reported as a duplicate.
    ''' </summary>
    Private Function CheckUniqueItem(ItemID As Long, IDFornitore As Integer, CodTipo As Tipo, Numero As String, Data As Date) As Boolean
        ' In both statements a Nothing Numero becomes an empty string and single quotes are
        ' doubled, so A'1 is sent as 'A''1'. Data is written as an eight-digit yyyyMMdd literal,
        ' which drops any time part.
        Dim SQLStatement As String
        ' Compares against the ID sentinel from SetDefault; any other value, including 0, takes
        ' the update branch.
        If ItemID.Equals(-1) Then
            'caso di nuovo item
            SQLStatement = String.Format("SELECT COUNT(*) FROM {0} WHERE IDFornitore = {1} AND CodTipo = {2} AND Numero = '{3}' AND Data = '{4:yyyyMMdd}'",
                                         TableName, IDFornitore, CodTipo.ToString("D"), If(Numero, String.Empty).Replace("'", "''"), Data)
        Else
            'caso di item in update
            SQLStatement = String.Format("SELECT COUNT(*) FROM {0} WHERE IDDocAcqTestata <> {1} AND IDFornitore = {2} AND CodTipo = {3} AND Numero = '{4}' AND Data = '{5:yyyyMMdd}'",
                                         TableName, ItemID, IDFornitore, CodTipo.ToString("D"), If(Numero, String.Empty).Replace("'", "''"), Data)
        End If

        Dim objTool As New TPCommonDB.MSSqlServer()
        ' COUNT(*) yields a single number, and zero means the combination is unused.
        Dim Count As Integer = objTool.ExecuteScalar(SQLStatement, _DBConn)

        Return Count = 0
    End Function

    ''' <summary>
    ''' Filter and Sort are appended as given, as WHERE and ORDER BY text over the view; blank or
    ''' whitespace-only values are ignored.
    ''' </summary>
    Public Function GetItemIDs(Optional Filter As String = Nothing, Optional Sort As String = Nothing) As Long()
        Dim SQLStatement As String = String.Format("SELECT {0} FROM {1}", TableField_ID, ViewName)
        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQLStatement &= " WHERE " & Filter
        End If
        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQLStatement &= " ORDER BY " & Sort
        End If

        ' Starts empty, so GetUpperBound(0) is -1 and the first ReDim creates one slot. Each
        ' further row grows the array by one and keeps the earlier IDs. With no rows the result is
        ' an empty array, not Nothing.
        Dim ItemIDs As Long() = {}
        Dim objTool As New TPCommonDB.MSSqlServer()
        Dim DBReader As SqlClient.SqlDataReader = objTool.ExecuteReader(SQLStatement, _DBConn, CommandBehavior.SingleResult, 360)
        While DBReader.Read
            ReDim Preserve ItemIDs(ItemIDs.GetUpperBound(0) + 1)
            ItemIDs(ItemIDs.GetUpperBound(0)) = CInt(DBReader(TableField_ID))
        End While
        ' Closing the reader frees the shared connection for the next command.
        DBReader.Close()
        Return ItemIDs
    End Function

    ''' <summary>
    ''' Matches on the same four keys that CheckUniqueItem uses and returns -1 when ExecuteScalar
    ''' gives Nothing. DataRow2Item relies on that -1 to tell a new header from a stored one.
    ''' </summary>
    Public Function GetItemID(IDFornitore As Integer, CodTipo As Tipo, Numero As String, Data As Date) As Long
        Dim SQLStatement As String = "SELECT {0} FROM {1} WHERE IDFornitore = {2} AND CodTipo = {3} AND Numero = '{4}' AND Data = '{5:yyyyMMdd}'"
        SQLStatement = String.Format(SQLStatement, TableField_ID, TableName, IDFornitore, CodTipo.ToString("D"), If(Numero, String.Empty).Replace("'", "''"), Data)

        Dim ID As Long = -1

        Dim objTool As New TPCommonDB.MSSqlServer()
        Dim Value As Object = objTool.ExecuteScalar(SQLStatement, _DBConn)
        If Not Value Is Nothing Then
            ID = CLng(Value)
        End If
        Return ID
    End Function

    ''' <summary>
    ''' AddItem calls this after an insert to pick up the Numero the new row actually holds.
    ''' </summary>
    Public Function GetNumeroDocTestata(IDDocAcqTestata As Long) As String
        Dim SQLStatement As String = String.Format("SELECT Numero FROM {0} WHERE IDDocAcqTestata = {1}", TableName, IDDocAcqTestata)

        Dim objTool As New TPCommonDB.MSSqlServer()

        Return objTool.ExecuteScalar(SQLStatement, _DBConn).ToString
    End Function

    'Esegue il check IsDocRif nella tab DocAcqTestata
    Public Function CheckDocRif(IDDocAcqTestata As Long) As Boolean
        ' The FLIsDocRif = 0 condition makes this a one-way switch. Only the first call for an ID
        ' changes a row, so it returns True once, and False on every later call or for an unknown
        ' ID.
        Dim SQLStatement As String = String.Format("UPDATE DocAcqTestata SET FLIsDocRif = 1 WHERE IDDocAcqTestata = {0} AND FLIsDocRif = 0",
                                                    IDDocAcqTestata)

        Dim objTool As New TPCommonDB.MSSqlServer()
        Dim NumRowsAff As Long = objTool.ExecuteNonQuery(SQLStatement, _DBConn, 30)

        Return NumRowsAff > 0
    End Function

    ''' <summary>
    ''' All IDs travel in one parameter as a comma-joined string, so {"12","15"} becomes "12,15" and
    ''' an empty array sends an empty string. This uses commas, whereas GetItem splits stored
    ''' IDsDocRif on '|'.
    ''' </summary>
    Public Sub CheckDocRifConsistence(IDsDocRif() As String)
        Dim StoredProcedure As New StoredProcedureProperty("uspCheckDocAcqRifConsistence", Nothing, Nothing)
        StoredProcedure.ParametersName = {"@IDsDocAcqTestate"}
        StoredProcedure.ParametersValue = {String.Join(",", IDsDocRif)}

        Dim objTool As New TPCommonDB.MSSqlServer()
        objTool.ExecStoredProcedure(StoredProcedure, _DBConn, Nothing, 360)
    End Sub

    ''' <summary>
    ''' Reads one row from the view. When no row matches, the returned item still holds the
    ''' SetDefault values, so callers detect a miss by ID = -1.
    ''' </summary>
    Public Function GetItem(IDDocAcqTestata As Long) As DocAcqTestata
        Dim SQLStatement As String = String.Format("SELECT * FROM {0} WHERE IDDocAcqTestata = {1}", ViewName, IDDocAcqTestata)

        Dim objTool As New TPCommonDB.MSSqlServer()
        Dim DBReader As SqlClient.SqlDataReader = objTool.ExecuteReader(SQLStatement, _DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow, 360)

        Dim Item As New DocAcqTestata
        Item.SetDefault()
        Try
            If DBReader.Read() Then
                ' Columns assigned without ToString are converted implicitly and must be non-null
                ' in the view. The text columns go through ToString, which turns DBNull into an
                ' empty string.
                Item.ID = DBReader(TableField_ID)
                Item.IDPV = DBReader(TableField_IDPV)
                Item.IDFornitore = DBReader(TableField_IDFornitore)
                Item.IDFornitoreCeDi = DBReader(TableField_IDFornitoreCeDi)
                Item.IDSchemaPagForn = DBReader(TableField_IDSchemaPagForn)
                ' The stored numbers are cast to Stato and Tipo without a range check, so an
                ' unlisted code loads as a bare numeric enum value.
                Item.CodStato = DBReader(TableField_CodStato)
                Item.CodTipo = DBReader(TableField_CodTipo)
                Item.DescrTipo = DBReader(TableField_DescrTipo).ToString
                Item.Numero = DBReader(TableField_Numero).ToString
                Item.Data = DBReader(TableField_Data)
                Item.DataMov = DBReader(TableField_DataMov)
                Item.SubTotCostoAggPerc = DBReader(TableField_SubTotCostoAggPerc)
                Item.SubTotCostoAggVal = DBReader(TableField_SubTotCostoAggVal)
                Item.SubTotScontoPerc = DBReader(TableField_SubTotScontoPerc)
                Item.SubTotScontoVal = DBReader(TableField_SubTotScontoVal)
                Item.SpeseTrasportoVal = DBReader(TableField_SpeseTrasportoVal)
                Item.SpeseTrasportoPerc = DBReader(TableField_SpeseTrasportoPerc)
                Item.SpeseTrasportoIVA = DBReader(TableField_SpeseTrasportoIVA)
                Item.Imponibile = DBReader(TableField_Imponibile)
                Item.Imposta = DBReader(TableField_Imposta)
                Item.MultiFornitore = DBReader(TableField_FLMultiForn)
                Item.DataTrasmissione = DBReader(TableField_DataTrasmissione)
                Item.IsDocRif = DBReader(TableField_FLIsDocRif)
                Item.Nota = DBReader(TableField_Nota).ToString
                Item.TimeStamp = DBReader(TableField_TimeStampCol)
                Item.CodIDMercato = DBReader(TableField_CodIDMercato).ToString
                Item.CodForn = DBReader(TableField_CodForn).ToString
                Item.DescrForn = DBReader(TableField_DescrForn).ToString
                Item.CodFornCeDi = DBReader(TableField_CodFornCeDi).ToString
                Item.DescrFornCeDi = DBReader(TableField_DescrFornCeDi).ToString
                Item.CodPV = DBReader(TableField_CodPV).ToString
                Item.DescrPV = DBReader(TableField_DescrPV).ToString

                Item.IDDocAcqTestataImport = DBReader(TableField_IDDocAcqTestataImport)
                Item.IDDocRifatTestataImport = DBReader(TableField_IDDocRifatTestataImport)
                ' The value is trimmed first, so a blank column keeps the empty array from
                ' SetDefault. Otherwise it is split on '|', so "3|7" becomes {"3","7"}.
                Dim IDsDocRif As String = DBReader(TableField_IDsDocRif).ToString.Trim
                If Not String.IsNullOrEmpty(IDsDocRif) Then Item.IDsDocRif = IDsDocRif.Split("|"c)

                'NB. CodPagato è una colonna calcolata
                Item.Pagato = DBReader(TableField_CodPagato)

            End If
        Finally
            ' Closes the reader even when a conversion above throws.
            DBReader.Close()
        End Try

        Return Item
    End Function

    ''' <summary>
    ''' Item is ByRef because the new ID and TimeStamp, and sometimes Numero, are written back into
    ''' the caller's variable. ParametersName and ParametersValue are paired by position, so a new
    ''' parameter must be inserted at the same index in both arrays.
    ''' </summary>
    Public Sub AddItem(ByRef Item As DocAcqTestata)

        ' @TimeStampCol is paired with Nothing and @IDDocAcqTestata with -1 in the arrays below.
        ' The ID and TimeStamp the caller receives come from IDFieldValue and TimeStampFieldValue
        ' after the call, not from these arrays.
        Dim StoredProcedure As New StoredProcedureProperty("uspInsDocAcqTestata", "@TimeStampCol", "@IDDocAcqTestata")
        StoredProcedure.ParametersName = {"@IDPV",
                                          "@IDFornitore",
                                          "@IDFornitoreCeDi",
                                          "@IDSchemaPagForn",
                                          "@CodStato",
                                          "@CodTipo",
                                          "@Numero",
                                          "@Data",
                                          "@DataMov",
                                          "@SubTotCostoAggPerc",
                                          "@SubTotCostoAggVal",
                                          "@SubTotScontoPerc",
                                          "@SubTotScontoVal",
                                          "@SpeseTrasportoVal",
                                          "@SpeseTrasportoPerc",
                                          "@SpeseTrasportoIVA",
                                          "@Imponibile",
                                          "@Imposta",
                                          "@FLMultiForn",
                                          "@DataTrasmissione",
                                          "@Nota",
                                          "@TimeStampCol",
                                          "@IDDocAcqTestata"}
        ' Enums are sent as numeric strings ("D" format), and Numero is sent as given, including
        ' the default "-1".
        StoredProcedure.ParametersValue = {Item.IDPV,
                                           Item.IDFornitore,
                                           Item.IDFornitoreCeDi,
                                           Item.IDSchemaPagForn,
                                           Item.CodStato.ToString("D"),
                                           Item.CodTipo.ToString("D"),
                                           Item.Numero,
                                           Item.Data,
                                           Item.DataMov,
                                           Item.SubTotCostoAggPerc,
                                           Item.SubTotCostoAggVal,
                                           Item.SubTotScontoPerc,
                                           Item.SubTotScontoVal,
                                           Item.SpeseTrasportoVal,
                                           Item.SpeseTrasportoPerc,
                                           Item.SpeseTrasportoIVA,
                                           Item.Imponibile,
                                           Item.Imposta,
                                           Item.MultiFornitore,
                                           Item.DataTrasmissione,
                                           Item.Nota,
                                           Nothing,
                                           -1}

        Dim objTool As New TPCommonDB.MSSqlServer()
        objTool.ExecStoredProcedure(StoredProcedure, _DBConn, Nothing, 360)

        ' Converted with CInt, then widened into the Long ID field.
        Item.ID = CInt(StoredProcedure.IDFieldValue)
        Item.TimeStamp = StoredProcedure.TimeStampFieldValue
        ' Logged before the Numero re-read below, so a default item appears in the log with Numero
        ' -1.
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.TextFile,
                            String.Format("Save testata DocAcq ID:{0} IDFornitore:{1} IDPV:{2} Numero:{3} Data:{4:dd/MM/yyyy} CodTipo:{5}",
                                            Item.ID, Item.IDFornitore, Item.IDPV, Item.Numero, Item.Data, Item.CodTipo.ToString("D")),
                            Nothing, Nothing)

        ' "-1" is the SetDefault value. Fetching the stored Numero after the insert makes the
        ' caller's item match the row.
        If Item.Numero.Equals("-1") Then
            Item.Numero = GetNumeroDocTestata(Item.ID)
        End If

    End Sub

    Public Sub UpdItem(ByRef Item As DocAcqTestata)
        Dim StoredProcedure As New StoredProcedureProperty("uspUpdDocAcqTestata", "@TimeStampCol", Nothing)
        StoredProcedure.ParametersName = {"@IDDocAcqTestata",
                                          "@IDPV",
                                          "@IDFornitore",
                                          "@IDFornitoreCeDi",
                                          "@IDSchemaPagForn",
                                          "@CodStato",
                                          "@CodTipo",
                                          "@Numero",
                                          "@Data",
                                          "@DataMov",
                                          "@SubTotCostoAggPerc",
                                          "@SubTotCostoAggVal",
                                          "@SubTotScontoPerc",
                                          "@SubTotScontoVal",
                                          "@SpeseTrasportoVal",
                                          "@SpeseTrasportoPerc",
                                          "@SpeseTrasportoIVA",
                                          "@Imponibile",
                                          "@Imposta",
                                          "@FLMultiForn",
                                          "@DataTrasmissione",
                                          "@Nota",
                                          "@OriginalTimeStampCol",
                                          "@TimeStampCol"}
        StoredProcedure.ParametersValue = {Item.ID,
                                           Item.IDPV,
                                           Item.IDFornitore,
                                           Item.IDFornitoreCeDi,
                                           Item.IDSchemaPagForn,
                                           Item.CodStato.ToString("D"),
                                           Item.CodTipo.ToString("D"),
                                           Item.Numero,
                                           Item.Data,
                                           Item.DataMov,
                                           Item.SubTotCostoAggPerc,
                                           Item.SubTotCostoAggVal,
                                           Item.SubTotScontoPerc,
                                           Item.SubTotScontoVal,
                                           Item.SpeseTrasportoVal,
                                           Item.SpeseTrasportoPerc,
                                           Item.SpeseTrasportoIVA,
                                           Item.Imponibile,
                                           Item.Imposta,
                                           Item.MultiFornitore,
                                           Item.DataTrasmissione,
                                           Item.Nota,
                                           Item.TimeStamp,
                                           Nothing}


        Dim objTool As New TPCommonDB.MSSqlServer()
        objTool.ExecStoredProcedure(StoredProcedure, _DBConn, Nothing, 360)

        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.TextFile,
                      String.Format("Save testata DocAcq ID:{0} IDFornitore:{1} IDPV:{2} Numero:{3} Data:{4:dd/MM/yyyy} CodTipo:{5}",
                                    Item.ID, Item.IDFornitore, Item.IDPV, Item.Numero, Item.Data, Item.CodTipo.ToString("D")),
                      Nothing, Nothing)

        ' Assigned only after the call and the log succeed; if ExecStoredProcedure throws, the
        ' item keeps its previous TimeStamp.
        Item.TimeStamp = StoredProcedure.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Takes the item by value, and sends only ID and TimeStamp, which should be those from the
    ''' last load or save of that row.
    ''' </summary>
    Public Sub DelItem(Item As DocAcqTestata)
        Dim StoredProcedure As New StoredProcedureProperty("uspDelDocAcqTestata", Nothing, Nothing)
        StoredProcedure.ParametersName = {"@IDDocAcqTestata",
                                          "@TimeStampCol"}
        StoredProcedure.ParametersValue = {Item.ID,
                                           Item.TimeStamp}

        Dim objTool As New TPCommonDB.MSSqlServer()
        objTool.ExecStoredProcedure(StoredProcedure, _DBConn, Nothing, 360)

        'scrive nel Log
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.TextFile,
                     String.Format("Delete testata DocAcq ID:{0}", Item.ID), Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' When Fields is Nothing or empty, the query selects * from the view; otherwise the names are
    ''' comma-joined as given. Filter and Sort are added only when they hold non-blank text.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim SQLStatement As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQLStatement = String.Format(SQLStatement, "*", ViewName)
        Else
            SQLStatement = String.Format(SQLStatement, String.Join(",", Fields), ViewName)
        End If
        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then SQLStatement &= " WHERE " & Filter
        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then SQLStatement &= " ORDER BY " & Sort

        Dim objTool As New TPCommonDB.MSSqlServer()
        Dim Dt As DataTable = objTool.GetDataTable(SQLStatement, _DBConn, TableField_ID, 360)

        ' Totale is added only when both source columns were selected, so Fields
        ' {"Numero","Imponibile"} gives no Totale. The DataTable evaluates Imponibile + Imposta
        ' per row.
        If Dt.Columns.Contains(TableField_Imponibile) AndAlso Dt.Columns.Contains(TableField_Imposta) Then
            Dt.Columns.Add(New DataColumn(TableField_Totale, GetType(Decimal), TableField_Imponibile & " + " & TableField_Imposta))
        End If
        Return Dt
    End Function

    ''' <summary>
    ''' Counts rows of the table, not the view, and rounds up to whole pages. For example, 45 rows
    ''' with MaxPageRows 20 give 45 \ 20 = 2 with remainder 5, so 3 pages. Zero rows give 0 without
    ''' dividing; with rows present, MaxPageRows 0 raises DivideByZeroException.
    ''' </summary>
    Public Function GetPageCount(MaxPageRows As Integer, Optional Filter As String = Nothing) As Integer
        Dim SQLStatement As String = "SELECT COUNT(*) FROM DocAcqTestata"
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLStatement &= " WHERE " & Filter
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Debug, TPCommon.Log.LoggerType.TextFile, "DocAcqTestate.GetPageCount: '" & SQLStatement & "'", Nothing, Nothing)

        Dim PageCount As Integer = 0

        Dim objTool As New TPCommonDB.MSSqlServer()
        Dim RowCount As Integer = objTool.ExecuteScalar(SQLStatement, _DBConn)
        If RowCount > 0 Then
            PageCount = RowCount \ MaxPageRows
            If RowCount Mod MaxPageRows <> 0 Then PageCount += 1
        End If

        Return PageCount
    End Function

    ''' <summary>
    ''' Pages through the same filtered table that GetPageCount counts, ordered by CodStato, Data
    ''' and Numero, all descending. IDs come back as strings in that order.
    ''' </summary>
    Public Function GetPageIDs(PageNumber As Integer, MaxPageRows As Integer, Optional Filter As String = Nothing) As String()
        Dim ItemIDs As String() = {}
        ' ROW_NUMBER is computed after the WHERE clause, so numbering covers filtered rows only
        ' and pages line up with GetPageCount for the same Filter.
        Dim SQLStatement As String = "SELECT IDDocAcqTestata, ROW_NUMBER() OVER (ORDER BY CodStato DESC, Data DESC, Numero DESC) AS RowNum FROM DocAcqTestata"
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLStatement &= " WHERE " & Filter

        ' PageNumber is 1-based, so page 3 with 20 rows per page gives BaseRow 41 and LastRow 60.
        ' Page 0 gives the range -19 to 0, which matches no RowNum and returns an empty array.
        Dim BaseRow As Integer = MaxPageRows * (PageNumber - 1) + 1
        Dim LastRow As Integer = BaseRow + MaxPageRows - 1
        SQLStatement = String.Format("WITH tmp AS ({0}) SELECT IDDocAcqTestata FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum",
                                      SQLStatement, BaseRow, LastRow)
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Debug, TPCommon.Log.LoggerType.TextFile, "DocAcqTestate.GetPageIDs: '" & SQLStatement & "'", Nothing, Nothing)

        Dim objTool As New TPCommonDB.MSSqlServer()
        Using DBReader As SqlClient.SqlDataReader = objTool.ExecuteReader(SQLStatement, _DBConn, CommandBehavior.SingleResult, 360)
            While DBReader.Read
                ' Uses the same grow-by-one pattern as GetItemIDs, and Using disposes the reader
                ' when the loop ends.
                ReDim Preserve ItemIDs(ItemIDs.GetUpperBound(0) + 1)
                ItemIDs(ItemIDs.GetUpperBound(0)) = DBReader(TableField_ID).ToString
            End While
        End Using
        Return ItemIDs
    End Function

    ''' <summary>
    ''' Returns at the first failure, and the duplicate lookup runs only after every local check
    ''' passes. DataMov must lie between Data and today inclusive. The IDFornitore rule fires only
    ''' for an Ordine that is not MultiFornitore with IDFornitore -1, because CodTipo = Ordine
    ''' already excludes the two types it also names.
    ''' </summary>
    Public Function CheckItem(ByRef Item As DocAcqTestata, Optional NumDocObbligatorio As Boolean = True) As CheckItemResult

        '1.Controllo OBBLIGATORIETA DEI CAMPI
        If Item.CodTipo = Tipo.Nessuno Then Return CheckItemResult.TipoObbligatorio
        'Numero obbligatorio tranne caso scarti e rotture e correzione. In questi casi il numero viene messo a "-1"
        If NumDocObbligatorio AndAlso String.IsNullOrWhiteSpace(Item.Numero) Then Return CheckItemResult.NumeroObbligatorio
        ' 1900-01-01 counts as no date; SetDefault never puts it in Data.
        If Item.Data = New Date(1900, 1, 1) Then Return CheckItemResult.DataObbligatoria

        '2. Controllo VALORI FUORI INTERVALLO
        If Item.DataMov < Item.Data OrElse Item.DataMov > Now.Date Then Return CheckItemResult.DataMovErrata

        '3. Controllo DUPLICATI(escludendo l'item)
        'Caso IDFornitore obbligatorio
        If Item.CodTipo <> Tipo.ScartiRotture AndAlso Item.CodTipo <> Tipo.CorrezioneGiacenze _
            AndAlso Item.CodTipo = Tipo.Ordine AndAlso Item.MultiFornitore = False AndAlso Item.IDFornitore = -1 Then
            'Caso di documento diverso da scarti o rotture e senza multiFornitore ma con il FornitoreID=-1.Non posso salvare questo doc nel DB'
            Return CheckItemResult.FornitoreObbligatorio
        End If

        'CASO IDPV obbligatorio
        If Item.IDPV = -1 Then Return CheckItemResult.PuntoVenditaObbligatorio

        'CASO DOCUMENTO DUPLICATO
        Dim IsUniqueItem As Boolean = CheckUniqueItem(Item.ID, Item.IDFornitore, Item.CodTipo, Item.Numero, Item.Data)
        ' The lookup passes the item's ID, so an update is not matched against its own row. With
        ' NumDocObbligatorio False and an empty Numero, other rows with an empty Numero and the
        ' same keys also count as duplicates.
        If Not IsUniqueItem Then Return CheckItemResult.DocumentoDuplicato

        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Counts table rows, so a non-blank Filter must use table column names.
    ''' </summary>
    Public Function Count(Optional Filter As String = Nothing) As Integer
        Dim SQLStatement As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLStatement &= " WHERE " & Filter

        Dim objTool As New TPCommonDB.MSSqlServer()

        Return CInt(objTool.ExecuteScalar(SQLStatement, _DBConn))
    End Function

    ''' <summary>
    ''' Sets the flag with no timestamp and no result, so repeating the call leaves the row as it
    ''' was, and an unknown ID changes nothing.
    ''' </summary>
    Public Sub SetExportFlag(IDDocAcqTestata As Long)
        Dim SQLStatement As String = String.Format("UPDATE {0} SET FLEsportato = 1 WHERE IDDocAcqTestata = {1}", TableName, IDDocAcqTestata)

        Dim objTool As New TPCommonDB.MSSqlServer()
        objTool.ExecuteNonQuery(SQLStatement, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Builds a header from a DataRow and its detail rows Righe, looking it up by IDFornitore,
    ''' CodTipo, Numero and Data. A stored match is loaded, so the result keeps its ID, TimeStamp
    ''' and view-only fields and suits UpdItem. Without a match ID stays -1, which suits AddItem.
    ''' Row values then overwrite the editable fields.
    ''' </summary>
    Public Function DataRow2Item(ItemRow As DataRow, Righe As DataTable) As DocAcqTestata

        Dim Item As New DocAcqTestata
        Item.SetDefault()

        Item.IDFornitore = ItemRow(TableField_IDFornitore)
        Item.CodTipo = ItemRow(TableField_CodTipo)
        Item.Numero = ItemRow(TableField_Numero).ToString
        Item.Data = ItemRow(TableField_Data)
        Item.ID = GetItemID(Item.IDFornitore, Item.CodTipo, Item.Numero, Item.Data)
        If Not Item.ID.Equals(-1) Then
            ' GetItem replaces the whole item, including the four key fields just set, which match
            ' by the lookup.
            Item = GetItem(Item.ID)
        End If


        ' Copied only when the value is non-null; a DBNull keeps the stored header's value, or -1
        ' from SetDefault for a new one.
        If Not ItemRow(TableField_IDFornitoreCeDi) Is Nothing AndAlso Not IsDBNull(ItemRow(TableField_IDFornitoreCeDi)) Then
            Item.IDFornitoreCeDi = ItemRow(TableField_IDFornitoreCeDi)
        End If

        Item.DataMov = ItemRow(TableField_DataMov)
        Item.IDPV = ItemRow(TableField_IDPV)
        Item.CodIDMercato = ItemRow(TableField_CodIDMercato).ToString


        Item.CodStato = ItemRow(TableField_CodStato)
        If Not ItemRow(TableField_IDSchemaPagForn) Is Nothing AndAlso Not IsDBNull(ItemRow(TableField_IDSchemaPagForn)) Then
            Item.IDSchemaPagForn = ItemRow(TableField_IDSchemaPagForn)
        End If

        Item.SubTotCostoAggPerc = ItemRow(TableField_SubTotCostoAggPerc)
        Item.SubTotCostoAggVal = ItemRow(TableField_SubTotCostoAggVal)
        Item.SubTotScontoPerc = ItemRow(TableField_SubTotScontoPerc)
        Item.SubTotScontoVal = ItemRow(TableField_SubTotScontoVal)
        Item.SpeseTrasportoPerc = ItemRow(TableField_SpeseTrasportoPerc)
        Item.SpeseTrasportoVal = ItemRow(TableField_SpeseTrasportoVal)
        Item.SpeseTrasportoIVA = ItemRow(TableField_SpeseTrasportoIVA)

        ' Using disposes the LogicaGestDoc even if the totals computation throws.
        Using objLogicaGestDoc As New LogicaGestDoc(_DBParams)
            ' Imponibile and Imposta are recomputed from Righe and the header's cost, discount and
            ' transport values, not taken from the row. The last argument is the row's own ID
            ' column, not the ID found by the lookup. Rows.Find needs the returned table to have a
            ' primary key.
            Dim DtTotali As DataTable = objLogicaGestDoc.DocAcq_ComputeTotali(Righe, Item.SubTotCostoAggPerc, Item.SubTotCostoAggVal,
                                                                          Item.SubTotScontoPerc, Item.SubTotScontoVal,
                                                                          Item.SpeseTrasportoPerc, Item.SpeseTrasportoVal, Item.SpeseTrasportoIVA,
                                                                          ItemRow(TableField_ID))
            'ImponibileID=4
            Item.Imponibile = DtTotali.Rows.Find(4)("Valore")
            'ImpostaID=5
            Item.Imposta = DtTotali.Rows.Find(5)("Valore")
        End Using

        Item.MultiFornitore = ItemRow(TableField_FLMultiForn)
        Item.DataTrasmissione = ItemRow(TableField_DataTrasmissione)

        ' Same null guard as IDFornitoreCeDi, so a DBNull keeps the loaded or default IsDocRif.
        If Not ItemRow(TableField_FLIsDocRif) Is Nothing AndAlso Not IsDBNull(ItemRow(TableField_FLIsDocRif)) Then
            Item.IsDocRif = ItemRow(TableField_FLIsDocRif)
        End If

        ' Converted with ToString, so a DBNull Nota becomes an empty string.
        Item.Nota = ItemRow(TableField_Nota).ToString

        Return Item

    End Function


#End Region



End Class
