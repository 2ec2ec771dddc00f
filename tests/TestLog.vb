Public Class TestLog
    <Fact>
    Public Sub ControllaXMLScriveNelLogOgniErroreDelloSchemaConLineaEColonna()
        Dim xml As String = Path.Combine(New DbProva().Cartella, "errato.xml")
        File.WriteAllText(xml, "<?xml version=""1.0""?>" & vbLf &
            "<p:FatturaElettronica versione=""FPR12"" xmlns:p=""http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"">" & vbLf &
            "  <FatturaElettronicaHeader>" & vbLf & "    <Sbagliato/>" & vbLf & "  </FatturaElettronicaHeader>" & vbLf &
            "</p:FatturaElettronica>")
        Dim log As String = NuovoLog(Sub() Call New cControlloXML().ControllaXML(xml, False))
        Assert.Matches("ERROR: .*Sbagliato.* linea: 4 colonna: \d+", log)
    End Sub

    <Fact>
    Public Sub ScriviLogAggiungeUnaRigaConDataEOraAlLogDelGiorno()
        Dim log As String = NuovoLog(Sub() Call New cLog().ScriviLog("prova di log"))
        Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d prova di log\r?\n$", log)
    End Sub

    <Fact>
    Public Sub CancellaEliminaIFileDiOltreSetteGiorniETieneINuovi()
        ' Nel test host non c'è un assembly d'avvio: ProductName è quello di cPrendiFT, che lo chiede.
        Dim cartella As String = Path.GetPathRoot(Application.StartupPath) & "cPrendiFT/fileLog"
        Directory.CreateDirectory(cartella)
        Dim vecchio As String = Path.Combine(cartella, "vecchio.log"), nuovo As String = Path.Combine(cartella, "nuovo.log")
        File.WriteAllText(vecchio, "")
        File.SetCreationTime(vecchio, Today.AddDays(-8))
        File.SetLastWriteTime(vecchio, Today.AddDays(-8))
        File.WriteAllText(nuovo, "")
        Call New cLog().Cancella()
        Assert.False(File.Exists(vecchio))
        Assert.True(File.Exists(nuovo))
    End Sub
End Class
