' Runs a diagnosis of one customer's network path. It reads the customer from MySQL and builds the
' list of devices to ping: the assigned emitter chain or the community topology, then the
' customer's own equipment. It pings them through a Mikrotik connection, checks the customer's
' router account, saves the result as a numbered folio and lists earlier folios. Diagnosticar is
' the only writer of ultimo, detalleRouter and nombreCliente, and the result view, copy button and
' automatic browser opening read them afterwards. On first display the history loads, then the
' diagnosis runs and reloads the history so the new folio appears.
Imports System.Data
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

''' <summary>
''' Diagnóstico de un cliente, desde su ficha. Revisa el recorrido completo:
''' desde el concentrador (o la antena emisora) hasta el equipo del cliente, uno
''' por uno, y confirma si se ve bien y si la cuenta PPPoE/Hotspot está activa
''' o si va con adeudo.
''' </summary>
Public Class diagnosticoCliente
    Inherits Form

    ''' <summary>
    ''' Customer key fixed at construction; every query, the saved network state and the history use
    ''' it.
    ''' </summary>
    Private ReadOnly clienteId As Integer

    ''' <summary>
    ''' Latest run's result; it stays Nothing until a run gets past the Mikrotik connection, which
    ''' is why the result view, copy button and automatic opening check it first.
    ''' </summary>
    Private ultimo As ResultadoDiagnostico
    ''' <summary>
    ''' Router account text from the latest run, or an explanation when there is no identifier; it
    ''' is shown under the chain and added to the copied report when not blank.
    ''' </summary>
    Private detalleRouter As String = ""
    ''' <summary>
    ''' Name loaded by the last run; it labels the customer's equipment rows and heads the copied
    ''' report.
    ''' </summary>
    Private nombreCliente As String = ""

    Public Sub New(ByVal idCliente As Integer)
        clienteId = idCliente
        ConstruirInterfaz()
    End Sub

    ''' <summary>
    ''' Builds the whole form in code and hooks Shown, so the first diagnosis starts only once the
    ''' window is visible.
    ''' </summary>
    Private Sub ConstruirInterfaz()
        ' Settings load before anything else because ResolverIdentificador later reads the
        ' operating mode and the Hotspot MAC option from them.
        MikrotikConfiguracion.Cargar(False)

        Me.Text = "Diagnóstico del cliente"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(920, 700)
        MinimumSize = New Size(860, 600)

        ' Header filled by Diagnosticar with the customer's name, community and IP.
        lblCliente = New Label() With {.Location = New Point(14, 10), .Size = New Size(892, 20),
                                       .Font = New Font(Font, FontStyle.Bold),
                                       .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(lblCliente)

        pestanas = New TabControl() With {
            .Location = New Point(8, 34),
            .Size = New Size(904, 614),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        }
        Me.Controls.Add(pestanas)

        ' The order of tabs matters: CargarHistorial renames TabPages(1), which is the history
        ' page only because it is added second.
        paginaDiagnostico = New TabPage("Diagnóstico de ahora")
        paginaHistorial = New TabPage("Historial de revisiones")
        pestanas.TabPages.Add(paginaDiagnostico)
        pestanas.TabPages.Add(paginaHistorial)

        ConstruirDiagnostico()
        ConstruirHistorial()

        ' Status line written through MostrarEstado: green for information, red for errors.
        lblEstado = New Label() With {
            .Location = New Point(14, 656),
            .Size = New Size(790, 36),
            .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        }
        Me.Controls.Add(lblEstado)

        ' DialogResult Cancel plus CancelButton makes Esc press this button, which closes the form
        ' when it is shown modally.
        Dim btnCerrar As New Button() With {
            .Text = "Cerrar", .Location = New Point(816, 660), .Size = New Size(90, 28),
            .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom, .DialogResult = DialogResult.Cancel
        }
        Me.Controls.Add(btnCerrar)
        Me.CancelButton = btnCerrar

        ' Shown fires after the first display; the handler takes no parameters, which VB's relaxed
        ' delegate conversion accepts.
        AddHandler Me.Shown, AddressOf Diagnosticar_AlAbrir
    End Sub

    Private Sub ConstruirDiagnostico()
        lblResumen = New Label() With {.Location = New Point(12, 10), .Size = New Size(866, 40),
                                       .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        paginaDiagnostico.Controls.Add(lblResumen)

        dgvCadena = New DataGridView() With {
            .Location = New Point(12, 56), .Size = New Size(866, 190),
            .ReadOnly = True, .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        ' Row colours depend on the Responde and Pérdida text that MostrarResultado writes.
        AddHandler dgvCadena.CellFormatting, AddressOf dgvCadena_CellFormatting
        paginaDiagnostico.Controls.Add(dgvCadena)

        ' Repetir / abrir / copiar, en el panel del diagnóstico.
        btnRepetir = CrearBoton(paginaDiagnostico, "Repetir diagnóstico", 12, 254, 170, AddressOf btnRepetir_Click)
        ' Opens the IP of whichever chain row is selected, not only the customer's equipment.
        btnAbrirAntena = CrearBoton(paginaDiagnostico, "Abrir el equipo seleccionado", 190, 254, 210, AddressOf btnAbrirAntena_Click)
        btnCopiar = CrearBoton(paginaDiagnostico, "Copiar reporte", 408, 254, 150, AddressOf btnCopiar_Click)

        ' Checked by default; AbrirLaAntenaDelCliente reads it at the end of each run.
        chkAbrirAlTerminar = New CheckBox() With {
            .Text = "Abrir la antena del cliente al terminar",
            .Location = New Point(568, 258), .Size = New Size(280, 22), .Checked = True
        }
        paginaDiagnostico.Controls.Add(chkAbrirAlTerminar)

        ' Hidden and with animation speed 0 at rest; EstablecerEnEjecucion shows it and starts the
        ' marquee during a run.
        barraProgreso = New ProgressBar() With {
            .Location = New Point(12, 288), .Size = New Size(866, 10),
            .Style = ProgressBarStyle.Marquee, .MarqueeAnimationSpeed = 0, .Visible = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        paginaDiagnostico.Controls.Add(barraProgreso)

        ' Read-only log; text only enters through Escribir, which keeps it scrolled to the end.
        txtDetalle = New TextBox() With {
            .Location = New Point(12, 304), .Size = New Size(866, 268),
            .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
            .Font = New Font("Consolas", 8.5F),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        paginaDiagnostico.Controls.Add(txtDetalle)
    End Sub

    Private Sub ConstruirHistorial()
        lblLecturaHistorial = New Label() With {.Location = New Point(12, 10), .Size = New Size(730, 56),
                                                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        paginaHistorial.Controls.Add(lblLecturaHistorial)

        ' The summary label leaves room on the right for this refresh button.
        btnActualizarHistorial = CrearBoton(paginaHistorial, "Actualizar", 750, 12, 128, AddressOf btnActualizarHistorial_Click)
        ' Overrides CrearBoton's top-left anchor so the button follows the right edge when the
        ' form is resized.
        btnActualizarHistorial.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        dgvHistorial = New DataGridView() With {
            .Location = New Point(12, 74), .Size = New Size(866, 200),
            .ReadOnly = True, .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        ' Selecting a folio loads its recorded chain into the lower grid.
        AddHandler dgvHistorial.SelectionChanged, AddressOf dgvHistorial_SelectionChanged
        AddHandler dgvHistorial.CellFormatting, AddressOf dgvHistorial_CellFormatting
        paginaHistorial.Controls.Add(dgvHistorial)

        paginaHistorial.Controls.Add(New Label() With {
            .Text = "La cadena que se recorrió en el folio seleccionado:",
            .Location = New Point(12, 282), .Size = New Size(500, 18), .ForeColor = Color.DimGray})

        ' Lower grid; CargarHistorial empties it on every reload, because the selected folio may
        ' no longer be the one shown.
        dgvHistorialDetalle = New DataGridView() With {
            .Location = New Point(12, 302), .Size = New Size(866, 270),
            .ReadOnly = True, .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        paginaHistorial.Controls.Add(dgvHistorialDetalle)
    End Sub

    ''' <summary>
    ''' Creates a 28-pixel-high button at the given position and width, wires Click to the handler
    ''' and adds it to the container; the anchor is top-left unless the caller changes it
    ''' afterwards.
    ''' </summary>
    Private Function CrearBoton(ByVal destino As Control, ByVal texto As String,
                                ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer,
                                ByVal manejador As EventHandler) As Button
        Dim b As New Button() With {.Text = texto, .Location = New Point(x, y), .Size = New Size(ancho, 28),
                                    .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        AddHandler b.Click, manejador
        destino.Controls.Add(b)
        Return b
    End Function

    Private Sub btnRepetir_Click(sender As Object, e As EventArgs)
        Diagnosticar()
    End Sub

    ''' <summary>
    ''' Corre el diagnóstico de la cadena del cliente, y luego revisa su
    ''' cuenta PPPoE/Hotspot en el router para ver si está activa o tiene adeudo.
    ''' </summary>
    Private Sub Diagnosticar()
        ' Locks the buttons and clears the log first; the Finally block unlocks them on every
        ' exit, including the early Returns below.
        EstablecerEnEjecucion(True)
        txtDetalle.Clear()
        Try
            Dim pasos As New List(Of DispositivoRed)
            Dim comunidadId As Integer
            Dim identificacion As String
            Dim ipCliente As String = ""
            Dim avisoSinEmisor As String = ""

            ' The first connection only gathers the path and is closed before any Mikrotik work
            ' starts.
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                MikrotikEsquema.Asegurar(conexion, False)
                ' COALESCE turns NULL columns into '' or 0, so the Convert calls below get empty
                ' text or zero instead of DBNull.
                Dim fila As DataTable = Datos.Consultar(conexion,
                    "SELECT c.nombre, COALESCE(c.ip,'') AS ip, COALESCE(c.mac,'') AS mac," &
                    "       COALESCE(c.usuario_mk,'') AS usuario_mk, COALESCE(c.id_comunidad,0) AS comunidad_id," &
                    "       COALESCE(com.descripcion,'') AS comunidad" &
                    " FROM cliente c" &
                    " LEFT JOIN comunidad com ON com.id = c.id_comunidad" &
                    " WHERE c.id = @id", Datos.Parametros("@id", clienteId))
                ' An unknown id ends the run with a red status; Finally still restores the
                ' buttons.
                If fila.Rows.Count = 0 Then
                    MostrarEstado("No se encontró el cliente.", True)
                    Return
                End If

                Dim datos0 As DataRow = fila.Rows(0)
                nombreCliente = Convert.ToString(datos0("nombre"))
                ipCliente = Convert.ToString(datos0("ip")).Trim()
                comunidadId = Convert.ToInt32(datos0("comunidad_id"))
                identificacion = ResolverIdentificador(datos0)
                ' A blank IP is shown as "IP (sin capturar)" instead of an empty value.
                lblCliente.Text = $"{nombreCliente}  ·  {Convert.ToString(datos0("comunidad"))}  ·  IP {If(ipCliente = "", "(sin capturar)", ipCliente)}"

                ' Punto de partida del recorrido: primero la antena que surte a ESTE
                ' cliente (su emisor asignado).
                Dim emisorAsignado As Boolean = False
                If ipCliente <> "" Then
                    ' The chain lookup only runs with a captured IP and sets emisorAsignado by
                    ' reference, which decides the warning below.
                    pasos = DiagnosticoRed.ObtenerCadenaDeCliente(conexion, clienteId, ipCliente, emisorAsignado)
                End If
                ' Fallback when the IP is blank or no chain came back: the whole topology of the
                ' customer's community is checked instead.
                If pasos.Count = 0 Then pasos = DiagnosticoRed.ObtenerTopologia(conexion, comunidadId)
                ' The warning is empty when an emitter was assigned; otherwise it is written to
                ' the log after the results.
                avisoSinEmisor = If(emisorAsignado, "", "Este cliente no tiene emisor asignado, así que se revisaron todos los del segmento. Asígnaselo en Red › Diagnóstico de enlace, pestaña Topología.")

                ' Y al final, el equipo del cliente (su antena o CPE) para revisar si
                ' responde. Se le pone un orden muy tardío para que quede al final de la
                ' cascada, después del emisor que lo surte.
                Dim equipos As List(Of EquipoCliente) = CatalogoEquipos.EquiposDeCliente(conexion, clienteId, ipCliente).Where(Function(x) x.Ip <> "").ToList()
                ' Orden is 99 plus the equipment's own order, so orders 1 and 2 become 100 and 101
                ' and sort after any step with Orden below 100.
                For Each eq As EquipoCliente In equipos
                    pasos.Add(New DispositivoRed() With {
                        .Rol = "cliente",
                        .Nombre = If(eq.Nombre = "", nombreCliente, $"{nombreCliente} — {eq.Nombre}"),
                        .Ip = eq.Ip,
                        .Orden = 99 + eq.Orden})
                Next
                ' Si la lista de equipos no trae la IP capturada del cliente, se revisa
                ' también esa IP.
                If ipCliente <> "" AndAlso Not equipos.Any(Function(eq) eq.Ip.Equals(ipCliente, StringComparison.OrdinalIgnoreCase)) Then
                    pasos.Add(New DispositivoRed() With {
                        .Rol = "cliente", .Nombre = nombreCliente, .Ip = ipCliente, .Orden = 999})
                End If
            End Using

            ' Only reached with no chain, no community topology, no equipment with an IP and no
            ' captured IP.
            If pasos.Count = 0 Then
                MostrarEstado("Este cliente no tiene IP capturada y su comunidad no tiene topología dada de alta. Configúrala en Red › Diagnóstico de enlace.", True)
                Return
            End If

            Using servicio As New MikrotikServicio()
                Dim conex As ResultadoMikrotik = servicio.Conectar()
                ' When the connection fails, the message goes to both the status and the log, and
                ' ultimo keeps the previous run's result.
                If Not conex.Exito Then
                    MostrarEstado(conex.Mensaje, True)
                    Escribir(conex.Mensaje)
                    Return
                End If

                ultimo = DiagnosticoRed.EjecutarDiagnostico(servicio, pasos, 4)

                ' Guardamos el estado actual de la antena del cliente.
                Try
                    ' The last step with role "cliente" stands for the customer's current state; a
                    ' failure to save it is swallowed so the results still show.
                    Dim pasoCliente = ultimo.Pasos.LastOrDefault(Function(p) p.Dispositivo IsNot Nothing AndAlso p.Dispositivo.Rol = "cliente")
                    If pasoCliente IsNot Nothing Then
                        Using conRed As MySqlConnection = Datos.AbrirConexion()
                            EstadoRedCliente.Registrar(conRed, clienteId, pasoCliente.Ping, "diagnostico")
                        End Using
                    End If
                Catch
                    ' Si no se pudo registrar, no impedimos mostrar el diagnóstico.
                End Try

                ' The IP is passed along with the identifier; a blank identifier skips the router
                ' query and stores an explanation instead.
                If identificacion <> "" Then
                    Dim estadoPago As ResultadoMikrotik = servicio.ConsultarEstado(identificacion, ipCliente)
                    detalleRouter = estadoPago.Salida
                Else
                    detalleRouter = "El cliente no tiene identificador de router capturado (usuario o MAC), así que no se pudo revisar su cuenta."
                End If
            End Using

            ' Results are shown before saving, so the grid fills even when the save below fails.
            MostrarResultado()
            If avisoSinEmisor <> "" Then Escribir(avisoSinEmisor)

            Try
                Using conexion2 As MySqlConnection = Datos.AbrirConexion()
                    ' The folio returned by the save is appended to the status; if the save
                    ' throws, the summary is shown without it.
                    Dim folio As Integer = DiagnosticoRed.GuardarDiagnostico(conexion2, comunidadId, clienteId, ultimo)
                    MostrarEstado($"{ultimo.Resumen} (folio {folio})", Not ultimo.Exito)
                End Using
            Catch
                MostrarEstado(ultimo.Resumen, Not ultimo.Exito)
            End Try

            ' The history reloads so the folio just saved appears before the customer's equipment
            ' is opened.
            CargarHistorial()
            AbrirLaAntenaDelCliente()
        Catch ex As Exception
            ' Any other exception ends up in the status line; the Finally block still unlocks the
            ' form.
            MostrarEstado("Error durante el diagnóstico: " & ex.Message, True)
        Finally
            EstablecerEnEjecucion(False)
        End Try
    End Sub

    ''' <summary>
    ''' Obtiene el identificador con que el cliente llega al router (usuario PPPoE,
    ''' usuario Hotspot, o la IP de planes estáticos) tomándolo del modo activo.
    ''' </summary>
    Private Function ResolverIdentificador(ByVal fila As DataRow) As String
        ' Modes that identify by IP return the IP even when usuario_mk is filled.
        If MikrotikConfiguracion.IdentificadorEsIP(MikrotikConfiguracion.Modo) Then
            Return Convert.ToString(fila("ip")).Trim()
        End If

        Dim usuario As String = Convert.ToString(fila("usuario_mk")).Trim()
        ' Otherwise the stored router user wins whenever it is not blank.
        If usuario <> "" Then Return usuario
        ' Only Hotspot with MAC-as-user reaches the MAC: with usuario_mk blank and a MAC stored,
        ' the normalized MAC is returned.
        If MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot AndAlso MikrotikConfiguracion.UsuarioHotspotEsMac Then
            Dim mac As String = MikrotikServicio.NormalizarMac(Convert.ToString(fila("mac")))
            If mac <> "" Then Return mac
        End If
        ' The last fallback is the IP, which can be blank; Diagnosticar then skips the account
        ' check.
        Return Convert.ToString(fila("ip")).Trim()
    End Function

    Private Sub MostrarResultado()
        If ultimo Is Nothing Then Return

        ' dgvCadena_CellFormatting reads "Responde" and "Pérdida", and btnAbrirAntena_Click reads
        ' "IP", so renaming a column means changing those readers too.
        Dim tabla As New DataTable()
        tabla.Columns.Add("Rol")
        tabla.Columns.Add("Equipo")
        tabla.Columns.Add("IP")
        tabla.Columns.Add("Responde")
        tabla.Columns.Add("Pérdida")
        tabla.Columns.Add("Latencia")
        For Each p As PasoDiagnostico In ultimo.Pasos
            ' Example: a reply with 0 loss and 12.5 ms gives "SÍ", "0%", "12.5 ms"; no reply gives
            ' "NO" with "—" for latency.
            tabla.Rows.Add(p.Dispositivo.RolDescripcion, p.Dispositivo.Nombre, p.Dispositivo.Ip,
                           If(p.Ping.Respondio, "SÍ", "NO"),
                           $"{p.Ping.PerdidaPorcentaje}%",
                           If(p.Ping.Respondio, String.Format("{0:0.##} ms", p.Ping.LatenciaMs), "—"))
        Next

        dgvCadena.DataSource = tabla
        lblResumen.ForeColor = If(ultimo.Exito, Color.DarkGreen, Color.Firebrick)
        lblResumen.Text = ultimo.Resumen
        Escribir(ultimo.Salida)

        ' The router section is added only when there is account text.
        If Not String.IsNullOrWhiteSpace(detalleRouter) Then
            Escribir("── Estado en el router ──")
            Escribir(detalleRouter)
        End If
    End Sub

    ''' <summary>
    ''' Rows reading "NO" turn red; other rows whose loss text is not exactly "0%", for example
    ''' "20%", turn yellow. This relies on the "{value}%" text built in MostrarResultado.
    ''' </summary>
    Private Sub dgvCadena_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Skips header and out-of-range rows, which can arrive while the grid is rebinding.
        If e.RowIndex < 0 OrElse e.RowIndex >= dgvCadena.Rows.Count Then Return

        Dim vista = TryCast(dgvCadena.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If vista Is Nothing OrElse Not vista.Row.Table.Columns.Contains("Responde") Then Return

        If Convert.ToString(vista.Row("Responde")) = "NO" Then
            e.CellStyle.BackColor = Color.MistyRose
            e.CellStyle.ForeColor = Color.Firebrick
        ElseIf Convert.ToString(vista.Row("Pérdida")) <> "0%" Then
            e.CellStyle.BackColor = Color.LightGoldenrodYellow
        End If
    End Sub

    ''' <summary>
    ''' Abre en el navegador la antena del cliente del último diagnóstico. Si no
    ''' responde, sólo lo avisa.
    ''' </summary>
    Private Sub AbrirLaAntenaDelCliente()
        ' Skipped when the box is unchecked or no diagnosis has completed.
        If chkAbrirAlTerminar Is Nothing OrElse Not chkAbrirAlTerminar.Checked OrElse ultimo Is Nothing Then Return

        Try
            ' Uses the same "last customer step" rule as the saved network state.
            Dim pasoAntena = ultimo.Pasos.LastOrDefault(Function(p) p.Dispositivo IsNot Nothing AndAlso p.Dispositivo.Rol = "cliente")
            If pasoAntena Is Nothing OrElse pasoAntena.Dispositivo.Ip = "" Then
                Escribir("No se abrió ninguna antena: el cliente no tiene equipo con IP capturada.")
                Return
            End If

            ' When Ping is Nothing the check is skipped and the browser opens anyway.
            If pasoAntena.Ping IsNot Nothing AndAlso Not pasoAntena.Ping.Respondio Then
                Escribir($"No se abrió {pasoAntena.Dispositivo.Ip} en el navegador porque no responde. " &
                         "Si el equipo se prende, ábrelo con el botón de arriba.")
                Return
            End If

            ' The outcome goes to the log, not the status line, so the run's summary stays
            ' visible.
            Dim r = DiagnosticoRed.AbrirEnNavegador(pasoAntena.Dispositivo.Ip)
            Escribir(r.Mensaje)
        Catch ex As Exception
            Escribir("No se pudo abrir la antena en el navegador: " & ex.Message)
        End Try
    End Sub

    Private Sub btnAbrirAntena_Click(sender As Object, e As EventArgs)
        If dgvCadena.CurrentRow Is Nothing Then
            MostrarEstado("Selecciona en la tabla el equipo que quieres abrir.", True)
            Return
        End If
        Dim vista = TryCast(dgvCadena.CurrentRow.DataBoundItem, DataRowView)
        If vista Is Nothing Then Return
        ' Takes the IP text of the selected chain row, whatever its role.
        Dim r = DiagnosticoRed.AbrirEnNavegador(Convert.ToString(vista.Row("IP")))
        MostrarEstado(r.Mensaje, Not r.Exito)
    End Sub

    Private Sub btnCopiar_Click(sender As Object, e As EventArgs)
        If ultimo Is Nothing Then
            MostrarEstado("Todavía no hay diagnóstico.", True)
            Return
        End If
        Dim b As New System.Text.StringBuilder()
        b.AppendLine($"Diagnóstico de {nombreCliente}")
        ' The date is the time of copying, not the time the diagnosis ran.
        b.AppendLine($"Fecha: {DateTime.Now:dd/MM/yyyy HH:mm}   Operador: {Sesion.NombreUsuarioActual}")
        b.AppendLine()
        b.AppendLine(ultimo.Salida)
        b.AppendLine(ultimo.Resumen)
        If Not String.IsNullOrWhiteSpace(detalleRouter) Then
            b.AppendLine()
            b.AppendLine("── Estado en el router ──")
            b.AppendLine(detalleRouter)
        End If
        Clipboard.SetText(b.ToString())
        MostrarEstado("Reporte copiado al portapapeles.", False)
    End Sub

    Private Sub btnActualizarHistorial_Click(sender As Object, e As EventArgs)
        CargarHistorial()
    End Sub

    ''' <summary>
    ''' Carga el resumen y la lista de revisiones previas de este cliente,
    ''' y limpia el detalle anterior porque ya no corresponde al folio visible.
    ''' </summary>
    Private Sub CargarHistorial()
        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                Dim resumen As ResumenDiagnosticoCliente = HistorialDiagnosticos.ResumenDeCliente(conexion, clienteId)
                lblLecturaHistorial.Text = HistorialDiagnosticos.Leer(resumen)
                ' Red when there is at least one revision and the failure percentage is 50 or
                ' more.
                lblLecturaHistorial.ForeColor = If(resumen.Revisiones > 0 AndAlso resumen.PorcentajeFalla >= 50, Color.Firebrick, SystemColors.ControlText)

                Dim tabla As DataTable = HistorialDiagnosticos.DeCliente(conexion, clienteId, 200)
                dgvHistorial.DataSource = tabla
                ' Headers are set after binding because the columns are generated when DataSource
                ' is assigned.
                EtiquetarHistorial()
                dgvHistorialDetalle.DataSource = Nothing
                ' With 12 revisions the tab reads "Historial de revisiones (12)"; with none it
                ' keeps the plain title.
                pestanas.TabPages(1).Text = If(resumen.Revisiones = 0,
                    "Historial de revisiones", $"Historial de revisiones ({resumen.Revisiones})")
            End Using
        Catch ex As Exception
            ' Errors stay in the label instead of propagating, so Diagnosticar can still go on to
            ' open the customer's equipment.
            lblLecturaHistorial.Text = "No se pudo leer el historial: " & ex.Message
            lblLecturaHistorial.ForeColor = Color.Firebrick
        End Try
    End Sub

    ''' <summary>
    ''' Each rename is guarded by Contains, so a column that is absent is skipped; "resumen" is
    ''' hidden but still read when a row is selected.
    ''' </summary>
    Private Sub EtiquetarHistorial()
        With dgvHistorial
            If .Columns.Contains("folio") Then .Columns("folio").HeaderText = "Folio"
            If .Columns.Contains("fecha") Then .Columns("fecha").HeaderText = "Fecha"
            If .Columns.Contains("resultado") Then .Columns("resultado").HeaderText = "Salida"
            If .Columns.Contains("punto_falla") Then .Columns("punto_falla").HeaderText = "Dónde se rompió"
            If .Columns.Contains("usuario") Then .Columns("usuario").HeaderText = "Quién revisó"
            If .Columns.Contains("latencia_cliente") Then .Columns("latencia_cliente").HeaderText = "Latencia (ms)"
            If .Columns.Contains("perdida_cliente") Then .Columns("perdida_cliente").HeaderText = "Pérdida %"
            If .Columns.Contains("resumen") Then .Columns("resumen").Visible = False
        End With
    End Sub

    Private Sub dgvHistorial_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= dgvHistorial.Rows.Count Then Return

        Dim vista = TryCast(dgvHistorial.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If vista Is Nothing OrElse Not vista.Row.Table.Columns.Contains("resultado") Then Return

        ' The whole row turns red only when resultado is exactly "FALLA".
        If Convert.ToString(vista.Row("resultado")) = "FALLA" Then
            e.CellStyle.BackColor = Color.MistyRose
            e.CellStyle.ForeColor = Color.Firebrick
        End If
    End Sub

    Private Sub dgvHistorial_SelectionChanged(sender As Object, e As EventArgs)
        ' Fires during rebinding as well, hence the guards for no current row and a null folio.
        If dgvHistorial.CurrentRow Is Nothing Then Return
        Dim vista = TryCast(dgvHistorial.CurrentRow.DataBoundItem, DataRowView)
        If vista Is Nothing OrElse vista.Row.IsNull("folio") Then Return

        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                ' Every selection opens its own connection to fetch that folio's chain.
                dgvHistorialDetalle.DataSource = HistorialDiagnosticos.Detalle(conexion, Convert.ToInt32(vista.Row("folio")))
            End Using

            If vista.Row.Table.Columns.Contains("resumen") Then
                ' Shows the hidden summary in the status line, in red when the folio failed.
                MostrarEstado(Convert.ToString(vista.Row("resumen")), Convert.ToString(vista.Row("resultado")) = "FALLA")
            End If
        Catch ex As Exception
            MostrarEstado("No se pudo cargar el detalle del folio: " & ex.Message, True)
        End Try
    End Sub

    Private Sub Escribir(ByVal texto As String)
        ' Blank text is ignored, so callers can pass values that may be empty.
        If String.IsNullOrWhiteSpace(texto) Then Return
        txtDetalle.AppendText(texto.TrimEnd() & Environment.NewLine)
        ' Moving the caret to the end and scrolling keeps the newest line visible.
        txtDetalle.SelectionStart = txtDetalle.TextLength
        txtDetalle.ScrollToCaret()
    End Sub

    Private Sub EstablecerEnEjecucion(ByVal enEjecucion As Boolean)
        barraProgreso.Visible = enEjecucion
        barraProgreso.MarqueeAnimationSpeed = If(enEjecucion, 30, 0)
        ' Only these four buttons are toggled; the checkbox and the grids stay usable.
        For Each boton As Button In {btnRepetir, btnAbrirAntena, btnCopiar, btnActualizarHistorial}
            boton.Enabled = Not enEjecucion
        Next
        Me.Cursor = If(enEjecucion, Cursors.WaitCursor, Cursors.Default)
        ' The run is synchronous on the UI thread, so DoEvents lets the marquee and the disabled
        ' buttons repaint before the blocking work starts.
        Application.DoEvents()
    End Sub

    Private Sub MostrarEstado(ByVal mensaje As String, ByVal esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

    Private Sub Diagnosticar_AlAbrir()
        ' History loads first, so earlier folios are visible while the new run executes.
        CargarHistorial()
        Diagnosticar()
    End Sub

End Class
