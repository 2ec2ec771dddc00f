Imports System.Xml
Imports System.Xml.Schema
Imports System.IO
Public Class cControlloXML
    Public Sub ControllaXML(ByVal FileXml As String, Optional ByVal blnRichiamoExt As Boolean = False)
        'Verifica validità xml rispetto allo schema xsd.
        Dim oXML As XmlReader
        Dim oSettings As New XmlReaderSettings()
        ' The schema file must sit in the executable's folder.
        Dim strPath As String = System.Windows.Forms.Application.StartupPath & "\FatturaPA_1.2.1.xsd"
        ' carico lo schema da utilizzare per la validazione del documento
        oSettings.Schemas.Add("http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2", strPath)
        ' Indico che devo effettuare una validazione rispetto ad uno Schema XML
        oSettings.ValidationType = ValidationType.Schema
        ' External callers get message boxes; otherwise problems go to the log.
        If blnRichiamoExt Then
            AddHandler oSettings.ValidationEventHandler, _
            New ValidationEventHandler(AddressOf booksSettingsValidationEventHandlerMsgBox)
        Else
            AddHandler oSettings.ValidationEventHandler, _
            New ValidationEventHandler(AddressOf booksSettingsValidationEventHandler)
        End If
        oXML = XmlReader.Create(FileXml, oSettings)
        Try
            ' Reading to the end is what drives validation. With a handler attached, schema
            ' problems go to the handler and reading continues, so every one is reported;
            ' malformed XML still throws and stops at the first fault: it is logged, then shown to
            ' external callers and thrown to the others.
            While (oXML.Read)
            End While
        Catch ex As XmlException
            Dim fLog As New cLog(ex.Message)
            fLog = Nothing
            If blnRichiamoExt Then System.Windows.Forms.MessageBox.Show("ERROR: " & ex.Message) Else Throw
        Finally
            ' Runs even after an XmlException, so the file is always released.
            oXML.Close()
            oXML = Nothing
        End Try
    End Sub
    Public Shared Sub booksSettingsValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
        ' The schema namespace is replaced with a short label to keep messages readable.
        Dim MessaggioErrore As String = e.Message.Replace("http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2", "SchemaFtXml_v1.2")
        If e.Severity = XmlSeverityType.Warning Then

            ' Late-bound member access on sender needs Option Strict Off.
            Dim oLog As New cLog("WARNING: " & MessaggioErrore & " linea: " & sender.LineNumber.ToString & " colonna: " & sender.LinePosition.ToString)
            oLog = Nothing
        ElseIf e.Severity = XmlSeverityType.Error Then
            Dim oLog As New cLog("ERROR: " & MessaggioErrore & " linea: " & sender.LineNumber.ToString & " colonna: " & sender.LinePosition.ToString)
            oLog = Nothing
        End If
    End Sub
    Public Shared Sub booksSettingsValidationEventHandlerMsgBox(ByVal sender As Object, ByVal e As ValidationEventArgs)
        Dim MessaggioErrore As String = e.Message.Replace("http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2", "SchemaFtXml_v1.2")
        If e.Severity = XmlSeverityType.Warning Then
            System.Windows.Forms.MessageBox.Show("WARNING: " & MessaggioErrore & " linea: " & sender.LineNumber.ToString & " colonna: " & sender.LinePosition.ToString)
        ElseIf e.Severity = XmlSeverityType.Error Then
            System.Windows.Forms.MessageBox.Show("ERROR: " & MessaggioErrore & " linea: " & sender.LineNumber.ToString & " colonna: " & sender.LinePosition.ToString)
        End If
    End Sub
End Class
