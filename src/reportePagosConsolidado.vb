''' <summary>
''' Reporte de pagos consolidados: los pagos registrados (pagos.fecha_pago)
''' entre dos fechas, agrupados por mes y forma de pago, por forma de pago,
''' por comunidad o por cliente. Cada grupo dice cuántos recibos y cuánto;
''' la suma de los grupos es la de los pagos del rango.
''' </summary>
Public Class reportePagosConsolidado

    ''' <summary>
    ''' Indexed by month number minus one when Filtrar labels the month grouping, so mes_num 3 reads
    ''' index 2, "Marzo".
    ''' </summary>
    Private ReadOnly Meses() As String =
        {"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio",
         "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"}

    ''' <summary>
    ''' Position matters. Filtrar picks its SQL fragments by cboAgrupar.SelectedIndex: 0 is month
    ''' and payment form, 1 is payment form, 2 is community, and 3 or any later index is client.
    ''' Titulo uses the chosen text in lower case.
    ''' </summary>
    Private ReadOnly Agrupaciones() As String =
        {"Mes y forma de pago", "Forma de pago", "Comunidad", "Cliente"}

    ''' <summary>
    ''' The constructor only builds the controls; filter values, change handlers and the first query
    ''' all wait for Load.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    ''' <summary>
    ''' Builds every control in code for a 1000x620 client area. The buttons on the right, the grid
    ''' and the totals label are anchored so they follow resizing. The date pickers and combos get
    ''' no values or change handlers here, so nothing queries the database while the form is being
    ''' built.
    ''' </summary>
    Private Sub ConstruirInterfaz()
        Me.Text = "Reporte de pagos consolidados"
        Me.ClientSize = New Size(1000, 620)
        Me.StartPosition = FormStartPosition.CenterParent

        Me.Controls.Add(New Label With {.Text = "Del:", .Location = New Point(16, 17), .Size = New Size(34, 20)})
        dtpDesde = New DateTimePicker With {.Location = New Point(50, 14), .Size = New Size(110, 24), .Format = DateTimePickerFormat.Short}
        Me.Controls.Add(dtpDesde)
        Me.Controls.Add(New Label With {.Text = "al:", .Location = New Point(168, 17), .Size = New Size(24, 20)})
        dtpHasta = New DateTimePicker With {.Location = New Point(194, 14), .Size = New Size(110, 24), .Format = DateTimePickerFormat.Short}
        Me.Controls.Add(dtpHasta)

        Me.Controls.Add(New Label With {.Text = "Comunidad:", .Location = New Point(320, 17), .Size = New Size(76, 20)})
        cboComunidad = New ComboBox With {.Location = New Point(398, 14), .Size = New Size(170, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        Me.Controls.Add(cboComunidad)

        Me.Controls.Add(New Label With {.Text = "Agrupar por:", .Location = New Point(584, 17), .Size = New Size(82, 20)})
        cboAgrupar = New ComboBox With {.Location = New Point(668, 14), .Size = New Size(160, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        cboAgrupar.Items.AddRange(Agrupaciones)
        Me.Controls.Add(cboAgrupar)

        Dim btnImprimir As New Button With {.Text = "Imprimir", .Location = New Point(840, 11), .Size = New Size(72, 30),
                                            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' Printing goes through Imprimir, which refuses an empty grid. The Excel button below
        ' calls the export directly, with the same title and filter line.
        AddHandler btnImprimir.Click, Sub(s, e) Imprimir()
        Me.Controls.Add(btnImprimir)
        Dim btnExcel As New Button With {.Text = "Excel", .Location = New Point(916, 11), .Size = New Size(68, 30),
                                         .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' Filtro() reads the recibos and total fields, so the exported header carries whatever the
        ' last CalcularTotales left.
        AddHandler btnExcel.Click, Sub(s, e) ExportarRejilla.ACsv(Me, dgvPagos, Titulo(), Filtro())
        Me.Controls.Add(btnExcel)

        ' Read-only, with single full-row selection. Columns are generated from the DataTable each
        ' time Filtrar rebinds, so their formatting is applied in Filtrar and not here.
        dgvPagos = New DataGridView With {
            .Location = New Point(16, 52), .Size = New Size(968, 520),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Me.Controls.Add(dgvPagos)

        ' Bold line filled by CalcularTotales with the group count, the receipts and the amount.
        lblTotales = New Label With {
            .Location = New Point(16, 582), .Size = New Size(968, 24),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .Font = New Font(Me.Font, FontStyle.Bold)}
        Me.Controls.Add(lblTotales)
    End Sub

    ''' <summary>
    ''' Sets the defaults, loads the communities, then attaches the four change handlers and queries
    ''' once. Any change after that reruns Filtrar synchronously.
    ''' </summary>
    Private Sub reportePagosConsolidado_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Del primero del mes a hoy.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        dtpHasta.Value = Date.Today
        ' Must be set before Filtrar runs, because Filtrar exits while no grouping is selected.
        cboAgrupar.SelectedIndex = 0
        ' Loaded before the first Filtrar so that ComunidadElegida reads the "Todas" row (0), not
        ' an empty combo.
        CargarComunidades()

        ' Los manejadores van después de fijar los valores, para consultar una sola vez.
        AddHandler dtpDesde.ValueChanged, Sub(s, a) Filtrar()
        AddHandler dtpHasta.ValueChanged, Sub(s, a) Filtrar()
        AddHandler cboComunidad.SelectedIndexChanged, Sub(s, a) Filtrar()
        AddHandler cboAgrupar.SelectedIndexChanged, Sub(s, a) Filtrar()
        ' The only query made during Load, since the handlers attached just above did not see the
        ' defaults being set.
        Filtrar()
    End Sub

    ''' <summary>
    ''' DisplayMember and ValueMember are set before DataSource, so the combo shows descriptions and
    ''' SelectedValue yields ids. If the query fails, the combo stays empty, ComunidadElegida
    ''' returns 0 and the report runs without a community filter.
    ''' </summary>
    Private Sub CargarComunidades()
        Try
            ' Id 0 = "Todas", sin filtro de comunidad. Las de estatus NULL cuentan como activas.
            Dim comunidades = Datos.Consultar("SELECT id, descripcion FROM comunidad WHERE IFNULL(estatus, 1) = 1 ORDER BY descripcion", Nothing)
            ' The extra row comes from the query's own table, so it has the same columns.
            ' Inserting it at 0 puts it ahead of the alphabetical order.
            Dim todas = comunidades.NewRow()
            todas("id") = 0
            todas("descripcion") = "Todas"
            comunidades.Rows.InsertAt(todas, 0)
            cboComunidad.DisplayMember = "descripcion"
            cboComunidad.ValueMember = "id"
            cboComunidad.DataSource = comunidades
            ' Index 0 is the synthetic "Todas" row.
            cboComunidad.SelectedIndex = 0
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar comunidades: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' 0 means no community filter. This covers nothing selected, a DBNull value and the "Todas"
    ''' row. Any positive id adds the community condition in Filtrar.
    ''' </summary>
    Private Function ComunidadElegida() As Integer
        If cboComunidad.SelectedValue Is Nothing OrElse IsDBNull(cboComunidad.SelectedValue) Then Return 0
        Return Convert.ToInt32(cboComunidad.SelectedValue)
    End Function

    ''' <summary>
    ''' Rebuilds the whole query on every call. It takes three fragments (columns, GROUP BY, ORDER
    ''' BY) from the grouping, then adds the date range and an optional community. It rebinds the
    ''' grid, reformats the columns and recomputes the totals. Every grouping splits the same set of
    ''' payments, so the totals line does not change when only the grouping changes.
    ''' </summary>
    Private Sub Filtrar()
        ' SelectedIndex is -1 until Load picks a grouping.
        If cboAgrupar.SelectedIndex < 0 Then Exit Sub

        ' Columnas y agrupación según lo elegido; el resto de la consulta es la misma.
        Dim columnas, grupo, orden As String
        Select Case cboAgrupar.SelectedIndex
            ' Groups by year and month as well as by form, so a range spanning two months gives
            ' separate rows for each form. Sorting by anio and mes_num keeps them in calendar
            ' order, not in the alphabetical order of month names.
            Case 0
                columnas = "YEAR(p.fecha_pago) AS anio, MONTH(p.fecha_pago) AS mes_num, COALESCE(f.descripcion, '(sin forma)') AS Forma_de_pago"
                ' Grouping by f.id keeps every payment whose form has no match in one NULL group,
                ' which COALESCE labels "(sin forma)".
                grupo = "YEAR(p.fecha_pago), MONTH(p.fecha_pago), f.id, f.descripcion"
                orden = "anio, mes_num, Forma_de_pago"
            Case 1
                columnas = "COALESCE(f.descripcion, '(sin forma)') AS Forma_de_pago"
                grupo = "f.id, f.descripcion"
                ' Total is the alias defined in the shared SELECT below, so the largest form comes
                ' first.
                orden = "Total DESC"
            Case 2
                ' Payments whose client has no community, or whose client row is missing, fall
                ' into the NULL group labelled "(sin comunidad)".
                columnas = "COALESCE(com.descripcion, '(sin comunidad)') AS Comunidad"
                grupo = "com.id, com.descripcion"
                orden = "Comunidad"
            ' Handles index 3 and any later index.
            Case Else
                ' Grouping by p.cliente_id keeps two clients with the same name in separate rows;
                ' Clave shows that id.
                columnas = "p.cliente_id AS Clave, COALESCE(c.nombre, '(sin cliente)') AS Cliente, COALESCE(com.descripcion, '') AS Comunidad"
                grupo = "p.cliente_id, c.nombre, com.descripcion"
                orden = "Comunidad, Cliente"
        End Select

        ' Todos los pagos registrados en el rango, como los cuenta el resumen
        ' mensual: un recibo por renglón de pagos con fecha de pago.
        Dim sql = "SELECT " & columnas & ", COUNT(*) AS Recibos, COALESCE(SUM(p.cantidad), 0) AS Total " &
                  "  FROM pagos p " &
                  "  LEFT JOIN cliente c ON c.id = p.cliente_id " &
                  "  LEFT JOIN comunidad com ON com.id = c.id_comunidad " &
                  "  LEFT JOIN formapagos f ON f.id = p.forma_pago " &
                  " WHERE p.fecha_pago >= @desde AND p.fecha_pago < @hasta"
        ' The picker times are dropped and the upper bound is the next midnight with a strict
        ' less-than, so payments at any hour of the last day are included. For example, the 1st to
        ' the 15th becomes fecha_pago >= 1st 00:00 and < 16th 00:00. Rows with NULL fecha_pago
        ' fail both comparisons.
        Dim parametros = Datos.Parametros("@desde", dtpDesde.Value.Date, "@hasta", dtpHasta.Value.Date.AddDays(1))
        ' The condition tests the left-joined client, so payments with no matching client drop out
        ' whenever a community is chosen.
        If ComunidadElegida() > 0 Then
            sql &= " AND c.id_comunidad = @comunidad"
            parametros("@comunidad") = ComunidadElegida()
        End If
        ' grupo and orden come only from the fixed strings above; the user's dates and community
        ' travel as parameters.
        sql &= " GROUP BY " & grupo & " ORDER BY " & orden

        Try
            Dim tabla = Datos.Consultar(sql, parametros)
            ' Only the month grouping returns mes_num. A text column is added that joins the month
            ' name and the year, e.g. mes_num 3 gives "Marzo" followed by anio.
            If tabla.Columns.Contains("mes_num") Then
                tabla.Columns.Add("Mes", GetType(String))
                For Each fila As DataRow In tabla.Rows
                    fila("Mes") = Meses(Convert.ToInt32(fila("mes_num")) - 1) & " " & Convert.ToString(fila("anio"))
                Next
                ' Moves Mes to the front so its generated grid column is leftmost. anio and
                ' mes_num stay in the table and are hidden just below.
                tabla.Columns("Mes").SetOrdinal(0)
            End If
            ' Rebinding regenerates the columns, so the formatting below is reapplied every time.
            ' Each check uses Contains because the columns differ between groupings.
            dgvPagos.DataSource = tabla

            With dgvPagos
                If .Columns.Contains("anio") Then .Columns("anio").Visible = False
                If .Columns.Contains("mes_num") Then .Columns("mes_num").Visible = False
                If .Columns.Contains("Forma_de_pago") Then .Columns("Forma_de_pago").HeaderText = "Forma de pago"
                If .Columns.Contains("Total") Then
                    ' C2 formats with the current culture's currency symbol and separators.
                    .Columns("Total").DefaultCellStyle.Format = "C2"
                    .Columns("Total").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                If .Columns.Contains("Recibos") Then .Columns("Recibos").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End With
            ' The totals come from the DataTable, not from the grid cells.
            CalcularTotales(tabla)
        Catch ex As Exception
            ' On failure, the grid and the totals keep their previous values.
            MessageBox.Show(Me, "Error al filtrar: " & ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' recibos and total hold the sums from the last successful CalcularTotales. Filtro puts them
    ''' in the print and export header, so they match the grid on screen.
    ''' </summary>
    Private recibos As Integer = 0
    Private total As Decimal = 0

    ''' <summary>
    ''' Adds up the Recibos and Total columns over all groups. For example, groups of 2 receipts /
    ''' 550 and 1 receipt / 400 give "2 grupo(s) · 3 recibo(s) · Total" followed by 950 in currency
    ''' format.
    ''' </summary>
    Private Sub CalcularTotales(tabla As DataTable)
        ' Reset first so a new table is not added on top of the previous sums.
        recibos = 0
        total = 0
        For Each fila As DataRow In tabla.Rows
            recibos += Convert.ToInt32(fila("Recibos"))
            total += Convert.ToDecimal(fila("Total"))
        Next
        lblTotales.Text = $"{tabla.Rows.Count} grupo(s) · {recibos} recibo(s) · Total {total:C2}"
    End Sub

    ''' <summary>
    ''' Lower-cases the combo text, so "Forma de pago" becomes "... por forma de pago".
    ''' </summary>
    Private Function Titulo() As String
        Return "Reporte de pagos consolidados por " & cboAgrupar.Text.ToLower()
    End Function

    ' Los filtros y los totales van en el renglón de arriba de la impresión y del Excel.
    Private Function Filtro() As String
        ' Shows the dates as picked, not the exclusive next-day bound used in the query.
        Return $"Pagos del {dtpDesde.Value:dd/MM/yyyy} al {dtpHasta.Value:dd/MM/yyyy} · Comunidad: {cboComunidad.Text} · {recibos} recibo(s) · Total {total:C2}"
    End Function

    ''' <summary>
    ''' Refuses to print an empty grid. The Excel button has no such check.
    ''' </summary>
    Private Sub Imprimir()
        If dgvPagos.Rows.Count = 0 Then
            MessageBox.Show(Me, "No hay datos para imprimir.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ExportarRejilla.Imprimir(Me, dgvPagos, Titulo(), Filtro())
    End Sub

End Class
