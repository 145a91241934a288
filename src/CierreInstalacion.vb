' Walks one pending installation through to its close in a modal WinForms dialog. Load resolves
' the report and its client, caches the client's data and network segment in fields, fills the
' plan and brand combos and reads DHCP leases from the router. The IP and MAC then come from one
' source at a time: the selected lease row, hand typing, or the pair the client already had
' stored. Cerrar validates and confirms, applies the setup on the router first, then GuardarCierre
' writes the client, report, follow-up row and first charge in one transaction, with inventory and
' router log written after the commit.
Imports MySql.Data.MySqlClient
Imports System.Text

''' <summary>
''' Cierra una instalación pendiente en dos pasos: asocia el equipo recién
''' instalado —eligiéndolo de la lista de leases DHCP que publica su router—
''' y le pone su plan. Al cerrar deja todo terminado: su cliente pasa a activo,
''' su instalación a cerrada, queda su equipo en el inventario, su lease DHCP fijo
''' y su cola con la velocidad del plan. A partir de ese momento genera cargos.
''' </summary>
''' <remarks>
''' Llega por parámetro (folio del reporte o cliente), sin buscar cliente ni
''' seleccionar fila.
''' </remarks>
Partial Public Class CierreInstalacion
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Report being closed; zero or less means the dialog came through ParaCliente, and Load then
    ''' replaces it with the id of the report it finds or opens for that client.
    ''' </summary>
    Private reporteId As Integer
    ' Cargo del primer mes que se generó al cerrar (vacío si no se generó).
    ' Lo usa el mensaje final.
    Private primerCargoGenerado As Date? = Nothing

    ' Datos del cliente, cargados al abrir.
    Private clienteId As Integer
    Private clienteNombre As String = ""
    ''' <summary>
    ''' 0 when the client row has no community; SegmentoDeLaComunidad then skips its query and
    ''' GuardarCierre passes 0 to the inventory.
    ''' </summary>
    Private comunidadId As Integer
    Private comunidadNombre As String = ""
    ''' <summary>
    ''' Network prefix used to filter the lease list; when empty, ListarLeases receives an empty
    ''' string and the header label tells the user the whole network is listed.
    ''' </summary>
    Private segmento As String = ""
    Private planActual As Integer
    ''' <summary>
    ''' Stored IP and MAC from the client row, empty when the column is NULL; the MAC is kept in the
    ''' NormalizarMac form, the same form Cerrar applies to the typed MAC, and OfrecerLoQueYaTrae
    ''' offers the pair only when both are non-empty.
    ''' </summary>
    Private ipCliente As String = ""
    Private macCliente As String = ""

    ' Estado de la pantalla.
    Private leases As List(Of LeaseDhcp) = New List(Of LeaseDhcp)
    ''' <summary>
    ''' True only once ListarLeases has returned on the current read, so OfrecerLoQueYaTrae can tell
    ''' an empty list read from the router apart from a failed read, which also leaves the list
    ''' empty.
    ''' </summary>
    Private leidoDelRouter As Boolean

    ''' <summary>
    ''' The constructor only builds the controls; all database and router work happens in the Load
    ''' handler.
    ''' </summary>
    Public Sub New(folioReporte As Integer)
        reporteId = folioReporte
        ConstruirInterfaz()
    End Sub

    ''' <summary>
    ''' Fabrica la pantalla cuando llegan por cliente: al cargar se le busca su
    ''' instalación pendiente o, si no tenía expediente abierto, se le abre una.
    ''' </summary>
    Public Shared Function ParaCliente(idCliente As Integer) As CierreInstalacion
        ' Passing 0 as the report makes Load take the by-client path; the object initializer can
        ' set the private clienteId because this shared function belongs to the same class.
        Return New CierreInstalacion(0) With {.clienteId = idCliente}
    End Function

    ' ─────────────────────────────────────────────────────────────────────────
    '  Construcción de la interfaz
    ' ─────────────────────────────────────────────────────────────────────────
    Private Sub ConstruirInterfaz()
        ' MinimumSize applies to the whole window, borders included, while ClientSize excludes
        ' them; the right-anchored sections and bottom-anchored footer follow the edges when the
        ' user resizes.
        Me.Text = "Cerrar instalación"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ClientSize = New System.Drawing.Size(760, 668)
        Me.MinimumSize = New System.Drawing.Size(740, 588)

        ' Its text is set in Load from the folio, client name and community.
        lblEncabezado = New System.Windows.Forms.Label With {
            .Location = New System.Drawing.Point(16, 12),
            .Size = New System.Drawing.Size(728, 22),
            .Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)}
        Me.Controls.Add(lblEncabezado)

        lblSegmento = New System.Windows.Forms.Label With {
            .Location = New System.Drawing.Point(16, 34),
            .Size = New System.Drawing.Size(728, 18),
            .ForeColor = System.Drawing.Color.DimGray}
        Me.Controls.Add(lblSegmento)

        ' Sections sit at fixed vertical positions (58, 362, then the footer from 522), so growing
        ' one section means shifting the coordinates of everything below it.
        ConstruirEquipo()
        ConstruirServicio()
        ConstruirPie()
    End Sub

    Private Sub ConstruirEquipo()
        ' Anchored left and right so the section, and the lease grid inside it, widen with the
        ' form.
        Dim seccion As New System.Windows.Forms.GroupBox With {
            .Text = "1. El equipo que se acaba de instalar",
            .Location = New System.Drawing.Point(16, 58),
            .Size = New System.Drawing.Size(728, 296),
            .Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)}
        Me.Controls.Add(seccion)

        btnLeer = New System.Windows.Forms.Button With {
            .Text = "Leer los leases del router",
            .Location = New System.Drawing.Point(14, 24),
            .Size = New System.Drawing.Size(180, 28)}
        ' Reading can be repeated at any time; CargarLeases disables this button while it runs and
        ' re-enables it in its Finally block.
        AddHandler btnLeer.Click, Sub() CargarLeases()
        seccion.Controls.Add(btnLeer)

        lblEstadoLeases = New System.Windows.Forms.Label With {
            .Location = New System.Drawing.Point(202, 30),
            .Size = New System.Drawing.Size(510, 18),
            .ForeColor = System.Drawing.Color.DimGray}
        seccion.Controls.Add(lblEstadoLeases)

        ' AutoGenerateColumns is off, so only the six columns added below appear, each bound by
        ' DataPropertyName to a LeaseDhcp property; FullRowSelect with MultiSelect off gives at
        ' most one selected row, which LeaseSeleccionado reads.
        dgvLeases = New System.Windows.Forms.DataGridView With {
            .Location = New System.Drawing.Point(14, 58),
            .Size = New System.Drawing.Size(698, 150),
            .Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles),
            .SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .AutoGenerateColumns = False,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.None}
        AgregarColumna("Ip", "IP", 120)
        AgregarColumna("Mac", "MAC", 140)
        AgregarColumna("Equipo", "Equipo", 170)
        AgregarColumna("Expira", "Expira en", 90)
        AgregarColumna("Servidor", "Servidor", 80)
        ' YaAsignadoA does not come from the router; MarcarLosYaCapturados fills it on each lease
        ' before the list is bound.
        AgregarColumna("YaAsignadoA", "Ya lo trae capturado", 180)
        ' Each selection change copies the row into the IP and MAC boxes unless one of the two
        ' checkboxes is checked.
        AddHandler dgvLeases.SelectionChanged, Sub() MostrarSeleccion()
        seccion.Controls.Add(dgvLeases)

        ' Stays hidden until OfrecerLoQueYaTrae finds both a stored IP and MAC; its text is set
        ' there with that pair.
        chkYaCapturado = New System.Windows.Forms.CheckBox With {
            .Location = New System.Drawing.Point(14, 214),
            .Size = New System.Drawing.Size(698, 22),
            .Visible = False}
        ' This handler and the manual one below uncheck each other, so at most one of stored pair
        ' and manual entry is active.
        AddHandler chkYaCapturado.CheckedChanged, Sub() AlternarYaCapturado()
        seccion.Controls.Add(chkYaCapturado)

        chkManual = New System.Windows.Forms.CheckBox With {
            .Text = "El equipo no aparece en la lista: capturar la IP y la MAC a mano",
            .Location = New System.Drawing.Point(14, 240),
            .Size = New System.Drawing.Size(430, 22)}
        AddHandler chkManual.CheckedChanged, Sub() AlternarCapturaManual()
        seccion.Controls.Add(chkManual)

        seccion.Controls.Add(New System.Windows.Forms.Label With {
            .Text = "IP:",
            .Location = New System.Drawing.Point(14, 270),
            .Size = New System.Drawing.Size(28, 20)})
        ' Read-only except in manual mode, so normally the boxes only mirror the grid row or the
        ' stored pair.
        txtIp = New System.Windows.Forms.TextBox With {
            .Location = New System.Drawing.Point(46, 267),
            .Size = New System.Drawing.Size(130, 24),
            .ReadOnly = True}
        seccion.Controls.Add(txtIp)

        seccion.Controls.Add(New System.Windows.Forms.Label With {
            .Text = "MAC:",
            .Location = New System.Drawing.Point(196, 270),
            .Size = New System.Drawing.Size(40, 20)})
        txtMac = New System.Windows.Forms.TextBox With {
            .Location = New System.Drawing.Point(238, 267),
            .Size = New System.Drawing.Size(170, 24),
            .ReadOnly = True}
        seccion.Controls.Add(txtMac)
    End Sub

    ''' <summary>
    ''' Adds one text column bound to the LeaseDhcp property named in propiedad, with the given
    ''' header text and pixel width.
    ''' </summary>
    Private Sub AgregarColumna(propiedad As String, titulo As String, ancho As Integer)
        dgvLeases.Columns.Add(New System.Windows.Forms.DataGridViewTextBoxColumn With {
            .DataPropertyName = propiedad,
            .HeaderText = titulo,
            .Width = ancho,
            .SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable})
    End Sub

    Private Sub ConstruirServicio()
        Dim seccion As New System.Windows.Forms.GroupBox With {
            .Text = "2. El servicio que se le deja instalado",
            .Location = New System.Drawing.Point(16, 362),
            .Size = New System.Drawing.Size(728, 152),
            .Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)}
        Me.Controls.Add(seccion)

        seccion.Controls.Add(New System.Windows.Forms.Label With {
            .Text = "Paquete:",
            .Location = New System.Drawing.Point(14, 30),
            .Size = New System.Drawing.Size(70, 20)})
        ' DropDownList forbids free text, so only plans returned by CatalogoPlanes.ParaCombo can
        ' be chosen.
        cboPlan = New System.Windows.Forms.ComboBox With {
            .Location = New System.Drawing.Point(88, 27),
            .Size = New System.Drawing.Size(320, 24),
            .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList}
        ' Every selection change runs PlanSeleccionado, which opens its own connection to read the
        ' plan.
        AddHandler cboPlan.SelectedIndexChanged, Sub() MostrarDetallePlan()
        seccion.Controls.Add(cboPlan)
        lblDetallePlan = New System.Windows.Forms.Label With {
            .Location = New System.Drawing.Point(416, 30),
            .Size = New System.Drawing.Size(296, 20),
            .ForeColor = System.Drawing.Color.DimGray}
        seccion.Controls.Add(lblDetallePlan)

        seccion.Controls.Add(New System.Windows.Forms.Label With {
            .Text = "Marca:",
            .Location = New System.Drawing.Point(14, 64),
            .Size = New System.Drawing.Size(70, 20)})
        cboMarca = New System.Windows.Forms.ComboBox With {
            .Location = New System.Drawing.Point(88, 61),
            .Size = New System.Drawing.Size(180, 24),
            .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList}
        ' Changing brand always reloads models with 0 as the initial choice, so a model picked
        ' before is dropped.
        AddHandler cboMarca.SelectedIndexChanged, Sub() CargarModelos(0)
        seccion.Controls.Add(cboMarca)
        seccion.Controls.Add(New System.Windows.Forms.Label With {
            .Text = "Modelo:",
            .Location = New System.Drawing.Point(280, 64),
            .Size = New System.Drawing.Size(60, 20)})
        ' CargarModelos disables it whenever no brand with a positive id is chosen.
        cboModelo = New System.Windows.Forms.ComboBox With {
            .Location = New System.Drawing.Point(344, 61),
            .Size = New System.Drawing.Size(240, 24),
            .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList}
        seccion.Controls.Add(cboModelo)

        seccion.Controls.Add(New System.Windows.Forms.Label With {
            .Text = "Instalado el:",
            .Location = New System.Drawing.Point(14, 98),
            .Size = New System.Drawing.Size(80, 20)})
        ' Only the date part is used: it becomes the client's ult_pago, the start for the first
        ' charge and the date in the confirmation summary.
        dtpInstalacion = New System.Windows.Forms.DateTimePicker With {
            .Location = New System.Drawing.Point(98, 95),
            .Size = New System.Drawing.Size(170, 24),
            .Format = System.Windows.Forms.DateTimePickerFormat.Short}
        seccion.Controls.Add(dtpInstalacion)
        seccion.Controls.Add(New System.Windows.Forms.Label With {
            .Text = "Desde esta fecha empieza a contar su cobranza.",
            .Location = New System.Drawing.Point(280, 98),
            .Size = New System.Drawing.Size(430, 20),
            .ForeColor = System.Drawing.Color.DimGray})
    End Sub

    Private Sub ConstruirPie()
        Me.Controls.Add(New System.Windows.Forms.Label With {
            .Text = "Nota de cierre (qué se instaló, quién fue):",
            .Location = New System.Drawing.Point(16, 522),
            .Size = New System.Drawing.Size(400, 18),
            .Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)})
        ' Saved as the report reply and the follow-up note; GuardarCierre appends a pending-router
        ' notice when the router step failed.
        txtNota = New System.Windows.Forms.TextBox With {
            .Location = New System.Drawing.Point(16, 542),
            .Size = New System.Drawing.Size(728, 66),
            .Multiline = True,
            .ScrollBars = System.Windows.Forms.ScrollBars.Vertical,
            .Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)}
        Me.Controls.Add(txtNota)

        btnCerrar = New System.Windows.Forms.Button With {
            .Text = "Cerrar instalación",
            .Location = New System.Drawing.Point(494, 622),
            .Size = New System.Drawing.Size(150, 30),
            .Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)}
        ' This button has no DialogResult, so clicking it only runs Cerrar, and the form stays
        ' open unless Cerrar closes it after saving.
        AddHandler btnCerrar.Click, Sub() Cerrar()
        Me.Controls.Add(btnCerrar)
        Dim btnCancelar As New System.Windows.Forms.Button With {
            .Text = "Cancelar",
            .Location = New System.Drawing.Point(654, 622),
            .Size = New System.Drawing.Size(90, 30),
            .DialogResult = System.Windows.Forms.DialogResult.Cancel,
            .Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)}
        Me.Controls.Add(btnCancelar)
        ' With CancelButton set, Escape presses Cancel, whose DialogResult closes the modal dialog
        ' as Cancel without saving anything.
        Me.CancelButton = btnCancelar
    End Sub

    ' ─────────────────────────────────────────────────────────────────────────
    '  Carga inicial
    ' ─────────────────────────────────────────────────────────────────────────
    Private Sub CierreInstalacion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Database failures anywhere in this block land in the single catch and leave the dialog
        ' open with whatever was filled so far; the lease read at the end handles its own errors.
        Try
            ' Router settings are loaded before anything else; CuentaDelRouter later reads the
            ' operating mode from MikrotikConfiguracion.
            MikrotikConfiguracion.Cargar(False)
            Using conn = Datos.AbrirConexion()
                ReporteTipos.Asegurar(conn, False)

                ' With a report id, the client always comes from that report, overriding any
                ' client id; a NULL cliente_id comes back as 0 through COALESCE.
                If reporteId > 0 Then
                    clienteId = Datos.EscalarEntero(conn,
                        "SELECT COALESCE(cliente_id, 0) FROM reporte WHERE id = @reporte",
                        Datos.Parametros("@reporte", reporteId), 0)
                End If
                ' Reached with no report row, a report without client, or ParaCliente called with
                ' 0; setting DialogResult to Cancel before Close tells the caller nothing was
                ' closed.
                If clienteId <= 0 Then
                    MessageBox.Show(Me, "No se encontró el reporte o su cliente ya no existe.",
                                    "Cerrar instalación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    DialogResult = System.Windows.Forms.DialogResult.Cancel
                    Close()
                    Return
                End If

                ' The LEFT JOINs keep the client even with no community or network row; if
                ' comunidad_red held several rows for one community the query returns several rows
                ' and only the first is read below.
                Dim dtCliente = Datos.Consultar(conn,
                    "SELECT c.nombre, c.id_comunidad, c.plan_id, c.estatus,
                            COALESCE(c.ip,'')  AS ip,
                            COALESCE(c.mac,'') AS mac,
                            COALESCE(com.descripcion,'') AS comunidad,
                            COALESCE(cr.prefijo,'') AS prefijo
                       FROM cliente c
                       LEFT JOIN comunidad com ON com.id = c.id_comunidad
                       LEFT JOIN comunidad_red cr ON cr.comunidad_id = c.id_comunidad
                      WHERE c.id = @cliente", Datos.Parametros("@cliente", clienteId))
                If dtCliente.Rows.Count = 0 Then
                    MessageBox.Show(Me, "Ese cliente ya no existe.", "Cerrar instalación",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    DialogResult = System.Windows.Forms.DialogResult.Cancel
                    Close()
                    Return
                End If

                Dim cliente As DataRow = dtCliente.Rows(0)
                clienteNombre = Convert.ToString(cliente("nombre"))
                ' NULL community or plan becomes 0; that 0 is what CargarPlanes then tries to
                ' select and what SegmentoDeLaComunidad checks before querying.
                comunidadId = If(cliente.IsNull("id_comunidad"), 0, Convert.ToInt32(cliente("id_comunidad")))
                comunidadNombre = Convert.ToString(cliente("comunidad"))
                planActual = If(cliente.IsNull("plan_id"), 0, Convert.ToInt32(cliente("plan_id")))
                ipCliente = Convert.ToString(cliente("ip")).Trim()
                macCliente = MikrotikServicio.NormalizarMac(Convert.ToString(cliente("mac")))

                ' El segmento sale del prefijo capturado para la comunidad; si no lo
                ' tiene, se toma de los clientes que ya están ahí.
                segmento = DiagnosticoRed.NormalizarPrefijo(
                    Convert.ToString(cliente("prefijo")))
                ' The fallback runs only when the community's captured prefix normalizes to an
                ' empty string.
                If segmento = "" Then segmento = SegmentoDeLaComunidad(conn)

                ' Si llegan por cliente puede no tener expediente abierto: se le busca
                ' su instalación pendiente y, si no la tiene, se le abre una.
                If reporteId <= 0 Then
                    ' The client's open installation report is reused when there is one, so
                    ' reopening by client does not create a second report; only a non-positive
                    ' result opens a new one with the fixed explanatory text.
                    reporteId = ReporteTipos.InstalacionAbiertaDe(conn, clienteId)
                    If reporteId <= 0 Then
                        reporteId = ReporteTipos.AbrirInstalacionPendiente(conn, clienteId,
                            "Instalación pendiente abierta desde la lista de clientes: el cliente " &
                            "estaba marcado como pendiente de instalación y no tenía reporte.")
                    End If
                End If

                ' Plans and brands load on this connection; the model combo later opens its own
                ' connection on each brand change.
                CargarPlanes(conn)
                CargarMarcas(conn)
            End Using

            ' Example: folio 57 with no community name gives "Folio 57 — " followed by the client
            ' name and no parentheses.
            lblEncabezado.Text = $"Folio {reporteId} — {clienteNombre}" &
                If(comunidadNombre = "", "", $"  ({comunidadNombre})")
            lblSegmento.Text = If(segmento = "",
                "Esta comunidad no tiene segmento de red capturado, así que se " &
                "listan los leases de toda la red.",
                $"Se listan los leases del segmento {segmento}.x")
            ' Called after the Using ends, so the router read does not hold this database
            ' connection; it opens another one when marking captured leases.
            CargarLeases()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo preparar el cierre: " & ex.Message,
                            "Cerrar instalación", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ─────────────────────────────────────────────────────────────────────────
    '  Combos
    ' ─────────────────────────────────────────────────────────────────────────
    ''' <summary>
    ''' El segmento de la comunidad cuando no tiene prefijo capturado: se toma de
    ''' la IP más repetida entre sus clientes.
    ''' </summary>
    Private Function SegmentoDeLaComunidad(conn As MySqlConnection) As String
        ' A client with no community skips the query and gets no segment, so all leases are
        ' listed.
        If comunidadId <= 0 Then Return ""
        ' Counts clients per exact ip value and takes the most frequent one, then normalizes it
        ' like a captured prefix; with three clients on one IP and two on another the first wins,
        ' and when every IP is distinct all counts are 1 and MySQL decides which row comes first.
        ' Convert.ToString turns a Nothing or DBNull result into an empty string.
        Return DiagnosticoRed.NormalizarPrefijo(Convert.ToString(Datos.Escalar(conn,
            "SELECT ip FROM cliente
              WHERE id_comunidad = @comunidad AND ip IS NOT NULL AND ip <> ''
              GROUP BY ip ORDER BY COUNT(*) DESC LIMIT 1",
            Datos.Parametros("@comunidad", comunidadId))))
    End Function

    Private Sub CargarPlanes(conn As MySqlConnection)
        ' Setting DataSource, DisplayMember, ValueMember and SelectedValue can each raise
        ' SelectedIndexChanged, so MostrarDetallePlan may run several times with a plan query
        ' each; the final call makes the label match the selection left at the end.
        cboPlan.DataSource = CatalogoPlanes.ParaCombo(conn, True, planActual)
        cboPlan.DisplayMember = "etiqueta"
        cboPlan.ValueMember = "id"
        cboPlan.SelectedValue = planActual
        MostrarDetallePlan()
    End Sub

    Private Sub CargarMarcas(conn As MySqlConnection)
        cboMarca.DataSource = CatalogoEquipos.MarcasParaCombo(conn, 0)
        cboMarca.DisplayMember = "nombre"
        cboMarca.ValueMember = "id"
        ' The explicit CargarModelos call covers the case where selecting 0 raises no change
        ' event, leaving the model combo empty and disabled until a real brand is picked.
        cboMarca.SelectedValue = 0
        CargarModelos(0)
    End Sub

    ''' <summary>
    ''' modeloActual only sets the initial model selection; the brand is always read from the brand
    ''' combo itself.
    ''' </summary>
    Private Sub CargarModelos(modeloActual As Integer)
        Try
            Dim marcaId = ValorEntero(cboMarca)
            ' DataSource is cleared before Items because a bound combo's Items cannot be changed.
            If marcaId <= 0 Then
                cboModelo.DataSource = Nothing
                cboModelo.Items.Clear()
                cboModelo.Enabled = False
                Return
            End If
            Using conn = Datos.AbrirConexion()
                cboModelo.DataSource = CatalogoEquipos.ModelosParaCombo(conn, marcaId, modeloActual)
            End Using
            cboModelo.DisplayMember = "etiqueta"
            cboModelo.ValueMember = "id"
            cboModelo.Enabled = True
            cboModelo.SelectedValue = modeloActual
        Catch
            ' Any failure, including a database error, only disables the combo; no message is
            ' shown and the close can go on.
            cboModelo.Enabled = False
        End Try
    End Sub

    ' ─────────────────────────────────────────────────────────────────────────
    '  El equipo — leases DHCP del segmento
    ' ─────────────────────────────────────────────────────────────────────────
    Private Sub CargarLeases()
        ' The grid, the list and leidoDelRouter are reset first so a failed read never leaves rows
        ' or state from the previous read.
        dgvLeases.DataSource = Nothing
        leases.Clear()
        leidoDelRouter = False
        lblEstadoLeases.Text = "Consultando el router…"
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        btnLeer.Enabled = False
        ' DoEvents lets the status text, wait cursor and disabled button paint before the
        ' synchronous router calls block the UI thread.
        System.Windows.Forms.Application.DoEvents()
        Try
            ' On a connection failure the Return leaves from inside Using and Try; Dispose and the
            ' Finally block still run, so the button and cursor are restored and the stored pair
            ' is still offered.
            Using mk = New MikrotikServicio()
                Dim r = mk.Conectar()
                If Not r.Exito Then
                    lblEstadoLeases.Text = "No se pudo entrar al router: " & r.Mensaje
                    lblEstadoLeases.ForeColor = System.Drawing.Color.Firebrick
                    ForzarCapturaManual()
                    Return
                End If
                ' The list object is replaced, not filled; leidoDelRouter is set only after the
                ' call returns, so an exception here leaves it False.
                leases = mk.ListarLeases(True, segmento)
                leidoDelRouter = True
            End Using

            ' Le avisa al técnico cuáles ya traen capturados en el sistema.
            MarcarLosYaCapturados()
            ' Bound after MarcarLosYaCapturados so the captured-by column shows names; the
            ' BindingSource wraps the same LeaseDhcp objects held in leases, which
            ' SeleccionarLease relies on when it compares by reference.
            dgvLeases.DataSource = New BindingSource With {.DataSource = leases}
            ' Binding can make the first row current and selected; clearing the selection means no
            ' lease counts as chosen until the user clicks, since LeaseSeleccionado also requires
            ' a selected row.
            dgvLeases.ClearSelection()
            ' Reset here because a previous failed read left the status text red.
            lblEstadoLeases.ForeColor = System.Drawing.Color.DimGray
            If leases.Count = 0 Then
                lblEstadoLeases.Text = "El router no tiene leases dinámicos en este " &
                    "segmento. Revisa que el equipo esté encendido y conectado."
            Else
                lblEstadoLeases.Text = $"{leases.Count} equipo(s) pidiendo dirección. " &
                    "Elige el que acabas de instalar."
            End If
        Catch ex As Exception
            lblEstadoLeases.Text = "No se pudieron leer los leases: " & ex.Message
            lblEstadoLeases.ForeColor = System.Drawing.Color.Firebrick
            ForzarCapturaManual()
        Finally
            ' Runs on success, on a failed connection and on an exception alike.
            btnLeer.Enabled = True
            Me.Cursor = System.Windows.Forms.Cursors.Default
            ' MostrarSeleccion first refreshes the boxes from the grid, which with no selection
            ' empties them; OfrecerLoQueYaTrae then sees empty boxes and may check the stored-pair
            ' box.
            MostrarSeleccion()
            OfrecerLoQueYaTrae()
        End Try
    End Sub

    ''' <summary>
    ''' Si el cliente ya trae IP y MAC capturadas en el sistema, se le ofrece usar
    ''' ese mismo par en vez de volver a elegirlo de la lista. Si su equipo aparece
    ''' en la lista, se selecciona su renglón; si no, y no hay nada elegido, se
    ''' marca la casilla.
    ''' </summary>
    Private Sub OfrecerLoQueYaTrae()
        ' Both stored values are needed; with either one missing the option is hidden.
        If ipCliente = "" OrElse macCliente = "" Then
            chkYaCapturado.Visible = False
            Return
        End If

        chkYaCapturado.Visible = True
        chkYaCapturado.Text =
            $"Usar el equipo que este cliente ya trae capturado desde su alta: {ipCliente} — {macCliente}"

        ' A lease matches on IP or on MAC alone, so a device whose MAC is stored but now holds a
        ' different IP still finds its row.
        Dim lease = leases.FirstOrDefault(
            Function(l) l.Ip.Equals(ipCliente, StringComparison.OrdinalIgnoreCase) OrElse
                        l.Mac.Equals(macCliente, StringComparison.OrdinalIgnoreCase))

        ' Unchecking comes first because MostrarSeleccion returns early while the box is checked,
        ' so the selected row would not reach the IP and MAC boxes otherwise; unchecking also
        ' fires AlternarYaCapturado.
        If lease IsNot Nothing Then
            ' Ya está pidiendo dirección y viene en la lista: se toca el renglón para
            ' que se vea cuál se va a asociar.
            chkYaCapturado.Checked = False
            SeleccionarLease(lease)
            Return
        End If

        ' Only when the router was actually read and returned nothing; after a failed read the red
        ' error text stays.
        If leidoDelRouter AndAlso leases.Count = 0 Then
            lblEstadoLeases.ForeColor = System.Drawing.Color.DimGray
            lblEstadoLeases.Text =
                "Ningún equipo está pidiendo dirección en este segmento; " &
                "el de este cliente ya la trae fija."
        End If

        ' Checks the box only when nothing is chosen yet. Trace after a failed read:
        ' ForzarCapturaManual left manual mode on with empty boxes, so this runs, and
        ' AlternarYaCapturado unchecks manual mode and fills the boxes with the stored IP and MAC.
        If txtIp.Text.Trim() = "" AndAlso txtMac.Text.Trim() = "" Then
            chkYaCapturado.Checked = True
        End If
    End Sub

    Private Sub SeleccionarLease(lease As LeaseDhcp)
        For Each fila As DataGridViewRow In dgvLeases.Rows
            ' Compares by reference, which works because the grid is bound to the very objects in
            ' leases; an equal but separate object would not be found and nothing would be
            ' selected.
            If Object.ReferenceEquals(fila.DataBoundItem, lease) Then
                fila.Selected = True
                ' Setting CurrentCell makes the row current for LeaseSeleccionado;
                ' MostrarSeleccion is called directly so the boxes update even if no selection
                ' event fires.
                dgvLeases.CurrentCell = fila.Cells(0)
                MostrarSeleccion()
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Cruza los leases contra el padrón del sistema para que el técnico vea cuáles
    ''' ya traen IP o MAC capturadas, para no asociarlos dos veces.
    ''' </summary>
    Private Sub MarcarLosYaCapturados()
        If leases.Count = 0 Then Return
        ' Any error here leaves YaAsignadoA unset on the remaining leases, with no message;
        ' CargarLeases still binds and shows the list.
        Try
            Using conn = Datos.AbrirConexion()
                ' Every client with a non-zero estatus and an IP or MAC is loaded, the current
                ' client included, so its own device is labeled with its own name, which Cerrar
                ' treats as the same device.
                Dim dt = Datos.Consultar(conn,
                    "SELECT nombre, COALESCE(ip,'') AS ip, COALESCE(mac,'') AS mac
                       FROM cliente
                      WHERE estatus <> 0 AND (COALESCE(ip,'') <> '' OR COALESCE(mac,'') <> '')", Nothing)
                ' Nested loop over leases and clients; each lease keeps only the first matching
                ' client, since Exit For leaves just the inner loop.
                For Each l In leases
                    For Each f As DataRow In dt.Rows
                        Dim ipCap = Convert.ToString(f("ip")).Trim()
                        Dim macCap = MikrotikServicio.NormalizarMac(Convert.ToString(f("mac")))
                        ' Empty stored values never match; the stored MAC is normalized the same
                        ' way as the client's MAC, and both comparisons ignore case.
                        If (ipCap <> "" AndAlso ipCap.Equals(l.Ip, StringComparison.OrdinalIgnoreCase)) OrElse
                           (macCap <> "" AndAlso macCap.Equals(l.Mac, StringComparison.OrdinalIgnoreCase)) Then
                            l.YaAsignadoA = Convert.ToString(f("nombre"))
                            Exit For
                        End If
                    Next
                Next
            End Using
        Catch
        End Try
    End Sub

    Private Sub MostrarSeleccion()
        ' While manual entry or the stored pair is active, grid selection changes must not
        ' overwrite the boxes.
        If chkManual.Checked OrElse chkYaCapturado.Checked Then Return
        Dim l = LeaseSeleccionado()
        ' No selected lease empties both boxes, which is what makes Cerrar ask for the equipment.
        txtIp.Text = If(l Is Nothing, "", l.Ip)
        txtMac.Text = If(l Is Nothing, "", l.Mac)
    End Sub

    Private Function LeaseSeleccionado() As LeaseDhcp
        ' CurrentRow alone is not enough: after ClearSelection a row can still be current without
        ' being selected.
        If dgvLeases.CurrentRow Is Nothing OrElse dgvLeases.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(dgvLeases.CurrentRow.DataBoundItem, LeaseDhcp)
    End Function

    Private Sub AlternarCapturaManual()
        ' Unchecking the other box runs AlternarYaCapturado first; with manual already checked,
        ' its else branch calls MostrarSeleccion, which returns early.
        If chkManual.Checked AndAlso chkYaCapturado.Checked Then chkYaCapturado.Checked = False
        txtIp.ReadOnly = Not chkManual.Checked
        txtMac.ReadOnly = Not chkManual.Checked
        ' The grid is disabled whenever either checkbox supplies the values.
        dgvLeases.Enabled = Not chkManual.Checked AndAlso Not chkYaCapturado.Checked
        If chkManual.Checked Then
            txtIp.Focus()
        Else
            ' Leaving manual mode discards the typed text: the boxes go back to the selected row,
            ' or empty when none is selected.
            MostrarSeleccion()
        End If
    End Sub

    Private Sub AlternarYaCapturado()
        ' Mirror of AlternarCapturaManual: checking this box turns manual mode off, which fires
        ' that handler while this box is already checked.
        If chkYaCapturado.Checked AndAlso chkManual.Checked Then chkManual.Checked = False
        dgvLeases.Enabled = Not chkYaCapturado.Checked AndAlso Not chkManual.Checked
        If chkYaCapturado.Checked Then
            ' Clearing the selection makes LeaseSeleccionado return Nothing, so Cerrar skips its
            ' already-assigned warning while the stored pair is in use.
            dgvLeases.ClearSelection()
            txtIp.ReadOnly = True
            txtMac.ReadOnly = True
            txtIp.Text = ipCliente
            txtMac.Text = macCliente
        Else
            MostrarSeleccion()
        End If
    End Sub

    Private Sub ForzarCapturaManual()
        ' If chkManual was already checked, CheckedChanged does not fire, so the explicit call
        ' applies the manual-mode state either way; when the event did fire, the second call
        ' repeats the same settings.
        chkManual.Checked = True
        AlternarCapturaManual()
    End Sub

    ' ─────────────────────────────────────────────────────────────────────────
    '  El servicio
    ' ─────────────────────────────────────────────────────────────────────────
    Private Sub MostrarDetallePlan()
        Dim plan = PlanSeleccionado()
        ' Tarifa is formatted as currency with two decimals in the current culture, followed by
        ' download and upload as stored in the plan.
        lblDetallePlan.Text = If(plan Is Nothing, "Elige el paquete contratado.",
            $"{plan.Tarifa:C2} al mes — {plan.Bajada}/{plan.Subida}")
    End Sub

    Private Function PlanSeleccionado() As PlanServicio
        ' Queries the catalog on each call instead of reading the combo row, so Cerrar gets the
        ' plan as stored at the moment of the click.
        Dim id = ValorEntero(cboPlan)
        If id <= 0 Then Return Nothing
        Using conn = Datos.AbrirConexion()
            Return CatalogoPlanes.Obtener(conn, id)
        End Using
    End Function

    Private Function ValorEntero(combo As ComboBox) As Integer
        ' Nothing selected, or a SelectedValue whose text is not an integer, gives 0, which
        ' callers treat as no choice; a value of 12 becomes "12" and then 12.
        If combo Is Nothing OrElse combo.SelectedValue Is Nothing Then Return 0
        Dim id As Integer
        Return If(Integer.TryParse(Convert.ToString(combo.SelectedValue), id), id, 0)
    End Function

    ' ─────────────────────────────────────────────────────────────────────────
    '  Cerrar la instalación
    ' ─────────────────────────────────────────────────────────────────────────
    Private Sub Cerrar()
        ' The read-only session check comes before any validation, so a blocked user only sees
        ' that message.
        If Sesion.BloqueadoPorSoloConsulta(Me, "cerrar instalaciones") Then Return

        ' The IP is only trimmed here; EsIPValida below decides whether it is usable.
        Dim ipCapturada = txtIp.Text.Trim()
        ' NormalizarMac returns an empty string both for empty text and for text it cannot use, so
        ' either case fails one of the checks below.
        Dim macCapturada = MikrotikServicio.NormalizarMac(txtMac.Text)

        ' The missing-equipment test looks at the raw MAC text, not the normalized one, so an
        ' unusable MAC falls through to the specific invalid-MAC message.
        If ipCapturada = "" OrElse txtMac.Text.Trim() = "" Then
            ' The hint depends on whether the stored-pair option is visible for this client.
            Dim opcionLista =
                If(chkYaCapturado.Visible,
                   "Si el equipo no aparece en la lista, marca la casilla para usar " &
                   "la IP y la MAC que este cliente ya trae capturadas.",
                   "Si el equipo no aparece, marca la casilla para capturarlas a mano.")
            MessageBox.Show(Me,
                "Elige en la lista el equipo que acabas de instalar." & vbCrLf & vbCrLf &
                "Sin la IP y la MAC no se le puede crear la cola con su velocidad ni " &
                "su cuenta en el router, que es lo que le da servicio. " & opcionLista,
                "Falta el equipo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not MikrotikServicio.EsIPValida(ipCapturada) Then
            MessageBox.Show(Me, $"'{ipCapturada}' no es una dirección IP válida.",
                            "Cerrar instalación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Reached only with non-empty MAC text, so this fires exactly when NormalizarMac rejected
        ' that text.
        If txtMac.Text.Trim() <> "" AndAlso macCapturada = "" Then
            MessageBox.Show(Me,
                $"'{txtMac.Text.Trim()}' no es una MAC válida. Usa el formato AA:BB:CC:DD:EE:FF.",
                "Cerrar instalación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The plan is required: its Tarifa, Subida and Bajada feed both the router queue and the
        ' client row.
        Dim plan = PlanSeleccionado()
        If plan Is Nothing Then
            MessageBox.Show(Me, "Elige el paquete contratado: de ahí salen la cuota " &
                "mensual que se le va a cobrar y la velocidad que se le pone en el router.",
                "Falta el paquete", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' In stored-pair mode the grid selection was cleared, so lease is Nothing there.
        Dim lease = LeaseSeleccionado()
        ' True when the selected lease matches the client's stored IP or MAC, the case in which
        ' the grid label names this same client.
        Dim mismoQueTraeCapturado =
            lease IsNot Nothing AndAlso
            ((ipCliente <> "" AndAlso ipCliente.Equals(lease.Ip, StringComparison.OrdinalIgnoreCase)) OrElse
             (macCliente <> "" AndAlso macCliente.Equals(lease.Mac, StringComparison.OrdinalIgnoreCase)))
        ' Warns only for a lease labeled with another client, and not in manual mode, where the
        ' typed values need not match the selected row; any answer but Yes aborts before the
        ' router or database is touched.
        If lease IsNot Nothing AndAlso lease.YaAsignadoA <> "" AndAlso
           Not mismoQueTraeCapturado AndAlso Not chkManual.Checked Then
            If MessageBox.Show(Me,
                    $"Ese equipo ya lo trae capturado {lease.YaAsignadoA}." & vbCrLf & vbCrLf &
                    "Si es el mismo aparato reinstalado, continúa. Si no, elige " &
                    "otro renglón: cerrarlo así le quitaría la dirección al otro cliente." &
                    vbCrLf & vbCrLf & "¿Continuar de todas formas?",
                    "El equipo ya está asignado", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) _
                    <> DialogResult.Yes Then Return
        End If

        ' The time of day is dropped, so the charge date and ult_pago use the date alone.
        Dim fecha = dtpInstalacion.Value.Date
        ' Community and client name form the router comment, also passed to the router log; with
        ' no community the leading space is trimmed, leaving the client name alone.
        Dim comentario = $"{comunidadNombre} {clienteNombre}".Trim()
        Dim resumen As New StringBuilder()
        resumen.AppendLine($"Cliente: {clienteNombre}")
        resumen.AppendLine($"Equipo: {ipCapturada} — {macCapturada}")
        resumen.AppendLine($"Paquete: {plan.Nombre} — {plan.Tarifa:C2} al mes " &
                           $"({plan.Bajada}/{plan.Subida})")
        resumen.AppendLine($"Instalado el: {fecha:dd/MM/yyyy}")
        resumen.AppendLine()
        resumen.AppendLine("Al cerrar, en el router se le deja el lease fijo, la cola con su " &
            "velocidad y su cuenta;")
        resumen.AppendLine("y en el sistema pasa a cliente activo, con su cobranza contando " &
            "desde la fecha de instalación.")
        ' Last confirmation; answering No leaves router and database untouched.
        If MessageBox.Show(Me, resumen.ToString() & vbCrLf & "¿Cerrar la instalación?",
                           "Cerrar instalación", MessageBoxButtons.YesNo, MessageBoxIcon.Question) _
                <> DialogResult.Yes Then Return

        ' The router step runs before any database write, so its result can go into the report
        ' note and the router log.
        Dim resultado = AplicarEnRouter(comentario, ipCapturada, macCapturada, plan)
        ' A failed router step still allows closing; GuardarCierre then records the failure text
        ' in the report note.
        Dim pendienteEnRouter = Not resultado.Exito
        If pendienteEnRouter Then
            If MessageBox.Show(Me,
                    "El router no aceptó la configuración:" & vbCrLf & vbCrLf &
                    resultado.Mensaje & vbCrLf & vbCrLf &
                    "Si el equipo ya quedó instalado en campo, se puede cerrar de " &
                    "todas formas y terminar el router después desde Red › Panel del " &
                    "router; queda anotado en el reporte." & vbCrLf & vbCrLf &
                    "¿Cerrar la instalación de todas formas?",
                    "El router no respondió", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) _
                    <> DialogResult.Yes Then Return
        End If

        ' A failed save shows the error and keeps the dialog open; clicking again repeats the
        ' whole sequence, router step included.
        Try
            GuardarCierre(ipCapturada, macCapturada, plan, fecha, resultado,
                          pendienteEnRouter, comentario)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo cerrar la instalación: " & ex.Message,
                            "Cerrar instalación", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The pending text takes priority; the router's own message is shown only after a
        ' successful router step.
        Dim mensaje =
            If(pendienteEnRouter,
               "La instalación quedó cerrada y el cliente activo, pero FALTA " &
               "aplicarla en el router." & vbCrLf & vbCrLf &
               "Termínala desde Red › Panel del router.",
               "Instalación cerrada." & vbCrLf & vbCrLf & resultado.Mensaje)
        ' Set inside the committed transaction; Nothing means GenerarPrimerCargo returned no date,
        ' and the date from Facturacion.PrimerCargoDe for the install date is shown instead.
        If primerCargoGenerado.HasValue Then
            mensaje &= vbCrLf & vbCrLf &
                $"Su primer cargo quedó al {primerCargoGenerado.Value:dd/MM/yyyy}."
        Else
            mensaje &= vbCrLf & vbCrLf &
                "NO se le generó cargo todavía: empieza a pagar el " &
                $"{Facturacion.PrimerCargoDe(fecha):dd/MM/yyyy}."
        End If

        MessageBox.Show(Me, mensaje, "Cerrar instalación", MessageBoxButtons.OK,
                        If(pendienteEnRouter, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        ' OK tells the caller the installation was closed.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Never throws: a failed connection and any exception both come back as a failed
    ''' ResultadoMikrotik, which Cerrar handles the same way.
    ''' </summary>
    Private Function AplicarEnRouter(comentario As String, ip As String, mac As String,
                                     plan As PlanServicio) As ResultadoMikrotik
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Try
            Using mk = New MikrotikServicio()
                Dim conexion = mk.Conectar()
                If Not conexion.Exito Then Return ResultadoMikrotik.Falla(conexion.Mensaje, "")
                ' Upload is passed before download; the two empty strings fill AltaCliente's last
                ' two parameters.
                Return mk.AltaCliente(comentario, ip, mac,
                                      plan.Subida, plan.Bajada, "", "")
            End Using
        Catch ex As Exception
            Return ResultadoMikrotik.Falla(ex.Message, "")
        Finally
            ' The Finally block restores the cursor even after the early return on a failed
            ' connection.
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' Steps 1 to 4 commit together or not at all; inventory and router log run after the commit on
    ''' the same connection, and their failures do not undo the close.
    ''' </summary>
    Private Sub GuardarCierre(ip As String, mac As String, plan As PlanServicio,
                              fecha As Date, resultado As ResultadoMikrotik,
                              pendienteEnRouter As Boolean, comentario As String)
        ' Con hotspot por MAC la cuenta del cliente es su MAC; si va vacía se le
        ' deja la que ya tenía.
        Dim usuarioHotspot = CuentaDelRouter(mac)
        Const statusAnterior As Integer = ReporteTipos.StatusActivo
        Dim nota = txtNota.Text.Trim()
        ' Reset before saving so a date from an earlier failed attempt is never shown; it is set
        ' again only inside the transaction.
        primerCargoGenerado = Nothing
        ' Example: with an empty note and a failed router step, Trim removes the leading blank
        ' lines, so the note starts with the pending-router text.
        If pendienteEnRouter Then
            nota = (nota & vbCrLf & vbCrLf &
                    $"PENDIENTE EN EL ROUTER: no se pudo aplicar al cerrar ({resultado.Mensaje}). " &
                    "Falta dejarle el lease fijo, la cola y su cuenta desde Red › Panel del router.").Trim()
        End If

        Using conn = Datos.AbrirConexion()
            Using trans = conn.BeginTransaction()
                Try
                    ' 1) El cliente pasa a activo: equipo, plan, cuenta y fecha de corte.
                    Using cmd = New MySqlCommand(
                        "UPDATE cliente
                            SET ip = @ip, mac = @mac,
                                usuario_mk = IF(@cuenta = '', usuario_mk, @cuenta),
                                plan_id = @plan, cantidad = @cantidad,
                                velocidad_subida = @subida, velocidad_bajada = @bajada,
                                estatus = 1, ult_pago = @fecha
                          WHERE id = @id", conn, trans)
                        ' An empty @cuenta keeps the stored usuario_mk through the SQL IF, which
                        ' is what CuentaDelRouter returns outside hotspot-by-MAC mode; cantidad
                        ' takes the plan's monthly rate.
                        With cmd.Parameters
                            .AddWithValue("@ip", ip)
                            .AddWithValue("@mac", mac)
                            .AddWithValue("@cuenta", usuarioHotspot)
                            .AddWithValue("@plan", plan.Id)
                            .AddWithValue("@cantidad", plan.Tarifa)
                            .AddWithValue("@subida", plan.Subida)
                            .AddWithValue("@bajada", plan.Bajada)
                            ' ult_pago takes the install date.
                            .AddWithValue("@fecha", fecha)
                            .AddWithValue("@id", clienteId)
                        End With
                        cmd.ExecuteNonQuery()
                    End Using

                    ' 2) El reporte pasa a cerrado, con la fecha y hora del cierre.
                    Dim fechaMovimiento = DateTime.Now
                    ' The same timestamp goes into fecha_cierre, fecha_movimiento and the
                    ' follow-up row, so all three match exactly; pendiente is cleared.
                    Using cmd = New MySqlCommand(
                        "UPDATE reporte SET status = @status, fecha_cierre = @cierre, respuesta = @respuesta,
                                fecha_movimiento = @cierre, pendiente = NULL
                          WHERE id = @id", conn, trans)
                        With cmd.Parameters
                            .AddWithValue("@status", ReporteTipos.StatusTerminado)
                            .AddWithValue("@cierre", fechaMovimiento)
                            .AddWithValue("@respuesta", nota)
                            .AddWithValue("@id", reporteId)
                        End With
                        cmd.ExecuteNonQuery()
                    End Using

                    ' 3) Un renglón en la bitácora de la instalación: línea de tiempo.
                    Using cmd = New MySqlCommand(
                        "INSERT INTO reporte_seguimiento
                            (reporte_id, cliente_id, fecha, usuario, origen,
                             status_anterior, status_nuevo, nota)
                         VALUES (@reporte, @cliente, @fecha, @usuario, 'app',
                                 @antes, @despues, @nota)", conn, trans)
                        With cmd.Parameters
                            .AddWithValue("@reporte", reporteId)
                            .AddWithValue("@cliente", clienteId)
                            .AddWithValue("@fecha", fechaMovimiento)
                            .AddWithValue("@usuario", Sesion.NombreUsuarioActual)
                            .AddWithValue("@antes", statusAnterior)
                            .AddWithValue("@despues", ReporteTipos.StatusTerminado)
                            .AddWithValue("@nota", nota)
                        End With
                        cmd.ExecuteNonQuery()
                    End Using

                    ' 4) Su primer cargo, desde la fecha de instalación.
                    primerCargoGenerado =
                        Facturacion.GenerarPrimerCargo(conn, trans, clienteId, fecha, plan.Tarifa)

                    ' GenerarPrimerCargo runs on the same transaction, so a failure there also
                    ' rolls back the client and report updates.
                    trans.Commit()
                Catch
                    ' The rethrow reaches Cerrar, which shows the message and keeps the dialog
                    ' open.
                    trans.Rollback()
                    Throw
                End Try
            End Using

            ' El equipo queda registrado en el inventario con su marca y modelo.
            Try
                ' Brand and model are read from the combos at this point; either is 0 when nothing
                ' was chosen.
                CatalogoEquipos.GuardarEquipoDeCliente(conn, clienteId, comunidadId, clienteNombre,
                                                       ip, mac, ValorEntero(cboMarca),
                                                       ValorEntero(cboModelo))
            Catch ex As Exception
                MessageBox.Show(Me, "La instalación quedó cerrada, pero el equipo no se " &
                    "pudo registrar en el inventario: " & ex.Message & vbCrLf & vbCrLf &
                    "Captúralo desde Red › Equipos de la red.",
                    "Inventario de equipos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try

            ' La bitácora del router: queda registrada el alta.
            Try
                ' Logged with the router result even when that step failed; errors here are
                ' ignored without a message.
                MikrotikEsquema.Registrar(conn, clienteId, "ALTA", usuarioHotspot,
                                          comentario, resultado)
            Catch
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' La cuenta que le queda al cliente en el sistema: con hotspot por MAC es su
    ''' MAC; en otro modo, o sin MAC válida, va vacía.
    ''' </summary>
    Private Function CuentaDelRouter(macNormalizada As String) As String
        ' An empty MAC gives no account, so the client update keeps the stored usuario_mk.
        If macNormalizada = "" Then Return ""
        ' Only hotspot mode with the MAC-as-user setting uses the MAC; both values are read from
        ' MikrotikConfiguracion, which Load loads at the start.
        Return If(MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot AndAlso
                  MikrotikConfiguracion.UsuarioHotspotEsMac, macNormalizada, "")
    End Function

End Class
