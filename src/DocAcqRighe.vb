' Reads and writes document rows in SQL Server and converts them between the DocAcqRiga structure
' and DataRow objects. Each row is identified by IDDocAcqTestata plus NumRiga. One SqlConnection
' is opened either by the DBParameters constructor or by InitDBConn, every query on the object
' uses it, and Dispose closes it. Inserts, updates and deletes go through stored procedures, and
' the row timestamp returned by each save is written back into the structure so the next update or
' delete can send it. Reads use SELECT text on the view. ItemList adds expression columns for line
' amount, tax and cost including VAT, and CheckItem validates a row before saving.
Imports System.Data.SqlClient
Imports TPCommonDB
Imports TPCommonDB.MSSqlServer
Imports TPCommon
Imports TPAnag.Articoli
Imports TPDocumenti.DocAcqRighe

''' <summary>
''' One instance holds one open connection for its whole lifetime, so callers should wrap it in
''' Using or call Dispose to release that connection.
''' </summary>
Public Class DocAcqRighe
    Implements IDisposable

#Region "Definizione campi Tabella"
    ''' <summary>
    ''' Physical table name, used only by ClearAllRows and Count. Inserts, updates and deletes go
    ''' through stored procedures instead.
    ''' </summary>
    Public Const TableName As String = "DocAcqRighe"
    ''' <summary>
    ''' View read by GetItem and ItemList. It supplies columns such as CodArt and the lot columns,
    ''' which AddItem and UpdItem never send.
    ''' </summary>
    Public Const ViewName As String = "viewDocAcqRighe"

    ' --------------------- tabella DocAcqRighe
    Public Const TableField_IDDocAcqTestata As String = "IDDocAcqTestata"
    ''' <summary>
    ''' NumRiga and IDDocAcqTestata together address one row in GetItem and DelItem. ItemList passes
    ''' both to GetDataTable as the key columns.
    ''' </summary>
    Public Const TableField_NumRiga As String = "NumRiga"
    ''' <summary>
    ''' Holds the numeric value of the Tipo enum, because saves send ToString("D"). For example, a
    ''' Nota row stores 3.
    ''' </summary>
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_IDLotto As String = "IDLotto"
    ''' <summary>
    ''' IDFornitore is the supplier key that CheckItem passes to CodArtFornOK together with
    ''' CodArtForn.
    ''' </summary>
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_IDDeposito As String = "IDDeposito"

    ''' <summary>
    ''' CodArt is read from the view and copied into DataRows, but it is not among the stored
    ''' procedure parameters.
    ''' </summary>
    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_CodArtForn As String = "CodArtForn"
    Public Const TableField_CodArtFornCeDi As String = "CodArtFornCeDi"
    Public Const TableField_CodVendita As String = "CodVendita"
    Public Const TableField_CodLetturaTerm As String = "CodLetturaTerm"
    ''' <summary>
    ''' QtaConf is read and saved but takes no part in the expression columns or checks below.
    ''' </summary>
    Public Const TableField_QtaConf As String = "QtaConf"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_DescrArtForn As String = "DescrArtForn"
    ''' <summary>
    ''' IDUnitaMisura -1 means no unit. Item2DataRow then writes an empty SiglaUnitaMisura instead
    ''' of looking it up.
    ''' </summary>
    Public Const TableField_IDUnitaMisura As String = "IDUnitaMisura"
    Public Const TableField_PezziCartone As String = "PezziCartone"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
    ''' <summary>
    ''' CodStatoArt moves between structure and DataRow only. GetItem does not read it and the saves
    ''' do not send it.
    ''' </summary>
    Public Const TableField_CodStatoArt As String = "CodStatoArt"
    Public Const TableField_FLOrdinabile As String = "FLOrdinabile"

    ''' <summary>
    ''' The database column is called CodTipoListino, while the structure field is CodTipoPrezzo.
    ''' GetItem, DataRow2Item and both save procedures map one name to the other.
    ''' </summary>
    Public Const TableField_CodTipoListino As String = "CodTipoListino"
    Public Const TableField_CostoNettoSconti As String = "CostoNettoSconti"
    Public Const TableField_CostoAggVal As String = "CostoAggVal"
    Public Const TableField_CostoAggPerc As String = "CostoAggPerc"
    Public Const TableField_ScontoVal As String = "ScontoVal"
    ''' <summary>
    ''' ScontoPerc and ScontoMerce are text columns. GetItem rewrites commas as dots when it reads
    ''' them, while DataRow2Item only trims them.
    ''' </summary>
    Public Const TableField_ScontoPerc As String = "ScontoPerc"
    Public Const TableField_ScontoMerce As String = "ScontoMerce"
    Public Const TableField_Costo As String = "Costo"
    ''' <summary>
    ''' Separate from IDUnitaMisura. The FLImballo value of its lookup row decides whether
    ''' PezziCartone enters ImportoRigaOrdine and CostoUnitarioNettoSconti.
    ''' </summary>
    Public Const TableField_IDUnitaMisuraAcq As String = "IDUnitaMisuraAcq"

    ''' <summary>
    ''' Quantita must be non-zero for CheckItem. ImportoRiga and ImpostaRiga use it only when
    ''' QtaMisura is 0.
    ''' </summary>
    Public Const TableField_Quantita As String = "Quantita"
    ''' <summary>
    ''' When QtaMisura is non-zero, it replaces Quantita in the amount and tax expressions.
    ''' </summary>
    Public Const TableField_QtaMisura As String = "QtaMisura"
    ''' <summary>
    ''' Sent on every save exactly as the structure holds it. Nothing in this class sets it to true.
    ''' </summary>
    Public Const TableField_FLEsportato As String = "FLEsportato"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_InfoExport As String = "InfoExport"
    Public Const TableField_FLOrdDeposito As String = "FLOrdDeposito"

    ''' <summary>
    ''' Holds the numeric TipoOmaggio. ItemList zeroes the amount and tax only when the value is 1.
    ''' </summary>
    Public Const TableField_CodOmaggio As String = "CodOmaggio"
    ''' <summary>
    ''' IDDocAcqTestataRif and NumRigaRif point to a row of another document. -1 means no reference,
    ''' and DataRow2Item keeps -1 when the column is DBNull.
    ''' </summary>
    Public Const TableField_IDDocAcqTestataRif As String = "IDDocAcqTestataRif"
    Public Const TableField_NumRigaRif As String = "NumRigaRif"

    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ' --------------------- campi calcolati
    Public Const TableField_ImportoRigaOrdine As String = "ImportoRigaOrdine"
    ''' <summary>
    ''' The names from here on are produced by ItemList expressions, by the view or by Item2DataRow.
    ''' The save procedures never write them.
    ''' </summary>
    Public Const TableField_ImportoRiga As String = "ImportoRiga"
    Public Const TableField_ImpostaRiga As String = "ImpostaRiga"
    Public Const TableField_SiglaUnitaMisura As String = "SiglaUnitaMisura"
    Public Const TableField_SiglaUnitaMisuraAcq As String = "SiglaUnitaMisuraAcq"
    ''' <summary>
    ''' Boolean copied from the FLImballo column of the UnitaMisuraAcq lookup row. ItemList's
    ''' ImportoRigaOrdine tests it against 0.
    ''' </summary>
    Public Const TableField_UnitaMisuraAcqFLImballo As String = "UnitaMisuraAcqFLImballo"
    ''' <summary>
    ''' The DataTable column takes the constant's value, not its identifier, so code must always
    ''' refer to it through this constant. ItemList creates it as a bit column set to 0 in every
    ''' row.
    ''' </summary>
    Public Const TableField_SelectionColumn As String = "SelectionCollumn"

    Public Const TableField_CodTipoVendArt As String = "CodTipoVendArt"
    Public Const TableField_CodForn As String = "CodForn"
    Public Const TableField_DescrForn As String = "DescrForn"

    ''' <summary>
    ''' The last-purchase columns are declared here but no method in this class reads or writes
    ''' them.
    ''' </summary>
    Public Const TableField_DataUltimoAcq As String = "DataUltimoAcq"
    Public Const TableField_QtaUltimoAcq As String = "QtaUltimoAcq"
    Public Const TableField_ValUltimoAcq As String = "ValUltimoAcq"
    Public Const TableField_CostoUnitarioUltimoAcq As String = "CostoUnitarioUltimoAcq"
    Public Const TableField_CodFornUltimoAcq As String = "CodFornUltimoAcq"
    Public Const TableField_DescrFornUltimoAcq As String = "DescrFornUltimoAcq"
    Public Const TableField_CodRepartoCassa As String = "CodRepartoCassa"
    Public Const TableField_CodCategoria As String = "CodCategoria"
    Public Const TableField_CodClasse As String = "CodClasse"
    Public Const TableField_CodSottoClasse As String = "CodSottoClasse"
    Public Const TableField_CodProduttore As String = "CodProduttore"
    Public Const TableField_DescrCategoria As String = "DescrCategoria"
    Public Const TableField_DescrClasse As String = "DescrClasse"
    Public Const TableField_DescrSottoClasse As String = "DescrSottoClasse"
    Public Const TableField_DescrRepartoCassa As String = "DescrRepartoCassa"
    Public Const TableField_DescrProduttore As String = "DescrProduttore"
    ''' <summary>
    ''' QtaGiacenza and QtaMisuraGiacenza are copied from the structure into DataRows only. Nothing
    ''' here loads them from the database.
    ''' </summary>
    Public Const TableField_QtaGiacenza As String = "QtaGiacenza"
    Public Const TableField_QtaMisuraGiacenza As String = "QtaMisuraGiacenza"
    Public Const TableField_QtaGiacenzaDeposito As String = "QtaGiacenzaDeposito" '--campo usato in ReportVerificaInventario

    ''' <summary>
    ''' Item2DataRow resets the three label flags to False only for a detached row.
    ''' </summary>
    Public Const TableField_FLStampaEtichettaScaffale As String = "FLStampaEtichettaScaffale"
    Public Const TableField_FLStampaEtichettaProdotto As String = "FLStampaEtichettaProdotto"
    Public Const TableField_FLStampaEtichettaLotto As String = "FLStampaEtichettaLotto"
    Public Const TableField_FLEvidenziaDocAcq As String = "FLEvidenziaDocAcq"

    ''' <summary>
    ''' Expression column that ItemList adds: CostoNettoSconti plus AliquotaIVA percent of it.
    ''' </summary>
    Public Const TableField_CostoNettoScontiIvato As String = "CostoNettoScontiIvato"


    ' --------------------- Campi DocAcq di Riferimento
    Public Const TableField_DocAcqRifCodForn As String = "DocAcqRifCodForn"
    ''' <summary>
    ''' The DocAcqRif columns are declared for callers' use; no method in this class fills them.
    ''' </summary>
    Public Const TableField_DocAcqRifCodTipo As String = "DocAcqRifCodTipo"
    Public Const TableField_DocAcqRifNumero As String = "DocAcqRifNumero"
    Public Const TableField_DocAcqRifData As String = "DocAcqRifData"
    Public Const TableField_NumRigaListino As String = "NumRigaListino" '-- Dovrebbe essere legata al listino che è stato usato per effettuare l'acquisto

    ''' <summary>
    ''' Filled by Item2DataRow. It equals CostoNettoSconti divided by PezziCartone when the
    ''' IDUnitaMisuraAcq row has FLImballo set, and CostoNettoSconti otherwise.
    ''' </summary>
    Public Const TableField_CostoUnitarioNettoSconti As String = "CostoUnitarioNettoSconti" '-- Campo che indica il costo unitaro dell'articolo

    ''' <summary>
    ''' GetItem and DataRow2Item read the lot columns, but the save procedures take no lot
    ''' parameters apart from IDLotto.
    ''' </summary>
    Public Const TableField_Lotto As String = "Lotto"
    ''' <summary>
    ''' CodTipoLotto is read by DataRow2Item and written by Item2DataRow, but GetItem leaves it at
    ''' its default.
    ''' </summary>
    Public Const TableField_CodTipoLotto As String = "CodTipoLotto"
    Public Const TableField_FLConservazioneATMLotto As String = "FLConservazioneATMLotto"
    Public Const TableField_DataScadenzaLotto As String = "DataScadenzaLotto"
    Public Const TableField_CodBilanciaLotto As String = "CodBilanciaLotto"


