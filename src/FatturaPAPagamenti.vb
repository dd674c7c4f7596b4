Imports TPCommonDB

Public Class FatturaPAPagamenti
    Implements IDisposable

    ''' <summary>
    ''' Set once in New and used by every database call of this instance; Dispose closes it and sets
    ''' it back to Nothing.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

#Region " Nomi statici "

    Public Const TableName As String = "FatturaPA_Pagamento"
    ''' <summary>
    ''' ItemList reads from this view rather than from TableName, and inserts go through a stored
    ''' procedure, so TableName is not referenced by the methods here.
    ''' </summary>
    Public Const ViewName As String = "viewFatturaPA_Pagamento"

    ''' <summary>
    ''' ItemList passes this column name to GetDataTable as the key column of the returned table.
    ''' </summary>
    Public Const TableField_ID As String = "IDFatturaPAPagamento"
    Public Const TableField_IDFatturaPA As String = "IDFatturaPA"
    Public Const TableField_CodCondizione As String = "CodCondizione"
    Public Const TableField_Beneficiario As String = "Beneficiario"
    Public Const TableField_CodModalita As String = "CodModalita"
    Public Const TableField_DataRifTermini As String = "DataRifTermini"
    Public Const TableField_GGTermini As String = "GGTermini"
    Public Const TableField_DataScadenza As String = "DataScadenza"
    Public Const TableField_Importo As String = "Importo"
    Public Const TableField_IBAN As String = "IBAN"
    Public Const TableField_ABI As String = "ABI"
    Public Const TableField_CAB As String = "CAB"
    Public Const TableField_ScontoPagAnticipato As String = "ScontoPagAnticipato"
    Public Const TableField_DataLimitePagAnticipato As String = "DataLimitePagAnticipato"
    Public Const TableField_PenalitaPagRitardato As String = "PenalitaPagRitardato"
    Public Const TableField_DataDecorrenzaPenale As String = "DataDecorrenzaPenale"
    Public Const TableField_Codice As String = "Codice"
    ''' <summary>
    ''' Maps to the TimeStamp member, which AddItem fills from the stored procedure once the insert
    ''' succeeds.
    ''' </summary>
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ' -- campi provenienti da tabelle di decodifica -- 
    Public Const TableField_DescrCondizione As String = "DescrCondizione"
    ''' <summary>
    ''' These decode columns have no member in FatturaPAPagamento and AddItem never writes them;
    ''' they can only be read back through ItemList.
    ''' </summary>
    Public Const TableField_DescrModalita As String = "DescrModalita"

    '
    ' ===> Nomi dei campi visibili all'utente
    '
    Public Const CaptionField_DescrCondizione As String = "Condizione"
    Public Const CaptionField_Beneficiario As String = "Beneficiario"
    Public Const CaptionField_DescrModalita As String = "Modalità"
    ''' <summary>
    ''' Multi-word captions embed vbCrLf so a grid header shows on two lines, for example "Data
    ''' Riferimento" above "Termini".
    ''' </summary>
    Public Const CaptionField_DataRifTermini As String = "Data Riferimento" & vbCrLf & "Termini"
    Public Const CaptionField_GGTermini As String = "Giorni" & vbCrLf & "Termini"
    Public Const CaptionField_DataScadenza As String = "Data" & vbCrLf & "Scadenza"
    Public Const CaptionField_Importo As String = "Importo"
    Public Const CaptionField_IBAN As String = "IBAN"
    Public Const CaptionField_ABI As String = "ABI"
    Public Const CaptionField_CAB As String = "CAB"
    Public Const CaptionField_ScontoPagAnticipato As String = "Sconto Pag." & vbCrLf & "Anticipato"
    Public Const CaptionField_DataLimitePagAnticipato As String = "Data Limite Pag." & vbCrLf & "Anticipato"
    Public Const CaptionField_PenalitaPagRitardato As String = "Penalità Pag." & vbCrLf & "Ritardato"
    Public Const CaptionField_DataDecorrenzaPenale As String = "Data Decorrenza" & vbCrLf & "Penale"
    Public Const CaptionField_Codice As String = "Codice"

#End Region

