' Builds a failure-recurrence report window in code and fills three read-only grids (clients,
' communities and network equipment) for a chosen date range. Every refresh goes through Cargar,
' which runs on load, on Consultar, on each shortcut button, when the retired-equipment box
' changes and after the client dialog closes. Cargar opens one connection, binds the three tables
' from HistorialDiagnosticos, renames their headers and writes a summary line. One shared
' CellFormatting handler colours rows by their percentage column.
Imports MySql.Data.MySqlClient

Partial Public Class repDiagnosticos

    Public Sub New()
        ' The controls are created here, before Load fires, because Cargar reads the pickers,
        ' checkbox and grids as soon as the form loads.
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Text = "Reincidencia de fallas"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1040, 620)
        MinimumSize = New Size(940, 560)

        Dim grupoPeriodo As New GroupBox() With {.Text = "Periodo", .Location = New Point(12, 8), .Size = New Size(1016, 58),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupoPeriodo)

        grupoPeriodo.Controls.Add(New Label() With {.Text = "Del:", .Location = New Point(14, 26), .Size = New Size(34, 20)})
        ' The 90-day default matches the "Últimos 3 meses" shortcut, so the first load shows the
        ' same range that button gives.
        dtpDesde = New DateTimePicker() With {.Location = New Point(50, 23), .Size = New Size(120, 24),
            .Format = DateTimePickerFormat.Short, .Value = Date.Today.AddDays(-90)}
        grupoPeriodo.Controls.Add(dtpDesde)

        grupoPeriodo.Controls.Add(New Label() With {.Text = "al:", .Location = New Point(182, 26), .Size = New Size(24, 20)})
        dtpHasta = New DateTimePicker() With {.Location = New Point(208, 23), .Size = New Size(120, 24),
            .Format = DateTimePickerFormat.Short, .Value = Date.Today}
        grupoPeriodo.Controls.Add(dtpHasta)

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Location = New Point(344, 22), .Size = New Size(110, 26)}
        AddHandler btnConsultar.Click, Sub() Cargar()
        grupoPeriodo.Controls.Add(btnConsultar)

        ' Each shortcut is placed at the given x inside the period group and reloads the report by
        ' itself, so no extra click on Consultar is needed.
        AgregarAtajo(grupoPeriodo, "Último mes", 468, dias:=30)
        AgregarAtajo(grupoPeriodo, "Últimos 3 meses", 570, dias:=90)
        AgregarAtajo(grupoPeriodo, "Último año", 674, dias:=365)

        chkRetirados = New CheckBox() With {.Text = "Incluir equipos retirados o que ya no se monitorean",
            .Location = New Point(724, 24), .Size = New Size(286, 22), .Checked = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' The flag only reaches the equipment query, but the whole report reloads on every change.
        AddHandler chkRetirados.CheckedChanged, Sub() Cargar()
        grupoPeriodo.Controls.Add(chkRetirados)

        pestanas = New TabControl() With {.Location = New Point(12, 74), .Size = New Size(1016, 502),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(pestanas)

        ' This call must come after pestanas exists, because AgregarPagina adds its page to that
        ' tab control.
        dgvClientes = AgregarPagina("Clientes", "Ordenados por cuántas veces se les fue el servicio. Doble clic abre el diagnóstico del cliente.")
        AddHandler dgvClientes.CellContentDoubleClick, AddressOf dgvClientes_DobleClic
        dgvComunidades = AgregarPagina("Comunidades", "Cuando una comunidad concentra las fallas, el problema no está en las antenas de las casas sino en el enlace que les llega.")
        dgvEquipos = AgregarPagina("Equipos de la red", "Veces que se pasó por cada equipo y veces que no contestó. Aquí sale el emisor que se está cayendo, que mirando cliente por cliente nunca destaca. Sólo los que hoy se monitorean: los retirados y los que se sacaron de la auditoría (como los POE) arrastran caídas viejas que ya no son de nadie.")

        lblEstado = New Label() With {.Location = New Point(12, 586), .Size = New Size(1016, 24),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .ForeColor = Color.DimGray}
        Controls.Add(lblEstado)
    End Sub

    Private Sub AgregarAtajo(destino As Control, texto As String, x As Integer, dias As Integer)
        Dim boton As New Button() With {.Text = texto, .Location = New Point(x, 22), .Size = New Size(98, 26)}
        AddHandler boton.Click, Sub()
                                    ' The lambda captures dias. For example, the 30-day button run
                                    ' today sets Desde to 30 days before today and Hasta to today,
                                    ' then reloads.
                                    dtpDesde.Value = Date.Today.AddDays(-dias)
                                    dtpHasta.Value = Date.Today
                                    Cargar()
                                End Sub
        destino.Controls.Add(boton)
    End Sub

    Private Function AgregarPagina(titulo As String, explicacion As String) As DataGridView
        Dim pagina As New TabPage(titulo)
        pestanas.TabPages.Add(pagina)
        pagina.Controls.Add(New Label() With {.Text = explicacion, .Location = New Point(10, 8), .Size = New Size(986, 32),
            .ForeColor = Color.DimGray, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right})
        Dim rejilla As New DataGridView() With {.Location = New Point(10, 44), .Size = New Size(986, 414),
            .ReadOnly = True, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        ' All three grids share this handler, which decides from the bound table's columns which
        ' percentage to use.
        AddHandler rejilla.CellFormatting, AddressOf Rejilla_CellFormatting
        pagina.Controls.Add(rejilla)
        Return rejilla
    End Function

    Private Sub repDiagnosticos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Cargar()
    End Sub

    Private Sub Cargar()
        Cursor = Cursors.WaitCursor
        Try
            Dim desde As Date = dtpDesde.Value.Date
            ' This stretches the end date to 23:59:59 of the chosen day so records from that whole
            ' day fall inside the range. For example, choosing 15/03 gives a limit of 15/03
            ' 23:59:59.
            Dim hasta As Date = dtpHasta.Value.Date.AddDays(1).AddSeconds(-1)

            ' One connection serves all three queries and is disposed once the tables are bound.
            Using cn As MySqlConnection = Datos.AbrirConexion()
                dgvClientes.DataSource = HistorialDiagnosticos.PorCliente(cn, desde, hasta)
                dgvComunidades.DataSource = HistorialDiagnosticos.PorComunidad(cn, desde, hasta)
                dgvEquipos.DataSource = HistorialDiagnosticos.PorEquipo(cn, desde, hasta, chkRetirados.Checked)
            End Using
            ' Headers are renamed after binding because the grid columns only exist once
            ' DataSource has generated them.
            Etiquetar()

            ' AllowUserToAddRows is False, so this count holds only data rows.
            Dim clientes As Integer = dgvClientes.Rows.Count
            Dim caidos As Integer = ContarConFalla(dgvEquipos, "veces_sin_responder")
            ' The text shows the picker's date rather than hasta, so the user sees the day they
            ' chose and not the 23:59:59 limit.
            lblEstado.Text = $"Del {desde:dd/MM/yyyy} al {dtpHasta.Value.Date:dd/MM/yyyy}: " &
                             $"{clientes} cliente(s) revisado(s), {ContarConFalla(dgvClientes, "fallas")} con al menos una falla, " &
                             $"{caidos} equipo(s) de la red que dejaron de contestar alguna vez."
        Catch ex As Exception
            ' Any failure is only reported here. Grids bound before the error keep their new data,
            ' and the others keep what they had.
            lblEstado.Text = "No se pudo consultar: " & ex.Message
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Counts rows whose column holds a value above zero. Nulls count as no failure, and a grid
    ''' without a DataTable or without the column gives 0. For example, the values 0, 2, null and 1
    ''' give 2.
    ''' </summary>
    Private Function ContarConFalla(rejilla As DataGridView, columna As String) As Integer
        Dim tabla As DataTable = TryCast(rejilla.DataSource, DataTable)
        If tabla Is Nothing OrElse Not tabla.Columns.Contains(columna) Then Return 0
        Dim n As Integer = 0
        For Each fila As DataRow In tabla.Rows
            If Not fila.IsNull(columna) AndAlso Convert.ToInt32(fila(columna)) > 0 Then n += 1
        Next
        Return n
    End Function

    Private Sub Etiquetar()
        ' Each pair maps a query column name to its visible header. Names the query does not
        ' return are skipped.
        Encabezados(dgvClientes, {
            ("clave", "Clave"), ("cliente", "Cliente"), ("comunidad", "Comunidad"),
            ("situacion", "Situación"), ("revisiones", "Revisiones"), ("fallas", "Con falla"),
            ("porcentaje_falla", "% falla"), ("ultima_revision", "Última revisión"),
            ("ultima_falla", "Última falla"), ("latencia_promedio", "Latencia prom. (ms)")})
        Encabezados(dgvComunidades, {
            ("comunidad", "Comunidad"), ("revisiones", "Revisiones"), ("fallas", "Con falla"),
            ("porcentaje_falla", "% falla"), ("clientes_revisados", "Clientes distintos"),
            ("ultima_revision", "Última revisión")})
        Encabezados(dgvEquipos, {
            ("ip", "IP"), ("equipo", "Equipo"), ("rol", "Rol"), ("situacion", "Situación"),
            ("veces_probado", "Veces probado"), ("veces_sin_responder", "Veces sin responder"),
            ("porcentaje_caido", "% caído"), ("latencia_promedio", "Latencia prom. (ms)"),
            ("perdida_promedio", "Pérdida prom. %"), ("ultima_caida", "Última caída")})
    End Sub

    Private Sub Encabezados(rejilla As DataGridView, titulos As (columna As String, titulo As String)())
        For Each dato In titulos
            If rejilla.Columns.Contains(dato.columna) Then rejilla.Columns(dato.columna).HeaderText = dato.titulo
        Next
        ' A fill weight of 40 against the default 100 keeps the key column narrow under Fill
        ' sizing.
        If rejilla.Columns.Contains("clave") Then rejilla.Columns("clave").FillWeight = 40
    End Sub

    ''' <summary>
    ''' Every cell in a row reads the same percentage, so the whole row is coloured. Values of 50 or
    ''' more turn red, values of 1 to 49 turn amber, and 0 keeps the default colours.
    ''' </summary>
    Private Sub Rejilla_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim rejilla As DataGridView = TryCast(sender, DataGridView)
        ' This guards against header cells and indexes outside the current rows, which can occur
        ' while the data source is being replaced.
        If rejilla Is Nothing OrElse e.RowIndex < 0 OrElse e.RowIndex >= rejilla.Rows.Count Then Exit Sub
        Dim vista As DataRowView = TryCast(rejilla.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If vista Is Nothing Then Exit Sub

        ' The client and community tables carry porcentaje_falla, and the equipment table carries
        ' porcentaje_caido.
        Dim columna As String = If(vista.Row.Table.Columns.Contains("porcentaje_falla"), "porcentaje_falla", "porcentaje_caido")
        If Not vista.Row.Table.Columns.Contains(columna) OrElse vista.Row.IsNull(columna) Then Exit Sub

        ' Convert.ToInt32 rounds to the nearest whole number, and halves go to the even one. So
        ' 49.5 becomes 50 and is painted red, while 37.4 becomes 37 and is painted amber.
        Dim porcentaje As Integer = Convert.ToInt32(vista.Row(columna))
        If porcentaje >= 50 Then
            e.CellStyle.BackColor = System.Drawing.Color.FromArgb(255, 205, 210)
            e.CellStyle.ForeColor = System.Drawing.Color.FromArgb(150, 20, 20)
        ElseIf porcentaje > 0 Then
            e.CellStyle.BackColor = System.Drawing.Color.FromArgb(255, 231, 186)
            e.CellStyle.ForeColor = System.Drawing.Color.FromArgb(140, 80, 0)
        End If
    End Sub

    Private Sub dgvClientes_DobleClic(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        Dim vista As DataRowView = TryCast(dgvClientes.Rows(e.RowIndex).DataBoundItem, DataRowView)
        ' Rows without a key cannot open a client dialog, so they are ignored.
        If vista Is Nothing OrElse vista.Row.IsNull("clave") Then Exit Sub

        ' The dialog is modal and disposed on close. The key is the row's clave converted to
        ' Integer.
        Using ventana As New diagnosticoCliente(Convert.ToInt32(vista.Row("clave")))
            ventana.ShowDialog(Me)
        End Using
        ' All three grids are reloaded after the dialog closes, so the report reflects the current
        ' data.
        Cargar()
    End Sub

End Class
