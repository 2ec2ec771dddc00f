' Turns an exported invoice file into an electronic invoice XML file under the Agenzia delle
' Entrate FatturaElettronica schema, in format FPA12 or FPR12, and writes it to disk. CreaFattura
' drives the run: it ensures the Generali table has an Abilitata column, checks that the company
' is enabled, has SistemaXML parse the source file into Testa, Fine, strDatiDett and varDatiIVA,
' loads the customer's DestinatarioFT row into VstrDatiCliente, and then calls ScriviXML.
' ScriviXML builds the header, general data, lines, VAT summary and payments through the private
' helpers, which read that shared state and the lookup tables through RicavaDatiCliente. It then
' serializes the invoice, checks the file with cControlloXML and clears the parsed state in its
' Finally block. Failures go to cLog and to ErrLog, and the caller gets the written path or an
' empty string.
Imports cFtaElettronica
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text
''' <summary>
''' AutoDual exposes a dual COM interface for the class, so COM clients can bind to its public
''' members early or late.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class cImportaFT
    Dim mstrDatabase As String
    Dim strIdFt As String
    ''' <summary>
    ''' Scratch list reused by DatiCliente, DatiBancari and DittaAbilitata for query results; each
    ''' of them sets it back to Nothing once it has read what it needs.
    ''' </summary>
    Dim aLstDatiCliente As ArrayList
    ''' <summary>
    ''' First DestinatarioFT row of the invoice's customer, set by DatiCliente and read by column
    ''' position. Columns 6-9 hold first name, last name, title and EORI; 16 the destination code;
    ''' 17 the PEC; 19-24 the stable organisation address; 25-29 the fiscal representative; 30-31
    ''' the convention; 32-33 the contract; 34 the commessa code; 35 the CUP; 36 the CIG.
    ''' </summary>
    Dim VstrDatiCliente() As String
    Dim TestaFT As New cCompilaTestata ''classe che contiene i dati dopo il parsing del file originale 
    ''' <summary>
    ''' Company code used in the Generali lookups for enablement and bank data, and passed to
    ''' cCompilaTestata as CodiceDitta.
    ''' </summary>
    Public Property CodiceAzienda As String
    ''' <summary>
    ''' Connection string handed to every cOdbcDB and cCompilaTestata instance this class creates.
    ''' </summary>
    Public Property ConnessioneDB As String
    ''' <summary>
    ''' Passed unchanged to SistemaXML as the type of the source file.
    ''' </summary>
    Public Property TipoFileAs As String
    ''' <summary>
    ''' Accumulates error text across calls. The class never resets it, and a few paths overwrite it
    ''' instead of appending.
    ''' </summary>
    Public Property ErrLog As String
    ''' <summary>
    ''' Each of the four ApriForm methods creates its own cCompilaTestata, gives it the connection
    ''' and opens one of its maintenance forms. None of them touches the invoice state.
    ''' </summary>
    Public Sub ApriFormDatiGenerali()

        Dim compTestata As New cCompilaTestata
        compTestata.ConnessioneDB = ConnessioneDB
        compTestata.ApriFormDati()
    End Sub
    Public Sub ApriFormCliente()
        Dim compTestata As New cCompilaTestata
        compTestata.ConnessioneDB = ConnessioneDB
        compTestata.ApriFormCliente()
    End Sub
    Public Sub ApriFormDatiIva()
        Dim compTestata As New cCompilaTestata
        compTestata.ConnessioneDB = ConnessioneDB
        compTestata.ApriFormIva()
    End Sub
    Public Sub ApriFormCodPag()
        Dim compTestata As New cCompilaTestata
        compTestata.ConnessioneDB = ConnessioneDB
        compTestata.ApriCodiciPagamento()
    End Sub
    ''' <summary>
    ''' strDatiExt must have at least one element, because element 0 is read without a length check.
    ''' A numeric element 0 is treated as a fiscal year, and the whole array then goes to SistemaXML
    ''' and ScriviXML; otherwise both are called without it. The result is the XML path, or an empty
    ''' string when the company is disabled, parsing fails, the customer is missing or writing
    ''' fails.
    ''' </summary>
    Public Function CreaFattura(strFileElaborare As String, ByRef strDatiExt() As String) As String
        Dim blnRet As Boolean = False
        Dim objLog As cLog
        Dim strRetXML As String = String.Empty
        objLog = New cLog("__________________________________________________________________________________________________________")
        objLog.ScriviLog("FT " & strFileElaborare)
        ' Must run before DittaAbilitata, whose query reads the Abilitata column that this adds
        ' when it is absent.
        ModificaTabellaGenerali() 'se non c'è il campo aggiunge il campo Abilitata 
        blnRet = DittaAbilitata() 'Verifica se la ditta è abilitata alla produzione del file FT
        If blnRet Then
            If IsNumeric(strDatiExt(0)) Then 'anno fiscale inserito
                ' SistemaXML fills the shared Testa, Fine, strDatiDett and varDatiIVA that
                ' ScriviXML and its helpers read.
                blnRet = SistemaXML(strFileElaborare, TipoFileAs, strDatiExt)  'Legge i dati da lfile originale 
            Else
                blnRet = SistemaXML(strFileElaborare, TipoFileAs) 'Legge i dati da lfile originale 
            End If
            If blnRet Then 'se tutto Ok
                ' DatiCliente sets VstrDatiCliente and the bank fields of Testa, and ScriviXML
                ' needs both.
                blnRet = DatiCliente()
                If blnRet = True Then
                    ' Passing the array makes ScriviXML hand the year to creaDati and leave the
                    ' sending progressive alone. With no array, ScriviXML passes an empty year and
                    ' advances the progressive.
                    If IsNumeric(strDatiExt(0)) Then 'Anno inserito
                        strRetXML = ScriviXML(strDatiExt)
                    Else
                        strRetXML = ScriviXML()
                    End If
                Else
                    objLog.ScriviLog("Codice cliente: " & Testa.strCodCli & " non presente nel database DatiXml.mdb.")
                    ErrLog = ErrLog & " Codice cliente: " & Testa.strCodCli & " non presente nel database DatiXml.mdb."
                End If
            Else
                objLog.ScriviLog("Errore nella elaborazione del file " & strFileElaborare & " durante creazione FT XML.")
                ErrLog = ErrLog & " Errore nella elaborazione del file " & strFileElaborare & " durante creazione FT XML."
            End If
        Else
            objLog.ScriviLog("Ditta codice: " & CodiceAzienda & " non abilitata alla produzione del file xml.")
            ErrLog = ErrLog & " Ditta codice: " & CodiceAzienda & " non abilitata alla produzione del file xml."
        End If
        objLog = Nothing
        Return strRetXML
    End Function
    ''' <summary>
    ''' Builds the FatturaElettronica object graph from Testa, Fine, strDatiDett, varDatiIVA and
    ''' VstrDatiCliente, writes it to PercFileXML\NomeXml and returns that path. Whatever happens,
    ''' Finally sets the four parsed values to Nothing, so SistemaXML has to run again before the
    ''' next call. Any exception produces an empty result and appends its message to ErrLog.
    ''' </summary>
    Private Function ScriviXML(ParamArray strDatiExt() As String) As String
        Dim strRetXML As String = String.Empty
        Dim fatt As New FatturaElettronica()
        Dim fattHead As New FatturaElettronicaHeader()
        Dim fattBody As New FatturaElettronicaBody()
        Dim compTestata As New cCompilaTestata
        Dim NomeXml As String = String.Empty
        Dim PercFileXml As String = String.Empty
        Dim objLog As New cLog("")
        Try
            'dati su formato, codice dest,tipo trasmissione mail/fattura elettronica, PEC

            With compTestata
                ' A destination code of exactly six characters selects FPA12 and any other length
                ' selects FPR12. The chosen value also becomes the root's versione attribute
                ' further down.
                .CodiceDest = VstrDatiCliente(16)
                .ConnessioneDB = ConnessioneDB
                If VstrDatiCliente(16).Length = 6 Then
                    .FormaTrasm = cFtaElettronica.DatiTrasmissione.FormTrasm.FPA12
                Else
                    .FormaTrasm = cFtaElettronica.DatiTrasmissione.FormTrasm.FPR12
                End If
                If Not String.IsNullOrEmpty(VstrDatiCliente(17)) Then
                    .PecDestinatario = VstrDatiCliente(17) 'dptPEC
                End If
                .CodiceDitta = CodiceAzienda
                ' creaDati returns the XML file name and fills in the transmission data, supplier
                ' data and optional representative or intermediary data on compTestata. An empty
                ' name ends the method before anything is built or written.
                If strDatiExt.Length > 0 Then
                    NomeXml = .creaDati(strDatiExt(0)) 'manda l'anno inserito nel form dove viene messa la fattura in xml: NumeroFT, File xml prodotto, percorso
                Else
                    NomeXml = .creaDati("")
                End If


                If NomeXml <> String.Empty Then
                    objLog.ScriviLog("File xml: " & NomeXml)

                    'FATTURA DESTINATARIO
                    fattHead.CedentePrestatore = .CedentePrestatore
                    fattHead.DatiTrasmissione = .DatiTrasmissione
                    ' The representative, intermediary and issuing subject are copied into the
                    ' header only when creaDati filled them.
                    If Not IsNothing(.RappresentanteFiscale) Then
                        fattHead.RappresentanteFiscale = .RappresentanteFiscale
                    End If
                    If Not IsNothing(.TerzoIntermediario) Then
                        fattHead.TerzoIntermediarioOSoggettoEmittente = .TerzoIntermediario
                    End If

                    If Not .SoggettoEmittente = String.Empty Then
                        fattHead.SoggettoEmittente = .SoggettoEmittente
                    End If
                    PercFileXml = .PercFileXML
                Else
                    objLog.ScriviLog("Errore nella creazione della fattura XML, manca il nome del file XML.")
                    ErrLog = "Errore nella creazione della fattura XML.manca il nome del file XML."
                    Return String.Empty
                End If
            End With

            'FATTURA DESTINATARIO
            Dim cessComm As New CessionarioCommittente()
            ' The recipient gets a VAT id only when Testa has a VAT number; its country is
            ' Testa.strStato, or IT when that is empty. Without a VAT number IdFiscaleIVA stays
            ' Nothing, and only the fiscal code, when present, identifies the customer.
            Dim datiAnag As New cFtaElettronica.DatiAnagrafici()
            Dim idFiscale As New cFtaElettronica.IdFiscaleIVA()
            Dim anag As New cFtaElettronica.Anagrafica()

            If Not String.IsNullOrEmpty(Testa.strPIVA) Then
                idFiscale.IdPaese = IIf(String.IsNullOrEmpty(Testa.strStato), "IT", Testa.strStato)
                idFiscale.IdCodice = Testa.strPIVA
            Else
                idFiscale = Nothing
            End If
            datiAnag.IdFiscaleIVA = idFiscale
            If Not String.IsNullOrEmpty(Testa.strCodFisc) Then
                datiAnag.CodiceFiscale = Testa.strCodFisc
            End If
            ' If either the first or the last name in the client table is filled, the recipient is
            ' written as a person and both fields are copied as they stand. Only when both are
            ' empty is the company name from Testa used instead.
            If Not (String.IsNullOrEmpty(VstrDatiCliente(6)) And String.IsNullOrEmpty(VstrDatiCliente(7))) Then
                anag.Nome = VstrDatiCliente(6)
                anag.Cognome = VstrDatiCliente(7)

            Else
                anag.Denominazione = Testa.strRagSoc
            End If
            If Not String.IsNullOrEmpty(VstrDatiCliente(8)) Then
                anag.Titolo = VstrDatiCliente(8)
            End If

            If Not String.IsNullOrEmpty(VstrDatiCliente(9)) Then
                anag.CodEORI = VstrDatiCliente(9)
            End If
            datiAnag.Anagrafica = anag
            cessComm.DatiAnagrafici = datiAnag
            ' The recipient address comes entirely from the parsed file, not from the client
            ' table.
            Dim sedeCess As New Sede()
            With sedeCess
                .Indirizzo = Testa.strIndirizzo
                ' Defaulting Testa.strStato here also changes it for dtTrasporto, which runs later
                ' and uses it as the country of the delivery address.
                If String.IsNullOrEmpty(Testa.strStato) Then Testa.strStato = "IT"
                .Nazione = Testa.strStato
                .Provincia = Testa.strProv
                .Comune = Testa.strCitta
                .CAP = Testa.strCap
            End With
            cessComm.Sede = sedeCess

            'FATTURA DESTINATARIO
            If Not String.IsNullOrEmpty(VstrDatiCliente(19)) Then
                ' The stable organisation block is emitted only when its street (column 19) is
                ' filled. The postcode, town, province and country columns are then copied without
                ' checks.
                Dim stabileOrg As New StabileOrganizzazione()
                With stabileOrg
                    .Indirizzo = VstrDatiCliente(19)
                    If Not String.IsNullOrEmpty(VstrDatiCliente(20)) Then
                        .NumeroCivico = VstrDatiCliente(20)
                    End If
                    .CAP = VstrDatiCliente(21)
                    .Comune = VstrDatiCliente(22)
                    .Provincia = VstrDatiCliente(23)
                    .Nazione = VstrDatiCliente(24)
                End With
                cessComm.StabileOrganizzazione = stabileOrg
            End If

            'FATTURA DESTINATARIO
            If Not String.IsNullOrEmpty(VstrDatiCliente(26)) Then
                ' The customer's fiscal representative is emitted only when its id code (column
                ' 26) is filled. As for the recipient, the person names in columns 28 and 29 win
                ' over the company name in column 27.
                Dim rapprRappresentanteFiscale As New CessionarioCommittente.RappresentanteFiscaleCessionario()
                Dim idFiscaleR As New cFtaElettronica.IdFiscaleIVA()
                With rapprRappresentanteFiscale
                    With idFiscaleR
                        .IdPaese = VstrDatiCliente(25)
                        .IdCodice = VstrDatiCliente(26)
                    End With
                    .IdFiscaleIVA = idFiscaleR
                    If Not (String.IsNullOrEmpty(VstrDatiCliente(28)) And String.IsNullOrEmpty(VstrDatiCliente(29))) Then
                        .Nome = VstrDatiCliente(28)
                        .Cognome = VstrDatiCliente(29)
                    Else
                        .Denominazione = VstrDatiCliente(27)
                    End If
                End With
                cessComm.RappresentanteFiscale = rapprRappresentanteFiscale
            End If
            fattHead.CessionarioCommittente = cessComm

            fatt.FatturaElettronicaHeader = fattHead

            Dim datiGen As New DatiGenerali()
            Dim datiGenFt As New DatiGeneraliDocumento()
            With datiGenFt
                ' A four-character value containing TD is used as the document type as it stands.
                ' Otherwise, text containing FATTURA gives TD01, text containing FtAcconto gives
                ' TD02, and anything else gives TD04.
                If Testa.strTipoDoc.Length = 4 And Testa.strTipoDoc.Contains("TD") Then
                    .TipoDocumento = Testa.strTipoDoc
                Else

                    If Testa.strTipoDoc.Contains("FATTURA") Then
                        .TipoDocumento = "TD01"
                    Else
                        If Testa.strTipoDoc.Contains("FtAcconto") Then
                            .TipoDocumento = "TD02"
                        Else
                            .TipoDocumento = "TD04"
                        End If
                    End If

                End If
                .Divisa = "EUR"
                ' CDate parses the document date with the current culture, and the result is
                ' rewritten as yyyy-MM-dd. An unparsable date throws and ends in the Catch below.
                .Data = CDate(Testa.strDataDoc).ToString("yyyy-MM-dd")
                .Numero = Testa.strNumDoc
                ' A virtual stamp block is added only when Fine has a positive stamp amount.
                If Fine.sngBolli > 0 Then
                    Dim datiBollo As New cFtaElettronica.DatiBollo()
                    datiBollo.BolloVirtuale = "SI"
                    datiBollo.ImportoBollo = NumeroVirgola(Fine.sngBolli, 2)
                    datiGenFt.DatiBollo = datiBollo
                End If
                .ScontoMaggiorazione = ScontoMagg()
                .ImportoTotaleDocumento = NumeroVirgola(Fine.sngTotFatt.ToString(), 2)
            End With

            ' Each of these helpers returns Nothing when it has no data, and XmlSerializer then
            ' leaves the matching element out.
            datiGen.DatiOrdineAcquisto = OrdineAcquisto()
            datiGen.DatiContratto = Contratto()
            datiGen.DatiConvenzione = Convenzione()
            datiGen.DatiRicezione = Ricezione()
            datiGen.DatiFattureCollegate = FattureCollegate()
            ' Up to three causale lines are written, but Note2 and Note3 are looked at only when
            ' Note1 is filled.
            If Not String.IsNullOrEmpty(Testa.Note1) Then
                Dim causali As New List(Of String)()
                causali.Add(Testa.Note1)
                If Not String.IsNullOrEmpty(Testa.Note2) Then
                    causali.Add(Testa.Note2)
                End If
                If Not String.IsNullOrEmpty(Testa.Note3) Then
                    causali.Add(Testa.Note3)
                End If
                datiGenFt.Causale = causali
            End If

            datiGen.DatiGeneraliDocumento = datiGenFt
            Dim intConta As Integer = 0


            'Controlla quali e quanti ddt
            If Not strDatiDett Is Nothing Then
                ' Counts the rows that carry a DDT number. No DDT block is written for zero, one
                ' block without line references for one, and one block per DDT with the rows it
                ' covers for more than one.
                For Each dtRow In strDatiDett
                    If Not String.IsNullOrEmpty(dtRow.strDdtNr) Then
                        intConta += 1
                    End If
                Next
            End If

            Select Case intConta
                Case 1
                    'Solo un DDT
                    Dim DatDdt As New List(Of cFtaElettronica.DatiDDT)()
                    ' With one DDT only the first numbered row is used and no line references are
                    ' set, so that DDT refers to the whole invoice.
                    For intContaRighe As Integer = 0 To strDatiDett.Length - 1
                        Dim dettDatiDDT As New cFtaElettronica.DatiDDT()
                        If Not String.IsNullOrEmpty(strDatiDett(intContaRighe).strDdtNr) Then
                            With dettDatiDDT
                                .DataDDT = CDate(strDatiDett(intContaRighe).strDdtData).ToString("yyyy-MM-dd")
                                .NumeroDDT = strDatiDett(intContaRighe).strDdtNr
                            End With
                            DatDdt.Add(dettDatiDDT)
                            Exit For
                        End If

                    Next

                    datiGen.DatiDDT = DatDdt
                Case Is > 1
                    'più di un DDT
                    Dim DatDdt As New List(Of cFtaElettronica.DatiDDT)()
                    ' Rows before the first DDT fill a list that the first DDT replaces, so
                    ' they belong to no DDT.
                    Dim RigheDdt As New List(Of String)()
                    Dim dettDatiDDT As cFtaElettronica.DatiDDT = Nothing
                    For intContaRighe As Integer = 0 To strDatiDett.Length - 1
                        If Not String.IsNullOrEmpty(strDatiDett(intContaRighe).strDdtNr) Then
                            If Not dettDatiDDT Is Nothing Then
                                dettDatiDDT.RiferimentoNumeroLinea = RigheDdt
                                DatDdt.Add(dettDatiDDT)

                            End If
                            'Nuovo ddt su nuova riga 
                            dettDatiDDT = New cFtaElettronica.DatiDDT()
                            RigheDdt = New List(Of String)()
                            With dettDatiDDT
                                .DataDDT = CDate(strDatiDett(intContaRighe).strDdtData).ToString("yyyy-MM-dd")
                                .NumeroDDT = strDatiDett(intContaRighe).strDdtNr
                            End With

                        End If
                        'Carica il riferimento al DDT
                        RigheDdt.Add((intContaRighe + 1).ToString())


                    Next
                    ' The loop never closes the last DDT, so it is finished here. Since intConta
                    ' is above 1, dettDatiDDT is always set at this point.
                    dettDatiDDT.RiferimentoNumeroLinea = RigheDdt


                    DatDdt.Add(dettDatiDDT)
                    datiGen.DatiDDT = DatDdt
                Case Else
                    'Nessun DDT


            End Select

            ' dtTrasporto relies on Testa.strStato having been defaulted in the address block
            ' above.
            datiGen.DatiTrasporto = dtTrasporto()

            fattBody.DatiGenerali = datiGen



            Dim datiBeni As New DatiBeniServizi()
            Dim datiBody As New List(Of DettaglioLinee)()
            Dim datiIva As New List(Of DatiRiepilogo)()
            Dim nrRighePeriodo As Integer = strDatiDett.Length
            Dim strNatura As String = String.Empty


            For i As Integer = 0 To strDatiDett.Length - 1

                Dim DettBody As New DettaglioLinee()
                Dim dettCodiceArt As New cFtaElettronica.CodiceArticolo()
                Dim cAr As New List(Of CodiceArticolo)()
                With DettBody
                    'NUMERO RIGA
                    .NumeroLinea = (i + 1).ToString()
                    ' An article code block is added only for a non-empty code, always under the
                    ' fixed code type text shown.
                    If strDatiDett(i).strCodArt.Length > 0 Then
                        dettCodiceArt.CodiceTipo = "Codice  Art.  fornitore"
                        dettCodiceArt.CodiceValore = strDatiDett(i).strCodArt
                        cAr.Add(dettCodiceArt)
                        .CodiceArticolo = cAr
                    End If
                    .Descrizione = strDatiDett(i).strDescrArt
                    ' Quantity and unit are written only for a positive quantity, with three
                    ' decimals for the quantity. An empty unit is set to Nothing so that its
                    ' element is omitted.
                    If strDatiDett(i).sngQta > 0 Then
                        .Quantita = NumeroVirgola(strDatiDett(i).sngQta.ToString(), 3)
                        .UnitaMisura = strDatiDett(i).strUM
                        If String.IsNullOrEmpty(.UnitaMisura) Then
                            .UnitaMisura = Nothing
                        End If

                    End If
                    ' Period dates are written only when IsDate accepts the text; otherwise they
                    ' are left out silently.
                    If IsDate(strDatiDett(i).strDataInizioPeriodo) Then .DataInizioPeriodo = CDate(strDatiDett(i).strDataInizioPeriodo).ToString("yyyy-MM-dd")
                    If IsDate(strDatiDett(i).strDataFinePeriodo) Then .DataFinePeriodo = CDate(strDatiDett(i).strDataFinePeriodo).ToString("yyyy-MM-dd")

                    ' Unit price and line total keep five decimals, while rates, discounts and
                    ' summary amounts use two.
                    .PrezzoUnitario = NumeroVirgola(strDatiDett(i).sngPrezzo.ToString(), 5)
                    Dim listSconto As New List(Of cFtaElettronica.ScontoMaggiorazione)()
                    'eventuale sconto o maggiorazione

                    Dim tipSconto As cFtaElettronica.ScontoMaggiorazione
                    ' All line discounts have type SC. The second and third percentages are looked
                    ' at only when the first one is positive.
                    If strDatiDett(i).sngSconto > 0 Then
                        tipSconto = New cFtaElettronica.ScontoMaggiorazione()
                        tipSconto.Tipo = "SC"
                        tipSconto.Percentuale = NumeroVirgola(strDatiDett(i).sngSconto.ToString(), 2)
                        listSconto.Add(tipSconto)
                        If strDatiDett(i).sngSconto2 > 0 Then
                            Dim tipSconto2 As New cFtaElettronica.ScontoMaggiorazione()
                            tipSconto2.Tipo = "SC"
                            tipSconto2.Percentuale = NumeroVirgola(strDatiDett(i).sngSconto2.ToString(), 2)
                            listSconto.Add(tipSconto2)
                        End If

                        If strDatiDett(i).sngSconto3 > 0 Then
                            Dim tipSconto3 As New cFtaElettronica.ScontoMaggiorazione()
                            tipSconto3.Tipo = "SC"
                            tipSconto3.Percentuale = NumeroVirgola(strDatiDett(i).sngSconto3.ToString(), 2)
                            listSconto.Add(tipSconto3)

                        End If
                        .ScontoMaggiorazione = listSconto

                    End If

                    .PrezzoTotale = NumeroVirgola(strDatiDett(i).sngImporto.ToString(), 5)
                    ' IvaNatura returns the CodiciIva row for the line's code. An empty or "-"
                    ' nature in column 3 means an ordinary rate taken from column 2. Any other
                    ' nature gives a 0.00 rate plus that nature code.
                    Dim varIva As String() = IvaNatura(strDatiDett(i).strAliqIva)
                    If String.IsNullOrEmpty(varIva(3)) Or varIva(3) = "-" Then
                        .AliquotaIVA = NumeroVirgola(varIva(2), 2)

                    Else
                        .AliquotaIVA = "0.00"
                        .Natura = varIva(3)
                        strNatura = varIva(3)
                    End If
                End With

                datiBody.Add(DettBody)

            Next

            ' Extra charges from Fine become lines of their own, each with quantity 1 and a fixed
            ' 22.00 rate. Only the transport amount goes through ScorporoIva first; the other two
            ' are written as stored. These lines must be built before the summary loop, because
            ' SpeseTot sets the same Fine amounts to zero.
            If Fine.sngSpesTrasp > 0 Then
                nrRighePeriodo += 1 'Aggiunta riga del periodo
                Dim dettBodySpese As New DettaglioLinee()
                With dettBodySpese
                    .NumeroLinea = nrRighePeriodo
                    .TipoCessionePrestazione = "AC"
                    .Descrizione = "Spese di Trasporto"
                    Dim sngIva As Single = ScorporoIva(Fine.sngSpesTrasp)
                    .PrezzoUnitario = NumeroVirgola(sngIva.ToString, 2)
                    .PrezzoTotale = NumeroVirgola(sngIva.ToString(), 2)
                    .Quantita = "1.00"
                    .AliquotaIVA = "22.00"
                End With
                datiBody.Add(dettBodySpese)
            End If

            If Fine.sngSpeseVarieImp > 0 Then
                nrRighePeriodo += 1 'Aggiunta riga del periodo
                Dim dettBodySpese As New DettaglioLinee()
                With dettBodySpese
                    .NumeroLinea = nrRighePeriodo
                    .TipoCessionePrestazione = "AC"
                    .Descrizione = "Spese Varie"
                    .PrezzoUnitario = NumeroVirgola(Fine.sngSpeseVarieImp.ToString(), 2)
                    .PrezzoTotale = NumeroVirgola(Fine.sngSpeseVarieImp.ToString(), 2)
                    .Quantita = "1.00"
                    .AliquotaIVA = "22.00"
                End With
                datiBody.Add(dettBodySpese)

            End If
            If Fine.sngSpeseIncasso > 0 Then
                nrRighePeriodo += 1 'Aggiunta riga del periodo
                Dim dettBodySpese As New DettaglioLinee()
                With dettBodySpese
                    .NumeroLinea = nrRighePeriodo
                    .TipoCessionePrestazione = "AC"
                    .Descrizione = "Spese Incasso"
                    .Quantita = "1.00"
                    .PrezzoUnitario = NumeroVirgola(Fine.sngSpeseIncasso.ToString(), 2)
                    .PrezzoTotale = NumeroVirgola(Fine.sngSpeseIncasso.ToString(), 2)
                    .AliquotaIVA = "22.00"
                End With
                datiBody.Add(dettBodySpese)
            End If
            datiBeni.DettaglioLinee = datiBody
            ' One summary row per varDatiIVA entry, using the same CodiciIva lookup as the lines.
            For i As Integer = 0 To varDatiIVA.Length - 1


                Dim datiIvaBody As New DatiRiepilogo()
                Dim blnScrivi As Boolean = False
                With datiIvaBody
                    Dim varIva As String() = IvaNatura(varDatiIVA(i).strAliq)
                    If String.IsNullOrEmpty(varIva(3)) Or varIva(3) = "-" Then
                        'verfica se devo considerare come scissione dei pagamenti
                        If Fine.sngSplitPay = 0 Then
                            .AliquotaIVA = NumeroVirgola(varIva(2), 2)
                            .Imposta = NumeroVirgola(varDatiIVA(i).sngIVA.ToString(), 2)
                        Else

                            ' With split payment the rate and tax stay the same, but
                            ' EsigibilitaIVA becomes S and the article reference is added.
                            .AliquotaIVA = NumeroVirgola(varIva(2), 2)
                            .Imposta = NumeroVirgola(varDatiIVA(i).sngIVA.ToString(), 2)
                            .EsigibilitaIVA = "S"
                            .RiferimentoNormativo = "Art.17-TER D.P.R. 633/1972"
                        End If

                    Else
                        'gestione aliquota con natura mettere solo aliquota imposta e natura
                        If varDatiIVA(i).sngImp <> Fine.sngBolli And varIva(3) <> "N1" Then
                            ' Rows with a nature get a zero rate and tax plus the reference from
                            ' column 1. A row whose taxable amount equals the stamp amount is
                            ' skipped through blnScrivi unless its nature is N1. For example,
                            ' taxable 2 with stamp 2 is still written under N1 but dropped under
                            ' any other nature.
                            .AliquotaIVA = "0.00"
                            .Imposta = "0.00"
                            .Natura = varIva(3)
                            .RiferimentoNormativo = varIva(1)
                        Else
                            If varIva(3) = "N1" Then
                                .AliquotaIVA = "0.00"
                                .Imposta = "0.00"
                                .Natura = varIva(3)
                                .RiferimentoNormativo = varIva(1)
                            Else
                                blnScrivi = True
                            End If

                        End If
                    End If
                    ' Every row that is kept gets its taxable amount with two decimals.
                    If blnScrivi = False Then .ImponibileImporto = NumeroVirgola(varDatiIVA(i).sngImp.ToString(), 2)
                    ' SpeseTot is called for each 22 rate row, but it zeroes the Fine charges it
                    ' adds up. So only the first such row gets SpeseAccessorie, and later ones get
                    ' an empty string that is not written.
                    If CDbl(varDatiIVA(i).strAliq) = 22 Then
                        Dim strSpeseTot As String = SpeseTot()
                        If Not strSpeseTot = String.Empty Then
                            .SpeseAccessorie = strSpeseTot
                        End If
                    End If


                End With
                If Not blnScrivi Then
                    datiIva.Add(datiIvaBody)
                End If

            Next

            datiBeni.DatiRiepilogo = datiIva
            fattBody.DatiBeniServizi = datiBeni

            ' DatPag returns Nothing when the payment code is empty or unknown, and the payment
            ' section is then omitted.
            fattBody.DatiPagamento = DatPag()

            fatt.FatturaElettronicaBody = fattBody
            ' Seen from CreaFattura, the progressive moves only when no numeric year was given,
            ' because that path calls ScriviXML with an empty array.
            If strDatiExt.Length = 0 Then
                'Patch, aggiorna il progressivo anche senza selezione
                compTestata.AggiornaProgressivoInvio()
            Else
                'la fatturazione che ha già il proprio progressivo non lo aggiorna
                If strDatiExt(0) = "" Then
                    compTestata.AggiornaProgressivoInvio()
                End If
            End If
            ' The root element is placed in the invoice namespace, while the header and body
            ' elements get an empty namespace. Only the root is therefore qualified, and it uses
            ' the p prefix registered below.
            Dim xmlNameSpace As XmlRootAttribute = New XmlRootAttribute()
            xmlNameSpace.Namespace = "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"
            Dim attrOverrides As XmlAttributes = New XmlAttributes()
            attrOverrides.XmlRoot = xmlNameSpace

            Dim attrs As XmlAttributeOverrides = New XmlAttributeOverrides()
            attrs.Add(GetType(FatturaElettronica), attrOverrides)
            'serve a togliere il namespace da ciascun elemento
            Dim xmlAttrsPrimo As XmlAttributes = New XmlAttributes()
            Dim attr2 As XmlElementAttribute = New XmlElementAttribute()
            attr2.Namespace = ""
            xmlAttrsPrimo.XmlElements.Add(attr2)
            attrs.Add(GetType(FatturaElettronica), "FatturaElettronicaHeader", xmlAttrsPrimo)
            attrs.Add(GetType(FatturaElettronica), "FatturaElettronicaBody", xmlAttrsPrimo)
            fatt.versione = compTestata.FormaTrasm.ToString()
            ' The serializer is built with the overrides, so they apply only to this instance and
            ' not to a default serializer of the same type.
            Dim serializer As XmlSerializer = New XmlSerializer(fatt.GetType(), attrs)

            Dim namespaces As XmlSerializerNamespaces = New XmlSerializerNamespaces()

            namespaces.Add("ds", "http://www.w3.org/2000/09/xmldsig#")
            namespaces.Add("p", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2")
            namespaces.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance")

            'Write the XML document to a file.
            Dim strPathXml As String = PercFileXml & "\" & NomeXml
            ' File.Create replaces any file already at this path. The writer uses UTF8Encoding
            ' built without arguments, which writes no byte order mark.
            Using tmpStream As FileStream = File.Create(strPathXml)
                serializer.Serialize(New StreamWriter(tmpStream, New UTF8Encoding()), fatt, namespaces)


                ' The file is closed before ControllaXML reads it back, and also when Serialize throws.
            End Using
            ' The path becomes the result before the check runs, so a throw from ControllaXML
            ' still clears it in the Catch.
            strRetXML = strPathXml

            'VERIFICA DELLA CORRETTEZZA DEL FILE XML
            Dim controlXML As New cControlloXML()
            controlXML.ControllaXML(strRetXML, False)
            controlXML = Nothing

            objLog.ScriviLog("ft: " & Testa.strNumDoc & " del " & Testa.strDataDoc & " file xml: " & NomeXml & " creato.")


        Catch myErr As Exception
            ' On any exception the result is reset to empty, even when the file was already
            ' written.
            strRetXML = String.Empty
            ErrLog = ErrLog & " " & myErr.Message
            ' This still reads Testa, because the Catch runs before the Finally block clears it.
            objLog.ScriviLog("su ft: " & Testa.strNumDoc & " del " & Testa.strDataDoc & " file xml: " & NomeXml & " errore: " & myErr.Message)
        Finally
            strDatiDett = Nothing
            varDatiIVA = Nothing
            Testa = Nothing
            Fine = Nothing

            objLog = Nothing
        End Try

        Return strRetXML
    End Function
    ''' <summary>
    ''' Returns the CodiciPagamento row for a payment code. It returns Nothing for an empty code,
    ''' and also when no row exists, in which case it logs the problem and overwrites ErrLog. DatPag
    ''' reads column 1 as the payment conditions and column 2 as the payment mode.
    ''' </summary>
    Private Function CondizioniPag(strCodPag As String) As String()
        Dim a As ArrayList
        Dim objLog As cLog
        CondizioniPag = Nothing
        If String.IsNullOrEmpty(strCodPag) Then
            Exit Function
        Else
            ' Single quotes in the code are doubled so that the value fits inside the SQL literal.
            ' Every parameterised query in this class does the same.
            Dim sqlStr As String = "select * from CodiciPagamento where CodPag='" & Replace(strCodPag, "'", "''") & "';"
            a = RicavaDatiCliente(sqlStr)
            If a.Count > 0 Then
                CondizioniPag = a(0)
            Else
                objLog = New cLog("Codice pagamento " & strCodPag & " inesistente")
                ErrLog = "Codice pagamento " & strCodPag & " inesistente"
                objLog = Nothing
            End If
        End If
        a = Nothing
    End Function
    ''' <summary>
    ''' Returns the CodiciIva row for a VAT code, or Nothing for code 0 or an unknown code. Callers
    ''' index the row by position: 1 is the regulatory reference, 2 the rate and 3 the nature.
    ''' </summary>
    Private Function IvaNatura(strCodIva As String) As String()
        IvaNatura = Nothing
        Dim objLog As cLog
        If strCodIva = "0" Then
            Exit Function
        Else
            ' A code of exactly 4 is looked up as 04.
            If strCodIva = "4" Then
                strCodIva = "04"
            End If
            Dim sqlStr As String = "select * from CodiciIva where CodIva='" & Replace(strCodIva, "'", "''") & "';"
            Dim a As ArrayList
            a = RicavaDatiCliente(sqlStr)
            If a.Count > 0 Then
                IvaNatura = a(0)
            Else
                objLog = New cLog("Non trovato il codice iva " & strCodIva)
                ErrLog = "Non trovato il codice iva " & strCodIva
                objLog = Nothing
            End If
            a = Nothing
        End If
    End Function
    ''' <summary>
    ''' Purchase order data comes only from Testa, and the order date must parse or CDate throws.
    ''' CIG, CUP and commessa are added only when present.
    ''' </summary>
    Private Function OrdineAcquisto() As List(Of DatiOrdineAcquisto)
        If Not String.IsNullOrEmpty(Testa.strOrdineAcquisto) Then
            Dim DatiOrdAcq As New List(Of DatiOrdineAcquisto)()
            Dim dettDatiOrdAq As New DatiOrdineAcquisto()
            With dettDatiOrdAq
                .IdDocumento = Testa.strOrdineAcquisto
                .Data = CDate(Testa.strDataOrdine).ToString("yyyy-MM-dd")
                If Not String.IsNullOrEmpty(Testa.strCig) Then
                    .CodiceCIG = Testa.strCig
                End If
                If Not String.IsNullOrEmpty(Testa.strCUP) Then
                    .CodiceCUP = Testa.strCUP
                End If
                If Not String.IsNullOrEmpty(Testa.strCommessa) Then
                    .CodiceCommessaConvenzione = Testa.strCommessa
                End If

            End With
            DatiOrdAcq.Add(dettDatiOrdAq)
            Return DatiOrdAcq
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Contract data from Testa comes first. Without a contract number in Testa, client table
    ''' columns 32-34 are used, and Testa's CIG and CUP are still preferred over columns 36 and 35.
    ''' </summary>
    Private Function Contratto() As List(Of DatiContratto)

        If Not String.IsNullOrEmpty(Testa.strContratto) Then
            Dim DatiContr As New List(Of DatiContratto)()
            Dim dettDatiContr As New DatiContratto()
            With dettDatiContr
                .IdDocumento = Testa.strContratto
                .Data = CDate(Testa.strDataContratto).ToString("yyyy-MM-dd")
                If Not String.IsNullOrEmpty(Testa.strCig) Then
                    .CodiceCIG = Testa.strCig
                End If
                If Not String.IsNullOrEmpty(Testa.strCUP) Then
                    .CodiceCUP = Testa.strCUP
                End If
                If Not String.IsNullOrEmpty(Testa.strCommessa) Then
                    .CodiceCommessaConvenzione = Testa.strCommessa
                End If

            End With
            DatiContr.Add(dettDatiContr)
            Return DatiContr

        Else
            If Not String.IsNullOrEmpty(VstrDatiCliente(32)) Then
                Dim DatiContr As New List(Of DatiContratto)()
                Dim dettDatiContr As New DatiContratto()
                With dettDatiContr
                    .IdDocumento = VstrDatiCliente(32)
                    .Data = CDate(VstrDatiCliente(33)).ToString("yyyy-MM-dd")
                    If Not String.IsNullOrEmpty(VstrDatiCliente(34)) Then
                        .CodiceCommessaConvenzione = VstrDatiCliente(34)
                    End If
                    If Not String.IsNullOrEmpty(Testa.strCig) Then
                        .CodiceCIG = Testa.strCig
                    Else
                        If Not String.IsNullOrEmpty(VstrDatiCliente(36)) Then
                            .CodiceCIG = VstrDatiCliente(36)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(Testa.strCUP) Then
                        .CodiceCUP = Testa.strCUP
                    Else
                        If Not String.IsNullOrEmpty(VstrDatiCliente(35)) Then
                            .CodiceCUP = VstrDatiCliente(35)
                        End If
                    End If
                End With
                DatiContr.Add(dettDatiContr)
                Return DatiContr

            Else
                Return Nothing
            End If
        End If
    End Function
    ''' <summary>
    ''' Uses the same two sources in the same order as Contratto, with columns 30 and 31 for the
    ''' convention number and date.
    ''' </summary>
    Private Function Convenzione() As List(Of DatiConvenzione)

        If Not String.IsNullOrEmpty(Testa.strConvenzione) Then
            Dim DatiConv As New List(Of DatiConvenzione)()
            Dim dettDatiConv As New DatiConvenzione()
            With dettDatiConv
                .IdDocumento = Testa.strConvenzione
                .Data = CDate(Testa.strDataConvenzione).ToString("yyyy-MM-dd")
                If Not String.IsNullOrEmpty(Testa.strCig) Then
                    .CodiceCIG = Testa.strCig
                End If
                If Not String.IsNullOrEmpty(Testa.strCUP) Then
                    .CodiceCUP = Testa.strCUP
                End If
                If Not String.IsNullOrEmpty(Testa.strCommessa) Then
                    .CodiceCommessaConvenzione = Testa.strCommessa
                End If

            End With
            DatiConv.Add(dettDatiConv)
            Return DatiConv
        Else
            If Not String.IsNullOrEmpty(VstrDatiCliente(30)) Then
                Dim DatiConv As New List(Of DatiConvenzione)()
                Dim dettDatiConv As New DatiConvenzione()
                With dettDatiConv
                    .IdDocumento = VstrDatiCliente(30)
                    .Data = CDate(VstrDatiCliente(31)).ToString("yyyy-MM-dd")
                    If Not String.IsNullOrEmpty(VstrDatiCliente(34)) Then
                        .CodiceCommessaConvenzione = VstrDatiCliente(34)
                    End If
                    If Not String.IsNullOrEmpty(Testa.strCig) Then
                        .CodiceCIG = Testa.strCig
                    Else
                        If Not String.IsNullOrEmpty(VstrDatiCliente(36)) Then
                            .CodiceCIG = VstrDatiCliente(36)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(Testa.strCUP) Then
                        .CodiceCUP = Testa.strCUP
                    Else
                        If Not String.IsNullOrEmpty(VstrDatiCliente(35)) Then
                            .CodiceCUP = VstrDatiCliente(35)
                        End If
                    End If
                End With
                DatiConv.Add(dettDatiConv)
                Return DatiConv
            Else
                Return Nothing
            End If
        End If
    End Function
    ''' <summary>
    ''' Reception data is built only from Testa, as in OrdineAcquisto, so there is at most one
    ''' entry.
    ''' </summary>
    Private Function Ricezione() As List(Of DatiRicezione)

        If Not String.IsNullOrEmpty(Testa.strRicezione) Then
            Dim DatiRicez As New List(Of DatiRicezione)()
            Dim dettDatiRicez As New DatiRicezione()
            With dettDatiRicez
                .IdDocumento = Testa.strRicezione
                .Data = CDate(Testa.strDataRicezione).ToString("yyyy-MM-dd")
                If Not String.IsNullOrEmpty(Testa.strCig) Then
                    .CodiceCIG = Testa.strCig
                End If
                If Not String.IsNullOrEmpty(Testa.strCUP) Then
                    .CodiceCUP = Testa.strCUP
                End If
                If Not String.IsNullOrEmpty(Testa.strCommessa) Then
                    .CodiceCommessaConvenzione = Testa.strCommessa
                End If

            End With
            DatiRicez.Add(dettDatiRicez)
            Return DatiRicez
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Linked invoice data is built only from Testa, so only a single linked document can be
    ''' expressed.
    ''' </summary>
    Private Function FattureCollegate() As List(Of DatiFattureCollegate)

        If Not String.IsNullOrEmpty(Testa.strFattCollegate) Then
            Dim DatiFt As New List(Of DatiFattureCollegate)()
            Dim dettDatiFt As New DatiFattureCollegate()
            With dettDatiFt
                .IdDocumento = Testa.strFattCollegate
                .Data = CDate(Testa.strDataFattCollegate).ToString("yyyy-MM-dd")
                If Not String.IsNullOrEmpty(Testa.strCig) Then
                    .CodiceCIG = Testa.strCig
                End If
                If Not String.IsNullOrEmpty(Testa.strCUP) Then
                    .CodiceCUP = Testa.strCUP
                End If
                If Not String.IsNullOrEmpty(Testa.strCommessa) Then
                    .CodiceCommessaConvenzione = Testa.strCommessa
                End If


            End With
            DatiFt.Add(dettDatiFt)
            Return DatiFt
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Transport data is produced only when the document type contains ACC. It uses Fine's causale,
    ''' package count and start date, and the date must parse.
    ''' </summary>
    Private Function dtTrasporto() As cFtaElettronica.DatiTrasporto
        If Testa.strTipoDoc.Contains("ACC") Then
            Dim dtTr As New DatiTrasporto()
            With dtTr
                .CausaleTrasporto = Fine.strCausaleTrasp
                .NumeroColli = Fine.strColli
                .DataInizioTrasporto = CDate(Fine.strDataInizioTrasp).ToString("yyyy-MM-dd")
            End With
            'nella tabella devono essere ragione Sociale,Indirizzo,Cap,Città.Provincia,Nazione
            If Not (String.IsNullOrEmpty(Testa.strRagSocDest) And String.IsNullOrEmpty(Testa.strIndirizzoDest) And String.IsNullOrEmpty(Testa.strCapDest) And String.IsNullOrEmpty(Testa.strCittaDest)) Then
                ' The delivery address is added when any of company name, street, postcode or city
                ' is filled. An empty province becomes Nothing so that it is omitted, and the
                ' country is Testa.strStato, which ScriviXML has already defaulted to IT.
                Dim Dest As New IndirizzoResa()
                With Dest
                    .Indirizzo = Testa.strIndirizzoDest
                    .CAP = Testa.strCapDest
                    .Comune = Testa.strCittaDest
                    If String.IsNullOrEmpty(Testa.strProvDest) Then
                        .Provincia = Nothing
                    Else
                        .Provincia = Testa.strProvDest
                    End If
                    .Nazione = Testa.strStato
                End With
                dtTr.IndirizzoResa = Dest
            End If

            Return dtTr
        Else
            Return Nothing

        End If


    End Function

    ''' <summary>
    ''' Runs the query through cOdbcDB on ConnessioneDB and returns ElencoDati's list. Every caller
    ''' reads Count straight away and treats each element as a row array indexed by column position.
    ''' </summary>
    Private Function RicavaDatiCliente(strSqL As String) As ArrayList

        Dim accesso As New cOdbcDB
        Debug.Print(strSqL)
        With accesso
            .Connessione_DB = ConnessioneDB
            .stringaSQL = strSqL
            RicavaDatiCliente = .ElencoDati()
        End With
        accesso = Nothing

    End Function
    ''' <summary>
    ''' Loads the customer's DestinatarioFT row into VstrDatiCliente and reports whether one was
    ''' found. Bank data is loaded afterwards either way.
    ''' </summary>
    Private Function DatiCliente() As Boolean
        Dim blnRet As Boolean = False
        Dim objLog As cLog
        Dim sqlStr As String = "select * from DestinatarioFT where CodClienteInterno='" & Replace(Testa.strCodCli, "'", "''") & "';"
        aLstDatiCliente = RicavaDatiCliente(sqlStr)
        If aLstDatiCliente.Count > 0 Then
            VstrDatiCliente = aLstDatiCliente(0)
            blnRet = True
        Else
            objLog = New cLog("Cliente " & Testa.strCodCli & " Non trovato in anagrafica 'DestinatarioFT'")
            objLog = Nothing
            ErrLog = ErrLog & " Cliente " & Testa.strCodCli & " Non trovato in anagrafica 'DestinatarioFT'"
        End If
        aLstDatiCliente = Nothing
        'recupera i dati bancari in base alla ditta inserita
        DatiBancari()
        Return blnRet
    End Function
    ''' <summary>
    ''' Copies the bank name and IBAN from the company's Generali row into Testa for the payment
    ''' details. Nothing changes when there is no such row.
    ''' </summary>
    Private Sub DatiBancari()
        Dim sqlStr As String = "select banca,IBAN from Generali where CodiceDitta='" & Replace(CodiceAzienda, "'", "''") & "';"
        aLstDatiCliente = RicavaDatiCliente(sqlStr)
        If aLstDatiCliente.Count > 0 Then
            Testa.strBanca = aLstDatiCliente(0)(0)
            Testa.strIBAN = aLstDatiCliente(0)(1)
        End If
        aLstDatiCliente = Nothing
    End Sub
    ''' <summary>
    ''' Document-level discounts from Testa, both of type SC. The second one is looked at only when
    ''' the first is non-empty and numeric, and the method returns Nothing when the first fails that
    ''' test.
    ''' </summary>
    Private Function ScontoMagg() As List(Of ScontoMaggiorazione)
        If Not String.IsNullOrEmpty(Testa.strScontoFT1) And IsNumeric(Testa.strScontoFT1) Then
            Dim listSconto As New List(Of ScontoMaggiorazione)
            Dim sconto As New ScontoMaggiorazione
            With sconto
                .Tipo = "SC"
                .Percentuale = NumeroVirgola(Testa.strScontoFT1, 2)
            End With
            listSconto.Add(sconto)
            sconto = Nothing
            If Not String.IsNullOrEmpty(Testa.strScontoFT2) And IsNumeric(Testa.strScontoFT2) Then
                sconto = New ScontoMaggiorazione
                With sconto
                    .Tipo = "SC"
                    .Percentuale = NumeroVirgola(Testa.strScontoFT2, 2)
                End With
                listSconto.Add(sconto)
                sconto = Nothing
            End If
            Return listSconto

        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Adds up the positive collection, other and transport charges and sets each field it used to
    ''' zero, so a second call returns an empty string. Example: collection 2 and transport 10 give
    ''' NumeroVirgola of 12 with two decimals on the first call and an empty string afterwards.
    ''' </summary>
    Private Function SpeseTot() As String
        Dim strTotSpese As String = ""
        Dim sngSpeseTot As Single = 0
        If Fine.sngSpeseIncasso > 0 Then
            sngSpeseTot = sngSpeseTot + Fine.sngSpeseIncasso
            Fine.sngSpeseIncasso = 0
        End If
        If Fine.sngSpeseVarieImp > 0 Then
            sngSpeseTot = sngSpeseTot + Fine.sngSpeseVarieImp
            Fine.sngSpeseVarieImp = 0
        End If
        If Fine.sngSpesTrasp > 0 Then
            sngSpeseTot = sngSpeseTot + Fine.sngSpesTrasp
            Fine.sngSpesTrasp = 0
        End If
        If sngSpeseTot > 0 Then
            strTotSpese = NumeroVirgola(sngSpeseTot.ToString, 2)
        End If
        Return strTotSpese

    End Function
    Private Function DatPag() As List(Of cFtaElettronica.DatiPagamento)
        Dim elenDatiPag As List(Of cFtaElettronica.DatiPagamento)
        Dim strPagamento As String()
        strPagamento = CondizioniPag(Testa.strCodPag)
        If strPagamento Is Nothing Then
            Return Nothing
        Else
            elenDatiPag = New List(Of cFtaElettronica.DatiPagamento)
            Dim dettPagamento As New List(Of cFtaElettronica.DettaglioPagamento)
            ' Conditions TP02 give a single instalment for the whole document. Any other
            ' conditions give instalment 1 in every case, plus instalments 2 to 5 when their
            ' amounts are positive. All instalments share the payment mode, the code text and the
            ' bank data.
            If strPagamento(1) = "TP02" Then
                Dim datiPagam As New cFtaElettronica.DatiPagamento()
                With datiPagam


                    .CondizioniPagamento = strPagamento(1)
                End With
                'DOVREBBE AGGIUNGERE UNA SOLA GRIGLIA
                Dim numCp1 As New cFtaElettronica.DettaglioPagamento()
                With numCp1
                    .ModalitaPagamento = strPagamento(2)
                    If IsDate(Fine.strDataSc1) Then
                        .DataScadenzaPagamento = CDate(Fine.strDataSc1).ToString("yyyy-MM-dd")
                    End If


                    ' With split payment the amount due is Fine.sngSplitPay instead of the
                    ' document total.
                    If Fine.sngSplitPay = 0 Then
                        .ImportoPagamento = NumeroVirgola(CStr(Fine.sngTotFatt), 2)
                    Else
                        .ImportoPagamento = NumeroVirgola(CStr(Fine.sngSplitPay), 2)
                    End If
                    .CodicePagamento = Testa.strCodPag & " " & Testa.strDescrPag
                    If Not String.IsNullOrEmpty(Testa.strBanca) Then .IstitutoFinanziario = Testa.strBanca 'Testo1
                    If Not String.IsNullOrEmpty(Testa.strIBAN) Then .IBAN = Testa.strIBAN 'Testo2

                End With
                dettPagamento.Add(numCp1)
                datiPagam.DettaglioPagamento = dettPagamento
                elenDatiPag.Add(datiPagam)

            Else
                Dim datiPagam As New cFtaElettronica.DatiPagamento()
                datiPagam.CondizioniPagamento = strPagamento(1)
                Dim numCp1 As New cFtaElettronica.DettaglioPagamento()

                With numCp1
                    .ModalitaPagamento = strPagamento(2)
                    If IsDate(Fine.strDataSc1) Then
                        .DataScadenzaPagamento = CDate(Fine.strDataSc1).ToString("yyyy-MM-dd")
                    End If

                    ' The first instalment is written even when its amount is zero, because only
                    ' instalments 2 to 5 are checked.
                    .ImportoPagamento = NumeroVirgola(CStr(Fine.sngScad1), 2)
                    .CodicePagamento = Testa.strCodPag & " " & Testa.strDescrPag
                    If Not String.IsNullOrEmpty(Testa.strBanca) Then numCp1.IstitutoFinanziario = Testa.strBanca 'Testo1
                    If Not String.IsNullOrEmpty(Testa.strIBAN) Then numCp1.IBAN = Testa.strIBAN 'Testo2

                End With
                dettPagamento.Add(numCp1)
                If Fine.sngScad2 > 0 Then
                    numCp1 = New cFtaElettronica.DettaglioPagamento()
                    With numCp1
                        .ModalitaPagamento = strPagamento(2)
                        If IsDate(Fine.strDataSc2) Then
                            .DataScadenzaPagamento = CDate(Fine.strDataSc2).ToString("yyyy-MM-dd")
                        End If
                        .ImportoPagamento = NumeroVirgola(CStr(Fine.sngScad2), 2)
                        .CodicePagamento = Testa.strCodPag & " " & Testa.strDescrPag
                        If Not String.IsNullOrEmpty(Testa.strBanca) Then numCp1.IstitutoFinanziario = Testa.strBanca 'Testo1
                        If Not String.IsNullOrEmpty(Testa.strIBAN) Then numCp1.IBAN = Testa.strIBAN 'Testo2
                    End With
                    dettPagamento.Add(numCp1)
                End If
                If Fine.sngScad3 > 0 Then
                    numCp1 = New cFtaElettronica.DettaglioPagamento()
                    With numCp1
                        .ModalitaPagamento = strPagamento(2)
                        If IsDate(Fine.strDataSc3) Then
                            .DataScadenzaPagamento = CDate(Fine.strDataSc3).ToString("yyyy-MM-dd")
                        End If

                        .ImportoPagamento = NumeroVirgola(CStr(Fine.sngScad3), 2)
                        .CodicePagamento = Testa.strCodPag & " " & Testa.strDescrPag
                        If Not String.IsNullOrEmpty(Testa.strBanca) Then
                            numCp1.IstitutoFinanziario = Testa.strBanca 'Testo1
                        End If
                        If Not String.IsNullOrEmpty(Testa.strIBAN) Then
                            numCp1.IBAN = Testa.strIBAN 'Testo2
                        End If
                    End With
                    dettPagamento.Add(numCp1)
                End If
                If Fine.sngScad4 > 0 Then
                    numCp1 = New cFtaElettronica.DettaglioPagamento()
                    With numCp1
                        .ModalitaPagamento = strPagamento(2)
                        If IsDate(Fine.strDataSc4) Then
                            .DataScadenzaPagamento = CDate(Fine.strDataSc4).ToString("yyyy-MM-dd")
                        End If
                        .ImportoPagamento = NumeroVirgola(CStr(Fine.sngScad4), 2)
                        .CodicePagamento = Testa.strCodPag & " " & Testa.strDescrPag
                        If Not String.IsNullOrEmpty(Testa.strBanca) Then numCp1.IstitutoFinanziario = Testa.strBanca 'Testo1
                        If Not String.IsNullOrEmpty(Testa.strIBAN) Then numCp1.IBAN = Testa.strIBAN 'Testo2
                    End With
                    dettPagamento.Add(numCp1)
                End If
                If Fine.sngScad5 > 0 Then
                    numCp1 = New cFtaElettronica.DettaglioPagamento()
                    With numCp1
                        .ModalitaPagamento = strPagamento(2)
                        If IsDate(Fine.strDataSc5) Then
                            .DataScadenzaPagamento = CDate(Fine.strDataSc5).ToString("yyyy-MM-dd")
                        End If

                        .ImportoPagamento = NumeroVirgola(CStr(Fine.sngScad5), 2)
                        .CodicePagamento = Testa.strCodPag & " " & Testa.strDescrPag
                        If Not String.IsNullOrEmpty(Testa.strBanca) Then
                            numCp1.IstitutoFinanziario = Testa.strBanca 'Testo1
                        End If
                        If Not String.IsNullOrEmpty(Testa.strIBAN) Then
                            numCp1.IBAN = Testa.strIBAN 'Testo2
                        End If
                    End With
                    dettPagamento.Add(numCp1)
                End If

                datiPagam.DettaglioPagamento = dettPagamento
                elenDatiPag.Add(datiPagam)

            End If


            Return elenDatiPag
        End If


    End Function
    ''' <summary>
    ''' Reads Abilitata from the company's Generali row and returns False when the row is missing.
    ''' The field value is converted to Boolean implicitly.
    ''' </summary>
    Private Function DittaAbilitata() As Boolean
        Dim blnRet As Boolean = False
        Dim sqlStr As String = "select Abilitata from Generali where CodiceDitta='" & Replace(CodiceAzienda, "'", "''") & "';"
        aLstDatiCliente = RicavaDatiCliente(sqlStr)
        If aLstDatiCliente.Count > 0 Then

            blnRet = aLstDatiCliente(0)(0)
        End If
        aLstDatiCliente = Nothing
        Return blnRet
    End Function
    ''' <summary>
    ''' Checks whether Generali has an Abilitata column through PresenzaCampi. When it is missing,
    ''' the method adds it as a yes/no column and then sets it to True only for company 0001.
    ''' </summary>
    Private Sub ModificaTabellaGenerali()
        Dim accesso As New cOdbcDB
        Dim blnOk As Boolean = False
        With accesso
            .Connessione_DB = ConnessioneDB
            .stringaSQL = "select * from Generali"
            blnOk = .PresenzaCampi("Abilitata")
            If Not blnOk Then
                .ExecuteSQLNonQuery({"ALTER TABLE Generali add column Abilitata YESNO;", "update Generali set Abilitata=True where CodiceDitta='0001';"})

            End If
        End With
        accesso = Nothing

    End Sub
    ''' <summary>
    ''' A public constructor without parameters is what lets COM clients create the class.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
