Imports TPCommonDB

Public Class FatturaPARighe
    Implements IDisposable

    ''' <summary>
    ''' Opened in New and shared by AddItem, ItemList and GetRiepilogoIVA until Dispose releases it.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

#Region " Nomi statici "

    Public Const TableName As String = "FatturaPA_Riga"
    Public Const ViewName As String = "viewFatturaPA_Riga"

    ''' <summary>
    ''' IDFatturaPA and NumRiga together identify a line: ItemList gives both to GetDataTable as key
    ''' columns, and AddItem sends both from the caller instead of receiving a generated ID.
    ''' </summary>
    Public Const TableField_IDFatturaPA As String = "IDFatturaPA"
    Public Const TableField_NumRiga As String = "NumRiga"
    Public Const TableField_CodiceArt As String = "CodiceArt"
    Public Const TableField_CodiceEAN As String = "CodiceEAN"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Quantita As String = "Quantita"
    Public Const TableField_UnitaMisura As String = "UnitaMisura"
    Public Const TableField_DataInizioPeriodo As String = "DataInizioPeriodo"
    Public Const TableField_DataFinePeriodo As String = "DataFinePeriodo"
    Public Const TableField_PrezzoUnitario As String = "PrezzoUnitario"
    Public Const TableField_MaggiorazioneVal As String = "MaggiorazioneVal"
    Public Const TableField_MaggiorazionePerc As String = "MaggiorazionePerc"
    Public Const TableField_ScontoVal As String = "ScontoVal"
    Public Const TableField_ScontoPerc As String = "ScontoPerc"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
    Public Const TableField_PrezzoTotale As String = "PrezzoTotale"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' Imponibile and Imposta have no member in FatturaPARiga and AddItem never writes them; they
    ''' only name columns in query results.
    ''' </summary>
    Public Const TableField_Imponibile As String = "Imponibile"
    Public Const TableField_Imposta As String = "Imposta"

    '
    ' ===> Nomi dei campi visibili all'utente
    '
    Public Const CaptionField_CodiceArt As String = "Codice Art."
    Public Const CaptionField_CodiceEAN As String = "Codice EAN"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_Quantita As String = "Quantità"
    Public Const CaptionField_UnitaMisura As String = "Unità Misura"
    ''' <summary>
    ''' vbCrLf splits the header over two lines, "Data Inizio" above "Periodo".
    ''' </summary>
    Public Const CaptionField_DataInizioPeriodo As String = "Data Inizio" & vbCrLf & "Periodo"
    Public Const CaptionField_DataFinePeriodo As String = "Data Fine" & vbCrLf & "Periodo"
    Public Const CaptionField_PrezzoUnitario As String = "Prezzo Unitario"
    Public Const CaptionField_MaggiorazioneVal As String = "Maggiorazione" & vbCrLf & "Val."
    Public Const CaptionField_MaggiorazionePerc As String = "Maggiorazione" & vbCrLf & "%"
    Public Const CaptionField_ScontoVal As String = "Sconto Val."
    Public Const CaptionField_ScontoPerc As String = "Sconto %"
    Public Const CaptionField_AliquotaIVA As String = "Aliquota" & vbCrLf & "I.V.A."
    ''' <summary>
    ''' The PrezzoTotale column is captioned "Imponibile", the same text as CaptionField_Imponibile.
    ''' </summary>
    Public Const CaptionField_PrezzoTotale As String = "Imponibile"

    Public Const CaptionField_Imponibile As String = "Imponibile"
    Public Const CaptionField_Imposta As String = "Imposta"


#End Region

