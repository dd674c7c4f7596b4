''' <summary>Billing customers (table ClientiFatt).</summary>
Public Class ClientiFatt
    Implements IDisposable

    ''' <summary>Kind of e-invoice recipient, stored as a smallint.</summary>
    Public Enum FatturaPA_Tipo As Short
        ''' <summary>
        ''' A ClienteFatt built for a missing customer keeps this zero value, because the field
        ''' starts at the enum's zero.
        ''' </summary>
        NonSpecificato = 0
    End Enum

    ''' <summary>VAT chargeability for e-invoices, stored as a smallint.</summary>
    Public Enum FatturaPA_EsigibilitaIVA As Short
        ''' <summary>
        ''' As with FatturaPA_Tipo, zero is also what a missing customer gets.
        ''' </summary>
        NonSpecificato = 0
    End Enum

    ''' <summary>
    ''' All fields start blank or at -1, so a New ClienteFatt is itself the result for a customer
    ''' who is not found.
    ''' </summary>
    Public Class ClienteFatt
        Public RagioneSociale As String = String.Empty, Cognome As String = String.Empty, PartitaIVA As String = String.Empty,
               CodiceFiscale As String = String.Empty, Indirizzo As String = String.Empty, Citta As String = String.Empty,
               Provincia As String = String.Empty, CAP As String = String.Empty, IndirizzoEMail As String = String.Empty,
               Telefono As String = String.Empty, FatturaPA_Codice As String = String.Empty, FatturaPA_IndirizzoPEC As String = String.Empty
        ''' <summary>
        ''' An ID of -1 marks "none": no country, payment scheme or price cluster.
        ''' </summary>
        Public IDNazione As Integer = -1, FatturaPA_IDNazione As Integer = -1, IDSchemaPagClienteFatt As Integer = -1, IDClusterPrezzi As Integer = -1
        Public FatturaPA_CodTipo As FatturaPA_Tipo
        Public FatturaPA_EsigibilitaIVA As FatturaPA_EsigibilitaIVA
        ''' <summary>Which of the cluster's sale prices (1 to 5) the customer pays.</summary>
        Public CodPrezzo As Short = 1
    End Class

    Private _DBConn As SqlConnection

    Public Sub New(DBParams As MSSqlServer.DBParameters)
        _DBConn = New MSSqlServer().OpenDBConn(DBParams)
    End Sub

    ''' <summary>The customer; blank fields and IDs -1 when there is none.</summary>
    Public Function GetItem(ID As Integer) As ClienteFatt
        ' SELECT * returns every column, but each column read by name below must exist, or the
        ' DataRow indexer throws.
        Dim Row = GetRow(_DBConn, "SELECT * FROM ClientiFatt WHERE IDClienteFatt = @p0", ID)
        ' An unknown ID returns the defaults instead of Nothing.
        If Row Is Nothing Then Return New ClienteFatt
        ' Text columns go through ToString, so a NULL becomes an empty string.
        ' FatturaPA_EsigibilitaIVA is read from the column FatturaPA_CodEsigibilitaIVA, whose name
        ' differs from the field's.
        Return New ClienteFatt With {
            .RagioneSociale = Row("RagioneSociale").ToString, .Cognome = Row("Cognome").ToString,
            .PartitaIVA = Row("PartitaIVA").ToString, .CodiceFiscale = Row("CodiceFiscale").ToString,
            .Indirizzo = Row("Indirizzo").ToString, .Citta = Row("Citta").ToString, .Provincia = Row("Provincia").ToString,
            .CAP = Row("CAP").ToString, .IndirizzoEMail = Row("IndirizzoEMail").ToString, .Telefono = Row("Telefono").ToString,
            .FatturaPA_Codice = Row("FatturaPA_Codice").ToString, .FatturaPA_IndirizzoPEC = Row("FatturaPA_IndirizzoPEC").ToString,
            .IDNazione = CInt(Row("IDNazione")), .FatturaPA_IDNazione = CInt(Row("FatturaPA_IDNazione")),
            .IDSchemaPagClienteFatt = CInt(Row("IDSchemaPagClienteFatt")), .IDClusterPrezzi = CInt(Row("IDClusterPrezzi")),
            .FatturaPA_CodTipo = CType(CShort(Row("FatturaPA_CodTipo")), FatturaPA_Tipo),
            .FatturaPA_EsigibilitaIVA = CType(CShort(Row("FatturaPA_CodEsigibilitaIVA")), FatturaPA_EsigibilitaIVA),
            .CodPrezzo = CShort(Row("CodPrezzo"))}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _DBConn IsNot Nothing Then _DBConn.Dispose()
        ' Clearing the field makes a second Dispose call do nothing.
        _DBConn = Nothing
    End Sub

End Class
