' Shows each report in vista_reportes whose clave matches the shared idcliente, and routes the
' user onward through the shared cerrar flag. Button1 sends the text box contents to altaReportes
' as idcliente. A double-click sends the row's first column to modReportes as idquejas. Leave
' reopens Principal only while cerrar is still 0, the value Load sets.
Imports MySql.Data.MySqlClient

Public Class repQueCliente
    Private Sub repQueCliente_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        If cerrar = 0 Then
            Principal.MdiParent = MDIParent1
            Principal.Show()
        End If
    End Sub

    Private Sub repQueCliente_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1
        cerrar = 0
        TextBox1.Text = idcliente
        With DataGridView1
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
        End With
        Try
            ' Sin autoajuste mientras se enlaza: Mono falla al medir las columnas nuevas contra los renglones.
            DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            ' The filter uses idcliente as read at load time, so editing TextBox1 does not reload
            ' the grid.
            DataGridView1.DataSource = Datos.Consultar(
                "SELECT * FROM vista_reportes WHERE clave = @cliente ORDER BY fecha_alta ASC",
                Datos.Parametros("@cliente", idcliente))
            DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar las quejas del cliente: " & ex.Message, "Quejas por cliente",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' A nonzero cerrar before Close keeps the Leave handler from also reopening Principal.
        cerrar = 2
        idcliente = TextBox1.Text
        Me.Close()
        altaReportes.MdiParent = MDIParent1
        altaReportes.Show()
    End Sub

    Private Sub DataGridView1_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentDoubleClick
        cerrar = 1
        ' Column 0 is the first column of vista_reportes, so the value passed depends on the
        ' view's column order.
        idquejas = CStr(DataGridView1.Item(0, DataGridView1.CurrentRow.Index).Value)
        Me.Close()
        modReportes.MdiParent = MDIParent1
        modReportes.Show()
    End Sub

    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick

    End Sub
End Class
