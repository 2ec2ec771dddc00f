''' <summary>
''' Maschera di una tabella del database: righe in una griglia dove si cambiano ed eliminano,
''' il pulsante Nuova che aggiunge una riga vuota e il pulsante Salva che scrive le modifiche.
''' </summary>
Public Class frmTabella
    Inherits Form
    Dim WithEvents btnSalva As New Button()
    Dim WithEvents btnNuova As New Button()
    Dim dgvDati As New DataGridView()
    Dim adpDati As OdbcDataAdapter
    Dim dtDati As New DataTable()

    Public Sub New(strConnessione As String, strTabella As String)
        Text = strTabella
        Width = 900
        Height = 500
        dgvDati.Dock = DockStyle.Fill
        dgvDati.AllowUserToAddRows = False
        btnSalva.Text = "Salva"
        btnSalva.Dock = DockStyle.Bottom
        btnNuova.Text = "Nuova"
        btnNuova.Dock = DockStyle.Bottom
        Controls.Add(dgvDati)
        Controls.Add(btnNuova)
        Controls.Add(btnSalva)
        adpDati = New OdbcDataAdapter("select * from " & strTabella, strConnessione)
        Dim cmdBuilder As New OdbcCommandBuilder(adpDati)
        adpDati.Fill(dtDati)
        dgvDati.DataSource = dtDati
    End Sub

    Private Sub btnNuova_Click(sender As Object, e As EventArgs) Handles btnNuova.Click
        dtDati.Rows.Add(dtDati.NewRow())
    End Sub

    Private Sub btnSalva_Click(sender As Object, e As EventArgs) Handles btnSalva.Click
        dgvDati.EndEdit()
        BindingContext(dtDati).EndCurrentEdit()
        adpDati.Update(dtDati)
    End Sub
End Class