#Region " Strutture "

    ''' <summary>
    ''' Holds one invoice line in memory; the SQL types in the trailing comments are enforced only
    ''' by the database.
    ''' </summary>
    Public Structure FatturaPARiga
        Public IDFatturaPA As Long       '	IDFatturaPA	bigint	
        Public NumRiga As Integer        '	NumRiga	int	
        Public CodiceArt As String      '	CodiceArt	varchar(20)	
        Public CodiceEAN As String      '	CodiceEAN	varchar(13)	
        Public Descrizione As String        '	Descrizione	varchar(800)	
        Public Quantita As Decimal   '	Quantita	numeric(18, 2)	
        Public UnitaMisura As String    '	UnitaMisura	varchar(10)	
        Public DataInizioPeriodo As Date ' DataInizioPeriodo	datetime	
        Public DataFinePeriodo As Date   '	DataFinePeriodo	datetime	
        Public PrezzoUnitario As Decimal '	PrezzoUnitario	numeric(18, 2)	
        Public MaggiorazioneVal As Decimal '	MaggiorazioneVal	numeric(18, 2)	
        Public MaggiorazionePerc As Decimal '	MaggiorazionePerc	numeric(18, 2)	
        Public ScontoVal As Decimal '	ScontoVal	numeric(18, 2)	
        Public ScontoPerc As String  '	ScontoPerc	numeric(18, 2)	
        Public AliquotaIVA As Decimal    '	AliquotaIVA	numeric(18, 2)	
        Public PrezzoTotale As Decimal   '	PrezzoTotale	numeric(18, 2)	
        Public TimeStamp As Object       '	TimeStampCol	timestamp	

        '
        ' ===> Imposta i valori di default
        '
        Public Sub SetDefault()
            ' Both key members start at -1, and since the insert returns no ID the caller must set
            ' IDFatturaPA and NumRiga before AddItem.
            IDFatturaPA = -1 '	IDFatturaPA	bigint	
            NumRiga = -1 '	NumRiga	int	
            CodiceArt = String.Empty '	CodiceArt	varchar(20)	
            CodiceEAN = String.Empty '	CodiceEAN	varchar(13)	
            Descrizione = String.Empty '	Descrizione	varchar(800)	
            Quantita = 0D '	Quantita	numeric(18, 2)	
            UnitaMisura = String.Empty '	UnitaMisura	varchar(10)	
            ' Unset dates get the fixed value 1/1/1900 because Date cannot be Nothing, and that
            ' value is written as is.
            DataInizioPeriodo = #1/1/1900# ' DataInizioPeriodo	datetime	
            DataFinePeriodo = #1/1/1900# '	DataFinePeriodo	datetime	
            PrezzoUnitario = 0D ' 	numeric(18, 2)	
            MaggiorazioneVal = 0D ' 	numeric(18, 2)	
            MaggiorazionePerc = 0D ' 	numeric(18, 2)	
            ScontoVal = 0D '	ScontoVal	numeric(18, 2)	
            ScontoPerc = String.Empty '	ScontoPerc	numeric(18, 2)	
            AliquotaIVA = 0D '	AliquotaIVA	numeric(18, 2)	
            PrezzoTotale = 0D ' 	numeric(18, 2)	
            TimeStamp = Nothing '	TimeStampCol	timestamp	
        End Sub

    End Structure


#End Region

