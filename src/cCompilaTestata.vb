''' <summary>
''' Compila l'intestazione della fattura dalla riga Generali di CodiceDitta (cedente, dati di
''' trasmissione, rappresentante fiscale, terzo intermediario, cartella dei file xml) e apre le
''' maschere dove si tengono i dati che le stampe non hanno.
''' </summary>
Public Class cCompilaTestata
    Public Property ConnessioneDB As String
    Public Property CodiceDitta As String
    Public Property CodiceDest As String
    Public Property PecDestinatario As String
    Public Property FormaTrasm As cFtaElettronica.DatiTrasmissione.FormTrasm
    Public Property CedentePrestatore As cFtaElettronica.CedentePrestatore
    Public Property DatiTrasmissione As cFtaElettronica.DatiTrasmissione
    Public Property RappresentanteFiscale As cFtaElettronica.RappresentanteFiscale
    Public Property TerzoIntermediario As cFtaElettronica.TerzoIntermediarioOSoggettoEmittente
    Public Property SoggettoEmittente As String
    Public Property PercFileXML As String
    Dim mlngProgressivo As Long

    ''' <summary>
    ''' Legge la ditta e compila i dati della testata; restituisce il nome del file xml, o "" se la
    ''' ditta non c'è. Senza anno il progressivo è il successivo a quello in Generali; con l'anno
    ''' è fatto dalle sue ultime due cifre e dal numero del documento.
    ''' </summary>
    Public Function creaDati(strAnno As String) As String
        Dim accesso As New cOdbcDB
        accesso.Connessione_DB = ConnessioneDB
        accesso.stringaSQL = "select IdPaese, IdCodice, CodiceFiscale, Denominazione, Nome, Cognome, RegimeFiscale, " &
            "Indirizzo, NumeroCivico, CAP, Comune, Provincia, Nazione, ProgressivoInvio, PercorsoXml, " &
            "RFIdPaese, RFIdCodice, RFDenominazione, TIIdPaese, TIIdCodice, TIDenominazione, SoggettoEmittente " &
            "from Generali where CodiceDitta=?"
        Dim righe As ArrayList = accesso.ElencoDati(CodiceDitta)
        If righe.Count = 0 Then Return String.Empty
        Dim d() As String = righe(0)

        CedentePrestatore = New cFtaElettronica.CedentePrestatore()
        CedentePrestatore.DatiAnagrafici = Anagrafici(d(0), d(1), d(2), d(3), d(4), d(5))
        CedentePrestatore.DatiAnagrafici.RegimeFiscale = d(6)
        CedentePrestatore.Sede = New cFtaElettronica.Sede()
        With CedentePrestatore.Sede
            .Indirizzo = d(7)
            .NumeroCivico = Valore(d(8))
            .CAP = d(9)
            .Comune = d(10)
            .Provincia = Valore(d(11))
            .Nazione = d(12)
        End With

        Dim strProgressivo As String
        If String.IsNullOrEmpty(strAnno) Then
            mlngProgressivo = Val(d(13)) + 1
            strProgressivo = Format(mlngProgressivo, "00000")
        Else
            strProgressivo = Right(strAnno, 2) & Format(CInt(Testa.strNumDoc), "000")
        End If
        DatiTrasmissione = New cFtaElettronica.DatiTrasmissione()
        With DatiTrasmissione
            .IdTrasmittente = New cFtaElettronica.IdFiscaleIVA() With {.IdPaese = d(0), .IdCodice = d(1)}
            .ProgressivoInvio = strProgressivo
            .FormatoTrasmissione = FormaTrasm.ToString()
            .CodiceDestinatario = CodiceDest
            .PECDestinatario = Valore(PecDestinatario)
        End With
        PercFileXML = d(14)

        If d(16) <> String.Empty Then
            RappresentanteFiscale = New cFtaElettronica.RappresentanteFiscale()
            RappresentanteFiscale.DatiAnagrafici = Anagrafici(d(15), d(16), "", d(17), "", "")
        End If
        If d(20) <> String.Empty Then
            TerzoIntermediario = New cFtaElettronica.TerzoIntermediarioOSoggettoEmittente()
            TerzoIntermediario.DatiAnagrafici = Anagrafici(d(18), d(19), "", d(20), "", "")
        End If
        SoggettoEmittente = d(21)

        Return d(0) & d(1) & "_" & strProgressivo & ".xml"
    End Function

    ''' <summary>
    ''' Salva in Generali il progressivo d'invio usato da creaDati senza anno.
    ''' </summary>
    Public Sub AggiornaProgressivoInvio()
        Dim accesso As New cOdbcDB
        accesso.Connessione_DB = ConnessioneDB
        accesso.ExecuteSQLNonQuery({"update Generali set ProgressivoInvio=? where CodiceDitta=?"}, mlngProgressivo, CodiceDitta)
    End Sub

    Public Sub ApriFormDati()
        ApriTabella("Generali")
    End Sub
    Public Sub ApriFormCliente()
        ApriTabella("DestinatarioFT")
    End Sub
    Public Sub ApriFormIva()
        ApriTabella("CodiciIva")
    End Sub
    Public Sub ApriCodiciPagamento()
        ApriTabella("CodiciPagamento")
    End Sub

    Private Sub ApriTabella(strTabella As String)
        Using frm As New frmTabella(ConnessioneDB, strTabella)
            frm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Denominazione se c'è, altrimenti nome e cognome; la partita iva solo se c'è il codice.
    ''' </summary>
    Private Function Anagrafici(strIdPaese As String, strIdCodice As String, strCodFisc As String,
                                strDenominazione As String, strNome As String, strCognome As String) As cFtaElettronica.DatiAnagrafici
        Dim dati As New cFtaElettronica.DatiAnagrafici()
        If strIdCodice <> String.Empty Then
            dati.IdFiscaleIVA = New cFtaElettronica.IdFiscaleIVA() With {.IdPaese = strIdPaese, .IdCodice = strIdCodice}
        End If
        dati.CodiceFiscale = Valore(strCodFisc)
        dati.Anagrafica = New cFtaElettronica.Anagrafica()
        If strDenominazione <> String.Empty Then
            dati.Anagrafica.Denominazione = strDenominazione
        Else
            dati.Anagrafica.Nome = strNome
            dati.Anagrafica.Cognome = strCognome
        End If
        Return dati
    End Function

    ''' <summary>
    ''' Un campo vuoto diventa Nothing, così l'elemento facoltativo non viene scritto.
    ''' </summary>
    Private Function Valore(strCampo As String) As String
        Return If(String.IsNullOrEmpty(strCampo), Nothing, strCampo)
    End Function
End Class
