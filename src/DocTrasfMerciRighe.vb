' Reads and writes the rows of one DocTrasfMerciRighe document, keyed by IDDocTrasfMerciTestata
' plus NumRiga, and converts between DataRows and the nested DocTrasfMerciRiga structure. The
' constructor opens a single SqlConnection that every method reuses until Dispose closes it.
' Inserts and updates go through stored procedures that return a new TimeStampCol, which is
' written back into the caller's structure so that later UpdItem or DelItem calls can send it.
' Reads use the view, deletes of a whole document use the table directly, and the Shared
' converters move data between the structure and grid rows.
Option Strict On
Public Class DocTrasfMerciRighe
    Implements IDisposable

    ''' <summary>
    ''' Opened once in New and shared by every query and procedure call; Dispose closes it only
    ''' while it is still Open.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing
    Private _DBParams As TPCommonDB.MSSqlServer.DBParameters

    Public Const TableName As String = "DocTrasfMerciRighe"
    Public Const ViewName As String = "viewDocTrasfMerciRighe"

    ''' <summary>
    ''' Column names used both in SQL text and as DataRow/DataReader indexers, so renaming one must
    ''' match the table, the view and the procedures together.
    ''' </summary>
    Public Const TableField_IDDocTrasfMerciTestata As String = "IDDocTrasfMerciTestata"
    Public Const TableField_NumRiga As String = "NumRiga"
    Public Const TableField_CodTipo As String = "CodTipo" ' Articolo = 1, Valorizzata = 2, Nota = 3
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_IDLotto As String = "IDLotto"
    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
    Public Const TableField_Costo As String = "Costo"
    Public Const TableField_IDUnitaMisura As String = "IDUnitaMisura"
    Public Const TableField_Quantita As String = "Quantita"
    Public Const TableField_QtaMisura As String = "QtaMisura"
    Public Const TableField_IDDocVendTestataRif As String = "IDDocVendTestataRif"
    Public Const TableField_NumRigaRif As String = "NumRigaRif"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    ''' <summary>
    ''' These columns are not among the insert/update procedure parameters; they come from the view
    ''' or, for Totale, are computed in ItemList.
    ''' </summary>
    Public Const TableField_Imponibile As String = "Imponibile"
    Public Const TableField_Imposta As String = "Imposta"
    Public Const TableField_Totale As String = "Totale"
    Public Const TableField_SiglaUnitaMisura As String = "SiglaUnitaMisura"
    Public Const TableField_FLAbilitaGestLotti As String = "FLAbilitaGestLotti"
    Public Const TableField_Lotto As String = "Lotto"
    Public Const TableField_CodTipoLotto As String = "CodTipoLotto"
    Public Const TableField_DataLotto As String = "DataLotto"
    Public Const TableField_DataScadenzaLotto As String = "DataScadenzaLotto"

    ''' <summary>
    ''' Grid header captions; vbCrLf breaks a caption onto two lines.
    ''' </summary>
    Public Const CaptionField_CodArt As String = "Cod.Art."
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_AliquotaIVA As String = "Aliquota" & vbCrLf & "I.V.A."
    Public Const CaptionField_Costo As String = "Costo"
    Public Const CaptionField_SiglaUnitaMisura As String = "Unità" & vbCrLf & "Misura"
    Public Const CaptionField_Quantita As String = "Quantità"
    Public Const CaptionField_QtaMisura As String = "Quantità" & vbCrLf & "Misura"
    Public Const CaptionField_ImponibileRiga As String = "Imponibile"
    Public Const CaptionField_ImpostaRiga As String = "Imposta"
    Public Const CaptionField_TotaleRiga As String = "Totale"
    Public Const CaptionField_Lotto As String = "Lotto"
    Public Const CaptionField_DataLotto As String = "Data Lotto"
    Public Const CaptionField_DataScadenzaLotto As String = "Data Scadenza" & vbCrLf & "Lotto"

    Public Enum CheckItemResult
        OK = 0
        QuantitaValoreErrato = 1
        QtaMisuraValoreErrato = 2
    End Enum

    ''' <summary>
    ''' Stored as its numeric value; the writers send it as a string through ToString("D"), e.g.
    ''' Tipo.Nota becomes "3".
    ''' </summary>
    Public Enum Tipo As Short
        Articolo = 1
        Valorizzata = 2
        Nota = 3
    End Enum
    Public Enum TipoPrezzo As Short
        Nessuno = 0
        Listino = 1
        SellIn = 2
        Costo = 3
        UltimoCosto = 4
    End Enum
    ''' <summary>
    ''' Inserts every row of Items under the given header, in table order, one AddItem call per row;
    ''' all columns except IDLotto must be non-null, because the casts reject DBNull.
    ''' </summary>
    Public Sub AddItems(ByVal IDDocTrasfMerciTestata As Long, ByVal Items As DataTable)
        Dim DocumentoTrasfMerciRiga As DocTrasfMerciRiga = Nothing

        For Each row As DataRow In Items.Rows
            ' Resetting each pass stops values such as IDLotto from leaking from the previous row
            ' into the next.
            DocumentoTrasfMerciRiga.SetDefault()

            DocumentoTrasfMerciRiga.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata
            DocumentoTrasfMerciRiga.NumRiga = CInt(row(TableField_NumRiga))
            DocumentoTrasfMerciRiga.CodTipo = CType(CShort(row(TableField_CodTipo)), Tipo)
            DocumentoTrasfMerciRiga.IDArt = CInt(row(TableField_IDArt))
            ' A null lot leaves IDLotto at the -1 set by SetDefault.
            If Not IsDBNull(row(TableField_IDLotto)) Then DocumentoTrasfMerciRiga.IDLotto = CLng(row(TableField_IDLotto))
            DocumentoTrasfMerciRiga.CodArt = row(TableField_CodArt).ToString
            DocumentoTrasfMerciRiga.Descrizione = row(TableField_Descrizione).ToString
            DocumentoTrasfMerciRiga.AliquotaIVA = CDec(row(TableField_AliquotaIVA))
            DocumentoTrasfMerciRiga.Costo = CDec(row(TableField_Costo))
            DocumentoTrasfMerciRiga.IDUnitaMisura = CInt(row(TableField_IDUnitaMisura))
            ' CInt rounds half to even, so a stored 2.5 would become 2.
            DocumentoTrasfMerciRiga.Quantita = CInt(row(TableField_Quantita))
            DocumentoTrasfMerciRiga.QtaMisura = CDec(row(TableField_QtaMisura))
            DocumentoTrasfMerciRiga.IDDocVendTestataRif = CLng(row(TableField_IDDocVendTestataRif))
            DocumentoTrasfMerciRiga.NumRigaRif = CInt(row(TableField_NumRigaRif))
            DocumentoTrasfMerciRiga.Nota = row(TableField_Nota).ToString

            AddItem(DocumentoTrasfMerciRiga)
        Next
    End Sub

    ''' <summary>
    ''' ByRef is needed because the structure is a value type: only this way does the new TimeStamp
    ''' reach the caller.
    ''' </summary>
    Public Sub AddItem(ByRef Item As DocTrasfMerciRiga)
        ' The second argument names @TimeStampCol as the value read back after execution into
        ' TimeStampFieldValue.
        Dim Proc As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsDocTrasfMerciRighe", "@TimeStampCol")

        With Proc
            ' Names and values are matched by position, so both arrays must change together; the
            ' final Nothing fills the @TimeStampCol slot that the procedure returns.
            .ParametersName = New String() {"@IDDocTrasfMerciTestata", "@NumRiga", "@CodTipo", "@IDArt", "@IDLotto", _
                                            "@CodArt", "@Descrizione", "@AliquotaIVA", "@Costo", "@IDUnitaMisura", _
                                            "@Quantita", "@QtaMisura", "@IDDocVendTestataRif", "@NumRigaRif", "@Nota", _
                                            "@TimeStampCol"}
            .ParametersValue = New Object() {Item.IDDocTrasfMerciTestata, Item.NumRiga, Item.CodTipo.ToString("D"), Item.IDArt, Item.IDLotto, _
                                             Item.CodArt, Item.Descrizione, Item.AliquotaIVA, Item.Costo, Item.IDUnitaMisura, _
                                             Item.Quantita, Item.QtaMisura, Item.IDDocVendTestataRif, Item.NumRigaRif, Item.Nota, _
                                             Nothing}
        End With
        Dim MSSQLServ As New TPCommonDB.MSSqlServer : MSSQLServ.ExecStoredProcedure(Proc, _DBConn)
        ' Quantities are formatted with three decimals and group separators, e.g. QtaMisura 1234.5
        ' logs as 1,234.500 under an English culture.
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Information, TPCommon.Log.LoggerType.DataBase, _
                              String.Format("Save riga Trasf. Merci IDDocTrasfMerciTestata:{0} NumRiga:{1} IDArt:{2} Quantita:{3} QtaMisura:{4:#,##0.000} Costo:{5:#,##0.000}", _
                                            Item.IDDocTrasfMerciTestata, Item.NumRiga, Item.IDArt, Item.Quantita, Item.QtaMisura, Item.Costo), Nothing)

        ' Keeps the row version current so a following UpdItem or DelItem sends the value the
        ' database now holds.
        Item.TimeStamp = Proc.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As DocTrasfMerciRiga)
        Dim Proc As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspUpdDocTrasfMerciRighe", "@TimeStampCol")

        With Proc
            .ParametersName = New String() {"@IDDocTrasfMerciTestata", "@NumRiga", "@CodTipo", "@IDArt", "@IDLotto", _
                                            "@CodArt", "@Descrizione", "@AliquotaIVA", "@Costo", "@IDUnitaMisura", _
                                            "@Quantita", "@QtaMisura", "@IDDocVendTestataRif", "@NumRigaRif", "@Nota", _
                                            "@OriginalTimeStampCol", _
                                            "@TimeStampCol"}
            .ParametersValue = New Object() {Item.IDDocTrasfMerciTestata, Item.NumRiga, Item.CodTipo.ToString("D"), Item.IDArt, Item.IDLotto, _
                                             Item.CodArt, Item.Descrizione, Item.AliquotaIVA, Item.Costo, Item.IDUnitaMisura, _
                                             Item.Quantita, Item.QtaMisura, Item.IDDocVendTestataRif, Item.NumRigaRif, Item.Nota, _
                                             Item.TimeStamp, Nothing}
        End With

        Dim MSSQLServ As New TPCommonDB.MSSqlServer : MSSQLServ.ExecStoredProcedure(Proc, _DBConn)
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Information, TPCommon.Log.LoggerType.DataBase, _
                              String.Format("Save riga Trasf. Merci IDDocTrasfMerciTestata:{0} NumRiga:{1} IDArt:{2} Quantita:{3} QtaMisura:{4:#,##0.000} Costo:{5:#,##0.000}", _
                                            Item.IDDocTrasfMerciTestata, Item.NumRiga, Item.IDArt, Item.Quantita, Item.QtaMisura, Item.Costo), Nothing)

        ' Replaces the old version with the one produced by this update, so repeated updates on
        ' the same structure keep working.
        Item.TimeStamp = Proc.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Identifies the row by its two key fields and passes its current TimeStamp; unlike add and
    ''' update, nothing is logged.
    ''' </summary>
    Public Sub DelItem(ByVal Item As DocTrasfMerciRiga)
        Dim Proc As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspDelDocTrasfMerciRighe")

        With Proc
            .ParametersName = New String() {"@IDDocTrasfMerciTestata", "@NumRiga", "@TimeStampCol"}
            .ParametersValue = New Object() {Item.IDDocTrasfMerciTestata, Item.NumRiga, Item.TimeStamp}
        End With
        Dim MSSQLServ As New TPCommonDB.MSSqlServer : MSSQLServ.ExecStoredProcedure(Proc, _DBConn)
    End Sub

    ''' <summary>
    ''' Returns a SetDefault structure when no row matches, so a miss is recognisable by
    ''' IDDocTrasfMerciTestata still being -1.
    ''' </summary>
    Public Function GetItem(ByVal IDDocTrasfMerciTestata As Long, ByVal NumRiga As Integer) As DocTrasfMerciRiga
        Dim SQLCmd As String
        ' Only numeric values are formatted into the text, so the statement holds nothing but
        ' digits beyond the view name.
        SQLCmd = String.Format("SELECT * FROM {0} WHERE IDDocTrasfMerciTestata = {1} AND NumRiga = {2}", _
                                ViewName, IDDocTrasfMerciTestata, NumRiga)
        Dim SqlRead As SqlClient.SqlDataReader
        Dim MSSQLServ As New TPCommonDB.MSSqlServer
        SqlRead = MSSQLServ.ExecuteReader(SQLCmd, _DBConn, CommandBehavior.SingleResult)

        Dim Item As DocTrasfMerciRiga : Item.SetDefault()

        Try
            If SqlRead.Read Then
                Item.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata
                Item.NumRiga = NumRiga
                Item.CodTipo = CType(CShort(SqlRead.Item(TableField_CodTipo)), Tipo)
                Item.IDArt = CInt(SqlRead.Item(TableField_IDArt))
                ' Unlike AddItems and DataRow2Item, a null IDLotto is not checked here, and the
                ' lot columns (FLAbilitaGestLotti, Lotto, dates) are not read, so they keep their
                ' defaults.
                Item.IDLotto = CLng(SqlRead.Item(TableField_IDLotto))
                Item.CodArt = SqlRead.Item(TableField_CodArt).ToString.Trim
                Item.Descrizione = SqlRead.Item(TableField_Descrizione).ToString.Trim
                Item.AliquotaIVA = CDec(SqlRead.Item(TableField_AliquotaIVA))
                Item.Costo = CDec(SqlRead.Item(TableField_Costo))
                Item.IDUnitaMisura = CInt(SqlRead.Item(TableField_IDUnitaMisura))
                Item.Quantita = CInt(SqlRead.Item(TableField_Quantita))
                Item.QtaMisura = CDec(SqlRead.Item(TableField_QtaMisura))
                Item.IDDocVendTestataRif = CLng(SqlRead.Item(TableField_IDDocVendTestataRif))
                Item.NumRigaRif = CInt(SqlRead.Item(TableField_NumRigaRif))
                Item.Nota = SqlRead.Item(TableField_Nota).ToString.Trim

                Item.TimeStamp = SqlRead.Item(TableField_TimeStampCol)
            End If
        Finally
            ' Closing in Finally frees the shared connection for the next command even when a
            ' conversion above throws.
            SqlRead.Close()
        End Try
        Return Item
    End Function

    ''' <summary>
    ''' Fields, Filter and Sort are pasted into the SQL as given, so each must be a valid fragment
    ''' over the view's columns; with none of them every view column and row is returned.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, _
                                 Optional ByVal Filter As String = Nothing, _
                                 Optional ByVal Sort As String = Nothing) As DataTable

        Dim SQLCmd As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQLCmd = String.Format(SQLCmd, "*", ViewName)
        Else
            ' Example: Fields {"NumRiga","IDArt"}, Filter "IDDocTrasfMerciTestata = 5", Sort
            ' "NumRiga" give SELECT NumRiga,IDArt FROM viewDocTrasfMerciRighe WHERE
            ' IDDocTrasfMerciTestata = 5 ORDER BY NumRiga.
            SQLCmd = String.Format(SQLCmd, String.Join(",", Fields), ViewName)
        End If

        If (Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty)) Then
            SQLCmd &= " WHERE " & Filter
        End If

        If (Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty)) Then
            SQLCmd &= " ORDER BY " & Sort
        End If

        Dim dt As DataTable
        ' The two key column names are passed with the query; the table is then renamed to the
        ' table name, not the view name.
        Dim MSSQLServ As New TPCommonDB.MSSqlServer : dt = MSSQLServ.GetDataTable(SQLCmd, _DBConn, New String() {TableField_IDDocTrasfMerciTestata, TableField_NumRiga})
        dt.TableName = TableName

        ' Aggiungo dinamicamente il campo Totale
        If (dt.Columns.Contains(TableField_Imposta) AndAlso dt.Columns.Contains(TableField_Imponibile)) Then
            ' An expression column recalculates whenever either operand changes, e.g. Imponibile
            ' 100 and Imposta 22 give Totale 122; if either is DBNull the result is DBNull, and a
            ' field list lacking either column gets no Totale.
            Dim Espressione As String = String.Format("[{0}] + [{1}]", TableField_Imposta, TableField_Imponibile)
            dt.Columns.Add(New DataColumn(TableField_Totale, GetType(Decimal), Espressione))
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Deletes straight from the table with no timestamp check and no logging, removing every row
    ''' of the header in one statement.
    ''' </summary>
    Public Sub ClearAllRows(ByVal IDDocTrasfMerciTestata As Long)
        Dim SQLCmd As String
        SQLCmd = String.Format("DELETE FROM {0} WHERE IDDocTrasfMerciTestata = {1}", TableName, IDDocTrasfMerciTestata)

        Dim MSSQLServ As New TPCommonDB.MSSqlServer
        MSSQLServ.ExecuteNonQuery(SQLCmd, _DBConn)
    End Sub

    ''' <summary>
    ''' Only a zero Quantita is rejected, so negative values pass; Quantita is tested first, so a
    ''' row with both quantities at zero reports QuantitaValoreErrato.
    ''' </summary>
    Public Function CheckItem(ByRef Item As DocTrasfMerciRiga, Optional ByVal QtaMisuraRichiesta As Boolean = False) As CheckItemResult
        ' controllo la quantità e valorizzo, se errato, lo stato di quantità a QuantitaErrataONo definito
        ' se il check abilita il controllo della quantità in misura e la quantità in misura non è valorizzata (č O) esco con errore su quantità in misura
        If (Item.Quantita.Equals(0)) Then
            Return CheckItemResult.QuantitaValoreErrato
        ElseIf (QtaMisuraRichiesta And Item.QtaMisura = 0) Then
            Return CheckItemResult.QtaMisuraValoreErrato
        End If

        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Counts on the table, not the view, so Filter may only use table columns, e.g. not
    ''' SiglaUnitaMisura.
    ''' </summary>
    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim SQLCmd As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If (Not String.IsNullOrWhiteSpace(Filter)) Then
            SQLCmd &= " WHERE " & Filter
        End If

        Dim MSSQLServ As New TPCommonDB.MSSqlServer
        Return CInt(MSSQLServ.ExecuteScalar(SQLCmd, _DBConn))
    End Function

    ''' <summary>
    ''' Fills a row whose table carries the view's extra columns (SiglaUnitaMisura and the lot
    ''' fields); TimeStampCol is not written, so the row keeps its own version.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As DocTrasfMerciRiga, ByRef ItemRow As DataRow, ByRef UnitaMisura As DataTable)
        ItemRow(TableField_IDDocTrasfMerciTestata) = Item.IDDocTrasfMerciTestata
        ItemRow(TableField_NumRiga) = Item.NumRiga
        ItemRow(TableField_CodTipo) = Item.CodTipo.ToString("D")
        ItemRow(TableField_IDArt) = Item.IDArt
        ItemRow(TableField_IDLotto) = Item.IDLotto
        ItemRow(TableField_CodArt) = Item.CodArt
        ItemRow(TableField_Descrizione) = Item.Descrizione
        ItemRow(TableField_AliquotaIVA) = Item.AliquotaIVA
        ItemRow(TableField_Costo) = Item.Costo
        ItemRow(TableField_IDUnitaMisura) = Item.IDUnitaMisura
        ' -1 is the SetDefault marker for no unit, which shows as an empty sigla without a lookup.
        If (Item.IDUnitaMisura.Equals(-1)) Then
            ItemRow(TableField_SiglaUnitaMisura) = String.Empty
        Else
            ' Rows.Find needs a primary key on UnitaMisura and a row with this id; a missing id
            ' returns Nothing and the .Item call then throws.
            ItemRow(TableField_SiglaUnitaMisura) = UnitaMisura.Rows.Find(Item.IDUnitaMisura).Item("Sigla").ToString
        End If
        ItemRow(TableField_Quantita) = Item.Quantita
        ItemRow(TableField_QtaMisura) = Item.QtaMisura
        ItemRow(TableField_IDDocVendTestataRif) = Item.IDDocVendTestataRif
        ItemRow(TableField_NumRigaRif) = Item.NumRigaRif
        ItemRow(TableField_Nota) = Item.Nota

        ' Lot dates left at their default are written as 1/1/1900 rather than DBNull.
        ItemRow(TableField_FLAbilitaGestLotti) = Item.FLAbilitaGestLotti
        ItemRow(TableField_Lotto) = Item.Lotto
        ItemRow(TableField_CodTipoLotto) = Item.CodTipoLotto.ToString("D")
        ItemRow(TableField_DataLotto) = Item.DataLotto
        ItemRow(TableField_DataScadenzaLotto) = Item.DataScadenzaLotto
    End Sub

    ''' <summary>
    ''' The default -1 keeps the header id stored on the row; any other value moves the row under
    ''' that header. The row must contain every column read below, or the indexer throws.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDDocTrasfMerciTestata As Long = -1) As DocTrasfMerciRiga
        Dim Item As DocTrasfMerciRiga : Item.SetDefault()

        ' se richiesta una testata precisa la considero altrimenti considero quella presente sulla riga
        If (IDDocTrasfMerciTestata.Equals(-1)) Then
            Item.IDDocTrasfMerciTestata = CLng(ItemRow(TableField_IDDocTrasfMerciTestata))
        Else
            Item.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata
        End If
        Item.NumRiga = CInt(ItemRow(TableField_NumRiga))
        Item.CodTipo = CType(CShort(ItemRow(TableField_CodTipo)), Tipo)
        Item.IDArt = CInt(ItemRow(TableField_IDArt))

        ' Only IDLotto and the lot fields tolerate DBNull; every other column must hold a value.
        If (ItemRow(TableField_IDLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_IDLotto))) Then
            Item.IDLotto = CLng(ItemRow(TableField_IDLotto))
        End If
        Item.CodArt = ItemRow(TableField_CodArt).ToString.Trim
        Item.Descrizione = ItemRow(TableField_Descrizione).ToString.Trim
        Item.AliquotaIVA = CDec(ItemRow(TableField_AliquotaIVA))
        Item.Costo = CDec(ItemRow(TableField_Costo))
        Item.IDUnitaMisura = CInt(ItemRow(TableField_IDUnitaMisura))
        Item.Quantita = CInt(ItemRow(TableField_Quantita))
        Item.QtaMisura = CDec(ItemRow(TableField_QtaMisura))
        Item.IDDocVendTestataRif = CLng(ItemRow(TableField_IDDocVendTestataRif))
        Item.NumRigaRif = CInt(ItemRow(TableField_NumRigaRif))
        Item.Nota = ItemRow(TableField_Nota).ToString.Trim

        ' Copied as-is, so a row never saved holds whatever its TimeStampCol holds, DBNull.Value
        ' included.
        Item.TimeStamp = ItemRow(TableField_TimeStampCol)

        If (ItemRow(TableField_FLAbilitaGestLotti) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_FLAbilitaGestLotti))) Then
            Item.FLAbilitaGestLotti = CBool(ItemRow(TableField_FLAbilitaGestLotti))
        End If
        If (ItemRow(TableField_Lotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_Lotto))) Then
            Item.Lotto = ItemRow(TableField_Lotto).ToString.Trim
        End If
        If (ItemRow(TableField_CodTipoLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_CodTipoLotto))) Then
            Item.CodTipoLotto = CType(CShort(ItemRow(TableField_CodTipoLotto)), TPAnag.Articoli.ArticoloStoricoLotti.Tipo)
        End If
        If (ItemRow(TableField_DataLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_DataLotto))) Then
            Item.DataLotto = CDate(ItemRow(TableField_DataLotto))
        End If
        If (ItemRow(TableField_DataScadenzaLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_DataScadenzaLotto))) Then
            Item.DataScadenzaLotto = CDate(ItemRow(TableField_DataScadenzaLotto))
        End If

        Return Item
    End Function

    ''' <summary>
    ''' Every instance opens its own connection at once; callers should Dispose it to close the
    ''' connection.
    ''' </summary>
    Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)
        _DBParams = DBParams
        Dim MSSQLServ As New TPCommonDB.MSSqlServer : _DBConn = MSSQLServ.OpenDBConn(_DBParams, 400, 120)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If (Not Me.disposedValue) Then
            If disposing Then
                ' A connection that is no longer Open is neither closed nor disposed here, and the
                ' field keeps its reference.
                If (_DBConn.State = ConnectionState.Open) Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) will not close the
        ' connection.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean = false ' Per rilevare chiamate ridondanti

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' A value type: passing it ByVal or assigning it copies every field, which is why the save
    ''' methods take it ByRef.
    ''' </summary>
    Public Structure DocTrasfMerciRiga
        Public IDDocTrasfMerciTestata As Long
        Public NumRiga As Integer
        Public CodTipo As Tipo
        Public IDArt As Integer
        Public IDLotto As Long
        Public CodArt As String
        Public Descrizione As String
        Public AliquotaIVA As Decimal
        Public Costo As Decimal
        Public IDUnitaMisura As Integer
        Public Quantita As Integer
        Public QtaMisura As Decimal
        Public IDDocVendTestataRif As Long
        Public NumRigaRif As Integer
        Public Nota As String
        ''' <summary>
        ''' Row version returned by the insert/update procedures and sent back by UpdItem and
        ''' DelItem.
        ''' </summary>
        Public TimeStamp As Object

        ' campo helper --> decodifica IDUnitaMisura elencata in DocTrasfMerciUnitaMisura
        Public SiglaUM As String
        ''' <summary>
        ''' Lot fields are filled only by DataRow2Item and written only by Item2DataRow; no database
        ''' method here reads or sends them.
        ''' </summary>
        Public FLAbilitaGestLotti As Boolean
        Public Lotto As String
        Public CodTipoLotto As TPAnag.Articoli.ArticoloStoricoLotti.Tipo
        Public DataLotto As Date
        Public DataScadenzaLotto As Date

        ''' <summary>
        ''' -1 marks an unset id and 1/1/1900 an unset date; CodTipo is not reset here, so a GetItem
        ''' miss leaves it at 0, which is not a Tipo member.
        ''' </summary>
        Public Sub SetDefault()
            Me.IDDocTrasfMerciTestata = -1
            Me.NumRiga = -1
            Me.IDArt = -1
            Me.IDLotto = -1
            Me.CodArt = String.Empty
            Me.Descrizione = String.Empty
            Me.AliquotaIVA = 0
            Me.Costo = 0
            Me.IDUnitaMisura = -1
            Me.Quantita = 0
            Me.QtaMisura = 0
            Me.IDDocVendTestataRif = -1
            Me.NumRigaRif = -1
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing

            Me.SiglaUM = String.Empty
            Me.FLAbilitaGestLotti = False
            Me.Lotto = String.Empty
            ' Nothing on an enum gives its zero value.
            Me.CodTipoLotto = Nothing
            Me.DataLotto = #1/1/1900#
            Me.DataScadenzaLotto = #1/1/1900#
        End Sub
    End Structure
End Class
