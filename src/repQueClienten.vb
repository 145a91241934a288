' Joins clientesn with reportesn for the client in idclienten and binds the rows to the grid.
' Button1 hands TextBox1's text to altaReportesn as idclienten. A double-click hands the report id
' to modReportesn as idquejasn. Leave reopens Principal only when cerrar is 0. Load resets cerrar
' to 0 each time, so an earlier exit value does not carry over.
Imports MySql.Data.MySqlClient

Public Class repQueClienten
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Set to 2 before Close so the Leave handler does not also reopen Principal.
        cerrar = 2
        idclienten = TextBox1.Text
        Me.Close()
        ' Hija de MDIParent1 antes de mostrarse: en Mono, hacerla hija en su Load ya mostrada falla.
        altaReportesn.MdiParent = MDIParent1
        altaReportesn.Show()
    End Sub

    Private Sub repQueClienten_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        If cerrar = 0 Then
            Principal.MdiParent = MDIParent1
            Principal.Show()
        End If
    End Sub

    Private Sub repQueClienten_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1
        TextBox1.Text = idclienten
        cerrar = 0
        With DataGridView1
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            ' Lista de consulta: sin el renglón para agregar (en Mono, con él, una lista vacía falla al cargarse).
            .AllowUserToAddRows = False
        End With
        Try
            ' Only rows whose reportesn.idcliente equals idclienten are returned. A client with no
            ' reports gives an empty grid.
            DataGridView1.DataSource = Datos.Consultar(
                "SELECT reportesn.status, clientesn.nombre, reportesn.fecha_alta, clientesn.telefono,
                        reportesn.detalle, clientesn.celular, clientesn.ciudad, reportesn.idreporte,
                        reportesn.fecha_termino, clientesn.idcliente
                 FROM clientesn
                 INNER JOIN reportesn ON reportesn.idcliente = clientesn.idcliente
                 WHERE reportesn.idcliente = @cliente",
                Datos.Parametros("@cliente", idclienten))
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar las quejas del cliente: " & ex.Message, "Quejas por cliente",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DataGridView1_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentDoubleClick
        cerrar = 1
        ' Index 7 is reportesn.idreporte in the SELECT list: status, nombre, fecha_alta, telefono,
        ' detalle, celular and ciudad sit at 0 to 6. Reordering the SELECT changes which value is
        ' passed.
        idquejasn = CStr(DataGridView1.Item(7, DataGridView1.CurrentRow.Index).Value)
        Me.Close()
        modReportesn.MdiParent = MDIParent1
        modReportesn.Show()
    End Sub

    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick

    End Sub
End Class