#Region " Strutture "

    ''' <summary>
    ''' Holds one payment row in memory; the column types in the trailing comments, such as
    ''' varchar(34) for IBAN or decimal(11,2) for Importo, are checked only by the database, since
    ''' the structure validates nothing.
    ''' </summary>
    Public Structure FatturaPAPagamento
        Public ID As Long                'IDFatturaPAPagamento	    bigint	
        Public IDFatturaPA As Long       'IDFatturaPA	bigint	
        ''' <summary>
        ''' Kept as the enum in memory but sent to the database as its numeric code, as AddItem
        ''' shows.
        ''' </summary>
        Public CodCondizione As Condizioni         '	CodCondizione  tinyint	(da tabella FatturaPA_CondizioniPagamenti)
        Public Beneficiario As String '	Beneficiario varchar(80)	
        Public CodModalita As Modalita '	CodModalita tinyint	(da tabella FatturaPA_ModalitaPagamenti)
        Public DataRifTermini As Date    '	DataRifTermini	datetime	
        Public GGTermini As Short        '	GGTermini smallint	
        Public DataScadenza As Date      '	DataScadenza datetime	
        Public Importo As Decimal    '	Importo decimal(11,2)		
        Public IBAN As String  '	IBAN varchar(34)	
        Public ABI As String   '	ABI varchar(5)	
        Public CAB As String   '	CAB varchar(5)	
        Public ScontoPagAnticipato As Decimal    '	ScontoPagAnticipato decimal(5,2)	
        Public DataLimitePagAnticipato As Date   '	DataLimitePagAnticipato datetime	
        Public PenalitaPagRitardato As Decimal   '	PenalitaPagRitardato decimal(5,2)	
        Public DataDecorrenzaPenale As Date      '	DataDecorrenzaPenale datetime	
        Public Codice As String        '	Codice varchar(60)	
        ''' <summary>
        ''' Typed as Object because it receives whatever TimeStampFieldValue returns; it stays
        ''' Nothing until AddItem succeeds.
        ''' </summary>
        Public TimeStamp As Object     '	TimeStampCol timestamp	

        '
        ' ===> Imposta i valori di default
        '
        Public Sub SetDefault()
            ' -1 marks a row not yet saved; AddItem overwrites ID with the value produced by the
            ' insert. IDFatturaPA also starts at -1, so the caller has to set the parent invoice
            ' ID itself.
            ID = -1 '	
            IDFatturaPA = -1 '	
            CodCondizione = Condizioni.Completo '	CodCondizione  tinyint	(da tabella FatturaPA_CondizioniPagamenti)
            Beneficiario = String.Empty '	Beneficiario varchar(80)	
            CodModalita = Modalita.Contanti '	CodModalita tinyint	(da tabella FatturaPA_ModalitaPagamenti)
            ' Date is a value type, so unset dates get the fixed value 1/1/1900, and AddItem sends
            ' that value to the database as is.
            DataRifTermini = #1/1/1900# '	DataRifTermini	datetime	
            GGTermini = 0 '	GGTermini smallint	
            DataScadenza = #1/1/1900# '	DataScadenza datetime	
            Importo = 0D '	Importo decimal(11,2)		
            IBAN = String.Empty '	IBAN varchar(34)	
            ABI = String.Empty '	ABI varchar(5)	
            CAB = String.Empty '	CAB varchar(5)	
            ScontoPagAnticipato = 0D '	ScontoPagAnticipato decimal(5,2)	
            DataLimitePagAnticipato = #1/1/1900# '	DataLimitePagAnticipato datetime	
            PenalitaPagRitardato = 0D '	PenalitaPagRitardato decimal(5,2)	
            DataDecorrenzaPenale = #1/1/1900# '	DataDecorrenzaPenale datetime	
            Codice = String.Empty '	Codice varchar(60)	
            TimeStamp = Nothing '	TimeStampCol timestamp	
        End Sub

    End Structure


#End Region

#Region " Enumeratori "

    ''' <summary>
    ''' The explicit numbers are what AddItem sends as CodCondizione, so they have to keep matching
    ''' the codes stored in the database; renumbering a member would change the meaning of saved
    ''' rows.
    ''' </summary>
    Public Enum Condizioni
        Rate = 1
        Completo = 2
        Anticipo = 3
    End Enum
    ''' <summary>
    ''' Sent numerically like Condizioni; for example Modalita.Bonifico is written as "5".
    ''' </summary>
    Public Enum Modalita
        Contanti = 1
        Assegno = 2
        AssegnoCircolare = 3
        ContantiTesoreria = 4
        Bonifico = 5
        Vaglia = 6
        BollettinoBancario = 7
        Carta = 8
        RID = 9
        RID_Utenze = 10
        RID_Veloce = 11
        Riba = 12
        MAV = 13
        Quietanza = 14
        Giroconto = 15
        DomicializzazioneBancaria = 16
        DomicializzazionePostale = 17
        BollettinoPostale = 18
        SEPADirectDebit = 19
        SEPADirectDebitCore = 20
        SEPADirectDebitB2B = 21
        Trattenuta = 22
    End Enum

#End Region

#Region " Metodi funzionalità "

    '
    ' ===> Aggiunta di un nuovo oggetto in DB
    '
    Public Sub AddItem(ByRef Item As FatturaPAPagamento)
        '
        ' ===> Descrive i comandi per la gestione della tabella
        '
        Dim StoredProc As New MSSqlServer.StoredProcedureProperty("uspInsFatturaPAPagamento", "@TimeStampCol", "@IDFatturaPAPagamento")
        '
        ' ===>  inserisco i dati specifici
        '
        With Item
            ' Names and values are two parallel arrays built in the same order, so a new field
            ' needs an entry at the same index in both.
            StoredProc.ParametersName = New String() {"@IDFatturaPA",
                "@CodCondizione", "@Beneficiario", "@CodModalita", "@DataRifTermini", "@GGTermini", "@DataScadenza",
                "@Importo", "@IBAN", "@ABI", "@CAB", "@ScontoPagAnticipato", "@DataLimitePagAnticipato",
                 "@PenalitaPagRitardato", "@DataDecorrenzaPenale", "@Codice", "@TimeStampCol", "@IDFatturaPAPagamento"}
            ' ToString("D") turns an enum into its decimal code as a string, so
            ' Condizioni.Completo becomes "2". The last two values, Nothing and -1, are the
            ' initial values of @TimeStampCol and @IDFatturaPAPagamento, the two output fields
            ' named in the constructor.
            StoredProc.ParametersValue = New Object() {.IDFatturaPA,
                                            .CodCondizione.ToString("D"), .Beneficiario, .CodModalita.ToString("D"), .DataRifTermini, .GGTermini, .DataScadenza,
                                            .Importo, .IBAN, .ABI, .CAB, .ScontoPagAnticipato, .DataLimitePagAnticipato,
                                            .PenalitaPagRitardato, .DataDecorrenzaPenale, .Codice, Nothing, -1}
        End With
        '
        ' ===> Aggiunge la registrazione in DB e imposta i campi ID e TimeStampCol
        '
        Dim mgr As New MSSqlServer()
        With Item
            ' On a False result it throws and Item is left unchanged; only on success does ByRef
            ' carry the new ID and timestamp back to the caller's structure.
            If Not mgr.ExecStoredProcedure(StoredProc, _DBConn, MSSqlServer.ReturnValueType.NoRecordset, 360) Then
                Throw New ApplicationException("Impossibile aggiungere un nuovo prodotto Acquisto.")
            Else
                ' Both values come from the output fields named when StoredProc was constructed.
                .ID = StoredProc.IDFieldValue
                .TimeStamp = StoredProc.TimeStampFieldValue
            End If
        End With
    End Sub

    '
    ' ===> Restituisce la lista degli oggetti
    '
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        ' The query is built by string composition; {0} receives the column list and {1} the view
        ' name.
        Dim queryTxt As String = "SELECT {0} FROM {1}"
        ' Nothing or an empty array selects every column with "*".
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            queryTxt = String.Format(queryTxt, "*", ViewName)
        Else
            queryTxt = String.Format(queryTxt, String.Join(",", Fields), ViewName)
        End If
        ' Filter and Sort are appended verbatim, so they must be valid SQL using the view's column
        ' names; Nothing, empty or blank adds no clause. Example: Fields {"Importo","IBAN"},
        ' Filter "IDFatturaPA = 5", Sort "DataScadenza" give "SELECT Importo,IBAN FROM
        ' viewFatturaPA_Pagamento WHERE IDFatturaPA = 5 ORDER BY DataScadenza".
        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then queryTxt = queryTxt & " WHERE " & Filter
        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then queryTxt = queryTxt & " ORDER BY " & Sort
        ' A fresh MSSqlServer helper runs the query on the instance's shared connection instead of
        ' opening a new one.
        Return New MSSqlServer().GetDataTable(queryTxt, _DBConn, TableField_ID, 360)
    End Function

#End Region

#Region " New / Dispose "

    ''' <summary>
    ''' Each instance opens its own connection here and holds it until Dispose, so every object
    ''' created should be disposed.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim DBMgr As New MSSqlServer()
        _DBConn = DBMgr.OpenDBConn(DBParams, 400S, 120S)
    End Sub
    ''' <summary>
    ''' Set at the end of Dispose(Boolean), so any later call skips the cleanup.
    ''' </summary>
    Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only an open connection is closed, disposed and cleared; in any other state
                ' _DBConn is left as it is.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        ' Set whether or not disposing is True, so cleanup is attempted at most once.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        '
        ' ===> Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        ' <===
        '
        Dispose(True)
        ' Tells the runtime not to finalize this object, since cleanup has already run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
