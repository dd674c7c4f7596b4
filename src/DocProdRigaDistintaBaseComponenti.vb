Imports System.Data.SqlClient
Imports System.Globalization
Imports TPCommonDB.MSSqlServer
Imports TPAnag.ComponentiDistintaBase
Imports TPAnag.ComponentiDistintaBase.Tipo

Public Class DocProdRigaDistintaBaseComponenti
    Implements IDisposable

    ''' <summary>
    ''' Opened once in the constructor and shared by every query and stored-procedure call of the
    ''' instance until Dispose closes it.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

#Region " Costanti "

    ''' <summary>
    ''' Inserts go through a stored procedure against this table, while ItemList reads from the
    ''' view, which also supplies the description and unit-symbol columns declared below.
    ''' </summary>
    Public Const TableName As String = "DocProdRiga_DistintaBaseComp"
    Public Const ViewName As String = "viewDocProdRiga_DistintaBaseComp"

    Public Const TableField_IDDocProdTestata As String = "IDDocProdTestata"
    Public Const TableField_NumRiga As String = "NumRiga"
    Public Const TableField_IDCompDistintaBase As String = "IDCompDistintaBase"
    Public Const TableField_NumRigaDistintaBase As String = "NumRigaDistintaBase"
    Public Const TableField_DescrCompDistintaBase As String = "DescrCompDistintaBase"
    Public Const TableField_CodTipoCompDistintaBase As String = "CodTipoCompDistintaBase"
    Public Const TableField_IDUnitaMisuraCompDistintaBase As String = "IDUnitaMisuraCompDistintaBase"
    Public Const TableField_QuantitaCompDistintaBase As String = "QuantitaCompDistintaBase"
    Public Const TableField_PercScartoCompDistintaBase As String = "PercScartoCompDistintaBase"
    Public Const TableField_QtaScartoCompDistintaBase As String = "QtaScartoCompDistintaBase"
    Public Const TableField_CostoScartoCompDistintaBase As String = "CostoScartoCompDistintaBase"
    Public Const TableField_CostoUnitarioCompDistintaBase As String = "CostoUnitarioCompDistintaBase"
    Public Const TableField_CostoCompDistintaBase As String = "CostoCompDistintaBase"
    Public Const TableField_FLFissoCompDistintaBase As String = "FLFissoCompDistintaBase"
    Public Const TableField_IDUnitaMisura As String = "IDUnitaMisura"
    Public Const TableField_QtaCalcolataCompDistintaBase As String = "QtaCalcolataCompDistintaBase"
    Public Const TableField_Quantita As String = "Quantita"
    Public Const TableField_QtaLordaScarto As String = "QtaLordaScarto"
    Public Const TableField_Costo As String = "Costo"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_DescrTipoCompDistintaBase As String = "DescrTipoCompDistintaBase"
    Public Const TableField_SiglaUMCompDistitnaBase As String = "SiglaUMCompDistintaBase"
    Public Const TableField_SiglaUMRifCompDistitnaBase As String = "SiglaUMRifCompDistintaBase"
    Public Const TableField_CoefConvUMRifCompDistintaBase As String = "CoefConvUMRifCompDistintaBase"
    Public Const TableField_SiglaUM As String = "SiglaUM"

    ''' <summary>
    ''' Display captions are paired with the TableField constants that share the same suffix.
    ''' </summary>
    Public Const CaptionField_DescrCompDistintaBase As String = "Descrizione"
    Public Const CaptionField_DescrTipoCompDistintaBase As String = "Tipo"
    Public Const CaptionField_FLFissoCompDistintaBase As String = "Fisso"
    Public Const CaptionField_SiglaUMCompDistitnaBase As String = "U.M."
    Public Const CaptionField_QuantitaCompDistintaBase As String = "Quantità"
    Public Const CaptionField_PercScartoCompDistintaBase As String = "% Scarto"
    Public Const CaptionField_CostoCompDistintaBase As String = "Costo"
    Public Const CaptionField_SiglaUM As String = "U.M."
    Public Const CaptionField_QtaCalcolataCompDistintaBase As String = "Q.tà Calcolata"
    Public Const CaptionField_QtaScartoCompDistintaBase As String = "Q.tà Scarto"
    Public Const CaptionField_CostoScartoCompDistintaBase As String = "Costo Scarto"
    Public Const CaptionField_Quantita As String = "Quantità"
    Public Const CaptionField_Costo As String = "Costo"
    Public Const CaptionField_Nota As String = "Nota"

