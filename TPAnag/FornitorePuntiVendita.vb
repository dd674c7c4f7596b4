''' <summary>The suppliers of each point of sale with their priority (table FornitorePuntiVendita).</summary>
Public Class FornitorePuntiVendita
    Implements IDisposable

    Private _DBConn As SqlConnection

    Public Sub New(DBParams As MSSqlServer.DBParameters)
        _DBConn = New MSSqlServer().OpenDBConn(DBParams)
    End Sub

    ''' <summary>The rows, keyed by IDFornitore and IDPV, in a table of no DataSet.</summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Return AnagDB.ItemList(_DBConn, "FornitorePuntiVendita", {"IDFornitore", "IDPV"}, Fields, Filter, Sort)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _DBConn IsNot Nothing Then _DBConn.Dispose()
        _DBConn = Nothing
    End Sub

End Class
