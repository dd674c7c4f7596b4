Imports System.Data.SqlClient
Imports TPCommonDB
Imports TPCommonDB.MSSqlServer
Imports TPAnag.Articoli

''' <summary>
''' Wraps one SqlConnection, opened in the constructor and shared by every query and
''' stored-procedure call below, so an instance must be disposed to close it; reads use the view,
''' Count uses the table, and writes call stored procedures.
''' </summary>
Public Class ScontriniDettaglio : Implements IDisposable
    ''' <summary>
    ''' Owned by this instance: it is set once in New and released only in Dispose(True).
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    Public Const TableName As String = "ScontrinoDettaglio"
    Public Const ViewName As String = "viewScontrinoDettaglio"

    ''' <summary>
    ''' AddItem and UpdItem build each stored-procedure parameter as "@" plus one of these names, so
    ''' renaming a constant also renames the parameter sent to the procedure.
    ''' </summary>
    Public Const TableField_ID As String = "IDScontrinoDettaglio"
    Public Const TableField_IDScontrino As String = "IDScontrino"
    Public Const TableField_NumRiga As String = "NumRiga"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Importo As String = "Importo"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
    Public Const TableField_Quantita As String = "Quantita"
    Public Const TableField_Peso As String = "Peso"
    Public Const TableField_IDRepartoCassa As String = "IDRepartoCassa"
    Public Const TableField_IDRepStatPV As String = "IDRepStatPV"
    Public Const TableField_CodTipoInput As String = "CodTipoInput"
    Public Const TableField_CodTipoPrezzo As String = "CodTipoPrezzo"
    Public Const TableField_CodTipoOfferta As String = "CodTipoOfferta"
    Public Const TableField_FLOffertaFid As String = "FLOffertaFid"
    Public Const TableField_Punti As String = "Punti"
    Public Const TableField_IDRaccoltaFid As String = "IDRaccoltaFid"
    Public Const TableField_FLFidelityImported As String = "FLFidelityImported"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const TableField_DataInserimento As String = "DataInserimento"
    Public Const TableField_DataModifica As String = "DataModifica"

    ''' <summary>
    ''' These columns are not among the parameters that AddItem or UpdItem send, so they are only
    ''' read, through GetItem's view query or ItemList.
    ''' </summary>
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_CodRepartoCassa As String = "CodRepartoCassa"
    Public Const TableField_DescrRepartoCassa As String = "DescrRepartoCassa"
    Public Const TableField_CodRaccoltaFidelity As String = "CodRaccoltaFidelity"
    Public Const TableField_DescrStato As String = "DescrStato"
    Public Const TableField_DescrTipo As String = "DescrTipo"

    Public Const TableField_CodTender As String = "CodTender"

    ''' <summary>
    ''' The captions built with vbCrLf split a header over two lines; for example, "Aliquota"
    ''' appears above "I.V.A.".
    ''' </summary>
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_Importo As String = "Importo"
    Public Const CaptionField_AliquotaIVA As String = "Aliquota" & vbCrLf & "I.V.A."
    Public Const CaptionField_Quantita As String = "Q.tà"
    Public Const CaptionField_Peso As String = "Peso"
    Public Const CaptionField_CodRepartoCassa As String = "Cod. Reparto" & vbCrLf & "Cassa"
    Public Const CaptionField_DescrRepartoCassa As String = "Descr. Reparto" & vbCrLf & "Cassa"
    Public Const CaptionField_CodRaccoltaFidelity As String = "Raccolta" & vbCrLf & "Fidelity"
    Public Const CaptionField_DescrStato As String = "Stato"
    Public Const CaptionField_DescrTipo As String = "Tipo"

    ''' <summary>
    ''' Espone la struttura dati del database per lo scontrino
    ''' </summary>
    Public Function GetTableSchema() As DataTable
        ' Reads the schema of ViewName, not TableName, so it describes the same columns ItemList
        ' returns when Fields is left empty.
        Dim DBO As New MSSqlServer
        Return DBO.GetTableSchema(ViewName, _DBConn)
    End Function

    ''' <summary>
    ''' Holds one row in memory. The enum fields hold the codes that AddItem and UpdItem send as
    ''' numeric strings, and TimeStamp carries the value read back after each write.
    ''' </summary>
    Public Structure ScontrinoDettaglio
        Public ID As Long
        Public IDScontrino As Long
        Public NumRiga As Integer
        Public CodTipo As Tipo
        Public CodStato As Stato
        Public Codice As String
        Public Descrizione As String
        Public Importo As Decimal
        Public AliquotaIVA As Decimal
        Public Quantita As Integer
        Public Peso As Decimal
        Public IDRepartoCassa As Integer
        Public IDRepStatPV As Long
        Public CodTipoInput As TipoInput
        Public CodTipoPrezzo As TipoPrezzo
        Public CodTipoOfferta As OfferteDettaglio.Tipo
        Public IsOffertaFid As Boolean
        Public Punti As Integer
        Public IDRaccoltaFid As Integer
        Public FLFidelityImported As Boolean
        Public TimeStamp As Object
        ''' <summary>
        ''' The -1 IDs mark a row that has not been saved. GetItem returns these defaults unchanged
        ''' when no row matches, so callers can test for ID = -1.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDScontrino = -1
            NumRiga = 0
            CodTipo = Tipo.Vendita
            CodStato = Stato.Valido
            Codice = String.Empty
            Descrizione = String.Empty
            Importo = 0
            AliquotaIVA = 0
            Quantita = 0
            Peso = 0
            IDRepartoCassa = -1
            IDRepStatPV = -1
            CodTipoInput = TipoInput.Scanner
            CodTipoPrezzo = TipoPrezzo.Manuale
            CodTipoOfferta = OfferteDettaglio.Tipo.Nessuno
            IsOffertaFid = False
            Punti = 0
            IDRaccoltaFid = -1
            FLFidelityImported = False
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Backed by Short. Writes send ToString("D"), so Reso goes out as "2", not "Reso".
    ''' </summary>
    Public Enum Tipo As Short
        Vendita = 1
        Reso = 2
        Offerta = 3
        Premio_RitiroImmediato = 4
        Premio_Prenotazione = 5
        Premio_RitiroPrenotazione = 6
        Tender = 7
        ScontoSubTotDaVentilare = 998
        InfoChiusuraSerale = 999
    End Enum
    Public Enum Stato As Short
        Valido = 1
        Annullato = 2
        Storno = 3
        Sospeso = 4
    End Enum
    Public Enum TipoInput
        Nessuno = 0
        Scanner = 1
        Tastiera = 2
    End Enum
    Public Enum TipoPrezzo As Short
        Nessuno = 0
        Automatico = 1  ' Tipo automatico, per distinguere da inserimento importo manuale
        Manuale = 2     ' quest'ultimo è il default per gli importi
    End Enum
    Public Enum TipoTender As Short
        Contanti = 1
        Assegni = 2
        CartaCredito = 3
        BuoniPasto = 4
        Bancomat = 5
        Credito = 6
        Rientri = 254
    End Enum

    ''' <summary>
    ''' Restituisce una riga specifica del movimento
    ''' </summary>
    Public Function GetItem(ByVal IDScontrinoDettaglio As Long) As ScontrinoDettaglio
        ' The ID is formatted straight into the text; for example, 42 gives "SELECT * FROM
        ' viewScontrinoDettaglio WHERE IDScontrinoDettaglio = 42".
        Dim SQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", ViewName, TableField_ID, IDScontrinoDettaglio)
        Dim DBO As New MSSqlServer
        Dim rec As SqlDataReader
        Dim scdt As New ScontrinoDettaglio
        ' The reader is opened before SetDefault and the Try block, so the Finally below covers
        ' only the field reads, not the open itself.
        rec = DBO.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult)

        ' Inizializza la variabile di ritorno
        scdt.SetDefault()

        Try
            ' Only the first row is read; a missing ID leaves every field at its SetDefault value.
            If rec.Read Then
                scdt.ID = rec(TableField_ID)
                scdt.IDScontrino = rec(TableField_IDScontrino)
                scdt.NumRiga = rec(TableField_NumRiga)
                scdt.CodTipo = CType(rec(TableField_CodTipo), Tipo)
                scdt.CodStato = rec(TableField_CodStato)
                scdt.Codice = rec(TableField_Codice).ToString
                scdt.Descrizione = rec(TableField_Descrizione).ToString
                scdt.Importo = rec(TableField_Importo)
                scdt.AliquotaIVA = rec(TableField_AliquotaIVA)
                scdt.Quantita = rec(TableField_Quantita)
                scdt.Peso = rec(TableField_Peso)
                scdt.IDRepartoCassa = rec(TableField_IDRepartoCassa)
                scdt.IDRepStatPV = CType(rec(TableField_IDRepStatPV), Long)
                scdt.CodTipoInput = CType(rec(TableField_CodTipoInput), TipoInput)
                scdt.CodTipoPrezzo = CType(rec(TableField_CodTipoPrezzo), TipoPrezzo)
                scdt.CodTipoOfferta = CType(rec(TableField_CodTipoOfferta), OfferteDettaglio.Tipo)
                scdt.IsOffertaFid = CType(rec(TableField_FLOffertaFid), Boolean)
                scdt.Punti = CType(rec(TableField_Punti), Integer)
                scdt.IDRaccoltaFid = CType(rec(TableField_IDRaccoltaFid), Integer)
                scdt.FLFidelityImported = CType(rec(TableField_FLFidelityImported), Boolean)
                ' TimeStamp is kept as the object the reader returned, so it can be passed back
                ' unchanged to UpdItem and DelItem.
                scdt.TimeStamp = rec(TableField_TimeStampCol)
            End If
        Finally
            ' Closing in Finally means a failed field conversion does not leave the reader open on
            ' the shared connection.
            rec.Close()
        End Try

        Return scdt
    End Function

    ''' <summary>
    ''' Item is ByRef because the generated ID and TimeStamp are written back into the caller's
    ''' structure after the insert.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ScontrinoDettaglio)
        Dim DBO As New MSSqlServer
        ' The second and third arguments name the parameters whose values are read back afterwards
        ' through TimeStampFieldValue and IDFieldValue.
        Dim SPP As New StoredProcedureProperty("uspInsScontrinoDettaglio", "@" & TableField_TimeStampCol, "@" & TableField_ID)
        ' Names and values are matched by position, and both arrays have 21 entries. Adding a
        ' field to one list without the other shifts every later parameter onto the wrong value.
        SPP.ParametersName = {"@" & TableField_IDScontrino,
                              "@" & TableField_NumRiga,
                              "@" & TableField_CodTipo,
                              "@" & TableField_CodStato,
                              "@" & TableField_Codice,
                              "@" & TableField_Descrizione,
                              "@" & TableField_Importo,
                              "@" & TableField_AliquotaIVA,
                              "@" & TableField_Quantita,
                              "@" & TableField_Peso,
                              "@" & TableField_IDRepartoCassa,
                              "@" & TableField_IDRepStatPV,
                              "@" & TableField_CodTipoInput,
                              "@" & TableField_CodTipoPrezzo,
                              "@" & TableField_CodTipoOfferta,
                              "@" & TableField_FLOffertaFid,
                              "@" & TableField_Punti,
                              "@" & TableField_IDRaccoltaFid,
                              "@" & TableField_FLFidelityImported,
                              "@" & TableField_TimeStampCol,
                              "@" & TableField_ID}

        ' Nothing and 1L fill the TimeStamp and ID slots, whose results are read back after the
        ' call; Item.ID and Item.TimeStamp are not sent.
        SPP.ParametersValue = {Item.IDScontrino, _
                                Item.NumRiga, _
                                Item.CodTipo.ToString("D"), _
                                Item.CodStato.ToString("D"), _
                                Item.Codice, _
                                Item.Descrizione, _
                                Item.Importo, _
                                Item.AliquotaIVA, _
                                Item.Quantita, _
                                Item.Peso, _
                                Item.IDRepartoCassa, _
                                Item.IDRepStatPV, _
                                Item.CodTipoInput.ToString("D"), _
                                Item.CodTipoPrezzo.ToString("D"), _
                                Item.CodTipoOfferta.ToString("D"), _
                                Item.IsOffertaFid, _
                                Item.Punti, _
                                Item.IDRaccoltaFid, _
                                Item.FLFidelityImported, _
                                Nothing, _
                                1L
                              }
        DBO.ExecStoredProcedure(SPP, _DBConn)

        ' Storing the new ID and TimeStamp lets the same structure go straight to UpdItem or
        ' DelItem without a GetItem in between.
        Item.ID = CType(SPP.IDFieldValue, Integer)
        Item.TimeStamp = SPP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Item should come from GetItem or AddItem, so that its ID and TimeStamp match the stored row.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As ScontrinoDettaglio)
        Dim DBO As New MSSqlServer
        Dim SPP As New StoredProcedureProperty("uspUpdScontrinoDettaglio", "@" & TableField_TimeStampCol)
        ' Both arrays have 22 positional entries: the current TimeStamp goes out as
        ' @OriginalTimeStampCol, and the final slot, @TimeStampCol, is sent as Nothing and read
        ' back afterwards.
        SPP.ParametersName = {"@" & TableField_ID,
                              "@" & TableField_IDScontrino,
                              "@" & TableField_NumRiga,
                              "@" & TableField_CodTipo,
                              "@" & TableField_CodStato,
                              "@" & TableField_Codice,
                              "@" & TableField_Descrizione,
                              "@" & TableField_Importo,
                              "@" & TableField_AliquotaIVA,
                              "@" & TableField_Quantita,
                              "@" & TableField_Peso,
                              "@" & TableField_IDRepartoCassa,
                              "@" & TableField_IDRepStatPV,
                              "@" & TableField_CodTipoInput,
                              "@" & TableField_CodTipoPrezzo,
                              "@" & TableField_CodTipoOfferta,
                              "@" & TableField_FLOffertaFid,
                              "@" & TableField_Punti,
                              "@" & TableField_IDRaccoltaFid,
                              "@" & TableField_FLFidelityImported,
                              "@Original" & TableField_TimeStampCol,
                              "@" & TableField_TimeStampCol}

        SPP.ParametersValue = {Item.ID, _
                               Item.IDScontrino, _
                               Item.NumRiga, _
                               Item.CodTipo.ToString("D"), _
                               Item.CodStato.ToString("D"), _
                               Item.Codice, _
                               Item.Descrizione, _
                               Item.Importo, _
                               Item.AliquotaIVA, _
                               Item.Quantita, _
                               Item.Peso, _
                               Item.IDRepartoCassa, _
                               Item.IDRepStatPV, _
                               Item.CodTipoInput.ToString("D"), _
                               Item.CodTipoPrezzo.ToString("D"), _
                               Item.CodTipoOfferta.ToString("D"), _
                               Item.IsOffertaFid, _
                               Item.Punti, _
                               Item.IDRaccoltaFid, _
                               Item.FLFidelityImported, _
                               Item.TimeStamp, _
                               Nothing}
        DBO.ExecStoredProcedure(SPP, _DBConn)

        ' Without this copy, a second UpdItem or a DelItem on the same structure would send the
        ' previous TimeStamp.
        Item.TimeStamp = SPP.TimeStampFieldValue

    End Sub
    ''' <summary>
    ''' Sends only ID and TimeStamp; Item is not changed, so its ID still holds the deleted row's
    ''' value afterwards.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ScontrinoDettaglio)
        Dim DBO As New MSSqlServer
        Dim SPP As New StoredProcedureProperty("uspDelDettaglioScontrino")

        SPP.ParametersName = {"@" & TableField_ID, "@" & TableField_TimeStampCol}
        SPP.ParametersValue = {Item.ID, Item.TimeStamp}

        DBO.ExecStoredProcedure(SPP, _DBConn)
    End Sub

    ''' <summary>
    ''' Filter is a raw SQL condition without the WHERE keyword, appended as is. For example,
    ''' Count("IDScontrino = 7") runs "SELECT COUNT(*) FROM ScontrinoDettaglio WHERE IDScontrino =
    ''' 7". An empty or whitespace filter counts every row. This method reads the table, while
    ''' ItemList reads the view.
    ''' </summary>
    Public Function Count(Optional Filter As String = Nothing) As Integer
        Dim SQL As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQL &= " WHERE " & Filter
        End If
        ' The scalar returned by ExecuteScalar is converted to Integer on return.
        Return New MSSqlServer().ExecuteScalar(SQL, _DBConn)
    End Function
    ''' <summary>
    ''' Fields are joined with commas and, like Filter and Sort, go into the SQL text unchanged. For
    ''' example, Fields {"Codice","Importo"}, Filter "IDScontrino = 5" and Sort "NumRiga" give
    ''' "SELECT Codice,Importo FROM viewScontrinoDettaglio WHERE IDScontrino = 5 ORDER BY NumRiga".
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim SQL As String = "SELECT {0} FROM {1}"

        ' Nothing and an empty array both select every column of the view.
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQL = String.Format(SQL, "*", ViewName)
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQL &= " WHERE " & Filter
        End If
        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQL &= " ORDER BY " & Sort
        End If

        Return New MSSqlServer().GetDataTable(SQL, _DBConn, {TableField_IDScontrino, TableField_NumRiga})
    End Function


    ''' <summary>
    ''' The connection opened here stays in use for the life of the object, and every method below
    ''' works on it.
    ''' </summary>
    Sub New(DBParams As DBParameters)
        Dim DBO As New MSSqlServer
        _DBConn = DBO.OpenDBConn(DBParams)
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' The connection is closed and released only when its State is Open. disposedValue is set in
    ''' every case, so a second call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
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
        ' Dispose(True) has already released the connection, so finalization is skipped.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