#End Region

#Region " Funzioni "

    ''' <summary>
    ''' Each row is converted with DataRow2Item and inserted one at a time, so the rows must carry
    ''' every column that DataRow2Item reads, including the computed scrap quantity that ItemList
    ''' adds. IDDocProdTestata overrides the row's own header id unless it is -1. A Nothing table
    ''' inserts nothing.
    ''' </summary>
    Public Sub AddItems(ByVal IDDocProdTestata As Long, ByVal Items As DataTable)
        Dim Item As DocProdRigaDistintaBaseComponente
        If Items IsNot Nothing Then
            For Each ItemRow As DataRow In Items.Rows
                Item = DataRow2Item(ItemRow, IDDocProdTestata)
                AddItem(Item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Item is ByRef so the caller's structure receives the timestamp written back after the
    ''' insert. The parameter names and values are matched by position, so both arrays must keep the
    ''' same order and length.
    ''' </summary>
    Public Sub AddItem(ByRef Item As DocProdRigaDistintaBaseComponente)
        ' @TimeStampCol is the parameter whose value the procedure hands back through
        ' TimeStampFieldValue, so the value array passes Nothing for it.
        Dim SPProp As New StoredProcedureProperty("uspInsDocProdRigaDistintaBaseComp", "@TimeStampCol", Nothing)
        SPProp.ParametersName = New String() {"@IDDocProdTestata", "@NumRiga", "@IDCompDistintaBase", "@NumRigaDistintaBase", "@DescrCompDistintaBase", "@CodTipoCompDistintaBase", "@IDUnitaMisuraCompDistintaBase", "@QuantitaCompDistintaBase", "@PercScartoCompDistintaBase", "@CostoUnitarioCompDistintaBase", "@CostoCompDistintaBase", "@FLFissoCompDistintaBase", "@IDUnitaMisura", "@QtaCalcolataCompDistintaBase", "@Quantita", "@QtaLordaScarto", "@Costo", "@Nota", "@TimeStampCol"}
        ' The enum type code is sent as its numeric string through format "D", not as its name.
        SPProp.ParametersValue = New Object() {Item.IDDocProdTestata, Item.NumRiga, Item.IDCompDistintaBase, Item.NumRigaDistintaBase, Item.DescrCompDistintaBase, Item.CodTipoCompDistintaBase.ToString("D"), Item.IDUnitaMisuraCompDistintaBase, Item.QuantitaCompDistintaBase, Item.PercScartoCompDistintaBase, Item.CostoUnitarioCompDistintaBase, Item.CostoCompDistintaBase, Item.FLFissoCompDistintaBase, Item.IDUnitaMisura, Item.QtaCalcolataCompDistintaBase, Item.Quantita, Item.QtaLordaScarto, Item.Costo, Item.Nota, Nothing}
        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SPProp, _DBConn, ReturnValueType.None, 360)
        Item.TimeStamp = SPProp.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Fields, Filter and Sort are pasted into the SQL text exactly as given. A Nothing, empty or
    ''' whitespace-only value is skipped, so the query falls back to all columns, no WHERE clause
    ''' and no ORDER BY.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQL As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQL = String.Format(SQL, "*", ViewName)
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
        End If
        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then
            SQL = SQL & " WHERE " & Filter
        End If
        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then
            SQL = SQL & " ORDER BY " & Sort
        End If

        ' The four identifying columns are passed to GetDataTable alongside the query.
        Dim Table As DataTable = New TPCommonDB.MSSqlServer().GetDataTable(SQL, _DBConn, New String() {TableField_IDDocProdTestata, TableField_NumRiga, TableField_IDCompDistintaBase, TableField_NumRigaDistintaBase}, 360)
        Table.TableName = TableName

        ' Cost of scrap is 0 when the scrap percentage is 0. Otherwise the unit cost is scaled by
        ' 100/(100 - percentage), multiplied by Quantita times 1000, and Costo is subtracted. The
        ' value is a DataTable expression column, so it is recalculated whenever those columns
        ' change.
        Dim Expression As String = String.Format("IIF({1} = 0, 0, ((({0} * 100) / (100 - {1})) * ({2} * 1000)) - {3})", TableField_CostoUnitarioCompDistintaBase, TableField_PercScartoCompDistintaBase, TableField_Quantita, TableField_Costo)
        Table.Columns.Add(New DataColumn(TableField_CostoScartoCompDistintaBase, GetType(Decimal), Expression))

        ' Scrap quantity works out to Quantita * p / (100 - p). For example, with Quantita 2 and p
        ' 10: (2000*100/90 - 2000)/1000 = 0.2222. With p = 0 the result is 0. DataRow2Item relies
        ' on this column being present.
        Expression = String.Format("IIF({1} = 0, 0, (((({0} * 1000) * 100) / (100 - {1})) - ({0} * 1000)) / 1000)", TableField_Quantita, TableField_PercScartoCompDistintaBase)
        Table.Columns.Add(New DataColumn(TableField_QtaScartoCompDistintaBase, GetType(Decimal), Expression))

        Return Table
    End Function

    ''' <summary>
    ''' The date is embedded as a quoted yyyyMMdd literal, so the time of day is dropped. The
    ''' quantity uses the invariant culture so the decimal separator is always a dot, and it is
    ''' rounded to at most four decimals, for example 1234.56789 becomes 1234.5679. The scalar
    ''' returned by the database function is converted with CDec.
    ''' </summary>
    Public Function ComputeCostoComponente(ByVal Data As DateTime, ByVal IDRepProd As Integer, ByVal IDMagProd As Integer, ByVal IDCompDistintaBase As Integer, ByVal IDUMCompDistintaBase As Integer, ByVal Quantita As Decimal) As Decimal
        Dim SQL As String = String.Format("SELECT dbo.ufnComputeCostoCompDistintaBase ('{0:yyyyMMdd}',{1},{2},{3},{4},{5})", Data, IDRepProd, IDMagProd, IDCompDistintaBase, IDUMCompDistintaBase, Quantita.ToString("##0.####", CultureInfo.InvariantCulture))
        Return CDec(New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn))
    End Function

    ''' <summary>
    ''' Builds the same kind of literal SQL call as ComputeCostoComponente, but without the unit of
    ''' measure and the quantity.
    ''' </summary>
    Public Function ComputeCostoUnitarioComponente(ByVal Data As DateTime, ByVal IDRepProd As Integer, ByVal IDMagProd As Integer, ByVal IDCompDistintaBase As Integer) As Decimal
        Dim SQL As String = String.Format("SELECT dbo.ufnComputeCostoUnitarioCompDistintaBase ('{0:yyyyMMdd}',{1},{2},{3})", Data, IDRepProd, IDMagProd, IDCompDistintaBase)
        Return CDec(New TPCommonDB.MSSqlServer().ExecuteScalar(SQL, _DBConn))
    End Function

#End Region

#Region " Funzioni Statiche di conversione "

    ''' <summary>
    ''' Passing -1, the default, takes the header id from the row itself. Any other value replaces
    ''' it, which lets AddItems re-home rows onto a different document header. Each column is
    ''' converted with a direct cast, so every column read here must exist in the row.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDDocProdTestata As Long = -1) As TPDocumenti.DocProdRigaDistintaBaseComponenti.DocProdRigaDistintaBaseComponente
        ' The structure starts from its zeroed value and is then reset to the -1 and empty
        ' defaults of SetDefault before any field is filled.
        Dim Item As DocProdRigaDistintaBaseComponente = Nothing
        Item.SetDefault()
        If IDDocProdTestata.Equals(-1L) Then
            Item.IDDocProdTestata = CLng(ItemRow(TableField_IDDocProdTestata))
        Else
            Item.IDDocProdTestata = IDDocProdTestata
        End If
        Item.NumRiga = CInt(ItemRow(TableField_NumRiga))
        Item.IDCompDistintaBase = CInt(ItemRow(TableField_IDCompDistintaBase))
        Item.NumRigaDistintaBase = CInt(ItemRow(TableField_NumRigaDistintaBase))
        Item.DescrCompDistintaBase = ItemRow(TableField_DescrCompDistintaBase).ToString
        Item.CodTipoCompDistintaBase = CType(CShort(ItemRow(TableField_CodTipoCompDistintaBase)), Tipo)
        Item.IDUnitaMisuraCompDistintaBase = CInt(ItemRow(TableField_IDUnitaMisuraCompDistintaBase))
        Item.QuantitaCompDistintaBase = CDec(ItemRow(TableField_QuantitaCompDistintaBase))
        Item.PercScartoCompDistintaBase = CDec(ItemRow(TableField_PercScartoCompDistintaBase))
        Item.CostoUnitarioCompDistintaBase = CDec(ItemRow(TableField_CostoUnitarioCompDistintaBase))
        Item.CostoCompDistintaBase = CDec(ItemRow(TableField_CostoCompDistintaBase))
        Item.FLFissoCompDistintaBase = CBool(ItemRow(TableField_FLFissoCompDistintaBase))
        Item.IDUnitaMisura = CInt(ItemRow(TableField_IDUnitaMisura))
        Item.QtaCalcolataCompDistintaBase = CDec(ItemRow(TableField_QtaCalcolataCompDistintaBase))
        Item.Quantita = CDec(ItemRow(TableField_Quantita))
        ' The gross quantity is not read from the row. It is rebuilt as net quantity plus the
        ' computed scrap quantity, for example 2 + 0.2222 = 2.2222 with 10% scrap.
        Item.QtaLordaScarto = Item.Quantita + CDec(ItemRow(TableField_QtaScartoCompDistintaBase))
        Item.Costo = CDec(ItemRow(TableField_Costo))
        ' The note is trimmed, unlike the description.
        Item.Nota = ItemRow(TableField_Nota).ToString.Trim
        Return Item
    End Function

#End Region

#Region " Costruttore "

    ''' <summary>
    ''' The connection is opened immediately and stays open for the object's lifetime, so callers
    ''' should dispose the instance when done.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParameters)
        Dim DB As New TPCommonDB.MSSqlServer()
        _DBConn = DB.OpenDBConn(DBParams, 400S, 120S)
    End Sub

