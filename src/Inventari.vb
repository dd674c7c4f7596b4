Imports System.Data.SqlClient
Imports TPCommon

''' <summary>
''' Data access for inventory headers. Each instance opens its own SqlConnection in the constructor,
''' reuses it for every query and stored-procedure call, and closes it in Dispose. Reads that need
''' joined columns go to ViewName, counts and uniqueness checks go to the base table, and inserts,
''' updates and deletes go through stored procedures.
''' </summary>
Public Class Inventari
    Implements IDisposable

#Region " Declare "

    Public Const TableName As String = "Inventario"
    Public Const ViewName As String = "viewInventario"

    ''' <summary>
    ''' These column names are also the keys GetItem uses to read the DataReader, so a renamed
    ''' column needs only its constant changed.
    ''' </summary>
    Public Const TableField_ID As String = "IDInventario"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_Numero As String = "Numero"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_IDUtenteAtt As String = "IDUtenteAtt"
    Public Const TableField_DataAtt As String = "DataAtt"
    Public Const TableField_FLEsportato As String = "FLEsportato"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_DescrStato As String = "DescrStato"
    ''' <summary>
    ''' The columns from DescrTipo to ValoreTotale are never sent to a stored procedure. GetItem
    ''' reads CodPV, DescrPV, NumArt and ValoreTotale from the view.
    ''' </summary>
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_NumArt As String = "NumArt"
    Public Const TableField_ValoreTotale As String = "ValoreTotale"

    ''' <summary>
    ''' Captions for grid headers. The ones containing vbNewLine split the header over two lines.
    ''' </summary>
    Public Const CaptionField_DescrTipo As String = "Tipo"
    Public Const CaptionField_DescrStato As String = "Stato"
    Public Const CaptionField_Numero As String = "Numero"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_CodPV As String = "Codice" & vbNewLine & "Punto Vendita"
    Public Const CaptionField_DescrPV As String = "Descrizione" & vbNewLine & "Punto Vendita"
    Public Const CaptionField_DataAtt As String = "Data" & vbNewLine & "Attualizzazione"
    Public Const CaptionField_NumArt As String = "Num." & vbNewLine & "Articoli"
    Public Const CaptionField_ValoreTotale As String = "Valore" & vbNewLine & "Totale"

#End Region

    ''' <summary>
    ''' The connection belongs to this instance. New opens it, every TPCommonDB call receives it,
    ''' and Dispose closes it and sets it to Nothing.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

