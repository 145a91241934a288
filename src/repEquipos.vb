' Builds in code a filterable report of clients with their service package, debt status and
' customer equipment, shows it in a grid, and sends it to an Excel file or a print preview. On
' Load the filter combos are filled from the database, then Cargar turns the current combo and
' search values into WHERE conditions and parameters, runs one query and stores the table in
' resultados. That table is the shared state read by the grid formatting, the summary label, the
' export and the page printer. The cargando flag makes Cargar return at once while combos are
' being filled or reset, so resetting several filters ends in a single query.
Imports System.Drawing.Printing

Public Partial Class repEquipos

    ''' <summary>
    ''' Result of the last successful Cargar query; Resumir, Contar, the Excel export and the
    ''' printer all read it, and it stays Nothing until the first load succeeds, which is why they
    ''' check it first.
    ''' </summary>
    Private resultados As DataTable
    ''' <summary>
    ''' While True, Cargar returns at once; CargarFiltros, CargarModelos and btnLimpiar_Click set it
    ''' so the SelectedIndexChanged and TextChanged events raised by their own control updates don't
    ''' start queries midway.
    ''' </summary>
    Private cargando As Boolean = False

    Public Sub New()
        MyBase.New()
        ConstruirInterfaz()
    End Sub

#Region "Interfaz"

    ''' <summary>
    ''' Fixed-pixel layout for a 1060×640 client area; controls that should stretch are anchored
    ''' left and right (the grid also top and bottom), while the two filter buttons stay pinned to
    ''' the right edge.
    ''' </summary>
    Private Sub ConstruirInterfaz()
        Text = "Reporte de clientes y equipos"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1060, 640)
        MinimumSize = New Size(940, 560)

        ' --- Filtros ---------------------------------------------------------
        Dim filtros As New GroupBox() With {.Text = "Filtros",
            .Location = New Point(12, 8), .Size = New Size(1036, 104),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(filtros)

        ' Each call puts a caption 18 pixels above a DropDownList combo at the given position, so
        ' only listed values can be picked, and returns the combo for the field.
        cboComunidad = AgregarCombo(filtros, "Comunidad:", 14, 24, 180)
        cboEstatus = AgregarCombo(filtros, "Situación:", 208, 24, 150)
        cboPlan = AgregarCombo(filtros, "Paquete:", 372, 24, 200)
        cboFalta = AgregarCombo(filtros, "Qué le falta:", 586, 24, 200)

        cboMarca = AgregarCombo(filtros, "Marca:", 14, 66, 180)
        cboModelo = AgregarCombo(filtros, "Modelo:", 208, 66, 200)

        filtros.Controls.Add(New Label() With {.Text = "Buscar:",
            .Location = New Point(422, 70), .Size = New Size(56, 18)})
        txtBuscar = New TextBox() With {.Location = New Point(478, 66), .Size = New Size(200, 24)}
        ' Every keystroke in the search box reruns the query.
        AddHandler txtBuscar.TextChanged, Sub(sender, e) Cargar()
        filtros.Controls.Add(txtBuscar)

        Dim aviso As New Label() With {.Text = "Busca por nombre, IP o MAC.",
            .Location = New Point(686, 70), .Size = New Size(200, 18), .ForeColor = Color.DimGray}
        filtros.Controls.Add(aviso)

        Dim btnLimpiar As New Button() With {.Text = "Limpiar filtros",
            .Location = New Point(898, 22), .Size = New Size(124, 28),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnLimpiar.Click, AddressOf btnLimpiar_Click
        filtros.Controls.Add(btnLimpiar)

        Dim btnActualizar As New Button() With {.Text = "Actualizar",
            .Location = New Point(898, 62), .Size = New Size(124, 28),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnActualizar.Click, Sub(sender, e) Cargar()
        filtros.Controls.Add(btnActualizar)

        ' --- Tabla -----------------------------------------------------------
        dgv = New DataGridView() With {
            .Location = New Point(12, 122), .Size = New Size(1036, 434),
            .ReadOnly = True, .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        AddHandler dgv.CellFormatting, AddressOf dgv_CellFormatting
        AddHandler dgv.CellDoubleClick, AddressOf dgv_CellDoubleClick
        Controls.Add(dgv)

        lblResumen = New Label() With {
            .Location = New Point(12, 564), .Size = New Size(1036, 20),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(lblResumen)

        ' --- Botones y estado ------------------------------------------------
        CrearBoton("Exportar a Excel", 12, 588, 150, AddressOf btnExcel_Click)
        CrearBoton("Imprimir", 170, 588, 120, AddressOf btnImprimir_Click)

        lblEstado = New Label() With {
            .Location = New Point(300, 594), .Size = New Size(748, 34),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(lblEstado)

        documento = New PrintDocument()
        ' Resetting filaImpresion at the start of each print job makes every preview or print
        ' start from the first row; documento_PrintPage advances it across pages.
        AddHandler documento.BeginPrint, Sub(sender, e) filaImpresion = 0
        AddHandler documento.PrintPage, AddressOf documento_PrintPage

        ' Filters must be loaded before the first Cargar, because Cargar reads the selected values
        ' of those combos.
        AddHandler Load, Sub(sender, e)
                             MdiParent = MDIParent1
                             CargarFiltros()
                             Cargar()
                         End Sub
    End Sub

    Private Function AgregarCombo(contenedor As Control, etiqueta As String,
                                  x As Integer, y As Integer, ancho As Integer) As ComboBox
        contenedor.Controls.Add(New Label() With {.Text = etiqueta,
            .Location = New Point(x, y - 18), .Size = New Size(ancho, 16), .ForeColor = Color.DimGray})

        Dim combo As New ComboBox() With {.Location = New Point(x, y),
            .Size = New Size(ancho, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        contenedor.Controls.Add(combo)
        Return combo
    End Function

    Private Function CrearBoton(texto As String, x As Integer, y As Integer,
                                ancho As Integer, manejador As EventHandler) As Button
        Dim boton As New Button() With {.Text = texto, .Location = New Point(x, y),
            .Size = New Size(ancho, 28), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler boton.Click, manejador
        Controls.Add(boton)
        Return boton
    End Function

#End Region

#Region "Filtros"

    ''' <summary>
    ''' The SelectedIndexChanged handlers are attached only after the combos are populated, so
    ''' filling them starts no queries; if loading fails, the handlers are still attached and the
    ''' error is shown in lblEstado.
    ''' </summary>
    Private Sub CargarFiltros()
        cargando = True
        Try
            Using con = Datos.AbrirConexion()
                LlenarCombo(cboComunidad, Datos.Consultar(con,
                            "SELECT id, descripcion AS etiqueta FROM comunidad " &
                            "WHERE IFNULL(estatus,1) = 1 ORDER BY descripcion", Nothing),
                            "Todas las comunidades")
                LlenarCombo(cboPlan, CatalogoPlanes.ParaCombo(con, False, 0),
                            "Todos los paquetes")
                LlenarCombo(cboMarca, Datos.Consultar(con,
                            "SELECT id, nombre AS etiqueta FROM equipo_marca " &
                            "WHERE activo = 1 ORDER BY nombre", Nothing), "Todas las marcas")
            End Using

            ' Los clientes sin plan asignado saldran con "-1" en el combo.
            AjustarSinPlan()

            ' Cargar matches these exact strings in its Select Case, and DescribirFiltros matches
            ' "(no filtrar)", so renaming an item here means changing it there too.
            cboEstatus.Items.AddRange(New Object() {"Sólo activos", "Con pagos atrasados", "Todos"})
            cboEstatus.SelectedIndex = 0

            cboFalta.Items.AddRange(New Object() {"(no filtrar)", "Sin MAC", "Sin IP",
                "Sin modelo de equipo", "Sin equipo registrado", "Sin paquete asignado"})
            cboFalta.SelectedIndex = 0

            ' cboMarca is on its id 0 entry at this point, so cboModelo gets every active model.
            CargarModelos()
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los filtros: " & ex.Message, esError:=True)
        Finally
            cargando = False
        End Try

        AddHandler cboComunidad.SelectedIndexChanged, Sub(sender, e) Cargar()
        AddHandler cboEstatus.SelectedIndexChanged, Sub(sender, e) Cargar()
        AddHandler cboPlan.SelectedIndexChanged, Sub(sender, e) Cargar()
        AddHandler cboFalta.SelectedIndexChanged, Sub(sender, e) Cargar()
        AddHandler cboModelo.SelectedIndexChanged, Sub(sender, e) Cargar()
        ' Changing the brand first rebuilds the model list for that brand, then queries;
        ' CargarModelos holds cargando while rebinding cboModelo, so that combo's own index change
        ' runs no extra query.
        AddHandler cboMarca.SelectedIndexChanged, Sub(sender, e)
                                                      CargarModelos()
                                                      Cargar()
                                                  End Sub
    End Sub

    ' El codigo de "sin plan" era 0; reutilizamos ese valor como comodin,
    ' asi que a los clientes sin plan les cambiamos el ID a -1 para que
    ' no se les una con el comodin de "todos".
    Private Sub AjustarSinPlan()
        Dim tabla = TryCast(cboPlan.DataSource, DataTable)
        If tabla Is Nothing Then Exit Sub
        For Each fila As DataRow In tabla.Rows
            If Convert.ToInt32(fila("id")) = 0 AndAlso Convert.ToString(fila("etiqueta")).StartsWith("(sin plan") Then
                fila("id") = -1
                fila("etiqueta") = "(sin paquete asignado)"
            End If
        Next
        tabla.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Changes the given table by inserting an id 0 row at the top, so 0 always means "no filter"
    ''' to Valor and Cargar; the table needs an id column for that row.
    ''' </summary>
    Private Sub LlenarCombo(combo As ComboBox, tabla As DataTable, textoTodos As String)
        If Not tabla.Columns.Contains("etiqueta") Then tabla.Columns.Add("etiqueta", GetType(String))
        Dim todos = tabla.NewRow()
        todos("id") = 0
        todos("etiqueta") = textoTodos
        tabla.Rows.InsertAt(todos, 0)
        tabla.AcceptChanges()
        combo.DataSource = tabla
        combo.DisplayMember = "etiqueta"
        combo.ValueMember = "id"
        combo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Saves and restores cargando instead of clearing it, because CargarFiltros and
    ''' btnLimpiar_Click call this while already holding the flag; clearing it here would let their
    ''' remaining combo changes start queries.
    ''' </summary>
    Private Sub CargarModelos()
        Dim estado = cargando
        cargando = True
        Try
            Dim marcaId = Valor(cboMarca)
            Dim tabla As DataTable
            Using con = Datos.AbrirConexion()
                ' Brand 0 lists every active model; any other value lists only that brand's
                ' models, passed as a parameter.
                If marcaId = 0 Then
                    tabla = Datos.Consultar(con,
                        "SELECT id, nombre AS etiqueta FROM equipo_modelo WHERE activo = 1 ORDER BY nombre", Nothing)
                Else
                    tabla = Datos.Consultar(con,
                        "SELECT id, nombre AS etiqueta FROM equipo_modelo " &
                        "WHERE activo = 1 AND marca_id = @marca ORDER BY nombre",
                        Datos.Parametros("@marca", marcaId))
                End If
            End Using
            LlenarCombo(cboModelo, tabla, "Todos los modelos")
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los modelos: " & ex.Message, esError:=True)
        Finally
            cargando = estado
        End Try
    End Sub

    Private Function Valor(combo As ComboBox) As Integer
        If combo.SelectedValue Is Nothing OrElse combo.SelectedValue Is DBNull.Value Then Return 0
        Dim numero As Integer
        If Integer.TryParse(Convert.ToString(combo.SelectedValue), numero) Then Return numero
        Return 0
    End Function

    ''' <summary>
    ''' cboModelo is not reset directly: CargarModelos rebinds it and selects its first row. While
    ''' cargando is held, the combo events and the Clear raise no queries; the single Cargar at the
    ''' end runs after the flag is dropped.
    ''' </summary>
    Private Sub btnLimpiar_Click(sender As Object, e As EventArgs)
        cargando = True
        cboComunidad.SelectedIndex = 0
        cboPlan.SelectedIndex = 0
        cboMarca.SelectedIndex = 0
        cboEstatus.SelectedIndex = 0
        cboFalta.SelectedIndex = 0
        txtBuscar.Clear()
        CargarModelos()
        cargando = False
        Cargar()
    End Sub