#End Region
#Region "Definizione campi Caption"
    ''' <summary>
    ''' Column caption texts. vbNewLine splits the longer captions over two lines.
    ''' </summary>
    Public Const CaptionField_Lotto As String = "Lotto"
    Public Const CaptionField_CodTipoLotto As String = "Tipo Lotto"
    Public Const CaptionField_FLConservazioneATMLotto As String = "A.T.M."
    Public Const CaptionField_DataScadenzaLotto As String = "Data Scadenza" & vbNewLine & "Lotto"
    Public Const CaptionField_CodBilanciaLotto As String = "Cod. Bilancia" & vbNewLine & "Lotto"

    ''' <summary>
    ''' Caption for the FLStampaEtichettaLotto flag column, which Item2DataRow initialises on
    ''' detached rows.
    ''' </summary>
    Public Const CaptionField_FLStampaEtichettaLotto As String = "Etichetta" & vbNewLine & "Lotto"
#End Region

#Region "Objects"
    ''' <summary>
    ''' The single connection shared by every method. It stays Nothing until the DBParameters
    ''' constructor or InitDBConn opens it. Each query creates a fresh MSSqlServer helper but hands
    ''' it this same connection.
    ''' </summary>
    Dim _DBConn As SqlConnection = Nothing
    ''' <summary>
    ''' Kept so CodArtFornOK can pass it to ArticoliForn. The parameterless constructor leaves it
    ''' Nothing.
    ''' </summary>
    Dim _DBParams As DBParameters
#End Region

#Region "Public Properties"

#End Region

