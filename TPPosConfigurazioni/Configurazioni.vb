Public Class Configurazioni : Implements IDisposable
    Public Enum TipoConf As Short
        SuffissoNumerazioneDoc = 1
    End Enum
    Public Sub New(DBParams As MSSqlServer.DBParameters) : End Sub
    Public Function GetConfValString(Tipo As TipoConf, Indice As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose : End Sub
End Class
