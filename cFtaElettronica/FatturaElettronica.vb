' Tipi della FatturaPA 1.2.1 scritti da XmlSerializer: i membri seguono l'ordine dello schema,
' le liste senza elemento contenitore, un membro lasciato a Nothing non viene scritto.
Public Class FatturaElettronica
    Public Property FatturaElettronicaHeader As FatturaElettronicaHeader
    Public Property FatturaElettronicaBody As FatturaElettronicaBody
    <XmlAttribute> Public Property versione As String
End Class

Public Class FatturaElettronicaHeader
    Public Property DatiTrasmissione As DatiTrasmissione
    Public Property CedentePrestatore As CedentePrestatore
    Public Property RappresentanteFiscale As RappresentanteFiscale
    Public Property CessionarioCommittente As CessionarioCommittente
    Public Property TerzoIntermediarioOSoggettoEmittente As TerzoIntermediarioOSoggettoEmittente
    Public Property SoggettoEmittente As String
End Class

Public Class FatturaElettronicaBody
    Public Property DatiGenerali As DatiGenerali
    Public Property DatiBeniServizi As DatiBeniServizi
    <XmlElement> Public Property DatiPagamento As List(Of DatiPagamento)
End Class

Public Class DatiTrasmissione
    ''' <summary>
    ''' FormatoTrasmissione is filled with FormaTrasm.ToString(), so these member names are the text
    ''' written to the XML; the tests expect FPA12 for a deferred invoice and FPR12 for an
    ''' accompanying one.
    ''' </summary>
    Public Enum FormTrasm
        FPA12
        FPR12
    End Enum
    Public Property IdTrasmittente As IdFiscaleIVA
    Public Property ProgressivoInvio As String
    Public Property FormatoTrasmissione As String
    Public Property CodiceDestinatario As String
    ''' <summary>
    ''' cCompilaTestata passes this through Valore, so an empty address becomes Nothing and the
    ''' element is left out.
    ''' </summary>
    Public Property PECDestinatario As String
End Class

''' <summary>
''' Shared by the transmitter, the parties and the customer's representative; creaDati copies the
''' seller's pair into IdTrasmittente and also builds the file name from it, e.g. IT + 12345678901 +
''' "_" + 00001 + ".xml".
''' </summary>
Public Class IdFiscaleIVA
    Public Property IdPaese As String
    Public Property IdCodice As String
End Class

''' <summary>
''' Anagrafici in cCompilaTestata fills either Denominazione, or Nome and Cognome, depending on
''' whether a denomination is present.
''' </summary>
Public Class Anagrafica
    Public Property Denominazione As String
    Public Property Nome As String
    Public Property Cognome As String
    Public Property Titolo As String
    Public Property CodEORI As String
End Class

' Il cedente aggiunge RegimeFiscale, che resta Nothing per gli altri soggetti.
Public Class DatiAnagrafici
    ''' <summary>
    ''' Anagrafici creates this only when IdCodice is not empty; otherwise it stays Nothing and the
    ''' element is not written.
    ''' </summary>
    Public Property IdFiscaleIVA As IdFiscaleIVA
    Public Property CodiceFiscale As String
    Public Property Anagrafica As Anagrafica
    Public Property RegimeFiscale As String
End Class

''' <summary>
''' For the seller, NumeroCivico and Provincia go through Valore and disappear when empty, while
''' Indirizzo, CAP, Comune and Nazione are assigned as read.
''' </summary>
Public Class Sede
    Public Property Indirizzo As String
    Public Property NumeroCivico As String
    Public Property CAP As String
    Public Property Comune As String
    Public Property Provincia As String
    Public Property Nazione As String
End Class

Public Class StabileOrganizzazione
    Inherits Sede
End Class

''' <summary>
''' Like StabileOrganizzazione, only a distinct type so the property under DatiTrasporto can hold
''' it.
''' </summary>
Public Class IndirizzoResa
    Inherits Sede
End Class

Public Class CedentePrestatore
    Public Property DatiAnagrafici As DatiAnagrafici
    Public Property Sede As Sede
End Class

''' <summary>
''' Same fields as Sede, used only as its own type; each property's name sets the element name, so
''' this is written as &lt;StabileOrganizzazione&gt;.
''' </summary>
Public Class RappresentanteFiscale
    Public Property DatiAnagrafici As DatiAnagrafici
End Class

Public Class TerzoIntermediarioOSoggettoEmittente
    Public Property DatiAnagrafici As DatiAnagrafici
End Class

Public Class CessionarioCommittente
    ''' <summary>
    ''' Unlike the header's RappresentanteFiscale, names sit directly here, with no DatiAnagrafici
    ''' or Anagrafica wrapper.
    ''' </summary>
    Public Class RappresentanteFiscaleCessionario
        Public Property IdFiscaleIVA As IdFiscaleIVA
        Public Property Denominazione As String
        Public Property Nome As String
        Public Property Cognome As String
    End Class
    Public Property DatiAnagrafici As DatiAnagrafici
    Public Property Sede As Sede
    Public Property StabileOrganizzazione As StabileOrganizzazione
    Public Property RappresentanteFiscale As RappresentanteFiscaleCessionario
End Class

