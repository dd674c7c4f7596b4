Imports TPCommon
Imports TPCommonDB

''' <summary>
''' Data-access class for invoice header rows. Every method runs on the single SqlConnection that
''' the constructor opens and keeps in _DBConn. Reads go to the table or the view named by the
''' constants below, while inserts and full updates go through stored procedures. An instance must
''' be disposed to close that connection, and no method can be used afterwards because _DBConn is
''' set to Nothing.
''' </summary>
Public Class FatturePA
    Implements IDisposable

    ''' <summary>
    ''' Stored as Short. Queries and stored-procedure calls send the value as its numeric text via
    ''' ToString("D"), so Verificato_Trasmesso travels as "1" and DaVerificare as "999".
    ''' </summary>
    Public Enum Stato As Short
        Verificato_Trasmesso = 1
        DaVerificare = 999
    End Enum
    ''' <summary>
    ''' Only Nessuno and Fattura have explicit values. The members after Fattura take consecutive
    ''' numbers, so AccontoFattura is 2 through Parcella at 6, and reordering or inserting members
    ''' would change the codes matched against the CodTipo column.
    ''' </summary>
    Public Enum Tipo As Integer
        Nessuno = 0
        Fattura = 1
        AccontoFattura
        AccontoParcella
        NotaCredito
        NotaDebito
        Parcella
    End Enum

    ''' <summary>
    ''' Value type holding one header row. Its fields are grouped as header, transmitter, Cedente,
    ''' Committente and management data, mirroring the TableField_ constants. Being a structure, it
    ''' is copied on assignment and on ByVal passing, which is why AddItem and UpdItem take it ByRef
    ''' to hand back the ID and TimeStamp.
    ''' </summary>
    Public Structure FatturaPA
        ''' <summary>
        ''' -1 marks a header not yet stored; SetDefault and GetItemID both use it as the "none"
        ''' value.
        ''' </summary>
        Dim ID As Long
        Dim CodStato As Stato
        Dim CodTipo As Tipo
        Dim Data As Date
        Dim Numero As String
        Dim Divisa As String
        Dim MaggiorazioneVal As Decimal
        Dim MaggiorazionePerc As Decimal
        Dim ScontoVal As Decimal
        ''' <summary>
        ''' Unlike the other discount and surcharge amounts this is a String, and GetItem fills it
        ''' with ToString of the column.
        ''' </summary>
        Dim ScontoPerc As String
        Dim ImportoTotale As Decimal
        Dim Arrotondamento As Decimal
        Dim Causale As String
        Dim FLArt73 As Boolean
        ' Dati trasmittente
        Dim Trasmittente_IDPaese As Integer
        Dim Trasmittente_IDCodice As String
        Dim Trasmittente_Telefono As String
        Dim Trasmittente_EMail As String
        Dim ProgressivoInvio As String
        Dim Destinatario_Codice As String
        Dim Destinatario_IndirizzoPEC As String
        Dim IDFornitore As Integer
        ' Dati Cedente
        Dim Cedente_IDPaese As Integer
        Dim Cedente_IDCodice As String
        Dim Cedente_CodiceFiscale As String
        Dim Cedente_Denominazione As String
        Dim Cedente_Nome As String
        Dim Cedente_Cognome As String
        Dim Cedente_Titolo As String
        Dim Cedente_SedeIndirizzo As String
        Dim Cedente_SedeCAP As String
        Dim Cedente_SedeComune As String
        Dim Cedente_SedeProvincia As String
        Dim Cedente_SedeIDNazione As Integer
        Dim IDPV As Integer
        ' Dati Committente
        Dim Committente_IDPaese As Integer
        Dim Committente_IDCodice As String
        Dim Committente_CodiceFiscale As String
        Dim Committente_Denominazione As String
        Dim Committente_Nome As String
        Dim Committente_Cognome As String
        Dim Committente_Titolo As String
        Dim Committente_SedeIndirizzo As String
        Dim Committente_SedeCAP As String
        Dim Committente_SedeComune As String
        Dim Committente_SedeProvincia As String
        Dim Committente_SedeIDNazione As Integer
        ' Dati gestionali
        Dim Nota As String
        Dim TimeStamp As Object

        ''' <summary>
        ''' A freshly declared FatturaPA has zeros, Nothing strings and a zero date. This gives
        ''' every field a defined value: strings empty rather than Nothing, numeric keys at -1,
        ''' status DaVerificare, type Fattura and currency EUR. GetItem calls it first so that a
        ''' missing row yields exactly these values.
        ''' </summary>
        Sub SetDefault()
            ID = -1
            CodStato = Stato.DaVerificare
            CodTipo = Tipo.Fattura
            Data = #12/30/1899#
            Numero = String.Empty
            Divisa = "EUR"
            MaggiorazioneVal = 0
            MaggiorazionePerc = 0
            ScontoVal = 0
            ScontoPerc = String.Empty
            ImportoTotale = 0
            Arrotondamento = 0
            Causale = String.Empty
            FLArt73 = False
            ' Dati trasmittente    
            Trasmittente_IDPaese = -1
            Trasmittente_IDCodice = String.Empty
            Trasmittente_Telefono = String.Empty
            Trasmittente_EMail = String.Empty
            ProgressivoInvio = String.Empty
            Destinatario_Codice = String.Empty
            Destinatario_IndirizzoPEC = String.Empty
            IDFornitore = -1
            ' Dati Cedente    
            Cedente_IDPaese = -1
            Cedente_IDCodice = String.Empty
            Cedente_CodiceFiscale = String.Empty
            Cedente_Denominazione = String.Empty
            Cedente_Nome = String.Empty
            Cedente_Cognome = String.Empty
            Cedente_Titolo = String.Empty
            Cedente_SedeIndirizzo = String.Empty
            Cedente_SedeCAP = String.Empty
            Cedente_SedeComune = String.Empty
            Cedente_SedeProvincia = String.Empty
            Cedente_SedeIDNazione = -1
            IDPV = -1
            ' Dati Committente
            Committente_IDPaese = -1
            Committente_IDCodice = String.Empty
            Committente_CodiceFiscale = String.Empty
            Committente_Denominazione = String.Empty
            Committente_Nome = String.Empty
            Committente_Cognome = String.Empty
            Committente_Titolo = String.Empty
            Committente_SedeIndirizzo = String.Empty
            Committente_SedeCAP = String.Empty
            Committente_SedeComune = String.Empty
            Committente_SedeProvincia = String.Empty
            Committente_SedeIDNazione = -1
            ' Dati gestionali
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Shared by every query method; it is opened once in New and released only by Dispose.
    ''' </summary>
    Dim _DBConn As SqlClient.SqlConnection = Nothing

    ''' <summary>
    ''' TableName serves single-row reads, the header lookup and UpdInfoGestionale, while ViewName
    ''' serves lists, counts and paging. Filters and sorts passed to those list methods therefore
    ''' refer to the view's columns.
    ''' </summary>
    Public Const TableName As String = "FatturaPA_Testata"
    Public Const ViewName As String = "viewFatturaPA_Testata"

    ''' <summary>
    ''' Column names GetItem uses when reading the table row; each must match the FatturaPA field it
    ''' fills.
    ''' </summary>
    Public Const TableField_ID As String = "IDFatturaPA"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_Numero As String = "Numero"
    Public Const TableField_Divisa As String = "Divisa"
    Public Const TableField_MaggiorazioneVal As String = "MaggiorazioneVal"
    Public Const TableField_MaggiorazionePerc As String = "MaggiorazionePerc"
    Public Const TableField_ScontoVal As String = "ScontoVal"
    Public Const TableField_ScontoPerc As String = "ScontoPerc"
    Public Const TableField_ImportoTotale As String = "ImportoTotale"
    Public Const TableField_Arrotondamento As String = "Arrotondamento"
    Public Const TableField_Causale As String = "Causale"
    Public Const TableField_FLArt73 As String = "FLArt73"
    ' Dati trasmittente
    Public Const TableField_Trasmittente_IDPaese As String = "Trasmittente_IDPaese"
    Public Const TableField_Trasmittente_IDCodice As String = "Trasmittente_IDCodice"
    Public Const TableField_Trasmittente_Telefono As String = "Trasmittente_Telefono"
    Public Const TableField_Trasmittente_EMail As String = "Trasmittente_EMail"
    Public Const TableField_ProgressivoInvio As String = "ProgressivoInvio"
    Public Const TableField_Destinatario_Codice As String = "Destinatario_Codice"
    Public Const TableField_Destinatario_IndirizzoPEC As String = "Destinatario_IndirizzoPEC"
    Public Const TableField_IDFornitore As String = "IDFornitore"
    ' Dati Cedente
    Public Const TableField_Cedente_IDPaese As String = "Cedente_IDPaese"
    Public Const TableField_Cedente_IDCodice As String = "Cedente_IDCodice"
    Public Const TableField_Cedente_CodiceFiscale As String = "Cedente_CodiceFiscale"
    Public Const TableField_Cedente_Denominazione As String = "Cedente_Denominazione"
    Public Const TableField_Cedente_Nome As String = "Cedente_Nome"
    Public Const TableField_Cedente_Cognome As String = "Cedente_Cognome"
    Public Const TableField_Cedente_Titolo As String = "Cedente_Titolo"
    Public Const TableField_Cedente_SedeIndirizzo As String = "Cedente_SedeIndirizzo"
    Public Const TableField_Cedente_SedeCAP As String = "Cedente_SedeCAP"
    Public Const TableField_Cedente_SedeComune As String = "Cedente_SedeComune"
    Public Const TableField_Cedente_SedeProvincia As String = "Cedente_SedeProvincia"
    Public Const TableField_Cedente_SedeIDNazione As String = "Cedente_SedeIDNazione"
    Public Const TableField_IDPV As String = "IDPV"
    ' Dati Committente
    Public Const TableField_Committente_IDPaese As String = "Committente_IDPaese"
    Public Const TableField_Committente_IDCodice As String = "Committente_IDCodice"
    Public Const TableField_Committente_CodiceFiscale As String = "Committente_CodiceFiscale"
    Public Const TableField_Committente_Denominazione As String = "Committente_Denominazione"
    Public Const TableField_Committente_Nome As String = "Committente_Nome"
    Public Const TableField_Committente_Cognome As String = "Committente_Cognome"
    Public Const TableField_Committente_Titolo As String = "Committente_Titolo"
    Public Const TableField_Committente_SedeIndirizzo As String = "Committente_SedeIndirizzo"
    Public Const TableField_Committente_SedeCAP As String = "Committente_SedeCAP"
    Public Const TableField_Committente_SedeComune As String = "Committente_SedeComune"
    Public Const TableField_Committente_SedeProvincia As String = "Committente_SedeProvincia"
    Public Const TableField_Committente_SedeIDNazione As String = "Committente_SedeIDNazione"
    ' Dati gestionali
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    ''' <summary>
    ''' GetItem never reads these four names, because it queries the table. They are available only
    ''' through the view, as returned by ItemList.
    ''' </summary>
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_DescrStato As String = "DescrStato"
    Public Const TableField_Fornitore As String = "Fornitore" 'campo della vista
    Public Const TableField_PuntoVendita As String = "PuntoVendita" 'campo della vista

    ''' <summary>
    ''' Display captions for view columns, kept apart from the column names. The fiscal-ID captions
    ''' embed vbCrLf so that header shows on two lines.
    ''' </summary>
    Public Const CaptionField_DescrTipo As String = "Tipo" 'campo della vista
    Public Const CaptionField_DescrStato As String = "Stato" 'campo della vista

    Public Const CaptionField_Fornitore As String = "Fornitore" 'campo della vista
    Public Const CaptionField_PuntoVendita As String = "Punto Vendita" 'campo della vista
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_Numero As String = "Numero"
    Public Const CaptionField_Divisa As String = "Divisa" 'campo della vista
    Public Const CaptionField_ImportoTotale As String = "Importo Totale" 'campo della vista
    Public Const CaptionField_Causale As String = "Causale" 'campo della vista
    Public Const CaptionField_Cedente_IDCodice As String = "Cedente" & vbCrLf & "ID Fiscale"
    Public Const CaptionField_Cedente_Denominazione As String = "Cedente Denominazione" 'campo della vista
    Public Const CaptionField_Committente_IDCodice As String = "Committente" & vbCrLf & "ID Fiscale"
    Public Const CaptionField_Committente_Denominazione As String = "Committente Denominazione" 'campo della vista

    ''' <summary>
    ''' Finds the ID of the header with the given type, number and date, returning -1 when no row
    ''' matches. The date is written as year, month and day digits with no separators, so any time
    ''' part of Data plays no role in the literal. CodTipo goes in as its numeric text, so
    ''' NotaCredito is matched as 4.
    ''' </summary>
    Function GetItemID(ByVal CodTipo As Tipo, ByVal Numero As String, ByVal Data As Date) As Long
        Dim SQL As String = "SELECT {0} FROM {1} WHERE CodTipo = {2} AND Numero = '{3}' AND Data = '{4:yyyyMMdd}'"
        ' Numero has its single quotes doubled before being placed inside the literal, so a number
        ' such as A'7 becomes 'A''7'. A Nothing Numero is treated as empty.
        SQL = String.Format(SQL, TableField_ID, TableName, CodTipo.ToString("D"), If(Numero, String.Empty).Replace("'", "''"), Data)

        Dim IDFatturaPA As Int64 = -1
        Dim Obj = New MSSqlServer().ExecuteScalar(SQL, _DBConn)
        If Not Obj Is Nothing Then IDFatturaPA = CType(Obj, Int64)
        Return IDFatturaPA
    End Function

    ''' <summary>
    ''' Reads one row of the table by ID into a FatturaPA. When no row exists the SetDefault values
    ''' come back, so callers test for ID = -1 rather than catching an error.
    ''' </summary>
    Function GetItem(ByVal IDFatturaPA As Long) As FatturaPA
        Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDFatturaPA = {1}", TableName, IDFatturaPA)
        ' The reader is closed in the Finally below rather than by a Using block, so the close
        ' happens whether the field copies succeed or throw.
        Dim DBRead As SqlClient.SqlDataReader = New MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow, 360)
        Dim Item As New FatturaPA
        Item.SetDefault()
        Try
            If DBRead.Read Then
                ' Fields assigned without ToString are converted implicitly from the column value,
                ' so those columns need non-null values. The string fields go through ToString,
                ' which turns a null column into an empty string.
                Item.ID = DBRead(TableField_ID)
                Item.CodStato = DBRead(TableField_CodStato)
                Item.CodTipo = DBRead(TableField_CodTipo)
                Item.Data = DBRead("Data")
                Item.Numero = DBRead("Numero").ToString
                Item.Divisa = DBRead("Divisa").ToString
                Item.MaggiorazioneVal = DBRead(TableField_MaggiorazioneVal)
                Item.MaggiorazionePerc = DBRead(TableField_MaggiorazionePerc)
                Item.ScontoVal = DBRead(TableField_ScontoVal)
                Item.ScontoPerc = DBRead(TableField_ScontoPerc).ToString
                Item.ImportoTotale = DBRead(TableField_ImportoTotale)
                Item.Arrotondamento = DBRead(TableField_Arrotondamento)
                Item.Causale = DBRead("Causale").ToString
                Item.FLArt73 = DBRead(TableField_FLArt73)
                ' Dati trasmittente
                Item.Trasmittente_IDPaese = DBRead(TableField_Trasmittente_IDPaese)
                Item.Trasmittente_IDCodice = DBRead(TableField_Trasmittente_IDCodice).ToString
                Item.Trasmittente_Telefono = DBRead(TableField_Trasmittente_Telefono).ToString
                Item.Trasmittente_EMail = DBRead(TableField_Trasmittente_EMail).ToString
                Item.ProgressivoInvio = DBRead(TableField_ProgressivoInvio).ToString
                Item.Destinatario_Codice = DBRead(TableField_Destinatario_Codice).ToString
                Item.Destinatario_IndirizzoPEC = DBRead(TableField_Destinatario_IndirizzoPEC).ToString
                Item.IDFornitore = DBRead(TableField_IDFornitore)
                ' Dati Cedente
                Item.Cedente_IDPaese = DBRead(TableField_Cedente_IDPaese)
                Item.Cedente_IDCodice = DBRead(TableField_Cedente_IDCodice).ToString
                Item.Cedente_CodiceFiscale = DBRead(TableField_Cedente_CodiceFiscale).ToString
                Item.Cedente_Denominazione = DBRead(TableField_Cedente_Denominazione).ToString
                Item.Cedente_Nome = DBRead(TableField_Cedente_Nome).ToString
                Item.Cedente_Cognome = DBRead(TableField_Cedente_Cognome).ToString
                Item.Cedente_Titolo = DBRead(TableField_Cedente_Titolo).ToString
                Item.Cedente_SedeIndirizzo = DBRead(TableField_Cedente_SedeIndirizzo).ToString
                Item.Cedente_SedeCAP = DBRead(TableField_Cedente_SedeCAP).ToString
                Item.Cedente_SedeComune = DBRead(TableField_Cedente_SedeComune).ToString
                Item.Cedente_SedeProvincia = DBRead(TableField_Cedente_SedeProvincia).ToString
                Item.Cedente_SedeIDNazione = DBRead(TableField_Cedente_SedeIDNazione)
                Item.IDPV = DBRead(TableField_IDPV)
                ' Dati Committente
                Item.Committente_IDPaese = DBRead(TableField_Committente_IDPaese)
                Item.Committente_IDCodice = DBRead(TableField_Committente_IDCodice).ToString
                Item.Committente_CodiceFiscale = DBRead(TableField_Committente_CodiceFiscale).ToString
                Item.Committente_Denominazione = DBRead(TableField_Committente_Denominazione).ToString
                Item.Committente_Nome = DBRead(TableField_Committente_Nome).ToString
                Item.Committente_Cognome = DBRead(TableField_Committente_Cognome).ToString
                Item.Committente_Titolo = DBRead(TableField_Committente_Titolo).ToString
                Item.Committente_SedeIndirizzo = DBRead(TableField_Committente_SedeIndirizzo).ToString
                Item.Committente_SedeCAP = DBRead(TableField_Committente_SedeCAP).ToString
                Item.Committente_SedeComune = DBRead(TableField_Committente_SedeComune).ToString
                Item.Committente_SedeProvincia = DBRead(TableField_Committente_SedeProvincia).ToString
                Item.Committente_SedeIDNazione = DBRead(TableField_Committente_SedeIDNazione)
                ' Dati gestionali
                Item.Nota = DBRead(TableField_Nota).ToString
                Item.TimeStamp = DBRead(TableField_TimeStampCol)
            End If
        Finally
            ' Runs even after a conversion error, so the shared connection is free for the next
            ' command instead of holding an open reader.
            DBRead.Close()
        End Try
        Return Item
    End Function

    ''' <summary>
    ''' Inserts a new header through a stored procedure and writes the generated ID and new
    ''' TimeStamp back into the caller's Item, which is why the parameter is ByRef. The ID held in
    ''' Item on entry is not sent.
    ''' </summary>
    Sub AddItem(ByRef Item As FatturaPA)
        ' The two names passed after the procedure name are the same two that close the parameter
        ' list below.
        Dim SPProp As New MSSqlServer.StoredProcedureProperty("uspInsFatturaPATestata", "@TimeStampCol", "@IDFatturaPA")

        ' The names array and the values array below are matched by position. A parameter added,
        ' removed or moved must change both arrays at the same index. The enum fields go in as
        ' numeric text, and the last two value slots, Nothing and -1, stand for the timestamp and
        ' the new ID.
        SPProp.ParametersName = New String() {
          "@CodStato", "@CodTipo", "@Data", "@Numero", "@Divisa", "@MaggiorazioneVal", "@MaggiorazionePerc",
          "@ScontoVal", "@ScontoPerc", "@ImportoTotale", "@Arrotondamento", "@Causale", "@FLArt73",
          "@Trasmittente_IDPaese", "@Trasmittente_IDCodice", "@Trasmittente_Telefono", "@Trasmittente_EMail",
          "@ProgressivoInvio", "@Destinatario_Codice", "@Destinatario_IndirizzoPEC",
          "@IDFornitore", "@Cedente_IDPaese", "@Cedente_IDCodice", "@Cedente_CodiceFiscale", "@Cedente_Denominazione", "@Cedente_Nome", "@Cedente_Cognome",
          "@Cedente_Titolo", "@Cedente_SedeIndirizzo", "@Cedente_SedeCAP", "@Cedente_SedeComune", "@Cedente_SedeProvincia",
          "@Cedente_SedeIDNazione", "@IDPV",
          "@Committente_IDPaese", "@Committente_IDCodice", "@Committente_CodiceFiscale", "@Committente_Denominazione", "@Committente_Nome",
          "@Committente_Cognome", "@Committente_Titolo", "@Committente_SedeIndirizzo", "@Committente_SedeCAP", "@Committente_SedeComune",
          "@Committente_SedeProvincia", "@Committente_SedeIDNazione",
          "@TimeStampCol", "@IDFatturaPA"}
        SPProp.ParametersValue = New Object() {
         Item.CodStato.ToString("D"), Item.CodTipo.ToString("D"), Item.Data, Item.Numero, Item.Divisa, Item.MaggiorazioneVal, Item.MaggiorazionePerc,
         Item.ScontoVal, Item.ScontoPerc, Item.ImportoTotale, Item.Arrotondamento, Item.Causale, Item.FLArt73,
         Item.Trasmittente_IDPaese, Item.Trasmittente_IDCodice, Item.Trasmittente_Telefono, Item.Trasmittente_EMail,
         Item.ProgressivoInvio, Item.Destinatario_Codice, Item.Destinatario_IndirizzoPEC,
         Item.IDFornitore, Item.Cedente_IDPaese, Item.Cedente_IDCodice, Item.Cedente_CodiceFiscale, Item.Cedente_Denominazione, Item.Cedente_Nome, Item.Cedente_Cognome,
         Item.Cedente_Titolo, Item.Cedente_SedeIndirizzo, Item.Cedente_SedeCAP, Item.Cedente_SedeComune, Item.Cedente_SedeProvincia,
         Item.Cedente_SedeIDNazione, Item.IDPV,
         Item.Committente_IDPaese, Item.Committente_IDCodice, Item.Committente_CodiceFiscale, Item.Committente_Denominazione, Item.Committente_Nome,
         Item.Committente_Cognome, Item.Committente_Titolo, Item.Committente_SedeIndirizzo, Item.Committente_SedeCAP, Item.Committente_SedeComune,
         Item.Committente_SedeProvincia, Item.Committente_SedeIDNazione,
         Nothing, -1}

        ' Runs with NoReturnValue; the outcome is taken only from the SPProp properties read next.
        Call New MSSqlServer().ExecStoredProcedure(SPProp, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, 360)
        ' Replaces the -1 left by SetDefault, so after AddItem the same item can be passed on to
        ' UpdItem.
        Item.ID = SPProp.IDFieldValue
        Item.TimeStamp = SPProp.TimeStampFieldValue
    End Sub

    Sub UpdItem(ByRef Item As FatturaPA)
        ' Unlike AddItem, no ID parameter name is given, since the ID is an input here and is not
        ' read back.
        Dim SPProp As New MSSqlServer.StoredProcedureProperty("uspUpdFatturaPATestata", "@TimeStampCol", Nothing)

        SPProp.ParametersName = New String() {
          "@IDFatturaPA",
          "@CodStato", "@CodTipo", "@Data", "@Numero", "@Divisa", "@MaggiorazioneVal", "@MaggiorazionePerc",
          "@ScontoVal", "@ScontoPerc", "@ImportoTotale", "@Arrotondamento", "@Causale", "@FLArt73",
          "@Trasmittente_IDPaese", "@Trasmittente_IDCodice", "@Trasmittente_Telefono", "@Trasmittente_EMail",
          "@ProgressivoInvio", "@Destinatario_Codice", "@Destinatario_IndirizzoPEC",
          "@IDFornitore", "@Cedente_IDPaese", "@Cedente_IDCodice", "@Cedente_CodiceFiscale", "@Cedente_Denominazione", "@Cedente_Nome", "@Cedente_Cognome",
          "@Cedente_Titolo", "@Cedente_SedeIndirizzo", "@Cedente_SedeCAP", "@Cedente_SedeComune", "@Cedente_SedeProvincia",
          "@Cedente_SedeIDNazione", "@IDPV",
          "@Committente_IDPaese", "@Committente_IDCodice", "@Committente_CodiceFiscale", "@Committente_Denominazione", "@Committente_Nome",
          "@Committente_Cognome", "@Committente_Titolo", "@Committente_SedeIndirizzo", "@Committente_SedeCAP", "@Committente_SedeComune",
          "@Committente_SedeProvincia", "@Committente_SedeIDNazione",
          "@OriginalTimeStampCol", "@TimeStampCol"}
        ' Uses the same positional pairing as the names above. Item.ID comes first, then the
        ' fields in the same order as AddItem, then the stored TimeStamp, and Nothing for the new
        ' one.
        SPProp.ParametersValue = New Object() {
         Item.ID,
         Item.CodStato.ToString("D"), Item.CodTipo.ToString("D"), Item.Data, Item.Numero, Item.Divisa, Item.MaggiorazioneVal, Item.MaggiorazionePerc,
         Item.ScontoVal, Item.ScontoPerc, Item.ImportoTotale, Item.Arrotondamento, Item.Causale, Item.FLArt73,
         Item.Trasmittente_IDPaese, Item.Trasmittente_IDCodice, Item.Trasmittente_Telefono, Item.Trasmittente_EMail,
         Item.ProgressivoInvio, Item.Destinatario_Codice, Item.Destinatario_IndirizzoPEC,
         Item.IDFornitore, Item.Cedente_IDPaese, Item.Cedente_IDCodice, Item.Cedente_CodiceFiscale, Item.Cedente_Denominazione, Item.Cedente_Nome, Item.Cedente_Cognome,
         Item.Cedente_Titolo, Item.Cedente_SedeIndirizzo, Item.Cedente_SedeCAP, Item.Cedente_SedeComune, Item.Cedente_SedeProvincia,
         Item.Cedente_SedeIDNazione, Item.IDPV,
         Item.Committente_IDPaese, Item.Committente_IDCodice, Item.Committente_CodiceFiscale, Item.Committente_Denominazione, Item.Committente_Nome,
         Item.Committente_Cognome, Item.Committente_Titolo, Item.Committente_SedeIndirizzo, Item.Committente_SedeCAP, Item.Committente_SedeComune,
         Item.Committente_SedeProvincia, Item.Committente_SedeIDNazione,
         Item.TimeStamp, Nothing}

        Call New MSSqlServer().ExecStoredProcedure(SPProp, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, 360)
        ' Only the timestamp is refreshed; all other fields keep what the caller passed in.
        Item.TimeStamp = SPProp.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Changes only the point of sale, supplier, status and note of one header, with a direct
    ''' UPDATE on the table. No timestamp is sent or read back, so a FatturaPA the caller holds
    ''' keeps its old TimeStamp and the old values of these four fields.
    ''' </summary>
    Sub UpdInfoGestionale(ByVal IDFatturaPA As Long, ByVal IDPV As Integer, ByVal IDFornitore As Integer, ByVal CodStato As Stato, ByVal Nota As String)
        Dim DB = New MSSqlServer
        ' The note has its quotes doubled and Nothing becomes empty, as in GetItemID. CodStato is
        ' written as its numeric text, so DaVerificare is stored as 999. An ID that matches no row
        ' updates zero rows.
        Dim SQL As String = String.Format("UPDATE FatturaPA_Testata SET IDPV = {0}, IDFornitore = {1}, CodStato = {2}, Nota = '{3}' WHERE IDFatturaPA = {4}", _
                                          IDPV, IDFornitore, CodStato.ToString("D"), If(Nota, String.Empty).Replace("'", "''"), IDFatturaPA)
        DB.ExecuteNonQuery(SQL, _DBConn, 30)

    End Sub

    ''' <summary>
    ''' Returns the number of pages needed to show the view rows that satisfy Filter, MaxPageRows at
    ''' a time, rounding up. With 25 matching rows and MaxPageRows 10: 25 \ 10 = 2 and 25 Mod 10 =
    ''' 5, so one page is added and the result is 3. No matching rows give 0 pages. MaxPageRows must
    ''' be above zero, because the integer division throws on zero once rows exist.
    ''' </summary>
    Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer

        Dim SQL As String = String.Format("SELECT COUNT(*) FROM viewFatturaPA_Testata")
        ' Filter is appended verbatim as the WHERE clause, so it must be a valid SQL condition on
        ' the view's columns. It must also be the same Filter given to GetPageIDs for the page
        ' numbers to line up.
        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Info, "FatturePA.GetPageCount: '" & SQL & "'", Nothing, Nothing)

        Dim RecordCount As Integer
        Dim Obj = New MSSqlServer().ExecuteScalar(SQL, _DBConn)

        Dim PageCount As Integer = 0
        ' A COUNT query without grouping returns one row, so this is the total number of matching
        ' rows.
        RecordCount = CInt(Obj)
        If RecordCount > 0 Then
            PageCount = RecordCount \ MaxPageRows
            If (RecordCount Mod MaxPageRows) <> 0 Then PageCount += 1
        End If

        Return PageCount
    End Function

    ''' <summary>
    ''' Returns, as strings, the IDs on one page of the view, with the first page numbered 1. Rows
    ''' are numbered with ROW_NUMBER over Sort inside a CTE, and the page's range of numbers is then
    ''' selected in row order, so the IDs come back in display order.
    ''' </summary>
    Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As String()

        ' Starts as a zero-length array with upper bound -1, so a page with no rows returns an
        ' empty array rather than Nothing.
        Dim IDs(-1) As String

        ' Without a sort the newest dates come first. ROW_NUMBER needs an ORDER BY, so a blank
        ' Sort cannot be passed through.
        If String.IsNullOrEmpty(Sort) Then Sort = "Data DESC"
        ' Filter is placed inside the CTE, so numbering runs over the filtered rows only. Page
        ' boundaries then agree with GetPageCount for the same Filter.
        Dim SQL As String = String.Format("SELECT IDFatturaPA, ROW_NUMBER() OVER (ORDER BY {0}) AS RowNum FROM viewFatturaPA_Testata", Sort)
        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter

        ' Page 3 with 10 rows per page gives RowNumMin = 10 * 2 + 1 = 21 and RowNumMax = 21 + 10 -
        ' 1 = 30. BETWEEN is inclusive, so the page holds rows 21 to 30, and a page past the last
        ' returns an empty array.
        Dim RowNumMin As Integer = MaxPageRows * (PageNumber - 1) + 1
        Dim RowNumMax As Integer = RowNumMin + MaxPageRows - 1

        SQL = String.Format("WITH tmp AS ({0}) SELECT IDFatturaPA FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", SQL, RowNumMin, RowNumMax)

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Info, "FatturePA.GetPageIDs: '" & SQL & "'", Nothing, Nothing)

        Using DBRead As SqlClient.SqlDataReader = New MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
            While DBRead.Read
                ' Grows the array by one slot per row and writes the ID into the new last slot;
                ' each ReDim Preserve copies the whole array.
                ReDim Preserve IDs(IDs.GetUpperBound(0) + 1)
                IDs(IDs.GetUpperBound(0)) = DBRead(TableField_ID).ToString
            End While
        End Using

        Return IDs
    End Function

    ''' <summary>
    ''' Returns the view's rows as a DataTable, limited to Fields when given and otherwise all
    ''' columns. Fields are joined with commas and used as written, so they must be column names or
    ''' expressions valid against the view. Filter and Sort are appended as WHERE and ORDER BY only
    ''' when they contain more than blanks; without Sort, row order is left to the server.
    ''' </summary>
    Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

        Dim SQL As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQL = String.Format(SQL, "*", ViewName)
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
        End If
        If (Not Filter Is Nothing) AndAlso (Not Filter.Trim.Equals(String.Empty)) Then SQL &= " WHERE " & Filter
        If (Not Sort Is Nothing) AndAlso (Not Sort.Trim.Equals(String.Empty)) Then SQL &= " ORDER BY " & Sort

        Return New MSSqlServer().GetDataTable(SQL, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Counts the view rows satisfying Filter, the same total that GetPageCount divides into pages.
    ''' The scalar Object is returned as Integer through an implicit conversion.
    ''' </summary>
    Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim SQL As String = String.Format("SELECT COUNT(*) FROM {0}", ViewName)
        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
        Return New MSSqlServer().ExecuteScalar(SQL, _DBConn)
    End Function

    ''' <summary>
    ''' Opens the connection that all methods of the instance share, passing the parameters and the
    ''' two numbers unchanged to OpenDBConn.
    ''' </summary>
    Sub New(DBParams As MSSqlServer.DBParameters)
        Dim DB As New MSSqlServer
        _DBConn = DB.OpenDBConn(DBParams, 400, 120)
    End Sub

    ''' <summary>
    ''' Set on the first Dispose so that later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False
    ''' <summary>
    ''' With disposing True and the connection open, the connection is closed, disposed and cleared.
    ''' If it is not open at that moment it is left as it is, and the object is still marked
    ''' disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso _DBConn.State = ConnectionState.Open Then
                _DBConn.Close()
                _DBConn.Dispose()
                _DBConn = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Public IDisposable entry point, which a Using block calls on exit.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this object, since cleanup has already been
        ' done here.
        GC.SuppressFinalize(Me)
    End Sub

End Class
