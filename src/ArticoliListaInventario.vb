Imports TPCommonDB
Imports TPCommonDB.MSSqlServer

''' <summary>
''' Data access for the rows of an inventory article list. It holds one SQL Server connection,
''' opened in the constructor, for its whole life. Reads go through the view, so they also return
''' article, category and department details. Inserts, updates and deletes go through stored
''' procedures. Results move between the ArticoloListaInventario structure and DataRow objects.
''' </summary>
Public Class ArticoliListaInventario
    Implements IDisposable

    ''' <summary>
    ''' Shared by every instance method. It is opened in New and closed and set to Nothing in
    ''' Dispose, so those methods only work between the constructor and Dispose.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing
    ''' <summary>
    ''' Used only as the TableName of the DataTable that ItemList returns. All queries in this class
    ''' read from ViewName instead.
    ''' </summary>
    Public Const TableName As String = "Inventario_Lista_Articoli"
    ''' <summary>
    ''' Every SELECT in GetItem, ItemList and Count targets this view. It must expose the table
    ''' columns plus the view-only columns listed below.
    ''' </summary>
    Public Const ViewName As String = "viewInventario_Lista_Articoli"

    ''' <summary>
    ''' Key of a row: GetItem filters on it, the insert procedure returns it, and the update and
    ''' delete procedures receive it.
    ''' </summary>
    Public Const TableField_ID As String = "IDArtListaInv"
    Public Const TableField_IDListaInv As String = "IDListaInv"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_NumRiga As String = "NumRiga"
    Public Const TableField_CodCassa As String = "CodCassa"
    Public Const TableField_CodLetturaTerm As String = "CodLetturaTerm"
    Public Const TableField_QtaConf As String = "QtaConf"
    Public Const TableField_IDUnitaMisuraConf As String = "IDUnitaMisuraConf"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
    Public Const TableField_Quantita As String = "Quantita"
    Public Const TableField_PrezzoAcq As String = "PrezzoAcq"
    Public Const TableField_PrezzoVendIvato As String = "PrezzoVendIvato"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ' Campi della View
    Public Const TableField_CodArt As String = "CodArt"
    ''' <summary>
    ''' The columns from here to DescrStatoArt exist only on the view. GetItem and Item2DataRow use
    ''' them; DataRow2Item ignores them.
    ''' </summary>
    Public Const TableField_CodStatoArt As String = "CodStatoArt"
    Public Const TableField_SiglaUnitaMisuraConf As String = "SiglaUnitaMisuraConf"
    Public Const TableField_CodRepartoCassa As String = "CodRepartoCassa"
    Public Const TableField_DescrRepartoCassa As String = "DescrRepartoCassa"
    Public Const TableField_DescrCategoria As String = "DescrCategoria"
    Public Const TableField_CodCategoria As String = "CodCategoria"
    Public Const TableField_DescrClasse As String = "DescrClasse"
    Public Const TableField_CodClasse As String = "CodClasse"
    Public Const TableField_DescrSottoClasse As String = "DescrSottoClasse"
    Public Const TableField_CodSottoClasse As String = "CodSottoClasse"
    Public Const TableField_IDInventario As String = "IDInventario"
    Public Const TableField_DescrStatoArt As String = "DescrStatoArt"
    ''' <summary>
    ''' Not read from the view by this class: ItemList adds it as a computed column after the query.
    ''' </summary>
    Public Const TableField_ImportoRiga As String = "ImportoRiga"

    ' Stringhe visualizzazione dei campi
    Public Const CaptionField_CodArt As String = "Cod. Art."
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_DescrStato As String = "Stato"
    Public Const CaptionField_CodCassa As String = "Codice Cassa"
    ''' <summary>
    ''' The vbCrLf splits the column header over two lines. The other captions built with vbCrLf
    ''' follow the same rule.
    ''' </summary>
    Public Const CaptionField_CodLetturaTerm As String = "Cod. Lettura" + vbCrLf + "Terminale"
    Public Const CaptionField_QtaConf As String = "Q.tà" + vbCrLf + "Conf."
    Public Const CaptionField_SiglaUnitaMisuraConf As String = "Unita Misura" + vbCrLf + "Conf."
    Public Const CaptionField_CodRepartoCassa As String = "Codice" + vbCrLf + "Reparto"
    Public Const CaptionField_DescrRepartoCassa As String = "Reparto"
    Public Const CaptionField_DescrCategoria As String = "Categoria"
    Public Const CaptionField_CodCategoria As String = "Codice" + vbCrLf + "Categoria"
    Public Const CaptionField_DescrClasse As String = "Classe"
    Public Const CaptionField_CodClasse As String = "Codice" + vbCrLf + "Classe"
    Public Const CaptionField_DescrSottoClasse As String = "Sotto Classe"
    Public Const CaptionField_CodSottoClasse As String = "Codice" + vbCrLf + "Sotto Classe"
    Public Const CaptionField_Quantita As String = "Quantità"
    Public Const CaptionField_PrezzoAcq As String = "Prezzo Acq."
    Public Const CaptionField_PrezzoVendIvato As String = "Prezzo Vend." + vbCrLf + "Ivato"
    Public Const CaptionField_ImportoRiga As String = "Totale"

    ''' <summary>
    ''' In-memory copy of one list row. The first group of fields maps one to one onto the table
    ''' columns sent to the stored procedures. The second group is filled only from the view and is
    ''' never written back to the database.
    ''' </summary>
    Public Structure ArticoloListaInventario
        Public ID As Long
        Public IDListaInv As Long
        Public IDArt As Integer
        Public NumRiga As Integer
        Public CodCassa As String
        Public CodLetturaTerm As String
        Public QtaConf As Decimal
        Public IDUnitaMisuraConf As Integer
        Public Descrizione As String
        Public AliquotaIVA As Decimal
        Public Quantita As Decimal
        Public PrezzoAcq As Decimal
        Public PrezzoVendIvato As Decimal
        Public Nota As String
        ''' <summary>
        ''' Holds the value of TimeStampCol as read, or as returned by the insert or update
        ''' procedure. UpdItem and DelItem send it back as the row version the caller last saw, so
        ''' it must be kept current between calls.
        ''' </summary>
        Public TimeStamp As Object

        ' non su tabella
        Public CodArt As String
        ''' <summary>
        ''' GetItem fills this from a Short database value, so the enum values must match the codes
        ''' stored in the view column.
        ''' </summary>
        Public CodStatoArt As TPAnag.Articoli.Articoli.CodStato     ' Stato dell'articolo
        Public DescStatoArt As String
        Public SiglaUnitaMisuraConf As String       ' sigla e descrizione della Unita di misura
        Public CodRepartoCassa As Integer
        Public DescrRepartoCassa As String
        Public CodCategoria As String
        Public DescrCategoria As String
        Public CodClasse As String
        Public DescrClasse As String
        Public CodSottoClasse As String
        Public DescrSottoClasse As String

        ''' <summary>
        ''' Puts the structure in a known "not loaded" state: IDs and codes become -1, strings
        ''' become empty rather than Nothing, and amounts become 0. A caller can detect a missing
        ''' row from ID = -1.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1         ' [ID] bigint NOT NULL,
            IDListaInv = -1       ' [IDListaInv] bigint NOT NULL,
            IDArt = -1
            NumRiga = -1
            CodCassa = String.Empty
            CodLetturaTerm = String.Empty
            QtaConf = 0
            IDUnitaMisuraConf = -1
            Descrizione = String.Empty
            AliquotaIVA = 0
            Quantita = 0
            PrezzoAcq = 0
            PrezzoVendIvato = 0
            Nota = String.Empty
            TimeStamp = Nothing

            ' non su tabella
            CodArt = String.Empty
            ' Assigning Nothing to an enum gives its zero value.
            CodStatoArt = Nothing     ' Stato dell'articolo
            DescStatoArt = String.Empty
            SiglaUnitaMisuraConf = String.Empty       ' sigla e descrizione della Unita di misura
            CodRepartoCassa = -1
            DescrRepartoCassa = String.Empty
            CodCategoria = String.Empty
            DescrCategoria = String.Empty
            CodClasse = String.Empty
            DescrClasse = String.Empty
            CodSottoClasse = String.Empty
            DescrSottoClasse = String.Empty
        End Sub
    End Structure

    ''' <summary>
    ''' Builds a SELECT on the view with the ID written into the SQL text and reads the first row
    ''' returned. When no row matches, the result keeps its SetDefault values; for example,
    ''' GetItem(999) on a missing row returns ID = -1 and empty strings.
    ''' </summary>
    Public Function GetItem(IDArtListaInv As Long) As ArticoloListaInventario
        ' lettura della testata
        Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDArtListaInv = {1}", ViewName, IDArtListaInv)

        Dim dbUtil As New MSSqlServer
        Dim dr As System.Data.SqlClient.SqlDataReader = dbUtil.ExecuteReader(SQL, _DBConn, Data.CommandBehavior.SingleResult, 360)

        ' Nothing on a structure yields all fields zeroed or Nothing; SetDefault then overwrites
        ' them with the -1 and empty-string defaults.
        GetItem = Nothing
        GetItem.SetDefault()

        ' lettura della riga
        Try
            ' Only the first row is consumed; any further rows are ignored.
            If dr.Read() Then
                ' Numeric columns are assigned through implicit conversion, so a DBNull in any of
                ' them throws InvalidCastException. String columns go through ToString, which
                ' turns DBNull into an empty string.
                GetItem.ID = dr(TableField_ID)
                GetItem.IDListaInv = dr(TableField_IDListaInv)
                GetItem.IDArt = dr(TableField_IDArt)
                GetItem.NumRiga = dr(TableField_NumRiga)
                GetItem.CodCassa = dr(TableField_CodCassa).ToString
                GetItem.CodLetturaTerm = dr(TableField_CodLetturaTerm).ToString
                GetItem.QtaConf = dr(TableField_QtaConf)
                GetItem.IDUnitaMisuraConf = dr(TableField_IDUnitaMisuraConf)
                GetItem.Descrizione = dr(TableField_Descrizione).ToString
                GetItem.AliquotaIVA = dr(TableField_AliquotaIVA)
                GetItem.Quantita = dr(TableField_Quantita)
                GetItem.PrezzoAcq = dr(TableField_PrezzoAcq)
                GetItem.PrezzoVendIvato = dr(TableField_PrezzoVendIvato)
                GetItem.Nota = dr(TableField_Nota).ToString
                GetItem.TimeStamp = dr(TableField_TimeStampCol)

                GetItem.CodArt = dr(TableField_CodArt).ToString
                ' CShort converts the column first, then the Short is widened into the enum type
                ' of the field.
                GetItem.CodStatoArt = CShort(dr(TableField_CodStatoArt))
                GetItem.DescStatoArt = dr(TableField_DescrStatoArt).ToString
                GetItem.SiglaUnitaMisuraConf = dr(TableField_SiglaUnitaMisuraConf).ToString
                GetItem.CodRepartoCassa = dr(TableField_CodRepartoCassa)
                GetItem.DescrRepartoCassa = dr(TableField_DescrRepartoCassa).ToString
                GetItem.CodCategoria = dr(TableField_CodCategoria).ToString
                GetItem.DescrCategoria = dr(TableField_DescrCategoria).ToString
                GetItem.CodClasse = dr(TableField_CodClasse).ToString
                GetItem.DescrClasse = dr(TableField_DescrClasse).ToString
                GetItem.CodSottoClasse = dr(TableField_CodSottoClasse).ToString
                GetItem.DescrSottoClasse = dr(TableField_DescrSottoClasse).ToString
            End If
        Finally
            ' Closing in Finally frees the shared connection for the next command even when a
            ' conversion above throws.
            dr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the row through the stored procedure. Item is passed ByRef so the ID and timestamp
    ''' produced by the database end up in the caller's structure. The two names after the procedure
    ''' name are the parameters whose results come back through TimeStampFieldValue and
    ''' IDFieldValue.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArticoloListaInventario)
        Dim SPP As New StoredProcedureProperty("uspInsArtListaInventario", "@TimeStampCol", "@IDArtListaInv")

        ' Names and values are paired by position, so both arrays must keep the same order and
        ' length (15 entries here).
        SPP.ParametersName = {"@IDListaInv",
                                  "@IDArt",
                                  "@NumRiga",
                                  "@CodCassa",
                                  "@CodLetturaTerm",
                                  "@QtaConf",
                                  "@IDUnitaMisuraConf",
                                  "@Descrizione",
                                  "@AliquotaIVA",
                                  "@Quantita",
                                  "@PrezzoAcq",
                                  "@PrezzoVendIvato",
                                  "@Nota",
                                  "@TimeStampCol",
                                  "@IDArtListaInv"}
        ' The last two entries, Nothing and -1L, only fill the slots for @TimeStampCol and
        ' @IDArtListaInv, whose values are taken back after execution. Item.ID is not sent.
        SPP.ParametersValue = {Item.IDListaInv,
                                   Item.IDArt,
                                   Item.NumRiga,
                                   Item.CodCassa,
                                   Item.CodLetturaTerm,
                                   Item.QtaConf,
                                   Item.IDUnitaMisuraConf,
                                   Item.Descrizione,
                                   Item.AliquotaIVA,
                                   Item.Quantita,
                                   Item.PrezzoAcq,
                                   Item.PrezzoVendIvato,
                                   Item.Nota,
                                   Nothing,
                                   -1L}
        Dim dbUtil As New MSSqlServer
        dbUtil.ExecStoredProcedure(SPP, _DBConn, Nothing, 360)
        ' Replaces the caller's placeholder ID (-1 after SetDefault) with the key assigned by the
        ' insert.
        Item.ID = CLng(SPP.IDFieldValue)
        Item.TimeStamp = SPP.TimeStampFieldValue

        ' The log message is the same in AddItem and UpdItem.
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.DEBUG, TPCommon.Log.LoggerType.PRGWindowsLog, String.Format("Save articolo lista iventario ID:{0} IDArt:{1} Quantita:{2}", Item.ID, Item.IDArt, Item.Quantita), Nothing, Nothing)
    End Sub

    Public Sub UpdItem(ByRef Item As ArticoloListaInventario)
        ' No ID parameter is named here because the key does not change on update.
        Dim SPP As New StoredProcedureProperty("uspUpdArtListaInventario", "@TimeStampCol", Nothing)

        ' parametri stored procedure
        SPP.ParametersName = {"@IDArtListaInv",
                                  "@IDListaInv",
                                  "@IDArt",
                                  "@NumRiga",
                                  "@CodCassa",
                                  "@CodLetturaTerm",
                                  "@QtaConf",
                                  "@IDUnitaMisuraConf",
                                  "@Descrizione",
                                  "@AliquotaIVA",
                                  "@Quantita",
                                  "@PrezzoAcq",
                                  "@PrezzoVendIvato",
                                  "@Nota",
                                  "@OriginalTimeStampCol",
                                  "@TimeStampCol"}
        ' The 16 values line up with the 16 names above. Item.TimeStamp goes to
        ' @OriginalTimeStampCol, and Nothing fills the @TimeStampCol slot.
        SPP.ParametersValue = {Item.ID,
                                   Item.IDListaInv,
                                   Item.IDArt,
                                   Item.NumRiga,
                                   Item.CodCassa,
                                   Item.CodLetturaTerm,
                                   Item.QtaConf,
                                   Item.IDUnitaMisuraConf,
                                   Item.Descrizione,
                                   Item.AliquotaIVA,
                                   Item.Quantita,
                                   Item.PrezzoAcq,
                                   Item.PrezzoVendIvato,
                                   Item.Nota,
                                   Item.TimeStamp,
                                   Nothing}

        ' aggiornamento riga
        Dim dbUtil As New MSSqlServer
        dbUtil.ExecStoredProcedure(SPP, _DBConn, Nothing, 360)
        ' Skipping this step would leave Item holding the version from before the update for the
        ' next UpdItem or DelItem.
        Item.TimeStamp = SPP.TimeStampFieldValue

        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.DEBUG, TPCommon.Log.LoggerType.PRGWindowsLog, String.Format("Save articolo lista iventario ID:{0} IDArt:{1} Quantita:{2}", Item.ID, Item.IDArt, Item.Quantita), Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Deletes by ID, sending the current timestamp with it. Item itself is not changed; its ID and
    ''' TimeStamp still hold the deleted row's values afterward.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArticoloListaInventario)
        ' Both result names are Nothing because nothing is read back after a delete.
        Dim SPP As New StoredProcedureProperty("uspDelArtListaInventario", Nothing, Nothing)

        ' parametri stored procedure
        SPP.ParametersName = {"@IDArtListaInv",
                                  "@TimeStampCol"}
        SPP.ParametersValue = {Item.ID,
                                   Item.TimeStamp}

        Dim dbUtil As New MSSqlServer
        dbUtil.ExecStoredProcedure(SPP, _DBConn, Nothing, 360)

        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.DEBUG, TPCommon.Log.LoggerType.PRGWindowsLog, String.Format("Delete articolo lista iventario ID:{0}", Item.ID), Nothing, Nothing)
    End Sub

    ''' <param name="Fields">
    ''' Elenco campi da restituire nella query, vuoto per tutti
    ''' </param>
    ''' <param name="Filter">
    ''' Filtro della query WHERE
    ''' </param>
    Public Function ItemList(Optional Fields() As String = Nothing,
                             Optional Filter As String = Nothing,
                             Optional Sort As String = Nothing) As DataTable
        ' {0} receives the column list and {1} the view name.
        Dim SQL As String = "SELECT {0} FROM {1}"
        ' Nothing or an empty array selects every view column. For example,
        ' {"IDArt","Quantita","PrezzoAcq"} gives "SELECT IDArt,Quantita,PrezzoAcq FROM
        ' viewInventario_Lista_Articoli". The list must include Quantita and PrezzoAcq, because
        ' the computed column added at the end refers to both.
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQL = String.Format(SQL, "*", ViewName)
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
        End If
        ' Filter and Sort are added to the SQL text as written, so they must be valid T-SQL that
        ' uses view column names.
        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQL += " WHERE " + Filter
        End If
        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQL += " ORDER BY " + Sort
        End If
        Dim dbUtil As New MSSqlServer
        ItemList = dbUtil.GetDataTable(SQL, _DBConn, {TableField_IDListaInv, TableField_NumRiga}, 360)
        ' Named after the table rather than the view, so consumers see the table name on the
        ' returned DataTable.
        ItemList.TableName = TableName

        ' Calcolo i campi su tabella

        Dim expStr As String = String.Format("{0} * {1}", TableField_Quantita, TableField_PrezzoAcq)
        ' The DataTable computes this per row and updates it whenever either operand changes. For
        ' example, Quantita 3 and PrezzoAcq 2.50 give ImportoRiga 7.50. The total uses the
        ' purchase price, not PrezzoVendIvato.
        ItemList.Columns.Add(New DataColumn(TableField_ImportoRiga, GetType(Decimal), expStr))
    End Function

    ''' <summary>
    ''' Copies the structure into an existing row that must already have all these columns, such as
    ''' a row of the table returned by ItemList with all fields. CodStatoArt is not written, and
    ''' ImportoRiga is left to its expression.
    ''' </summary>
    Public Shared Sub Item2DataRow(Item As ArticoloListaInventario, ByRef ItemRow As DataRow)
        ItemRow(TableField_ID) = Item.ID
        ItemRow(TableField_IDListaInv) = Item.IDListaInv
        ItemRow(TableField_IDArt) = Item.IDArt
        ItemRow(TableField_NumRiga) = Item.NumRiga
        ItemRow(TableField_CodCassa) = Item.CodCassa
        ItemRow(TableField_CodLetturaTerm) = Item.CodLetturaTerm
        ItemRow(TableField_QtaConf) = Item.QtaConf
        ItemRow(TableField_IDUnitaMisuraConf) = Item.IDUnitaMisuraConf
        ItemRow(TableField_Descrizione) = Item.Descrizione
        ItemRow(TableField_AliquotaIVA) = Item.AliquotaIVA
        ItemRow(TableField_Quantita) = Item.Quantita
        ItemRow(TableField_PrezzoAcq) = Item.PrezzoAcq
        ItemRow(TableField_PrezzoVendIvato) = Item.PrezzoVendIvato
        ItemRow(TableField_Nota) = Item.Nota
        ItemRow(TableField_TimeStampCol) = Item.TimeStamp

        ItemRow(TableField_CodArt) = Item.CodArt
        ItemRow(TableField_DescrStatoArt) = Item.DescStatoArt
        ItemRow(TableField_SiglaUnitaMisuraConf) = Item.SiglaUnitaMisuraConf
        ItemRow(TableField_CodRepartoCassa) = Item.CodRepartoCassa
        ItemRow(TableField_DescrRepartoCassa) = Item.DescrRepartoCassa
        ItemRow(TableField_CodCategoria) = Item.CodCategoria
        ItemRow(TableField_DescrCategoria) = Item.DescrCategoria
        ItemRow(TableField_CodClasse) = Item.CodClasse
        ItemRow(TableField_DescrClasse) = Item.DescrClasse
        ItemRow(TableField_CodSottoClasse) = Item.CodSottoClasse
        ItemRow(TableField_DescrSottoClasse) = Item.DescrSottoClasse
    End Sub

    ''' <summary>
    ''' Starts from SetDefault and copies back only the table columns. The view-only fields keep
    ''' their defaults even if the row holds them, so a row turned into an item loses them. A DBNull
    ''' in a numeric column throws here, as in GetItem.
    ''' </summary>
    Public Shared Function DataRow2Item(ItemRow As DataRow) As ArticoloListaInventario
        DataRow2Item = Nothing
        DataRow2Item.SetDefault()

        DataRow2Item.ID = ItemRow(TableField_ID)
        DataRow2Item.IDListaInv = ItemRow(TableField_IDListaInv)
        DataRow2Item.IDArt = ItemRow(TableField_IDArt)
        DataRow2Item.NumRiga = ItemRow(TableField_NumRiga)
        DataRow2Item.CodCassa = ItemRow(TableField_CodCassa).ToString
        DataRow2Item.CodLetturaTerm = ItemRow(TableField_CodLetturaTerm).ToString
        DataRow2Item.QtaConf = ItemRow(TableField_QtaConf)
        DataRow2Item.IDUnitaMisuraConf = ItemRow(TableField_IDUnitaMisuraConf)
        DataRow2Item.Descrizione = ItemRow(TableField_Descrizione).ToString
        DataRow2Item.AliquotaIVA = ItemRow(TableField_AliquotaIVA)
        DataRow2Item.Quantita = ItemRow(TableField_Quantita)
        DataRow2Item.PrezzoAcq = ItemRow(TableField_PrezzoAcq)
        DataRow2Item.PrezzoVendIvato = ItemRow(TableField_PrezzoVendIvato)
        DataRow2Item.Nota = ItemRow(TableField_Nota).ToString
        DataRow2Item.TimeStamp = ItemRow(TableField_TimeStampCol)
    End Function

    ''' <summary>
    ''' Counts rows of the view. It accepts the same Filter syntax as ItemList, which makes it
    ''' suitable for sizing a list before loading it.
    ''' </summary>
    Public Function Count(Optional Filter As String = Nothing) As Integer
        Dim SQL As String = String.Format("SELECT COUNT(*) FROM {0}", ViewName)
        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQL += " WHERE " + Filter
        End If
        Dim dbUtil As New MSSqlServer
        Count = CInt(dbUtil.ExecuteScalar(SQL, _DBConn))
    End Function

    ''' <summary>
    ''' Opens the connection at once, so each instance keeps an open connection until Dispose is
    ''' called.
    ''' </summary>
    Public Sub New(DBParams As DBParameters)
        ' Apertura connessione al db
        Dim dbUtil As New MSSqlServer
        _DBConn = dbUtil.OpenDBConn(DBParams, 400, 120)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose call so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' The connection is closed, released and cleared only when disposing is True and the
    ''' connection is open. In any other state it is left as it is.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region

End Class