Public Class DatiGenerali
    Public Property DatiGeneraliDocumento As DatiGeneraliDocumento
    ''' <summary>
    ''' The correlated document lists are written in this order; with caller data the tests get
    ''' IdDocumento ORD-9, CTR-1, CONV-2, FT-1, which matches ordine, contratto, convenzione and
    ''' fatture collegate.
    ''' </summary>
    <XmlElement> Public Property DatiOrdineAcquisto As List(Of DatiOrdineAcquisto)
    <XmlElement> Public Property DatiContratto As List(Of DatiContratto)
    <XmlElement> Public Property DatiConvenzione As List(Of DatiConvenzione)
    <XmlElement> Public Property DatiRicezione As List(Of DatiRicezione)
    <XmlElement> Public Property DatiFattureCollegate As List(Of DatiFattureCollegate)
    <XmlElement> Public Property DatiDDT As List(Of DatiDDT)
    Public Property DatiTrasporto As DatiTrasporto
End Class

Public Class DatiGeneraliDocumento
    Public Property TipoDocumento As String
    Public Property Divisa As String
    ''' <summary>
    ''' Dates are strings already in yyyy-MM-dd form, e.g. the caller's 05/01/2026 arrives here as
    ''' 2026-01-05; conversion happens where the object is filled.
    ''' </summary>
    Public Property Data As String
    Public Property Numero As String
    Public Property DatiBollo As DatiBollo
    <XmlElement> Public Property ScontoMaggiorazione As List(Of ScontoMaggiorazione)
    ''' <summary>
    ''' Amounts are strings with a dot as the decimal separator, e.g. 57.35, so formatting is the
    ''' filler's job.
    ''' </summary>
    Public Property ImportoTotaleDocumento As String
    <XmlElement> Public Property Causale As List(Of String)
End Class

Public Class DatiBollo
    Public Property BolloVirtuale As String
    Public Property ImportoBollo As String
End Class

Public Class ScontoMaggiorazione
    Public Property Tipo As String
    Public Property Percentuale As String
End Class

' Documenti correlati: ordine, contratto, convenzione, ricezione e fatture collegate.
Public Class DatiDocumentiCorrelati
    Public Property IdDocumento As String
    Public Property Data As String
    Public Property CodiceCommessaConvenzione As String
    Public Property CodiceCUP As String
    Public Property CodiceCIG As String
End Class

Public Class DatiOrdineAcquisto
    Inherits DatiDocumentiCorrelati
End Class

Public Class DatiContratto
    Inherits DatiDocumentiCorrelati
End Class

Public Class DatiConvenzione
    Inherits DatiDocumentiCorrelati
End Class

Public Class DatiRicezione
    Inherits DatiDocumentiCorrelati
End Class

Public Class DatiFattureCollegate
    Inherits DatiDocumentiCorrelati
End Class

Public Class DatiDDT
    Public Property NumeroDDT As String
    Public Property DataDDT As String
    ''' <summary>
    ''' Line numbers this DDT covers; the tests leave the list empty when a single DDT covers every
    ''' line.
    ''' </summary>
    <XmlElement> Public Property RiferimentoNumeroLinea As List(Of String)
End Class

Public Class DatiTrasporto
    Public Property CausaleTrasporto As String
    Public Property NumeroColli As String
    Public Property DataInizioTrasporto As String
    Public Property IndirizzoResa As IndirizzoResa
End Class

Public Class DatiBeniServizi
    <XmlElement> Public Property DettaglioLinee As List(Of DettaglioLinee)
    <XmlElement> Public Property DatiRiepilogo As List(Of DatiRiepilogo)
End Class

Public Class DettaglioLinee
    Public Property NumeroLinea As String
    Public Property TipoCessionePrestazione As String
    ''' <summary>
    ''' Each code is a separate element; the gift test reads ART004 from CodiceValore.
    ''' </summary>
    <XmlElement> Public Property CodiceArticolo As List(Of CodiceArticolo)
    Public Property Descrizione As String
    Public Property Quantita As String
    Public Property UnitaMisura As String
    Public Property DataInizioPeriodo As String
    Public Property DataFinePeriodo As String
    Public Property PrezzoUnitario As String
    <XmlElement> Public Property ScontoMaggiorazione As List(Of ScontoMaggiorazione)
    Public Property PrezzoTotale As String
    Public Property AliquotaIVA As String
    ''' <summary>
    ''' Holds a nature code such as N1 when the line has no VAT rate.
    ''' </summary>
    Public Property Natura As String
End Class

Public Class CodiceArticolo
    Public Property CodiceTipo As String
    Public Property CodiceValore As String
End Class

Public Class DatiRiepilogo
    Public Property AliquotaIVA As String
    Public Property Natura As String
    Public Property SpeseAccessorie As String
    Public Property ImponibileImporto As String
    Public Property Imposta As String
    ''' <summary>
    ''' The split-payment test expects S here.
    ''' </summary>
    Public Property EsigibilitaIVA As String
    Public Property RiferimentoNormativo As String
End Class

Public Class DatiPagamento
    Public Property CondizioniPagamento As String
    ''' <summary>
    ''' One entry per due date: three instalments give three DettaglioPagamento under one
    ''' DatiPagamento with TP01.
    ''' </summary>
    <XmlElement> Public Property DettaglioPagamento As List(Of DettaglioPagamento)
End Class

Public Class DettaglioPagamento
    Public Property ModalitaPagamento As String
    Public Property DataScadenzaPagamento As String
    Public Property ImportoPagamento As String
    Public Property IstitutoFinanziario As String
    Public Property IBAN As String
    Public Property CodicePagamento As String
End Class
