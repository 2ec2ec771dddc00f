''' <summary>
''' Accesso al database ODBC su Connessione_DB: esegue stringaSQL e restituisce le righe per posizione.
''' I valori passati con un'istruzione vanno, in ordine, ai suoi segnaposto ?.
''' </summary>
Public Class cOdbcDB
    Public Property Connessione_DB As String
    Public Property stringaSQL As String

    Private Function Comando(conn As OdbcConnection, strSQL As String, valori() As Object) As OdbcCommand
        Dim cmd As New OdbcCommand(strSQL, conn)
        For Each valore As Object In valori
            cmd.Parameters.AddWithValue("?", valore)
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Ogni riga del risultato di stringaSQL come String() per posizione di colonna; un null diventa "".
    ''' </summary>
    Public Function ElencoDati(ParamArray valori() As Object) As ArrayList
        Dim righe As New ArrayList
        Using conn As New OdbcConnection(Connessione_DB)
            conn.Open()
            Using rd As OdbcDataReader = Comando(conn, stringaSQL, valori).ExecuteReader()
                While rd.Read()
                    Dim riga(rd.FieldCount - 1) As String
                    For i As Integer = 0 To rd.FieldCount - 1
                        riga(i) = If(rd.IsDBNull(i), String.Empty, rd.GetValue(i).ToString())
                    Next
                    righe.Add(riga)
                End While
            End Using
        End Using
        Return righe
    End Function

    ''' <summary>
    ''' True se il risultato di stringaSQL ha una colonna con quel nome.
    ''' </summary>
    Public Function PresenzaCampi(nomeCampo As String) As Boolean
        Using conn As New OdbcConnection(Connessione_DB)
            conn.Open()
            Using rd As OdbcDataReader = Comando(conn, stringaSQL, {}).ExecuteReader()
                For i As Integer = 0 To rd.FieldCount - 1
                    If String.Equals(rd.GetName(i), nomeCampo, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            End Using
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Esegue le istruzioni in ordine; i valori vanno ai segnaposto ? di ciascuna.
    ''' </summary>
    Public Sub ExecuteSQLNonQuery(strSQL() As String, ParamArray valori() As Object)
        Using conn As New OdbcConnection(Connessione_DB)
            conn.Open()
            For Each istruzione As String In strSQL
                Comando(conn, istruzione, valori).ExecuteNonQuery()
            Next
        End Using
    End Sub
End Class