#Region " Metodi funzionalità "

    '
    ' ===> Aggiunta di un nuovo oggetto in DB
    '
    Public Sub AddItem(ByRef Item As FatturaPARiga)
        '
        ' ===> Descrive i comandi per la gestione della tabella
        '
        Dim StoredProc As New MSSqlServer.StoredProcedureProperty("uspInsFatturaPARiga", "@TimeStampCol", Nothing)
        '
        ' ===>  inserisco i dati specifici
        '
        With Item
            ' Parallel to ParametersValue below: sixteen data parameters followed by
            ' @TimeStampCol, matched index by index.
            StoredProc.ParametersName = New String() {
                "@IDFatturaPA",
                "@NumRiga",
                "@CodiceArt",
                "@CodiceEAN",
                "@Descrizione",
                "@Quantita",
                "@UnitaMisura",
                "@DataInizioPeriodo",
                "@DataFinePeriodo",
                "@PrezzoUnitario",
                "@MaggiorazioneVal",
                "@MaggiorazionePerc",
                "@ScontoVal",
                "@ScontoPerc",
                "@AliquotaIVA",
                "@PrezzoTotale",
                "@TimeStampCol"}
            ' The final Nothing is the initial value of @TimeStampCol; passing Nothing as the ID
            ' argument of the constructor means no generated ID is read back for this table.
            StoredProc.ParametersValue = New Object() {
                .IDFatturaPA,
                .NumRiga,
                .CodiceArt,
                .CodiceEAN,
                .Descrizione,
                .Quantita,
                .UnitaMisura,
                .DataInizioPeriodo,
                .DataFinePeriodo,
                .PrezzoUnitario,
                .MaggiorazioneVal,
                .MaggiorazionePerc,
                .ScontoVal,
                .ScontoPerc,
                .AliquotaIVA,
                .PrezzoTotale,
                Nothing}
        End With
        '
        ' ===> Aggiunge la registrazione in DB e imposta i campi ID e TimeStampCol
        '
        Dim mgr As New MSSqlServer()
        With Item
            ' On a False result it throws and leaves Item unchanged.
            If Not mgr.ExecStoredProcedure(StoredProc, _DBConn, MSSqlServer.ReturnValueType.NoRecordset, 360) Then
                Throw New ApplicationException("Impossibile aggiungere un nuovo prodotto Acquisto.")
            Else
                ' Only the timestamp is written back through ByRef, because the row key came from
                ' the caller.
                .TimeStamp = StoredProc.TimeStampFieldValue
            End If
        End With
    End Sub

    '
    ' ===> Restituisce la lista degli oggetti
    '
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        ' The query is composed like the payments list, over viewFatturaPA_Riga.
        Dim queryTxt As String = "SELECT {0} FROM {1}"
        ' With no Fields, every column is selected through "*".
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            queryTxt = String.Format(queryTxt, "*", ViewName)
        Else
            queryTxt = String.Format(queryTxt, String.Join(",", Fields), ViewName)
        End If
        ' Filter and Sort are appended verbatim; Nothing or blank adds no clause. Example: Filter
        ' "IDFatturaPA = 7" and Sort "NumRiga" give "SELECT * FROM viewFatturaPA_Riga WHERE
        ' IDFatturaPA = 7 ORDER BY NumRiga".
        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then queryTxt = queryTxt & " WHERE " & Filter
        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then queryTxt = queryTxt & " ORDER BY " & Sort
        ' Passes both key columns as an array, unlike the payments class, which passes a single ID
        ' column.
        Return New MSSqlServer().GetDataTable(queryTxt, _DBConn, {TableField_IDFatturaPA, TableField_NumRiga}, 360)
    End Function

    ''' <summary>
    ''' Returns whatever result set uspGetFatturaPARiepilogoIVA produces for one invoice; no output
    ''' field is named since the procedure is only read.
    ''' </summary>
    Public Function GetRiepilogoIVA(ByVal IDFatturaPA As Long) As DataTable
        '
        ' ===> Descrive i comandi per la gestione della tabella
        '
        Dim StoredProc As New MSSqlServer.StoredProcedureProperty("uspGetFatturaPARiepilogoIVA", Nothing, Nothing)
        '
        ' ===>  inserisco i dati specifici
        '
        StoredProc.ParametersName = New String() {"@IDFatturaPA"}
        ' The single value lines up with the single name @IDFatturaPA.
        StoredProc.ParametersValue = New Object() {IDFatturaPA}
        '
        ' ===> Esegue la Store Procedure in DB
        '
        Dim DBMgr As New MSSqlServer
        ' With ReturnValueType.Reader, the result of the same ExecStoredProcedure call is used as
        ' a SqlDataReader, while AddItem tests it as a Boolean.
        Dim DR As SqlClient.SqlDataReader = DBMgr.ExecStoredProcedure(StoredProc, _DBConn, MSSqlServer.ReturnValueType.Reader, 360)
        Dim dt As New DataTable
        ' DataTable.Load reads the reader's remaining rows and builds columns from its schema, so
        ' the table is complete when returned.
        dt.Load(DR)
        Return dt
    End Function


#End Region

#Region " New / Dispose "

    ''' <summary>
    ''' Opens a dedicated connection per instance, kept until Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim DBMgr As New MSSqlServer()
        _DBConn = DBMgr.OpenDBConn(DBParams, 400S, 120S)
    End Sub
    ''' <summary>
    ''' Guards Dispose(Boolean) so a second call does nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only an open connection is closed, disposed and set to Nothing; in any other
                ' state it is left as is.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        ' Set on every call, so cleanup runs at most once even if disposing was False.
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
        ' Skips finalization because Dispose(True) has already released the connection.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
