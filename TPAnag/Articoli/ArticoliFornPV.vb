Namespace Articoli

    ''' <summary>
    ''' Settings of a supplier's article at a point of sale (table ArticoliFornPV). A point of sale
    ''' with no row for the article does not order it.
    ''' </summary>
    Public Class ArticoliFornPV
        Implements IDisposable

        Public Class ArticoloFornPV
            Public IDDepositoForn As Integer = -1
            Public Ordinabile As Boolean
        End Class

        Private _DBConn As SqlConnection

        Public Sub New(DBParams As MSSqlServer.DBParameters)
            _DBConn = New MSSqlServer().OpenDBConn(DBParams)
        End Sub

        ''' <summary>Whether the point of sale may reorder the supplier's article.</summary>
        Public Function ItemRefillable(IDArtForn As Long, IDPV As Integer) As Boolean
            Return GetScalar(_DBConn, "SELECT 1 FROM ArticoliFornPV WHERE IDArtForn = @p0 AND IDPV = @p1 AND FLRiordinabile = 1", IDArtForn, IDPV) IsNot Nothing
        End Function

        ''' <summary>The settings; depot -1 and not orderable when there are none.</summary>
        Public Function GetItem(IDArtForn As Long, IDPV As Integer) As ArticoloFornPV
            Dim Item As New ArticoloFornPV
            Dim Row = GetRow(_DBConn, "SELECT IDDepositoForn, FLOrdinabile FROM ArticoliFornPV WHERE IDArtForn = @p0 AND IDPV = @p1", IDArtForn, IDPV)
            If Row IsNot Nothing Then
                Item.IDDepositoForn = CInt(Row("IDDepositoForn"))
                Item.Ordinabile = CBool(Row("FLOrdinabile"))
            End If
            Return Item
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _DBConn IsNot Nothing Then _DBConn.Dispose()
            _DBConn = Nothing
        End Sub

    End Class

End Namespace
