''' <summary>
''' Checks the logging done by three log-related routines: schema errors and parse failures from the
''' XML check, the line format written by ScriviLog, and Cancella removing old log files. Each
''' logging test passes its call to NuovoLog and inspects the log text it returns.
''' </summary>
Public Class TestLog
    <Fact>
    Public Sub ControllaXMLScriveNelLogOgniErroreDelloSchemaConLineaEColonnaELanciaSeIlFileNonEBenFormato()
        Dim xml As String = Path.Combine(New DbProva().Cartella, "errato.xml")
        File.WriteAllText(xml, "<?xml version=""1.0""?>" & vbLf &
            "<p:FatturaElettronica versione=""FPR12"" xmlns:p=""http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"">" & vbLf &
            "  <FatturaElettronicaHeader>" & vbLf & "    <Sbagliato/>" & vbLf & "  </FatturaElettronicaHeader>" & vbLf &
            "</p:FatturaElettronica>")
        Dim log As String = NuovoLog(Sub() Call New cControlloXML().ControllaXML(xml, False))
        Assert.Matches("ERROR: .*Sbagliato.* linea: 4 colonna: \d+", log)
        ' Un file non ben formato è scritto nel log e il chiamante interno riceve l'eccezione.
        File.WriteAllText(xml, "<?xml version=""1.0""?>" & vbLf & "<a><b></a>")
        ' Assert.Throws runs inside the NuovoLog delegate, so the log is still captured even
        ' though the call throws.
        log = NuovoLog(Sub() Assert.Throws(Of System.Xml.XmlException)(Sub() Call New cControlloXML().ControllaXML(xml, False)))
        Assert.Contains("The 'b' start tag on line 2", log)
    End Sub

    <Fact>
    Public Sub ScriviLogAggiungeUnaRigaConDataEOraAlLogDelGiorno()
        Dim log As String = NuovoLog(Sub() Call New cLog().ScriviLog("prova di log"))
        ' Requires exactly one line: a date of two, two and four digits, the time, the message,
        ' then a single line break.
        Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d prova di log\r?\n$", log)
    End Sub

    <Fact>
    Public Sub CancellaEliminaIFileDiOltreSetteGiorniETieneINuovi()
        Dim cartella As String = Path.Combine(Application.StartupPath, "fileLog")
        Directory.CreateDirectory(cartella)
        Dim vecchio As String = Path.Combine(cartella, "vecchio.log"), nuovo As String = Path.Combine(cartella, "nuovo.log")
        File.WriteAllText(vecchio, "")
        ' Both timestamps are set back eight days, so the file counts as old whichever one
        ' Cancella checks.
        File.SetCreationTime(vecchio, Today.AddDays(-8))
        File.SetLastWriteTime(vecchio, Today.AddDays(-8))
        File.WriteAllText(nuovo, "")
        Call New cLog().Cancella()
        Assert.False(File.Exists(vecchio))
        Assert.True(File.Exists(nuovo))
    End Sub
End Class
