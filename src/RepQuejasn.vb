' Lists client complaints from reportesn joined to clientesn, oldest fecha_alta first, and hands a
' chosen one off for editing. ComboBox1 drives the filter: index 0 shows every report, and any
' other index n shows status n - 1. A double-click stores the report id and cerrar in shared
' variables, opens modReportesn and closes this form.
Imports MySql.Data.MySqlClient

Public Class RepQuejasn

    Const ConsultaBase As String = "SELECT reportesn.status, clientesn.nombre, reportesn.fecha_alta, clientesn.telefono,
                reportesn.detalle, clientesn.celular, clientesn.ciudad, reportesn.idreporte,
                reportesn.fecha_termino
         FROM clientesn
         INNER JOIN reportesn ON reportesn.idcliente = clientesn.idcliente"

    Private Sub ReporteQuejasn_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MdiParent = MDIParent1

        ' Index 1 maps to status 0 in CargarQuejas, so the form opens filtered on that status
        ' rather than showing all reports.
        ComboBox1.SelectedIndex = 1

        With DataGridView1
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
        End With

        CargarQuejas()
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        CargarQuejas()
    End Sub

    Private Sub CargarQuejas()
        Try
            If ComboBox1.SelectedIndex = 0 Then
                ' Todas: no aplica filtro por estatus.
                DataGridView1.DataSource = Datos.Consultar(ConsultaBase & " ORDER BY reportesn.fecha_alta ASC", Nothing)
            Else
                DataGridView1.DataSource = Datos.Consultar(ConsultaBase & " WHERE reportesn.status = @status ORDER BY reportesn.fecha_alta ASC",
                                                           Datos.Parametros("@status", ComboBox1.SelectedIndex - 1))
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar las quejas: " & ex.Message, "Quejas pendientes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick

    End Sub

    Private Sub DataGridView1_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentDoubleClick
        cerrar = 0
        ' Column 7 is idreporte's position in ConsultaBase's select list, so reordering those
        ' columns changes which value is read here.
        idquejasn = DataGridView1(7, DataGridView1.CurrentRow.Index).Value

        modReportesn.Show()
        Me.Close()


    End Sub

End Class
