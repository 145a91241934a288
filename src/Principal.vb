' Lists internet-service customers in a filterable grid and opens the per-customer forms
' (payments, edits, orders, reports, diagnostics, extension, installation close-out) for the
' selected row. CargarClientes builds one SQL statement from a fixed base and optional column/join
' fragments that are added only when consumption, network-state or monitoring tables/views exist.
' Search text, the community combo and the "Mostrar" radio buttons all end in CargarClientes, and
' the route grid (DataGridView4) follows the community of the list or of the selected row. The
' three flags _inicializando, _sincronizando and _busquedaDinamicaActiva decide which control
' events may reload. They keep programmatic changes from triggering a second, conflicting reload.
Imports MySql.Data.MySqlClient
Imports System.Text.RegularExpressions

Public Class Principal

    ''' <summary>
    ''' Connection string for the queries this form runs directly through MySqlConnection; the other
    ''' queries go through Datos.
    ''' </summary>
    Dim cadenaConexion As String = variables.CadenaConexion()
    ''' <summary>
    ''' Result of the last CargarClientes call; it is the grid's DataSource and its row count is
    ''' shown in TextBox2.
    ''' </summary>
    Dim clientes As New DataTable()
    ''' <summary>
    ''' True for the whole of Principal_Load, so TextChanged, CheckedChanged and combo events raised
    ''' while controls are built and filled do not reload the list.
    ''' </summary>
    Private _inicializando As Boolean = False
    ''' <summary>
    ''' Set around programmatic changes to ComboBox1 (ReiniciarFiltros,
    ''' SincronizarComunidadConFilaActual) so the change handlers skip the reload they would
    ''' otherwise start.
    ''' </summary>
    Private _sincronizando As Boolean = False

    ''' <summary>
    ''' True while a text search of 4 or more characters (or one forced with Enter) spans all
    ''' communities; then the grid's selection drives the combo and the routes instead of the combo
    ''' driving the list.
    ''' </summary>
    Private _busquedaDinamicaActiva As Boolean = False

    ''' <summary>
    ''' Options of the "Mostrar" group built in ConstruirFiltroTronkales; CargarClientes also copes
    ''' with them being Nothing.
    ''' </summary>
    Private rbQuePagan, rbTronkales, rbTodos, rbBajas As RadioButton
    ''' <summary>
    ''' Created in ConstruirBotonProrroga; included in the centred button row.
    ''' </summary>
    Private btnProrroga As Button
    ''' <summary>
    ''' Kept apart from the centred button row; ActualizarBotonInstalacion toggles its visibility on
    ''' each selection change.
    ''' </summary>
    Private btnCerrarInstalacion As Button

    ' Botón de caja general; se crea desde código para no tocar el diseñador.
    Private btnCaja As Button
    ''' <summary>
    ''' Accepts only letters, digits, dots, hyphens and colons, so spaces and shell characters never
    ''' reach the cmd.exe ping command line.
    ''' </summary>
    Private Shared ReadOnly RegexIpOHost As New Regex("^[A-Za-z0-9\.\-:]+$")

    Private Sub Principal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Raised before anything else so that no handler reacts to the combo, text box or radio
        ' buttons being set up below.
        _inicializando = True

        ' Marca de layout propio del formulario.
        Me.Tag = "layout-propio"

        TabControl1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        Me.MdiParent = MDIParent1
        Me.WindowState = FormWindowState.Maximized
        ' The extra controls must exist before CargarClientes, because the query reads the state
        ' of the radio buttons they create.
        ConfigurarDataGrids()
        ConstruirFiltroTronkales()
        ConstruirBotonProrroga()
        ConstruirBotonCaja()
        ConstruirCierreDeInstalacion()

        ' Botón «Cerrar instalación»: aparece si el cliente está pendiente de
        ' instalar (estatus 2).
        AddHandler DataGridView1.SelectionChanged, AddressOf ActualizarBotonInstalacion

        CargarComboComunidad()
        ' Empty community with limitarPorComunidad True applies no community filter, so the first
        ' load shows every customer allowed by the default "Los que pagan" filter.
        CargarClientes("", "", True)
        ' Pestaña «Clientes Soluciones»: la columna 0 (idcliente) es la que leen Button6 y el doble clic.
        Try
            ' Second tab; column 0 must stay idcliente because Button6 and the double-click read
            ' it by index.
            DataGridView2.DataSource = Datos.Consultar("SELECT idcliente, nombre, telefono, celular, ciudad FROM clientesn ORDER BY nombre")
        Catch ex As Exception
            MsgBox("Error al cargar clientes de Soluciones: " & ex.Message)
        End Try

        ' Cleared only after both grids and the combo are filled; from here on, user changes to
        ' the controls reload the list.
        _inicializando = False

        ' Ocultar pestañas/menús según los permisos del usuario.
        MenuPorPermisos.Aplicar(Me)
        ' Tema visual.
        TemaVisual.AplicarTema(Me)

        ' Coloca los botones de acción y ajusta el tamaño de las tablas.
        CentrarBotonesDeAccion()

        ' Al cambiar el tamaño de la pestaña, recentrar los botones.
        AddHandler TabPage1.Resize, AddressOf CentrarBotonesDeAccion
    End Sub

    ''' <summary>
    ''' Recoloca los botones de acción de la pestaña 1 centrados en una sola
    ''' fila al pie de la pestaña y ajusta las tablas al espacio que queda.
    ''' </summary>
    Private Sub CentrarBotonesDeAccion()
        ' Fixed left-to-right order of the action row; buttons that are Nothing or hidden are
        ' dropped, so the row closes up around them. Because only currently visible buttons count,
        ' the method runs last in Load and again on every TabPage1 resize.
        Dim botones = New Button() {Button2, Button1, Button4, Button3, Button5,
                                    Button7, Button13, btnProrroga, btnCaja} _
            .Where(Function(b) b IsNot Nothing AndAlso b.Visible) _
            .ToList()
        ' With no visible button there is no row to place, and the grid is left at its size.
        If botones.Count = 0 Then Exit Sub

        ' The gap is shared space minus an 8 px margin on each side, split across the gaps and
        ' kept between 2 and 14 px. Example: four 122 px buttons on a 1000 px tab give leftover
        ' 1000-16-488=496, 496\3=165, so the gap caps at 14. On a 510 px tab the leftover is 6 and
        ' the gap drops to 2.
        Dim anchoTotal As Integer = botones.Sum(Function(b) b.Width)
        Dim separacion As Integer = 14
        If botones.Count > 1 Then
            Dim sobrante As Integer = TabPage1.ClientSize.Width - 16 - anchoTotal
            ' Integer division; a negative leftover (buttons wider than the tab) also ends at the
            ' 2 px floor, and the row then overflows to the right.
            separacion = Math.Max(2, Math.Min(14, sobrante \ (botones.Count - 1)))
        End If
        Dim anchoFila As Integer = anchoTotal + separacion * (botones.Count - 1)
        ' Centres the row and never starts it closer than 8 px to the left edge. Continuing the
        ' 1000 px example: row width 488+3*14=530, x=(1000-530)\2=235.
        Dim x As Integer = Math.Max(8, (TabPage1.ClientSize.Width - anchoFila) \ 2)
        Dim altoMax As Integer = botones.Max(Function(b) b.Height)
        ' Row sits 14 px above the bottom edge, measured from the tallest button, but never higher
        ' than 8 px from the top.
        Dim y As Integer = Math.Max(8, TabPage1.ClientSize.Height - altoMax - 14)

        For Each b In botones
            b.Location = New Point(x, y)
            x += b.Width + separacion
        Next

        ' La tabla de clientes llega hasta el tope de los botones.
        EstirarTabla(y)
    End Sub

    ''' <summary>
    ''' Ajusta las tablas al ancho de su pestaña. La tabla de clientes crece en
    ''' alto hasta el tope de botones indicado.
    ''' </summary>
    Private Sub EstirarTabla(ByVal topeDeBotones As Integer)
        ' Tabla de clientes: ancho = hasta el borde derecho de la pestaña.
        If DataGridView1 IsNot Nothing Then
            ' Leaves a 10 px gap above the buttons; heights of 120 px or less are ignored so a
            ' very small window does not collapse the grid.
            Dim nuevoAltoT1 = topeDeBotones - 10 - DataGridView1.Top
            If nuevoAltoT1 > 120 Then DataGridView1.Height = nuevoAltoT1
            ' Right margin of 12 px; widths of 400 px or less are ignored for the same reason.
            Dim nuevoAnchoT1 = TabPage1.ClientSize.Width - DataGridView1.Left - 12
            If nuevoAnchoT1 > 400 Then DataGridView1.Width = nuevoAnchoT1
        End If

        ' Segunda tabla (clientes soluciones): ancho y alto propios; se dejan
        ' 60 px abajo para el botón de la pestaña.
        If DataGridView2 IsNot Nothing AndAlso TabPage2 IsNot Nothing Then
            ' Same margins for the second tab, which has no centred row, so its height comes from
            ' the tab itself.
            Dim nuevoAnchoT2 = TabPage2.ClientSize.Width - DataGridView2.Left - 12
            If nuevoAnchoT2 > 400 Then DataGridView2.Width = nuevoAnchoT2
            Dim nuevoAltoT2 = TabPage2.ClientSize.Height - DataGridView2.Top - 60
            If nuevoAltoT2 > 120 Then DataGridView2.Height = nuevoAltoT2
        End If
    End Sub

    ' Botón «Cerrar instalación del cliente»; queda oculto hasta que el cliente
    ' seleccionado está pendiente de instalar (estatus 2).
    Private Sub ConstruirCierreDeInstalacion()
        ' Fixed position near the top of the tab, outside the bottom button row; it starts hidden
        ' until a row with estatus 2 is selected.
        btnCerrarInstalacion = New Button() With {
            .Text = "Cerrar instalación del cliente",
            .Location = New Point(725, 14),
            .Size = New Size(200, 26),
            .Visible = False,
            .ForeColor = Color.FromArgb(20, 70, 140)
        }
        AddHandler btnCerrarInstalacion.Click, AddressOf btnCerrarInstalacion_Click
        TabPage1.Controls.Add(btnCerrarInstalacion)
        btnCerrarInstalacion.BringToFront()
    End Sub

    ' Muestra el botón solo si el cliente seleccionado está pendiente de instalar.
    Private Sub ActualizarBotonInstalacion()
        If btnCerrarInstalacion IsNot Nothing Then
            ' Hooked to DataGridView1.SelectionChanged in Load, so the button follows every row
            ' change, including the automatic first-row selection after each reload.
            btnCerrarInstalacion.Visible = (EstatusDeLaFilaActual() = 2)
        End If
    End Sub

    ' Estatus de la fila seleccionada, leído de la vista (0 si no hay o no existe).
    Private Function EstatusDeLaFilaActual() As Integer
        ' Reads the bound DataRow rather than the cell because the estatus column is hidden in the
        ' grid.
        If DataGridView1.CurrentRow Is Nothing Then Return 0
        Dim rv = TryCast(DataGridView1.CurrentRow.DataBoundItem, DataRowView)
        ' Any missing piece gives 0, which no caller treats as "pending installation".
        If rv Is Nothing OrElse Not rv.Row.Table.Columns.Contains("estatus") OrElse rv.Row.IsNull("estatus") Then Return 0
        Return Convert.ToInt32(rv.Row("estatus"))
    End Function

    Private Sub btnCerrarInstalacion_Click(sender As Object, e As EventArgs)
        ' Stops when no row is selected or when Sesion.BloqueadoPorSoloConsulta reports the action
        ' as blocked for this session.
        If DataGridView1.CurrentRow Is Nothing OrElse Sesion.BloqueadoPorSoloConsulta(Me, "cerrar instalaciones") Then Return
        ' Column 0 is the customer key; GetCellValue returns 0 for an empty cell, which the next
        ' check rejects.
        Dim idCliente = GetCellValue(Of Integer)(DataGridView1.CurrentRow, 0)
        If idCliente <= 0 Then Return

        ' Ventana de cierre de instalación del cliente.
        Using f = CierreInstalacion.ParaCliente(idCliente)
            ' Only a dialog closed with OK refreshes the list; Cancel leaves the grid as it is.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        ' Reloads limited to the combo's community, which drops any text search, so the customer's
        ' new status shows.
        CargarClientes("", ComboBox1.Text, True)
    End Sub

    ' Caja general sin un cliente particular.
    Private Sub ConstruirBotonCaja()
        btnCaja = New Button() With {
            .Text = "Caja (sin cliente)",
            .Tag = "cajaGeneral",
            .Location = New Point(1156, 533),
            .Size = New Size(122, 42)
        }
        AddHandler btnCaja.Click, AddressOf AbrirCaja
        TabPage1.Controls.Add(btnCaja)
        btnCaja.BringToFront()
    End Sub

    Private Sub AbrirCaja()
        ' The permission key matches the button's Tag "cajaGeneral".
        If Not Sesion.PuedeAbrir("cajaGeneral") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: cajaGeneral", "Caja", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' This form closes before the cash form opens, so the grid state is not kept.
        Me.Close()
        Sesion.AbrirFormularioConPermiso("cajaGeneral", New CajaGeneral(), MDIParent1)
    End Sub

    ' Botón «Prórroga...»: para dejar a un cliente protegido del corte por un
    ' tiempo determinado (se crea por código, sin tocar el diseñador).
    Private Sub ConstruirBotonProrroga()
        btnProrroga = New Button() With {
            .Text = "Prórroga…",
            .Tag = "prorrogaPago",
            .Location = New Point(1028, 533),
            .Size = New Size(122, 42)
        }
        AddHandler btnProrroga.Click, AddressOf DarProrroga
        TabPage1.Controls.Add(btnProrroga)
        btnProrroga.BringToFront()
    End Sub

    Private Sub DarProrroga()
        ' A row is required first, so the permission message appears only once a customer is
        ' chosen.
        If DataGridView1.CurrentRow Is Nothing Then
            MessageBox.Show(Me, "Selecciona al cliente al que le vas a dar la prórroga.", "Prórroga", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If Not Sesion.PuedeAbrir("prorrogaPago") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: prorrogaPago", "Prórroga", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim idCliente = GetCellValue(Of Integer)(DataGridView1.CurrentRow, 0)
        ' A missing or empty key yields 0 and the dialog is not opened.
        If idCliente <= 0 Then Return
        Dim nombre = GetCellValue(Of String)(DataGridView1.CurrentRow, "Nombre")

        Using f As New prorrogaDialogo(idCliente, nombre)
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
            ' f.Vence is read while the dialog is still inside Using, before it is disposed.
            MessageBox.Show(Me, $"{nombre} queda protegido del corte hasta el {f.Vence:dd/MM/yyyy}.", "Prórroga concedida", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    ' Filtro de quién se muestra (los que pagan / tronkales / todos / dados de
    ' baja); se crea por código, sin tocar el diseñador.
    Private Sub ConstruirFiltroTronkales()
        ' Built in code next to the search controls; the four options share one GroupBox so only
        ' one can be checked.
        Dim grupo = New GroupBox() With {
            .Text = "Mostrar",
            .Location = New Point(479, 107),
            .Size = New Size(372, 40)
        }
        ' x offsets place the four options side by side inside the 372 px group; only "Los que
        ' pagan" starts checked, which matches the default branch in CargarClientes.
        rbQuePagan = OpcionDeQuienSeMuestra("Los que pagan", 6, True)
        rbTronkales = OpcionDeQuienSeMuestra("Tronkales", 112, False)
        rbTodos = OpcionDeQuienSeMuestra("Todos", 196, False)
        rbBajas = OpcionDeQuienSeMuestra("Dados de baja", 258, False)
        grupo.Controls.Add(rbQuePagan)
        grupo.Controls.Add(rbTronkales)
        grupo.Controls.Add(rbTodos)
        grupo.Controls.Add(rbBajas)
        TabPage1.Controls.Add(grupo)
        grupo.BringToFront()
        ' Si el grupo invade la tabla de rutas, se corre a la izquierda.
        If DataGridView4 IsNot Nothing AndAlso grupo.Right > DataGridView4.Left - 6 Then
            ' Keeps a 6 px gap from the route grid and never goes past the tab's left edge.
            ' Example: Left 479 and width 372 give Right 851; with DataGridView4.Left 800, 851 >
            ' 794 so Left becomes 794-372=422.
            grupo.Left = Math.Max(0, DataGridView4.Left - 6 - grupo.Width)
        End If
    End Sub

    Private Function OpcionDeQuienSeMuestra(texto As String, x As Integer, marcada As Boolean) As RadioButton
        ' Each option gets its own reload handler instead of a shared designer handler.
        Dim rb = New RadioButton() With {.Text = texto, .Location = New Point(x, 15), .AutoSize = True, .Checked = marcada}
        AddHandler rb.CheckedChanged, Sub(remitente, argumentos)
                                          ' CheckedChanged fires for the option being unchecked
                                          ' and for the one being checked; reacting only to the
                                          ' checked one gives one reload per switch.
                                          If _inicializando OrElse _sincronizando OrElse Not CType(remitente, RadioButton).Checked Then Return
                                          Dim txt = TextBox1.Text.Trim()
                                          ' During a global text search the new filter is applied
                                          ' to that search; otherwise the list reloads for the
                                          ' combo's community with no text.
                                          If _busquedaDinamicaActiva AndAlso txt <> "" Then
                                              CargarClientes(txt, "Todas", False)
                                          Else
                                              CargarClientes("", ComboBox1.Text, True)
                                          End If
                                      End Sub
        Return rb
    End Function


    ''' <summary>
    ''' Read-only, single full-row selection on all three grids, so CurrentRow is always the row
    ''' that the buttons act on.
    ''' </summary>
    Private Sub ConfigurarDataGrids()
        With DataGridView1
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            ' DataGridView1 starts in Fill; CargarClientes switches it to None after each bind so
            ' the fixed widths it sets take effect.
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .AllowUserToAddRows = False
            .AllowUserToResizeColumns = False
            .ReadOnly = True
        End With
        With DataGridView2
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .AllowUserToAddRows = False
            .ReadOnly = True
        End With
        With DataGridView4
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .AllowUserToAddRows = False
            .ReadOnly = True
        End With
    End Sub

    ' Columnas de estado de red (Equipo / Revisado) si la tabla existe; si todavía
    ' no hay monitoreo, no se agregan y la vista carga normal.
    Private Function ColumnasDeEstado() As String
        ' Empty string when EstadoRedCliente.Existe() is False, so the SELECT gets no reference to
        ' alias est. It must agree with UnionDeEstado, which adds the join that defines est.
        If Not EstadoRedCliente.Existe() Then Return ""
        ' responde NULL means no reading yet and shows blank; 1 shows "Prendido"; any other value
        ' shows "Apagado".
        Return ", CASE WHEN est.responde IS NULL THEN '' " &
               "WHEN est.responde = 1 THEN 'Prendido'       " &
               "ELSE 'Apagado' END AS Equipo, " &
               "DATE_FORMAT(est.fecha, '%d/%m %H:%i') AS Revisado"
    End Function

    Private Function UnionDeEstado() As String
        If Not EstadoRedCliente.Existe() Then Return ""
        ' LEFT JOIN keeps customers that have no network-state row; their Equipo column is blank.
        Return " LEFT JOIN cliente_estado_red est ON est.cliente_id = v.Clave"
    End Function

    ' Columnas de consumo (GB del último periodo y su relación con la media) si
    ' hay consumo_mensual; sin él no se agregan y la vista carga normal.
    Private Function ColumnasDeConsumo() As String
        ' Paired with UnionDeConsumo: both test the same condition, because these columns use
        ' alias cons from that join.
        If Not HayConsumoCapturado() Then Return ""
        ' Bytes to GiB with one decimal, and the ratio of this customer's total to the average
        ' total of all assigned customers in the latest period. Example: 5 GiB against a 2.5 GiB
        ' average gives Vs_media 2.00. NULLIF turns a zero average into NULL instead of dividing
        ' by zero.
        Return ", ROUND(cons.total / POW(1024,3), 1) AS Consumo_GB, " &
               "ROUND(cons.total / NULLIF((SELECT AVG(cm2.bytes_entrada + cm2.bytes_salida)   " &
               "FROM consumo_mensual cm2  WHERE cm2.periodo = (SELECT MAX(periodo) FROM consumo_mensual)    " &
               "AND cm2.cliente_id IS NOT NULL), 0), 2) AS Vs_media"
    End Function

    Private Function UnionDeConsumo() As String
        If Not HayConsumoCapturado() Then Return ""
        ' Only the latest period (MAX(periodo)) is joined, so each customer gets at most that
        ' period's row.
        Return " LEFT JOIN (SELECT cliente_id, (bytes_entrada + bytes_salida) AS total " &
               "             FROM consumo_mensual             " &
               "WHERE periodo = (SELECT MAX(periodo) FROM consumo_mensual)) cons        " &
               "ON cons.cliente_id = v.Clave"
    End Function

    ' Existe la tabla consumo_mensual.
    Private Function HayConsumoCapturado() As Boolean
        Try
            ' Checks information_schema in the current database. Any error is treated as "table
            ' absent", so the list still loads without the consumption columns.
            Return Datos.EscalarEntero("SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'consumo_mensual'", Nothing, 0) > 0
        Catch
            Return False
        End Try
    End Function

    ' Columnas de monitoreo (estado, servicio, pago y consumo del periodo) si
    ' existen las vistas de monitoreo.
    Private Function ColumnasDeMonitoreo() As String
        ' Returns nothing unless both monitoring views exist. Estado_red checks in order: a
        ' CORTADO service wins over CAIDO, no monitoring state shows blank, and anything else is
        ' "EN LÍNEA". Pago_red is NULL without a monitoring row; otherwise an extension date, then
        ' the length of an overdue cut, then "Pagado"/"Al corriente". Example: a cut that started
        ' 2 months and 15 days ago gives TIMESTAMPDIFF 2, the start shifted 2 months, and DATEDIFF
        ' 15, so "Cortado 2m 15d".
        If Not HayMonitoreo() Then Return ""
        ' Estado / Pago / desconexión de la red (vista_monitoreo_estado) + consumo
        ' del período (vista_monitoreo_consumo). Detrás de HayMonitoreo.
        Return ", CASE WHEN mest.servicio = 'CORTADO' THEN 'CORTADO' " &
               "       WHEN mest.estado = 'CAIDO' THEN 'CAÍDO' " &
               "       WHEN mest.estado IS NULL THEN '' " &
               "       ELSE 'EN LÍNEA' END AS Estado_red, " &
               "mest.servicio AS Servicio_red, " &
               "IF(mest.cliente_id IS NULL, NULL, " &
               " IF(" & Prorrogas.VenceSql("mest", "cliente_id") & " IS NOT NULL, " &
               "    CONCAT('PRÓRROGA al ', DATE_FORMAT(" & Prorrogas.VenceSql("mest", "cliente_id") & ",'%d/%m'))," &
               "    IF(mest.vencidos > 0, " &
               "      CONCAT('Cortado ', TIMESTAMPDIFF(MONTH, mest.cortado_desde, CURDATE()), 'm ', " &
               "             DATEDIFF(CURDATE(), DATE_ADD(mest.cortado_desde, INTERVAL TIMESTAMPDIFF(MONTH, mest.cortado_desde, CURDATE()) MONTH)), 'd'), " &
               "      IF(mest.pagado_periodo = 1, 'Pagado', 'Al corriente')))) AS Pago_red, " &
               "mest.caido_desde AS Caido_desde, " &
               "mest.ultima_lectura AS Ultima_lectura, " &
               "mcons.consumo_periodo AS Consumo_periodo, " &
               "mcons.consumo_dia AS Consumo_dia, " &
               "mcons.dias_periodo AS Dias_periodo"
    End Function

    Private Function UnionDeMonitoreo() As String
        ' Must agree with ColumnasDeMonitoreo, whose columns use aliases mest and mcons defined
        ' here.
        If Not HayMonitoreo() Then Return ""
        Return " LEFT JOIN vista_monitoreo_estado mest ON mest.cliente_id = v.Clave" &
               " LEFT JOIN vista_monitoreo_consumo mcons ON mcons.cliente_id = v.Clave"
    End Function

    ' Existen las dos vistas de monitoreo (estado y consumo).
    Private Function HayMonitoreo() As Boolean
        Try
            ' Counts the two named views in the current schema; >= 2 requires both, and any error
            ' is treated as "no monitoring".
            Return Datos.EscalarEntero("SELECT COUNT(*) FROM information_schema.VIEWS WHERE TABLE_SCHEMA = DATABASE() " &
                "  AND TABLE_NAME IN ('vista_monitoreo_estado','vista_monitoreo_consumo')", Nothing, 0) >= 2
        Catch
            Return False
        End Try
    End Function

    ' Ordena las primeras columnas (clave, nombre, plan y los estados/consumo en
    ' un bloque junto a ellos). Las que no existan se omiten. El resto conserva
    ' su orden del SELECT.
    Private Sub AcomodarPrimerasColumnas()
        ' Order of the leading columns. Names missing from the current query are skipped without
        ' taking a position. Example: without the consumption, state and monitoring tables, Clave,
        ' Comunidad, Nombre, Situacion and Plan take display positions 0 to 4.
        Dim prioridad = {"Clave", "Comunidad", "Nombre", "Situacion", "Estado_red",
                         "Consumo_periodo", "Consumo_dia", "Plan", "Consumo_GB",
                         "Vs_media", "Equipo", "Revisado"}
        ' pos counts only columns that were found, so the found columns stay contiguous from the
        ' left.
        Dim pos = 0
        For Each nom In prioridad
            If DataGridView1.Columns.Contains(nom) Then
                ' Stops before assigning a DisplayIndex beyond the last valid one.
                If pos > DataGridView1.Columns.Count - 1 Then Exit For
                DataGridView1.Columns(nom).DisplayIndex = pos
                pos += 1
            End If
        Next
    End Sub

    Private Sub CargarComboComunidad()
        Try
            Dim dtComu As New DataTable()
            Using conn As New MySqlConnection(cadenaConexion)
                conn.Open()
                ' Communities whose estatus is NULL count as active.
                Using comu As New MySqlDataAdapter("SELECT descripcion FROM comunidad WHERE IFNULL(estatus, 1) = 1 ORDER BY descripcion", conn)
                    comu.Fill(dtComu)
                End Using
            End Using


            ' Adds the sentinel "Todas" as the first item. Everywhere in this form "Todas" means
            ' "no community filter", and ReiniciarFiltros relies on it being at index 0.
            Dim fila As DataRow = dtComu.NewRow()
            fila("descripcion") = "Todas"
            dtComu.Rows.InsertAt(fila, 0)
            ComboBox1.DataSource = dtComu
            ComboBox1.DisplayMember = "descripcion"

            ' Runs during Load with _inicializando set, so this selection does not reload the
            ' list.
            ComboBox1.SelectedIndex = 0
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar comunidades: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' comunidad is applied only when limitarPorComunidad is True and the value is neither blank
    ''' nor "Todas"; filtroTexto is matched anywhere in the field chosen by ObtenerCampoBusqueda.
    ''' </summary>
    Private Sub CargarClientes(Optional ByVal filtroTexto As String = "", Optional ByVal comunidad As String = "", Optional ByVal limitarPorComunidad As Boolean = True)
        Try


            ' Meses_sin_pagar counts charges with no payment date that fall before this month's
            ' charge date (@cargoPeriodo). Situacion is chosen in order: baja (0), pending
            ' installation (2), active extension (with any debt appended), then debt. Example: 3
            ' unpaid charges give "Debe 3 meses"; with an extension they give "PRÓRROGA al dd/mm ·
            ' debe 3".
            Dim sql As New Text.StringBuilder(
                   "SELECT v.*, COALESCE(d.periodos, 0) AS Meses_sin_pagar,
                        CASE
                            WHEN v.estatus = 0 THEN 'DADO DE BAJA'
                            WHEN v.estatus = 2 THEN 'PENDIENTE DE INSTALACIÓN'
                            WHEN " & Prorrogas.VenceSql("v", "Clave") & " IS NOT NULL
                                 THEN CONCAT('PRÓRROGA al ',
                                        DATE_FORMAT(" & Prorrogas.VenceSql("v", "Clave") & ",'%d/%m'),
                                        IF(COALESCE(d.periodos,0) > 0,
                                           CONCAT(' · debe ', d.periodos), ''))
                            WHEN COALESCE(d.periodos, 0) = 0 THEN 'Al corriente'
                            WHEN COALESCE(d.periodos, 0) = 1 THEN 'Debe 1 mes'
                            ELSE CONCAT('Debe ', d.periodos, ' meses')
                        END AS Situacion,
                        COALESCE(pl.nombre, '(sin plan)') AS Plan" &
                        ColumnasDeConsumo() & ColumnasDeEstado() & ColumnasDeMonitoreo() & "
                 FROM vista_clientes v
                 LEFT JOIN cliente cl ON cl.id = v.Clave
                 LEFT JOIN plan_servicio pl ON pl.id = cl.plan_id" & UnionDeConsumo() &
                UnionDeEstado() & UnionDeMonitoreo() & "
                 LEFT JOIN (
                     SELECT cliente_id, COUNT(*) AS periodos
                     FROM pagos
                     WHERE fecha_pago IS NULL AND fecha_cargo < @cargoPeriodo
                     GROUP BY cliente_id
                 ) d ON d.cliente_id = v.Clave
                 WHERE v.estatus IN (1, 2)")

            ' Si está activado el filtro «Dados de baja», en vez de clientes activos
            ' se listan los dados de baja (de cualquier tipo).
            If rbBajas IsNot Nothing AndAlso rbBajas.Checked Then
                ' Text replacement on the base WHERE clause: it only works while the base query
                ' contains exactly " WHERE v.estatus IN (1, 2)". Any change to that text silently
                ' disables the "Dados de baja" filter.
                sql.Replace(" WHERE v.estatus IN (1, 2)", " WHERE v.estatus = 0")
            End If


            ' Filtro de quién se muestra. «Los que pagan» (el filtro por defecto)
            ' quita los tronkales (clientes internos); «Tronkales» muestra solo
            ' esos; «Todos» los muestra todos; «Dados de baja» ya pasó arriba.
            If rbBajas Is Nothing OrElse Not rbBajas.Checked Then
                If rbTronkales IsNot Nothing AndAlso rbTronkales.Checked Then
                    ' Solo los tronkales (clientes internos).
                    sql.Append(" AND UPPER(TRIM(COALESCE(v.Tipo_cliente,''))) = 'TRONKAL'")
                ElseIf rbTodos Is Nothing OrElse Not rbTodos.Checked Then
                    ' Los que pagan: quita los tronkales (clientes internos).
                    sql.Append(" AND UPPER(TRIM(COALESCE(v.Tipo_cliente,''))) <> 'TRONKAL'")
                End If
            End If

            ' Whitespace-only text adds no filter; the @filtro parameter below uses the same test,
            ' so the placeholder and its value always appear together.
            If Not String.IsNullOrWhiteSpace(filtroTexto) Then
                ' The field name is concatenated into the SQL, but ObtenerCampoBusqueda returns
                ' only one of three fixed names.
                Dim campoFiltro As String = ObtenerCampoBusqueda()
                sql.Append(" AND v." & campoFiltro & " LIKE @filtro")
            End If

            ' Siempre filtra por comunidad si viene seleccionada (aunque no tengas texto en el campo)
            If limitarPorComunidad AndAlso Not String.IsNullOrWhiteSpace(comunidad) AndAlso comunidad <> "Todas" Then
                sql.Append(" AND v.comunidad = @comunidad")
            End If
            sql.Append(" ORDER BY v.nombre")

            ' @cargoPeriodo is always needed by the debt subquery; the other parameters are added
            ' under the same conditions that added their placeholders above.
            Dim parametros = Datos.Parametros("@cargoPeriodo", CorteAdeudo.FechaCargoDelMes(Date.Today))
            If Not String.IsNullOrWhiteSpace(filtroTexto) Then
                parametros("@filtro") = "%" & filtroTexto & "%"
            End If
            ' Same condition as the WHERE clause for @comunidad; change both together or the query
            ' will reference a parameter that was not supplied.
            If limitarPorComunidad AndAlso Not String.IsNullOrWhiteSpace(comunidad) AndAlso comunidad <> "Todas" Then
                parametros("@comunidad") = comunidad
            End If
            ' Replacing the DataSource regenerates the grid columns, so all widths, headers and
            ' display order below are reapplied on every load.
            clientes = Datos.Consultar(sql.ToString(), parametros)
            DataGridView1.DataSource = clientes

            With DataGridView1
                ' Switches off Fill; otherwise the widths set below would be overridden by
                ' proportional sizing.
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

                If .Columns.Contains("Clave") Then .Columns("Clave").Width = 60
                If .Columns.Contains("Nombre") Then .Columns("Nombre").Width = 220
                If .Columns.Contains("Direccion") Then .Columns("Direccion").Width = 220
                If .Columns.Contains("Telefono") Then .Columns("Telefono").Width = 120
                If .Columns.Contains("Celular") Then .Columns("Celular").Width = 120
                If .Columns.Contains("Cantidad") Then .Columns("Cantidad").Width = 80
                If .Columns.Contains("Ult_pago") Then .Columns("Ult_pago").Width = 100
                If .Columns.Contains("Comunidad") Then .Columns("Comunidad").Width = 150
                If .Columns.Contains("Tipo_cliente") Then .Columns("Tipo_cliente").Width = 150
                If .Columns.Contains("ip") Then .Columns("ip").Width = 120

                If .Columns.Contains("Fecha_Alta") Then .Columns("Fecha_Alta").Width = 100
                ' Hidden but kept in the bound row: EstatusDeLaFilaActual and the cell colouring
                ' read them from the DataRowView.
                If .Columns.Contains("estatus") Then .Columns("estatus").Visible = False
                If .Columns.Contains("Meses_sin_pagar") Then .Columns("Meses_sin_pagar").Visible = False

                If .Columns.Contains("Situacion") Then
                    .Columns("Situacion").HeaderText = "Situación"
                    .Columns("Situacion").Width = 170
                End If
                If .Columns.Contains("Plan") Then .Columns("Plan").Width = 120
                If .Columns.Contains("Consumo_GB") Then
                    .Columns("Consumo_GB").HeaderText = "Consumo (GB)"
                    .Columns("Consumo_GB").Width = 100
                    .Columns("Consumo_GB").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                If .Columns.Contains("Equipo") Then .Columns("Equipo").Width = 90
                If .Columns.Contains("Revisado") Then
                    .Columns("Revisado").HeaderText = "Última revisión"
                    .Columns("Revisado").Width = 130
                End If
                If .Columns.Contains("Vs_media") Then
                    .Columns("Vs_media").HeaderText = "vs. media"
                    .Columns("Vs_media").Width = 80
                    .Columns("Vs_media").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                If .Columns.Contains("Estado_red") Then
                    .Columns("Estado_red").HeaderText = "Estado"
                    .Columns("Estado_red").Width = 90
                End If
                If .Columns.Contains("Servicio_red") Then
                    .Columns("Servicio_red").HeaderText = "Servicio"
                    .Columns("Servicio_red").Width = 90
                End If
                If .Columns.Contains("Pago_red") Then
                    .Columns("Pago_red").HeaderText = "Pago"
                    .Columns("Pago_red").Width = 130
                End If
                If .Columns.Contains("Caido_desde") Then
                    .Columns("Caido_desde").HeaderText = "Caído desde"
                    .Columns("Caido_desde").Width = 130
                End If
                If .Columns.Contains("Ultima_lectura") Then
                    .Columns("Ultima_lectura").HeaderText = "Última lectura"
                    .Columns("Ultima_lectura").Width = 130
                End If
                If .Columns.Contains("Consumo_periodo") Then
                    .Columns("Consumo_periodo").HeaderText = "Consumo período"
                    .Columns("Consumo_periodo").Width = 120
                    .Columns("Consumo_periodo").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                If .Columns.Contains("Consumo_dia") Then
                    .Columns("Consumo_dia").HeaderText = "Por día"
                    .Columns("Consumo_dia").Width = 90
                    .Columns("Consumo_dia").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                If .Columns.Contains("Dias_periodo") Then
                    .Columns("Dias_periodo").HeaderText = "Días"
                    .Columns("Dias_periodo").Width = 60
                    .Columns("Dias_periodo").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If

                ' Acomoda las primeras columnas.
                AcomodarPrimerasColumnas()

                If .Columns.Contains("Fecha_Alta") Then .Columns("Fecha_Alta").Width = 100
            End With


            ' Total de clientes listados.
            TextBox2.Text = clientes.Rows.Count.ToString()


            SeleccionarPrimeraFila()
        Catch ex As Exception
            MsgBox("Error al cargar clientes: " & ex.Message)
        End Try
    End Sub

    Private Sub DataGridView1_CellFormatting(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles DataGridView1.CellFormatting
        ' Skips header cells and any row index outside the grid's rows.
        If e.RowIndex < 0 OrElse e.RowIndex >= DataGridView1.Rows.Count Then Exit Sub
        Dim rv = TryCast(DataGridView1.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If rv Is Nothing Then Exit Sub

        ' Estado de red: la columna de texto lleva su propio color.
        If e.ColumnIndex >= 0 AndAlso DataGridView1.Columns(e.ColumnIndex).Name = "Estado_red" Then
            ' The network-state column gets colours from its own text and then exits, so row-level
            ' colours never override it; values outside the three listed keep the default style.
            Select Case Convert.ToString(e.Value)
                Case "EN LÍNEA"
                    e.CellStyle.BackColor = Color.Honeydew
                    e.CellStyle.ForeColor = Color.FromArgb(20, 110, 20)
                Case "CAÍDO"
                    e.CellStyle.BackColor = Color.MistyRose
                    e.CellStyle.ForeColor = Color.DarkRed
                Case "CORTADO"
                    e.CellStyle.BackColor = Color.Gainsboro
                    e.CellStyle.ForeColor = Color.DimGray
            End Select
            Exit Sub
        End If

        ' Pendiente de instalar (estatus 2): azul claro; gana a la morosidad.
        If rv.Row.Table.Columns.Contains("estatus") AndAlso Not rv.Row.IsNull("estatus") _
           AndAlso Convert.ToInt32(rv.Row("estatus")) = 2 Then
            ' A pending-installation row is coloured in every other cell and exits, so it is never
            ' shown in the debt colours.
            e.CellStyle.BackColor = Color.FromArgb(205, 228, 255)
            e.CellStyle.ForeColor = Color.FromArgb(20, 70, 140)
            e.CellStyle.SelectionBackColor = Color.FromArgb(90, 145, 210)
            Exit Sub
        End If

        ' Debt colouring: more than 2 unpaid months uses the strong colours, 1 or 2 the mild ones,
        ' 0 keeps the default. Example: 3 takes the first branch, 2 the second.
        If rv.Row.Table.Columns.Contains("Meses_sin_pagar") AndAlso Not rv.Row.IsNull("Meses_sin_pagar") Then
            Dim meses As Integer = Convert.ToInt32(rv.Row("Meses_sin_pagar"))
            If meses > 2 Then
                e.CellStyle.BackColor = Color.FromArgb(255, 205, 210)
                e.CellStyle.ForeColor = Color.FromArgb(150, 20, 20)
                e.CellStyle.SelectionBackColor = Color.FromArgb(200, 90, 90)
            ElseIf meses >= 1 Then
                e.CellStyle.BackColor = Color.FromArgb(255, 231, 186)
                e.CellStyle.ForeColor = Color.FromArgb(140, 80, 0)
                e.CellStyle.SelectionBackColor = Color.FromArgb(230, 160, 60)
            End If
        End If

    End Sub

    Private Function ObtenerCampoBusqueda() As String
        ' RadioButton1 is not tested; it maps to Nombre only because that is the fallback.
        If RadioButton3.Checked Then Return "Telefono"
        If RadioButton4.Checked Then Return "Celular"
        Return "Nombre"
    End Function

    Private Sub ReiniciarFiltros()
        ' Moving the combo back to "Todas" raises SelectedIndexChanged; the flag makes that
        ' handler skip, so the list is reloaded once, explicitly, below.
        _sincronizando = True
        If ComboBox1.Items.Count > 0 Then
            ComboBox1.SelectedIndex = 0
        Else
            ComboBox1.Text = "Todas"
        End If
        _sincronizando = False
        _busquedaDinamicaActiva = False
        ' Ends any global search and shows all communities without text filtering; the routes are
        ' cleared because "Todas" has no routes.
        CargarClientes("", "Todas", True)
        LimpiarRutas()
    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextBox1.TextChanged
        If _inicializando OrElse _sincronizando Then Exit Sub

        ' Three cases. Empty text resets everything; 1 to 3 characters show the combo's community
        ' without a text filter; 4 or more start a global search. Example: "Jua" only lists the
        ' selected community, "Juan" searches names in every community.
        Dim filtro As String = TextBox1.Text.Trim()
        If filtro.Length = 0 Then
            ReiniciarFiltros()
            Exit Sub
        End If

        ' Con menos de 4 caracteres, buscar solo por comunidad
        If filtro.Length < 4 Then
            ' With short text the combo leads again, so the grid selection must stop rewriting it.
            _busquedaDinamicaActiva = False
            Dim comunidad As String = If(ComboBox1.SelectedItem IsNot Nothing, ComboBox1.Text, "Todas")
            CargarClientes("", comunidad, True)
            If comunidad = "Todas" Then LimpiarRutas() Else CargarRutasPorComunidad(comunidad)
            Exit Sub
        End If

        ' The global search ignores the combo. The combo and routes are then aligned with the
        ' community of the first result row.
        _busquedaDinamicaActiva = True
        ' Si hay al menos 4 caracteres, búsqueda global sin restricción de comunidad
        CargarClientes(filtro, "Todas", False)
        SincronizarComunidadConFilaActual()
    End Sub

    Private Sub TipoBusqueda_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadioButton1.CheckedChanged, RadioButton3.CheckedChanged, RadioButton4.CheckedChanged
        ' Changing the search field matters only when a 4+ character search is active; shorter
        ' text has no text filter to redo.
        If _inicializando OrElse _sincronizando OrElse Not CType(sender, RadioButton).Checked Then Exit Sub

        Dim filtro As String = TextBox1.Text.Trim()
        If filtro.Length < 4 Then Exit Sub

        _busquedaDinamicaActiva = True
        ' Si está escribiendo 4+ caracteres, búsqueda global sin restricción de comunidad
        CargarClientes(filtro, "Todas", False)
        SincronizarComunidadConFilaActual()
    End Sub


    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter forces a global search even with 1 to 3 characters, which TextChanged alone
            ' would not do.
            If String.IsNullOrWhiteSpace(TextBox1.Text) Then
                ReiniciarFiltros()
            Else
                _busquedaDinamicaActiva = True
                CargarClientes(TextBox1.Text.Trim(), "Todas", False)
                SincronizarComunidadConFilaActual()
            End If
            ' Marks the key as handled and suppresses the keypress so Enter is not processed
            ' further by the text box.
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub TextBox1_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles TextBox1.Leave
        ' Leaving the box empty restores the full view; a non-empty search remains in place.
        If String.IsNullOrWhiteSpace(TextBox1.Text) Then
            ReiniciarFiltros()
        End If
    End Sub


    Private Sub SincronizarComunidadConFilaActual()
        ' With no result rows, the routes are cleared instead of keeping those of an older
        ' community.
        If DataGridView1.CurrentRow Is Nothing Then
            LimpiarRutas()
            Return
        End If

        Dim comunidad = ObtenerComunidadDeFila(DataGridView1.CurrentRow)
        If String.IsNullOrWhiteSpace(comunidad) Then
            LimpiarRutas()
            Return
        End If

        ' Writing the combo's text here must not trigger its handler, which would reload by
        ' community and discard the search result.
        _sincronizando = True
        ComboBox1.Text = comunidad
        _sincronizando = False

        ' Routes are loaded from the row's community directly, not from the combo.
        CargarRutasPorComunidad(comunidad)
    End Sub

    Private Function ObtenerComunidadDeFila(ByVal row As DataGridViewRow) As String
        Dim comunidad = ""
        Try
            ' Tries the "Comunidad" column first and then "comunidad"; any failure reading the
            ' cell yields an empty name, which callers treat as "no community".
            If DataGridView1.Columns.Contains("Comunidad") Then
                comunidad = Convert.ToString(row.Cells("Comunidad").Value)
            ElseIf DataGridView1.Columns.Contains("comunidad") Then
                comunidad = Convert.ToString(row.Cells("comunidad").Value)
            End If
        Catch
            comunidad = ""
        End Try
        Return comunidad
    End Function

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' Ignores changes made during Load, during programmatic syncing, or with nothing selected.
        ' During a 4+ character global search, the grid's SelectionChanged already updates the
        ' combo and routes, and reloading here would replace the search result.
        If _inicializando OrElse _sincronizando OrElse ComboBox1.SelectedItem Is Nothing Then Return
        ' Si la búsqueda dinámica está activa, que el SelectionChanged del grid
        ' termine el trabajo (sinc + carga de rutas) sin re-disparar.
        If _busquedaDinamicaActiva AndAlso TextBox1.Text.Trim().Length >= 4 Then Return

        Dim comu As String = ComboBox1.Text
        CargarClientes("", comu, True)
        CargarRutasPorComunidad(comu)
        ' Lleva a la primera fila de esa comunidad.
        ScrollToFirstRowOfCommunity(comu)
    End Sub

    Private Sub DataGridView1_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DataGridView1.SelectionChanged
        ' Only during an active global search of 4+ characters does moving through the rows update
        ' the combo and routes to each row's community.
        If _inicializando OrElse _sincronizando Then Return
        If Not _busquedaDinamicaActiva OrElse TextBox1.Text.Trim().Length < 4 Then Return
        SincronizarComunidadConFilaActual()
    End Sub

    Private Sub AbrirFormularioCliente(ByVal formulario As Form)
        If DataGridView1.CurrentRow Is Nothing Then Exit Sub

        ' The key is read into the shared variables.idcliente before Close, and the target form
        ' reads it from there.
        variables.idcliente = GetCellValue(Of Integer)(DataGridView1.CurrentRow, 0)
        ' This form closes before the target opens, so returning to the list rebuilds it from the
        ' start.
        Me.Close()
        Sesion.AbrirFormularioConPermiso(formulario.Name, formulario, MDIParent1)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        AbrirFormularioCliente(New pagoClientes())
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        AbrirFormularioCliente(New IngresosEgresos())
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        AbrirFormularioCliente(New modClientes)
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        AbrirFormularioCliente(New ordenes())
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        AbrirFormularioCliente(New repQueCliente())
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        If DataGridView2.CurrentRow Is Nothing Then Exit Sub

        ' The second tab stores its key in variables.idclienten, separate from the one used for
        ' the main list.
        variables.idclienten = GetCellValue(Of Integer)(DataGridView2.CurrentRow, 0)
        Sesion.AbrirFormularioConPermiso("repQueClienten", New repQueClienten(), MDIParent1)
        Me.Close()
    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        AbrirFormularioCliente(New reiPag())
    End Sub

    Private Sub Button13_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button13.Click
        AbrirFormularioCliente(New pagoMesesAdelantados())
    End Sub


    Private Sub DataGridView1_CellContentDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellContentDoubleClick
        ' Double-clicking a cell's content opens the same edit form as Button3.
        AbrirFormularioCliente(New modClientes)
    End Sub

    Private Sub DataGridView2_CellContentDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView2.CellContentDoubleClick
        If DataGridView2.CurrentRow Is Nothing Then Exit Sub

        variables.idclienten = GetCellValue(Of Integer)(DataGridView2.CurrentRow, 0)
        Sesion.AbrirFormularioConPermiso("modClientesn", New modClientesn(), MDIParent1)
        Me.Close()
    End Sub

    Private Sub btnDiagnostico_Click(sender As Object, e As EventArgs) Handles btnDiagnostico.Click
        If DataGridView1.CurrentRow Is Nothing Then
            MessageBox.Show(Me, "Selecciona un cliente en la tabla.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' Checks the permission before the dialog is created; the dialog is modal and receives the
        ' key directly instead of through variables.
        If Not Sesion.PuedeAbrir("diagnosticoCliente") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: diagnosticoCliente")
            Return
        End If

        Dim idCliente = GetCellValue(Of Integer)(DataGridView1.CurrentRow, 0)
        Using dlg As New diagnosticoCliente(idCliente)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        Try
            If DataGridView1.CurrentRow Is Nothing Then
                MessageBox.Show(Me, "Selecciona un cliente en la tabla de clientes.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            ' A missing "ip" column or an empty cell becomes "" and then fails the pattern check
            ' with a message.
            Dim ip As String = If(GetCellValue(Of String)(DataGridView1.CurrentRow, "ip"), "").Trim()
            ' Only values made of letters, digits, dots, hyphens and colons are concatenated into
            ' the cmd.exe arguments.
            If Not EsIpOHostSeguro(ip) Then
                MessageBox.Show(Me, "La IP del cliente está vacía o contiene caracteres no válidos.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' /k keeps the console open and -t pings until the user stops it; the form does not
            ' wait for the process.
            Process.Start("cmd.exe", "/k ping " & ip & " -t")
        Catch ex As Exception
            MessageBox.Show(Me, "Error al intentar hacer ping: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        If DataGridView1.CurrentRow Is Nothing Then
            MessageBox.Show(Me, "Selecciona un cliente primero.")
            Return
        End If

        Try
            Dim ip As String = If(GetCellValue(Of String)(DataGridView1.CurrentRow, "ip"), "").Trim()
            If String.IsNullOrWhiteSpace(ip) Then
                MessageBox.Show(Me, "La IP del cliente está vacía.")
                Return
            End If
            AbrirUrlCliente(ip)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al intentar abrir el navegador: " & ex.Message)
        End Try
    End Sub

    Private Sub Button11_Click(sender As Object, e As EventArgs) Handles Button11.Click
        Try
            If DataGridView4.CurrentRow Is Nothing Then
                MessageBox.Show(Me, "Selecciona una ruta en la tabla de rutas.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            ' Same flow as Button8, but reading the "ip" column of the selected route row in
            ' DataGridView4.
            Dim ip As String = If(GetCellValue(Of String)(DataGridView4.CurrentRow, "ip"), "").Trim()
            If Not EsIpOHostSeguro(ip) Then
                MessageBox.Show(Me, "La IP está vacía o contiene caracteres no válidos.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' Continuous ping of the route device in its own console window.
            Process.Start("cmd.exe", "/k ping " & ip & " -t")
        Catch ex As Exception
            MessageBox.Show(Me, "Error al intentar hacer ping: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Button12_Click(sender As Object, e As EventArgs) Handles Button12.Click
        If DataGridView4.CurrentRow Is Nothing Then
            MessageBox.Show(Me, "Selecciona una ruta primero.")
            Return
        End If
        Try
            ' Only emptiness is checked before AbrirUrlCliente builds the addresses from the
            ' value.
            Dim ip As String = If(GetCellValue(Of String)(DataGridView4.CurrentRow, "ip"), "").Trim()
            If String.IsNullOrWhiteSpace(ip) Then
                MessageBox.Show(Me, "La IP de la ruta está vacía.")
                Return
            End If
            AbrirUrlCliente(ip)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al intentar abrir el navegador: " & ex.Message)
        End Try
    End Sub

    Private Sub CargarRutasPorComunidad(Optional ByVal comunidad As String = "")
        ' An empty argument falls back to the combo's text; blank or "Todas" clears the grid
        ' because routes only make sense for one community.
        Dim comu As String = If(String.IsNullOrWhiteSpace(comunidad), ComboBox1.Text, comunidad)
        If String.IsNullOrWhiteSpace(comu) OrElse comu = "Todas" Then
            LimpiarRutas()
            Exit Sub
        End If

        Dim dtRutas As New DataTable()
        Try
            Using conn As New MySqlConnection(cadenaConexion)
                conn.Open()
                ' Prefix example: if most of the community's customers have addresses like
                ' 10.1.2.x, the pattern becomes "10.1.2.%" and devices in that range are listed
                ' even if assigned to another community. Without customer IPs the subquery is
                ' NULL, CONCAT returns NULL, and only the name match applies.
                Dim sqlRutas As String
                ' Dispositivos activos de la comunidad o de la subred más usada por
                ' sus clientes. La IP se toma de comunidad_dispositivo.ip; el modelo
                ' sale del catálogo y, si no hay, del campo libre «modelo». Los
                ' equipos del cliente (rol cpe_cliente) no se muestran acá.
                sqlRutas = "SELECT d.nombre AS descripcion, d.rol, d.orden, d.ip," & vbCrLf &
                           "       COALESCE(mo.nombre, COALESCE(d.modelo,'')) AS modelo" & vbCrLf &
                           "  FROM comunidad_dispositivo d" & vbCrLf &
                           "  INNER JOIN comunidad c ON d.comunidad_id = c.id" & vbCrLf &
                           "  LEFT JOIN equipo_modelo mo ON mo.id = d.modelo_id" & vbCrLf &
                           " WHERE d.activo = 1 AND d.rol <> 'cpe_cliente'" & vbCrLf &
                           "   AND (c.descripcion = @descripcion" & vbCrLf &
                           "        OR d.ip LIKE CONCAT((SELECT DiagnosticoRed_prefijo FROM (" & vbCrLf &
                           "             SELECT SUBSTRING_INDEX(cl.ip, '.', 3) AS DiagnosticoRed_prefijo" & vbCrLf &
                           "               FROM cliente cl" & vbCrLf &
                           "               JOIN comunidad cc ON cc.id = cl.id_comunidad" & vbCrLf &
                           "              WHERE cc.descripcion = @descripcion AND COALESCE(cl.ip,'') <> ''" & vbCrLf &
                           "              GROUP BY DiagnosticoRed_prefijo ORDER BY COUNT(*) DESC LIMIT 1) p)," & vbCrLf &
                           "             '.%'))" & vbCrLf &
                           " ORDER BY d.orden, d.ip"
                Using cmd As New MySqlCommand(sqlRutas, conn)
                    ' The same @descripcion parameter serves both the name match and the prefix
                    ' subquery.
                    cmd.Parameters.AddWithValue("@descripcion", comu)

                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dtRutas)
                    End Using
                End Using
            End Using
            ' Binding a new table regenerates the columns, so the headers are renamed after each
            ' load.
            DataGridView4.DataSource = dtRutas
            With DataGridView4
                If .Columns.Contains("descripcion") Then .Columns("descripcion").HeaderText = "Equipo"
                If .Columns.Contains("rol") Then .Columns("rol").HeaderText = "Rol"
                If .Columns.Contains("orden") Then .Columns("orden").HeaderText = "Orden"
                If .Columns.Contains("ip") Then .Columns("ip").HeaderText = "IP"
                If .Columns.Contains("modelo") Then .Columns("modelo").HeaderText = "Modelo"
            End With


        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar rutas por comunidad: " & ex.Message)
        End Try
    End Sub

    Private Sub LimpiarRutas()
        ' An empty table with no columns leaves the route grid blank.
        DataGridView4.DataSource = New DataTable()
    End Sub

    Private Sub SeleccionarPrimeraFila()
        If DataGridView1.Rows.Count = 0 Then Return

        ' CurrentCell cannot be placed on a hidden cell, so the first visible column in collection
        ' order is used.
        Dim primeraColumna = DataGridView1.Columns.Cast(Of DataGridViewColumn)().FirstOrDefault(Function(c) c.Visible)
        If primeraColumna Is Nothing Then Return

        DataGridView1.ClearSelection()
        ' Setting CurrentCell fires SelectionChanged, which updates the installation button and,
        ' during a global search, the combo and routes.
        DataGridView1.CurrentCell = DataGridView1.Rows(0).Cells(primeraColumna.Index)
        DataGridView1.Rows(0).Selected = True
    End Sub

    Private Function GetCellValue(Of T)(ByVal row As DataGridViewRow, ByVal column As Object) As T
        Dim value As Object

        ' A String argument selects by name and returns the default of T when the column does not
        ' exist; any other argument is converted with CInt and used as an index.
        If TypeOf column Is String Then
            Dim columnName As String = CStr(column)
            If Not row.DataGridView.Columns.Contains(columnName) Then Return Nothing
            value = row.Cells(columnName).Value
        Else
            value = row.Cells(CInt(column)).Value
        End If

        ' Null or DBNull returns the default of T: 0 for Integer, Nothing for String. That is why
        ' callers test id <= 0 and wrap string results in If(..., "").
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return Nothing
        End If

        Return CType(value, T)
    End Function

    Private Function EsIpOHostSeguro(ByVal valor As String) As Boolean
        ' Blank input is rejected before the pattern test; the pattern requires at least one
        ' allowed character throughout.
        Return Not String.IsNullOrWhiteSpace(valor) AndAlso RegexIpOHost.IsMatch(valor)
    End Function

    Private Sub AbrirUrlCliente(ByVal ip As String)
        ' Tries https first and http second.
        Dim urls = {$"https://{ip}", $"http://{ip}"}
        For Each url In urls
            Try
                ' UseShellExecute lets the system open the address with its default handler.
                Process.Start(New ProcessStartInfo() With {.FileName = url, .UseShellExecute = True})
            Catch
                Continue For
            End Try
            ' Reached only when starting the process did not throw; a failure goes to the next
            ' address through Continue For.
            Exit For
        Next
    End Sub

    Private Sub ScrollToFirstRowOfCommunity(ByVal comu As String)
        If String.IsNullOrWhiteSpace(comu) OrElse DataGridView1.Rows.Count = 0 Then Exit Sub

        ' Same column-name fallback as ObtenerComunidadDeFila; without either column nothing is
        ' scrolled.
        Dim comuCol As String = If(DataGridView1.Columns.Contains("Comunidad"), "Comunidad",
                                   If(DataGridView1.Columns.Contains("comunidad"), "comunidad", Nothing))
        If String.IsNullOrEmpty(comuCol) Then Exit Sub

        For i As Integer = 0 To DataGridView1.Rows.Count - 1
            Dim v = DataGridView1.Rows(i).Cells(comuCol).Value
            If v Is Nothing Then Continue For

            ' Matching ignores case and surrounding spaces; only the first matching row is used.
            If String.Equals(Convert.ToString(v).Trim(), comu.Trim(), StringComparison.OrdinalIgnoreCase) Then
                ' Scrolls that row to the top of the visible area before selecting it.
                DataGridView1.FirstDisplayedScrollingRowIndex = i

                Dim displayedCol = DataGridView1.Columns.Cast(Of DataGridViewColumn)().
                                              FirstOrDefault(Function(c) c.Visible)
                If displayedCol IsNot Nothing Then
                    ' CurrentCell goes to the first visible column because a hidden cell cannot
                    ' become current.
                    DataGridView1.CurrentCell = DataGridView1.Rows(i).Cells(displayedCol.Index)
                End If

                DataGridView1.Rows(i).Selected = True
                Exit For
            End If
        Next
    End Sub


End Class
