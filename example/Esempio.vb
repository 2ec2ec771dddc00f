' Fa la parte del programma di fatturazione che carica cImportaFT via COM, e nulla di più.
' Uso: Esempio.exe <connessione ODBC> <codice ditta> <comando> [argomenti]
'   fattura <stampa.txt> [13 valori del chiamante]   CreaFattura, stampa il file e ErrLog
'   generali | clienti | iva | pagamenti             apre la maschera della tabella
'   controlla <file.xml>                             ControllaXML con i messaggi a video
'   cancellalog                                      cLog.Cancella
Module Esempio
    Sub Main(args() As String)
        Dim ft As New cPrendiFT.cImportaFT()
        ft.ConnessioneDB = args(0)
        ft.CodiceAzienda = args(1)
        ft.TipoFileAs = "TXT"
        Select Case args(2)
            Case "fattura"
                Dim datiExt() As String = If(args.Length > 4, args.Skip(4).ToArray(), {""})
                Console.WriteLine("File xml: " & ft.CreaFattura(args(3), datiExt))
                Console.WriteLine("ErrLog: " & ft.ErrLog)
            Case "generali"
                ft.ApriFormDatiGenerali()
            Case "clienti"
                ft.ApriFormCliente()
            Case "iva"
                ft.ApriFormDatiIva()
            Case "pagamenti"
                ft.ApriFormCodPag()
            Case "controlla"
                Dim controllo As New cPrendiFT.cControlloXML()
                controllo.ControllaXML(args(3), True)
            Case "cancellalog"
                Dim log As New cPrendiFT.cLog()
                log.Cancella()
        End Select
    End Sub
End Module
