''' <summary>VAT rates (table AliquoteIVA).</summary>
Public Class AliquoteIVA
    Implements IDisposable

    Public Class AliquotaIVA
        Public Codice As String = String.Empty
        ''' <summary>The rate in percent.</summary>
        Public Aliquota As Decimal
    End Class

    ''' <summary>
    ''' The connection is opened in the constructor and stays open for the life of the object; every
    ''' query of the instance runs on it until Dispose releases it.
    ''' </summary>
    Private _DBConn As SqlConnection

    Public Sub New(DBParams As MSSqlServer.DBParameters)
        _DBConn = New MSSqlServer().OpenDBConn(DBParams)
    End Sub

    ''' <summary>The rates, keyed by IDAliquotaIVA.</summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        ' Filter and Sort go into the statement text as they stand; IDAliquotaIVA becomes the
        ' primary key only when the selected Fields include it.
        Return AnagDB.ItemList(_DBConn, "AliquoteIVA", {"IDAliquotaIVA"}, Fields, Filter, Sort)
    End Function

    ''' <summary>The rate; blank code and rate 0 when there is none.</summary>
    Public Function GetItem(ID As Integer) As AliquotaIVA
        Dim Item As New AliquotaIVA
        ' GetRow yields the first matching row or Nothing, so an unknown ID leaves the defaults in
        ' place.
        Dim Row = GetRow(_DBConn, "SELECT Codice, Aliquota FROM AliquoteIVA WHERE IDAliquotaIVA = @p0", ID)
        If Row IsNot Nothing Then
            Item.Codice = Row("Codice").ToString
            Item.Aliquota = CDec(Row("Aliquota"))
        End If
        Return Item
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _DBConn IsNot Nothing Then _DBConn.Dispose()
        ' Clearing the field makes a second Dispose call do nothing.
        _DBConn = Nothing
    End Sub

End Class
