''' <summary>Configuration values by kind and index (table Configurazioni).</summary>
Public Class Configurazioni
    Implements IDisposable

    ''' <summary>Kind of configuration value, stored in CodTipo.</summary>
    Public Enum TipoConf As Short
        SuffissoNumerazioneDoc = 1
    End Enum

    Private _DBConn As SqlConnection

    Public Sub New(DBParams As MSSqlServer.DBParameters)
        _DBConn = New MSSqlServer().OpenDBConn(DBParams)
    End Sub

    ''' <summary>The value of kind Tipo at Indice; an empty string when there is none.</summary>
    Public Function GetConfValString(Tipo As TipoConf, Indice As Integer) As String
        Using Cmd As New SqlCommand("SELECT Valore FROM Configurazioni WHERE CodTipo = @CodTipo AND Indice = @Indice", _DBConn)
            Cmd.Parameters.AddWithValue("@CodTipo", CShort(Tipo))
            Cmd.Parameters.AddWithValue("@Indice", Indice)
            Dim Value = Cmd.ExecuteScalar()
            Return If(Value Is Nothing, String.Empty, Value.ToString)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _DBConn IsNot Nothing Then _DBConn.Dispose()
        _DBConn = Nothing
    End Sub

End Class
