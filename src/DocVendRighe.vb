' Reads and writes sales document lines in SQL Server over one connection, which the constructor
' opens and Dispose closes. A line travels as the DocVendRiga structure. AddItem, UpdItem and
' DelItem send it to stored procedures, while GetItem, GetNumRiga and ItemList read from the view.
' Item2DataRow and DataRow2Item copy it to and from grid DataRows without touching the database.
' The row version in TimeStamp links the calls: inserts and updates refresh it, and updates and
' deletes send it back, so a line should be loaded or saved before it is changed or removed.
' CheckItem validates a line in memory, and ClearAllRows removes all lines of a header in one
' statement.
Imports System.Data.SqlClient
Imports TPCommonDB.MSSqlServer
Imports TPCommon.Log
Imports TPAnag.Articoli
''' <summary>
''' An instance holds an open connection from construction on, so each one should be disposed when
''' its work is done.
''' </summary>
Public Class DocVendRighe
    Implements IDisposable

    ''' <summary>
    ''' Every instance method runs its command on this connection; after Dispose it is Nothing if it
    ''' had been open.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing
    Private _DBParams As DBParameters

    ''' <summary>
    ''' One document line plus display data. Fields under 'Other properties' are never sent by
    ''' AddItem or UpdItem; they come from the view or a grid row and feed Item2DataRow. A plain New
    ''' leaves numbers at zero rather than the -1 markers, so call SetDefault first, as GetItem and
    ''' DataRow2Item do.
    ''' </summary>
    Public Structure DocVendRiga
        'Riga Documento -------------------------'
        Dim IDDocVendTestata As Long
        ''' <summary>
        ''' Together with IDDocVendTestata this identifies the line; GetItem, DelItem and the key
        ''' columns passed by ItemList all use the pair.
        ''' </summary>
        Dim NumRiga As Integer
        ''' <summary>
        ''' Sent to the procedures as its digit string, e.g. Articolo goes as "1".
        ''' </summary>
        Dim CodTipo As Tipo
        Dim IDArt As Integer
        Dim IDLotto As Long
        Dim Descrizione As String
        Dim CodAliquotaIVA As String
        ''' <summary>
        ''' A value of -1 is what CheckItem rejects as an unset rate, while the SetDefault value 0
        ''' passes.
        ''' </summary>
        Dim AliquotaIVA As Decimal
        Dim Prezzo As Decimal
        Dim ScontoVal As Decimal
        ''' <summary>
        ''' Held as text, unlike the decimal cost and discount fields; readers use ToString, so a
        ''' database null arrives as an empty string.
        ''' </summary>
        Dim ScontoPerc As String
        Dim CostoAggVal As Decimal
        Dim CostoAggPerc As Decimal
        Dim PrezzoNetto As Decimal
        Dim PezziImballo As Integer
        Dim IDUnitaMisura As Integer
        Dim Quantita As Decimal
        Dim QtaMisura As Decimal
        ''' <summary>
        ''' Imponibile and Imposta are stored as given; Item2DataRow adds them to fill Totale.
        ''' </summary>
        Dim Imponibile As Decimal
        Dim Imposta As Decimal
        Dim IDScontrino As Long
        ''' <summary>
        ''' Paired with NumRigaRif the same way IDDocVendTestata pairs with NumRiga; both default to
        ''' -1.
        ''' </summary>
        Dim IDDocVendTestataRif As Long
        Dim NumRigaRif As Integer
        Dim Nota As String
        Dim TipoOmaggio As TipoOmaggio
        Dim TimeStamp As Object
        '-- Other properties ----------------------
        Dim CodArt As String
        ''' <summary>
        ''' Only CodArt is read by GetItem; the rest is filled from grid rows by DataRow2Item.
        ''' </summary>
        Dim CodTipoVendArt As Articoli.TipoVendArt
        Dim Lotto As String
        Dim CodTipoLotto As ArticoloStoricoLotti.Tipo
        Dim DataLotto As Date
        Dim DataScadenzaLotto As Date
        ''' <summary>
        ''' -1 marks an ID or line number as unset; DataRow2Item keeps these defaults for any
        ''' nullable column whose value is null.
        ''' </summary>
        Public Sub SetDefault()
            'Riga Documento -------------------------'
            IDDocVendTestata = -1
            NumRiga = -1
            CodTipo = Tipo.Articolo
            IDArt = -1
            IDLotto = -1
            Descrizione = String.Empty
            CodAliquotaIVA = String.Empty
            AliquotaIVA = 0
            Prezzo = 0
            ScontoVal = 0
            ScontoPerc = String.Empty
            CostoAggVal = 0
            CostoAggPerc = 0
            PrezzoNetto = 0
            ' Defaults to one piece per package; Item2DataRow also writes 1 when the value is 0.
            PezziImballo = 1
            IDUnitaMisura = -1
            Quantita = 0
            QtaMisura = 0
            Imponibile = 0
            Imposta = 0
            IDScontrino = -1
            IDDocVendTestataRif = -1
            NumRigaRif = -1
            Nota = String.Empty
            TipoOmaggio = DocVendRighe.TipoOmaggio.Nessuno
            TimeStamp = Nothing
            '-- Other properties ----------------------
            CodArt = String.Empty
            CodTipoVendArt = Articoli.TipoVendArt.Riga
            Lotto = String.Empty
            CodTipoLotto = ArticoloStoricoLotti.Tipo.Nessuno
            ' 1/1/1900 stands for no lot date and is kept by DataRow2Item when the grid column is
            ' null.
            DataLotto = #1/1/1900#
            DataScadenzaLotto = #1/1/1900#
        End Sub
    End Structure

    ''' <summary>
    ''' Stored as a Short code; AddItem and UpdItem send ToString("D"), so Nota goes as "3".
    ''' </summary>
    Public Enum Tipo As Short
        Articolo = 1
        Valorizzata = 2
        Nota = 3
    End Enum

    ''' <summary>
    ''' Written to the CodOmaggio column; OmaggioRivalsaIVA goes to the procedures as "2" and
    ''' Item2DataRow parses it back to the Short 2.
    ''' </summary>
    Public Enum TipoOmaggio As Short
        Nessuno = 0
        Omaggio = 1
        OmaggioRivalsaIVA = 2
    End Enum

#Region "Costanti"
    ''' <summary>
    ''' Reads go to the view, which carries the extra columns listed below; ClearAllRows deletes on
    ''' the table directly, and ItemList names its result after the table.
    ''' </summary>
    Public Const TableName As String = "DocVendRighe"
    Public Const ViewName As String = "viewDocVendRighe"
    ' --------------------------------------------------------
    ' Costanti per nomi di campi della tabella DocVendRighe
    ' --------------------------------------------------------
    Public Const TableField_IDDocVendTestata As String = "IDDocVendTestata"
    Public Const TableField_NumRiga As String = "NumRiga"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_IDLotto As String = "IDLotto"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_CodAliquotaIVA As String = "CodAliquotaIVA"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
    Public Const TableField_Prezzo As String = "Prezzo"
    Public Const TableField_ScontoVal As String = "ScontoVal"
    Public Const TableField_ScontoPerc As String = "ScontoPerc"
    Public Const TableField_CostoAggVal As String = "CostoAggVal"
    Public Const TableField_CostoAggPerc As String = "CostoAggPerc"
    Public Const TableField_PrezzoNetto As String = "PrezzoNetto"
    Public Const TableField_PezziImballo As String = "PezziImballo"
    Public Const TableField_IDUnitaMisura As String = "IDUnitaMisura"
    Public Const TableField_Quantita As String = "Quantita"
    Public Const TableField_QtaMisura As String = "QtaMisura"
    Public Const TableField_Imponibile As String = "Imponibile"
    Public Const TableField_Imposta As String = "Imposta"
    Public Const TableField_IDScontrino As String = "IDScontrino"
    Public Const TableField_IDDocVendTestataRif As String = "IDDocVendTestataRif"
    Public Const TableField_NumRigaRif As String = "NumRigaRif"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_CodOmaggio As String = "CodOmaggio"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ' --------------------------------------------------------
    ' Costanti per nomi di campi della vista
    ' --------------------------------------------------------
    Public Const TableField_Totale As String = "Totale"
    ''' <summary>
    ''' Item2DataRow fills Totale, SiglaUnitaMisura and UnitaMisuraFLImballo itself, so a grid row
    ''' built in memory has the same columns as one loaded from the view.
    ''' </summary>
    Public Const TableField_SiglaUnitaMisura As String = "SiglaUnitaMisura"
    Public Const TableField_UnitaMisuraFLImballo As String = "UnitaMisuraFLImballo"
    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_CodTipoVendArt As String = "CodTipoVendArt"

    ' --------------------------------------------------------
    ' Costanti per nomi di campi di altre tabelle
    ' --------------------------------------------------------
    Public Const TableField_UltimoCodiceCassa As String = "UltimoCodiceCassa"
    Public Const TableField_DocRifCodTipo As String = "DocRifCodTipo"
    Public Const TableField_DocRifNumero As String = "DocRifNumero"
    Public Const TableField_DocRifData As String = "DocRifData"
    Public Const TableField_ScontrinoCodTipo As String = "ScontrinoCodTipo"
    Public Const TableField_ScontrinoCodRegCassa As String = "ScontrinoCodRegCassa"
    Public Const TableField_ScontrinoNumTransazione As String = "ScontrinoNumTransazione"
    Public Const TableField_ScontrinoNumFiscale As String = "ScontrinoNumFiscale"
    Public Const TableField_ScontrinoInizio As String = "ScontrinoInizio"
    ''' <summary>
    ''' These lot columns are the ones Item2DataRow and DataRow2Item copy between a line and a grid
    ''' row.
    ''' </summary>
    Public Const TableField_Lotto As String = "Lotto"
    Public Const TableField_CodTipoLotto As String = "CodTipoLotto"
    Public Const TableField_DataLotto As String = "DataLotto"
    Public Const TableField_DataScadenzaLotto As String = "DataScadenzaLotto"
    Public Const TableField_FatturaPA_CodNatura As String = "FatturaPA_CodNatura"
    Public Const TableField_FatturaPA_RifNormativo As String = "FatturaPA_RifNormativo"

    ' --------------------------------------------------------
    ' Costanti per CAPTION delle colonne della gridView clsGridViewSettings
    ' --------------------------------------------------------
    Public Const CaptionField_CodArt As String = "Cod. Art."
    ''' <summary>
    ''' vbCrLf splits longer grid headers over two lines.
    ''' </summary>
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_PezziImballo As String = "Pezzi" & vbCrLf & "Imballo"
    Public Const CaptionField_SiglaUnitaMisura As String = "Unità" & vbCrLf & "Misura"
    Public Const CaptionField_AliquotaIVA As String = "Aliquota" & vbCrLf & "I.V.A."
    Public Const CaptionField_Prezzo As String = "Prezzo"
    Public Const CaptionField_CostoAggVal As String = "Costo Agg." & vbCrLf & "Valore"
    Public Const CaptionField_CostoAggPerc As String = "Costo Agg." & vbCrLf & "Percentuale"
    Public Const CaptionField_ScontoVal As String = "Sconto" & vbCrLf & "Valore"
    Public Const CaptionField_ScontoPerc As String = "Sconto" & vbCrLf & "Percentuale"
    Public Const CaptionField_PrezzoNetto As String = "Prezzo Netto"
    Public Const CaptionField_Quantita As String = "Quantità"
    Public Const CaptionField_QtaMisura As String = "Q.tà Misura"
    Public Const CaptionField_Totale As String = "Totale"
    Public Const CaptionField_Imponibile As String = "Imponibile"
    Public Const CaptionField_Imposta As String = "Imposta"
    Public Const CaptionField_Nota As String = "Nota"
    Public Const CaptionField_Lotto As String = "Lotto"
    Public Const CaptionField_DataLotto As String = "Data Lotto"
    Public Const CaptionField_DataScadenzaLotto As String = "Data Scadenza" & vbCrLf & "Lotto"