#Region " Funzioni private "

    ''' <summary>
    ''' Returns True when no other row shares this point of sale, number and date. An ItemID of -1
    ''' marks an unsaved item, so every match counts. For any other ItemID the item's own row is
    ''' excluded, which lets an existing inventory be saved again unchanged.
    ''' </summary>
    Private Function CheckUniqueItem(ItemID As Long, IDPV As Integer, Numero As Integer, Data As Date) As Boolean

        Dim SQL As String

        If ItemID.Equals(-1) Then
            ' The date goes in as a yyyyMMdd literal, so any time-of-day part of Data is dropped
            ' from the comparison.
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND Numero = {2} AND Data = '{3:yyyyMMdd}'", TableName, IDPV, Numero, Data)
        Else
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDInventario <> {1} AND IDPV = {2} AND Numero = {3} AND Data = '{4:yyyyMMdd}'", TableName, ItemID, IDPV, Numero, Data)
        End If

        ' COUNT(*) returns one integer even when nothing matches, so the scalar is converted
        ' directly and compared with zero.
        Return CInt(New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn)) = 0

    End Function

#End Region

#Region " Funzioni pubbliche "

    ''' <summary>
    ''' AddItem calls this after an insert to learn the number the database assigned when the caller
    ''' left Numero at -1.
    ''' </summary>
    Public Function GetNumeroInventario(IDInventario As Long) As Integer

        Dim SQL As String = String.Format("SELECT Numero FROM {0} WHERE IDInventario = {1}", TableName, IDInventario)

        Return New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn)

    End Function


    ''' <summary>
    ''' Looks up an inventory by point of sale, number and date. It returns -1 when nothing matches,
    ''' the same value SetDefault gives an unsaved ID.
    ''' </summary>
    Public Function GetItemID(IDPV As Integer, Numero As Integer, Data As Date) As Long

        Dim SQL As String = "SELECT {0} FROM {1} WHERE IDPV = {2} AND Numero = '{3}' AND Data = '{4:yyyyMMdd}'"

        SQL = String.Format(SQL, TableField_ID, TableName, IDPV, Numero, Data)

        Dim ItemID As Long = -1
        Dim objReturn As Object = New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn)

        ' A Nothing result from the scalar call leaves the -1 default in place.
        If Not objReturn Is Nothing Then ItemID = CLng(objReturn)

        Return ItemID

    End Function


    ''' <summary>
    ''' Filter and Sort are raw SQL fragments appended verbatim after WHERE and ORDER BY, so they
    ''' may use any column of the view. With no matching rows the result is a zero-length array, not
    ''' Nothing.
    ''' </summary>
    Public Function GetItemIDs(Optional Filter As String = Nothing, Optional Sort As String = Nothing) As Long()

        Dim SQL As String = String.Format("SELECT {0} FROM {1}", TableField_ID, ViewName)

        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQL &= " ORDER BY " & Sort

        ' An upper bound of -1 declares an empty array. Each row read grows it by one.
        Dim aItemIDs(-1) As Long

        Dim dr As SqlDataReader = New TPCommonDB.MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
        While dr.Read
            ' After two rows the upper bound is 1. The next ReDim raises it to 2, and the new ID
            ' is stored at index 2.
            ReDim Preserve aItemIDs(aItemIDs.GetUpperBound(0) + 1)
            aItemIDs(aItemIDs.GetUpperBound(0)) = CInt(dr(TableField_ID))
        End While
        dr.Close()

        Return aItemIDs

    End Function


    ''' <summary>
    ''' Loads one inventory from the view. If the ID does not exist, the returned structure keeps
    ''' its SetDefault values, so callers detect a missing row by ID = -1.
    ''' </summary>
    Public Function GetItem(IDInventario As Long) As Inventario

        Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDInventario = {1}", ViewName, IDInventario)

        Dim dr As SqlDataReader = New TPCommonDB.MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
        ' Inventario is a Structure, so Nothing yields a zero-filled value rather than a null
        ' reference, and SetDefault can be called on it at once.
        Dim Item As Inventario = Nothing

        Item.SetDefault()

        Try
            ' Only the first row is read. A DBNull in any column converted with CInt, CShort,
            ' CDate or CDec raises an exception, while the ToString columns turn DBNull into an
            ' empty string.
            If dr.Read Then
                Item.ID = CLng(dr(TableField_ID))
                Item.IDPV = CInt(dr(TableField_IDPV))
                Item.CodStato = CShort(dr(TableField_CodStato))
                Item.CodTipo = CType(CInt(dr(TableField_CodTipo)), Tipo)
                Item.Numero = CInt(dr("Numero"))
                Item.Data = CDate(dr("Data"))
                Item.IDUtenteAtt = CInt(dr(TableField_IDUtenteAtt))
                Item.DataAtt = CDate(dr(TableField_DataAtt))
                Item.Nota = dr(TableField_Nota).ToString
                ' The row version is kept as an opaque Object. UpdItem sends it back as
                ' @OriginalTimeStampCol and DelItem as @TimeStampCol.
                Item.TimeStamp = dr(TableField_TimeStampCol)
                Item.CodPV = dr(TableField_CodPV).ToString
                Item.DescrPV = dr(TableField_DescrPV).ToString
                Item.NumArt = CInt(dr(TableField_NumArt))
                Item.ValoreTotale = CDec(dr(TableField_ValoreTotale))
            End If
        Finally
            dr.Close()
        End Try

        Return Item

    End Function


    ''' <summary>
    ''' Inserts through uspInsInventario. Because Item is ByRef, the caller gets back the new ID and
    ''' TimeStamp and, when Numero was -1, the number the database assigned. The two parameter names
    ''' given to the constructor are the ones whose values are read back after execution.
    ''' </summary>
    Public Sub AddItem(ByRef Item As Inventario)

        Dim SpInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsInventario", "@TimeStampCol", "@IDInventario")

        With SpInfo
            .ParametersName = New String() {"@IDPV",
                                            "@CodTipo",
                                            "@CodStato",
                                            "@Numero",
                                            "@Data",
                                            "@IDUtenteAtt",
                                            "@DataAtt",
                                            "@Nota",
                                            "@TimeStampCol",
                                            "@IDInventario"}

            ' These values pair one-to-one with ParametersName, so both arrays must change
            ' together. Enums go as their numeric code via ToString("D"), so Tipo.Totale becomes
            ' "2". The last two entries are the starting values of the output slots.
            .ParametersValue = New Object() {Item.IDPV,
                                             Item.CodTipo.ToString("D"),
                                             Item.CodStato.ToString("D"),
                                             Item.Numero,
                                             Item.Data,
                                             Item.IDUtenteAtt,
                                             Item.DataAtt,
                                             Item.Nota,
                                             Nothing,
                                             -1L}
        End With

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SpInfo, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.Scalar, 360)

        Item.ID = CInt(SpInfo.IDFieldValue)
        Item.TimeStamp = SpInfo.TimeStampFieldValue

        ' A Numero of -1 means the number is left to the database. A second query fetches the
        ' assigned value so the caller's structure matches the row.
        If Item.Numero.Equals(-1) Then Item.Numero = GetNumeroInventario(Item.ID)

        Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.LOG_FILE, String.Format("Save inventario ID: {0} Data: {1:dd/MM/yyyy} Tipo: {2}", Item.ID, Item.Data, Item.CodTipo.ToString("D")), Nothing, Nothing)

    End Sub


    Public Sub UpdItem(ByRef Item As Inventario)

        Dim SpInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspUpdInventario", "@TimeStampCol", Nothing)

        With SpInfo
            .ParametersName = New String() {"@IDInventario",
                                            "@IDPV",
                                            "@CodTipo",
                                            "@CodStato",
                                            "@Numero",
                                            "@Data",
                                            "@IDUtenteAtt",
                                            "@DataAtt",
                                            "@Nota",
                                            "@OriginalTimeStampCol",
                                            "@TimeStampCol"}

            ' The order matches ParametersName. The final Nothing is the output slot for the new
            ' timestamp.
            .ParametersValue = New Object() {Item.ID,
                                             Item.IDPV,
                                             Item.CodTipo.ToString("D"),
                                             Item.CodStato.ToString("D"),
                                             Item.Numero,
                                             Item.Data,
                                             Item.IDUtenteAtt,
                                             Item.DataAtt,
                                             Item.Nota,
                                             Item.TimeStamp,
                                             Nothing}
        End With

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SpInfo, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.Scalar, 360)

        ' Storing the returned value keeps Item.TimeStamp current for the next UpdItem or DelItem
        ' on the same structure.
        Item.TimeStamp = SpInfo.TimeStampFieldValue

        Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.LOG_FILE, String.Format("Save inventario ID: {0} Data: {1:dd/MM/yyyy} Tipo: {2}", Item.ID, Item.Data, Item.CodTipo.ToString("D")), Nothing, Nothing)

    End Sub


    ''' <summary>
    ''' Deletes through uspDelInventario, passing the ID with the item's TimeStamp. Nothing is read
    ''' back and the structure is left as it was.
    ''' </summary>
    Public Sub DelItem(ByRef Item As Inventario)

        Dim SpInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspDelInventario", Nothing, Nothing)

        With SpInfo
            .ParametersName = New String() {"@IDInventario",
                                            "@TimeStampCol"}

            .ParametersValue = New Object() {Item.ID,
                                             Item.TimeStamp}
        End With

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SpInfo, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.Scalar, 360)

    End Sub


    ''' <summary>
    ''' Builds a SELECT over the view. The field list is joined with commas, or is * when Fields is
    ''' Nothing or empty, and raw WHERE and ORDER BY fragments are appended. IDInventario is passed
    ''' to GetDataTable as the key column name.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim SQL As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQL = String.Format(SQL, "*", ViewName)
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQL &= " ORDER BY " & Sort

        Return New TPCommonDB.MSSqlServer().GetDataTable(SQL, _DBConn, TableField_ID, 360)

    End Function


    ''' <summary>
    ''' Counts rows in the base table, not the view, so Filter may use only Inventario columns. The
    ''' result is the count divided by MaxPageRows, rounded up: 45 rows at 20 per page gives 45 \ 20
    ''' = 2, remainder 5, so 3 pages. Zero rows gives 0.
    ''' </summary>
    Public Function GetPageCount(MaxPageRows As Integer, Optional Filter As String = Nothing) As Integer

        Dim SQL As String = "SELECT COUNT(*) FROM Inventario"

        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter

        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.LOG_FILE, "Inventari.GetPageCount: '" & SQL & "'", Nothing, Nothing)

        Dim PageCount As Integer = 0
        Dim ItemCount As Integer = New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn)

        If ItemCount > 0 Then
            ' MaxPageRows must be nonzero, or the integer division throws.
            PageCount = ItemCount \ MaxPageRows ' \ per avere risultato intero, / no!
            If ItemCount Mod MaxPageRows <> 0 Then PageCount += 1
        End If

        Return PageCount

    End Function


    ''' <summary>
    ''' Returns the IDs on a 1-based page as strings, ordered by CodStato descending and then Data
    ''' descending. This is the same base table and Filter that GetPageCount uses, so the page count
    ''' and the pages agree.
    ''' </summary>
    Public Function GetPageIDs(PageNumber As Integer, MaxPageRows As Integer, Optional Filter As String = Nothing) As String()

        Dim aItemIDs(-1) As String

        Dim SQL As String = "SELECT IDInventario, ROW_NUMBER() OVER (ORDER BY CodStato DESC, Data DESC) AS RowNum FROM Inventario"

        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter

        ' For page 3 at 20 rows, RowFrom = 20 * 2 + 1 = 41 and RowTo = 60. A page past the end
        ' gives an empty array.
        Dim RowFrom As Integer = MaxPageRows * (PageNumber - 1) + 1
        Dim RowTo As Integer = RowFrom + MaxPageRows - 1

        ' The filtered query becomes the CTE body, so ROW_NUMBER counts only the rows that match
        ' Filter. The outer query then keeps the requested window in row order.
        SQL = String.Format("WITH tmp AS ({0}) SELECT IDInventario FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", SQL, RowFrom, RowTo)

        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.LOG_FILE, "Inventari.GetPageIDs: '" & SQL & "'", Nothing, Nothing)

        ' Using closes the reader even when reading fails.
        Using dr As SqlDataReader = New TPCommonDB.MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
            While dr.Read
                ReDim Preserve aItemIDs(aItemIDs.GetUpperBound(0) + 1)
                aItemIDs(aItemIDs.GetUpperBound(0)) = dr(TableField_ID).ToString
            End While
        End Using

        Return aItemIDs

    End Function


    ''' <summary>
    ''' Checks run in a fixed order and the first failure is returned: type, date, point of sale,
    ''' then uniqueness. Only the uniqueness check queries the database. A Data still equal to the
    ''' SetDefault placeholder counts as missing, and an ID of -1 means a new item.
    ''' </summary>
    Public Function CheckItem(ByRef Item As Inventario) As CheckItemResult

        If Item.CodTipo = Tipo.Nessuno Then Return CheckItemResult.TipoObbligatorio

        If Item.Data = #1/1/1900# Then Return CheckItemResult.DataObbligatoria

        If Item.IDPV.Equals(-1) Then Return CheckItemResult.PuntoVenditaObbligatorio

        If Not CheckUniqueItem(Item.ID, Item.IDPV, Item.Numero, Item.Data) Then Return CheckItemResult.DocumentoDuplicato

        Return CheckItemResult.OK

    End Function


    Public Function CountArticoli(IDInventario As Long) As Integer

        Dim SQL As String = String.Format("SELECT dbo.ufnCountNumArtInventario({0})", IDInventario)

        Return New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn)

    End Function


    ''' <summary>
    ''' Rounds to three decimals with halves away from zero, so 12.3455 becomes 12.346 and -12.3455
    ''' becomes -12.346.
    ''' </summary>
    Public Function ComputeValoreTotale(IDInventario As Long) As Decimal

        Dim SQL As String = String.Format("SELECT dbo.ufnComputeValoreTotaleInventario({0})", IDInventario)

        Return Math.Round(CType(New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn), Decimal), 3, MidpointRounding.AwayFromZero)

    End Function


    ''' <summary>
    ''' Runs uspAttualizzaInventario with a 3600-second timeout, ten times the 360 the other calls
    ''' use.
    ''' </summary>
    Public Sub Attualizza(IDInventario As Long)

        Dim SpInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspAttualizzaInventario", Nothing, Nothing)

        With SpInfo
            .ParametersName = New String() {"@IDInventario"}
            .ParametersValue = New Object() {IDInventario}
        End With

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SpInfo, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.Scalar, 3600)

    End Sub


    ''' <summary>
    ''' Counts rows in the base table that match a raw WHERE fragment. CheckDataInventario builds
    ''' its filters for this.
    ''' </summary>
    Public Function Count(Optional Filter As String = Nothing) As Integer

        Dim SQL As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)

        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter

        Return New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn)

    End Function


    ''' <summary>
    ''' Checks a new inventory date for a point of sale. If an Attualizzato Totale inventory exists
    ''' with a later date, the result is InvTotAttDataSup whatever the type. Otherwise, for a Totale
    ''' request only, a DaVerificare Totale dated from 14 days before Data onward gives
    ''' InvTotSimile. Anything else is OK.
    ''' </summary>
    Public Function CheckDataInventario(IDPV As Integer, Tipo As Tipo, Data As Date) As CheckDataInvResult

        ' Enums are compared as numeric codes and the date as a yyyyMMdd literal. Because > is
        ' strict, a total on the same day does not count.
        Dim Filter As String = TableField_IDPV & " = " & IDPV & " AND " & TableField_CodTipo & " = " & Tipo.Totale.ToString("D") & " AND " & TableField_CodStato & " = " & Stato.Attualizzato.ToString("D") & " AND " & TableField_Data & " > '" & Data.ToString("yyyyMMdd") & "'"

        If Count(Filter) > 0 Then
            Return CheckDataInvResult.InvTotAttDataSup
        Else
            If Tipo = Tipo.Totale Then
                ' Unlike the first filter, >= also matches later dates. A DaVerificare total 14
                ' days earlier matches, while one 15 days earlier does not.
                Filter = TableField_IDPV & " = " & IDPV & " AND " & TableField_CodTipo & " = " & Tipo.Totale.ToString("D") & " AND " & TableField_CodStato & " = " & Stato.DaVerificare.ToString("D") & " AND " & TableField_Data & " >= '" & Data.AddDays(-14).ToString("yyyyMMdd") & "'"
                If Count(Filter) > 0 Then Return CheckDataInvResult.InvTotSimile
            End If
        End If

        Return CheckDataInvResult.OK

    End Function


    Public Sub SetExportFlag(IDInventario As Long)

        ' Sets the flag with a direct UPDATE and a 30-second timeout, without touching TimeStamp
        ' in the structure.
        Call New TPCommonDB.MSSqlServer().ExecuteNonQuery(String.Format("UPDATE {0} SET FLEsportato = 1 WHERE IDInventario = {1}", TableName, IDInventario), _DBConn, 30)

    End Sub


    Public Sub UpdValAcq(IDInventario As Long)

        Dim SpInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspAggiornaValAcqInventario", Nothing, Nothing)

        With SpInfo
            .ParametersName = New String() {"@IDInventario"}
            .ParametersValue = New Object() {IDInventario}
        End With

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SpInfo, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.Scalar, 360)

    End Sub

