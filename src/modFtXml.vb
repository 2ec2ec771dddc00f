' Turns fixed-width text printouts of two invoice layouts into shared module data: one header
' (Testa), a growing array of item lines (strDatiDett), a footer with totals and due dates (Fine)
' and an array of VAT rows (varDatiIVA). SistemaXML clears those results and picks the parser from
' the file path. Each parser reads the file line by line, keeps a counter that restarts at every
' marker line to know which row of the block it is on, and cuts fields out of fixed columns.
' Header notes go through RilevaCigCup, which moves order, contract and similar references into
' Testa. After the whole file is read, ControlloIVA may give a non-numeric VAT row an item's VAT
' code, and ImportaDatiExt lets caller-supplied values override the references.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Module modFtXml
    ''' <summary>
    ''' struttura info testata documento
    ''' </summary>
    Friend Structure Testata
        ''' <summary>
        ''' Customer identity, filled only from the first block's header rows (counter 4 to 10).
        ''' Both parsers set strStato to "IT", and an all-zero VAT number is stored as Nothing.
        ''' </summary>
        Dim strCodCli, strRagSoc, strIndirizzo, strCap, strCitta, strProv, strStato, strPIVA, strCodFisc As String
        ''' <summary>
        ''' strTipoDoc is taken from row 18 only while it is still empty, and RilevaCigCup or
        ''' ImportaDatiExt can set or replace it.
        ''' </summary>
        Dim strNumDoc, strDataDoc, strCodPag, strDescrPag, strTipoDoc, strCodAgente As String
        ''' <summary>
        ''' Free-text notes from the header. RilevaCigCup blanks a note once it finds a reference
        ''' keyword in it, so only unrecognised text stays here.
        ''' </summary>
        Dim Note1, Note2, Note3, Note4, Note6 As String
        ''' <summary>
        ''' Only the accompanying-invoice parser fills the destination fields.
        ''' </summary>
        Dim strCodDest, strRagSocDest, strIndirizzoDest, strCapDest, strCittaDest, strProvDest As String
        ''' <summary>
        ''' References and their dates come either from notes, where the date is the text after DEL,
        ''' or from ImportaDatiExt, where the date is reformatted as yyyy-MM-dd. ImportaDatiExt runs
        ''' last, so its values win.
        ''' </summary>
        Dim strOrdineAcquisto, strContratto, strConvenzione, strRicezione, strFattCollegate, strDataOrdine, strDataContratto As String
        Dim strDataConvenzione, strDataRicezione, strDataFattCollegate As String
        Dim strCig As String
        Dim strCUP As String
        Dim strCommessa As String
        ''' <summary>
        ''' Document-level discounts kept as text. The accompanying parser uses them for item lines
        ''' that have no discount of their own and blanks them once the file is read.
        ''' </summary>
        Dim strScontoFT1 As String
        Dim strScontoFT2 As String
        Dim strBanca, strIBAN As String
    End Structure
    ''' <summary>
    ''' struttura info dettaglio documento
    ''' </summary>
    Friend Structure Dettaglio
        ''' <summary>
        ''' The DDT number and date come from the nearest preceding "*D.d.t.nr" row and are attached
        ''' to one item only.
        ''' </summary>
        Dim strDdtNr, strDdtData, strCodArt, strDescrArt, strDataInizioPeriodo, strDataFinePeriodo, strUM As String
        ''' <summary>
        ''' Filled by implicit string-to-Single conversion of trimmed columns. The conversion
        ''' follows the current culture and raises an error on non-numeric text. sngSconto3 is set
        ''' only by the deferred-invoice parser.
        ''' </summary>
        Dim sngQta, sngPrezzo, sngSconto, sngSconto2, sngSconto3, sngImporto As Single
        ''' <summary>
        ''' strArtLegge is set only by Omaggio, for free-goods lines.
        ''' </summary>
        Dim strAliqIva, strArtLegge As String
    End Structure
    ''' <summary>
    ''' struttura per contenere dati finali di scadenza e spese
    ''' </summary>
    Friend Structure Piede
        ''' <summary>
        ''' sngSpesTrasp is read only by the deferred-invoice parser.
        ''' </summary>
        Dim sngRAEE, sngSpesTrasp As Single
        Dim strSpesVarieDescr As String
        Dim sngSpeseVarieImp, sngSpeseIncasso, sngBolli, sngTotImp, sngTotIva, sngTotFatt As Single
        ''' <summary>
        ''' Only the deferred parser fills the first four due amounts and dates. Each date is reset
        ''' to Nothing before its row is read; the amount is not reset.
        ''' </summary>
        Dim sngScad1, sngScad2, sngScad3, sngScad4, sngScad5 As Single
        Dim strDataSc1, strDataSc2, strDataSc3, strDataSc4, strDataSc5 As String
        ''' <summary>
        ''' Transport data read only by the accompanying parser, from row 60.
        ''' </summary>
        Dim strCausaleTrasp, strColli, strDataInizioTrasp As String
        ''' <summary>
        ''' Text from column 4 of the CONAI item row. A later such row replaces an earlier one.
        ''' </summary>
        Dim strConai As String
        Dim strVettore As String
        Dim strIndVettore, strCAPVettore, strCittaVettore, strProvVettore As String
        ''' <summary>
        ''' Set to sngTotImp when the split-payment column holds a number, and to 0 otherwise. The
        ''' column's own value is not stored.
        ''' </summary>
        Dim sngSplitPay As Single
    End Structure
    ''' <summary>
    ''' struttura per contenere dati Iva
    ''' </summary>
    Friend Structure Aliquote
        Dim sngImp As Single
        ''' <summary>
        ''' strAliq is the VAT code as printed; ControlloIVA may replace a non-numeric one.
        ''' strNatura is written only for free-goods rows.
        ''' </summary>
        Dim strAliq, strNatura As String
        Dim sngIVA As Single
    End Structure
    ''' <summary>
    ''' struttura per contenere dati testata (Testa)
    ''' </summary>
    Friend Testa As New Testata
    ''' <summary>
    ''' array contenente i prodotti di dettaglio (strDatiDett)
    ''' </summary>
    Friend strDatiDett() As Dettaglio
    ''' <summary>
    ''' struttura contenente i dati finali del pdf (Fine)
    ''' </summary>
    Friend Fine As New Piede
    ''' <summary>
    ''' Holds one entry per VAT row read from the footer, plus the zero rows added for free goods.
    ''' ReDim Preserve grows it by one for each entry.
    ''' </summary>
    Friend varDatiIVA() As Aliquote
    ''' <summary>
    ''' Set by Omaggio when an item line has a blank price. The parser clears it at row 52, where it
    ''' adds zero-value VAT rows, so this module-level flag links item parsing to footer parsing.
    ''' </summary>
    Friend blnOmaggio As Boolean = False

    ''' <summary>
    ''' Returns True only when a TXT printout was parsed without error. The other types, and TXT
    ''' paths matching neither "FD" nor "FV", return False. strDatiExt is handed on as the same
    ''' array, so a change RilevaCigCup makes to it is seen later by ImportaDatiExt.
    ''' </summary>
    Friend Function SistemaXML(strFilePartenza As String, strTipoFileAs As String, ParamArray strDatiExt() As String) As Boolean
        Dim bOk As Boolean = False
        ' Every printout starts from empty parse results: a conversion refused after the parse
        ' (customer not found) never reaches ScriviXML, which clears them.
        Testa = Nothing
        Fine = Nothing
        strDatiDett = Nothing
        varDatiIVA = Nothing
        Select Case strTipoFileAs
            ' Exits before any parser runs, so the function returns its default False.
            Case "FCFC"
                Exit Function
            ' This type has no branch body: nothing is parsed and False is returned.
            Case "PRTCTL"

            Case "TXT"
                ' The path is searched for "FD" first, case-sensitively, so a path containing both
                ' markers goes to the deferred-invoice parser.
                If strFilePartenza.Contains("FD") Then
                    'fattura differita
                    bOk = FatturaDifferitaTxt(strFilePartenza, strDatiExt)
                ElseIf strFilePartenza.Contains("FV") Then
                    'fattura Accompagnatoria
                    bOk = FatturaAccTxt(strFilePartenza, strDatiExt)
                End If
        End Select
        Return bOk
    End Function

    ''' <summary>
    ''' elaborazione file Fattura Accompagnatoria
    ''' </summary>
    ''' <param name="strFilePartenza">nome e percorso file da virtualizzare</param>
    Private Function FatturaAccTxt(strFilePartenza As String, ParamArray strDatiExt() As String) As Boolean
        ' Any runtime error below, such as a failed number conversion or a too-short Substring,
        ' jumps to errHand. That handler reports the error, closes the reader and returns False;
        ' data parsed up to that point stays in the module fields.
        On Error GoTo errHand
        Dim blTestataLetta As Boolean = False
        Dim Dett As New Dettaglio
        Dim swRileggi As StreamReader
        Dim intConta, intRiga, intSh, intQta, intImp, intProg, intLen As Integer
        Dim Aliq As New Aliquote
        Dim strDDT As String = ""
        Dim strDataDDT As String = ""

        ' intSh shifts the count so that the row right after a marker line is counter 0.
        intSh = 1
        Dim strRigaLeggi As String
        Dim str, strSub As String

        intQta = 0
        ' Column offset added to item and footer positions. At 0, those positions are read exactly
        ' as written.
        intProg = 0
        intImp = 0
        intConta = 0

        ' Cleared so row 18 can fill the document type, unless a note has already set it.
        Testa.strTipoDoc = String.Empty

        ' A missing file returns False with no message, and no reader is opened.
        If File.Exists(strFilePartenza) Then
            swRileggi = New StreamReader(strFilePartenza, New System.Text.UTF8Encoding())
        Else
            FatturaAccTxt = False
            Exit Function
        End If


        ' Rows are counted from the last marker line. A file without markers simply counts from
        ' its first line.
        intRiga = 0
        Do
            strRigaLeggi = swRileggi.ReadLine()
            Debug.Print(strRigaLeggi)
            'usa stream reader e non defaultreader. default legge pari!

            strSub = Left(strRigaLeggi, 1)
            If strSub <> String.Empty Then
                ' A line whose first character has either of these two codes is a marker and
                ' restarts the count. Empty lines still advance the count, so blank rows keep
                ' their place in the layout.
                If Asc(strSub) = 63 Or Asc(strSub) = &HA7 Then
                    intRiga = 0
                Else
                    intRiga += 1
                End If
            Else
                intRiga += 1
            End If

            ' Worked example: the marker line gives intRiga 0 and intConta -1, and the fifth line
            ' after it gives intRiga 5 and intConta 4, the customer-code row. The count restarts
            ' at every marker, so each case below runs again in every block.
            intConta = intRiga - intSh

            Select Case intConta
                Case 4   '5 riga
                    ' Header cases check blTestataLetta, which turns True on the first item-area
                    ' row, so only the first block's header is kept. The customer code is the last
                    ' six characters of the row.
                    If blTestataLetta = False Then Testa.strCodCli = Right(strRigaLeggi, 6)
                Case 5  '6 riga
                    If blTestataLetta = False Then Testa.strRagSoc = TogliCaratteriStrani(Mid(strRigaLeggi, 72))
                Case 6  '7 riga
                    ' The second name row is appended with no separator, and only when it has text
                    ' from column 72 on.
                    If blTestataLetta = False Then If Mid(strRigaLeggi, 72).Length > 0 Then Testa.strRagSoc &= TogliCaratteriStrani(Mid(strRigaLeggi, 72))
                Case 7   '8 riga
                    If blTestataLetta = False Then Testa.strIndirizzo = TogliCaratteriStrani(Mid(strRigaLeggi, 72))
                Case 8   '9 riga
                    If blTestataLetta = False Then
                        ' Postal code, city and province sit at the fixed columns 72-76, 78-102
                        ' and 104-105.
                        Testa.strCap = Mid(strRigaLeggi, 72, 5)
                        Testa.strCitta = TogliCaratteriStrani(Trim(Mid(strRigaLeggi, 78, 25)))
                        Testa.strProv = Mid(strRigaLeggi, 104, 2)
                    End If
                Case 10   '11 riga
                    If blTestataLetta = False Then
                        Testa.strPIVA = Mid(strRigaLeggi, 80, 11) '11
                        ' An all-zero VAT number is stored as Nothing, so it reads as absent.
                        If Testa.strPIVA = "00000000000" Then Testa.strPIVA = Nothing
                        Testa.strCodFisc = Trim(Mid(strRigaLeggi, 97))
                        ' The country is fixed, since this layout has no country column.
                        Testa.strStato = "IT"
                    End If
                Case 13  '14 riga
                    If blTestataLetta = False Then
                        ' Destination and note share this row: columns 1-32 hold the destination
                        ' name, and 54-93 hold the note.
                        Testa.strRagSocDest = Trim(Mid(strRigaLeggi, 1, 32))
                        Testa.Note1 = Trim(Mid(strRigaLeggi, 54, 40))
                        ' RilevaCigCup receives the note field by reference and may blank it after
                        ' moving a reference into Testa.
                        RilevaCigCup(Testa.Note1, strDatiExt)
                    End If
                Case 14
                    If blTestataLetta = False Then
                        ' Unlike Mid, Substring needs at least 53 characters in the row. A shorter
                        ' row raises an error that ends the parse at errHand.
                        Testa.strIndirizzoDest = strRigaLeggi.Substring(0, 53).Trim
                        Testa.Note2 = Trim(Mid(strRigaLeggi, 54, 40))
                        RilevaCigCup(Testa.Note2, strDatiExt)
                        ' Document number and date follow the second note on the same row.
                        Testa.strNumDoc = Trim(Mid(strRigaLeggi, 96, 12))
                        Testa.strDataDoc = Trim(Mid(strRigaLeggi, 115))
                    End If
                Case 15
                    If blTestataLetta = False Then
                        Testa.strCapDest = Trim(Mid(strRigaLeggi, 2, 5))
                        Testa.strCittaDest = Trim(Mid(strRigaLeggi, 8, 25))
                        Testa.strProvDest = Trim(Mid(strRigaLeggi, 34, 2))
                        Testa.Note3 = Trim(Mid(strRigaLeggi, 54, 40))
                        RilevaCigCup(Testa.Note3, strDatiExt)
                    End If
                Case 16
                    If blTestataLetta = False Then
                        Testa.Note4 = Trim(Mid(strRigaLeggi, 54, 40))
                        RilevaCigCup(Testa.Note4, strDatiExt)
                    End If
                Case 17
                    If blTestataLetta = False Then
                        Testa.strCodPag = Trim(Mid(strRigaLeggi, 3, 3))
                        Testa.strDescrPag = Trim(Mid(strRigaLeggi, 7, 20))
                    End If
                Case 18
                    If blTestataLetta = False Then
                        ' Item lines fall back to these document discounts when their own discount
                        ' column is not numeric.
                        Testa.strScontoFT1 = Trim(Mid(strRigaLeggi, 15, 7))
                        Testa.strScontoFT2 = Trim(Mid(strRigaLeggi, 23, 7))
                        Testa.strCodAgente = Trim(Mid(strRigaLeggi, 48, 2))
                        Testa.Note6 = Trim(Mid(strRigaLeggi, 54, 40))
                        RilevaCigCup(Testa.Note6, strDatiExt)
                        ' Checked after RilevaCigCup, so an advance-invoice type set by this note
                        ' or an earlier one is kept.
                        If Testa.strTipoDoc = String.Empty Then
                            Testa.strTipoDoc = Trim(Mid(strRigaLeggi, 96))
                        End If
                    End If
                ' Item area: rows 20 to 48 of each block. The first of these rows sets
                ' blTestataLetta, which stops every header case for the rest of the file.
                Case 20 To 48
                    blTestataLetta = True
                    ' Empty rows are skipped without using up a pending DDT reference.
                    If strRigaLeggi.Length = 0 Then Exit Select

                    str = Mid(strRigaLeggi, 1, 9)
                    str = str.Trim
                    ' A DDT heading row only stores its number and date, with dots turned into
                    ' slashes, for the next row that is not a DDT heading.
                    If str = "*D.d.t.nr" Then
                        strDDT = Trim(Mid(strRigaLeggi, 14, 7))
                        strDataDDT = Trim(Mid(strRigaLeggi, 25))
                        strDataDDT = Replace(strDataDDT, ".", "/")
                    Else
                        Dett = New Dettaglio()
                        ' The pending reference is cleared as soon as a non-heading row arrives,
                        ' even if that row is skipped below. A reference is therefore attached to
                        ' at most one item.
                        If Len(strDDT) > 0 Then
                            Dett.strDdtNr = strDDT
                            Dett.strDdtData = strDataDDT
                            strDDT = String.Empty
                            strDataDDT = String.Empty
                        Else
                            Dett.strDdtNr = String.Empty
                            Dett.strDdtData = String.Empty
                        End If

                        ' The CONAI row is not an item; its text from column 4 goes to
                        ' Fine.strConai instead.
                        If strRigaLeggi.Contains("Contributo Ambientale CONAI") Then
                            str = Trim(Mid(strRigaLeggi, 4 + intProg))
                            Fine.strConai = str
                            Exit Select
                        End If

                        'controllo anche che la riga non sia relativa al codice ministeriale
                        If strRigaLeggi.Contains("Prodotti di peso netto compreso") Then Exit Select

                        'controllo che sia una riga del sottoconto giusto
                        If strRigaLeggi.Contains("Contributo RAEE") Then

                            Exit Select
                        End If

                        ' Rows starting with "##" are skipped. The row is non-empty here, but
                        ' Substring still needs two characters.
                        str = strRigaLeggi.Substring(0, 2)
                        If str = "##" Then Exit Select


                        ' Rows with no number in the quantity column (68-77), such as description
                        ' continuations, are not items. This check comes before Omaggio, so a
                        ' free-goods row also needs a quantity.
                        str = Trim(Mid(strRigaLeggi, 68 + intProg, 10))
                        If Not IsNumeric(str) Then Exit Select

                        If intConta = 47 Then Debug.Print(intConta)

                        ' For a blank-price row, Omaggio fills Dett itself; otherwise every column
                        ' is read here.
                        If Not Omaggio(Dett, strRigaLeggi) Then
                            'estraggo dati dalla riga
                            Dett.strCodArt = Trim(Mid(strRigaLeggi, 1 + intProg, 25))
                            Dett.strDescrArt = Trim(Mid(strRigaLeggi, 27 + intProg, 35))
                            Dett.strDescrArt = TogliCaratteriStrani(Dett.strDescrArt)

                            Dett.strUM = Trim(Mid(strRigaLeggi, 63 + intProg, 2))
                            ' The quantity passed IsNumeric above. Price and amount are converted
                            ' without a check, so non-numeric text in them raises an error.
                            Dett.sngQta = Trim(Mid(strRigaLeggi, 68 + intProg, 10))

                            Dett.sngPrezzo = Trim(Mid(strRigaLeggi, 79 + intProg, 13))


                            str = Trim(Mid(strRigaLeggi, 92 + intProg, 5))
                            Dett.sngSconto = 0
                            Dett.sngSconto2 = 0
                            ' Each discount comes from the row when it is numeric, otherwise from
                            ' the document discount read at row 18, otherwise it stays 0. Example:
                            ' a blank row column with strScontoFT1 "5" gives sngSconto 5.
                            If IsNumeric(str) Then
                                Dett.sngSconto = str
                            Else
                                If IsNumeric(Testa.strScontoFT1) Then Dett.sngSconto = Testa.strScontoFT1
                            End If

                            str = Trim(Mid(strRigaLeggi, 101 + intProg, 5))
                            If IsNumeric(str) Then
                                Dett.sngSconto2 = str
                            Else
                                If IsNumeric(Testa.strScontoFT2) Then Dett.sngSconto2 = Testa.strScontoFT2
                            End If

                            Dett.sngImporto = Trim(Mid(strRigaLeggi, 110 + intProg, 13))
                            ' The VAT code is everything from column 125 to the end of the row.
                            Dett.strAliqIva = Trim(Mid(strRigaLeggi, 125))
                        End If

                        ' intQta starts at 0, so the first ReDim Preserve cuts any array left from
                        ' an earlier document down to one element. Each later item adds one slot.
                        ' Dett is a Structure, so this stores a copy. Dett starts empty on each
                        ' line, so no field is carried over from the previous line.
                        ReDim Preserve strDatiDett(intQta)
                        strDatiDett(intQta) = Dett
                        intQta += 1
                    End If

                Case 49
                    ' The row length tells which expense totals row 49 holds. Length 55 gives only
                    ' miscellaneous expenses, 86 adds collection fees, and 107 adds stamp duty.
                    ' Any other length reads nothing.
                    intLen = Len(strRigaLeggi)
                    Select Case intLen
                        Case 55
                            str = Trim(Mid(strRigaLeggi, 46))
                            If IsNumeric(str) Then
                                Fine.sngSpeseVarieImp = str
                                ' The five characters before the amount are kept as the expense
                                ' description.
                                Fine.strSpesVarieDescr = Mid(strRigaLeggi, 40, 5)
                            End If
                        Case 86
                            str = Trim(Mid(strRigaLeggi, 46, 9))
                            If IsNumeric(str) Then
                                Fine.sngSpeseVarieImp = str
                                Fine.strSpesVarieDescr = Mid(strRigaLeggi, 40, 5)
                            End If
                            str = Trim(Mid(strRigaLeggi, 78 + intProg, 9))
                            If IsNumeric(str) Then Fine.sngSpeseIncasso = str
                        Case 107
                            str = Trim(Mid(strRigaLeggi, 46, 9))
                            If IsNumeric(str) Then
                                Fine.sngSpeseVarieImp = str
                                Fine.strSpesVarieDescr = Mid(strRigaLeggi, 40, 5)
                            End If

                            str = Trim(Mid(strRigaLeggi, 78 + intProg, 9))
                            If IsNumeric(str) Then Fine.sngSpeseIncasso = str

                            str = Trim(Mid(strRigaLeggi, 99 + intProg, 9))
                            If IsNumeric(str) Then Fine.sngBolli = str

                    End Select

                Case 52
                    ' Adds two zero-value VAT rows, codes "90" and "63", both with nature "N1"
                    ' because Aliq is not reset between them. This runs before the empty-row
                    ' check, so the rows are added even when row 52 is blank. The flag is then
                    ' cleared so later blocks do not add them again.
                    If blnOmaggio = True Then
                        Aliq.sngImp = 0
                        Aliq.sngIVA = 0
                        Aliq.strAliq = "90"
                        Aliq.strNatura = "N1"
                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                        Aliq.sngImp = 0
                        Aliq.sngIVA = 0
                        Aliq.strAliq = "63"
                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                        blnOmaggio = False
                    End If

                    If strRigaLeggi.Length = 0 Then Exit Select

                    ' The carrier name, the first VAT row and the totals all share this row.
                    Fine.strVettore = Trim(Mid(strRigaLeggi, 2 + intProg, 25))

                    'estraggo dati imponibile Iva
                    Aliq.sngImp = Trim(Mid(strRigaLeggi, 43 + intProg, 10))
                    Aliq.strAliq = Trim(Mid(strRigaLeggi, 60 + intProg, 2))
                    str = Trim(Mid(strRigaLeggi, 68 + intProg, 10))
                    If IsNumeric(str) Then Aliq.sngIVA = str
                    ReDim Preserve varDatiIVA(intImp)
                    varDatiIVA(intImp) = Aliq
                    intImp += 1

                    'prendo dati piede fattura
                    Fine.sngTotImp = Trim(Mid(strRigaLeggi, 84, 14))
                    Fine.sngTotFatt = Trim(Mid(strRigaLeggi, 105))

                Case 53
                    If strRigaLeggi.Length = 0 Then Exit Select

                    Fine.strIndVettore = Trim(Mid(strRigaLeggi, 2, 25))
                    'estraggo dati imponibile Iva
                    str = Trim(Mid(strRigaLeggi, 43 + intProg, 10))
                    ' Rows 53 to 56 add a VAT row only when their taxable column holds a number.
                    If IsNumeric(str) Then
                        Aliq.sngImp = str
                        Aliq.strAliq = Trim(Mid(strRigaLeggi, 60 + intProg, 2))
                        str = Trim(Mid(strRigaLeggi, 68 + intProg, 10))
                        If IsNumeric(str) Then Aliq.sngIVA = str
                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                    End If

                Case 54
                    If strRigaLeggi.Length = 0 Then Exit Select
                    'fc2
                    Fine.strCAPVettore = Trim(Mid(strRigaLeggi, 2, 5))
                    Fine.strCittaVettore = Trim(Mid(strRigaLeggi, 8, 17))
                    Fine.strProvVettore = Trim(Mid(strRigaLeggi, 25, 2))
                    str = Trim(Mid(strRigaLeggi, 43 + intProg, 10))
                    If IsNumeric(str) Then
                        Aliq.sngImp = str
                        Aliq.strAliq = Trim(Mid(strRigaLeggi, 60 + intProg, 2))
                        str = Trim(Mid(strRigaLeggi, 68 + intProg, 10))
                        If IsNumeric(str) Then Aliq.sngIVA = str
                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                    End If
                    str = Trim(Mid(strRigaLeggi, 86, 12))
                    ' Total VAT falls back to 0 when its column is not numeric.
                    If IsNumeric(str) Then Fine.sngTotIva = str Else Fine.sngTotIva = 0
                    str = Trim(Mid(strRigaLeggi, 105 + intProg))
                    ' The column is only tested, not stored: when it holds a number, sngSplitPay
                    ' copies the taxable total read at row 52; otherwise it is 0.
                    If IsNumeric(str) Then Fine.sngSplitPay = Fine.sngTotImp Else Fine.sngSplitPay = 0

                Case 55
                    If strRigaLeggi.Length = 0 Then Exit Select
                    'fc3
                    str = Trim(Mid(strRigaLeggi, 43 + intProg, 10))
                    If IsNumeric(str) Then
                        Aliq.sngImp = str
                        Aliq.strAliq = Trim(Mid(strRigaLeggi, 60 + intProg, 2))
                        str = Trim(Mid(strRigaLeggi, 68 + intProg, 10))
                        If IsNumeric(str) Then Aliq.sngIVA = str
                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                    End If
                Case 56
                    If strRigaLeggi.Length = 0 Then Exit Select
                    'fc3
                    str = Trim(Mid(strRigaLeggi, 43 + intProg, 10))
                    If IsNumeric(str) Then
                        Aliq.sngImp = str
                        Aliq.strAliq = Trim(Mid(strRigaLeggi, 60 + intProg, 2))
                        str = Trim(Mid(strRigaLeggi, 68 + intProg, 10))
                        If IsNumeric(str) Then Aliq.sngIVA = str
                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                    End If
                ' This parser reads nothing from rows 57 and 58.
                Case 57
                    If strRigaLeggi.Length = 0 Then Exit Select

                Case 58
                    If strRigaLeggi.Length = 0 Then Exit Select

                Case 60  '61 riga
                    'strCausaleTrasp, strColli, strDataInizioTrasp
                    Fine.strColli = Trim(Mid(strRigaLeggi, 32 + intProg, 3))
                    Fine.strDataInizioTrasp = Trim(Mid(strRigaLeggi, 43 + intProg, 10))
                    Fine.strCausaleTrasp = Trim(Mid(strRigaLeggi, 106 + intProg))

            End Select

        Loop While Not (swRileggi.EndOfStream)
        ' The document discounts served only as a fallback during item parsing. From here on, the
        ' discounts exist only in each item's sngSconto and sngSconto2.
        Testa.strScontoFT1 = ""
        Testa.strScontoFT2 = ""

        ' Order matters. ControlloIVA needs every item and VAT row, and ImportaDatiExt runs last
        ' so caller-supplied references override those found in notes.
        ControlloIVA()
        ImportaDatiExt(strDatiExt)


        FatturaAccTxt = True
Exit_Function:
        ' The normal path and the error path both come here, so an opened reader is closed on
        ' either.
        If Not swRileggi Is Nothing Then swRileggi.Close()
        swRileggi = Nothing
        Exit Function
errHand:
        ' Shows the error number and description, then returns False through the common exit.
        FatturaAccTxt = False
        MessageBox.Show(Err.Number.ToString & " " & Err.Description, "FatturaAccTxt", MessageBoxButtons.OK, MessageBoxIcon.Error)
        GoTo Exit_Function
    End Function
    ''' <summary>
    ''' elaborazione file Fattura Differita
    ''' </summary>
    ''' <param name="strFilePartenza">nome e percorso file da virtualizzare</param>
    Private Function FatturaDifferitaTxt(strFilePartenza As String, ParamArray strDatiExt() As String) As Boolean
        ' Same error handling as the accompanying parser: any runtime error ends at errHand with a
        ' result of False.
        On Error GoTo errHand
        Dim blTestataLetta As Boolean = False
        Dim Dett As New Dettaglio
        Dim swRileggi As StreamReader
        Dim i, intConta, intSh, intQta, intImp, intLen As Integer
        Dim Aliq As New Aliquote
        Dim strDDT As String = ""
        Dim strDataDDT As String = ""
        ' Here intProg only sets intSh to 1. Unlike the accompanying parser, no column offsets are
        ' added.
        Dim intProg As Integer = 1
        Dim strRigaLeggi, str, sottostr As String

        intSh = intProg
        intQta = 0
        intImp = 0
        intConta = 0

        If File.Exists(strFilePartenza) Then
            swRileggi = New StreamReader(strFilePartenza, New System.Text.UTF8Encoding())
        Else
            FatturaDifferitaTxt = False
            Exit Function
        End If

        i = 0
        ' Cleared so row 18 can fill the document type, unless a note sets it first.
        Testa.strTipoDoc = String.Empty

        Do
            strRigaLeggi = swRileggi.ReadLine()
            Debug.Print(swRileggi.CurrentEncoding.ToString)
            sottostr = Left(strRigaLeggi, 1)
            If sottostr <> String.Empty Then
                ' Same marker rule as the accompanying parser: these two first-character codes
                ' restart the count, and all other lines, empty ones included, advance it.
                If Asc(sottostr) = 63 Or Asc(sottostr) = &HA7 Then
                    i = 0
                Else
                    i += 1
                End If
            Else
                i += 1
            End If

            ' Rows are numbered as in the accompanying parser, but this layout puts many fields in
            ' other columns and some in other rows.
            intConta = i - intSh

            Select Case intConta

                Case 4   '5 riga
                    ' Read from the first block's header only. The customer code is the last six
                    ' characters of the row.
                    If blTestataLetta = False Then Testa.strCodCli = Right(strRigaLeggi, 6)
                Case 5  '6 riga
                    If blTestataLetta = False Then Testa.strRagSoc = TogliCaratteriStrani(Mid(strRigaLeggi, 72))
                Case 6  '7 riga
                    If blTestataLetta = False Then If Mid(strRigaLeggi, 72).Length > 0 Then Testa.strRagSoc &= TogliCaratteriStrani(Mid(strRigaLeggi, 72))
                Case 7   '8 riga
                    If blTestataLetta = False Then Testa.strIndirizzo = TogliCaratteriStrani(Mid(strRigaLeggi, 72))
                Case 8   '9 riga
                    If blTestataLetta = False Then
                        Testa.strCap = Mid(strRigaLeggi, 72, 5)
                        ' The city starts at column 77 here, and the province runs from column 114
                        ' to the end of the row.
                        Testa.strCitta = TogliCaratteriStrani(Trim(Mid(strRigaLeggi, 77, 25)))
                        Testa.strProv = Trim(Mid(strRigaLeggi, 114))
                    End If
                Case 10   '11 riga
                    If blTestataLetta = False Then
                        ' The VAT number starts at column 82 in this layout; an all-zero one is
                        ' stored as Nothing.
                        Testa.strPIVA = Mid(strRigaLeggi, 82, 11)
                        If Testa.strPIVA = "00000000000" Then Testa.strPIVA = Nothing
                        Testa.strCodFisc = Trim(Mid(strRigaLeggi, 108))
                        Testa.strStato = "IT"
                    End If
                Case 13  '14 riga
                    If blTestataLetta = False Then
                        ' Notes start at column 52 here, and this layout has no destination rows.
                        Testa.Note1 = Trim(Mid(strRigaLeggi, 52, 40))
                        RilevaCigCup(Testa.Note1, strDatiExt)
                    End If
                Case 14
                    If blTestataLetta = False Then
                        Testa.Note2 = Trim(Mid(strRigaLeggi, 52, 40))
                        RilevaCigCup(Testa.Note2, strDatiExt)
                    End If
                Case 15
                    If blTestataLetta = False Then
                        Testa.Note3 = Trim(Mid(strRigaLeggi, 52, 40))
                        ' The document number (100-106) and date (117-126) share the third note's
                        ' row.
                        Testa.strNumDoc = Trim(Mid(strRigaLeggi, 100, 7))
                        Testa.strDataDoc = Trim(Mid(strRigaLeggi, 117, 10))
                        RilevaCigCup(Testa.Note3, strDatiExt)
                    End If
                Case 16
                    If blTestataLetta = False Then
                        Testa.Note4 = Trim(Mid(strRigaLeggi, 52, 40))
                        RilevaCigCup(Testa.Note4, strDatiExt)
                    End If
                Case 18
                    If blTestataLetta = False Then
                        ' Payment code, description and agent start at columns 1, 5 and 36. This
                        ' layout has no document-discount columns.
                        Testa.strCodPag = Trim(Mid(strRigaLeggi, 1, 3))
                        Testa.strDescrPag = Trim(Mid(strRigaLeggi, 5, 30))
                        Testa.strCodAgente = Trim(Mid(strRigaLeggi, 36, 2))
                        If Testa.strTipoDoc = String.Empty Then
                            Testa.strTipoDoc = Trim(Mid(strRigaLeggi, 97))
                        End If
                    End If
                ' Item area, rows 20 to 48 of each block. The first such row stops the header
                ' cases for the rest of the file.
                Case 20 To 48
                    If intConta = 28 Then Debug.Print("riga 28")
                    blTestataLetta = True
                    If strRigaLeggi.Length = 0 Then Exit Select

                    str = Trim(Mid(strRigaLeggi, 1, 9))
                    If str = "*D.d.t.nr" Then
                        ' The DDT number starts at column 10 here, and the date at column 22.
                        strDDT = Trim(Mid(strRigaLeggi, 10, 7))
                        strDataDDT = Trim(Mid(strRigaLeggi, 22))
                        strDataDDT = Replace(strDataDDT, ".", "/")
                    Else
                        Dett = New Dettaglio()
                        If Len(strDDT) > 0 Then
                            Dett.strDdtNr = strDDT
                            Dett.strDdtData = strDataDDT
                            strDDT = String.Empty
                            strDataDDT = String.Empty
                        Else
                            Dett.strDdtNr = String.Empty
                            Dett.strDdtData = String.Empty
                        End If

                        'controllo che sia una riga del sottoconto giusto
                        str = Trim(Mid(strRigaLeggi, 65, 12))
                        If Not IsNumeric(str) Then Exit Select

                        'istruzioni per saltare righe!!!!!
                        If strRigaLeggi.Contains("Prodotti di peso netto compreso") Then Exit Select
                        If strRigaLeggi.Contains("RAEE") Then Exit Select
                        If strRigaLeggi.Contains("SORGENTI") Or strRigaLeggi.Contains("Sorgenti") Then Exit Select
                        If strRigaLeggi.Contains("Eco-Contributo") Then Exit Select
                        If strRigaLeggi.Contains("NON VISIBILE") Then Exit Select
                        If strRigaLeggi.Contains("NON VISIBLE") Then Exit Select
                        If strRigaLeggi.Contains("F2 = Prodo") Then Exit Select

                        ' The row has a number at column 65, so it is long enough for this
                        ' Substring.
                        str = strRigaLeggi.Substring(0, 2)
                        If str = "##" Then Exit Select


                        If Not Omaggio(Dett, strRigaLeggi) Then
                            'estraggo dati dalla riga
                            Dett.strCodArt = Trim(Mid(strRigaLeggi, 1, 24))
                            Dett.strDescrArt = Trim(Mid(strRigaLeggi, 25, 38))
                            Dett.strDescrArt = TogliCaratteriStrani(Dett.strDescrArt)

                            Dett.strUM = Trim(Mid(strRigaLeggi, 63, 2))

                            Dett.sngQta = Trim(Mid(strRigaLeggi, 65, 12))

                            Dett.sngPrezzo = Trim(Mid(strRigaLeggi, 82, 12))

                            ' Three discount columns, each 0 when not numeric. Unlike the
                            ' accompanying parser, there is no fallback to document discounts.
                            str = Trim(Mid(strRigaLeggi, 95, 5))
                            Dett.sngSconto = 0
                            If IsNumeric(str) Then Dett.sngSconto = str

                            Dett.sngSconto2 = 0
                            str = Trim(Mid(strRigaLeggi, 101, 5))
                            If IsNumeric(str) Then Dett.sngSconto2 = str

                            Dett.sngSconto3 = 0
                            str = Trim(Mid(strRigaLeggi, 106, 5))
                            If IsNumeric(str) Then Dett.sngSconto3 = str


                            ' The amount is at 112-123, and a three-character VAT code at 126.
                            Dett.sngImporto = Trim(Mid(strRigaLeggi, 112, 12))
                            Dett.strAliqIva = Trim(Mid(strRigaLeggi, 126, 3))
                        Else
                            ' Omaggio reads the accompanying-invoice columns: code, description
                            ' and quantity are read again from this layout's own.
                            Dett.strCodArt = Trim(Mid(strRigaLeggi, 1, 24))
                            Dett.strDescrArt = TogliCaratteriStrani(Trim(Mid(strRigaLeggi, 25, 38)))
                            Dett.sngQta = Trim(Mid(strRigaLeggi, 65, 12))
                        End If

                        ' As in the accompanying invoice, the first ReDim Preserve shrinks any
                        ' earlier array to one element, and Dett starts empty on each line.
                        ReDim Preserve strDatiDett(intQta)
                        strDatiDett(intQta) = Dett
                        intQta += 1
                    End If

                Case 49  '50 riga
                    Debug.Print(Len(strRigaLeggi))
                    ' The row length tells which expense totals row 49 holds. Length 25 gives
                    ' transport only, 48 adds miscellaneous expenses, 77 adds collection fees, and
                    ' 107 adds stamp duty. Other lengths read nothing.
                    intLen = Len(strRigaLeggi)
                    Select Case intLen
                        Case 25
                            str = Trim(Mid(strRigaLeggi, 1, 25))
                            If IsNumeric(str) Then Fine.sngSpesTrasp = str
                        Case 48
                            str = Trim(Mid(strRigaLeggi, 1, 25))
                            If IsNumeric(str) Then Fine.sngSpesTrasp = str
                            str = Trim(Mid(strRigaLeggi, 39, 9))
                            If IsNumeric(str) Then Fine.sngSpeseVarieImp = str
                        Case 77
                            str = Trim(Mid(strRigaLeggi, 1, 25))
                            If IsNumeric(str) Then Fine.sngSpesTrasp = str
                            str = Trim(Mid(strRigaLeggi, 39, 9))
                            If IsNumeric(str) Then Fine.sngSpeseVarieImp = str
                            str = Trim(Mid(strRigaLeggi, 70, 8))
                            If IsNumeric(str) Then Fine.sngSpeseIncasso = str
                        Case 107
                            str = Trim(Mid(strRigaLeggi, 1, 25))
                            If IsNumeric(str) Then Fine.sngSpesTrasp = str
                            str = Trim(Mid(strRigaLeggi, 39, 9))
                            ' Both statements after Then belong to the single-line If, so the
                            ' description is set only along with a numeric amount.
                            If IsNumeric(str) Then Fine.sngSpeseVarieImp = str : Fine.strSpesVarieDescr = Mid(strRigaLeggi, 38, 4)
                            str = Trim(Mid(strRigaLeggi, 70, 8))
                            If IsNumeric(str) Then Fine.sngSpeseIncasso = str
                            str = Trim(Mid(strRigaLeggi, 99, 10))
                            If IsNumeric(str) Then Fine.sngBolli = str
                    End Select
                Case 52 '53 riga
                    ' Unlike the accompanying parser, only one zero-value VAT row is added here,
                    ' code "90" with nature "N1". It is added even when row 52 is blank.
                    If blnOmaggio = True Then
                        Aliq.sngImp = 0
                        Aliq.sngIVA = 0
                        Aliq.strAliq = "90"
                        Aliq.strNatura = "N1"
                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                        blnOmaggio = False
                    End If

                    If strRigaLeggi.Length = 0 Then Exit Select

                    'estraggo dati imponibile Iva
                    Aliq.sngImp = Trim(Mid(strRigaLeggi, 46, 10))
                    Aliq.strAliq = Trim(Mid(strRigaLeggi, 61, 2))
                    str = Trim(Mid(strRigaLeggi, 69, 10))
                    If IsNumeric(str) Then Aliq.sngIVA = str

                    ReDim Preserve varDatiIVA(intImp)
                    varDatiIVA(intImp) = Aliq
                    intImp += 1
                    'prendo dati piede fattura
                    Fine.sngTotImp = Trim(Mid(strRigaLeggi, 85, 12))
                    str = Trim(Mid(strRigaLeggi, 105))
                    If IsNumeric(str) Then Fine.sngSplitPay = Fine.sngTotImp Else Fine.sngSplitPay = 0
                Case 53
                    If strRigaLeggi.Length = 0 Then Exit Select

                    'estraggo dati imponibile Iva
                    str = Trim(Mid(strRigaLeggi, 46, 10))
                    ' Rows 53 to 56 add a VAT row only when their taxable column holds a number.
                    If IsNumeric(str) Then
                        Aliq.sngImp = str
                        Aliq.strAliq = Trim(Mid(strRigaLeggi, 61, 2))
                        str = Trim(Mid(strRigaLeggi, 69, 10))
                        If IsNumeric(str) Then Aliq.sngIVA = str

                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                    End If

                Case 54  '55 riga
                    If strRigaLeggi.Length = 0 Then Exit Select
                    'estraggo dati imponibile Iva
                    str = Trim(Mid(strRigaLeggi, 46, 10))
                    If IsNumeric(str) Then
                        Aliq.sngImp = str
                        Aliq.strAliq = Trim(Mid(strRigaLeggi, 61, 2))
                        str = Trim(Mid(strRigaLeggi, 69, 10))
                        If IsNumeric(str) Then Aliq.sngIVA = str

                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                    End If
                    ' Total VAT (87-96) and invoice total (109 on) fall back to 0 when not
                    ' numeric.
                    str = Trim(Mid(strRigaLeggi, 87, 10))
                    If IsNumeric(str) Then Fine.sngTotIva = str Else Fine.sngTotIva = 0
                    str = Trim(Mid(strRigaLeggi, 109))
                    If IsNumeric(str) Then Fine.sngTotFatt = str Else Fine.sngTotFatt = 0
                Case 55
                    If strRigaLeggi.Length = 0 Then Exit Select
                    str = Trim(Mid(strRigaLeggi, 46, 10))
                    If IsNumeric(str) Then
                        Aliq.sngImp = str
                        Aliq.strAliq = Trim(Mid(strRigaLeggi, 61, 2))
                        str = Trim(Mid(strRigaLeggi, 69, 10))
                        If IsNumeric(str) Then Aliq.sngIVA = str

                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                    End If

                Case 56
                    If strRigaLeggi.Length = 0 Then Exit Select
                    str = Trim(Mid(strRigaLeggi, 46, 10))
                    If IsNumeric(str) Then
                        Aliq.sngImp = str
                        Aliq.strAliq = Trim(Mid(strRigaLeggi, 61, 2))
                        str = Trim(Mid(strRigaLeggi, 69, 10))
                        If IsNumeric(str) Then Aliq.sngIVA = str
                        ReDim Preserve varDatiIVA(intImp)
                        varDatiIVA(intImp) = Aliq
                        intImp += 1
                    End If
                    ' Rows 56 to 59 hold the first four due dates. Each date is reset to Nothing
                    ' first, so a row without a numeric date leaves it Nothing, while the amount
                    ' keeps any earlier value.
                    Fine.strDataSc1 = Nothing
                    str = Trim(Mid(strRigaLeggi, 85, 8))
                    If IsNumeric(str) Then
                        ' The date column must pass IsNumeric before its dots are turned into
                        ' slashes. The amount from column 98 on is converted without a check.
                        Fine.strDataSc1 = str.Replace(".", "/")
                        Fine.sngScad1 = Trim(Mid(strRigaLeggi, 98))
                    End If

                Case 57
                    Fine.strDataSc2 = Nothing
                    str = Trim(Mid(strRigaLeggi, 85, 8))
                    If IsNumeric(str) Then
                        Fine.strDataSc2 = str.Replace(".", "/")
                        Fine.sngScad2 = Trim(Mid(strRigaLeggi, 98))
                    End If


                Case 58
                    Fine.strDataSc3 = Nothing
                    str = Trim(Mid(strRigaLeggi, 85, 8))
                    If IsNumeric(str) Then
                        Fine.strDataSc3 = str.Replace(".", "/")
                        Fine.sngScad3 = Trim(Mid(strRigaLeggi, 98))
                    End If

                Case 59
                    Fine.strDataSc4 = Nothing
                    str = Trim(Mid(strRigaLeggi, 85, 8))
                    If IsNumeric(str) Then
                        Fine.strDataSc4 = str.Replace(".", "/")
                        Fine.sngScad4 = Trim(Mid(strRigaLeggi, 98))
                    End If

            End Select

        Loop While Not (swRileggi.EndOfStream)

        ' As in the accompanying parser, ControlloIVA needs the complete arrays, and
        ' ImportaDatiExt must come last to override note references.
        ControlloIVA()
        ImportaDatiExt(strDatiExt)

        FatturaDifferitaTxt = True
Exit_Function:
        If Not swRileggi Is Nothing Then swRileggi.Close()
        swRileggi = Nothing
        Exit Function
errHand:
        FatturaDifferitaTxt = False
        MessageBox.Show(Err.Number.ToString & " " & Err.Description, "FatturaDifferitaTxt", MessageBoxButtons.OK, MessageBoxIcon.Error)
        GoTo Exit_Function
    End Function
    ''' <summary>
    ''' restituisce il numero ricevuto con la virgola se ha decimali. Il numeratore viene formattato senza separatore delle migliaia
    ''' </summary>
    ''' <param name="strNum">Stringa contenente il tipo numerico, stringa in quantosi evita la necessità di gestire conversioni in impostazione decimale per standard diversi.</param>
    ''' <param name="intDec">numero di decimali da gestire</param>
    ''' <returns>Stringa rappresentante il numerico con i decimali</returns>
    Friend Function NumeroVirgola(strNum As String, intDec As Integer) As String
        ' CDbl and the F format both follow the current culture. F writes no thousands separator,
        ' and any comma is then turned into a dot. Example under a comma-decimal culture: "3,5"
        ' with intDec 2 becomes 3.5, then "3,50", then "3.50". Non-numeric text makes CDbl raise
        ' an error.
        Dim strRet As String = CDbl(strNum).ToString("F" & intDec)
        strRet = strRet.Replace(",", ".")
        Return strRet
    End Function
    ''' <summary>
    ''' funzione atta a ritornare il valore di un numerico con troncamento dei decimali
    ''' </summary>
    ''' <param name="sngVal">Numerico in formato Single. può gestire al max due interi per la natura stessa del tipo</param>
    ''' <returns>Ritorna un intero senza decimali se il valore sngVal ha decimali. il risultato è in single. si capisce che sarebbe inutile perchè ordinandolo non dovrebbe aggiungere 0 alla destra del punto, ma se il valore di ritorno ha decimali, allora si deve riconvertire non usando la formattazione standard che metterebbe sempre il format con due decimali, ma usando appunto la formattazione a stringa.</returns>
    Friend Function ScorporoIva(sngVal As Single) As Single
        ' Fix drops the fraction toward zero: 12.7 gives 12 and -12.7 gives -12, where Int would
        ' give -13.
        Return Fix(sngVal)
    End Function

