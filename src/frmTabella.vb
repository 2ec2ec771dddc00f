''' <summary>
''' Maschera di una tabella del database: righe in una griglia dove si cambiano, aggiungono ed
''' eliminano, e il pulsante Salva che scrive le modifiche.
''' </summary>
Public Class frmTabella
    Inherits Form
    Dim WithEvents btnSalva As New Button()
    Dim dgvDati As New DataGridView()
    Dim adpDati As OdbcDataAdapter
    Dim dtDati As New DataTable()

    Public Sub New(strConnessione As String, strTabella As String)
        Text = strTabella
        Width = 900
        Height = 500
        dgvDati.Dock = DockStyle.Fill
        btnSalva.Text = "Salva"
        btnSalva.Dock = DockStyle.Bottom
        Controls.Add(dgvDati)
        Controls.Add(btnSalva)
        adpDati = New OdbcDataAdapter("select * from " & strTabella, strConnessione)
        Dim cmdBuilder As New OdbcCommandBuilder(adpDati)
        adpDati.Fill(dtDati)
        dgvDati.DataSource = dtDati
    End Sub

    Private Sub btnSalva_Click(sender As Object, e As EventArgs) Handles btnSalva.Click
        dgvDati.EndEdit()
        BindingContext(dtDati).EndCurrentEdit()
        adpDati.Update(dtDati)
    End Sub
End Class