#End Region

#Region " Subs "

    ''' <summary>
    ''' Each instance opens its own connection here and keeps it open until Dispose.
    ''' </summary>
    Public Sub New(DBParams As TPCommonDB.MSSqlServer.DBParameters)

        Dim DBSrv As New TPCommonDB.MSSqlServer
        _DBConn = DBSrv.OpenDBConn(DBParams, 400, 120)

    End Sub


    ''' <summary>
    ''' Closes the connection only when called through Dispose() and the connection is still open.
    ''' disposedValue turns later calls into no-ops.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region

#Region " Enum "

    ''' <summary>
    ''' Values stored in CodTipo. CheckItem rejects Nessuno.
    ''' </summary>
    Public Enum Tipo
        Nessuno = 0
        Rotazione = 1
        Totale = 2
    End Enum

    ''' <summary>
    ''' Stored in CodStato as a Short. SetDefault starts new items at DaVerificare, and
    ''' CheckDataInventario filters on both members.
    ''' </summary>
    Public Enum Stato As Short
        Attualizzato = 1
        DaVerificare = 999
    End Enum

    ''' <summary>
    ''' The members follow the order of the checks in CheckItem.
    ''' </summary>
    Public Enum CheckItemResult
        OK = 0
        TipoObbligatorio = 1
        DataObbligatoria = 2
        PuntoVenditaObbligatorio = 3
        DocumentoDuplicato = 4
    End Enum

    ''' <summary>
    ''' OK is 2 here, not 0, so callers must compare with the member rather than with zero.
    ''' </summary>
    Public Enum CheckDataInvResult
        InvTotAttDataSup = 0
        InvTotSimile = 1
        OK = 2
    End Enum

#End Region

#Region " Struct "
    ''' <summary>
    ''' An in-memory inventory record. Methods take it ByRef so they can write back ID, TimeStamp
    ''' and Numero. The fields from CodPV onward come only from the view.
    ''' </summary>
    Structure Inventario

        Dim ID As Long

        Dim IDPV As Integer

        Dim CodTipo As Tipo

        Dim CodStato As Stato

        Dim Numero As Integer

        Dim Data As Date

        Dim IDUtenteAtt As Integer

        Dim DataAtt As Date

        Dim Nota As String

        ''' <summary>
        ''' The row version. It is Nothing until the item is loaded or saved.
        ''' </summary>
        Dim TimeStamp As Object

        Public CodPV As String

        Public DescrPV As String

        Public NumArt As Integer

        Public ValoreTotale As Decimal

        ' ---------------------------------------------------------------------------------------------------

        Public Sub SetDefault()
            ' -1 marks unset IDs and numbers, and the placeholder date marks an unset date.
            ' CheckItem and CheckUniqueItem test for these. CodTipo starts at Totale, not Nessuno,
            ' so a default item passes the type check.
            ID = -1
            IDPV = -1
            CodTipo = Tipo.Totale
            CodStato = Stato.DaVerificare
            Numero = -1
            Data = #1/1/1900#
            IDUtenteAtt = -1
            DataAtt = #1/1/1900#
            Nota = String.Empty
            TimeStamp = Nothing
            CodPV = String.Empty
            DescrPV = String.Empty
            NumArt = 0
            ValoreTotale = 0
        End Sub

    End Structure
#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti.

#End Region

End Class
