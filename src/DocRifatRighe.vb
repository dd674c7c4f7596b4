' Maps the detail rows of a document header between SQL Server, the DocRifatRiga structure and
' DataRows laid out like the view. The constructor opens one connection that every instance method
' uses until Dispose, while Item2DataRow and DataRow2Item are Shared and touch no database. Writes
' go through stored procedures that return a fresh TimeStamp into the ByRef item. UpdItem and
' DelItem send back the TimeStamp the item already holds, so an item should come from AddItem,
' GetItem or DataRow2Item before it is changed or deleted. CheckItem validates an item in memory
' and returns the first rule it breaks.
Option Explicit On

Public Class DocRifatRighe
    Implements IDisposable

#Region " Const "
    ''' <summary>
    ''' Writes, deletes and GetItem use the table; GetNumRiga and ItemList read the view. The
    ''' constants after the view-fields comment are read only from the view, which is why GetNumRiga
    ''' filters on CodArt there.
    ''' </summary>
    Public Const TableName As String = "DocRifatRighe"
    Public Const ViewName As String = "viewDocRifatRighe"
    Public Const TableField_IDDocRifatTestata As String = "IDDocRifatTestata"
    Public Const TableField_NumRiga As String = "NumRiga"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_IDUnitaMisura As String = "IDUnitaMisura"
    Public Const TableField_CodAliquotaIVA As String = "CodAliquotaIVA"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
    Public Const TableField_Prezzo As String = "Prezzo"
    Public Const TableField_ScontoVal As String = "ScontoVal"
    Public Const TableField_ScontoPerc As String = "ScontoPerc"
    Public Const TableField_CostoAggVal As String = "CostoAggVal"
    Public Const TableField_CostoAggPerc As String = "CostoAggPerc"
    Public Const TableField_PrezzoNetto As String = "PrezzoNetto"
    Public Const TableField_Quantita As String = "Quantita"
    Public Const TableField_QtaMisura As String = "QtaMisura"
    Public Const TableField_Imponibile As String = "Imponibile"
    Public Const TableField_Imposta As String = "Imposta"
    Public Const TableField_IDDocRifatTestataRif As String = "IDDocRifatTestataRif"
    Public Const TableField_NumRigaRif As String = "NumRigaRif"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_CodOmaggio As String = "CodOmaggio"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ' Campi della Viste
    Public Const TableField_Totale As String = "Totale"
    Public Const TableField_SiglaUnitaMisura As String = "SiglaUnitaMisura"
    Public Const TableField_UnitaMisuraFLImballo As String = "UnitaMisuraFLImballo"
    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_CodTipoVendArt As String = "CodTipoVendArt"

    'Caption campi vista
    Public Const CaptionField_CodArt As String = "Cod. Art."
    Public Const CaptionField_Descrizione As String = "Descrizione"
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

#End Region

#Region " Structures "

    ''' <summary>
    ''' Row kind, saved through ToString("D") as its number, so Articolo is sent as "1" and Nota as
    ''' "3"; GetItem and DataRow2Item cast the stored number back.
    ''' </summary>
    Enum Tipo As Short
        Articolo = 1
        Valorizzata = 2
        Nota = 3
    End Enum

    ''' <summary>
    ''' Gift kind, written to the CodOmaggio column the same numeric way: Nessuno 0, Omaggio 1,
    ''' OmaggioRivalsaIVA 2.
    ''' </summary>
    Enum TipoOmaggio As Short
        Nessuno = 0
        Omaggio = 1
        OmaggioRivalsaIVA = 2
    End Enum

    ''' <summary>
    ''' One detail row in memory; IDDocRifatTestata and NumRiga locate it for GetItem and DelItem.
    ''' CodArt and CodTipoVendArt are filled by DataRow2Item from a view-shaped row; GetItem reads
    ''' the table and leaves them at their defaults.
    ''' </summary>
    Public Structure DocRifatRiga
        Public IDDocRifatTestata As Long
        Public NumRiga As Integer
        Public CodTipo As DocRifatRighe.Tipo
        Public IDArt As Integer
        Public Descrizione As String
        Public IDUnitaMisura As Integer
        Public CodAliquotaIVA As String
        Public AliquotaIVA As Decimal
        Public Prezzo As Decimal
        Public ScontoVal As Decimal
        Public ScontoPerc As String
        Public CostoAggVal As Decimal
        Public CostoAggPerc As Decimal
        Public PrezzoNetto As Decimal
        Public Quantita As Decimal
        Public QtaMisura As Decimal
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public IDDocRifatTestataRif As Long
        Public NumRigaRif As Integer
        Public Nota As String
        Public TipoOmaggio As DocRifatRighe.TipoOmaggio
        Public TimeStamp As Object

        'Valorizzati dalla vista
        Public CodArt As String
        Public CodTipoVendArt As TPAnag.Articoli.Articoli.TipoVendArt

        ''' <summary>
        ''' Sets the IDs and NumRiga to -1, the value CheckItem and Item2DataRow test for a missing
        ''' unit of measure, the row kind to Articolo, texts to empty and the gift kind to Nessuno.
        ''' AliquotaIVA defaults to 0, not -1, so a defaulted row passes the IVA check in CheckItem.
        ''' </summary>
        Public Sub SetDefault()
            Me.IDDocRifatTestata = -1
            Me.NumRiga = -1
            Me.CodTipo = DocRifatRighe.Tipo.Articolo
            Me.IDArt = -1
            Me.Descrizione = String.Empty
            Me.IDUnitaMisura = -1
            Me.CodAliquotaIVA = String.Empty
            Me.AliquotaIVA = 0
            Me.Prezzo = 0
            Me.ScontoVal = 0
            Me.ScontoPerc = String.Empty
            Me.CostoAggVal = 0
            Me.CostoAggPerc = 0
            Me.PrezzoNetto = 0
            Me.Quantita = 0
            Me.QtaMisura = 0
            Me.IDDocRifatTestataRif = -1
            Me.NumRigaRif = -1
            Me.Nota = String.Empty
            Me.TipoOmaggio = DocRifatRighe.TipoOmaggio.Nessuno
            Me.TimeStamp = Nothing

            Me.CodArt = String.Empty
            Me.CodTipoVendArt = TPAnag.Articoli.Articoli.TipoVendArt.Riga
        End Sub
    End Structure

    ''' <summary>
    ''' Results of CheckItem; only one is returned, tested in the order Quantita, unit of measure,
    ''' IVA rate.
    ''' </summary>
    Enum CheckItemResult As Integer
        OK = 0
        UnitaMisuraObbligatoria = 1
        QuantitaValoreErrata = 2
        AliquotaIVAErrata = 3
    End Enum
#End Region

#Region " Properties "

#End Region

#Region " Methods "
    ''' <summary>
    ''' Looks up NumRiga in the view for one header and article code and returns it, or -1 when
    ''' ExecuteScalar gives back Nothing; -1 is also the NumRiga SetDefault uses for an unset row.
    ''' </summary>
    Public Function GetNumRiga(ByVal IDDocRifatTestata As Long, ByVal CodArt As String) As Integer
        Dim SQLQuery As String = "SELECT {0} FROM {1} WHERE IDDocRifatTestata = {2} AND CodArt = '{3}' "
        ' CodArt is placed inside quotes in the SQL text, so a Nothing code becomes an empty
        ' string and each single quote is doubled, e.g. A'B becomes 'A''B'; the header ID is a
        ' Long and goes in as a number.
        SQLQuery = String.Format(SQLQuery, TableField_NumRiga, ViewName, IDDocRifatTestata, If(CodArt, String.Empty).Replace("'", "''"))

        Dim NumRiga As Integer = -1

        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        Dim retObj As Object = MSSqlSrv.ExecuteScalar(SQLQuery, Me._DBConn)
        If retObj IsNot Nothing Then
            NumRiga = CType(retObj, Integer)
        End If

        Return NumRiga
    End Function

    ''' <summary>
    ''' Inserts one row through uspInsDocRifatRighe. The name and value arrays are written in the
    ''' same order, so a new column must go at the same position in both. The last slot is the
    ''' timestamp, sent as Nothing and read back into Item.TimeStamp after the call, which is why
    ''' Item is ByRef.
    ''' </summary>
    Public Sub AddItem(ByRef Item As DocRifatRighe.DocRifatRiga)
        Dim SPP As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsDocRifatRighe",
                                                                     "@" & TableField_TimeStampCol,
                                                                     Nothing)

        With SPP
            .ParametersName = {"@" & TableField_IDDocRifatTestata,
                               "@" & TableField_NumRiga,
                               "@" & TableField_CodTipo,
                               "@" & TableField_IDArt,
                               "@" & TableField_Descrizione,
                               "@" & TableField_IDUnitaMisura,
                               "@" & TableField_CodAliquotaIVA,
                               "@" & TableField_AliquotaIVA,
                               "@" & TableField_Prezzo,
                               "@" & TableField_ScontoVal,
                               "@" & TableField_ScontoPerc,
                               "@" & TableField_CostoAggVal,
                               "@" & TableField_CostoAggPerc,
                               "@" & TableField_PrezzoNetto,
                               "@" & TableField_Quantita,
                               "@" & TableField_QtaMisura,
                               "@" & TableField_Imponibile,
                               "@" & TableField_Imposta,
                               "@" & TableField_IDDocRifatTestataRif,
                               "@" & TableField_NumRigaRif,
                               "@" & TableField_Nota,
                               "@" & TableField_CodOmaggio,
                               "@" & TableField_TimeStampCol}
            ' Enums go out as their numeric text through ToString("D"), e.g. TipoOmaggio.Omaggio
            ' as "1" and Tipo.Valorizzata as "2", not as member names.
            .ParametersValue = {Item.IDDocRifatTestata,
                                Item.NumRiga,
                                Item.CodTipo.ToString("D"),
                                Item.IDArt,
                                Item.Descrizione,
                                Item.IDUnitaMisura,
                                Item.CodAliquotaIVA,
                                Item.AliquotaIVA,
                                Item.Prezzo,
                                Item.ScontoVal,
                                Item.ScontoPerc,
                                Item.CostoAggVal,
                                Item.CostoAggPerc,
                                Item.PrezzoNetto,
                                Item.Quantita,
                                Item.QtaMisura,
                                Item.Imponibile,
                                Item.Imposta,
                                Item.IDDocRifatTestataRif,
                                Item.NumRigaRif,
                                Item.Nota,
                                Item.TipoOmaggio.ToString("D"),
                                Nothing}
        End With

        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        MSSqlSrv.ExecStoredProcedure(SPP, Me._DBConn, TPCommonDB.MSSqlServer.ReturnValueType.ExecReturnValue, 360)
        ' Debug line written to the file logger once the procedure call has returned. QtaMisura
        ' and PrezzoNetto use three decimals with grouping in the current culture, e.g. 1234.5
        ' prints as 1.234,500 under Italian settings or 1,234.500 under the invariant culture,
        ' while Quantita uses its default text.
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Debug,
                              TPCommon.Log.LoggerType.File,
                              String.Format("Save riga DocRifat IDDocRifatTestata:{0} NumRiga:{1} IDArt:{2} Quantita:{3} QtaMisura:{4:#,##0.000} PrezzoNetto:{5:#,##0.000}",
                                            Item.IDDocRifatTestata,
                                            Item.NumRiga,
                                            Item.IDArt,
                                            Item.Quantita,
                                            Item.QtaMisura,
                                            Item.PrezzoNetto),
                              Nothing,
                              Nothing)
        Item.TimeStamp = SPP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As DocRifatRighe.DocRifatRiga)
        Dim SPP As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspUpdDocRifatRighe",
                                                                     "@" & TableField_TimeStampCol,
                                                                     Nothing)

        With SPP
            .ParametersName = {"@" & TableField_IDDocRifatTestata,
                               "@" & TableField_NumRiga,
                               "@" & TableField_CodTipo,
                               "@" & TableField_IDArt,
                               "@" & TableField_Descrizione,
                               "@" & TableField_IDUnitaMisura,
                               "@" & TableField_CodAliquotaIVA,
                               "@" & TableField_AliquotaIVA,
                               "@" & TableField_Prezzo,
                               "@" & TableField_ScontoVal,
                               "@" & TableField_ScontoPerc,
                               "@" & TableField_CostoAggVal,
                               "@" & TableField_CostoAggPerc,
                               "@" & TableField_PrezzoNetto,
                               "@" & TableField_Quantita,
                               "@" & TableField_QtaMisura,
                               "@" & TableField_Imponibile,
                               "@" & TableField_Imposta,
                               "@" & TableField_IDDocRifatTestataRif,
                               "@" & TableField_NumRigaRif,
                               "@" & TableField_Nota,
                               "@" & TableField_CodOmaggio,
                               "@OriginalTimeStampCol",
                               "@" & TableField_TimeStampCol}
            .ParametersValue = {Item.IDDocRifatTestata,
                                Item.NumRiga,
                                Item.CodTipo.ToString("D"),
                                Item.IDArt,
                                Item.Descrizione,
                                Item.IDUnitaMisura,
                                Item.CodAliquotaIVA,
                                Item.AliquotaIVA,
                                Item.Prezzo,
                                Item.ScontoVal,
                                Item.ScontoPerc,
                                Item.CostoAggVal,
                                Item.CostoAggPerc,
                                Item.PrezzoNetto,
                                Item.Quantita,
                                Item.QtaMisura,
                                Item.Imponibile,
                                Item.Imposta,
                                Item.IDDocRifatTestataRif,
                                Item.NumRigaRif,
                                Item.Nota,
                                Item.TipoOmaggio.ToString("D"),
                                Item.TimeStamp,
                                Nothing}
        End With

        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        MSSqlSrv.ExecStoredProcedure(SPP, Me._DBConn, TPCommonDB.MSSqlServer.ReturnValueType.ExecReturnValue, 360)
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Debug,
                              TPCommon.Log.LoggerType.File,
                              String.Format("Save riga DocRifat IDDocRifatTestata:{0} NumRiga:{1} IDArt:{2} Quantita:{3} QtaMisura:{4:#,##0.000} PrezzoNetto:{5:#,##0.000}",
                                            Item.IDDocRifatTestata,
                                            Item.NumRiga,
                                            Item.IDArt,
                                            Item.Quantita,
                                            Item.QtaMisura,
                                            Item.PrezzoNetto),
                              Nothing,
                              Nothing)
        Item.TimeStamp = SPP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Deletes one row by header ID and NumRiga, also passing its TimeStamp. The item is ByVal
    ''' because no timestamp is read back, and the log line follows the procedure call.
    ''' </summary>
    Public Sub DelItem(ByVal Item As DocRifatRighe.DocRifatRiga)
        Dim SPP As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspDelDocRifatRighe", Nothing, Nothing)
        With SPP
            .ParametersName = {"@" & TableField_IDDocRifatTestata, "@" & TableField_NumRiga, "@" & TableField_TimeStampCol}
            .ParametersValue = {Item.IDDocRifatTestata, Item.NumRiga, Item.TimeStamp}
        End With

        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        MSSqlSrv.ExecStoredProcedure(SPP, Me._DBConn, TPCommonDB.MSSqlServer.ReturnValueType.ExecReturnValue, 360)

        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Debug,
                              TPCommon.Log.LoggerType.File,
                              String.Format("Delete riga DocRifat Num:{0} DocAcq ID:{1}",
                                            Item.NumRiga,
                                            Item.IDDocRifatTestata),
                              Nothing,
                              Nothing)
    End Sub

    ''' <summary>
    ''' Reads one row straight from the table, so the view-only fields CodArt and CodTipoVendArt
    ''' keep their SetDefault values. When no row matches, the defaulted item is returned with
    ''' IDDocRifatTestata and NumRiga at -1, which callers can test.
    ''' </summary>
    Public Function GetItem(ByVal IDDocRifatTestata As Long, ByVal NumRiga As Integer) As DocRifatRighe.DocRifatRiga
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDDocRifatTestata = {1} AND NumRiga = {2}",
                                               TableName, IDDocRifatTestata, NumRiga)
        Dim dr As SqlClient.SqlDataReader

        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        dr = MSSqlSrv.ExecuteReader(SQLQuery, Me._DBConn, CommandBehavior.SingleResult, 360)

        Dim Item As New DocRifatRighe.DocRifatRiga
        Item.SetDefault()

        Try
            ' Each column is cast directly; CType of a DBNull to a number raises an exception, and
            ' the Finally block still closes the reader.
            If dr.Read Then
                Item.IDDocRifatTestata = CType(dr(TableField_IDDocRifatTestata), Long)
                Item.NumRiga = CType(dr(TableField_NumRiga), Integer)
                Item.CodTipo = CType(dr(TableField_CodTipo), DocRifatRighe.Tipo)
                Item.IDArt = CType(dr(TableField_IDArt), Integer)
                Item.Descrizione = dr("Descrizione").ToString
                Item.IDUnitaMisura = CType(dr(TableField_IDUnitaMisura), Integer)
                Item.CodAliquotaIVA = dr(TableField_CodAliquotaIVA).ToString
                Item.AliquotaIVA = CType(dr(TableField_AliquotaIVA), Decimal)
                Item.Prezzo = CType(dr("Prezzo"), Decimal)
                Item.ScontoVal = CType(dr(TableField_ScontoVal), Decimal)
                Item.ScontoPerc = dr(TableField_ScontoPerc).ToString
                Item.CostoAggVal = CType(dr(TableField_CostoAggVal), Decimal)
                Item.CostoAggPerc = CType(dr(TableField_CostoAggPerc), Decimal)
                Item.PrezzoNetto = CType(dr(TableField_PrezzoNetto), Decimal)
                Item.Quantita = CType(dr(TableField_Quantita), Decimal)
                Item.QtaMisura = CType(dr(TableField_QtaMisura), Decimal)
                Item.Imponibile = CType(dr("Imponibile"), Decimal)
                Item.Imposta = CType(dr("Imposta"), Decimal)
                Item.IDDocRifatTestataRif = CType(dr(TableField_IDDocRifatTestataRif), Long)
                Item.NumRigaRif = CType(dr(TableField_NumRigaRif), Integer)
                Item.Nota = dr("Nota").ToString
                Item.TipoOmaggio = CType(dr(TableField_CodOmaggio), DocRifatRighe.TipoOmaggio)
                Item.TimeStamp = dr(TableField_TimeStampCol)
            End If

        Finally
            dr.Close()
        End Try
        Return Item
    End Function

    ''' <summary>
    ''' Reads from the view, so the result carries the view columns that Item2DataRow fills and
    ''' DataRow2Item reads. Fields, Filter and Sort go in as SQL text, and a blank Filter or Sort
    ''' adds nothing, e.g. Sort "NumRiga" with no Filter gives SELECT * FROM viewDocRifatRighe ORDER
    ''' BY NumRiga.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                             Optional ByVal Filter As String = Nothing,
                             Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If

        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then
            SQLQuery += " WHERE " & Filter
        End If
        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then
            SQLQuery += " ORDER BY " & Sort
        End If

        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        ' IDDocRifatTestata and NumRiga, the pair GetItem and DelItem locate a row by, are handed
        ' to GetDataTable with the query; the table is then named DocRifatRighe rather than after
        ' the view.
        Dim dt As DataTable = MSSqlSrv.GetDataTable(SQLQuery, Me._DBConn, {TableField_IDDocRifatTestata, TableField_NumRiga}, 360)
        dt.TableName = TableName
        Return dt
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and only the first failure is returned, e.g. Quantita 0 with
    ''' IDUnitaMisura -1 gives QuantitaValoreErrata. The unit is checked only once Quantita is
    ''' non-zero. -1 marks a missing unit or rate, and a negative Quantita passes. Item is not
    ''' changed despite ByRef.
    ''' </summary>
    Public Function CheckItem(ByRef Item As DocRifatRighe.DocRifatRiga) As DocRifatRighe.CheckItemResult
        Dim Result As DocRifatRighe.CheckItemResult

        If Item.Quantita.Equals(0D) Then
            Result = DocRifatRighe.CheckItemResult.QuantitaValoreErrata
        ElseIf Item.IDUnitaMisura.Equals(-1) Then
            Result = DocRifatRighe.CheckItemResult.UnitaMisuraObbligatoria
        ElseIf Item.AliquotaIVA.Equals(-1D) Then
            Result = DocRifatRighe.CheckItemResult.AliquotaIVAErrata
        Else
            Result = DocRifatRighe.CheckItemResult.OK
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Copies a structure into a row laid out like the view, including view-only columns, two of
    ''' them looked up in the tables passed in. TimeStampCol is not written, so the row keeps the
    ''' timestamp it already had, and DataRow2Item later returns that value for UpdItem or DelItem.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As DocRifatRighe.DocRifatRiga,
                                   ByRef ItemRow As DataRow,
                                   ByRef UnitaMisura As DataTable,
                                   ByRef AliquoteIVA As DataTable)
        With Item
            ItemRow(TableField_IDDocRifatTestata) = .IDDocRifatTestata
            ItemRow(TableField_NumRiga) = .NumRiga
            ItemRow(TableField_CodTipo) = .CodTipo
            ItemRow(TableField_IDArt) = .IDArt
            ItemRow("Descrizione") = .Descrizione
            ItemRow(TableField_IDUnitaMisura) = .IDUnitaMisura
            ' An empty CodAliquotaIVA is replaced by the Codice of the first AliquoteIVA row whose
            ' Aliquota equals the rate. The invariant culture keeps a dot in the filter, e.g. 22.5
            ' gives Aliquota = 22.5 rather than 22,5 under Italian settings. When no row matches,
            ' the (0) index on the empty Select result throws.
            If String.IsNullOrEmpty(.CodAliquotaIVA) Then
                ItemRow(TableField_CodAliquotaIVA) = AliquoteIVA.Select("Aliquota" & " = " & .AliquotaIVA.ToString(Globalization.CultureInfo.InvariantCulture))(0).Item("Codice").ToString
            Else
                ItemRow(TableField_CodAliquotaIVA) = .CodAliquotaIVA
            End If
            ItemRow(TableField_AliquotaIVA) = .AliquotaIVA
            ItemRow("Prezzo") = .Prezzo
            ItemRow(TableField_ScontoVal) = .ScontoVal
            ItemRow(TableField_ScontoPerc) = .ScontoPerc
            ItemRow(TableField_CostoAggVal) = .CostoAggVal
            ItemRow(TableField_CostoAggPerc) = .CostoAggPerc
            ItemRow(TableField_PrezzoNetto) = .PrezzoNetto
            ItemRow(TableField_Quantita) = .Quantita
            ItemRow(TableField_QtaMisura) = .QtaMisura
            ItemRow("Imponibile") = .Imponibile
            ItemRow("Imposta") = .Imposta
            ItemRow(TableField_IDDocRifatTestataRif) = .IDDocRifatTestataRif
            ItemRow(TableField_NumRigaRif) = .NumRigaRif
            ItemRow("Nota") = .Nota
            ' CodOmaggio is stored as a Short parsed from the enum's numeric text, e.g.
            ' OmaggioRivalsaIVA gives "2" and then 2.
            ItemRow(TableField_CodOmaggio) = Short.Parse(.TipoOmaggio.ToString("D"))
            ' IDUnitaMisura -1 leaves the symbol empty. Any other ID goes through Rows.Find, which
            ' needs UnitaMisura to have a primary key on that ID; an ID that is not found returns
            ' Nothing, and reading Sigla then fails.
            If .IDUnitaMisura.Equals(-1) Then
                ItemRow(TableField_SiglaUnitaMisura) = String.Empty
            Else
                ItemRow(TableField_SiglaUnitaMisura) = UnitaMisura.Rows.Find(.IDUnitaMisura).Item("Sigla").ToString
            End If
            ItemRow(TableField_CodArt) = .CodArt
            ItemRow(TableField_CodTipoVendArt) = .CodTipoVendArt

            ' Derived here, since AddItem and UpdItem do not send it, e.g. Imponibile 100 and
            ' Imposta 22 give 122.
            ItemRow("Totale") = .Imponibile + .Imposta
            ' Always False from this method, whatever the unit of measure.
            ItemRow(TableField_UnitaMisuraFLImballo) = False
        End With
    End Sub

    ''' <summary>
    ''' Reverse of Item2DataRow. It needs every column it reads to exist in the row's table,
    ''' including the view-only CodArt and CodTipoVendArt, as in a row from ItemList called with all
    ''' fields; a missing column raises an exception.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow,
                                        Optional ByVal IDDocRifatTestata As Long = -1) As DocRifatRighe.DocRifatRiga
        Dim Item As New DocRifatRighe.DocRifatRiga
        Item.SetDefault()

        With Item
            .IDDocRifatTestata = IDDocRifatTestata
            .NumRiga = CType(ItemRow(TableField_NumRiga), Integer)
            .CodTipo = CType(ItemRow(TableField_CodTipo), DocRifatRighe.Tipo)
            .IDArt = CType(ItemRow(TableField_IDArt), Integer)
            .Descrizione = ItemRow("Descrizione").ToString
            .IDUnitaMisura = CType(ItemRow(TableField_IDUnitaMisura), Integer)
            .CodAliquotaIVA = ItemRow(TableField_CodAliquotaIVA).ToString
            .AliquotaIVA = CType(ItemRow(TableField_AliquotaIVA), Decimal)
            .Prezzo = CType(ItemRow("Prezzo"), Decimal)
            .ScontoVal = CType(ItemRow(TableField_ScontoVal), Decimal)
            .ScontoPerc = ItemRow(TableField_ScontoPerc).ToString
            .CostoAggVal = CType(ItemRow(TableField_CostoAggVal), Decimal)
            .CostoAggPerc = CType(ItemRow(TableField_CostoAggPerc), Decimal)
            .PrezzoNetto = CType(ItemRow(TableField_PrezzoNetto), Decimal)
            .Quantita = CType(ItemRow(TableField_Quantita), Decimal)
            .QtaMisura = CType(ItemRow(TableField_QtaMisura), Decimal)
            .Imponibile = CType(ItemRow("Imponibile"), Decimal)
            .Imposta = CType(ItemRow("Imposta"), Decimal)
            .IDDocRifatTestataRif = CType(ItemRow(TableField_IDDocRifatTestataRif), Long)
            .NumRigaRif = CType(ItemRow(TableField_NumRigaRif), Integer)
            .Nota = ItemRow("Nota").ToString
            ' A missing or DBNull gift code leaves TipoOmaggio at Nessuno from SetDefault; the
            ' other numeric columns are cast directly and have no such fallback.
            If ItemRow(TableField_CodOmaggio) IsNot Nothing AndAlso Not IsDBNull(ItemRow(TableField_CodOmaggio)) Then
                .TipoOmaggio = CType(ItemRow(TableField_CodOmaggio), DocRifatRighe.TipoOmaggio)
            End If
            ' IDDocRifatTestata comes from the argument (default -1), never from the row.
            .TimeStamp = ItemRow(TableField_TimeStampCol)
            .CodArt = ItemRow(TableField_CodArt).ToString
            .CodTipoVendArt = CType(ItemRow(TableField_CodTipoVendArt), TPAnag.Articoli.Articoli.TipoVendArt)
        End With

        Return Item
    End Function

    ''' <summary>
    ''' Deletes every row of one header in one statement, with no timestamp, unlike DelItem, e.g. ID
    ''' 42 gives DELETE FROM DocRifatRighe WHERE IDDocRifatTestata = 42.
    ''' </summary>
    Public Sub ClearAllRows(ByVal IDDocRifatTestata As Long)
        Dim SQLQuery As String = "DELETE FROM {0} WHERE IDDocRifatTestata = {1}"
        SQLQuery = String.Format(SQLQuery, TableName, IDDocRifatTestata)

        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        MSSqlSrv.ExecuteNonQuery(SQLQuery, Me._DBConn, 30)
    End Sub

#End Region

#Region " New & Dispose "
    ''' <summary>
    ''' Opened in the constructor and used by every instance method; the Shared methods do not need
    ''' it.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing
    Private _DBParams As TPCommonDB.MSSqlServer.DBParameters

    Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)
        Me._DBParams = DBParams
        Dim MSSqlSrv As New TPCommonDB.MSSqlServer
        Me._DBConn = MSSqlSrv.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' Closes and releases the connection only when disposing and the connection is open;
    ''' disposedValue is set on every call, so later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Me._DBConn.State = ConnectionState.Open Then
                    Me._DBConn.Close()
                    Me._DBConn.Dispose()
                    Me._DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