#Region "Controlli"
    ''' <summary>
    ''' Ricerca e definisce in base al testo inserito dalla soluzione al documento di trasporto le variabili che indicano le date e i riferimenti
    ''' </summary>
    ''' <param name="strNota">Stringa su cui lavorare per la ricerca delle diciture cercate</param>
    Friend Sub RilevaCigCup(ByRef strNota As String, ParamArray strDatiExt() As String)
        Dim intIniz As Integer
        ' Nothing and empty notes are ignored.
        If String.IsNullOrEmpty(strNota) Then Exit Sub

        ' The trimmed note is written back through ByRef, so the caller's field is trimmed even
        ' when no keyword matches.
        strNota = strNota.Trim
        Debug.Print(strNota)
        ' Keywords are tried in this order, and the first match wins. Each match stores the
        ' reference and blanks the note. The fixed Substring offsets assume the keyword opens the
        ' note.
        If strNota.Contains("ORD.") Then
            If strNota.Contains("DEL") Then
                intIniz = InStr(strNota, "DEL")
                ' Worked example: for "ORD. 123 DEL 9", InStr gives 10 (1-based). Substring(4, 5)
                ' is then " 123 ", trimmed to "123", and Substring(13) is the text after "DEL ",
                ' here "9".
                Testa.strOrdineAcquisto = Trim(strNota.Substring(4, intIniz - 5))
                Testa.strDataOrdine = Trim(strNota.Substring(intIniz + 3))
            Else
                ' Without DEL, everything after the keyword and one more character is the
                ' reference.
                Testa.strOrdineAcquisto = Trim(strNota.Substring(5))
            End If
            strNota = String.Empty
            Exit Sub
        End If
        If strNota.Contains("CONTR.") Then
            If strNota.Contains("DEL") Then
                intIniz = InStr(strNota, "DEL")
                ' Same pattern with the six-character keyword: the reference runs from index 6 to
                ' just before DEL.
                Testa.strContratto = Trim(strNota.Substring(6, intIniz - 7))
                Testa.strDataContratto = Trim(strNota.Substring(intIniz + 3))
            Else
                Testa.strContratto = Trim(strNota.Substring(6))
            End If
            strNota = String.Empty
            Exit Sub
        End If
        If strNota.Contains("CONV.") Then
            If strNota.Contains("DEL") Then
                intIniz = InStr(strNota, "DEL")
                Testa.strConvenzione = Trim(strNota.Substring(5, intIniz - 6))
                Testa.strDataConvenzione = Trim(strNota.Substring(intIniz + 3))
            Else
                Testa.strConvenzione = Trim(strNota.Substring(5))
            End If
            strNota = String.Empty
            Exit Sub
        End If
        If strNota.Contains("RICEZ.") Then
            If strNota.Contains("DEL") Then
                intIniz = InStr(strNota, "DEL")
                Testa.strRicezione = Trim(strNota.Substring(6, intIniz - 7))
                Testa.strDataRicezione = Trim(strNota.Substring(intIniz + 3))
            Else
                Testa.strRicezione = Trim(strNota.Substring(6))
            End If
            strNota = String.Empty
            Exit Sub
        End If
        If strNota.Contains("FATT.") Then
            If strNota.Contains("DEL") Then
                intIniz = InStr(strNota, "DEL")
                Testa.strFattCollegate = Trim(strNota.Substring(5, intIniz - 6))
                Testa.strDataFattCollegate = Trim(strNota.Substring(intIniz + 3))
            Else
                Testa.strFattCollegate = Trim(strNota.Substring(5))
            End If
            strNota = String.Empty
            Exit Sub
        End If
        ' CIG, CUP and commessa carry no date; the reference is whatever follows the keyword.
        If strNota.Contains("CIG.") Then
            Testa.strCig = Trim(strNota.Substring(4))
            strNota = String.Empty
            Exit Sub
        End If
        If strNota.Contains("CUP.") Then
            Testa.strCUP = Trim(strNota.Substring(4))
            strNota = String.Empty
            Exit Sub
        End If
        If strNota.Contains("COMM.") Then
            Testa.strCommessa = Trim(strNota.Substring(5))
            strNota = String.Empty
            Exit Sub
        End If
        ' Marks an advance invoice. When the caller sent thirteen values, the thirteenth is
        ' blanked in the shared array so ImportaDatiExt does not replace "FtAcconto" with it.
        If strNota.Contains("FATTACC.") Then
            Testa.strTipoDoc = "FtAcconto"
            If strDatiExt.Length = 13 Then strDatiExt(12) = ""
            strNota = String.Empty
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns True for a free-goods line, one whose price column (79 to 90) is blank. It then
    ''' fills Dett with zero price and amount, VAT code "90" and the legal reference, and sets
    ''' blnOmaggio. The columns are the accompanying invoice's; the deferred invoice reads code,
    ''' description and quantity again in its own.
    ''' </summary>
    Friend Function Omaggio(ByRef Dett As Dettaglio, ByVal strRiga As String) As Boolean
        Dim blRet As Boolean = False
        Dim str As String

        str = Trim(Mid(strRiga, 79, 12))
        ' A blank price column is the only test for free goods, and a row shorter than 79
        ' characters also counts as blank.
        If String.IsNullOrEmpty(str) Then
            'gestisco omaggio
            blnOmaggio = True

            'i caratteri validi per gli xml sono un sottoinsieme di quelli accettati. questo filtra in genere caratteri assurdi in particolare nel pdf trasformato in stringa
            Dett.strCodArt = Trim(Mid(strRiga, 1, 25))
            Dett.strDescrArt = Trim(Mid(strRiga, 27, 35))
            Dett.strDescrArt = TogliCaratteriStrani(Dett.strDescrArt)

            Dett.strUM = Trim(Mid(strRiga, 63, 2))

            ' The quantity is converted without a check. In the accompanying layout, this column
            ' was already tested as numeric before the call.
            Dett.sngQta = Trim(Mid(strRiga, 68, 10))
            Dett.sngPrezzo = 0
            Dett.sngImporto = 0
            Dett.strAliqIva = "90"
            Dett.strArtLegge = "Sconto in merce non imponibile a norma Art. 15/2 DPR 633/72"

            blRet = True
        Else
            blRet = False
        End If
        Return blRet
    End Function


    Friend Sub ControlloIVA()
        Dim strIva As String = String.Empty
        Dim Alist As New List(Of String)
        Dim el As Integer = -1

        ' Finds the last VAT row whose code is not numeric; el stays -1 when every code is
        ' numeric. Both arrays must exist, or Length and For Each raise an error, which the
        ' calling parser's handler catches.
        For i As Integer = 0 To varDatiIVA.Length - 1
            If Not IsNumeric(varDatiIVA(i).strAliq) Then el = i
        Next

        If el = -1 Then Exit Sub

        ' Only changes between consecutive lines are collected, so a code can be listed more than
        ' once. RemoveAll drops every occurrence of each VAT entry's code.
        For Each voce As Dettaglio In strDatiDett
            If strIva <> voce.strAliqIva Then
                strIva = voce.strAliqIva
                Alist.Add(strIva)
            End If
        Next
        For Each aliq As Aliquote In varDatiIVA
            Alist.RemoveAll(Function(a) a = aliq.strAliq)
        Next
        ' If every item code already has a VAT row, the non-numeric code is left as it is.
        If Alist.Count > 0 Then varDatiIVA(el).strAliq = Alist.First
        Alist = Nothing

    End Sub

    Private Sub ImportaDatiExt(ParamArray strDati() As String)
        ' A non-empty array is read as: index 1-2 for strOrdineAcquisto and strDataOrdine, 3-4 for
        ' strContratto and its date, 5-6 for strConvenzione and its date, 7-8 for strFattCollegate
        ' and its date, 9 strCig, 10 strCUP, 11 strCommessa and 12 strTipoDoc. Index 0 is not
        ' read. Any non-empty array with fewer than 12 elements raises an error here.
        If strDati.Length > 0 Then
            If Not String.IsNullOrEmpty(strDati(1)) Then
                Testa.strOrdineAcquisto = strDati(1)
                ' A date is stored as yyyy-MM-dd only when IsDate accepts it; otherwise any date
                ' taken from a note stays.
                If IsDate(strDati(2)) Then Testa.strDataOrdine = CDate(strDati(2)).ToString("yyyy-MM-dd")
                ' strCommessa is taken from index 11 only together with one of the four
                ' references, never on its own.
                If Not String.IsNullOrEmpty(strDati(11)) Then Testa.strCommessa = strDati(11)
            End If
            If Not String.IsNullOrEmpty(strDati(3)) Then
                Testa.strContratto = strDati(3)
                If IsDate(strDati(4)) Then Testa.strDataContratto = CDate(strDati(4)).ToString("yyyy-MM-dd")
                If Not String.IsNullOrEmpty(strDati(11)) Then Testa.strCommessa = strDati(11)
            End If
            If Not String.IsNullOrEmpty(strDati(5)) Then
                Testa.strConvenzione = strDati(5)
                If IsDate(strDati(6)) Then Testa.strDataConvenzione = CDate(strDati(6)).ToString("yyyy-MM-dd")
                If Not String.IsNullOrEmpty(strDati(11)) Then Testa.strCommessa = strDati(11)
            End If
            If Not String.IsNullOrEmpty(strDati(7)) Then
                Testa.strFattCollegate = strDati(7)
                If IsDate(strDati(8)) Then Testa.strDataFattCollegate = CDate(strDati(8)).ToString("yyyy-MM-dd")
                If Not String.IsNullOrEmpty(strDati(11)) Then Testa.strCommessa = strDati(11)
            End If
            If Not String.IsNullOrEmpty(strDati(9)) Then Testa.strCig = strDati(9)
            If Not String.IsNullOrEmpty(strDati(10)) Then Testa.strCUP = strDati(10)
        End If

        ' Checked even for an empty array. A thirteenth value replaces the document type only when
        ' it is non-empty, which RilevaCigCup arranges for advance invoices.
        If strDati.Length = 13 Then
            If strDati(12).Length > 0 Then Testa.strTipoDoc = strDati(12)
        End If

    End Sub

    Private Function TogliCaratteriStrani(stringa As String) As String
        ' Every character that is not a word character (letters, including accented ones, digits
        ' and underscore), a dot, @ or a hyphen becomes a space, so the length stays the same.
        ' Example: "A&B, srl" becomes "A B  srl".
        Return Regex.Replace(stringa, "[^\w\.@-]", " ", RegexOptions.None)
    End Function

#End Region

End Module
