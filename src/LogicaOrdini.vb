''' <summary>
''' Sorts the rows of an order table into separate result tables, one per kind of anomaly. Each
''' result table has the input's schema and holds imported copies of the matching rows. Verifica is
''' the single entry point. It always runs the duplicate, empty-code, zero-cost, not-orderable,
''' inactive and zero-quantity checks, and runs the maximum-quantity and archive checks only when
''' MultiForn is false. Callers read the results through the properties, which hand out the tables
''' themselves, and Dispose releases whichever tables exist.
''' </summary>
Public Class LogicaOrdini
    Implements IDisposable

    ''' <summary>
    ''' Every result table is Nothing until Verifica first rebuilds it. After that it holds a clone
    ''' of the input schema plus the flagged rows, so the input must contain every column named in
    ''' the filters below.
    ''' </summary>
    Private _ArtDuplicati As DataTable = Nothing
    Private _ArtNonTrovati As DataTable = Nothing
    Private _ArtSenzaCosto As DataTable = Nothing
    Private _ArtNonOrdinabili As DataTable = Nothing
    Private _ArtNonAttivi As DataTable = Nothing
    Private _ArtQtaOrdZero As DataTable = Nothing
    Private _ArtQtaOrdMax As DataTable = Nothing
    Private _ArtNonInArchivio As DataTable = Nothing

    Public Property ArtDuplicati As DataTable
        Get
            Return _ArtDuplicati
        End Get
        Set(value As DataTable)
            _ArtDuplicati = value
        End Set
    End Property

    Public Property ArtNonTrovati As DataTable
        Get
            Return _ArtNonTrovati
        End Get
        Set(value As DataTable)
            _ArtNonTrovati = value
        End Set
    End Property

    Public Property ArtSenzaCosto As DataTable
        Get
            Return _ArtSenzaCosto
        End Get
        Set(value As DataTable)
            _ArtSenzaCosto = value
        End Set
    End Property

    Public Property ArtNonOrdinabili As DataTable
        Get
            Return _ArtNonOrdinabili
        End Get
        Set(value As DataTable)
            _ArtNonOrdinabili = value
        End Set
    End Property

    Public Property ArtNonAttivi As DataTable
        Get
            Return _ArtNonAttivi
        End Get
        Set(value As DataTable)
            _ArtNonAttivi = value
        End Set
    End Property

    Public Property ArtQtaOrdZero As DataTable
        Get
            Return _ArtQtaOrdZero
        End Get
        Set(value As DataTable)
            _ArtQtaOrdZero = value
        End Set
    End Property

    Public Property ArtQtaOrdMax As DataTable
        Get
            Return _ArtQtaOrdMax
        End Get
        Set(value As DataTable)
            _ArtQtaOrdMax = value
        End Set
    End Property

    Public Property ArtNonInArchivio As DataTable
        Get
            Return _ArtNonInArchivio
        End Get
        Set(value As DataTable)
            _ArtNonInArchivio = value
        End Set
    End Property

    ''' <summary>
    ''' Finds rows whose trimmed CodArt matches a neighbour in the non-empty selection sorted by
    ''' CodArt. Sorting puts equal codes side by side, so comparing neighbours is enough. Every
    ''' member of a group is imported: codes A, B, B, C yield both B rows and neither A nor C.
    ''' </summary>
    Private Sub CheckArtDuplicati(ByRef RigheOrdine As DataTable)
        _ArtDuplicati = New DataTable
        _ArtDuplicati = RigheOrdine.Clone

        ' Rows with an empty code are left out here and reported by CheckArtNonTrovati instead.
        ' Null codes also fail this comparison and are not selected.
        Dim Filter As String = String.Concat("CodArt", " <> ''")
        Dim Sort As String = "CodArt"
        Dim DRarr As DataRow() = RigheOrdine.Select(Filter, Sort)

        Dim CodArt As String
        Dim CodArtNext As String
        Dim CodArtPrec As String
        For i As Integer = 0 To DRarr.GetUpperBound(0)
            CodArt = DRarr(i)("CodArt").ToString.Trim
            ' The last row has no next neighbour, so it compares against String.Empty, which
            ' cannot equal a code that passed the non-empty filter.
            If i < DRarr.GetUpperBound(0) Then
                CodArtNext = DRarr(i + 1)("CodArt").ToString.Trim
            Else
                CodArtNext = String.Empty
            End If
            ' Likewise the first row has no previous neighbour and compares against String.Empty.
            If i > 0 Then
                CodArtPrec = DRarr(i - 1)("CodArt").ToString.Trim
            Else
                CodArtPrec = String.Empty
            End If
            ' Testing both sides catches a row whether it starts, ends or sits inside a run. With
            ' B, B, B, the first matches next, the last matches previous and the middle matches
            ' both, and it is imported once.
            If CodArt.Equals(CodArtNext) OrElse CodArt.Equals(CodArtPrec) Then
                _ArtDuplicati.ImportRow(DRarr(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects rows whose CodArt is exactly empty; rows with a null code do not match the filter
    ''' and are not collected.
    ''' </summary>
    Private Sub CheckArtNonTrovati(ByRef RigheOrdine As DataTable)
        _ArtNonTrovati = New DataTable
        _ArtNonTrovati = RigheOrdine.Clone

        Dim Filter As String = String.Concat("CodArt", " = ''")
        Dim DRarr As DataRow() = RigheOrdine.Select(Filter)
        ' When nothing matches, the guard skips the loop and the table stays an empty clone. The
        ' same pattern repeats in the checks below.
        Dim cnt As Integer = DRarr.Length
        If Not cnt.Equals(0) Then
            cnt = DRarr.GetUpperBound(0)
            For i As Integer = 0 To cnt
                _ArtNonTrovati.ImportRow(DRarr(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Selects rows whose Costo equals zero; a null Costo does not satisfy the comparison.
    ''' </summary>
    Private Sub CheckArtSenzaCosto(ByRef RigheOrdine As DataTable)
        _ArtSenzaCosto = New DataTable
        _ArtSenzaCosto = RigheOrdine.Clone

        Dim Filter As String = String.Concat("Costo", " = 0")
        Dim DRarr As DataRow() = RigheOrdine.Select(Filter)
        Dim cnt As Integer = DRarr.Length
        If Not cnt.Equals(0) Then
            cnt = DRarr.GetUpperBound(0)
            For i As Integer = 0 To cnt
                _ArtSenzaCosto.ImportRow(DRarr(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Selects rows whose FLOrdinabile is false; null values are not selected.
    ''' </summary>
    Private Sub CheckArtNonOrdinabili(ByRef RigheOrdine As DataTable)
        _ArtNonOrdinabili = New DataTable
        _ArtNonOrdinabili = RigheOrdine.Clone

        Dim Filter As String = String.Concat("FLOrdinabile", " = FALSE")
        Dim DRarr As DataRow() = RigheOrdine.Select(Filter)
        Dim cnt As Integer = DRarr.Length
        If Not cnt.Equals(0) Then
            cnt = DRarr.GetUpperBound(0)
            For i As Integer = 0 To cnt
                _ArtNonOrdinabili.ImportRow(DRarr(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only resets the table to an empty clone of the input schema, so ArtNonAttivi comes back with
    ''' no rows after every Verifica.
    ''' </summary>
    Private Sub CheckArtNonAttivi(ByRef RigheOrdine As DataTable)
        _ArtNonAttivi = New DataTable
        _ArtNonAttivi = RigheOrdine.Clone
    End Sub

    ''' <summary>
    ''' Selects rows whose Quantita is exactly zero.
    ''' </summary>
    Private Sub CheckArtQtaOrdZero(ByRef RigheOrdine As DataTable)
        _ArtQtaOrdZero = New DataTable
        _ArtQtaOrdZero = RigheOrdine.Clone

        Dim Filter As String = String.Concat("Quantita", " = 0")
        Dim DRarr As DataRow() = RigheOrdine.Select(Filter)
        Dim cnt As Integer = DRarr.Length
        If Not cnt.Equals(0) Then
            cnt = DRarr.GetUpperBound(0)
            For i As Integer = 0 To cnt
                _ArtQtaOrdZero.ImportRow(DRarr(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' The comparison is strict, so a quantity equal to QtaMaxArt is not flagged: with a limit of
    ''' 10, a row of 10 passes and a row of 11 is imported.
    ''' </summary>
    Private Sub CheckArtQtaOrdMaxMonoForn(ByRef RigheOrdine As DataTable, ByVal QtaMaxArt As Decimal)
        _ArtQtaOrdMax = New DataTable
        _ArtQtaOrdMax = RigheOrdine.Clone

        ' A QtaMaxArt of 0, the default in Verifica, disables the check and leaves the table
        ' empty.
        If QtaMaxArt <> 0 Then
            ' The invariant culture keeps a dot as decimal separator in the filter text whatever
            ' the current culture. For example 12.5 becomes "Quantita > 12.5" rather than "12,5",
            ' which the expression parser would not read as one number.
            Dim Filter As String = String.Concat("Quantita", " > ", QtaMaxArt.ToString(System.Globalization.CultureInfo.InvariantCulture))
            Dim DRarr As DataRow() = RigheOrdine.Select(Filter)
            Dim cnt As Integer = DRarr.Length
            If Not cnt.Equals(0) Then
                cnt = DRarr.GetUpperBound(0)
                For i As Integer = 0 To cnt
                    _ArtQtaOrdMax.ImportRow(DRarr(i))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects rows whose IDArt is -1.
    ''' </summary>
    Private Sub CheckArtNonInArchivio(ByRef RigheOrdine As DataTable)
        _ArtNonInArchivio = New DataTable
        _ArtNonInArchivio = RigheOrdine.Clone

        Dim Filter As String = String.Concat("IDArt", " = -1")
        Dim DRarr As DataRow() = RigheOrdine.Select(Filter)
        Dim cnt As Integer = DRarr.Length
        If Not cnt.Equals(0) Then
            cnt = DRarr.GetUpperBound(0)
            For i As Integer = 0 To cnt
                _ArtNonInArchivio.ImportRow(DRarr(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ritorna un datatable per ogni tipologia di incongruenza rilevata, ovvero articoli:
    ''' - duplicati
    ''' - non trovati
    ''' - senza prezzo
    ''' - non ordinabili
    ''' - non attivi
    ''' - con Qta Ordine = 0
    ''' - con Qta Ordine maggiore di quella specificata nelle impostazioni (solo ordini monofornitore)
    ''' - non presenti in archivio (ordini monofornitore)
    ''' Per permettere la generazione al volo delle quantità da ordinare (i.e. ordini multifornitore) 
    ''' specificare il parametro opzionale MultiForn = TRUE, in questo modo non verranno verificati gli 
    ''' articoli con Qta Ordine maggiore di quella specificata nelle impostazioni e gli articoli non
    ''' presenti in archivio.
    ''' </summary>
    Public Sub Verifica(ByVal RigheOrdine As DataTable, Optional ByVal MultiForn As Boolean = False, Optional ByVal QtaMaxArt As Decimal = 0)
        ' Every check reads the same input and writes only its own table, so their order does not
        ' affect the results. Each call replaces the previous table for that check with a new one.
        CheckArtDuplicati(RigheOrdine)
        CheckArtNonTrovati(RigheOrdine)
        CheckArtSenzaCosto(RigheOrdine)
        CheckArtNonOrdinabili(RigheOrdine)
        CheckArtNonAttivi(RigheOrdine)
        CheckArtQtaOrdZero(RigheOrdine)
        ' When MultiForn is true, QtaMaxArt is ignored and these two tables are not rebuilt. They
        ' keep whatever an earlier call left, or stay Nothing if no earlier call built them.
        If Not MultiForn Then
            CheckArtQtaOrdMaxMonoForn(RigheOrdine, QtaMaxArt)
            CheckArtNonInArchivio(RigheOrdine)
        End If
    End Sub


#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose, so further calls release nothing again.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Each existing table is disposed and its field cleared, so any property read
                ' after disposal returns Nothing.
                If _ArtDuplicati IsNot Nothing Then
                    _ArtDuplicati.Dispose()
                    _ArtDuplicati = Nothing
                End If
                If _ArtNonTrovati IsNot Nothing Then
                    _ArtNonTrovati.Dispose()
                    _ArtNonTrovati = Nothing
                End If
                If _ArtSenzaCosto IsNot Nothing Then
                    _ArtSenzaCosto.Dispose()
                    _ArtSenzaCosto = Nothing
                End If
                If _ArtNonOrdinabili IsNot Nothing Then
                    _ArtNonOrdinabili.Dispose()
                    _ArtNonOrdinabili = Nothing
                End If
                If _ArtNonAttivi IsNot Nothing Then
                    _ArtNonAttivi.Dispose()
                    _ArtNonAttivi = Nothing
                End If
                If _ArtQtaOrdZero IsNot Nothing Then
                    _ArtQtaOrdZero.Dispose()
                    _ArtQtaOrdZero = Nothing
                End If
                If _ArtQtaOrdMax IsNot Nothing Then
                    _ArtQtaOrdMax.Dispose()
                    _ArtQtaOrdMax = Nothing
                End If
                If _ArtNonInArchivio IsNot Nothing Then
                    _ArtNonInArchivio.Dispose()
                    _ArtNonInArchivio = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice È aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object, since the tables
        ' were already released here.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
