<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Un database DatiXml nuovo in una cartella temporanea, fatto con src/DatiXml.sql e le righe di
''' data/dati.sql; la cartella è anche quella dei file xml della ditta 0001.
''' </summary>
Public Class DbProva
    Public Shared ReadOnly Dati As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    Public ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), "cPrendiFT_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Connessione As String

    Public Sub New()
        ' Il test host gira dalla cartella dell'SDK: lo schema va messo accanto a lui.
        For Each xsd As String In {"FatturaPA_1.2.1.xsd", "xmldsig-core-schema.xsd"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, xsd), Path.Combine(Application.StartupPath, xsd), True)
        Next
        Directory.CreateDirectory(Cartella)
        Dim db As String = Path.Combine(Cartella, "DatiXml.db")
        For Each sql As String In {"DatiXml.sql", "dati.sql"}
            Dim avvio As New ProcessStartInfo("sqlite3", db & " "".read " & Path.Combine(Dati, sql) & """") With {.UseShellExecute = False}
            Process.Start(avvio).WaitForExit()
        Next
        Connessione = "Driver=SQLite3;Database=" & db
        Esegui("update Generali set PercorsoXml=?", Cartella)
    End Sub

    Public Function Righe(sql As String, ParamArray valori() As Object) As ArrayList
        Return New cOdbcDB With {.Connessione_DB = Connessione, .stringaSQL = sql}.ElencoDati(valori)
    End Function

    Public Sub Esegui(sql As String, ParamArray valori() As Object)
        Call New cOdbcDB With {.Connessione_DB = Connessione}.ExecuteSQLNonQuery({sql}, valori)
    End Sub

    ''' <summary>cImportaFT come lo imposta il programma di fatturazione.</summary>
    Public Function Importa(Optional ditta As String = "0001") As cImportaFT
        Return New cImportaFT With {.ConnessioneDB = Connessione, .CodiceAzienda = ditta, .TipoFileAs = "TXT"}
    End Function

    ''' <summary>Copia di una stampa di data/ con alcune righe (contate da 0) cambiate.</summary>
    Public Function Stampa(base As String, nome As String, Optional righe As Dictionary(Of Integer, String) = Nothing) As String
        Dim testo() As String = File.ReadAllLines(Path.Combine(Dati, base))
        If righe IsNot Nothing Then
            For Each r In righe
                testo(r.Key) = r.Value
            Next
        End If
        Dim percorso As String = Path.Combine(Cartella, nome)
        File.WriteAllLines(percorso, testo)
        Return percorso
    End Function
End Class

Public Module Aiuti
    ''' <summary>Una riga a colonne fisse: coppie (colonna da 1, testo).</summary>
    Public Function Riga(ParamArray pezzi() As Object) As String
        Dim s As String = ""
        For i As Integer = 0 To pezzi.Length - 1 Step 2
            s = s.PadRight(CInt(pezzi(i)) - 1) & pezzi(i + 1)
        Next
        Return s
    End Function

    ''' <summary>Quel che azione aggiunge al log del giorno.</summary>
    Public Function NuovoLog(azione As Action) As String
        Dim log As String = Path.Combine(Application.StartupPath, "fileLog", "Log" & Format(Now, "ddMMyyyy") & ".log")
        Dim prima As Long = If(File.Exists(log), New FileInfo(log).Length, 0)
        azione()
        Using lettore As New StreamReader(log)
            lettore.BaseStream.Seek(prima, SeekOrigin.Begin)
            Return lettore.ReadToEnd()
        End Using
    End Function

    ''' <summary>I valori degli elementi con quel nome, in ordine.</summary>
    Public Function Valori(xml As String, nome As String) As String()
        Return XDocument.Load(xml).Descendants(nome).Select(Function(e) e.Value).ToArray()
    End Function
End Module
