' Signatures only; the bodies are written with the master-data tables.
Public Class UnitaMisura : Implements IDisposable
    Public Class UnitaMisura
        Public ID As Integer
        Public Imballo As Boolean
    End Class
    Public Sub New(DBParams As MSSqlServer.DBParameters) : End Sub
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Throw New NotImplementedException()
    End Function
    Public Function GetItem(ID As Integer) As UnitaMisura
        Throw New NotImplementedException()
    End Function
    Public Function GetItemIDBySigla(Sigla As String) As Integer
        Throw New NotImplementedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose : End Sub
End Class

Public Class AliquoteIVA : Implements IDisposable
    Public Class AliquotaIVA
        Public ID As Integer
        Public Codice As String
        Public Aliquota As Decimal
    End Class
    Public Sub New(DBParams As MSSqlServer.DBParameters) : End Sub
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Throw New NotImplementedException()
    End Function
    Public Function GetItem(ID As Integer) As AliquotaIVA
        Throw New NotImplementedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose : End Sub
End Class

Public Class ClientiFatt : Implements IDisposable
    Public Enum FatturaPA_Tipo As Short
        NonSpecificato = 0
    End Enum
    Public Enum FatturaPA_EsigibilitaIVA As Short
        NonSpecificato = 0
    End Enum
    Public Class ClienteFatt
        Public ID As Integer
        Public RagioneSociale, Cognome, PartitaIVA, CodiceFiscale, Indirizzo, Citta, Provincia, CAP, IndirizzoEMail, Telefono, FatturaPA_Codice, FatturaPA_IndirizzoPEC As String
        Public IDNazione, FatturaPA_IDNazione, IDSchemaPagClienteFatt, IDClusterPrezzi As Integer
        Public FatturaPA_CodTipo As FatturaPA_Tipo
        Public FatturaPA_EsigibilitaIVA As FatturaPA_EsigibilitaIVA
        Public CodPrezzo As Short
    End Class
    Public Sub New(DBParams As MSSqlServer.DBParameters) : End Sub
    Public Function GetItem(ID As Integer) As ClienteFatt
        Throw New NotImplementedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose : End Sub
End Class

Public Class FornitorePuntiVendita : Implements IDisposable
    Public Sub New(DBParams As MSSqlServer.DBParameters) : End Sub
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Throw New NotImplementedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose : End Sub
End Class

Public Class ComponentiDistintaBase
    Public Enum Tipo As Short
        Articolo = 1
    End Enum
End Class

Namespace Articoli
    Public Class Articoli : Implements IDisposable
        Public Enum CodStato As Short
            Attivo = 0
        End Enum
        Public Enum TipoVendArt As Short
            Riga = 1
        End Enum
        Public Class Articolo
            Public ID As Integer
            Public IDAliquotaIVA As Integer
        End Class
        Public Sub New(DBParams As MSSqlServer.DBParameters) : End Sub
        Public Function GetItem(ID As Integer) As Articolo
            Throw New NotImplementedException()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose : End Sub
    End Class

    Public Class ArticoloStoricoLotti
        Public Enum Tipo As Short
            Nessuno = 0
        End Enum
    End Class

    Public Class OfferteDettaglio
        Public Enum Tipo As Short
            Nessuno = -1
        End Enum
    End Class

    Public Class ArtPrezziVendCluster : Implements IDisposable
        Public Class ArtPrezzoVendCluster
            Public PrezzoVendIvato, PrezzoVendIvato2, PrezzoVendIvato3, PrezzoVendIvato4, PrezzoVendIvato5 As Decimal
        End Class
        Public Sub New(DBParams As MSSqlServer.DBParameters) : End Sub
        Public Function GetItem(IDArt As Integer, IDClusterPrezzi As Integer) As ArtPrezzoVendCluster
            Throw New NotImplementedException()
        End Function
        Public Function GetInfoGestionePrzVendArtDoc(IDClusterPrezzi As Integer, IDArts As String(), ManageAlternativePrices As Boolean) As DataSet
            Throw New NotImplementedException()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose : End Sub
    End Class

    Public Class ArticoliForn : Implements IDisposable
        Public Class ArticoloForn
            Public ID As Long
            Public IDFornitore As Integer
            Public CodArtForn As String
            Public PezziCartone As Integer
        End Class
        Public Sub New(DBParams As MSSqlServer.DBParameters) : End Sub
        Public Function GetItem(ID As Long) As ArticoloForn
            Throw New NotImplementedException()
        End Function
        Public Function GetItemIDArt(IDFornitore As Integer, CodArtForn As String) As Integer
            Throw New NotImplementedException()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose : End Sub
    End Class

    Public Class ArticoliFornPV : Implements IDisposable
        Public Class ArticoloFornPV
            Public IDDepositoForn As Integer
            Public Ordinabile As Boolean
        End Class
        Public Sub New(DBParams As MSSqlServer.DBParameters) : End Sub
        Public Function ItemRefillable(IDArtForn As Long, IDPV As Integer) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function GetItem(IDArtForn As Long, IDPV As Integer) As ArticoloFornPV
            Throw New NotImplementedException()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose : End Sub
    End Class

    Public Class ArtFornPrezziListino : Implements IDisposable
        Public Enum TipoPrezzoListino As Short
            Standard = 0
            SellIn = 1
        End Enum
        Public Class ArtFornPrezzoListino
            Public CodTipo As TipoPrezzoListino
            Public Prezzo, CostoAggVal, CostoAggPerc, ScontoVal, PrezzoNetto As Decimal
            Public ScontoPerc As String
        End Class
        Public Sub New(DBParams As MSSqlServer.DBParameters) : End Sub
        Public Function GetValidItemID(IDArtForn As Long, IDClusterPrezzi As Integer, Data As Date) As Long
            Throw New NotImplementedException()
        End Function
        Public Function GetItem(ID As Long) As ArtFornPrezzoListino
            Throw New NotImplementedException()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose : End Sub
    End Class
End Namespace
