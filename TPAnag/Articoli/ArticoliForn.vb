Namespace Articoli

    ''' <summary>Suppliers' articles (table Fornitore_Articoli).</summary>
    Public Class ArticoliForn
        Implements IDisposable

        Public Class ArticoloForn
            ''' <summary>
            ''' ID -1 tells the caller that GetItem found no row.
            ''' </summary>
            Public ID As Long = -1
            Public IDFornitore As Integer = -1
            Public CodArtForn As String = String.Empty
            ''' <summary>
            ''' Defaults to 1 so that an article that is not found counts as one piece per carton.
            ''' </summary>
            Public PezziCartone As Integer = 1
        End Class

        Private _DBConn As SqlConnection

        Public Sub New(DBParams As MSSqlServer.DBParameters)
            _DBConn = New MSSqlServer().OpenDBConn(DBParams)
        End Sub

        ''' <summary>The supplier's article; ID -1 when there is none.</summary>
        Public Function GetItem(ID As Long) As ArticoloForn
            Dim Item As New ArticoloForn
            ' The ID is passed as parameter @p0, and only the first row GetRow returns is read.
            Dim Row = GetRow(_DBConn, "SELECT IDArtForn, IDFornitore, CodArtForn, PezziCartone FROM Fornitore_Articoli WHERE IDArtForn = @p0", ID)
            If Row IsNot Nothing Then
                Item.ID = CLng(Row("IDArtForn"))
                Item.IDFornitore = CInt(Row("IDFornitore"))
                Item.CodArtForn = Row("CodArtForn").ToString
                Item.PezziCartone = CInt(Row("PezziCartone"))
            End If
            Return Item
        End Function

        ''' <summary>The article the supplier's code is linked to, -1 when it is linked to none.</summary>
        Public Function GetItemIDArt(IDFornitore As Integer, CodArtForn As String) As Integer
            ' GetScalar takes only the first column of the first row, so when several rows share
            ' supplier and code, the one with the lowest IDArtForn wins. A Nothing code is sent as
            ' an empty string, because a NULL parameter would match no row at all.
            Dim Value = GetScalar(_DBConn, "SELECT IDArt FROM Fornitore_Articoli WHERE IDFornitore = @p0 AND CodArtForn = @p1 ORDER BY IDArtForn",
                                  IDFornitore, If(CodArtForn, String.Empty))
            ' Only a missing row gives Nothing: supplier 12 with code "A1" linked to article 500
            ' returns 500, and an unknown code returns -1.
            Return If(Value Is Nothing, -1, CInt(Value))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _DBConn IsNot Nothing Then _DBConn.Dispose()
            ' Clearing the field makes a second Dispose call do nothing.
            _DBConn = Nothing
        End Sub

    End Class

End Namespace
