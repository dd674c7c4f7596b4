''' <summary>Units of measure (table UnitaMisura).</summary>
Public Class UnitaMisura
    Implements IDisposable

    Public Class UnitaMisura
        Public ID As Integer = -1
        ''' <summary>A packaging unit (a carton of pieces).</summary>
        Public Imballo As Boolean
    End Class

    Private _DBConn As SqlConnection

    Public Sub New(DBParams As MSSqlServer.DBParameters)
        _DBConn = New MSSqlServer().OpenDBConn(DBParams)
    End Sub

    ''' <summary>The units, keyed by IDUnitaMisura.</summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Return AnagDB.ItemList(_DBConn, "UnitaMisura", {"IDUnitaMisura"}, Fields, Filter, Sort)
    End Function

    ''' <summary>The unit; ID -1 when there is none.</summary>
    Public Function GetItem(ID As Integer) As UnitaMisura
        Dim Item As New UnitaMisura
        Dim Row = GetRow(_DBConn, "SELECT IDUnitaMisura, FLImballo FROM UnitaMisura WHERE IDUnitaMisura = @p0", ID)
        If Row IsNot Nothing Then
            Item.ID = CInt(Row("IDUnitaMisura"))
            Item.Imballo = CBool(Row("FLImballo"))
        End If
        Return Item
    End Function

    ''' <summary>The ID of the unit with this abbreviation, -1 when there is none.</summary>
    Public Function GetItemIDBySigla(Sigla As String) As Integer
        Dim Value = GetScalar(_DBConn, "SELECT IDUnitaMisura FROM UnitaMisura WHERE Sigla = @p0 ORDER BY IDUnitaMisura", Sigla)
        Return If(Value Is Nothing, -1, CInt(Value))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _DBConn IsNot Nothing Then _DBConn.Dispose()
        _DBConn = Nothing
    End Sub

End Class