#End Region

#Region " IDisposable Support "

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' The connection is closed only when called through Dispose and only while it is open.
    ''' disposedValue is set in every case, so any later call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso _DBConn.State = ConnectionState.Open Then
                _DBConn.Close()
                _DBConn.Dispose()
                _DBConn = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Finalization is suppressed because the explicit call has already released the
        ' connection.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " Strutture "

    ''' <summary>
    ''' One component line of a production document's bill of materials, carrying component data,
    ''' the quantity and cost fields, and the row timestamp returned on insert.
    ''' </summary>
    Public Structure DocProdRigaDistintaBaseComponente
        Public IDDocProdTestata As Long
        Public NumRiga As Integer
        Public IDCompDistintaBase As Integer
        Public NumRigaDistintaBase As Integer
        Public DescrCompDistintaBase As String
        Public CodTipoCompDistintaBase As Tipo
        Public IDUnitaMisuraCompDistintaBase As Integer
        Public QuantitaCompDistintaBase As Decimal
        Public PercScartoCompDistintaBase As Decimal
        Public CostoUnitarioCompDistintaBase As Decimal
        Public CostoCompDistintaBase As Decimal
        Public FLFissoCompDistintaBase As Boolean
        Public IDUnitaMisura As Integer
        Public QtaCalcolataCompDistintaBase As Decimal
        Public Quantita As Decimal
        Public QtaLordaScarto As Decimal
        Public Costo As Decimal
        Public Nota As String
        ''' <summary>
        ''' Filled by AddItem from the stored procedure's timestamp output and left Nothing by
        ''' SetDefault and DataRow2Item.
        ''' </summary>
        Public TimeStamp As Object

        ''' <summary>
        ''' Numeric ids are reset to -1, amounts to zero, strings to empty, the type to Articolo and
        ''' the timestamp to Nothing.
        ''' </summary>
        Public Sub SetDefault()
            IDDocProdTestata = -1
            NumRiga = -1
            IDCompDistintaBase = -1
            NumRigaDistintaBase = -1
            DescrCompDistintaBase = String.Empty
            CodTipoCompDistintaBase = Tipo.Articolo
            IDUnitaMisuraCompDistintaBase = -1
            QuantitaCompDistintaBase = 0D
            PercScartoCompDistintaBase = 0D
            CostoUnitarioCompDistintaBase = 0D
            CostoCompDistintaBase = 0D
            FLFissoCompDistintaBase = False
            IDUnitaMisura = -1
            QtaCalcolataCompDistintaBase = 0D
            Quantita = 0D
            QtaLordaScarto = 0D
            Costo = 0D
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

#End Region

End Class
