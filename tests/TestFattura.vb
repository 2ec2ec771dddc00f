''' <summary>
''' Runs cImportaFT.CreaFattura end to end on a fresh DbProva database and checks the XML it writes
''' element by element with Valori, the ProgressivoInvio stored in Generali, and the text NuovoLog
''' captures from the day's log. Crea is the success path: it requires no ERROR in the new log text
''' and a non-empty result. Rifiuta is the failure path: it requires an empty result and the reason
''' in both ErrLog and the log. Variants of the sample printouts FD_42.txt and FV_7.txt are made
''' with db.Stampa, which replaces whole lines counted from 0, usually built with Riga at fixed
''' columns.
''' </summary>
Public Class TestFattura
    ''' <summary>
    ''' xUnit builds one instance per test, so every test gets its own temporary folder and
    ''' database.
    ''' </summary>
    ReadOnly db As New DbProva()
    ReadOnly fd As String = Path.Combine(DbProva.Dati, "FD_42.txt")

    Private Function Crea(stampa As String, ParamArray datiExt() As String) As String
        Dim xml As String = Nothing
        ' With no caller data, a one-element array with an empty string is passed, the same shape
        ' Esempio uses.
        Dim log As String = NuovoLog(Sub() xml = db.Importa().CreaFattura(stampa, If(datiExt.Length = 0, {""}, datiExt)))
        Assert.DoesNotContain("ERROR", log)
        Assert.NotEqual("", xml)
        Return xml.Replace("\", "/")
    End Function

    Private Function Progressivo() As String
        Return db.Righe("select ProgressivoInvio from Generali where CodiceDitta='0001'")(0)(0)
    End Function

    <Fact>
    Public Sub LaFatturaDifferitaDiventaUnXmlValidoNellaCartellaDellaDitta()
        Dim xml As String = Crea(fd)
        ' The stored progressive starts at 0; creaDati uses 0 + 1, formatted as 00001, and the
        ' assertion that follows shows 1 was written back.
        Assert.Equal(Path.Combine(db.Cartella, "IT12345678901_00001.xml"), xml)
        Assert.Equal("1", Progressivo())
        Assert.Equal({"UFABCD"}, Valori(xml, "CodiceDestinatario"))
        Assert.Equal({"FPA12"}, Valori(xml, "FormatoTrasmissione"))
        ' The seller's name comes first and the customer's second, in document order.
        Assert.Equal({"FERRAMENTA ESEMPIO SRL", "COMUNE DI ESEMPIO"}, Valori(xml, "Denominazione"))
        Assert.Equal({"42"}, Valori(xml, "Numero"))
        Assert.Equal({"VITI INOX 4X20", "DADI M4", "RONDELLE 4MM", "Spese di Trasporto"}, Valori(xml, "Descrizione"))
        Assert.Equal({"10.00"}, Valori(xml, "Percentuale"))
        Assert.Equal({"123", "CONTR-9"}, Valori(xml, "IdDocumento"))
        Assert.Equal({"101", "102"}, Valori(xml, "NumeroDDT"))
        Assert.Equal({"2026-01-12", "2026-01-14"}, Valori(xml, "DataDDT"))
        Assert.Equal({"1", "2", "3"}, Valori(xml, "RiferimentoNumeroLinea"))
        Assert.Equal({"COMM-1"}, Valori(xml, "CodiceCommessaConvenzione"))
        ' Four values come from the lines (three items plus transport costs at 22) and two from
        ' the summaries, 22 and 10.
        Assert.Equal({"22.00", "10.00", "22.00", "22.00", "22.00", "10.00"}, Valori(xml, "AliquotaIVA"))
        Assert.Equal({"10.00"}, Valori(xml, "SpeseAccessorie"))
        Assert.Equal({"57.35"}, Valori(xml, "ImportoPagamento"))
        Assert.Equal({"IT60X0542811101000000123456"}, Valori(xml, "IBAN"))
    End Sub

    <Fact>
    Public Sub LaFatturaAccompagnatoriaDiventaUnXmlValidoEIlProgressivoAvanza()
        ' From 41 the next progressive is 42, giving _00042 and storing 42.
        db.Esegui("update Generali set ProgressivoInvio=41")
        Dim xml As String = Crea(Path.Combine(DbProva.Dati, "FV_7.txt"))
        Assert.Equal(Path.Combine(db.Cartella, "IT12345678901_00042.xml"), xml)
        Assert.Equal("42", Progressivo())
        Assert.Equal({"FPR12"}, Valori(xml, "FormatoTrasmissione"))
        Assert.Equal({"mario.bianchi@pec.it"}, Valori(xml, "PECDestinatario"))
        Assert.Equal({"MARIO"}, Valori(xml, "Nome"))
        ' Four addresses appear, one for each place a Sede-shaped element is written.
        Assert.Equal({"VIA MILANO", "VIA VERDI 10", "VIA ESTERO 3", "VIA PO 5"}, Valori(xml, "Indirizzo"))
        Assert.Equal({"FERRAMENTA ESEMPIO SRL", "RAPPRESENTANZE SRL"}, Valori(xml, "Denominazione"))
        Assert.Equal({"55"}, Valori(xml, "IdDocumento"))
        Assert.Equal({"J11B22000000001"}, Valori(xml, "CodiceCUP"))
        Assert.Equal({"2"}, Valori(xml, "NumeroColli"))
        Assert.Equal({"5.00", "10.00"}, Valori(xml, "Percentuale"))
        Assert.Equal({"LAMPADA LED 10W", "CAVO ELETTRICO 3X1 5", "Spese Varie", "Spese Incasso"}, Valori(xml, "Descrizione"))
        Assert.Equal({"5.00"}, Valori(xml, "SpeseAccessorie"))
        Assert.Equal({"76.13"}, Valori(xml, "ImportoPagamento"))
    End Sub

    <Fact>
    Public Sub IDatiDelChiamanteEntranoNellXmlEIlProgressivoNonAvanza()
        ' Thirteen caller values: the year, id/date pairs for order, contract, agreement and
        ' linked invoice, then CIG, CUP, job code and document type.
        Dim xml As String = Crea(fd, "2026", "ORD-9", "05/01/2026", "CTR-1", "04/01/2026", "CONV-2", "03/01/2026",
                                 "FT-1", "02/01/2026", "CIGX", "CUPY", "COMM-Z", "TD06")
        ' With a year the progressive is the year's last two digits plus the document number as
        ' three digits: 26 & 042; Generali is not updated.
        Assert.Equal(Path.Combine(db.Cartella, "IT12345678901_26042.xml"), xml)
        Assert.Equal("0", Progressivo())
        Assert.Equal({"26042"}, Valori(xml, "ProgressivoInvio"))
        Assert.Equal({"TD06"}, Valori(xml, "TipoDocumento"))
        Assert.Equal({"ORD-9", "CTR-1", "CONV-2", "FT-1"}, Valori(xml, "IdDocumento"))
        ' First comes the document date from the printout, then the four caller dates converted
        ' from dd/MM/yyyy.
        Assert.Equal({"2026-01-15", "2026-01-05", "2026-01-04", "2026-01-03", "2026-01-02"}, Valori(xml, "Data"))
        ' CIG, CUP and job code are repeated once per correlated document, four times.
        Assert.Equal(Enumerable.Repeat("CIGX", 4), Valori(xml, "CodiceCIG"))
        Assert.Equal(Enumerable.Repeat("CUPY", 4), Valori(xml, "CodiceCUP"))
        Assert.Equal(Enumerable.Repeat("COMM-Z", 4), Valori(xml, "CodiceCommessaConvenzione"))
    End Sub

    <Fact>
    Public Sub OgniRifiutoDaUnRisultatoVuotoEIlSuoMotivo()
        Rifiuta(db.Importa(), Path.Combine(db.Cartella, "FD_manca.txt"), "Errore nella elaborazione del file")
        db.Esegui("insert into Generali (CodiceDitta, Abilitata) values ('0002', 0)")
        Rifiuta(db.Importa("0002"), fd, "Ditta codice: 0002 non abilitata")
        Rifiuta(db.Importa(), db.Stampa("FD_42.txt", "FD_cliente.txt", New Dictionary(Of Integer, String) From {
                {4, Riga(72, "Codice cliente C99999")}}), "Codice cliente: C99999 non presente")
        ' The same content under a name without the FD_ or FV_ prefix is rejected.
        Rifiuta(db.Importa(), db.Stampa("FD_42.txt", "stampa.txt"), "Errore nella elaborazione del file")
        Dim pdf As cImportaFT = db.Importa()
        pdf.TipoFileAs = "PDF"
        Rifiuta(pdf, fd, "Errore nella elaborazione del file")
        ' Una stampa che c'è ma non si apre: il messaggio d'errore si chiude e la stampa è rifiutata.
        Dim chiudi As EventHandler = Sub(s, e) If Application.OpenForms.Count > 0 Then Application.OpenForms(0).Close()
        AddHandler Application.Idle, chiudi
        ' FileShare.None keeps the printout present but unopenable for the duration of the call.
        Using New FileStream(fd, FileMode.Open, FileAccess.Read, FileShare.None)
            Rifiuta(db.Importa(), fd, "Errore nella elaborazione del file")
        End Using
        ' Removed so the handler cannot close a form during the following Crea.
        RemoveHandler Application.Idle, chiudi
        ' Quel che la stampa rifiutata aveva letto non passa alla fattura seguente.
        Assert.Empty(Valori(Crea(Path.Combine(DbProva.Dati, "FV_7.txt")), "DatiOrdineAcquisto"))
    End Sub

    Private Sub Rifiuta(ft As cImportaFT, stampa As String, motivo As String)
        Dim xml As String = Nothing
        Dim log As String = NuovoLog(Sub() xml = ft.CreaFattura(stampa, {""}))
        Assert.Equal("", xml)
        Assert.Contains(motivo, ft.ErrLog)
        Assert.Contains(motivo, log)
    End Sub

    <Fact>
    Public Sub AlPrimoUsoGeneraliPrendeAbilitataEDitta0001EAbilitata()
        db.Esegui("insert into Generali (CodiceDitta) values ('0002')")
        ' Before the first call the table has no Abilitata column.
        Assert.False(New cOdbcDB With {.Connessione_DB = db.Connessione, .stringaSQL = "select * from Generali"}.PresenzaCampi("Abilitata"))
        Crea(fd)
        ' After one call ditta 0001 is enabled and 0002 has a null, which ElencoDati reads as an
        ' empty string.
        Assert.Equal({"1", ""}, db.Righe("select Abilitata from Generali order by CodiceDitta").Cast(Of String()).Select(Function(r) r(0)))
    End Sub

    ' Regole

    <Fact>
    Public Sub UnDdtSoloValePerTutteLeRigheSenzaRiferimentoNumeroLinea()
        Dim xml As String = Crea(db.Stampa("FD_42.txt", "FD_unddt.txt", New Dictionary(Of Integer, String) From {{23, ""}}))
        Assert.Equal({"101"}, Valori(xml, "NumeroDDT"))
        Assert.Empty(Valori(xml, "RiferimentoNumeroLinea"))
    End Sub

    <Fact>
    Public Sub LeRighePrimaDelPrimoDdtNonVannoANessunDdt()
        Dim xml As String = Crea(db.Stampa("FD_42.txt", "FD_senzaddt.txt", New Dictionary(Of Integer, String) From {
            {20, ""}, {25, Riga(1, "*D.d.t.nr103", 22, "16.01.2026")}, {26, Art004}}))
        Assert.Equal({"102", "103"}, Valori(xml, "NumeroDDT"))
        Assert.Equal({"3", "4"}, Valori(xml, "RiferimentoNumeroLinea"))
    End Sub

    ''' <summary>
    ''' Fixed columns: code 1, description 25, unit 63, quantity 72, price 90, total 119, VAT code
    ''' 126.
    ''' </summary>
    ReadOnly Art004 As String = Riga(1, "ART004", 25, "MORSETTI", 63, "PZ", 72, "10,000", 90, "0,20", 119, "2,00", 126, "04")

    <Fact>
    Public Sub LaRigaIvaIlleggibilePrendeIlCodiceMancanteAncheSeUnAltroTorna()
        ' Righe 22, 10, 22, 04; la terza voce Iva non ha codice.
        Dim xml As String = Crea(db.Stampa("FD_42.txt", "FD_iva.txt", New Dictionary(Of Integer, String) From {
            {25, Art004}, {54, Riga(46, "2,00", 69, "0,08", 88, "9,85", 109, "57,35")}}))
        ' Skip(5) drops the five line rates; the third summary takes the code 04 that no other
        ' summary used.
        Assert.Equal({"22.00", "10.00", "4.00"}, Valori(xml, "AliquotaIVA").Skip(5))
    End Sub

    <Fact>
    Public Sub LaMerceInOmaggioEsenteN1ConLaSuaVoceDiRiepilogo()
        ' Subito dopo la riga con lo sconto, nelle colonne della fattura differita; lo sconto non passa.
        Dim xml As String = Crea(db.Stampa("FD_42.txt", "FD_omaggio.txt", New Dictionary(Of Integer, String) From {
            {22, Riga(1, "ART004", 25, "CACCIAVITE OMAGGIO", 63, "PZ", 72, "1,000")}}))
        Assert.Equal("CACCIAVITE OMAGGIO", Valori(xml, "Descrizione")(1))
        Assert.Equal("ART004", Valori(xml, "CodiceValore")(1))
        ' A free line gets a zero total written with five decimals.
        Assert.Equal("0.00000", Valori(xml, "PrezzoTotale")(1))
        Assert.Equal({"10.00"}, Valori(xml, "Percentuale"))
        ' One N1 is on the free line and one on its own summary entry.
        Assert.Equal({"N1", "N1"}, Valori(xml, "Natura"))
        Assert.Equal({"Art. 15 DPR 633/72"}, Valori(xml, "RiferimentoNormativo"))
    End Sub

    <Fact>
    Public Sub LaScissioneDeiPagamentiPagaLImponibileConIvaEsigibileS()
        Dim xml As String = Crea(db.Stampa("FD_42.txt", "FD_split.txt", New Dictionary(Of Integer, String) From {
            {52, Riga(46, "42,50", 61, "22", 69, "9,35", 85, "47,50", 105, "9,85")}}))
        Assert.Equal({"S", "S"}, Valori(xml, "EsigibilitaIVA"))
        Assert.Equal({"Art.17-TER D.P.R. 633/1972", "Art.17-TER D.P.R. 633/1972"}, Valori(xml, "RiferimentoNormativo"))
        ' The payment is the taxable amount without VAT: 57.35 - 9.85 = 47.50.
        Assert.Equal({"47.50"}, Valori(xml, "ImportoPagamento"))
    End Sub

    <Fact>
    Public Sub UnPagamentoARateScriveUnaRataPerScadenza()
        Dim xml As String = Crea(db.Stampa("FD_42.txt", "FD_rate.txt", New Dictionary(Of Integer, String) From {
            {18, Riga(1, "R3", 5, "RATE 30 60 90", 97, "FATTURA DIFFERITA")},
            {56, Riga(85, "28.02.26", 98, "20,00")}, {57, Riga(85, "31.03.26", 98, "20,00")}, {58, Riga(85, "30.04.26", 98, "17,35")}}))
        Assert.Equal({"TP01"}, Valori(xml, "CondizioniPagamento"))
        Assert.Equal({"2026-02-28", "2026-03-31", "2026-04-30"}, Valori(xml, "DataScadenzaPagamento"))
        ' 20.00 + 20.00 + 17.35 = 57.35, one instalment per due-date line.
        Assert.Equal({"20.00", "20.00", "17.35"}, Valori(xml, "ImportoPagamento"))
    End Sub

    <Fact>
    Public Sub UnaScadenzaCheNonEUnaDataNonFermaIlPagamentoInUnaRata()
        Dim xml As String = Crea(db.Stampa("FD_42.txt", "FD_scadenza.txt", New Dictionary(Of Integer, String) From {
            {56, Riga(85, "28022026", 98, "57,35")}}))
        ' 28022026 is not read as a date, so the payment stays a single TP02 with no due date.
        Assert.Equal({"TP02"}, Valori(xml, "CondizioniPagamento"))
        Assert.Empty(Valori(xml, "DataScadenzaPagamento"))
    End Sub

    <Fact>
    Public Sub LeNoteDannoConvenzioneRicezioneFatturaCollegataCommessaEAcconto()
        Dim stampa As String = db.Stampa("FV_7.txt", "FV_note.txt", New Dictionary(Of Integer, String) From {
            {13, Riga(1, "MAGAZZINO BIANCHI", 54, "CONV. 77 DEL 05/01/2026")},
            {14, Riga(1, "VIA PO 5", 54, "RICEZ. R1 DEL 06/01/2026", 96, "7", 115, "20/01/2026")},
            {15, Riga(2, "10122", 8, "TORINO", 34, "TO", 54, "FATT. 3 DEL 07/01/2026")},
            {16, Riga(54, "COMM. JOB5")},
            {18, Riga(15, "5,00", 54, "FATTACC.", 96, "FATTURA ACCOMPAGNATORIA")}})
        Dim xml As String = Crea(stampa)
        ' FATTACC. in the notes makes the document TD02.
        Assert.Equal({"TD02"}, Valori(xml, "TipoDocumento"))
        Assert.Equal({"77", "R1", "3"}, Valori(xml, "IdDocumento"))
        ' 2026-01-20 is the document date read at column 115; the other three come from the
        ' agreement, receipt and invoice notes.
        Assert.Equal({"2026-01-20", "2026-01-05", "2026-01-06", "2026-01-07"}, Valori(xml, "Data"))
        Assert.Equal({"JOB5", "JOB5", "JOB5"}, Valori(xml, "CodiceCommessaConvenzione"))
        Assert.Empty(Valori(xml, "DatiTrasporto"))
        ' L'acconto letto dalle note resta anche se il chiamante dà un tipo documento.
        Dim datiExt() As String = {"2026", "", "", "", "", "", "", "", "", "", "", "", "TD06"}
        Assert.Equal({"TD02"}, Valori(Crea(stampa, datiExt), "TipoDocumento"))
        ' The call overwrites the caller's array, clearing the document type it passed.
        Assert.Equal("", datiExt(12))
    End Sub
End Class