#End Region

#Region "Consulta"

    ''' <summary>
    ''' Each filter becomes a SQL fragment using the aliases of the main query (c, com, p, eq, mo,
    ''' mk, d); the fragments are joined with AND and values travel only as named parameters. On any
    ''' error the previous resultados and grid stay as they were and the message goes to lblEstado.
    ''' </summary>
    Private Sub Cargar()
        If cargando Then Exit Sub

        Try
            Dim condiciones As New List(Of String)()
            Dim parametros As New Dictionary(Of String, Object)()

            Select Case Convert.ToString(cboEstatus.SelectedItem)
                Case "Sólo activos"
                    condiciones.Add("c.estatus = 1")
                Case "Con pagos atrasados"
                    condiciones.Add("c.estatus = 1")
                    condiciones.Add("COALESCE(d.periodos, 0) > 0")
                Case Else
                    ' Todos: se deja sin condición de estatus.
            End Select

            If Valor(cboComunidad) > 0 Then
                condiciones.Add("c.id_comunidad = @comunidad")
                parametros("@comunidad") = Valor(cboComunidad)
            End If

            ' Plan value 0 adds nothing, -1 (the adjusted no-plan entry) selects clients whose
            ' plan_id is NULL, and any positive id filters by that plan.
            Dim plan = Valor(cboPlan)
            If plan > 0 Then
                condiciones.Add("c.plan_id = @plan")
                parametros("@plan") = plan
            ElseIf plan = -1 Then
                condiciones.Add("c.plan_id IS NULL")
            End If

            If Valor(cboMarca) > 0 Then
                condiciones.Add("mo.marca_id = @marca")
                parametros("@marca") = Valor(cboMarca)
            End If
            If Valor(cboModelo) > 0 Then
                condiciones.Add("eq.modelo_id = @modelo")
                parametros("@modelo") = Valor(cboModelo)
            End If

            ' These conditions test the raw columns, not the COALESCE'd output, and the eq checks
            ' rely on the LEFT JOIN leaving eq columns NULL when no 'cpe_cliente' device matches.
            Select Case Convert.ToString(cboFalta.SelectedItem)
                Case "Sin MAC" : condiciones.Add("(c.mac IS NULL OR c.mac = '')")
                Case "Sin IP" : condiciones.Add("(c.ip IS NULL OR c.ip = '')")
                Case "Sin modelo de equipo" : condiciones.Add("eq.modelo_id IS NULL")
                Case "Sin equipo registrado" : condiciones.Add("eq.id IS NULL")
                Case "Sin paquete asignado" : condiciones.Add("c.plan_id IS NULL")
            End Select

            ' Trim plus surrounding % makes a substring search: typing " 10.0.5 " looks for
            ' '%10.0.5%' in name, IP or MAC, all three sharing one parameter.
            Dim buscado = txtBuscar.Text.Trim()
            If buscado <> "" Then
                condiciones.Add("(c.nombre LIKE @buscado OR c.ip LIKE @buscado OR c.mac LIKE @buscado)")
                parametros("@buscado") = "%" & buscado & "%"
            End If

            ' No conditions gives an empty string and the query runs without WHERE; two filters
            ' give, for example, " WHERE c.estatus = 1 AND c.id_comunidad = @comunidad".
            Dim where As String = If(condiciones.Count = 0, "", " WHERE " & String.Join(" AND ", condiciones))

            Using con = Datos.AbrirConexion()
                ' El adeudo es el de lo vencido antes del cargo del mes en curso.
                CatalogoEquipos.Asegurar(con)
                ' @cargoPeriodo is the cut-off for the d subquery: only unpaid charges (fecha_pago
                ' NULL) dated before it count, d.periodos being their number and d.adeudo their
                ' sum.
                parametros("@cargoPeriodo") = CorteAdeudo.FechaCargoDelMes(Date.Today)

                ' Situacion is decided in CASE order: estatus 2 gives "Por instalar", any other
                ' non-1 gives "Baja", then a value from Prorrogas.VenceSql shows the extension
                ' date plus any debt, otherwise the overdue count: 0 "Al corriente", 1 "Debe 1
                ' mes", 3 "Debe 3 meses". The WHERE text is appended right after the last join;
                ' rows come out most overdue first, then by community and name.
                resultados = Datos.Consultar(con,
                    "SELECT c.id AS Clave, c.nombre AS Cliente, COALESCE(com.descripcion,'') AS Comunidad," & vbCrLf &
                    "                            CASE" & vbCrLf &
                    "                              WHEN c.estatus = 2 THEN 'Por instalar'" & vbCrLf &
                    "                              WHEN c.estatus <> 1 THEN 'Baja'" & vbCrLf &
                    "                              WHEN " & Prorrogas.VenceSql("c", "id") & " IS NOT NULL" & vbCrLf &
                    "                                   THEN CONCAT('PRÓRROGA al '," & vbCrLf &
                    "                                          DATE_FORMAT(" & Prorrogas.VenceSql("c", "id") & ",'%d/%m')," & vbCrLf &
                    "                                          IF(COALESCE(d.periodos,0) > 0," & vbCrLf &
                    "                                             CONCAT(' · debe ', d.periodos), ''))" & vbCrLf &
                    "                              WHEN COALESCE(d.periodos, 0) = 0 THEN 'Al corriente'" & vbCrLf &
                    "                              WHEN COALESCE(d.periodos, 0) = 1 THEN 'Debe 1 mes'" & vbCrLf &
                    "                              ELSE CONCAT('Debe ', d.periodos, ' meses')" & vbCrLf &
                    "                            END AS Situacion," & vbCrLf &
                    "                            COALESCE(d.periodos, 0) AS Meses_atraso," & vbCrLf &
                    "                            COALESCE(d.adeudo, 0) AS Adeudo," & vbCrLf &
                    "                            COALESCE(p.nombre,'(sin paquete)') AS Paquete, c.cantidad AS Cobro," & vbCrLf &
                    "                            CONCAT(COALESCE(c.velocidad_bajada,'?'),'/',COALESCE(c.velocidad_subida,'?')) AS Velocidad," & vbCrLf &
                    "                            COALESCE(c.ip,'') AS IP, COALESCE(c.mac,'') AS MAC," & vbCrLf &
                    "                            COALESCE(mk.nombre,'') AS Marca, COALESCE(mo.nombre,'') AS Modelo," & vbCrLf &
                    "                            COALESCE(mo.banda,'') AS Banda, COALESCE(eq.firmware,'') AS Firmware" & vbCrLf &
                    "                       FROM cliente c" & vbCrLf &
                    "                       LEFT JOIN comunidad com ON com.id = c.id_comunidad" & vbCrLf &
                    "                       LEFT JOIN plan_servicio p ON p.id = c.plan_id" & vbCrLf &
                    "                       LEFT JOIN comunidad_dispositivo eq ON eq.cliente_id = c.id AND eq.rol = 'cpe_cliente'" & vbCrLf &
                    "                       LEFT JOIN equipo_modelo mo ON mo.id = eq.modelo_id" & vbCrLf &
                    "                       LEFT JOIN equipo_marca mk ON mk.id = mo.marca_id" & vbCrLf &
                    "                       LEFT JOIN (SELECT cliente_id, COUNT(*) AS periodos, COALESCE(SUM(cantidad),0) AS adeudo" & vbCrLf &
                    "                                    FROM pagos" & vbCrLf &
                    "                                   WHERE fecha_pago IS NULL AND fecha_cargo < @cargoPeriodo" & vbCrLf &
                    "                                GROUP BY cliente_id) d ON d.cliente_id = c.id" &
                    where & " ORDER BY COALESCE(d.periodos,0) DESC, com.descripcion, c.nombre",
                    parametros)
            End Using

            ' Grid columns are generated from the result table, so ConfigurarColumnas must run
            ' after binding; the empty message clears any earlier error.
            dgv.DataSource = resultados
            ConfigurarColumnas()
            Resumir()
            MostrarEstado("", esError:=False)
        Catch ex As Exception
            MostrarEstado("No se pudo cargar el reporte: " & ex.Message, esError:=True)
        End Try
    End Sub

    ''' <summary>
    ''' FillWeight values are relative shares of the width under Fill mode (Cliente at 140 gets
    ''' about 3.7 times Clave's 38); columns are found by the query's aliases and the Contains
    ''' checks skip absent ones. "C2" shows Adeudo and Cobro as currency with two decimals in the
    ''' current culture.
    ''' </summary>
    Private Sub ConfigurarColumnas()
        If dgv.Columns.Contains("Clave") Then dgv.Columns("Clave").FillWeight = 38
        If dgv.Columns.Contains("Cliente") Then dgv.Columns("Cliente").FillWeight = 140
        If dgv.Columns.Contains("Comunidad") Then dgv.Columns("Comunidad").FillWeight = 82
        If dgv.Columns.Contains("Situacion") Then
            dgv.Columns("Situacion").HeaderText = "Situación"
            dgv.Columns("Situacion").FillWeight = 85
        End If
        ' El numero de meses atrasados va aparte, sólo para colorear.
        If dgv.Columns.Contains("Meses_atraso") Then dgv.Columns("Meses_atraso").Visible = False
        If dgv.Columns.Contains("Adeudo") Then
            dgv.Columns("Adeudo").HeaderText = "Adeudo"
            dgv.Columns("Adeudo").FillWeight = 60
            dgv.Columns("Adeudo").DefaultCellStyle.Format = "C2"
        End If
        If dgv.Columns.Contains("Paquete") Then dgv.Columns("Paquete").FillWeight = 76
        If dgv.Columns.Contains("Cobro") Then
            dgv.Columns("Cobro").FillWeight = 55
            dgv.Columns("Cobro").DefaultCellStyle.Format = "C2"
        End If
        If dgv.Columns.Contains("Velocidad") Then dgv.Columns("Velocidad").FillWeight = 65
        If dgv.Columns.Contains("IP") Then dgv.Columns("IP").FillWeight = 85
        If dgv.Columns.Contains("MAC") Then dgv.Columns("MAC").FillWeight = 110
        If dgv.Columns.Contains("Marca") Then dgv.Columns("Marca").FillWeight = 65
        If dgv.Columns.Contains("Modelo") Then dgv.Columns("Modelo").FillWeight = 110
        If dgv.Columns.Contains("Banda") Then dgv.Columns("Banda").FillWeight = 48
        If dgv.Columns.Contains("Firmware") Then dgv.Columns("Firmware").FillWeight = 66
    End Sub

    ''' <summary>
    ''' The client count is the number of rows; the overdue count and its total debt are
    ''' deduplicated by Clave through the HashSet, so a client on several rows (one per matching
    ''' device) is added once. Example: two rows for Clave 15 with Adeudo 300 each add 1 client and
    ''' 300.
    ''' </summary>
    Private Sub Resumir()
        If resultados Is Nothing Then Exit Sub

        ' The compared values are the defaults the query's COALESCE writes: '' for missing MAC, IP
        ' and model, '(sin paquete)' for no plan.
        Dim sinMac = Contar("MAC", "")
        Dim sinIp = Contar("IP", "")
        Dim sinModelo = Contar("Modelo", "")
        Dim sinPlan = Contar("Paquete", "(sin paquete)")
        Dim atrasados As Integer = 0
        Dim adeudoAtrasados As Decimal = 0
        Dim vistos As New HashSet(Of String)()
        If resultados.Columns.Contains("Meses_atraso") Then
            For Each fila As DataRow In resultados.Rows
                If Convert.ToInt32(fila("Meses_atraso")) > 0 AndAlso vistos.Add(Convert.ToString(fila("Clave"))) Then
                    atrasados += 1
                    adeudoAtrasados += Convert.ToDecimal(fila("Adeudo"))
                End If
            Next
        End If

        lblResumen.Text = $"{resultados.Rows.Count} cliente(s) · {atrasados} con pagos atrasados ({adeudoAtrasados:C2}) · " &
                          $"{sinMac} sin MAC (no se les puede cortar) · {sinIp} sin IP · " &
                          $"{sinModelo} sin modelo de equipo · {sinPlan} sin paquete"
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive string match over all rows; a missing column or no result gives 0.
    ''' </summary>
    Private Function Contar(columna As String, valor As String) As Integer
        If resultados Is Nothing OrElse Not resultados.Columns.Contains(columna) Then Return 0
        Dim total As Integer = 0
        For Each fila As DataRow In resultados.Rows
            If Convert.ToString(fila(columna)) = valor Then total += 1
        Next
        Return total
    End Function

#End Region

#Region "Tabla"

    ''' <summary>
    ''' Situacion and Adeudo are colored by the hidden Meses_atraso of the bound row: 3 or more
    ''' months MistyRose with Firebrick text, 1 or 2 months PapayaWhip, 0 left as is.
    ''' </summary>
    Private Sub dgv_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= dgv.Rows.Count Then Exit Sub
        Dim columna = dgv.Columns(e.ColumnIndex).Name

        If columna = "Situacion" OrElse columna = "Adeudo" Then
            Dim fila = TryCast(dgv.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If fila Is Nothing OrElse Not fila.Row.Table.Columns.Contains("Meses_atraso") Then Exit Sub
            Dim meses = Convert.ToInt32(fila.Row("Meses_atraso"))
            If meses >= 3 Then
                e.CellStyle.BackColor = Color.MistyRose
                e.CellStyle.ForeColor = Color.Firebrick
            ElseIf meses > 0 Then
                e.CellStyle.BackColor = Color.PapayaWhip
            End If
        ElseIf columna = "MAC" OrElse columna = "IP" OrElse columna = "Modelo" OrElse columna = "Marca" Then
            If Convert.ToString(e.Value) = "" Then
                e.CellStyle.BackColor = If(columna = "MAC", Color.MistyRose, Color.LightGoldenrodYellow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Header double-clicks (row -1) are ignored; the row's Clave is stored in variables.idcliente
    ''' before a new modClientes is created and shown as a child of MDIParent1.
    ''' </summary>
    Private Sub dgv_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        Dim fila = TryCast(dgv.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If fila Is Nothing Then Exit Sub
        Try
            variables.idcliente = Convert.ToString(fila.Row("Clave"))
            Dim form = New modClientes() With {.MdiParent = MDIParent1}
            form.Show()
            form.BringToFront()
        Catch ex As Exception
            MostrarEstado("No se pudo abrir la ficha del cliente: " & ex.Message, esError:=True)
        End Try
    End Sub

#End Region

#Region "Salidas"

    ''' <summary>
    ''' Exports resultados rather than the grid, so every query column is written, including the
    ''' hidden Meses_atraso, in query order regardless of any grid sorting.
    ''' </summary>
    Private Sub btnExcel_Click(sender As Object, e As EventArgs)
        If resultados Is Nothing OrElse resultados.Rows.Count = 0 Then
            MostrarEstado("No hay nada que exportar con estos filtros.", esError:=True)
            Exit Sub
        End If
        Try
            Using dialogo As New SaveFileDialog()
                dialogo.Filter = "Libro de Excel (*.xlsx)|*.xlsx"
                ' The default name carries year, month, day, hour and minute, so repeated exports
                ' don't propose the same file within different minutes.
                dialogo.FileName = $"Clientes_y_equipos_{Date.Now:yyyyMMdd_HHmm}.xlsx"
                If dialogo.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                Using wb As New ClosedXML.Excel.XLWorkbook()
                    Dim hoja = wb.Worksheets.Add("Clientes y equipos")
                    ' Row 1 holds column names and data starts at row 2, because ClosedXML cells
                    ' are 1-based. Every value goes through Convert.ToString, so amounts and
                    ' counts are written as text.
                    For c = 0 To resultados.Columns.Count - 1
                        hoja.Cell(1, c + 1).Value = resultados.Columns(c).ColumnName
                    Next
                    hoja.Row(1).Style.Font.Bold = True
                    For f = 0 To resultados.Rows.Count - 1
                        For c = 0 To resultados.Columns.Count - 1
                            hoja.Cell(f + 2, c + 1).Value = Convert.ToString(resultados.Rows(f)(c))
                        Next
                    Next
                    hoja.Columns().AdjustToContents()
                    wb.SaveAs(dialogo.FileName)
                End Using
                MostrarEstado($"Exportado a {dialogo.FileName}", esError:=False)
            End Using
        Catch ex As Exception
            MostrarEstado("No se pudo exportar: " & ex.Message, esError:=True)
        End Try
    End Sub

    ''' <summary>
    ''' The preview renders through documento_PrintPage, and BeginPrint resets filaImpresion each
    ''' time the preview builds its pages.
    ''' </summary>
    Private Sub btnImprimir_Click(sender As Object, e As EventArgs)
        If resultados Is Nothing OrElse resultados.Rows.Count = 0 Then
            MostrarEstado("No hay nada que imprimir con estos filtros.", esError:=True)
            Exit Sub
        End If
        Using preview As New PrintPreviewDialog()
            preview.Document = documento
            preview.WindowState = FormWindowState.Maximized
            preview.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Index of the next resultados row to print; it persists between PrintPage calls so each page
    ''' continues where the previous one stopped.
    ''' </summary>
    Private filaImpresion As Integer

    ''' <summary>
    ''' Each page gets the title with the current filters and the column headers, then rows 15 units
    ''' apart until the next row would pass MarginBounds.Bottom, when HasMorePages asks for another
    ''' page. Example: with margins from 100 to 1000, rows start at 146 and page one holds 56 rows
    ''' (146 + 15·56 + 15 = 1001 &gt; 1000).
    ''' </summary>
    Private Sub documento_PrintPage(sender As Object, e As PrintPageEventArgs)
        Using cuerpo As New Font("Arial", 8), titulo As New Font("Arial", 12, FontStyle.Bold),
              encabezado As New Font("Arial", 8, FontStyle.Bold)

        Dim columnas = New String() {"Cliente", "Comunidad", "Situacion", "Paquete",
            "IP", "MAC", "Marca", "Modelo"}
        ' Widths in the same order as columnas, 810 in total; each cell is clipped to its width
        ' minus 4 and one text line high.
        Dim anchos = New Integer() {165, 90, 85, 75, 90, 115, 62, 128}

        Dim x0 As Integer = e.MarginBounds.Left
        Dim y As Integer = e.MarginBounds.Top
        e.Graphics.DrawString($"Clientes y equipos — {DescribirFiltros()}", titulo, Brushes.Black, x0, y)
        y += 28

        Dim x As Integer = x0
        For i = 0 To columnas.Length - 1
            Dim texto = If(columnas(i) = "Situacion", "Situación", columnas(i))
            e.Graphics.DrawString(texto, encabezado, Brushes.Black, x, y)
            x += anchos(i)
        Next
        y += 18
        ' The rule under the headers runs from x0 to the x left after the header loop, i.e. the
        ' full 810 width.
        e.Graphics.DrawLine(Pens.Gray, x0, y - 2, x, y - 2)

        While filaImpresion < resultados.Rows.Count
            x = x0
            For i = 0 To columnas.Length - 1
                Dim texto = Convert.ToString(resultados.Rows(filaImpresion)(columnas(i)))
                e.Graphics.DrawString(texto, cuerpo, Brushes.Black,
                    New RectangleF(x, y, anchos(i) - 4, 14))
                x += anchos(i)
            Next
            y += 15
            filaImpresion += 1
            If y + 15 > e.MarginBounds.Bottom Then
                e.HasMorePages = True
                Exit Sub
            End If
        End While

        ' The footer with the count and print time appears only on the page where the last row was
        ' drawn.
        e.Graphics.DrawString($"{resultados.Rows.Count} cliente(s) · impreso {Date.Now:dd/MM/yyyy HH:mm}",
                              cuerpo, Brushes.Gray, x0, y + 10)
        e.HasMorePages = False
        End Using
    End Sub

    ''' <summary>
    ''' Plan uses &lt;&gt; 0 so the "(sin paquete asignado)" choice (-1) is also named; the status
    ''' item is always the first part.
    ''' </summary>
    Private Function DescribirFiltros() As String
        Dim partes As New List(Of String) From {Convert.ToString(cboEstatus.SelectedItem)}
        If Valor(cboComunidad) > 0 Then partes.Add(cboComunidad.Text)
        If Valor(cboPlan) <> 0 Then partes.Add(cboPlan.Text)
        If Valor(cboMarca) > 0 Then partes.Add(cboMarca.Text)
        If Valor(cboModelo) > 0 Then partes.Add(cboModelo.Text)
        If Convert.ToString(cboFalta.SelectedItem) <> "(no filtrar)" Then partes.Add(Convert.ToString(cboFalta.SelectedItem))
        If txtBuscar.Text.Trim() <> "" Then partes.Add($"que digan '{txtBuscar.Text.Trim()}'")
        Return String.Join(" · ", partes)
    End Function

    ''' <summary>
    ''' Red for errors, green otherwise; an empty message clears the label.
    ''' </summary>
    Private Sub MostrarEstado(mensaje As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

#End Region

End Class