#Region "Public Enum"

    ''' <summary>
    ''' Row kinds. The numeric value is what reaches the database, because AddItem and UpdItem send
    ''' ToString("D"); for example, Valorizzata is sent as "2".
    ''' </summary>
    Public Enum Tipo As Short
        Articolo = 1
        Valorizzata = 2
        Nota = 3
        ArtEspositore = 98
        Espositore = 99
    End Enum

    ''' <summary>
    ''' Kind of price behind the row's cost, stored in the CodTipoListino column. SetDefault chooses
    ''' Listino, not Nessuno.
    ''' </summary>
    Public Enum TipoPrezzo As Short
        Nessuno = 0
        Listino = 1
        SellIn = 2
        Costo = 3
        UltimoCosto = 4

    End Enum

    ''' <summary>
    ''' Stored as CodOmaggio. ItemList zeroes the line amount and tax for Omaggio (1) and keeps them
    ''' unchanged for Nessuno (0) and OmaggioRivalsaIVA (2).
    ''' </summary>
    Public Enum TipoOmaggio As Short
        Nessuno = 0
        Omaggio = 1
        OmaggioRivalsaIVA = 2
    End Enum

    ''' <summary>
    ''' Results of CheckItem. Only the first failing check is reported, in this member order from
    ''' CodArtFornAssociato to CostoNegativo.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        CodArtFornAssociato
        PezziCartoneValoreErrato
        QuantitaValoreErrato
        QtaMisuraValoreErrato
        CostoNegativo
    End Enum


#End Region

#Region "Definizione struttura DocAcqRiga"

    ''' <summary>
    ''' One document row as a value type. Assigning it copies it, which is why AddItem and UpdItem
    ''' take it ByRef to hand the new TimeStamp back. Some fields (CodArt, CodStatoArt,
    ''' FLEvidenziaDocAcq, stock, the category IDs and the lot data except IDLotto) travel only
    ''' between reads and DataRows and are never sent to the save procedures.
    ''' </summary>
    Public Structure DocAcqRiga
        Public IDDocAcqTestata As Long ' ID relativo alla testata della fattura
        Public NumRiga As Integer ' Numero della riga all'interno del documento
        Public CodTipo As Tipo ' Tipo della riga del documento
        Public IDArt As Integer ' ID Dell'articolo
        Public IDLotto As Long ' ID Del lotto associato al documento
        Public CodArt As String ' Codice dell'articolo
        Public IDFornitore As Integer ' Fornitore
        Public IDDeposito As Integer ' Identificativo del deposito associato al documento
        Public CodArtForn As String ' Codice articolo del fornitore
        Public CodArtFornCeDi As String ' Codice articolo del fornitore che andrà esportato 
        Public CodVendita As String ' Codice di vendita associato all'articolo
        Public CodLetturaTerm As String ' Codice di lettura associato all'articolo dal terminale
        Public QtaConf As Decimal ' Quantità di confezione
        Public Descrizione As String ' Descrizione dell'articolo
        Public DescrArtForn As String ' Descrizione dell'articolo del fornitore da stampare in DDT
        Public IDUnitaMisura As Integer ' ID dell'unità di misura
        Public PezziCartone As Integer ' Quantitativo di pezzi all'interno del cartone
        Public AliquotaIVA As Decimal ' Aliquota IVA dell'articolo
        Public CodStatoArt As Articoli.CodStato
        Public Ordinabile As Boolean
        ' Dati prezzi articolo
        Public CodTipoPrezzo As TipoPrezzo  '-- indica il tipo di listino associato all'articolo (Acquisto, Costo)
        ''' <summary>
        ''' CostoNettoSconti is the cost that every expression column and CheckItem's negative-cost
        ''' test are based on.
        ''' </summary>
        Public CostoNettoSconti As Decimal ' indica il costo dell'articolo detratto degli sconti
        Public CostoAggVal As Decimal ' Costo di trasporto dell'articolo in valore assoluto
        Public CostoAggPerc As Decimal ' Costo del trasporto dell'articolo in percentuale
        Public ScontoVal As Decimal ' Sconto dalla testata del documento
        ''' <summary>
        ''' Kept as text rather than a number. GetItem normalises decimal commas to dots.
        ''' </summary>
        Public ScontoPerc As String
        Public ScontoMerce As String
        Public Costo As Decimal ' Costo dell'articolo
        Public IDUnitaMisuraAcq As Integer ' ID dell'unità di misura in acquisto associata all'articolo
        ''' <summary>
        ''' FLEvidenziaDocAcq is not read by GetItem. DataRow2Item keeps False when the column is
        ''' DBNull.
        ''' </summary>
        Public FLEvidenziaDocAcq As Boolean
        Public Quantita As Decimal ' Quantità acquista dell'articolo
        ''' <summary>
        ''' The field is left at 0 when the row has no measured quantity. At 0, ImportoRiga and
        ''' ImpostaRiga fall back to Quantita.
        ''' </summary>
        Public QtaMisura As Decimal ' Quantità di misura totale di articoli acquistati
        Public Esportato As Boolean ' Flag che indica se la riga del documento è stata esportata o meno
        Public Nota As String ' Nota relativa all'articolo
        Public InfoExport As String ' Info riguardo cosa è stato importato o meno
        Public OrdDeposito As Boolean
        Public TipoOmaggio As TipoOmaggio ' Omaggio riconosciuto dal fornitore 
        Public IDDocAcqTestataRif As Long ' ID del documento di riferimento
        Public NumRigaRif As Integer ' Numero di riga del documento di riferimento
        ''' <summary>
        ''' Declared as Object because it carries whatever the database returns for TimeStampCol, or
        ''' DBNull from a DataRow that was never saved. It must be passed back unchanged to UpdItem
        ''' and DelItem.
        ''' </summary>
        Public TimeStamp As Object
        Public QtaGiacenza As Integer ' Quantità in giacenza nel magazzino principale
        Public QtaMisuraGiacenza As Decimal ' Quantità in misura in giacenza nel magazzino principale
        ''' <summary>
        ''' The five IDs below are never read from the database here. Item2DataRow uses them, when
        ''' they are not -1, to look up codes and descriptions in the tables the caller passes.
        ''' </summary>
        Public IDRepartoCassa As Integer ' ID Del reparto cassa
        Public IDCategoria As Integer ' ID Della categoria
        Public IDClasse As Integer ' ID Della classe
        Public IDSottoClasse As Integer ' ID Della sottoclasse
        Public IDProduttore As Integer ' ID Del produttore
        ' Informazioni sul lotto dell'articolo aggiornate lato client in fase di compilazione del documento
        Public Lotto As String
        Public CodTipoLotto As ArticoloStoricoLotti.Tipo
        Public ConservazioneATM As Boolean
        Public DataScadenzaLotto As DateTime
        Public CodBilanciaLotto As String


        ''' <summary>
        ''' Inizializza con valori di default i valori di questa struttura
        ''' </summary>
        Public Sub SetDefault()
            ' -1 marks "no ID" throughout the class. Item2DataRow skips lookups for -1, and
            ' DataRow2Item's IDDocAcqTestata argument of -1 means "take the row's value". A
            ' structure created with New but without SetDefault would hold 0 and Nothing instead,
            ' so GetItem and DataRow2Item call this first.
            IDDocAcqTestata = -1
            NumRiga = -1
            IDArt = -1
            IDLotto = -1
            CodArt = String.Empty
            IDFornitore = -1
            IDDeposito = -1
            CodArtForn = String.Empty
            CodArtFornCeDi = String.Empty
            CodVendita = String.Empty
            CodLetturaTerm = String.Empty
            ' QtaConf and PezziCartone default to 1, not 0. A default row therefore passes
            ' CheckItem's PezziCartone test and divides cleanly in Item2DataRow.
            QtaConf = 1
            Descrizione = String.Empty
            DescrArtForn = String.Empty
            IDUnitaMisura = -1
            PezziCartone = 1
            AliquotaIVA = 0
            ' 0 is assigned directly to the Articoli.CodStato enum, whatever member that value
            ' corresponds to.
            CodStatoArt = 0

            Ordinabile = True

            CodTipoPrezzo = TipoPrezzo.Listino
            CostoNettoSconti = 0
            CostoAggVal = 0
            CostoAggPerc = 0
            ScontoVal = 0
            ScontoPerc = String.Empty
            ScontoMerce = String.Empty
            Costo = 0

            ' -1 makes Item2DataRow write an empty unit abbreviation and FLImballo False, and copy
            ' CostoNettoSconti as the unit cost.
            IDUnitaMisuraAcq = -1
            FLEvidenziaDocAcq = False
            ' Quantita 0 is the default, and CheckItem rejects it, so a row must be given a
            ' quantity before it can pass validation.
            Quantita = 0
            QtaMisura = 0
            Esportato = False
            Nota = String.Empty
            InfoExport = String.Empty
            OrdDeposito = False
            TipoOmaggio = TipoOmaggio.Nessuno
            IDDocAcqTestataRif = -1
            NumRigaRif = -1

            ' Nothing until a save or read supplies a row version.
            TimeStamp = Nothing

            QtaGiacenza = 0
            QtaMisuraGiacenza = 0

            IDRepartoCassa = -1
            IDCategoria = -1
            IDClasse = -1
            IDSottoClasse = -1
            IDProduttore = -1

            ' GetItem and DataRow2Item keep these lot values whenever the source has no lot data.
            Lotto = String.Empty
            CodTipoLotto = ArticoloStoricoLotti.Tipo.Nessuno
            ConservazioneATM = False
            ' Fixed default date. DataRow2Item keeps it when the column is DBNull, and
            ' Item2DataRow writes it into rows without lot data.
            DataScadenzaLotto = #1/1/1900#
            CodBilanciaLotto = String.Empty

        End Sub
    End Structure

#End Region

#Region "Public Methods"


    ''' <summary>
    ''' Funzione che verifica se il codice articolo fornitore non è associato ad un altro articolo
    ''' </summary>
    ''' <param name="IDFornitore">Identificativo del fornitore</param>
    ''' <param name="IDArt">Identificativo dell'articolo</param>
    ''' <param name="CodArtForn">Codice articolo del fornitore</param>
    Public Function CodArtFornOK(ByVal IDFornitore As Integer, ByVal IDArt As Integer, ByVal CodArtForn As String) As Boolean
        ' This needs _DBParams, which the DBParameters constructor and InitDBConn set.
        Using objArticoliForn As New TPAnag.Articoli.ArticoliForn(_DBParams)
            ' Looks up which article the supplier code is tied to for this supplier.
            Dim ArtForn_IDArt As Integer = objArticoliForn.GetItemIDArt(IDFornitore, CodArtForn)
            ' The code is accepted when the lookup gives -1 or the same article. For example, a
            ' code tied to article 57 gives True when checked for IDArt 57 and False for IDArt 58.
            Return ArtForn_IDArt.Equals(-1) OrElse ArtForn_IDArt.Equals(IDArt)

        End Using
    End Function

    ''' <summary>
    ''' Inserts every row of Items under one header. The header ID is written into each DataRow
    ''' first, so the caller's table changes too, and DataRow2Item then reads it back. Rows are
    ''' saved one stored-procedure call at a time, in table order. The TimeStamp that AddItem
    ''' obtains for each row is not copied back into the DataRows.
    ''' </summary>
    Public Sub AddItems(ByVal IDDocAcqTestata As Long, ByVal Items As DataTable)
        For Each ItemRow As DataRow In Items.Rows
            ItemRow(TableField_IDDocAcqTestata) = IDDocAcqTestata
            Dim Item As DocAcqRighe.DocAcqRiga = DataRow2Item(ItemRow)
            AddItem(Item)
        Next
    End Sub

    ''' <summary>
    ''' Procedura che salva nel DB una riga fattura
    ''' </summary>
    ''' <param name="Item">Struttura dati con i valori della riga fattura da salvare</param>
    Public Sub AddItem(ByRef Item As DocAcqRiga)
        ' The second argument names the parameter whose output value becomes available as
        ' TimeStampFieldValue after the call.
        Dim SPParams As New StoredProcedureProperty("uspInsDocAcqRighe", "@TimeStampCol", Nothing)
        ' Names and values pair by position. Both arrays have 37 entries and must change together
        ' whenever a parameter is added or removed.
        SPParams.ParametersName = {"@IDDocAcqTestata",
                                   "@NumRiga",
                                   "@CodTipo",
                                   "@IDArt",
                                   "@IDLotto",
                                   "@IDFornitore",
                                   "@IDDeposito",
                                   "@CodArtForn",
                                   "@CodArtFornCeDi",
                                   "@CodVendita",
                                   "@CodLetturaTerm",
                                   "@QtaConf",
                                   "@Descrizione",
                                   "@DescrArtForn",
                                   "@IDUnitaMisura",
                                   "@PezziCartone",
                                   "@AliquotaIVA",
                                   "@FLOrdinabile",
                                   "@CodTipoListino",
                                   "@CostoNettoSconti",
                                   "@CostoAggVal",
                                   "@CostoAggPerc",
                                   "@ScontoVal",
                                   "@ScontoPerc",
                                   "@ScontoMerce",
                                   "@Costo",
                                   "@IDUnitaMisuraAcq",
                                   "@Quantita",
                                   "@QtaMisura",
                                   "@FLEsportato",
                                   "@Nota",
                                   "@InfoExport",
                                   "@FLOrdDeposito",
                                   "@CodOmaggio",
                                   "@IDDocAcqTestataRif",
                                   "@NumRigaRif",
                                   "@TimeStampCol"
                                   }
        ' CodTipo and TipoOmaggio are sent as numeric strings via ToString("D"), while
        ' CodTipoPrezzo goes as the enum itself. The final Nothing fills @TimeStampCol, whose
        ' value is read back after the call.
        SPParams.ParametersValue = {Item.IDDocAcqTestata,
                                    Item.NumRiga,
                                    Item.CodTipo.ToString("D"),
                                    Item.IDArt,
                                    Item.IDLotto,
                                    Item.IDFornitore,
                                    Item.IDDeposito,
                                    Item.CodArtForn,
                                    Item.CodArtFornCeDi,
                                    Item.CodVendita,
                                    Item.CodLetturaTerm,
                                    Item.QtaConf,
                                    Item.Descrizione,
                                    Item.DescrArtForn,
                                    Item.IDUnitaMisura,
                                    Item.PezziCartone,
                                    Item.AliquotaIVA,
                                    Item.Ordinabile,
                                    Item.CodTipoPrezzo,
                                    Item.CostoNettoSconti,
                                    Item.CostoAggVal,
                                    Item.CostoAggPerc,
                                    Item.ScontoVal,
                                    Item.ScontoPerc,
                                    Item.ScontoMerce,
                                    Item.Costo,
                                    Item.IDUnitaMisuraAcq,
                                    Item.Quantita,
                                    Item.QtaMisura,
                                    Item.Esportato,
                                    Item.Nota,
                                    Item.InfoExport,
                                    Item.OrdDeposito,
                                    Item.TipoOmaggio.ToString("D"),
                                    Item.IDDocAcqTestataRif,
                                    Item.NumRigaRif,
                                    Nothing}
        ' The class connection is used, so the call runs on whatever state that connection
        ' currently has.
        Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, ReturnValueType.None, 360)
        ' The audit line is written only after the procedure returns, so an insert that throws is
        ' not logged here. QtaMisura and cost are formatted with three decimals.
        Log.WriteLog(Log.LevelType.Audit, Log.LoggerType.FileLog, $"Save riga DocAcq IDDocAcqTestata:{Item.IDDocAcqTestata} NumRiga:{Item.NumRiga} IDArt:{Item.IDArt} Quantita:{Item.Quantita} QtaMisura:{Item.QtaMisura:#,##0.000} CostoNettoSconti:{Item.CostoNettoSconti:#,##0.000}", Nothing, Nothing)
        ' Writing the timestamp back through ByRef lets the caller pass the same structure
        ' straight to UpdItem or DelItem.
        Item.TimeStamp = SPParams.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Procedura che salva nel DB una riga fattura atata già caricata
    ''' </summary>
    ''' <param name="Item">Struttura dati con i valori della riga fattura da salvare</param>
    Public Sub UpdItem(ByRef Item As DocAcqRiga)
        ' Same parameters as AddItem, plus @OriginalTimeStampCol placed just before @TimeStampCol.
        Dim SPParams As New StoredProcedureProperty("uspUpdDocAcqRighe", "@TimeStampCol", Nothing)
        SPParams.ParametersName = {"@IDDocAcqTestata",
                                   "@NumRiga",
                                   "@CodTipo",
                                   "@IDArt",
                                   "@IDLotto",
                                   "@IDFornitore",
                                   "@IDDeposito",
                                   "@CodArtForn",
                                   "@CodArtFornCeDi",
                                   "@CodVendita",
                                   "@CodLetturaTerm",
                                   "@QtaConf",
                                   "@Descrizione",
                                   "@DescrArtForn",
                                   "@IDUnitaMisura",
                                   "@PezziCartone",
                                   "@AliquotaIVA",
                                   "@FLOrdinabile",
                                   "@CodTipoListino",
                                   "@CostoNettoSconti",
                                   "@CostoAggVal",
                                   "@CostoAggPerc",
                                   "@ScontoVal",
                                   "@ScontoPerc",
                                   "@ScontoMerce",
                                   "@Costo",
                                   "@IDUnitaMisuraAcq",
                                   "@Quantita",
                                   "@QtaMisura",
                                   "@FLEsportato",
                                   "@Nota",
                                   "@InfoExport",
                                   "@FLOrdDeposito",
                                   "@CodOmaggio",
                                   "@IDDocAcqTestataRif",
                                   "@NumRigaRif",
                                   "@OriginalTimeStampCol",
                                   "@TimeStampCol"
                                   }
        ' Item.TimeStamp goes to @OriginalTimeStampCol, so it must be the value from GetItem,
        ' DataRow2Item or the previous AddItem or UpdItem on this row.
        SPParams.ParametersValue = {Item.IDDocAcqTestata,
                                    Item.NumRiga,
                                    Item.CodTipo.ToString("D"),
                                    Item.IDArt,
                                    Item.IDLotto,
                                    Item.IDFornitore,
                                    Item.IDDeposito,
                                    Item.CodArtForn,
                                    Item.CodArtFornCeDi,
                                    Item.CodVendita,
                                    Item.CodLetturaTerm,
                                    Item.QtaConf,
                                    Item.Descrizione,
                                    Item.DescrArtForn,
                                    Item.IDUnitaMisura,
                                    Item.PezziCartone,
                                    Item.AliquotaIVA,
                                    Item.Ordinabile,
                                    Item.CodTipoPrezzo,
                                    Item.CostoNettoSconti,
                                    Item.CostoAggVal,
                                    Item.CostoAggPerc,
                                    Item.ScontoVal,
                                    Item.ScontoPerc,
                                    Item.ScontoMerce,
                                    Item.Costo,
                                    Item.IDUnitaMisuraAcq,
                                    Item.Quantita,
                                    Item.QtaMisura,
                                    Item.Esportato,
                                    Item.Nota,
                                    Item.InfoExport,
                                    Item.OrdDeposito,
                                    Item.TipoOmaggio.ToString("D"),
                                    Item.IDDocAcqTestataRif,
                                    Item.NumRigaRif,
                                    Item.TimeStamp,
                                    Nothing}
        ' The key parameters IDDocAcqTestata and NumRiga tell the procedure which row to change;
        ' any other field can change.
        Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, ReturnValueType.None, 360)
        ' Uses the same audit text as AddItem, so the log does not distinguish an insert from an
        ' update.
        Log.WriteLog(Log.LevelType.Audit, Log.LoggerType.FileLog, $"Save riga DocAcq IDDocAcqTestata:{Item.IDDocAcqTestata} NumRiga:{Item.NumRiga} IDArt:{Item.IDArt} Quantita:{Item.Quantita} QtaMisura:{Item.QtaMisura:#,##0.000} CostoNettoSconti:{Item.CostoNettoSconti:#,##0.000}", Nothing, Nothing)
        ' Refreshing the timestamp lets a further UpdItem or DelItem on this structure send the
        ' latest value.
        Item.TimeStamp = SPParams.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Procedura che cancella dal DB una riga del documento contabile
    ''' </summary>
    ''' <param name="Item">Valori dell'item da cancellare</param>
    Public Sub DelItem(ByVal Item As DocAcqRiga)
        ' No output timestamp is requested (Nothing). @TimeStampCol here is an input that carries
        ' the row version the caller holds.
        Dim SPParams As New StoredProcedureProperty("uspDelDocAcqRighe", Nothing, Nothing)
        SPParams.ParametersName = {"@IDDocAcqTestata",
                                   "@NumRiga",
                                   "@TimeStampCol"}
        ' Item is passed ByVal, so the caller's copy keeps all its values after deletion,
        ' including the old TimeStamp.
        SPParams.ParametersValue = {Item.IDDocAcqTestata,
                                    Item.NumRiga,
                                    Item.TimeStamp}

        ' Uses the same connection as every other method of the object.
        Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, ReturnValueType.None, 360)
        ' Logged only after the procedure returns, so a failed delete leaves no audit line here.
        Log.WriteLog(Log.LevelType.Audit, Log.LoggerType.FileLog, $"Delete riga DocAcq Num:{Item.NumRiga} DocAcq ID:{Item.IDDocAcqTestata}", Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Funzione che restituisce una riga del documento contabile
    ''' </summary>
    ''' <param name="IDDocAcqTestata">ID della Testata del documento</param>
    ''' <param name="NumRiga">Numero Riga</param>
    ''' <returns>Struttura dati con i valori della riga, se l'item non viene trovato, la struttura viene restituita vuota</returns>
    Public Function GetItem(ByVal IDDocAcqTestata As Long, ByVal NumRiga As Integer) As DocAcqRiga

        ' Reads from the view so that joined columns such as CodArt and the lot data are
        ' available. The key values are formatted straight into the SQL text.
        Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE IDDocAcqTestata = {1} AND NumRiga = {2}", ViewName, IDDocAcqTestata, NumRiga)

        ' Single-result reader on the shared connection. The Finally below closes it even when one
        ' of the conversions throws.
        Dim myDocRow As SqlDataReader = (New MSSqlServer).ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As New DocAcqRiga
        ' The defaults remain when no row matches, so a miss returns IDDocAcqTestata and NumRiga
        ' as -1 rather than the requested key.
        Item.SetDefault()

        Try
            ' Only the first row is read. Since the key is unique per header and row number, at
            ' most one is expected.
            If myDocRow.Read Then
                Item.IDDocAcqTestata = IDDocAcqTestata
                Item.NumRiga = NumRiga
                ' Implicit conversions: a DBNull in these non-text columns throws
                ' InvalidCastException, so the view must return values for them.
                Item.CodTipo = myDocRow(TableField_CodTipo)
                Item.IDArt = myDocRow(TableField_IDArt)
                Item.IDLotto = myDocRow(TableField_IDLotto)
                ' Text columns go through ToString, which turns DBNull into an empty string, and
                ' are then trimmed.
                Item.CodArt = myDocRow(TableField_CodArt).ToString.Trim
                Item.IDFornitore = myDocRow(TableField_IDFornitore)
                Item.IDDeposito = myDocRow(TableField_IDDeposito)
                Item.CodArtForn = myDocRow(TableField_CodArtForn).ToString.Trim
                Item.CodArtFornCeDi = myDocRow(TableField_CodArtFornCeDi).ToString.Trim
                Item.CodVendita = myDocRow(TableField_CodVendita).ToString.Trim
                Item.CodLetturaTerm = myDocRow(TableField_CodLetturaTerm).ToString.Trim
                Item.QtaConf = myDocRow(TableField_QtaConf)
                Item.Descrizione = myDocRow(TableField_Descrizione).ToString.Trim
                Item.DescrArtForn = myDocRow(TableField_DescrArtForn).ToString.Trim
                Item.IDUnitaMisura = myDocRow(TableField_IDUnitaMisura)
                Item.PezziCartone = myDocRow(TableField_PezziCartone)
                Item.AliquotaIVA = myDocRow(TableField_AliquotaIVA)
                Item.Ordinabile = myDocRow(TableField_FLOrdinabile)

                Item.CodTipoPrezzo = myDocRow(TableField_CodTipoListino)
                Item.CostoNettoSconti = myDocRow(TableField_CostoNettoSconti)
                Item.CostoAggVal = myDocRow(TableField_CostoAggVal)
                Item.CostoAggPerc = myDocRow(TableField_CostoAggPerc)
                Item.ScontoVal = myDocRow(TableField_ScontoVal)
                ' Commas become dots, for example "12,5" reads back as "12.5". DataRow2Item only
                ' trims, so the two paths can give different text for the same stored value.
                Item.ScontoPerc = myDocRow(TableField_ScontoPerc).ToString.Replace(",", ".")
                Item.ScontoMerce = myDocRow(TableField_ScontoMerce).ToString.Replace(",", ".")
                Item.Costo = myDocRow(TableField_Costo)
                Item.IDUnitaMisuraAcq = myDocRow(TableField_IDUnitaMisuraAcq)

                Item.Quantita = myDocRow(TableField_Quantita)
                Item.QtaMisura = myDocRow(TableField_QtaMisura)
                Item.Esportato = myDocRow(TableField_FLEsportato)
                Item.Nota = myDocRow(TableField_Nota).ToString.Trim
                Item.InfoExport = myDocRow(TableField_InfoExport).ToString.Trim
                Item.OrdDeposito = myDocRow(TableField_FLOrdDeposito)
                ' The stored number is assigned to TipoOmaggio without checking that it is a
                ' defined member.
                Item.TipoOmaggio = myDocRow(TableField_CodOmaggio)
                Item.IDDocAcqTestataRif = myDocRow(TableField_IDDocAcqTestataRif)
                Item.NumRigaRif = myDocRow(TableField_NumRigaRif)

                ' CodTipoLotto, CodBilanciaLotto, CodStatoArt, FLEvidenziaDocAcq and the lookup
                ' IDs are not read here and keep their defaults. CBool and CDate throw if the view
                ' returns DBNull for the flag or the date.
                Item.Lotto = myDocRow("Lotto").ToString.Trim
                Item.ConservazioneATM = CBool(myDocRow(TableField_FLConservazioneATMLotto))
                Item.DataScadenzaLotto = CDate(myDocRow(TableField_DataScadenzaLotto))

                ' Needed by a later UpdItem or DelItem on the returned structure.
                Item.TimeStamp = myDocRow(TableField_TimeStampCol)

            End If

        Finally
            myDocRow.Close()
        End Try

        Return Item
    End Function

    ''' <summary>
    ''' Funzione che restituisce la lista delle righe di un documento
    ''' </summary>
    ''' <param name="Fields">Lista dei campi da restituire</param>
    ''' <param name="Filter">Filtro sui dati</param>
    ''' <param name="Sort">Ordinamento sui dati</param>
    ''' <returns>DataTable con i valori degli item richiesti</returns>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing, Optional AddSelectionCol As Boolean = False) As DataTable
        Dim SQLQueryColums As String
        Dim strSQLQuery As String
        Dim tmpExpression As String
        ' AddSelectionCol appends a constant false bit column after the chosen fields. For
        ' example, Fields {"NumRiga","CodArt"} gives "SELECT NumRiga,CodArt, CAST(0 AS bit) AS
        ' SelectionCollumn FROM viewDocAcqRighe".
        If AddSelectionCol Then
            SQLQueryColums = "SELECT {0}, CAST(0 AS bit) AS " & TableField_SelectionColumn & " FROM {1}"
            ' Nothing or an empty array selects every view column. Otherwise the names are joined
            ' with commas exactly as given.
            If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
                strSQLQuery = String.Format(SQLQueryColums, "*", ViewName)
            Else
                strSQLQuery = String.Format(SQLQueryColums, String.Join(",", Fields), ViewName)
            End If
        Else
            SQLQueryColums = "SELECT {0} FROM {1}"
            If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
                strSQLQuery = String.Format(SQLQueryColums, "*", ViewName)
            Else
                strSQLQuery = String.Format(SQLQueryColums, String.Join(",", Fields), ViewName)
            End If
        End If

        ' Filter and Sort are appended verbatim as SQL, so they must use view column names and
        ' valid T-SQL. Nothing, empty or all-space strings are ignored.
        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then
            strSQLQuery &= " WHERE " & Filter
        End If

        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then
            strSQLQuery &= " ORDER BY " & Sort
        End If

        Dim dTable As DataTable
        ' IDDocAcqTestata and NumRiga are passed to GetDataTable as the key columns. The table is
        ' then named after the physical table, not the view.
        dTable = (New MSSqlServer).GetDataTable(strSQLQuery, _DBConn, {TableField_IDDocAcqTestata, TableField_NumRiga}, 360)
        dTable.TableName = TableName

        ' Aggiunge i campi calcolati

        If dTable.Columns.Contains(TableField_Quantita) AndAlso dTable.Columns.Contains(TableField_PezziCartone) AndAlso dTable.Columns.Contains(TableField_Costo) Then
            ' Each expression column is added only when its source columns were selected, so a
            ' narrow Fields list simply yields fewer calculated columns. ImportoRigaOrdine
            ' multiplies by PezziCartone only when UnitaMisuraAcqFLImballo is not 0. With Quantita
            ' 4, PezziCartone 6 and CostoNettoSconti 1.50, it gives 36 with the flag set and 6
            ' without.
            tmpExpression = String.Format("IIF([{0}] = 0, [{1}] * [{3}], [{1}] * [{2}] * [{3}])", TableField_UnitaMisuraAcqFLImballo, TableField_Quantita, TableField_PezziCartone, TableField_CostoNettoSconti)
            ' Expression columns are computed by the DataTable itself, recalculate when their
            ' inputs change, and cannot be assigned directly.
            dTable.Columns.Add(New DataColumn(TableField_ImportoRigaOrdine, GetType(Decimal), tmpExpression))
        End If

        If dTable.Columns.Contains(TableField_Quantita) AndAlso dTable.Columns.Contains(TableField_CostoNettoSconti) Then
            ' QtaMisura is used when it is non-zero, otherwise Quantita. With Quantita 3,
            ' QtaMisura 0 and CostoNettoSconti 2.50 the result is 7.50; with QtaMisura 1.2 it is
            ' 3.00.
            tmpExpression = String.Format("IIF([{0}] = 0, [{1}] * [{2}], [{0}] * [{2}])", TableField_QtaMisura, TableField_Quantita, TableField_CostoNettoSconti)
            ' Wraps the amount so that CodOmaggio 1 yields 0, while 0 and every other value keep
            ' it. The inner expression text is inserted twice.
            tmpExpression = String.Format("IIF([{0}] = 0, {1}, IIF([{0}] = 1, 0, {1}))", TableField_CodOmaggio, tmpExpression)
            dTable.Columns.Add(New DataColumn(TableField_ImportoRiga, GetType(Decimal), tmpExpression))
        End If


        If dTable.Columns.Contains(TableField_Quantita) AndAlso dTable.Columns.Contains(TableField_CostoNettoSconti) AndAlso dTable.Columns.Contains(TableField_AliquotaIVA) Then
            ' Tax follows the same quantity rule and is divided by 100. With QtaMisura 0, Quantita
            ' 3, CostoNettoSconti 2.50 and AliquotaIVA 22, the result is 3 × 2.5 × 22 / 100 =
            ' 1.65.
            tmpExpression = String.Format("IIF([{0}] = 0, (([{1}] * [{2}] * [{3}]) / 100), (([{0}] * [{2}] * [{3}]) / 100))", TableField_QtaMisura, TableField_Quantita, TableField_CostoNettoSconti, TableField_AliquotaIVA)
            ' As for ImportoRiga, CodOmaggio 1 reduces the tax to zero.
            tmpExpression = String.Format("IIF([{0}] = 0, {1}, IIF([{0}] = 1, 0, {1}))", TableField_CodOmaggio, tmpExpression)

            dTable.Columns.Add(New DataColumn(TableField_ImpostaRiga, GetType(Decimal), tmpExpression))
        End If

        If dTable.Columns.Contains(TableField_CostoNettoSconti) AndAlso dTable.Columns.Contains(TableField_AliquotaIVA) Then
            ' Per-unit cost including VAT, with no gift adjustment. For example, CostoNettoSconti
            ' 10 and AliquotaIVA 22 give 10 + 2.2 = 12.2.
            tmpExpression = String.Format("{0} + (({0} * {1}) / 100) ", TableField_CostoNettoSconti, TableField_AliquotaIVA)
            dTable.Columns.Add(New DataColumn(TableField_CostoNettoScontiIvato, GetType(Decimal), tmpExpression))
        End If

        ' The returned table belongs to the caller. The connection stays open for further calls.
        Return dTable
    End Function

    ''' <summary>
    ''' Deletes every row of the header with one statement on the table, without the stored
    ''' procedures. No timestamp is checked and no audit line is written. A header with no rows
    ''' simply affects nothing.
    ''' </summary>
    Public Sub ClearAllRows(ByVal IDDocAcqTestata As Long)
        Dim sSQL As String = String.Format("DELETE FROM {0} WHERE IDDocAcqTestata = {1}", TableName, IDDocAcqTestata)
        ' Passes 30 where the other calls pass 360.
        Call New MSSqlServer().ExecuteNonQuery(sSQL, _DBConn, 30)
    End Sub


    ''' <summary>
    ''' Runs the checks in a fixed order and returns at the first failure. A row with both zero
    ''' Quantita and negative cost therefore reports only QuantitaValoreErrato. Item is ByRef but is
    ''' not modified. The supplier-code check queries the database through CodArtFornOK and needs
    ''' _DBParams to be set.
    ''' </summary>
    Public Function CheckItem(ByRef Item As DocAcqRiga, ByVal CodTipoDoc As DocAcqTestate.Tipo, Optional ByVal QtaMisuraRichiesta As Boolean = False) As CheckItemResult

        ' Rows without a supplier code skip the database lookup entirely.
        If Not String.IsNullOrEmpty(Item.CodArtForn) Then
            If Not CodArtFornOK(Item.IDFornitore, Item.IDArt, Item.CodArtForn) Then
                Return CheckItemResult.CodArtFornAssociato
            End If
        End If

        ' CorrezioneGiacenze and ScartiRotture documents accept PezziCartone 0. Every other type
        ' rejects exactly 0, and negative values pass.
        If CodTipoDoc <> DocAcqTestate.Tipo.CorrezioneGiacenze AndAlso CodTipoDoc <> DocAcqTestate.Tipo.ScartiRotture Then
            If Item.PezziCartone.Equals(0) Then
                Return CheckItemResult.PezziCartoneValoreErrato
            End If
        End If

        ' Only exactly zero is rejected; negative quantities pass.
        If Item.Quantita = 0 Then
            Return CheckItemResult.QuantitaValoreErrato
        End If

        ' Checked only when the caller asks for it. And evaluates both sides, which makes no
        ' difference here because neither side has effects.
        If QtaMisuraRichiesta And Item.QtaMisura = 0 Then
            Return CheckItemResult.QtaMisuraValoreErrato
        End If

        ' A zero cost is accepted; only values below zero fail.
        If Item.CostoNettoSconti < 0 Then
            Return CheckItemResult.CostoNegativo
        End If

        ' Reaching this line means every applicable check passed.
        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Restituisce il numero di righe che soddisfano i criteri
    ''' </summary>
    ''' <param name="Filter">Filtri</param>
    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
        ' Counts rows in the physical table, not the view, so Filter may name only table columns.
        Dim sSQL As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then
            sSQL &= " WHERE " & Filter
        End If
        ' The scalar returned by ExecuteScalar is converted implicitly to Integer.
        Return (New MSSqlServer).ExecuteScalar(sSQL, _DBConn)
    End Function


    ''' <summary>
    ''' Procedura che trasforma la struttura della fattura in una riga di un DataTable
    ''' </summary>
    ''' <param name="Item">struttura astratta</param>
    ''' <param name="ItemRow">riga del datatable</param>
    ''' <param name="RepartiCassa">elenco dei reparti cassa</param>
    ''' <param name="UnitaMisura">elenco delle unità di misura</param>
    ''' <param name="UnitaMisuraAcq">elenco delle unità di misura di acquisto</param>
    Public Sub Item2DataRow(ByVal Item As DocAcqRiga, ByRef ItemRow As DataRow, ByRef UnitaMisura As DataTable, ByRef UnitaMisuraAcq As DataTable, Optional ByVal RepartiCassa As DataTable = Nothing, Optional Categorie As DataTable = Nothing, Optional Classi As DataTable = Nothing, Optional SottoClassi As DataTable = Nothing, Optional Produttori As DataTable = Nothing)
        ' ItemRow must already contain every column written below, including display columns such
        ' as SiglaUnitaMisura, CodStatoArt and the label flags. A missing column throws
        ' ArgumentException.
        ItemRow(TableField_IDDocAcqTestata) = Item.IDDocAcqTestata
        ItemRow(TableField_NumRiga) = Item.NumRiga
        ' CodTipo is stored as the numeric string. CodOmaggio, further down, is stored as a Short.
        ItemRow(TableField_CodTipo) = Item.CodTipo.ToString("D")
        ItemRow(TableField_IDArt) = Item.IDArt
        ItemRow(TableField_IDLotto) = Item.IDLotto
        ItemRow(TableField_CodArt) = Item.CodArt
        ItemRow(TableField_IDFornitore) = Item.IDFornitore
        ItemRow(TableField_IDDeposito) = Item.IDDeposito
        ItemRow(TableField_CodArtForn) = Item.CodArtForn
        ItemRow(TableField_CodArtFornCeDi) = Item.CodArtFornCeDi
        ItemRow(TableField_CodVendita) = Item.CodVendita
        ItemRow(TableField_CodLetturaTerm) = Item.CodLetturaTerm
        ItemRow(TableField_QtaConf) = Item.QtaConf
        ItemRow(TableField_Descrizione) = Item.Descrizione
        ItemRow(TableField_DescrArtForn) = Item.DescrArtForn
        ItemRow(TableField_IDUnitaMisura) = Item.IDUnitaMisura
        ' -1 means no unit and gives an empty abbreviation. Any other ID must exist in
        ' UnitaMisura, which needs a primary key for Rows.Find; otherwise Find returns Nothing and
        ' reading Sigla throws.
        If Item.IDUnitaMisura.Equals(-1) Then
            ItemRow(TableField_SiglaUnitaMisura) = String.Empty
        Else
            ItemRow(TableField_SiglaUnitaMisura) = UnitaMisura.Rows.Find(Item.IDUnitaMisura)("Sigla").ToString
        End If
        ItemRow(TableField_PezziCartone) = Item.PezziCartone
        ItemRow(TableField_AliquotaIVA) = Item.AliquotaIVA
        ' Stored as the numeric string of the enum, in the same way as CodTipo.
        ItemRow(TableField_CodStatoArt) = Item.CodStatoArt.ToString("D")
        ItemRow(TableField_FLOrdinabile) = Item.Ordinabile

        ' CodTipoPrezzo is written as the enum itself into the CodTipoListino column.
        ItemRow(TableField_CodTipoListino) = Item.CodTipoPrezzo
        ItemRow(TableField_CostoNettoSconti) = Item.CostoNettoSconti
        ItemRow(TableField_CostoAggVal) = Item.CostoAggVal
        ItemRow(TableField_CostoAggPerc) = Item.CostoAggPerc
        ItemRow(TableField_ScontoVal) = Item.ScontoVal
        ItemRow(TableField_ScontoPerc) = Item.ScontoPerc
        ItemRow(TableField_ScontoMerce) = Item.ScontoMerce
        ItemRow(TableField_Costo) = Item.Costo

        ItemRow(TableField_IDUnitaMisuraAcq) = Item.IDUnitaMisuraAcq
        ' The lookup row is kept because it decides both the FLImballo column and the unit cost
        ' computed next.
        Dim rowUnitaMisuraAcq As DataRow = Nothing
        If Item.IDUnitaMisuraAcq.Equals(-1) Then
            ItemRow(TableField_SiglaUnitaMisuraAcq) = String.Empty
            ItemRow(TableField_UnitaMisuraAcqFLImballo) = False
        Else
            ' As with UnitaMisura, the ID must be present in a keyed UnitaMisuraAcq table, and the
            ' table must have Sigla and FLImballo columns.
            rowUnitaMisuraAcq = UnitaMisuraAcq.Rows.Find(Item.IDUnitaMisuraAcq)
            ItemRow(TableField_SiglaUnitaMisuraAcq) = rowUnitaMisuraAcq("Sigla").ToString
            ItemRow(TableField_UnitaMisuraAcqFLImballo) = rowUnitaMisuraAcq("FLImballo")
        End If
        ' With no acquisition unit, or a unit without FLImballo, CostoNettoSconti is copied as it
        ' is. With FLImballo it is divided by PezziCartone and rounded to three decimals away from
        ' zero, so 10 / 6 = 1.6666… becomes 1.667. PezziCartone must be non-zero on that path.
        If rowUnitaMisuraAcq Is Nothing Then
            ItemRow(TableField_CostoUnitarioNettoSconti) = Item.CostoNettoSconti
        ElseIf CBool(rowUnitaMisuraAcq("FLImballo")) Then
            ItemRow(TableField_CostoUnitarioNettoSconti) = Math.Round((Item.CostoNettoSconti / Item.PezziCartone), 3, MidpointRounding.AwayFromZero)
        Else
            ItemRow(TableField_CostoUnitarioNettoSconti) = Item.CostoNettoSconti
        End If

        ItemRow(TableField_FLEvidenziaDocAcq) = Item.FLEvidenziaDocAcq
        ItemRow(TableField_Quantita) = Item.Quantita
        ItemRow(TableField_QtaMisura) = Item.QtaMisura
        ItemRow(TableField_FLEsportato) = Item.Esportato
        ItemRow(TableField_Nota) = Item.Nota
        ItemRow(TableField_InfoExport) = Item.InfoExport
        ItemRow(TableField_FLOrdDeposito) = Item.OrdDeposito
        ' Parsing the "D" string turns the enum into a Short; for example, OmaggioRivalsaIVA
        ' becomes 2.
        ItemRow(TableField_CodOmaggio) = Short.Parse(Item.TipoOmaggio.ToString("D"))
        ItemRow(TableField_IDDocAcqTestataRif) = Item.IDDocAcqTestataRif
        ItemRow(TableField_NumRigaRif) = Item.NumRigaRif

        ' Lot fields are copied as they are, so a structure without lot data gives an empty Lotto
        ' and the default date.
        ItemRow("Lotto") = Item.Lotto
        ItemRow(TableField_CodTipoLotto) = Item.CodTipoLotto
        ItemRow(TableField_FLConservazioneATMLotto) = Item.ConservazioneATM
        ItemRow(TableField_DataScadenzaLotto) = Item.DataScadenzaLotto
        ItemRow(TableField_CodBilanciaLotto) = Item.CodBilanciaLotto

        ' Each lookup table is optional. When one is given and the ID is not -1, the ID must be
        ' present and the table keyed on it. The code column receives Codice, and the description
        ' column receives "Codice - Descrizione"; for example, code 12 with description Dairy
        ' gives "12 - Dairy".
        If Not RepartiCassa Is Nothing AndAlso Not Item.IDRepartoCassa.Equals(-1) Then
            ' Se esiste un elenco dei reparti cassa, lo cerca nella tabella
            Dim rowReparti As DataRow
            rowReparti = RepartiCassa.Rows.Find(Item.IDRepartoCassa)
            ItemRow(TableField_CodRepartoCassa) = rowReparti("Codice").ToString
            ItemRow(TableField_DescrRepartoCassa) = rowReparti("Codice").ToString & " - " & rowReparti(TableField_Descrizione).ToString
            rowReparti = Nothing
        End If

        'Filling Caregory description
        If Categorie IsNot Nothing AndAlso Not Item.IDCategoria.Equals(-1) Then
            Dim rowCategorie As DataRow
            ' Same lookup pattern as the cash departments, using the category table's Codice and
            ' Descrizione columns.
            rowCategorie = Categorie.Rows.Find(Item.IDCategoria)
            ItemRow(TableField_CodCategoria) = rowCategorie("Codice").ToString
            ItemRow(TableField_DescrCategoria) = rowCategorie("Codice").ToString & " - " & rowCategorie(TableField_Descrizione).ToString
            rowCategorie = Nothing
        End If

        'Filling Classes description
        If Classi IsNot Nothing AndAlso Not Item.IDClasse.Equals(-1) Then
            Dim rowClassi As DataRow
            ' Same lookup pattern, applied to the class table.
            rowClassi = Classi.Rows.Find(Item.IDClasse)
            ItemRow(TableField_CodClasse) = rowClassi("Codice").ToString
            ItemRow(TableField_DescrClasse) = rowClassi("Codice").ToString & " - " & rowClassi(TableField_Descrizione).ToString
            rowClassi = Nothing
        End If

        'Filling Sub Classes description
        If SottoClassi IsNot Nothing AndAlso Not Item.IDSottoClasse.Equals(-1) Then
            Dim rowSottoClassi As DataRow
            ' Same lookup pattern, applied to the sub-class table.
            rowSottoClassi = SottoClassi.Rows.Find(Item.IDSottoClasse)
            ItemRow(TableField_CodSottoClasse) = rowSottoClassi("Codice").ToString
            ItemRow(TableField_DescrSottoClasse) = rowSottoClassi("Codice").ToString & " - " & rowSottoClassi(TableField_Descrizione).ToString
            rowSottoClassi = Nothing
        End If

        'Filling Producers description
        If Produttori IsNot Nothing AndAlso Not Item.IDProduttore.Equals(-1) Then
            ' Only DescrProduttore is filled for producers; CodProduttore keeps whatever value it
            ' had.
            Dim rowProduttori As DataRow
            rowProduttori = Produttori.Rows.Find(Item.IDProduttore)
            ItemRow(TableField_DescrProduttore) = rowProduttori("Codice").ToString & " - " & rowProduttori(TableField_Descrizione).ToString
            rowProduttori = Nothing
        End If


        ' Stock quantities come from the structure, which nothing in this class loads from the
        ' database.
        ItemRow(TableField_QtaGiacenza) = Item.QtaGiacenza
        ItemRow(TableField_QtaMisuraGiacenza) = Item.QtaMisuraGiacenza

        ' Only a row not yet added to a table has its three label flags reset to False. Rows
        ' already in a table keep their current flags.
        If ItemRow.RowState = DataRowState.Detached Then
            ItemRow(TableField_FLStampaEtichettaScaffale) = False
            ItemRow(TableField_FLStampaEtichettaProdotto) = False
            ItemRow(TableField_FLStampaEtichettaLotto) = False
        End If

    End Sub

    ''' <summary>
    ''' Procedura che trasforma una riga di un DataTable nella struttura della Fattura
    ''' </summary>
    ''' <param name="ItemRow">riga del datatable</param>
    '''<param name="IDDocAcqTestata">Se si desidera inserire in una struttura un ID diverso da quello della riga passata.</param>
    Public Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDDocAcqTestata As Long = -1) As DocAcqRiga
        ' Works with rows from ItemList or rows filled by Item2DataRow. IDDocAcqTestata -1, the
        ' default, takes the row's own header ID; any other value overrides it without touching
        ' the row.
        Dim Item As New DocAcqRiga
        Item.SetDefault()

        If IDDocAcqTestata.Equals(-1L) Then
            Item.IDDocAcqTestata = ItemRow(TableField_IDDocAcqTestata)
        Else
            Item.IDDocAcqTestata = IDDocAcqTestata
        End If

        ' NumRiga, CodTipo, IDArt and the other unguarded columns must hold values, because DBNull
        ' there throws on conversion. Guarded columns keep their SetDefault value when null.
        Item.NumRiga = ItemRow(TableField_NumRiga)
        Item.CodTipo = ItemRow(TableField_CodTipo)
        Item.IDArt = ItemRow(TableField_IDArt)
        ' IDLotto keeps -1 when the column is DBNull.
        If ItemRow(TableField_IDLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_IDLotto)) Then
            Item.IDLotto = ItemRow(TableField_IDLotto)
        End If
        Item.IDFornitore = ItemRow(TableField_IDFornitore)
        Item.IDDeposito = ItemRow(TableField_IDDeposito)
        ' ToString turns DBNull into an empty string, so the text columns need no guard.
        Item.CodArtForn = ItemRow(TableField_CodArtForn).ToString.Trim
        Item.CodArtFornCeDi = ItemRow(TableField_CodArtFornCeDi).ToString.Trim
        Item.CodVendita = ItemRow(TableField_CodVendita).ToString.Trim
        Item.CodLetturaTerm = ItemRow(TableField_CodLetturaTerm).ToString.Trim
        Item.QtaConf = ItemRow(TableField_QtaConf)
        Item.Descrizione = ItemRow(TableField_Descrizione).ToString.Trim
        Item.DescrArtForn = ItemRow(TableField_DescrArtForn).ToString.Trim
        Item.IDUnitaMisura = ItemRow(TableField_IDUnitaMisura)

        Item.PezziCartone = ItemRow(TableField_PezziCartone)
        Item.AliquotaIVA = ItemRow(TableField_AliquotaIVA)
        ' CodStatoArt stays 0 when the column is DBNull.
        If ItemRow(TableField_CodStatoArt) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_CodStatoArt)) Then
            Item.CodStatoArt = ItemRow(TableField_CodStatoArt)
        End If
        Item.Ordinabile = ItemRow(TableField_FLOrdinabile)

        Item.CodTipoPrezzo = ItemRow(TableField_CodTipoListino)
        Item.CostoNettoSconti = ItemRow(TableField_CostoNettoSconti)
        Item.CostoAggVal = ItemRow(TableField_CostoAggVal)
        Item.CostoAggPerc = ItemRow(TableField_CostoAggPerc)
        Item.ScontoVal = ItemRow(TableField_ScontoVal)
        ' Unlike GetItem, commas are kept here; only surrounding spaces are removed.
        Item.ScontoPerc = ItemRow(TableField_ScontoPerc).ToString.Trim
        Item.ScontoMerce = ItemRow(TableField_ScontoMerce).ToString.Trim
        Item.Costo = ItemRow(TableField_Costo)

        Item.IDUnitaMisuraAcq = ItemRow(TableField_IDUnitaMisuraAcq)
        If ItemRow(TableField_FLEvidenziaDocAcq) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_FLEvidenziaDocAcq)) Then
            Item.FLEvidenziaDocAcq = ItemRow(TableField_FLEvidenziaDocAcq)
        End If
        ' Quantita has no DBNull guard, while QtaMisura just below keeps 0 when null.
        Item.Quantita = ItemRow(TableField_Quantita)
        If ItemRow(TableField_QtaMisura) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_QtaMisura)) Then
            Item.QtaMisura = ItemRow(TableField_QtaMisura)
        End If

        Item.Nota = ItemRow(TableField_Nota).ToString.Trim
        Item.InfoExport = ItemRow(TableField_InfoExport).ToString.Trim
        If ItemRow(TableField_FLOrdDeposito) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_FLOrdDeposito)) Then
            Item.OrdDeposito = ItemRow(TableField_FLOrdDeposito)
        End If
        If ItemRow(TableField_CodOmaggio) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_CodOmaggio)) Then
            ' CType maps the stored number onto TipoOmaggio without checking that it is a defined
            ' member.
            Item.TipoOmaggio = CType(ItemRow(TableField_CodOmaggio), TipoOmaggio)
        End If
        If ItemRow(TableField_IDDocAcqTestataRif) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_IDDocAcqTestataRif)) Then
            Item.IDDocAcqTestataRif = ItemRow(TableField_IDDocAcqTestataRif)
        End If
        If ItemRow(TableField_NumRigaRif) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_NumRigaRif)) Then
            Item.NumRigaRif = ItemRow(TableField_NumRigaRif)
        End If

        ' All lot columns are optional. Each DBNull keeps the SetDefault value: empty text,
        ' Nessuno, False or the default date.
        If ItemRow("Lotto") IsNot Nothing AndAlso Not IsDBNull(ItemRow("Lotto")) Then Item.Lotto = ItemRow("Lotto").ToString.Trim
        If ItemRow(TableField_CodTipoLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_CodTipoLotto)) Then Item.CodTipoLotto = CType(ItemRow(TableField_CodTipoLotto), ArticoloStoricoLotti.Tipo)
        If ItemRow(TableField_FLConservazioneATMLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_FLConservazioneATMLotto)) Then Item.ConservazioneATM = CBool(ItemRow(TableField_FLConservazioneATMLotto))
        If ItemRow(TableField_DataScadenzaLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_DataScadenzaLotto)) Then Item.DataScadenzaLotto = CDate(ItemRow(TableField_DataScadenzaLotto))
        If ItemRow(TableField_CodBilanciaLotto) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_CodBilanciaLotto)) Then Item.CodBilanciaLotto = ItemRow(TableField_CodBilanciaLotto).ToString.Trim

        ' TimeStamp is copied without a guard, so a row never saved hands DBNull to the structure,
        ' and UpdItem or DelItem would then send that as the row version.
        Item.TimeStamp = ItemRow(TableField_TimeStampCol)
        Return Item
    End Function

#End Region

#Region "Constructor & Disposer"
    ''' <summary>
    ''' Opens the connection during construction, so a connection failure surfaces here rather than
    ''' at the first query.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParameters)
        _DBParams = DBParams
        _DBConn = (New MSSqlServer).OpenDBConn(_DBParams, 400, 120)
    End Sub

    ''' <summary>
    ''' Leaves both the connection and _DBParams unset. InitDBConn must run before any method that
    ''' touches the database, and CodArtFornOK needs the DBParams that InitDBConn stores.
    ''' </summary>
    Public Sub New()
        _DBConn = Nothing
    End Sub

    ''' <summary>
    ''' Sets _DBParams and opens the connection.
    ''' </summary>
    Public Sub InitDBConn(ByVal DBParams As DBParameters)
        ' Assigns a newly opened connection to _DBConn, using the same arguments as the
        ' DBParameters constructor.
        _DBParams = DBParams
        _DBConn = (New MSSqlServer).OpenDBConn(DBParams, 400, 120)
    End Sub


    ''' <summary>
    ''' Set after the first Dispose call, so later calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only an open connection is closed and disposed. The field is then cleared to Nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing AndAlso _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' Called after the cleanup above has run, in the usual IDisposable pattern.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
