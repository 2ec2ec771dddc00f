''' <summary>
''' Opens each form through the method named in the test data, driving it from an Application.Idle
''' handler that is attached only while that call runs. The handler edits the grid, adds and deletes
''' a row, presses Salva and closes the form. The table is then re-read and compared with the rows
''' captured before the form opened.
''' </summary>
Public Class TestMaschere
    ' Ogni maschera si apre sulla sua tabella; una riga cambiata, una aggiunta con Nuova e una
    ' eliminata vengono salvate con il pulsante Salva.
    <Theory>
    <InlineData("ApriFormDatiGenerali", "Generali", "banca")>
    <InlineData("ApriFormCliente", "DestinatarioFT", "Denominazione")>
    <InlineData("ApriFormDatiIva", "CodiciIva", "RiferimentoNormativo")>
    <InlineData("ApriFormCodPag", "CodiciPagamento", "ModalitaPagamento")>
    Public Sub LaMascheraSalvaLeRigheCambiateNuoveEdEliminate(metodo As String, tabella As String, colonna As String)
        Dim db As New DbProva()
        db.Esegui("insert into Generali (CodiceDitta) values ('0002')")
        Dim prima As ArrayList = db.Righe("select * from " & tabella)
        Dim titolo As String = Nothing
        Dim gestore As EventHandler =
            Sub(s, e)
                ' Idle fires repeatedly, so setting titolo makes the edits run once, and nothing
                ' runs before a form is open.
                If titolo IsNot Nothing OrElse Application.OpenForms.Count = 0 Then Exit Sub
                Dim frm As Form = Application.OpenForms(0)
                titolo = frm.Text
                Dim griglia As DataGridView = frm.Controls.OfType(Of DataGridView)().First()
                Dim dt As DataTable = griglia.DataSource
                Dim pulsanti = frm.Controls.OfType(Of Button)()
                griglia.Rows(0).Cells(colonna).Value = "MODIFICATO"
                ' Marking the DataTable row as Deleted makes Salva remove it from the table.
                dt.Rows(dt.Rows.Count - 1).Delete()
                pulsanti.First(Function(b) b.Text = "Nuova").PerformClick()
                griglia.Rows(griglia.Rows.Count - 1).Cells(0).Value = "99"
                pulsanti.First(Function(b) b.Text = "Salva").PerformClick()
                ' Closing the form lets the CallByName call return.
                frm.Close()
            End Sub
        AddHandler Application.Idle, gestore
        CallByName(db.Importa(), metodo, CallType.Method)
        RemoveHandler Application.Idle, gestore

        Assert.Equal(tabella, titolo)
        Dim dopo As ArrayList = db.Righe("select * from " & tabella)
        ' One row added and one deleted, so the count is unchanged.
        Assert.Equal(prima.Count, dopo.Count)
        Assert.Equal("MODIFICATO", db.Righe("select " & colonna & " from " & tabella)(0)(0))
        Assert.Equal("99", dopo(dopo.Count - 1)(0))
        ' The first-column value of the row that was last before the edit must be gone.
        Assert.DoesNotContain(dopo.Cast(Of String()), Function(r) r(0) = prima(prima.Count - 1)(0))
    End Sub
End Class
