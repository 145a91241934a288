' Lists clients from the MySQL cliente table and runs router operations over SSH on the selected
' one through a MikrotikServicio instance. The search box and the active-only checkbox rebuild the
' clientes table, and selecting a row copies its stored speeds into the speed boxes. The
' per-client action buttons read values from the selected row, may ask for confirmation, and hand
' a lambda to Ejecutar. Ejecutar connects, runs the lambda, writes the trace, logs the operation
' to the database, and queues or resolves cut and activation retries. Grid edits to network fields
' reach the database only through the save button, and every router call runs on the UI thread
' between EstablecerEnEjecucion(True) and EstablecerEnEjecucion(False).
Imports MySql.Data.MySqlClient

''' <summary>
''' Panel de operacion del router MikroTik del WISP: altas, corte/activacion,
''' cambios de velocidad y revisiones del estado real en RouterOS por SSH.
''' </summary>
Partial Public Class mikrotikPanel

    ''' <summary>
    ''' Buttons disabled together while a router call runs. It also holds the configuration, test
    ''' and search buttons, but not the text boxes, checkbox or grid, so those stay editable during
    ''' a call.
    ''' </summary>
    Private botones() As System.Windows.Forms.Button
    ''' <summary>
    ''' Table last filled by CargarClientes and the only source the save button reads. It keeps its
    ''' pending edits even while the grid is showing a router listing, and it is replaced, dropping
    ''' unsaved edits, on every new search.
    ''' </summary>
    Private clientes As DataTable

    ''' <summary>
    ''' Every control is created in code, each handler is attached as its control is built, and Load
    ''' is hooked last.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

#Region "Construccion de la interfaz"

    Private Sub ConstruirInterfaz()
        ' Garantiza que haya configuracion cargada.
        MikrotikConfiguracion.Cargar(False)

        Me.Text = "Router MikroTik — altas, cortes, velocidades y revisiones"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New System.Drawing.Size(1040, 660)
        Me.MinimumSize = New System.Drawing.Size(900, 560)

        ' Fila de conexion.
        lblConexion = New System.Windows.Forms.Label() With {.Location = New System.Drawing.Point(15, 12), .Size = New System.Drawing.Size(790, 20), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(lblConexion)
        btnConfigurar = New System.Windows.Forms.Button() With {.Text = "Configuración...", .Location = New System.Drawing.Point(815, 8), .Size = New System.Drawing.Size(130, 26), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnConfigurar.Click, AddressOf btnConfigurar_Click
        Me.Controls.Add(btnConfigurar)
        ' btnProbar and the later btnBuscar are locals, but they still end up in the botones array
        ' because that array is filled later in this same method.
        Dim btnProbar As New System.Windows.Forms.Button() With {.Text = "Probar", .Location = New System.Drawing.Point(950, 8), .Size = New System.Drawing.Size(75, 26), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnProbar.Click, AddressOf btnProbar_Click
        Me.Controls.Add(btnProbar)

        ' Busqueda.
        Me.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Buscar cliente:", .Location = New System.Drawing.Point(15, 46), .Size = New System.Drawing.Size(95, 20)})
        txtBuscar = New System.Windows.Forms.TextBox() With {.Location = New System.Drawing.Point(110, 43), .Size = New System.Drawing.Size(240, 24)}
        AddHandler txtBuscar.KeyDown, AddressOf txtBuscar_KeyDown
        Me.Controls.Add(txtBuscar)
        Dim btnBuscar As New System.Windows.Forms.Button() With {.Text = "Buscar", .Location = New System.Drawing.Point(358, 42), .Size = New System.Drawing.Size(85, 26)}
        AddHandler btnBuscar.Click, AddressOf btnBuscar_Click
        Me.Controls.Add(btnBuscar)
        chkSoloActivos = New System.Windows.Forms.CheckBox() With {.Text = "Sólo clientes con estatus activo", .Location = New System.Drawing.Point(455, 45), .Size = New System.Drawing.Size(230, 22), .Checked = False}
        ' Toggling the checkbox reuses the search handler, which ignores its arguments, so the
        ' list reloads at once with the new filter.
        AddHandler chkSoloActivos.CheckedChanged, AddressOf btnBuscar_Click
        Me.Controls.Add(chkSoloActivos)

        ' Rejilla de clientes.
        dgvClientes = New System.Windows.Forms.DataGridView() With {.Location = New System.Drawing.Point(15, 76), .Size = New System.Drawing.Size(1010, 250), .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        ' A selection change overwrites whatever was typed in the speed boxes with the selected
        ' row's stored speeds.
        AddHandler dgvClientes.SelectionChanged, AddressOf dgvClientes_SelectionChanged
        Me.Controls.Add(dgvClientes)

        ' Velocidades.
        Me.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Subida:", .Location = New System.Drawing.Point(15, 340), .Size = New System.Drawing.Size(55, 20), .Anchor = AnchorStyles.Top Or AnchorStyles.Left})
        ' Speeds are never parsed in this form: they are passed to the service and stored as plain
        ' text.
        txtSubida = New System.Windows.Forms.TextBox() With {.Location = New System.Drawing.Point(70, 337), .Size = New System.Drawing.Size(70, 24), .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Me.Controls.Add(txtSubida)
        Me.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Bajada:", .Location = New System.Drawing.Point(150, 340), .Size = New System.Drawing.Size(55, 20), .Anchor = AnchorStyles.Top Or AnchorStyles.Left})
        txtBajada = New System.Windows.Forms.TextBox() With {.Location = New System.Drawing.Point(205, 337), .Size = New System.Drawing.Size(70, 24), .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Me.Controls.Add(txtBajada)
        Me.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Formato RouterOS: 512k, 5M, 1.5M", .Location = New System.Drawing.Point(285, 340), .Size = New System.Drawing.Size(230, 20), .ForeColor = System.Drawing.Color.DimGray, .Anchor = AnchorStyles.Top Or AnchorStyles.Left})

        ' Botones de accion en el router.
        btnAlta = CrearBoton("Dar de alta en router", 15, 368, 175, AddressOf btnAlta_Click)
        btnCortar = CrearBoton("Cortar", 198, 368, 110, AddressOf btnCortar_Click)
        btnCortar.ForeColor = System.Drawing.Color.Firebrick
        btnActivar = CrearBoton("Activar", 316, 368, 110, AddressOf btnActivar_Click)
        btnActivar.ForeColor = System.Drawing.Color.DarkGreen
        btnVelocidad = CrearBoton("Cambiar velocidad", 434, 368, 155, AddressOf btnVelocidad_Click)
        btnRevisar = CrearBoton("Revisar", 597, 368, 110, AddressOf btnRevisar_Click)
        btnGuardarDatos = CrearBoton("Guardar datos de red", 715, 368, 175, AddressOf btnGuardarDatos_Click)
        btnCortados = CrearBoton("Ver cortados en router", 15, 402, 175, AddressOf btnCortados_Click)
        btnActivos = CrearBoton("Ver conectados", 198, 402, 155, AddressOf btnActivos_Click)

        ' The same array is walked by EstablecerEnEjecucion, so a new action button must be added
        ' here or it stays clickable during a router call.
        botones = New System.Windows.Forms.Button() {btnAlta, btnCortar, btnActivar, btnVelocidad, btnRevisar, btnGuardarDatos, btnCortados, btnActivos, btnConfigurar, btnProbar, btnBuscar}

        ' Barra de progreso, salida y estado.
        barraProgreso = New System.Windows.Forms.ProgressBar() With {.Location = New System.Drawing.Point(15, 436), .Size = New System.Drawing.Size(1010, 10), .Style = ProgressBarStyle.Marquee, .MarqueeAnimationSpeed = 0, .Visible = False, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        ' The bar is hidden, with its marquee stopped at speed 0, until EstablecerEnEjecucion
        ' starts it.
        Me.Controls.Add(barraProgreso)
        txtSalida = New System.Windows.Forms.TextBox() With {.Location = New System.Drawing.Point(15, 452), .Size = New System.Drawing.Size(1010, 160), .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Font = New System.Drawing.Font("Consolas", 8.5F), .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(txtSalida)
        lblEstado = New System.Windows.Forms.Label() With {.Location = New System.Drawing.Point(15, 620), .Size = New System.Drawing.Size(1010, 32), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(lblEstado)

        ' The database is first queried in Load, when the form is first shown, not in the
        ' constructor.
        AddHandler Me.Load, AddressOf mikrotikPanel_Load
    End Sub

    ''' <summary>Crea un boton, lo registra en Controls y le asigna su manejador.</summary>
    Private Function CrearBoton(ByVal texto As String, ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer, ByVal manejador As System.EventHandler) As System.Windows.Forms.Button
        ' The height is fixed at 28 and the anchor is top-left, so action buttons keep their place
        ' when the form is resized.
        Dim b As New System.Windows.Forms.Button() With {.Text = texto, .Location = New System.Drawing.Point(x, y), .Size = New System.Drawing.Size(ancho, 28), .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        AddHandler b.Click, manejador
        Me.Controls.Add(b)
        Return b
    End Function

#End Region

#Region "Inicio y carga"

    ''' <summary>
    ''' Default speeds are written first, and they stay only until a row becomes selected and its
    ''' own speeds replace them.
    ''' </summary>
    Private Sub mikrotikPanel_Load(ByVal sender As Object, ByVal e As EventArgs)
        ActualizarEtiquetaConexion()
        txtSubida.Text = MikrotikConfiguracion.SubidaPorDefecto
        txtBajada.Text = MikrotikConfiguracion.BajadaPorDefecto
        CargarClientes()
    End Sub

    Private Sub ActualizarEtiquetaConexion()
        lblConexion.Text = $"Router: {MikrotikConfiguracion.Host}:{MikrotikConfiguracion.Puerto} (SSH) · Usuario: {MikrotikConfiguracion.Usuario} · Modo: {MikrotikConfiguracion.DescripcionModo(MikrotikConfiguracion.Modo)}"
    End Sub

#End Region

#Region "Busqueda y rejilla de clientes"

    Private Sub btnBuscar_Click(ByVal sender As Object, ByVal e As EventArgs)
        CargarClientes()
    End Sub

    Private Sub txtBuscar_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key press keeps Enter from reaching the single-line TextBox, so a
            ' search happens without the default beep.
            e.SuppressKeyPress = True
            CargarClientes()
        End If
    End Sub

    Private Sub CargarClientes()
        Try
            ' A fresh connection is opened for each load. Any failure lands in the Catch and only
            ' updates the status label, and the grid keeps the source it had before.
            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                ' Asegura las tablas de apoyo del modulo.
                MikrotikEsquema.Asegurar(conn, False)

                Const consultaSql As String =
                    "
                    SELECT c.id, c.nombre, com.descripcion AS comunidad, c.ip, c.mac, c.usuario_mk,
                           c.velocidad_subida, c.velocidad_bajada, c.estatus
                    FROM cliente c
                    LEFT JOIN comunidad com ON com.id = c.id_comunidad
                    WHERE (@filtro = '' OR c.nombre LIKE @like OR c.ip LIKE @like OR c.mac LIKE @like OR c.usuario_mk LIKE @like)
                      AND (@soloActivos = 0 OR c.estatus = 1)
                    ORDER BY c.nombre"
                ' A new table on each load discards any edits left unsaved from the previous one.
                clientes = New DataTable()
                Using cmd As New MySqlCommand(consultaSql, conn)
                    cmd.Parameters.AddWithValue("@filtro", txtBuscar.Text.Trim())
                    cmd.Parameters.AddWithValue("@like", "%" & txtBuscar.Text.Trim() & "%")
                    cmd.Parameters.AddWithValue("@soloActivos", If(chkSoloActivos.Checked, 1, 0))
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(clientes)
                    End Using
                End Using

                ' Rebinding regenerates the columns, so they must be relabelled after every bind.
                dgvClientes.DataSource = clientes
                ConfigurarColumnas()
                MostrarEstado($"{clientes.Rows.Count} cliente(s).", False)
            End Using
        Catch ex As Exception
            MostrarEstado("Error al cargar clientes: " & ex.Message, True)
        End Try
    End Sub

    Private Sub ConfigurarColumnas()
        ' Nothing to label when the bind produced no columns.
        If dgvClientes.Columns.Count = 0 Then Return
        EtiquetarColumna("id", "ID", 45, True)
        EtiquetarColumna("nombre", "Cliente", 220, True)
        EtiquetarColumna("comunidad", "Comunidad", 110, True)
        ' The editable columns (ip, mac, usuario_mk and both speeds) are exactly the fields the
        ' save button writes back.
        EtiquetarColumna("ip", "IP", 100, False)
        EtiquetarColumna("mac", "MAC", 120, False)
        EtiquetarColumna("usuario_mk", "Usuario router", 120, False)
        EtiquetarColumna("velocidad_subida", "Subida", 65, False)
        EtiquetarColumna("velocidad_bajada", "Bajada", 65, False)
        EtiquetarColumna("estatus", "Estatus", 60, True)
    End Sub

    Private Sub EtiquetarColumna(ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer, ByVal soloLectura As Boolean)
        ' Columns missing from the current source, as in a router listing, are skipped without
        ' error. With Fill sizing the width is a relative weight: nombre at 220 against id at 45
        ' gets about 4.9 times the width.
        If dgvClientes.Columns.Contains(nombre) Then
            Dim c As DataGridViewColumn = dgvClientes.Columns(nombre)
            c.HeaderText = encabezado
            c.FillWeight = ancho
            c.ReadOnly = soloLectura
        End If
    End Sub

    ' Al cambiar de cliente se llenan las cajas de velocidad con los valores guardados.
    Private Sub dgvClientes_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Nothing changes when there is no current row or the row is not backed by a DataRowView.
        Dim fila As DataRow = FilaSeleccionada()
        If fila IsNot Nothing Then
            txtSubida.Text = TextoDe(fila, "velocidad_subida", MikrotikConfiguracion.SubidaPorDefecto)
            txtBajada.Text = TextoDe(fila, "velocidad_bajada", MikrotikConfiguracion.BajadaPorDefecto)
        End If
    End Sub

    Private Function FilaSeleccionada() As DataRow
        ' When the grid is showing a router listing, the returned row belongs to that listing, not
        ' to clientes.
        If dgvClientes.CurrentRow Is Nothing Then Return Nothing
        Dim vista As DataRowView = TryCast(dgvClientes.CurrentRow.DataBoundItem, DataRowView)
        Return If(vista Is Nothing, Nothing, vista.Row)
    End Function

    Private Function TextoDe(ByVal fila As DataRow, ByVal columna As String, ByVal valorDefault As String) As String
        ' A missing column, DBNull, or a whitespace-only value all yield the default; a
        ' velocidad_subida of "  " becomes SubidaPorDefecto.
        If Not fila.Table.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return valorDefault
        Dim v As String = Convert.ToString(fila(columna)).Trim()
        Return If(v = "", valorDefault, v)
    End Function

    Private Function ClienteDe(ByVal fila As DataRow) As Integer
        ' Zero means no usable id: a null row, no id column, NULL, or text that Integer.TryParse
        ' rejects, such as "12.5".
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains("id") OrElse fila.IsNull("id") Then Return 0
        Dim n As Integer
        Return If(Integer.TryParse(Convert.ToString(fila("id")), n), n, 0)
    End Function

    ' Identificador con el que se opera al cliente en el router: la IP en los
    ' modos que se identifican por IP; en los demas, el usuario del router y,
    ' si no lo tiene, la MAC en hotspot cuando el usuario es la MAC, o la IP.
    Private Function IdentificadorDe(ByVal fila As DataRow) As String
        ' In IP modes the IP is returned even when empty, with no fallback. Example: in hotspot
        ' mode with a blank usuario_mk and UsuarioHotspotEsMac set, a MAC that normalizes to a
        ' non-empty value is returned; otherwise the IP is used.
        If MikrotikConfiguracion.IdentificadorEsIP(MikrotikConfiguracion.Modo) Then
            Return TextoDe(fila, "ip", "")
        End If
        Dim usuario As String = TextoDe(fila, "usuario_mk", "")
        If usuario <> "" Then Return usuario
        If MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot AndAlso MikrotikConfiguracion.UsuarioHotspotEsMac Then
            ' When normalization gives an empty string, the same result the save button treats as
            ' invalid, control falls through to the IP.
            Dim mac As String = MikrotikServicio.NormalizarMac(TextoDe(fila, "mac", ""))
            If mac <> "" Then Return mac
        End If
        Return TextoDe(fila, "ip", "")
    End Function

#End Region

#Region "Probar y configurar"

    Private Sub btnProbar_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' There is no Catch, so an exception from the service still re-enables the buttons through
        ' Finally before it propagates.
        EstablecerEnEjecucion(True)
        Try
            Using servicio As New MikrotikServicio()
                Dim resultado As ResultadoMikrotik = servicio.ProbarConexion()
                Escribir(resultado.Salida)
                MostrarEstado(resultado.Mensaje, Not resultado.Exito)
            End Using
        Finally
            EstablecerEnEjecucion(False)
        End Try
    End Sub

    Private Sub btnConfigurar_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The dialog is modal. The configuration is reloaded and the label refreshed after it
        ' closes, however it was closed.
        Using frm As New mikrotikConfig()
            frm.ShowDialog(Me)
        End Using
        MikrotikConfiguracion.Cargar(True)
        ActualizarEtiquetaConexion()
    End Sub

#End Region

#Region "Operaciones en el router"

    ''' <summary>
    ''' Da de alta en el router a un cliente ya registrado en el sistema:
    ''' lease fijo de su IP para su MAC y cola de velocidad. No crea al
    ''' cliente en el sistema.
    ''' </summary>
    Private Sub btnAlta_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Read-only sessions are stopped before any row is read. The same guard repeats for cut,
        ' activation and speed, but review and both listing buttons have none.
        If Sesion.BloqueadoPorSoloConsulta(Me, "operar el router") Then Return
        Dim fila As DataRow = FilaSeleccionada()
        If fila Is Nothing Then
            MostrarEstado("Selecciona un cliente.", True) : Return
        End If

        Dim nombre As String = TextoDe(fila, "nombre", "")
        Dim ip As String = TextoDe(fila, "ip", "")
        Dim mac As String = TextoDe(fila, "mac", "")
        ' IP and MAC come from the row as it stands, which may hold unsaved grid edits; hence the
        ' hint to save.
        If ip = "" OrElse mac = "" Then
            MostrarEstado("Para dar de alta al cliente en el router necesitas capturarle IP y MAC en la rejilla (y guardar con 'Guardar datos de red').", True) : Return
        End If
        ' The system id is embedded in the router comment, giving for example "Ana (Wisp 42)".
        Dim comentario As String = $"{nombre} (Wisp {Convert.ToInt32(fila("id"))})"

        Dim resumen As String =
            $"Se dará de alta en el router {MikrotikConfiguracion.Host}:" & vbCrLf & vbCrLf &
            $"  Cliente: {nombre}" & vbCrLf &
            $"  Lease fijo: {ip} para la MAC {mac}" & vbCrLf &
            $"  Cola de velocidad: {txtSubida.Text}/{txtBajada.Text} (subida/bajada)" & vbCrLf & vbCrLf & "¿Continuar?"
        ' Unlike the cut confirmation, Yes is the default button here.
        If MessageBox.Show(Me, resumen, "Confirmar alta en el router", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' Speeds are read from the boxes untrimmed when the lambda runs, and a successful add does
        ' not write them to cliente. ALTA is logged but never queued for retry.
        Ejecutar(fila, "ALTA", comentario, Function(s) s.AltaCliente(comentario, ip, mac, txtSubida.Text, txtBajada.Text, TextoDe(fila, "usuario_mk", "")))
    End Sub

    Private Sub btnCortar_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "operar el router") Then Return
        Dim fila As DataRow = FilaSeleccionada()
        If fila Is Nothing Then
            MostrarEstado("Selecciona un cliente.", True) : Return
        End If

        Dim identificador As String = IdentificadorDe(fila)
        Dim mensaje As String =
            "Se le va a CORTAR el servicio a:" & vbCrLf & vbCrLf &
            $"  {TextoDe(fila, "nombre", "")}" & vbCrLf &
            $"  Identificador en el router: {identificador}" & vbCrLf & vbCrLf &
            "El cliente se queda sin internet de inmediato. ¿Continuar?"
        ' Button2 makes No the default, so pressing Enter cancels the cut.
        If MessageBox.Show(Me, mensaje, "Confirmar corte", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        ' clienteId is 0 when the row has no parsable id. The lambda receives both the router
        ' identifier and the row's IP.
        Dim clienteId As Integer = ClienteDe(fila)
        Ejecutar(fila, "CORTE", identificador, Function(s) ServicioCliente.Cortar(s, clienteId, identificador, TextoDe(fila, "ip", "")))
    End Sub

    Private Sub btnActivar_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "operar el router") Then Return
        Dim fila As DataRow = FilaSeleccionada()
        If fila Is Nothing Then
            MostrarEstado("Selecciona un cliente.", True) : Return
        End If

        Dim identificador As String = IdentificadorDe(fila)
        Dim ip As String = TextoDe(fila, "ip", "")
        Dim clienteId As Integer = ClienteDe(fila)
        ' Activation runs without any confirmation dialog.
        Ejecutar(fila, "ACTIVACION", identificador, Function(s) ServicioCliente.Activar(s, clienteId, identificador, ip))
    End Sub

    Private Sub btnVelocidad_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "operar el router") Then Return
        Dim fila As DataRow = FilaSeleccionada()
        If fila Is Nothing Then
            MostrarEstado("Selecciona un cliente.", True) : Return
        End If

        Dim identificador As String = IdentificadorDe(fila)
        Dim ip As String = TextoDe(fila, "ip", "")
        ' Speeds are taken once, before the call, so the values sent to the router and later saved
        ' are the same snapshot. If saving fails, the router keeps the new speed while cliente
        ' keeps the old one, and only a warning is written.
        Dim subida As String = txtSubida.Text.Trim()
        Dim bajada As String = txtBajada.Text.Trim()
        ' La cola se nombra con la comunidad y el nombre del cliente; si faltan, con el identificador.
        Dim motivo As String = $"{TextoDe(fila, "comunidad", "")} {TextoDe(fila, "nombre", "")}".Trim()

        ' Tras aplicar el cambio en el router, se persiste la velocidad en la base.
        Ejecutar(fila, "VELOCIDAD", identificador,
                 Function(s) s.CambiarVelocidad(If(motivo = "", identificador, motivo), ip, subida, bajada, True),
                 Sub(conn, resultado) If resultado.Exito Then GuardarVelocidad(conn, Convert.ToInt32(fila("id")), subida, bajada))
    End Sub

    Private Sub btnRevisar_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim fila As DataRow = FilaSeleccionada()
        If fila Is Nothing Then
            MostrarEstado("Selecciona un cliente.", True) : Return
        End If

        Dim identificador As String = IdentificadorDe(fila)
        Dim ip As String = TextoDe(fila, "ip", "")
        ' The review is logged as REVISION but never queued.
        Ejecutar(fila, "REVISION", identificador, Function(s) s.ConsultarEstado(identificador, ip))
    End Sub

    ''' <summary>Muestra los clientes cortados en el router.</summary>
    Private Sub btnCortados_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The listing replaces the grid source; clientes and its pending edits stay untouched
        ' behind it.
        MostrarListado(Function(s) s.ListarCortados(), "cortado(s) en el router")
    End Sub

    ''' <summary>Muestra los clientes conectados al router en este momento.</summary>
    Private Sub btnActivos_Click(ByVal sender As Object, ByVal e As EventArgs)
        MostrarListado(Function(s) s.ListarActivos(), "conectado(s) en este momento")
    End Sub

    ''' <summary>
    ''' Conecta al router, ejecuta una consulta de listado y muestra el resultado
    ''' en la rejilla superior. No toca la base: es solo informativo.
    ''' </summary>
    Private Sub MostrarListado(ByVal consulta As Func(Of MikrotikServicio, DataTable), ByVal descripcion As String)
        ' Unlike Ejecutar, a failed connection here is not queued, since a listing changes
        ' nothing.
        EstablecerEnEjecucion(True)
        Try
            Using servicio As New MikrotikServicio()
                Dim conexion As ResultadoMikrotik = servicio.Conectar()
                If Not conexion.Exito Then
                    MostrarEstado(conexion.Mensaje, True)
                    ' Returning from inside the Using and Try still disposes the service and runs
                    ' Finally, so the buttons come back.
                    Return
                End If
                ' The columns come straight from the returned table, and ConfigurarColumnas is not
                ' called for it.
                Dim tabla As DataTable = consulta(servicio)
                ' La rejilla deja de ser la vista de clientes: el listado se
                ' muestra en su lugar hasta que se haga la siguiente busqueda.
                dgvClientes.DataSource = tabla
                ' The service's command trace is written even though the table already shows the
                ' result.
                Escribir(String.Join(vbCrLf, servicio.Traza))
                MostrarEstado($"{tabla.Rows.Count} {descripcion}. Usa 'Buscar' para volver a la lista de clientes.", False)
            End Using
        Catch ex As Exception
            MostrarEstado("Error al consultar el router: " & ex.Message, True)
        Finally
            EstablecerEnEjecucion(False)
        End Try
    End Sub

    ' Solo la activacion y el corte se dejan en la cola de pendientes para reintentarse.
    Private Function EsOperacionEncolable(ByVal operacion As String) As Boolean
        ' Exact uppercase match: ALTA, VELOCIDAD and REVISION always return False.
        Return operacion = "ACTIVACION" OrElse operacion = "CORTE"
    End Function

    ' Deja la operacion en la cola de pendientes si es de las que se reintentan.
    Private Sub AnotarPendiente(ByVal fila As DataRow, ByVal operacion As String, ByVal identificador As String, ByVal motivo As String)
        If EsOperacionEncolable(operacion) Then
            ' EncolarSeguro takes no connection because this path runs when the router was
            ' unreachable, before this form has opened one. fila must have an id column, or
            ' Convert.ToInt32 throws into Ejecutar's outer Catch.
            MikrotikReintentos.EncolarSeguro(Convert.ToInt32(fila("id")), operacion, identificador, TextoDe(fila, "nombre", ""), motivo)
            Escribir("Quedó pendiente: el sistema la reintenta al iniciar (Red › Pendientes del router).")
        End If
    End Sub

    ''' <summary>
    ''' Ejecuta una operacion en el router y, si procede, la registra en la
    ''' base de datos. Si el router no se alcanza, la operacion queda anotada
    ''' en la cola de pendientes para reintentarse sola al iniciar el sistema.
    ''' </summary>
    Private Sub Ejecutar(ByVal fila As DataRow, ByVal operacion As String, ByVal identificador As String, ByVal accion As Func(Of MikrotikServicio, ResultadoMikrotik), Optional ByVal despues As Action(Of MySqlConnection, ResultadoMikrotik) = Nothing)
        ' Order: connect, run the action, write the trace and result, then log, queue or resolve,
        ' and finally run the optional callback on the database.
        EstablecerEnEjecucion(True)
        Try
            Dim resultado As ResultadoMikrotik
            ' The service is disposed before any database work, so the router session closes
            ' first.
            Using servicio As New MikrotikServicio()
                Dim conexion As ResultadoMikrotik = servicio.Conectar()
                If Not conexion.Exito Then
                    Escribir(conexion.Mensaje)
                    ' La operacion queda en la cola de reintentos con el motivo del fallo de conexion.
                    AnotarPendiente(fila, operacion, identificador, conexion.Mensaje)
                    MostrarEstado(conexion.Mensaje, True)
                    Return
                End If
                ' resultado is assigned only here; the connection-failure path returns before it
                ' is read.
                resultado = accion(servicio)
                Escribir(String.Join(vbCrLf, servicio.Traza))
            End Using

            ' Output is written trimmed and only when not blank; the message always follows it.
            If Not String.IsNullOrWhiteSpace(resultado.Salida) Then Escribir(resultado.Salida.Trim())
            Escribir(resultado.Mensaje)
            MostrarEstado(resultado.Mensaje, Not resultado.Exito)

            Try
                ' Database work has its own Try, so a database failure after the router call only
                ' adds a warning and leaves the router status already shown.
                Using conn As New MySqlConnection(variables.CadenaConexion())
                    conn.Open()
                    ' Every operation that reached the router is registered first, whether it
                    ' succeeded or failed.
                    MikrotikEsquema.Registrar(conn, Convert.ToInt32(fila("id")), operacion, identificador, TextoDe(fila, "nombre", ""), resultado)
                    ' Si la operacion se resolvio, se quita de pendientes; si
                    ' fallo, queda en cola para reintentarse.
                    If EsOperacionEncolable(operacion) Then
                        If resultado.Exito Then
                            ' A success clears the matching pending entry, and a failure queues it
                            ' on the same open connection.
                            MikrotikReintentos.Resolver(conn, Convert.ToInt32(fila("id")), operacion, resultado.Mensaje)
                        Else
                            MikrotikReintentos.Encolar(conn, Convert.ToInt32(fila("id")), operacion, identificador, TextoDe(fila, "nombre", ""), resultado.Mensaje)
                            Escribir("Quedó pendiente: el sistema la reintenta al iniciar (Red › Pendientes del router).")
                        End If
                    End If
                    ' The callback runs after logging and queueing, whatever the outcome, so it
                    ' must check Exito itself, as the speed callback does.
                    If despues IsNot Nothing Then despues(conn, resultado)
                End Using
            Catch exDb As Exception
                Escribir("AVISO: la operación se aplicó en el router pero no se pudo registrar en la base de datos: " & exDb.Message)
            End Try
        Catch ex As Exception
            ' This Catch handles exceptions from connecting, from the action, or from queueing on
            ' connection failure; Finally then re-enables the buttons.
            MostrarEstado("Error al operar el router: " & ex.Message, True)
        Finally
            EstablecerEnEjecucion(False)
        End Try
    End Sub

#End Region

#Region "Guardar datos de red"

    ''' <summary>
    ''' Guarda en la base los datos de red capturados o completados en la
    ''' rejilla (IP, MAC, usuario del router, velocidades). La edicion en
    ''' pantalla por si sola no persiste.
    ''' </summary>
    Private Sub btnGuardarDatos_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Nothing to save before the first successful load.
        If clientes Is Nothing Then Return
        If Sesion.BloqueadoPorSoloConsulta(Me, "guardar datos de red") Then Return
        ' EndEdit commits the cell being edited so its value counts as a change.
        dgvClientes.EndEdit()
        ' GetChanges is used only to test for emptiness; the loop then walks clientes itself.
        Dim cambios As DataTable = clientes.GetChanges()
        If cambios Is Nothing OrElse cambios.Rows.Count = 0 Then
            MostrarEstado("No hay cambios que guardar.", False)
            Return
        End If

        Try
            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                Dim actualizados As Integer = 0
                For Each fila As DataRow In clientes.Rows
                    ' Only modified rows are written; added or deleted rows cannot arise because
                    ' the grid disallows both.
                    If fila.RowState <> DataRowState.Modified Then Continue For

                    ' Valida el formato de la MAC antes de persistirla.
                    Dim macTexto As String = Convert.ToString(fila("mac")).Trim()
                    If macTexto <> "" Then
                        Dim normalizada As String = MikrotikServicio.NormalizarMac(macTexto)
                        If normalizada = "" Then
                            MostrarEstado($"La MAC '{macTexto}' de {fila("nombre")} no es válida. Usa el formato AA:BB:CC:DD:EE:FF.", True)
                            ' Returning here skips AcceptChanges, so rows already written stay
                            ' marked Modified and are written again on the next save.
                            Return
                        End If
                        ' The normalized form goes back into the row, so both the database and the
                        ' grid hold it.
                        fila("mac") = normalizada
                    End If

                    ' All five network fields are written from the row, even the unchanged ones;
                    ' blank values become NULL.
                    Const actualizacionSql As String =
                        "UPDATE cliente
                               SET ip = @ip, mac = @mac, usuario_mk = @usuario,
                                   velocidad_subida = @subida, velocidad_bajada = @bajada
                               WHERE id = @id"
                    Using cmd As New MySqlCommand(actualizacionSql, conn)
                        cmd.Parameters.AddWithValue("@ip", ValorONulo(fila, "ip"))
                        cmd.Parameters.AddWithValue("@mac", ValorONulo(fila, "mac"))
                        cmd.Parameters.AddWithValue("@usuario", ValorONulo(fila, "usuario_mk"))
                        cmd.Parameters.AddWithValue("@subida", ValorONulo(fila, "velocidad_subida"))
                        cmd.Parameters.AddWithValue("@bajada", ValorONulo(fila, "velocidad_bajada"))
                        cmd.Parameters.AddWithValue("@id", Convert.ToInt32(fila("id")))
                        cmd.ExecuteNonQuery()
                    End Using
                    actualizados += 1
                Next
                ' Accepting only after every row succeeds makes the next GetChanges empty.
                clientes.AcceptChanges()
                MostrarEstado($"{actualizados} cliente(s) actualizados.", False)
            End Using
        Catch ex As Exception
            MostrarEstado("Error al guardar datos de red: " & ex.Message, True)
        End Try
    End Sub

#End Region

#Region "Ayudantes"

    ''' <summary>
    ''' Runs on Ejecutar's open connection and stores the texts as given, so empty strings are saved
    ''' as empty rather than NULL.
    ''' </summary>
    Private Sub GuardarVelocidad(ByVal conn As MySqlConnection, ByVal clienteId As Integer, ByVal subida As String, ByVal bajada As String)
        Using cmd As New MySqlCommand("UPDATE cliente SET velocidad_subida = @subida, velocidad_bajada = @bajada WHERE id = @id", conn)
            cmd.Parameters.AddWithValue("@subida", subida)
            cmd.Parameters.AddWithValue("@bajada", bajada)
            cmd.Parameters.AddWithValue("@id", clienteId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' " 5M " is saved as "5M", while "" or "   " is saved as NULL.
    ''' </summary>
    Private Function ValorONulo(ByVal fila As DataRow, ByVal columna As String) As Object
        If fila.IsNull(columna) Then Return DBNull.Value
        Dim v As String = Convert.ToString(fila(columna)).Trim()
        Return If(v = "", DirectCast(DBNull.Value, Object), CObj(v))
    End Function

    ''' <summary>
    ''' Blank text is ignored; other text gets a 24-hour time prefix, as in "[09:15:02] texto".
    ''' </summary>
    Private Sub Escribir(ByVal texto As String)
        If String.IsNullOrWhiteSpace(texto) Then Return
        Dim hora As String = DateTime.Now.ToString("HH:mm:ss")
        txtSalida.AppendText($"[{hora}] {texto.TrimEnd()}{vbCrLf}")
        ' Moving the caret to the end and scrolling keeps the newest line visible.
        txtSalida.SelectionStart = txtSalida.TextLength
        txtSalida.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' The router calls block the UI thread, so DoEvents lets the disabled buttons, cursor and
    ''' marquee repaint before the call starts.
    ''' </summary>
    Private Sub EstablecerEnEjecucion(ByVal enEjecucion As Boolean)
        barraProgreso.Visible = enEjecucion
        barraProgreso.MarqueeAnimationSpeed = If(enEjecucion, 30, 0)
        For Each b As System.Windows.Forms.Button In botones
            b.Enabled = Not enEjecucion
        Next
        Cursor = If(enEjecucion, Cursors.WaitCursor, Cursors.Default)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Each call replaces the previous message, red for errors and green otherwise.
    ''' </summary>
    Private Sub MostrarEstado(ByVal mensaje As String, ByVal esError As Boolean)
        lblEstado.ForeColor = If(esError, System.Drawing.Color.Firebrick, System.Drawing.Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

#End Region

End Class