#End Region

#Region "Functions"
    ''' <summary>
    ''' Finds the line number holding an article code within a header by querying the view. Single
    ''' quotes in the code are doubled so the value stays inside the SQL literal, e.g. D'X becomes
    ''' 'D''X'.
    ''' </summary>
    Public Function GetNumRiga(ByVal IDDocVendTestata As Long, ByVal CodArt As String) As Integer
        Dim strSQL As String = "SELECT {0} FROM {1} WHERE IDDocVendTestata = {2} AND CodArt = '{3}' "
        strSQL = String.Format(strSQL, TableField_NumRiga, ViewName, IDDocVendTestata, Replace(CodArt, "'", "''"))

        Dim Db As New MSSqlServer
        Dim Res As Object = Db.ExecuteScalar(strSQL, _DBConn)
        Dim NumRiga As Integer = -1

        ' A result of Nothing means no row matched, so -1 is returned.
        If Res IsNot Nothing Then
            NumRiga = CType(Res, Integer)
        End If

        Return NumRiga
    End Function


    ''' <summary>
    ''' Inserts a line through uspInsDocVendRighe. Item is ByRef so the caller's variable receives
    ''' the new row version; with a copy, later UpdItem or DelItem calls would send the old value.
    ''' </summary>
    Public Sub [AddItem](ByRef Item As DocVendRiga)
        Dim SqlParams As New StoredProcedureProperty("uspInsDocVendRighe", "@TimeStampCol")

        ' ReDim to 25 gives 26 slots, indexes 0 to 25, one per procedure parameter; names and
        ' values must stay in matching order.
        ReDim SqlParams.ParametersName(25)
        SqlParams.ParametersName(0) = "@IDDocVendTestata"
        SqlParams.ParametersName(1) = "@NumRiga"
        SqlParams.ParametersName(2) = "@CodTipo"
        SqlParams.ParametersName(3) = "@IDArt"
        SqlParams.ParametersName(4) = "@IDLotto"
        SqlParams.ParametersName(5) = "@Descrizione"
        SqlParams.ParametersName(6) = "@CodAliquotaIVA"
        SqlParams.ParametersName(7) = "@AliquotaIVA"
        SqlParams.ParametersName(8) = "@Prezzo"
        SqlParams.ParametersName(9) = "@ScontoVal"
        SqlParams.ParametersName(10) = "@ScontoPerc"
        SqlParams.ParametersName(11) = "@CostoAggVal"
        SqlParams.ParametersName(12) = "@CostoAggPerc"
        SqlParams.ParametersName(13) = "@PrezzoNetto"
        SqlParams.ParametersName(14) = "@PezziImballo"
        SqlParams.ParametersName(15) = "@IDUnitaMisura"
        SqlParams.ParametersName(16) = "@Quantita"
        SqlParams.ParametersName(17) = "@QtaMisura"
        SqlParams.ParametersName(18) = "@Imponibile"
        SqlParams.ParametersName(19) = "@Imposta"
        SqlParams.ParametersName(20) = "@IDScontrino"
        SqlParams.ParametersName(21) = "@IDDocVendTestataRif"
        SqlParams.ParametersName(22) = "@NumRigaRif"
        SqlParams.ParametersName(23) = "@Nota"
        SqlParams.ParametersName(24) = "@CodOmaggio"
        SqlParams.ParametersName(25) = "@TimeStampCol"
        ReDim SqlParams.ParametersValue(25)
        SqlParams.ParametersValue(0) = Item.IDDocVendTestata
        SqlParams.ParametersValue(1) = Item.NumRiga
        ' Enum codes go as their digit strings, e.g. Tipo.Valorizzata becomes "2".
        SqlParams.ParametersValue(2) = Item.CodTipo.ToString("D")
        SqlParams.ParametersValue(3) = Item.IDArt
        SqlParams.ParametersValue(4) = Item.IDLotto
        SqlParams.ParametersValue(5) = Item.Descrizione
        SqlParams.ParametersValue(6) = Item.CodAliquotaIVA
        SqlParams.ParametersValue(7) = Item.AliquotaIVA
        SqlParams.ParametersValue(8) = Item.Prezzo
        SqlParams.ParametersValue(9) = Item.ScontoVal
        SqlParams.ParametersValue(10) = Item.ScontoPerc
        SqlParams.ParametersValue(11) = Item.CostoAggVal
        SqlParams.ParametersValue(12) = Item.CostoAggPerc
        SqlParams.ParametersValue(13) = Item.PrezzoNetto
        SqlParams.ParametersValue(14) = Item.PezziImballo
        SqlParams.ParametersValue(15) = Item.IDUnitaMisura
        SqlParams.ParametersValue(16) = Item.Quantita
        SqlParams.ParametersValue(17) = Item.QtaMisura
        SqlParams.ParametersValue(18) = Item.Imponibile
        SqlParams.ParametersValue(19) = Item.Imposta
        SqlParams.ParametersValue(20) = Item.IDScontrino
        SqlParams.ParametersValue(21) = Item.IDDocVendTestataRif
        SqlParams.ParametersValue(22) = Item.NumRigaRif
        SqlParams.ParametersValue(23) = Item.Nota
        SqlParams.ParametersValue(24) = Item.TipoOmaggio.ToString("D")
        ' Nothing is sent for the row version slot; the value read from TimeStampFieldValue after
        ' execution becomes Item.TimeStamp.
        SqlParams.ParametersValue(25) = Nothing

        Dim Db As New MSSqlServer
        Db.ExecStoredProcedure(SqlParams, _DBConn, MSSqlServer.ReturnValueType.None)
        ' {4:#,##0.000} shows 1234.5 as 1,234.500 under a culture with comma grouping and a
        ' decimal point.
        WriteLog(LevelType.Debug, LoggerType.Database, String.Format("Save riga DocVend IDDocVendTestata:{0} NumRiga:{1} IDArt:{2} Quantita:{3} QtaMisura:{4:#,##0.000} PrezzoNetto:{5:#,##0.000} IDScontrino:{6}", Item.IDDocVendTestata, Item.NumRiga, Item.IDArt, Item.Quantita, Item.QtaMisura, Item.PrezzoNetto, Item.IDScontrino))
        Item.TimeStamp = SqlParams.TimeStampFieldValue
    End Sub
    ''' <summary>
    ''' Updates a line through uspUpdDocVendRighe with the same values as AddItem plus the row
    ''' version the caller last read or saved. Afterwards Item.TimeStamp holds the value read back,
    ''' so successive updates must reuse the same variable passed ByRef.
    ''' </summary>
    Public Sub [UpdItem](ByRef Item As DocVendRiga)
        Dim SqlParams As New StoredProcedureProperty("uspUpdDocVendRighe", "@TimeStampCol")

        ' 27 slots: AddItem's 26 plus @OriginalTimeStampCol at index 25, which moves @TimeStampCol
        ' to 26.
        ReDim SqlParams.ParametersName(26)
        SqlParams.ParametersName(0) = "@IDDocVendTestata"
        SqlParams.ParametersName(1) = "@NumRiga"
        SqlParams.ParametersName(2) = "@CodTipo"
        SqlParams.ParametersName(3) = "@IDArt"
        SqlParams.ParametersName(4) = "@IDLotto"
        SqlParams.ParametersName(5) = "@Descrizione"
        SqlParams.ParametersName(6) = "@CodAliquotaIVA"
        SqlParams.ParametersName(7) = "@AliquotaIVA"
        SqlParams.ParametersName(8) = "@Prezzo"
        SqlParams.ParametersName(9) = "@ScontoVal"
        SqlParams.ParametersName(10) = "@ScontoPerc"
        SqlParams.ParametersName(11) = "@CostoAggVal"
        SqlParams.ParametersName(12) = "@CostoAggPerc"
        SqlParams.ParametersName(13) = "@PrezzoNetto"
        SqlParams.ParametersName(14) = "@PezziImballo"
        SqlParams.ParametersName(15) = "@IDUnitaMisura"
        SqlParams.ParametersName(16) = "@Quantita"
        SqlParams.ParametersName(17) = "@QtaMisura"
        SqlParams.ParametersName(18) = "@Imponibile"
        SqlParams.ParametersName(19) = "@Imposta"
        SqlParams.ParametersName(20) = "@IDScontrino"
        SqlParams.ParametersName(21) = "@IDDocVendTestataRif"
        SqlParams.ParametersName(22) = "@NumRigaRif"
        SqlParams.ParametersName(23) = "@Nota"
        SqlParams.ParametersName(24) = "@CodOmaggio"
        SqlParams.ParametersName(25) = "@OriginalTimeStampCol"
        SqlParams.ParametersName(26) = "@TimeStampCol"
        ReDim SqlParams.ParametersValue(26)
        SqlParams.ParametersValue(0) = Item.IDDocVendTestata
        SqlParams.ParametersValue(1) = Item.NumRiga
        SqlParams.ParametersValue(2) = Item.CodTipo.ToString("D")
        SqlParams.ParametersValue(3) = Item.IDArt
        SqlParams.ParametersValue(4) = Item.IDLotto
        SqlParams.ParametersValue(5) = Item.Descrizione
        SqlParams.ParametersValue(6) = Item.CodAliquotaIVA
        SqlParams.ParametersValue(7) = Item.AliquotaIVA
        SqlParams.ParametersValue(8) = Item.Prezzo
        SqlParams.ParametersValue(9) = Item.ScontoVal
        SqlParams.ParametersValue(10) = Item.ScontoPerc
        SqlParams.ParametersValue(11) = Item.CostoAggVal
        SqlParams.ParametersValue(12) = Item.CostoAggPerc
        SqlParams.ParametersValue(13) = Item.PrezzoNetto
        SqlParams.ParametersValue(14) = Item.PezziImballo
        SqlParams.ParametersValue(15) = Item.IDUnitaMisura
        SqlParams.ParametersValue(16) = Item.Quantita
        SqlParams.ParametersValue(17) = Item.QtaMisura
        SqlParams.ParametersValue(18) = Item.Imponibile
        SqlParams.ParametersValue(19) = Item.Imposta
        SqlParams.ParametersValue(20) = Item.IDScontrino
        SqlParams.ParametersValue(21) = Item.IDDocVendTestataRif
        SqlParams.ParametersValue(22) = Item.NumRigaRif
        SqlParams.ParametersValue(23) = Item.Nota
        SqlParams.ParametersValue(24) = Item.TipoOmaggio.ToString("D")
        ' The version last loaded or saved for this line; an item that only went through
        ' SetDefault sends Nothing here.
        SqlParams.ParametersValue(25) = Item.TimeStamp
        SqlParams.ParametersValue(26) = Nothing

        Dim Db As New MSSqlServer
        Db.ExecStoredProcedure(SqlParams, _DBConn, MSSqlServer.ReturnValueType.None)
        WriteLog(LevelType.Debug, LoggerType.Database, String.Format("Save riga DocVend IDDocVendTestata:{0} NumRiga:{1} IDArt:{2} Quantita:{3} QtaMisura:{4:#,##0.000} PrezzoNetto:{5:#,##0.000}", Item.IDDocVendTestata, Item.NumRiga, Item.IDArt, Item.Quantita, Item.QtaMisura, Item.PrezzoNetto))
        Item.TimeStamp = SqlParams.TimeStampFieldValue
    End Sub
    ''' <summary>
    ''' Deletes one line by header ID and line number through uspDelDocVendRighe, passing the held
    ''' row version; ByVal is enough because nothing is read back.
    ''' </summary>
    Public Sub [DelItem](ByVal Item As DocVendRiga)
        Dim SqlParams As New StoredProcedureProperty("uspDelDocVendRighe")
        ReDim SqlParams.ParametersName(2)
        SqlParams.ParametersName(0) = "@IDDocVendTestata"
        SqlParams.ParametersName(1) = "@NumRiga"
        SqlParams.ParametersName(2) = "@TimeStampCol"
        ReDim SqlParams.ParametersValue(2)
        SqlParams.ParametersValue(0) = Item.IDDocVendTestata
        SqlParams.ParametersValue(1) = Item.NumRiga
        SqlParams.ParametersValue(2) = Item.TimeStamp

        Dim Db As New MSSqlServer
        Db.ExecStoredProcedure(SqlParams, _DBConn, MSSqlServer.ReturnValueType.None)
        WriteLog(LevelType.Debug, LoggerType.Database, String.Format("Delete riga DocVend Num:{0} DocAcq ID:{1}", Item.NumRiga, Item.IDDocVendTestata))
    End Sub

    ''' <summary>
    ''' Reads one line from the view by header ID and line number. With no match the SetDefault
    ''' values come back, so IDDocVendTestata and NumRiga of -1 signal a miss. CodArt is the only
    ''' extra field filled; lot data and CodTipoVendArt keep their defaults.
    ''' </summary>
    Public Function GetItem(ByVal IDDocVendTestata As Long, ByVal NumRiga As Integer) As DocVendRiga
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE IDDocVendTestata = {1} AND NumRiga = {2}", ViewName, IDDocVendTestata, NumRiga)
        Dim Db As New MSSqlServer

        ' CommandBehavior.SingleResult limits the reader to the query's first result set; only one
        ' row is read from it.
        Dim dr As SqlDataReader = Db.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult)
        Dim Item As New DocVendRiga
        Item.SetDefault()
        Try
            If dr.Read Then
                Item.IDDocVendTestata = dr(TableField_IDDocVendTestata)
                Item.NumRiga = dr(TableField_NumRiga)
                Item.CodTipo = dr(TableField_CodTipo)
                Item.IDArt = dr(TableField_IDArt)
                Item.IDLotto = dr(TableField_IDLotto)
                ' Text columns use ToString, which turns a database null into an empty string.
                Item.Descrizione = dr("Descrizione").ToString
                Item.CodAliquotaIVA = dr(TableField_CodAliquotaIVA).ToString
                Item.AliquotaIVA = dr(TableField_AliquotaIVA)
                Item.Prezzo = dr("Prezzo")
                Item.ScontoVal = dr(TableField_ScontoVal)
                Item.ScontoPerc = dr(TableField_ScontoPerc).ToString
                Item.CostoAggVal = dr(TableField_CostoAggVal)
                Item.CostoAggPerc = dr(TableField_CostoAggPerc)
                Item.PrezzoNetto = dr(TableField_PrezzoNetto)
                Item.PezziImballo = dr(TableField_PezziImballo)
                Item.IDUnitaMisura = dr(TableField_IDUnitaMisura)
                Item.Quantita = dr(TableField_Quantita)
                Item.QtaMisura = dr(TableField_QtaMisura)
                Item.Imponibile = dr("Imponibile")
                Item.Imposta = dr("Imposta")
                Item.IDScontrino = dr(TableField_IDScontrino)
                Item.IDDocVendTestataRif = dr(TableField_IDDocVendTestataRif)
                Item.NumRigaRif = dr(TableField_NumRigaRif)
                Item.Nota = dr("Nota").ToString
                Item.TipoOmaggio = dr(TableField_CodOmaggio)
                Item.TimeStamp = dr(TableField_TimeStampCol)
                Item.CodArt = dr(TableField_CodArt).ToString
            End If
        Finally
            ' Finally closes the reader even when a conversion throws; by default a SqlConnection
            ' allows one open reader at a time, so later commands on _DBConn depend on this.
            dr.Close()
        End Try

        Return Item
    End Function
    ''' <summary>
    ''' Returns lines from the view as a DataTable. Filter and Sort are appended as written after
    ''' WHERE and ORDER BY, so they must be SQL over view column names. E.g. Fields
    ''' {"NumRiga","CodArt"}, Filter "IDDocVendTestata = 5", Sort "NumRiga" gives SELECT
    ''' NumRiga,CodArt FROM viewDocVendRighe WHERE IDDocVendTestata = 5 ORDER BY NumRiga.
    ''' </summary>
    Public Function [ItemList](Optional ByVal Fields() As String = Nothing,
                               Optional ByVal Filter As String = Nothing,
                               Optional ByVal Sort As String = Nothing) As DataTable

        Dim strSQL As String = "SELECT {0} FROM {1}"
        ' A missing or empty Fields array selects every view column.
        If (Fields Is Nothing) OrElse (Fields.Length.Equals(0)) Then
            strSQL = String.Format(strSQL, "*", ViewName)
        Else
            strSQL = String.Format(strSQL, String.Join(",", Fields), ViewName)
        End If
        ' Trim is used only for the blank test; a non-blank Filter is appended untrimmed, and
        ' whitespace-only strings count as absent.
        If (Filter IsNot Nothing) AndAlso (Not Filter.Trim.Equals(String.Empty)) Then
            strSQL = String.Concat(strSQL, " WHERE ", Filter)
        End If
        If (Sort IsNot Nothing) AndAlso (Not Sort.Trim.Equals(String.Empty)) Then
            strSQL = String.Concat(strSQL, " ORDER BY ", Sort)
        End If

        Dim Db As New MSSqlServer
        ' The header ID and line number, which together identify a line, are passed along with the
        ' query.
        Dim dt As DataTable = Db.GetDataTable(strSQL, _DBConn, {TableField_IDDocVendTestata, TableField_NumRiga})
        ' Named after the table even though the data comes from the view.
        dt.TableName = TableName
        Return dt

    End Function


    ''' <summary>
    ''' OK is 0; each other value names the first check that failed.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        UnitaMisuraObbligatoria
        QuantitaValoreErrata
        AliquotaIVAErrata
        QtaMisuraValoreErrato
    End Enum
    ''' <summary>
    ''' Checks run in a fixed order and the first failure is returned, so Quantita 0 with
    ''' IDUnitaMisura -1 reports QuantitaValoreErrata. Any non-zero quantity passes, negative
    ''' included. QtaMisura is checked only when the caller asks for it. The item is not modified.
    ''' </summary>
    Public Function CheckItem(ByRef Item As DocVendRiga, Optional ByVal QtaMisuraReguired As Boolean = False) As CheckItemResult
        ' Quantità da 0
        If Item.Quantita.Equals(0D) Then Return CheckItemResult.QuantitaValoreErrata
        If Item.IDUnitaMisura.Equals(-1) Then Return CheckItemResult.UnitaMisuraObbligatoria
        If Item.AliquotaIVA.Equals(-1D) Then Return CheckItemResult.AliquotaIVAErrata
        If QtaMisuraReguired AndAlso (Item.QtaMisura.Equals(0D)) Then Return CheckItemResult.QtaMisuraValoreErrato

        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Copies a line into a grid DataRow that has the view's columns, computing the derived columns
    ''' the view would otherwise supply. The row object is edited in place.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As DocVendRiga, ByRef ItemRow As DataRow, ByRef UnitaMisura As DataTable)
        ItemRow(DocVendRighe.TableField_IDDocVendTestata) = Item.IDDocVendTestata
        ItemRow(DocVendRighe.TableField_NumRiga) = Item.NumRiga
        ItemRow(DocVendRighe.TableField_CodTipo) = Item.CodTipo
        ItemRow(DocVendRighe.TableField_IDArt) = Item.IDArt
        ItemRow(DocVendRighe.TableField_IDLotto) = Item.IDLotto
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow(DocVendRighe.TableField_CodAliquotaIVA) = Item.CodAliquotaIVA
        ItemRow(DocVendRighe.TableField_AliquotaIVA) = Item.AliquotaIVA
        ItemRow("Prezzo") = Item.Prezzo
        ItemRow(DocVendRighe.TableField_ScontoVal) = Item.ScontoVal
        ItemRow(DocVendRighe.TableField_ScontoPerc) = Item.ScontoPerc
        ItemRow(DocVendRighe.TableField_CostoAggVal) = Item.CostoAggVal
        ItemRow(DocVendRighe.TableField_CostoAggPerc) = Item.CostoAggPerc
        ItemRow(DocVendRighe.TableField_PrezzoNetto) = Item.PrezzoNetto
        ' A zero package count is written as 1, matching the SetDefault value of one piece per
        ' package.
        If Item.PezziImballo = 0 Then
            ItemRow(DocVendRighe.TableField_PezziImballo) = 1
        Else
            ItemRow(DocVendRighe.TableField_PezziImballo) = Item.PezziImballo
        End If
        ItemRow(DocVendRighe.TableField_IDUnitaMisura) = Item.IDUnitaMisura
        ItemRow(DocVendRighe.TableField_Quantita) = Item.Quantita
        ItemRow(DocVendRighe.TableField_QtaMisura) = Item.QtaMisura
        ItemRow("Imponibile") = Item.Imponibile
        ItemRow("Imposta") = Item.Imposta
        ItemRow(DocVendRighe.TableField_IDScontrino) = Item.IDScontrino
        ItemRow(DocVendRighe.TableField_IDDocVendTestataRif) = Item.IDDocVendTestataRif
        ItemRow(DocVendRighe.TableField_NumRigaRif) = Item.NumRigaRif
        ItemRow("Nota") = Item.Nota
        ' ToString("D") gives e.g. "1" for Omaggio, which Short.Parse turns into the Short 1.
        ItemRow(DocVendRighe.TableField_CodOmaggio) = Short.Parse(Item.TipoOmaggio.ToString("D"))
        ' With no unit chosen, the unit columns get empty text and False instead of a lookup.
        If Item.IDUnitaMisura.Equals(-1) Then
            ItemRow(DocVendRighe.TableField_SiglaUnitaMisura) = String.Empty
            ItemRow(DocVendRighe.TableField_UnitaMisuraFLImballo) = False
        Else
            Dim UnitaRow As DataRow
            ' Rows.Find requires UnitaMisura to have a primary key on the unit ID; the found row
            ' supplies the Sigla and FLImballo columns.
            UnitaRow = UnitaMisura.Rows.Find(Item.IDUnitaMisura)
            ItemRow(DocVendRighe.TableField_SiglaUnitaMisura) = UnitaRow("Sigla").ToString
            ItemRow(DocVendRighe.TableField_UnitaMisuraFLImballo) = CType(UnitaRow("FLImballo"), Boolean)
            UnitaRow = Nothing
        End If
        ItemRow(DocVendRighe.TableField_CodArt) = Item.CodArt
        ItemRow(DocVendRighe.TableField_CodTipoVendArt) = Item.CodTipoVendArt
        ' Totale is taxable plus tax, e.g. 100 + 22 gives 122.
        ItemRow("Totale") = Item.Imponibile + Item.Imposta
        ItemRow("Lotto") = Item.Lotto
        ' CodTipoLotto goes in as its digit string while CodOmaggio goes in as a Short; the
        ' DataTable column type decides how each is stored.
        ItemRow(DocVendRighe.TableField_CodTipoLotto) = Item.CodTipoLotto.ToString("D")
        ItemRow(DocVendRighe.TableField_DataLotto) = Item.DataLotto
        ItemRow(DocVendRighe.TableField_DataScadenzaLotto) = Item.DataScadenzaLotto
    End Sub
    ''' <summary>
    ''' Inverse of Item2DataRow: rebuilds a line from a grid row, starting from SetDefault. The
    ''' header ID comes from the argument, not the row, and is -1 when omitted, so the caller
    ''' decides which header the line belongs to.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDDocVendTestata As Long = -1) As DocVendRiga
        Dim Item As New DocVendRiga
        Item.SetDefault()
        Item.IDDocVendTestata = IDDocVendTestata
        ' Columns without a null test are read directly, so the row must hold values for them.
        Item.NumRiga = ItemRow(DocVendRighe.TableField_NumRiga)
        Item.CodTipo = ItemRow(DocVendRighe.TableField_CodTipo)
        Item.IDArt = ItemRow(DocVendRighe.TableField_IDArt)
        ' Nullable columns are copied only when the row holds a value; IDLotto, PezziImballo,
        ' CodOmaggio and the lot columns follow this pattern, and otherwise keep the SetDefault
        ' value.
        If ItemRow(DocVendRighe.TableField_IDLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(DocVendRighe.TableField_IDLotto)) Then Item.IDLotto = ItemRow(DocVendRighe.TableField_IDLotto)
        Item.Descrizione = ItemRow("Descrizione").ToString
        Item.CodAliquotaIVA = ItemRow(DocVendRighe.TableField_CodAliquotaIVA).ToString
        Item.AliquotaIVA = ItemRow(DocVendRighe.TableField_AliquotaIVA)
        Item.Prezzo = ItemRow("Prezzo")
        Item.ScontoVal = ItemRow(DocVendRighe.TableField_ScontoVal)
        Item.ScontoPerc = ItemRow(DocVendRighe.TableField_ScontoPerc).ToString
        Item.CostoAggVal = ItemRow(DocVendRighe.TableField_CostoAggVal)
        Item.CostoAggPerc = ItemRow(DocVendRighe.TableField_CostoAggPerc)
        Item.PrezzoNetto = ItemRow(DocVendRighe.TableField_PrezzoNetto)
        If ItemRow(DocVendRighe.TableField_PezziImballo) IsNot Nothing AndAlso Not IsDBNull(ItemRow(DocVendRighe.TableField_PezziImballo)) Then Item.PezziImballo = ItemRow(DocVendRighe.TableField_PezziImballo)
        Item.IDUnitaMisura = ItemRow(DocVendRighe.TableField_IDUnitaMisura)
        Item.Quantita = ItemRow(DocVendRighe.TableField_Quantita)
        Item.QtaMisura = ItemRow(DocVendRighe.TableField_QtaMisura)
        Item.Imponibile = ItemRow("Imponibile")
        Item.Imposta = ItemRow("Imposta")
        Item.IDScontrino = CInt(ItemRow(DocVendRighe.TableField_IDScontrino))
        Item.IDDocVendTestataRif = ItemRow(DocVendRighe.TableField_IDDocVendTestataRif)
        Item.NumRigaRif = ItemRow(DocVendRighe.TableField_NumRigaRif)
        Item.Nota = ItemRow("Nota").ToString
        If ItemRow(DocVendRighe.TableField_CodOmaggio) IsNot Nothing AndAlso Not IsDBNull(ItemRow(DocVendRighe.TableField_CodOmaggio)) Then Item.TipoOmaggio = CType(ItemRow(DocVendRighe.TableField_CodOmaggio), DocVendRighe.TipoOmaggio)
        ' The row version travels in the grid row so that a later UpdItem or DelItem can send it
        ' back.
        Item.TimeStamp = ItemRow(DocVendRighe.TableField_TimeStampCol)
        Item.CodArt = ItemRow(DocVendRighe.TableField_CodArt).ToString
        Item.CodTipoVendArt = ItemRow(DocVendRighe.TableField_CodTipoVendArt)
        ' The lot code is trimmed of surrounding spaces.
        If ItemRow("Lotto") IsNot Nothing AndAlso Not IsDBNull(ItemRow("Lotto")) Then Item.Lotto = ItemRow("Lotto").ToString.Trim
        If ItemRow(DocVendRighe.TableField_CodTipoLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(DocVendRighe.TableField_CodTipoLotto)) Then Item.CodTipoLotto = ItemRow(DocVendRighe.TableField_CodTipoLotto)
        If ItemRow(DocVendRighe.TableField_DataLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(DocVendRighe.TableField_DataLotto)) Then Item.DataLotto = ItemRow(DocVendRighe.TableField_DataLotto)
        If ItemRow(DocVendRighe.TableField_DataScadenzaLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(DocVendRighe.TableField_DataScadenzaLotto)) Then Item.DataScadenzaLotto = ItemRow(DocVendRighe.TableField_DataScadenzaLotto)
        Return Item
    End Function

    ''' <summary>
    ''' Deletes all lines of a header with one DELETE on the table, without a stored procedure or
    ''' row-version check, so the lines' TimeStamp values play no part. A header with no lines
    ''' affects no rows.
    ''' </summary>
    Public Sub ClearAllRows(IDDocVendTestata As Long)
        Dim strCmd As String = String.Format("DELETE FROM {0} WHERE IDDocVendTestata = {1}", TableName, IDDocVendTestata)
        Dim db As New MSSqlServer
        db.ExecuteNonQuery(strCmd, _DBConn)
    End Sub

#End Region

    ''' <summary>
    ''' Opens the connection at once; every method of this instance uses it until Dispose closes it.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParameters)
        _DBParams = DBParams
        Dim Db As New MSSqlServer
        _DBConn = Db.OpenDBConn(DBParams)
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue stops a second Dispose call from touching the connection again.
        If Not Me.disposedValue Then
            If disposing Then
                ' The connection is closed and released only when its state is Open; in any other
                ' state it is left as it is.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        ' Set even when called with disposing False, so later calls do nothing.
        Me.disposedValue = True
    End Sub


    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' No finalizer is declared in this class, so the call matters only for a derived class
        ' that adds one.
        GC.SuppressFinalize(Me)
    End Sub


#End Region

End Class
