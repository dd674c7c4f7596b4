Imports System.Data.SqlClient
Imports TPCommonDB.MSSqlServer
Imports TPCommon

Public Class Scontrini
    Implements IDisposable

    ''' <summary>
    ''' Numeric codes stored in CodTipo; several queries below embed these values as literals (9998
    ''' in GetDataUltimaChiusuraSerale, 1 in ComputeArtNumber, 6 in SetStatoAnullato), so changing a
    ''' value here does not change those queries.
    ''' </summary>
    Public Enum Tipo As Short
        Vendita = 1
        AperturaCassiere = 2
        ChiusuraCassiere = 3
        InizioPausaCassiere = 4
        FinePausaCassiere = 5
        AnnulloTelematico = 6
        ChiusuraSerale = 9998
        VenditaB = 9999
    End Enum

    ''' <summary>
    ''' Codes stored in CodStato; SetStatoAnullato writes the literal 2 (Annullato) and
    ''' ComputeArtNumber filters on the literal 1 (Valido).
    ''' </summary>
    Public Enum Stato As Integer
        Valido = 1
        Annullato = 2
        Sospeso = 3
    End Enum

    ''' <summary>
    ''' One receipt row in memory, filled by GetItem and sent to the stored procedures by AddItem
    ''' and UpdItem. Call SetDefault before use, because a plain New Scontrino leaves the strings
    ''' Nothing and the enums at 0, which matches no member of Tipo or Stato.
    ''' </summary>
    Public Structure Scontrino
        Public ID As Long
        Public CodTipo As Tipo
        Public CodStato As Stato
        Public IDPV As Integer
        Public IDRegCassa As Integer
        Public IDOperatoreRegCassa As Integer
        Public CodTessera As String
        Public CodClienteFatt As String
        Public Inizio As DateTime
        Public Fine As DateTime
        Public NumTransazione As Integer
        Public NumFiscale As Integer
        Public Totale As Decimal
        Public Resto As Decimal
        Public NumPezzi As Integer
        Public Elaborato As Boolean
        ''' <summary>
        ''' Holds the row-version value returned by the stored procedures; UpdItem and DelItem send
        ''' it back, so it must come from the latest GetItem, AddItem or UpdItem on this row.
        ''' </summary>
        Public TimeStamp As Object 'Byte()

        'campi che non sono sul db...
        Public CodPV As String
        ''' <summary>
        ''' These three codes are filled only by GetItem, from the view; AddItem and UpdItem never
        ''' send them.
        ''' </summary>
        Public CodRegCassa As String
        Public CodOperatoreRegCassa As String

        ''' <summary>
        ''' Resets every field to a "not yet saved" state: ID -1 marks a row with no database
        ''' identity, and 1900-01-01 is the placeholder date also returned by
        ''' GetDataUltimaChiusuraSerale when nothing is found.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            CodTipo = Scontrini.Tipo.Vendita
            CodStato = Stato.Valido
            IDPV = -1
            IDRegCassa = -1
            IDOperatoreRegCassa = -1
            CodTessera = String.Empty
            CodClienteFatt = String.Empty
            Inizio = New Date(1900, 1, 1)
            Fine = New Date(1900, 1, 1)
            NumTransazione = 0
            NumFiscale = 0
            Totale = 0D
            Resto = 0D
            NumPezzi = 0
            Elaborato = False
            TimeStamp = Nothing

            'campi che non sono sul db...
            CodPV = String.Empty
            CodRegCassa = String.Empty
            CodOperatoreRegCassa = String.Empty
        End Sub

    End Structure

    ''' <summary>
    ''' Writes and raw lookups go to the table, while GetItem, GetItemIDs, ItemList and the paging
    ''' queries read the view, which also carries the descriptive columns listed below.
    ''' </summary>
    Public Const TableName As String = "Scontrino"
    Public Const ViewName As String = "viewScontrino"
    Public Const TableField_ID As String = "IDScontrino"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDRegCassa As String = "IDRegCassa"
    Public Const TableField_IDOperatoreRegCassa As String = "IDOperatoreRegCassa"
    Public Const TableField_CodTessera As String = "CodTessera"
    Public Const TableField_CodClienteFatt As String = "CodClienteFatt"
    Public Const TableField_Inizio As String = "Inizio"
    Public Const TableField_Fine As String = "Fine"
    Public Const TableField_NumTransazione As String = "NumTransazione"
    Public Const TableField_NumFiscale As String = "NumFiscale"
    Public Const TableField_Totale As String = "Totale"
    Public Const TableField_Imposta As String = "Imposta"
    Public Const TableField_Resto As String = "Resto"
    Public Const TableField_NumPezzi As String = "NumPezzi"
    Public Const TableField_Elaborato As String = "Elaborato"
    Public Const TableField_IDScontrinoRef As String = "IDScontrinoRef"
    Public Const TableField_FLEsportato As String = "FLEsportato"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    'campi della vista
    Public Const TableField_RagioneSocialeClienteFatt As String = "RagioneSocialeClienteFatt"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_DescrStato As String = "DescrStato"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_CodRegCassa As String = "CodRegCassa"
    Public Const TableField_CodOperatoreRegCassa As String = "CodOperatoreRegCassa"

    ''' <summary>
    ''' Captions that contain vbCrLf are meant to show as two-line headers; CaptionField_Data is
    ''' also used by DateToExport as the column alias it reads.
    ''' </summary>
    Public Const CaptionField_CodClienteFatt As String = "Cod. Cliente" & vbCrLf & "Fatturazione"
    Public Const CaptionField_DescrTipo As String = "Tipo"
    Public Const CaptionField_DescrStato As String = "Stato"
    Public Const CaptionField_CodPV As String = "Cod. P.V."
    Public Const CaptionField_DescrPV As String = "Descr. P.V."
    Public Const CaptionField_CodRegCassa As String = "Cassa"
    Public Const CaptionField_CodOperatoreRegCassa As String = "Operatore"
    Public Const CaptionField_Inizio As String = "Inizio"
    Public Const CaptionField_Fine As String = "Fine"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_Ora As String = "Ora"
    Public Const CaptionField_NumTransazione As String = "Numero" & vbCrLf & "Transazione"
    Public Const CaptionField_NumFiscale As String = "Numero" & vbCrLf & "Fiscale"
    Public Const CaptionField_Totale As String = "Totale"
    Public Const CaptionField_RagioneSocialeClienteFatt As String = "Cliente" & vbCrLf & "Fatturazione"
    Public Const CaptionField_CodTessera As String = "Tessera" & vbCrLf & "Fidelity"
    Public Const CaptionField_NumPezzi As String = "Pezzi"
    Public Const CaptionField_Resto As String = "Resto"

    ''' <summary>
    ''' The single connection opened in New and shared by every method; it stays open until Dispose,
    ''' so the object must be disposed to release it.
    ''' </summary>
    Dim _DBConn As SqlConnection = Nothing

    ''' <summary>
    ''' Proposes the next transaction number for a register: it takes NumTransazione from the
    ''' register's most recent receipt by Inizio and adds 1, or uses 1 when the register has no
    ''' receipts.
    ''' </summary>
    Public Function GetNumTrans(IDRegCassa As Integer) As Integer

        Dim Item As Integer = 1

        With New TPCommonDB.MSSqlServer
            Dim sSQL As String = String.Format("SELECT TOP 1 NumTransazione FROM Scontrino WHERE IDRegCassa = {0} ORDER BY Inizio DESC", IDRegCassa)

            Dim objReturn = .ExecuteScalar(sSQL, _DBConn)

            ' ExecuteScalar yields Nothing when there is no row and DBNull when the column is
            ' null; both cases keep the starting value 1.
            If objReturn IsNot Nothing AndAlso Not IsDBNull(objReturn) Then
                Item = CInt(objReturn) + 1
            End If
        End With

        ' Numbers wrap after five digits: a last value of 99999 gives 100000, which is reset to 1,
        ' so numbers can repeat over time. This is why the lookups below also match on date.
        If Item > 99999 Then
            Item = 1
        End If

        Return Item

    End Function

    ''' <summary>
    ''' Loads one receipt by ID from the view. When no row matches, the result is the SetDefault
    ''' state, with ID -1, and no error is raised.
    ''' </summary>
    Public Function GetItem(IDScontrino As Long) As Scontrino

        Dim Item As Scontrino = Nothing
        Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE IDScontrino = {1}", ViewName, IDScontrino)
        With New TPCommonDB.MSSqlServer
            Dim DBReader As SqlDataReader = .ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
            Item = New Scontrino
            Item.SetDefault()
            ' The Finally closes the reader even if a conversion fails partway through; in that
            ' case the exception propagates and no partial Item is returned.
            Try
                If DBReader.Read Then
                    Item.ID = CInt(DBReader(TableField_ID))
                    Item.CodTipo = CShort(DBReader(TableField_CodTipo))
                    Item.CodStato = CInt(DBReader(TableField_CodStato))
                    Item.IDPV = CInt(DBReader(TableField_IDPV))
                    Item.IDRegCassa = CInt(DBReader(TableField_IDRegCassa))
                    Item.IDOperatoreRegCassa = CInt(DBReader(TableField_IDOperatoreRegCassa))
                    ' ToString turns a DBNull card or customer code into an empty string, while
                    ' the CInt, CDate and CDec conversions above and below need the columns to be
                    ' non-null.
                    Item.CodTessera = DBReader(TableField_CodTessera).ToString
                    Item.CodClienteFatt = DBReader(TableField_CodClienteFatt).ToString()
                    Item.Inizio = CDate(DBReader("Inizio"))
                    Item.Fine = CDate(DBReader("Fine"))
                    Item.NumTransazione = CInt(DBReader(TableField_NumTransazione))
                    Item.NumFiscale = CInt(DBReader(TableField_NumFiscale))
                    Item.Totale = CDec(DBReader("Totale"))
                    Item.Resto = CDec(DBReader("Resto"))
                    Item.NumPezzi = CInt(DBReader(TableField_NumPezzi))
                    Item.Elaborato = CBool(DBReader(TableField_Elaborato))
                    Item.TimeStamp = DBReader(TableField_TimeStampCol)

                    Item.CodPV = DBReader(TableField_CodPV).ToString()
                    Item.CodRegCassa = DBReader(TableField_CodRegCassa).ToString()
                    Item.CodOperatoreRegCassa = DBReader(TableField_CodOperatoreRegCassa).ToString()

                End If
            Finally
                DBReader.Close()
            End Try
        End With
        Return Item

    End Function

    ''' <summary>
    ''' Returns the IDs of view rows in reader order. Filter and Sort are appended verbatim as the
    ''' WHERE and ORDER BY clauses, so they must be valid SQL over view columns.
    ''' </summary>
    Public Function GetItemIDs(Optional Filter As String = Nothing,
                               Optional Sort As String = Nothing) As Long()

        Dim IDs() As Long = Nothing
        Dim sSQL As String = String.Format("SELECT {0} FROM {1}", TableField_ID, ViewName)
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then sSQL &= " ORDER BY " & Sort
        ' ReDim to -1 makes a zero-length array, so an empty result returns an empty array rather
        ' than Nothing; each row then grows the array by one element.
        ReDim IDs(-1)
        With New TPCommonDB.MSSqlServer
            Dim DBReader As SqlDataReader = .ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
            Do While DBReader.Read
                ReDim Preserve IDs(IDs.GetUpperBound(0) + 1)
                IDs(IDs.GetUpperBound(0)) = CInt(DBReader(TableField_ID))
            Loop
            DBReader.Close()
        End With
        Return IDs

    End Function

    ''' <summary>
    ''' Finds a receipt by point of sale, register and transaction number, limited to the calendar
    ''' day of Data: from midnight to 23:59:59.997, the last value a SQL Server datetime can hold
    ''' before the next midnight. Returns -1 when nothing matches.
    ''' </summary>
    Public Function TPTouch_GetItemID(IDPV As Integer, IDRegCassa As Integer, NumTransazione As Integer, Data As DateTime) As Long

        Dim Item As Long = -1

        Dim sSQL As String = "SELECT IDScontrino FROM Scontrino WHERE IDPV = {0} AND IDRegCassa = {1} AND NumTransazione = {2} AND Inizio BETWEEN '{3:yyyyMMdd}' AND '{3:yyyyMMdd} 23:59:59.997'"
        sSQL = String.Format(sSQL, IDPV, IDRegCassa, NumTransazione, Data)
        Dim objReturn = New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn)
        If objReturn IsNot Nothing AndAlso Not IsDBNull(objReturn) Then
            Item = CLng(objReturn)
        End If

        Return Item

    End Function

    ''' <summary>
    ''' Same match as above but limited to receipts started from today's midnight onwards; the date
    ''' is formatted with the invariant culture so the server gets a yyyyMMdd literal whatever the
    ''' local settings.
    ''' </summary>
    Public Function GetItemID(IDPV As Integer, IDRegCassa As Integer, NumTransazione As Integer) As Long

        Dim Item As Long = -1

        ' No ORDER BY is used, so if a wrapped transaction number matches more than one row, the
        ' query does not fix which ID comes back.
        Dim sSQL As String = "SELECT IDScontrino FROM Scontrino WHERE IDPV = {0} AND IDRegCassa = {1} AND NumTransazione = {2} AND Inizio >= '{3}'"
        sSQL = String.Format(sSQL, IDPV, IDRegCassa, NumTransazione, Now.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture))
        Dim objReturn = New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn)

        If objReturn IsNot Nothing AndAlso Not IsDBNull(objReturn) Then
            Item = CLng(objReturn)
        End If

        Return Item

    End Function

    ''' <summary>
    ''' Requires Inizio to equal DataOraInizio exactly, down to the millisecond written by the "fff"
    ''' part of the format, so the caller must pass the stored start time unchanged.
    ''' </summary>
    Public Function GetItemID(IDPV As Integer, IDRegCassa As Integer, NumTransazione As Integer, DataOraInizio As Date) As Long

        Dim Item As Long = -1

        Dim sSQL As String = "SELECT IDScontrino FROM Scontrino WHERE IDPV = {0} AND IDRegCassa = {1} AND NumTransazione = {2} AND Inizio = '{3}'"
        sSQL = String.Format(sSQL, IDPV, IDRegCassa, NumTransazione, DataOraInizio.ToString("yyyyMMdd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture))
        Dim objReturn = New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn)

        If objReturn IsNot Nothing AndAlso Not IsDBNull(objReturn) Then
            Item = CLng(objReturn)
        End If

        Return Item

    End Function

    ''' <summary>
    ''' Matches on fiscal number and start time to the second. Passing -1 as NumTransazione leaves
    ''' the transaction number out of the match; any other value adds it as a further condition.
    ''' </summary>
    Public Function GetItemID(IDPV As Integer, IDRegCassa As Integer, NumFiscale As Integer, NumTransazione As Integer, DataOraInizio As Date) As Long

        Dim Item As Long = -1

        Dim sSQL As String
        If NumTransazione.Equals(-1) Then
            sSQL = "SELECT IDScontrino FROM Scontrino WHERE IDPV = {0} AND IDRegCassa = {1} AND NumFiscale = {2} AND Inizio = '{3}'"
            sSQL = String.Format(sSQL, IDPV, IDRegCassa, NumFiscale, DataOraInizio.ToString("yyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
        Else
            sSQL = "SELECT IDScontrino FROM Scontrino WHERE IDPV = {0} AND IDRegCassa = {1} AND NumFiscale = {2} AND NumTransazione = {3} AND Inizio = '{4}'"
            sSQL = String.Format(sSQL, IDPV, IDRegCassa, NumFiscale, NumTransazione, DataOraInizio.ToString("yyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
        End If

        Dim objReturn = New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn)

        If objReturn IsNot Nothing AndAlso Not IsDBNull(objReturn) Then
            Item = CLng(objReturn)
        End If

        Return Item

    End Function

    ''' <summary>
    ''' Inserts Item through uspInsScontrino and writes the generated ID and the new row version
    ''' back into the caller's variable, which is why Item is ByRef.
    ''' </summary>
    Public Sub AddItem(ByRef Item As Scontrino)

        With New TPCommonDB.MSSqlServer
            ' The second and third arguments name the parameters whose output values come back as
            ' TimeStampFieldValue and IDFieldValue after execution.
            Dim SP As New StoredProcedureProperty("uspInsScontrino", "@TimeStampCol", "@IDScontrino")

            ' Names and values are paired by position, so any parameter added or removed must be
            ' changed at the same index in both arrays.
            SP.ParametersName = New String() {"@CodTipo", _
                                              "@CodStato", _
                                              "@IDPV", _
                                              "@IDRegCassa", _
                                              "@IDOperatoreRegCassa", _
                                              "@CodTessera", _
                                              "@CodClienteFatt", _
                                              "@Inizio", _
                                              "@Fine", _
                                              "@NumTransazione", _
                                              "@NumFiscale", _
                                              "@Totale", _
                                              "@Resto", _
                                              "@NumPezzi", _
                                              "@Elaborato", _
                                              "@TimeStampCol", _
                                              "@IDScontrino"}
            ' Enum codes are sent as their decimal text, for example Tipo.Vendita becomes "1"; the
            ' last two entries, Nothing and -1, only fill the output slots.
            SP.ParametersValue = New Object() {CType(Item.CodTipo, Int32).ToString("D"), _
                                               CType(Item.CodStato, Int32).ToString("D"), _
                                               Item.IDPV, _
                                               Item.IDRegCassa, _
                                               Item.IDOperatoreRegCassa, _
                                               Item.CodTessera, _
                                               Item.CodClienteFatt, _
                                               Item.Inizio, _
                                               Item.Fine, _
                                               Item.NumTransazione, _
                                               Item.NumFiscale, _
                                               Item.Totale, _
                                               Item.Resto, _
                                               Item.NumPezzi, _
                                               Item.Elaborato, _
                                               Nothing, _
                                               CLng(-1)}
            .ExecStoredProcedure(SP, _DBConn, ReturnValueType.NoValue)
            Item.ID = CInt(SP.IDFieldValue)
            Item.TimeStamp = SP.TimeStampFieldValue
        End With

    End Sub

    Public Sub UpdItem(ByRef Item As Scontrino)

        With New TPCommonDB.MSSqlServer
            Dim SP As New StoredProcedureProperty("uspUpdScontrino", "@TimeStampCol")

            SP.ParametersName = New String() {"@IDScontrino", _
                                              "@CodTipo", _
                                              "@CodStato", _
                                              "@IDPV", _
                                              "@IDRegCassa", _
                                              "@IDOperatoreRegCassa", _
                                              "@CodTessera", _
                                              "@CodClienteFatt", _
                                              "@Inizio", _
                                              "@Fine", _
                                              "@NumTransazione", _
                                              "@NumFiscale", _
                                              "@Totale", _
                                              "@Resto", _
                                              "@NumPezzi", _
                                              "@Elaborato", _
                                              "@OriginalTimeStampCol", _
                                              "@TimeStampCol"}
            SP.ParametersValue = New Object() {Item.ID, _
                                               CType(Item.CodTipo, Int32).ToString("D"), _
                                               CType(Item.CodStato, Int32).ToString("D"), _
                                               Item.IDPV, _
                                               Item.IDRegCassa, _
                                               Item.IDOperatoreRegCassa, _
                                               Item.CodTessera, _
                                               Item.CodClienteFatt, _
                                               Item.Inizio, _
                                               Item.Fine, _
                                               Item.NumTransazione, _
                                               Item.NumFiscale, _
                                               Item.Totale, _
                                               Item.Resto, _
                                               Item.NumPezzi, _
                                               Item.Elaborato, _
                                               Item.TimeStamp, _
                                               Nothing}

            .ExecStoredProcedure(SP, _DBConn, ReturnValueType.NoValue)

            Item.TimeStamp = SP.TimeStampFieldValue
        End With

    End Sub

    ''' <summary>
    ''' Deletes the row by ID together with the row version the caller holds; Item itself is left
    ''' unchanged, including its ID.
    ''' </summary>
    Public Sub DelItem(ByRef Item As Scontrino)

        With New TPCommonDB.MSSqlServer
            Dim SP As New StoredProcedureProperty("uspDelScontrino")
            SP.ParametersName = New String() {"@IDScontrino", _
                                              "@TimeStampCol"}
            SP.ParametersValue = New Object() {Item.ID, _
                                               Item.TimeStamp}
            .ExecStoredProcedure(SP, _DBConn, ReturnValueType.NoValue)
        End With

    End Sub

    ''' <summary>
    ''' Builds a DataTable from the view. With no Fields or an empty array it selects every column;
    ''' otherwise the names are joined with commas. Filter and Sort are appended as raw SQL, as in
    ''' GetItemIDs.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                             Optional ByVal Filter As String = Nothing,
                             Optional ByVal Sort As String = Nothing) As DataTable
        Dim sSQL As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            sSQL = String.Format(sSQL, "*", ViewName)
        Else
            sSQL = String.Format(sSQL, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then sSQL &= " ORDER BY " & Sort
        Return New TPCommonDB.MSSqlServer().GetDataTable(sSQL, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Sums Totale on the table for one type and status, with both ends of the range included by
    ''' BETWEEN. ISNULL turns the empty-set NULL into 0, so the result is 0 rather than an error
    ''' when no rows match.
    ''' </summary>
    Public Function ComputeTotal(Inizio As Date, Fine As Date, CodTipo As Tipo, CodStato As Stato) As Decimal
        Dim sSQL As String = "SELECT ISNULL(SUM(Totale), 0) FROM {0} WHERE Inizio BETWEEN '{1}' AND '{2}' AND CodTipo = {3} AND CodStato = {4}"
        Return CDec(New TPCommonDB.MSSqlServer().ExecuteScalar(String.Format(sSQL,
                                                                             TableName,
                                                                             Inizio.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture).Replace(".", ":"),
                                                                             Fine.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture).Replace(".", ":"),
                                                                             CInt(CodTipo).ToString("D"),
                                                                             CInt(CodStato).ToString("D")), _DBConn))
    End Function
    ''' <summary>
    ''' Always restricted to valid sales, Vendita and Valido, which format as "1" and "1"; a
    ''' non-blank Filter is joined with AND and may use view columns.
    ''' </summary>
    Public Function ComputeTotal(Filter As String) As Decimal
        Dim sSQL As String = String.Format("SELECT ISNULL(SUM(Totale), 0) FROM {0} WHERE CodTipo = {1} AND CodStato = {2}", ViewName, Tipo.Vendita.ToString("D"), Stato.Valido.ToString("D"))
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " AND " & Filter
        Return CDec(New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn))
    End Function

    ''' <summary>
    ''' Counts distinct article codes on detail lines of type 1 and status 1 that belong to valid
    ''' sale receipts in the view; the optional Filter narrows the receipts in the subquery, not the
    ''' detail lines.
    ''' </summary>
    Public Function ComputeArtNumber(Filter As String) As Integer
        If Not String.IsNullOrEmpty(Filter) Then Filter = " AND " & Filter
        Dim sSQL As String = String.Format("SELECT COUNT(DISTINCT Codice) FROM ScontrinoDettaglio WHERE CodTipo = 1 AND CodStato = 1 AND IDScontrino IN (SELECT IDScontrino FROM viewScontrino WHERE CodTipo = 1 AND CodStato = 1 {0})", Filter)
        Return CInt(New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn))
    End Function

    ''' <summary>
    ''' Returns the start time of the latest evening closing, type 9998, or the 1900-01-01
    ''' placeholder when ExecuteScalar returns Nothing because no such receipt exists.
    ''' </summary>
    Public Function GetDataUltimaChiusuraSerale() As Date
        Dim sSQL As String = "SELECT TOP 1 Inizio FROM Scontrino WHERE CodTipo = 9998 ORDER BY Inizio DESC"
        Dim objReturn As Object
        Dim RetVal As New Date(1900, 1, 1)
        objReturn = New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn)
        If objReturn IsNot Nothing Then
            RetVal = CType(objReturn, Date)
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Computes the number of pages as a ceiling division: for example, 45 rows at 20 per page
    ''' gives 45 \ 20 = 2, and the remainder 5 adds one page, for 3; 40 rows give exactly 2, and 0
    ''' rows give 0.
    ''' </summary>
    Public Function GetPageCount(MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer
        Dim sSQL As String = "SELECT COUNT(*) FROM viewScontrino"
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Desktop, "DocVendTestate.GetPageCount: '" & sSQL & "'", Nothing, Nothing)

        Dim RetVal As Integer = 0
        Dim Righe As Integer = CInt(New TPCommonDB.MSSqlServer().ExecuteScalar(sSQL, _DBConn))
        If Righe > 0 Then
            RetVal = Righe \ MaxPageRows
            If (Righe Mod MaxPageRows) <> 0 Then RetVal += 1
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the IDs on one page, numbered from 1, in the order register code then newest start
    ''' first. It must get the same Filter as GetPageCount so the page counts agree.
    ''' </summary>
    Public Function GetPageIDs(PageNumber As Integer,
                               MaxPageRows As Integer,
                               Optional ByVal Filter As String = Nothing) As String()
        Dim RetVal() As String = New String() {}

        Dim sSQL As String = "SELECT IDScontrino, ROW_NUMBER() OVER (ORDER BY CodRegCassa, Inizio DESC) AS RowNum FROM viewScontrino"
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
        ' For example, page 3 with 20 rows per page gives First = 20 * 2 + 1 = 41 and Last = 60.
        ' ROW_NUMBER is computed inside the CTE because it cannot be filtered in the same SELECT
        ' that defines it.
        Dim First As Integer = MaxPageRows * (PageNumber - 1) + 1
        Dim Last As Integer = First + MaxPageRows - 1
        sSQL = String.Format("WITH tmp AS ({0}) SELECT IDScontrino FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", sSQL, First, Last)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Desktop, "DocVendTestate.GetPageIDs: '" & sSQL & "'", Nothing, Nothing)

        Using Reader As SqlDataReader = New TPCommonDB.MSSqlServer().ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
            Do While Reader.Read
                ReDim Preserve RetVal(RetVal.GetUpperBound(0) + 1)
                RetVal(RetVal.GetUpperBound(0)) = Reader(TableField_ID).ToString
            Loop
        End Using
        Return RetVal
    End Function

    ''' <summary>
    ''' Marks one receipt as exported; FLEsportato is the column DateToExport reads.
    ''' </summary>
    Public Sub SetExportFlag(IDScontrino As Long)

        With New TPCommonDB.MSSqlServer()
            Dim sSQL As String = String.Format("UPDATE {0} SET FLEsportato = 1 WHERE IDScontrino = {1}", TableName, IDScontrino)
            .ExecuteNonQuery(sSQL, _DBConn, 30)
        End With

    End Sub

    ''' <summary>
    ''' Marks every receipt started on the calendar day of Data as exported, using the same midnight
    ''' to 23:59:59.997 range as TPTouch_GetItemID, for all points of sale.
    ''' </summary>
    Public Sub SetExportFlag(Data As Date)

        With New TPCommonDB.MSSqlServer
            Dim SQL As String = String.Format("UPDATE {0} SET FLEsportato = 1 " &
                                              "WHERE Inizio BETWEEN '{1:yyyyMMdd}' AND '{1:yyyyMMdd} 23:59:59.997'",
                                              TableName, Data)
            .ExecuteNonQuery(SQL, _DBConn, 30)
        End With

    End Sub

    ''' <summary>
    ''' Counts rows of the table, not the view, so a Filter may name only table columns.
    ''' </summary>
    Public Function Count(Optional Filter As String = Nothing) As Integer

        Dim RetVal As Integer = 0
        Dim sSQL As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
        With New TPCommonDB.MSSqlServer
            RetVal = CInt(.ExecuteScalar(sSQL, _DBConn))
        End With
        Return RetVal

    End Function

    ''' <summary>
    ''' Lists as yyyyMMdd strings, which is what CONVERT style 112 produces, the distinct days on
    ''' which the point of sale has receipts not yet marked exported, oldest first.
    ''' </summary>
    Public Function DateToExport(IDPV As Integer) As String()

        Dim RetVal() As String = New String() {}
        With New TPCommonDB.MSSqlServer
            Dim sSQL = "WITH tmp AS (SELECT DISTINCT CONVERT(CHAR(8), inizio, 112) AS Data FROM Scontrino WHERE IDPV = {0} AND FLEsportato = 0) SELECT Data FROM tmp ORDER BY Data"
            Using Reader As SqlDataReader = .ExecuteReader(String.Format(sSQL, IDPV), _DBConn, CommandBehavior.SingleResult, 360)
                Do While Reader.Read()
                    ReDim Preserve RetVal(RetVal.GetUpperBound(0) + 1)
                    ' CaptionField_Data is "Data", the same text as the column alias in the query,
                    ' and that match is what lets this read succeed.
                    RetVal(RetVal.GetUpperBound(0)) = Reader(CaptionField_Data).ToString
                Loop
            End Using
        End With
        Return RetVal

    End Function

    ''' <summary>
    ''' Sets status 2 (Annullato) on the receipt and all its detail lines and clears Elaborato. With
    ''' AnnullaTelematico the type also becomes 6 (AnnulloTelematico).
    ''' </summary>
    Public Sub SetStatoAnullato(IDScontrino As Long, Optional AnnullaTelematico As Boolean = False)

        With New TPCommonDB.MSSqlServer()
            If AnnullaTelematico Then
                .ExecuteNonQuery(String.Format("UPDATE {0} SET CodTipo = 6, CodStato = 2, Elaborato = 0 WHERE IDScontrino = {1}", TableName, IDScontrino), _DBConn, 30)
                ' The delete runs before the blanket update on the next lines, so it removes only
                ' detail lines that already had status 2; the lines that were still valid survive
                ' and are then set to 2.
                .ExecuteNonQuery(String.Format("DELETE FROM ScontrinoDettaglio WHERE IDScontrino = {1} AND CodStato = 2", TableName, IDScontrino), _DBConn, 30)
            Else
                .ExecuteNonQuery(String.Format("UPDATE {0} SET CodStato = 2, Elaborato = 0 WHERE IDScontrino = {1}", TableName, IDScontrino), _DBConn, 30)
            End If
            .ExecuteNonQuery(String.Format("UPDATE ScontrinoDettaglio SET CodStato = 2 WHERE IDScontrino = {0}", IDScontrino), _DBConn, 30)
        End With

    End Sub

    ''' <summary>
    ''' Opens the shared connection at construction, so every instance holds its own connection from
    ''' here until Dispose.
    ''' </summary>
    Public Sub New(DBParams As TPCommonDB.MSSqlServer.DBParameters)
        With New TPCommonDB.MSSqlServer
            _DBConn = .OpenDBConn(DBParams, 400, 120)
        End With
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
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

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' No finalizer is declared in this class, so this call only follows the standard pattern;
        ' the connection is released only by an explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
