' Lists reports from vista_reportes in a grid, filtered by a status combo and by a type combo that
' is built in code at load time. Load sets the status combo and builds the type filter. Unless
' SoloConsulta is set, it then links older pending reports to a type before the last CargarQuejas
' call. Both combos rerun CargarQuejas when their selection changes. That method turns the two
' selections into a parameterized WHERE clause, rebinds the grid and hides or reorders known
' columns. Double-clicking a row passes its report number to modReportes through idquejas and
' closes this form.
Imports MySql.Data.MySqlClient

Public Class RepQuejas
    Private cboTipo As ComboBox

    Private Sub ReporteQuejas_Leave(sender As Object, e As EventArgs) Handles Me.Leave
    End Sub

    Private Sub ReporteQuejas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1
        ' Setting the index may raise SelectedIndexChanged and run CargarQuejas before cboTipo
        ' exists. TipoElegido returns 0 for a missing combo, so that early load has no type
        ' condition.
        ComboBox1.SelectedIndex = 0
        With DataGridView1
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
        End With
        ConstruirFiltroTipo()
        ' Runs before the final CargarQuejas so the grid reflects whatever type links this step
        ' makes.
        AsegurarPendientesDeInstalacion()
        CargarQuejas()
    End Sub

    ' Liga a un tipo los reportes pendientes que ya existian.
    Private Sub AsegurarPendientesDeInstalacion()
        ' In consult-only mode neither ReporteTipos call is made.
        If SoloConsulta Then
            Exit Sub
        End If
        Try
            Using con = Datos.AbrirConexion()
                ReporteTipos.Asegurar(con, False)
                ReporteTipos.AbrirPendientesQueYaExistian(con)
            End Using
        Catch
            ' Si falla, los reportes se siguen mostrando.
        End Try
    End Sub

    ' Pone, junto al combo de estado, el filtro por tipo.
    Private Sub ConstruirFiltroTipo()
        Dim lblTipo As New Label With {
            .Text = "Tipo:",
            .Location = New Point(166, 28),
            .Size = New Size(40, 18)}
        Controls.Add(lblTipo)

        cboTipo = New ComboBox With {
            .Location = New Point(206, 25),
            .Size = New Size(220, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(cboTipo)

        Try
            Using con = Datos.AbrirConexion()
                Dim dt = ReporteTipos.ParaCombo(con, 0, False)
                ' Se agrega una "Todos los tipos" para revisar todo sin filtro.
                Dim todos = dt.NewRow()
                todos("id") = 0
                todos("descripcion") = "Todos los tipos"
                ' Inserting at position 0 makes this row the one SelectedIndex = 0 picks below.
                ' Its id 0 is what TipoElegido reads as no type filter.
                dt.Rows.InsertAt(todos, 0)
                dt.AcceptChanges()
                cboTipo.DataSource = dt
            End Using
            ' If the query above throws, these lines are skipped and the combo stays empty, so
            ' TipoElegido returns 0.
            cboTipo.DisplayMember = "descripcion"
            cboTipo.ValueMember = "id"
            cboTipo.SelectedIndex = 0
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los tipos de reporte: " & ex.Message, "Reportes pendientes",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' The handler is attached only after the combo is filled and positioned, so building it
        ' triggers no extra loads. From here on, each type change reruns the query.
        AddHandler cboTipo.SelectedIndexChanged, Sub() CargarQuejas()
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        CargarQuejas()
    End Sub

    Private Sub CargarQuejas()
        Try
            Dim condiciones As New List(Of String)
            Dim parametros = Datos.Parametros()

            ' Primero se filtra por estado.
            Select Case ComboBox1.SelectedIndex
                ' Each case adds one status condition. An index outside 0 to 3, such as -1 with
                ' nothing selected, adds none. If the type is also 0, the query has no WHERE at
                ' all.
                Case 0 ' Pendientes
                    condiciones.Add("status IN (@activo, @seguimiento)")
                    parametros("@activo") = 0
                    parametros("@seguimiento") = 1
                Case 1 ' Sin atender
                    condiciones.Add("status = @status")
                    parametros("@status") = 0
                Case 2 ' En seguimiento
                    condiciones.Add("status = @status")
                    parametros("@status") = 1
                Case 3 ' Terminados
                    condiciones.Add("status = @status")
                    parametros("@status") = 2
            End Select

            ' Para revisar por tipo especifico. Cero son todos.
            Dim tipo = TipoElegido()
            If tipo > 0 Then
                condiciones.Add("tipo_id = @tipo")
                parametros("@tipo") = tipo
            End If

            ' Example: status index 1 with type 4 gives " WHERE status = @status AND tipo_id =
            ' @tipo", with @status 0 and @tipo 4.
            Dim donde = If(condiciones.Count = 0, "", " WHERE " & String.Join(" AND ", condiciones))
            ' Sin autoajuste mientras se enlaza: Mono falla al medir las columnas nuevas contra los renglones.
            DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            DataGridView1.DataSource = Datos.Consultar(
                "SELECT * FROM vista_reportes" & donde & " ORDER BY fecha_alta ASC",
                parametros)
            DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells

            With DataGridView1
                ' Each column is looked up by name and guarded with Contains, so the grid still
                ' loads if the view lacks any of them.
                If .Columns.Contains("tipo_id") Then .Columns("tipo_id").Visible = False
                If .Columns.Contains("tipo_clave") Then .Columns("tipo_clave").Visible = False
                If .Columns.Contains("status") Then .Columns("status").Visible = False
                If .Columns.Contains("movimientos") Then .Columns("movimientos").Visible = False
                If .Columns.Contains("tipo") Then
                    .Columns("tipo").HeaderText = "Tipo"
                    ' DisplayIndex is capped at the last column index because a value at or beyond
                    ' the column count is rejected. With only three columns, a place of 5 becomes
                    ' 2.
                    .Columns("tipo").DisplayIndex = Math.Min(1, .Columns.Count - 1)
                End If
                AcomodarColumna("estado", "Estado", 2)
                AcomodarColumna("dias", "Días", 3)
                AcomodarColumna("pendiente", "Falta", 4)
                AcomodarColumna("fecha_movimiento", "Último movimiento", 5)
            End With
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los reportes: " & ex.Message, "Reportes pendientes",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AcomodarColumna(nombre As String, titulo As String, lugar As Integer)
        If DataGridView1.Columns.Contains(nombre) Then
            DataGridView1.Columns(nombre).HeaderText = titulo
            DataGridView1.Columns(nombre).DisplayIndex = Math.Min(lugar, DataGridView1.Columns.Count - 1)
        End If
    End Sub

    ' Devuelve el tipo elegido en el combo. Cero si esta en "Todos los tipos".
    Private Function TipoElegido() As Integer
        If cboTipo Is Nothing OrElse cboTipo.SelectedValue Is Nothing Then
            Return 0
        End If
        Dim valor As Integer
        ' SelectedValue is turned to text and parsed, so any value that is not a whole number
        ' yields 0 and means no type filter.
        If Integer.TryParse(Convert.ToString(cboTipo.SelectedValue), valor) Then
            Return valor
        End If
        Return 0
    End Function

    Private Sub DataGridView1_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentDoubleClick
        ' Exits when no row is current or the row is not bound to a DataRowView.
        If DataGridView1.CurrentRow Is Nothing Then
            Exit Sub
        End If

        Dim fila = TryCast(DataGridView1.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing Then
            Exit Sub
        End If

        ' cerrar is reset to 0 here, and idquejas carries the selected report number to
        ' modReportes through shared state.
        cerrar = 0
        idquejas = CStr(Convert.ToInt32(fila("No_Reporte")))
        modReportes.MdiParent = MDIParent1
        modReportes.Show()
        Me.Close()
    End Sub
End Class
