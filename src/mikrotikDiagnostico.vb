' A Windows Forms screen that checks a community's internet link one device at a time and shows
' where it fails. It also lets staff edit the device chain and assign each client to an emitter,
' and it browses saved diagnoses. All controls are built in code. On Load the community list is
' read from MySQL, and choosing a community reloads its prefix, device grid, client grid and
' client picker. Diagnosing reads the topology, may append one client, runs it over a
' MikrotikServicio connection, shows one row per step and then tries to save it. The form-level
' tables, the button list and the last result are shared between the handlers.
Imports MySql.Data.MySqlClient

''' <summary>
''' Formulario de diagnóstico del enlace de internet: recorre la cadena de
''' equipos de la comunidad en su orden y señala dónde se cae.
''' La topología y los clientes se cargan por comunidad.
''' </summary>
Public Class mikrotikDiagnostico

    ''' <summary>
    ''' The form has no designer layout. Every control is created here before the form is shown, and
    ''' the Load handler attached at the end does the first database work.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        MikrotikConfiguracion.Cargar(False)
        Text = "Diagnóstico de enlace por comunidad"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1040, 680)
        MinimumSize = New Size(920, 600)

        Controls.Add(New Label With {.Text = "Comunidad:", .Location = New Point(15, 16), .Size = New Size(80, 20)})
        cboComunidad = New ComboBox With {.Location = New Point(95, 13), .Size = New Size(250, 24),
                                          .DropDownStyle = ComboBoxStyle.DropDownList}
        ' The handler is attached before CargarComunidades assigns the DataSource, so the first
        ' selection made by that assignment already loads a community.
        AddHandler cboComunidad.SelectedIndexChanged, AddressOf cboComunidad_SelectedIndexChanged
        Controls.Add(cboComunidad)

        pestanas = New TabControl With {.Location = New Point(15, 45), .Size = New Size(1010, 570),
                                        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or
                                                  AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(pestanas)
        ' The pages must be added in this order: btnDiagnosticar_Click switches to index 1 and
        ' expects the Topología page to be there.
        pestanas.TabPages.Add(ConstruirPestanaDiagnostico())
        pestanas.TabPages.Add(ConstruirPestanaTopologia())
        pestanas.TabPages.Add(ConstruirPestanaHistorial())

        ' A marquee bar with speed 0 stays still. EstablecerEnEjecucion shows it and sets speed 30
        ' only while a long operation runs.
        barraProgreso = New ProgressBar With {.Location = New Point(15, 622), .Size = New Size(1010, 10),
                                              .Style = ProgressBarStyle.Marquee, .MarqueeAnimationSpeed = 0,
                                              .Visible = False,
                                              .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(barraProgreso)
        lblEstado = New Label With {.Location = New Point(15, 638), .Size = New Size(1010, 32),
                                    .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(lblEstado)

        AddHandler Me.Load, AddressOf mikrotikDiagnostico_Load
    End Sub

    Private Function ConstruirPestanaDiagnostico() As TabPage
        ' Sesion.NuevaPestana is given the TabControl, but the page it returns is added to
        ' pestanas by ConstruirInterfaz, not here.
        Dim pestana As TabPage = Sesion.NuevaPestana(pestanas, "Diagnóstico")

        chkIncluirCliente = New CheckBox With {.Text = "Incluir a un cliente al final de la cadena:",
                                               .Location = New Point(15, 15), .Size = New Size(270, 22)}
        pestana.Controls.Add(chkIncluirCliente)
        cboCliente = New ComboBox With {.Location = New Point(290, 13), .Size = New Size(280, 24),
                                        .DropDownStyle = ComboBoxStyle.DropDownList}
        pestana.Controls.Add(cboCliente)
        ' Every button goes through AgregarBoton, so it lands in botones and is disabled during
        ' diagnosis, discovery and SSH queries.
        AgregarBoton(pestana, "Diagnosticar", 585, 11, 130, AddressOf btnDiagnosticar_Click, Color.DarkBlue)

        ' The table behind this grid is replaced on every MostrarResultado call. Single row
        ' selection matters because the antenna buttons read the IP of CurrentRow only.
        dgvResultado = New DataGridView With {.Location = New Point(15, 48), .Size = New Size(970, 210),
                                              .ReadOnly = True, .AllowUserToAddRows = False,
                                              .AllowUserToDeleteRows = False,
                                              .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                              .MultiSelect = False,
                                              .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                                              .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        ' CellFormatting colours whole rows from the texts in the Responde and Pérdida columns
        ' that MostrarResultado writes.
        AddHandler dgvResultado.CellFormatting, AddressOf dgvResultado_CellFormatting
        pestana.Controls.Add(dgvResultado)

        lblResumen = New Label With {.Location = New Point(15, 266), .Size = New Size(970, 44),
                                     .Font = New Font(Me.Font, FontStyle.Bold),
                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        pestana.Controls.Add(lblResumen)

        ' These three buttons work on the result grid or on ultimoResultado, not on the topology
        ' grid.
        AgregarBoton(pestana, "Abrir antena en navegador", 15, 314, 200, AddressOf btnAbrirAntena_Click)
        AgregarBoton(pestana, "Consultar antena por SSH", 223, 314, 200, AddressOf btnConsultarAntena_Click)
        AgregarBoton(pestana, "Copiar reporte", 431, 314, 140, AddressOf btnCopiar_Click)

        txtSalida = New TextBox With {.Location = New Point(15, 350), .Size = New Size(970, 175),
                                      .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                                      .Font = New Font("Consolas", 8.5!),
                                      .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or
                                                AnchorStyles.Left Or AnchorStyles.Right}
        pestana.Controls.Add(txtSalida)
        Return pestana
    End Function

    Private Function ConstruirPestanaTopologia() As TabPage
        Dim pestana As TabPage = Sesion.NuevaPestana(pestanas, "Topología")

        pestana.Controls.Add(New Label With {.Text = "Los equipos se recorren en el orden de la columna " &
                                             "'orden'. Desmarca 'En trazo' en lo que esté en la red " &
                                             "pero no forme parte del enlace (un router POE, por ejemplo): " &
                                             "así deja de contarse como caído.",
            .Location = New Point(15, 12), .Size = New Size(970, 20), .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right})

        pestana.Controls.Add(New Label With {.Text = "Prefijo de red:", .Location = New Point(15, 42), .Size = New Size(95, 20)})
        ' Filled from the stored prefix whenever a community is selected. Seeding, discovery and
        ' saving all pass it through DiagnosticoRed.NormalizarPrefijo first.
        txtPrefijo = New TextBox With {.Location = New Point(110, 39), .Size = New Size(150, 24)}
        pestana.Controls.Add(txtPrefijo)
        pestana.Controls.Add(New Label With {.Text = "(se acepta 13 o 192.168.13)", .Location = New Point(266, 42),
                                             .Size = New Size(180, 20), .ForeColor = Color.DimGray})
        AgregarBoton(pestana, "Crear topología estándar", 450, 37, 190, AddressOf btnSembrar_Click)
        AgregarBoton(pestana, "Descubrir desde el router", 648, 37, 190, AddressOf btnDescubrir_Click)

        ' New rows typed here reach the table as Added with a null id, and saving turns them into
        ' devices with Id 0. Rows can only be removed with the Eliminar button, which deletes in
        ' the database.
        dgvDispositivos = New DataGridView With {.Location = New Point(15, 75), .Size = New Size(970, 200),
                                                 .AllowUserToAddRows = True, .AllowUserToDeleteRows = False,
                                                 .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                                 .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                                                 .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        pestana.Controls.Add(dgvDispositivos)

        pestana.Controls.Add(New Label With {.Text = "Clientes de esta comunidad: de qué emisor cuelga " &
                                         "cada uno. Con el emisor capturado, su diagnóstico revisa " &
                                         "sólo la cadena que le da servicio.",
            .Location = New Point(15, 282), .Size = New Size(970, 20), .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right})

        ' Columns are rebuilt by CargarClientesRed on each load. Rows are neither added nor
        ' deleted here because they come from the cliente table.
        dgvClientesRed = New DataGridView With {.Location = New Point(15, 304), .Size = New Size(970, 150),
                                         .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                         .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                         .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                                         .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or
                                                   AnchorStyles.Left Or AnchorStyles.Right}
        pestana.Controls.Add(dgvClientesRed)
        ' The save and delete buttons are anchored to the bottom so they follow the client grid,
        ' which grows when the form is resized.
        AgregarBoton(pestana, "Guardar equipos", 15, 465, 160, AddressOf btnGuardarTopologia_Click,
                    anclaje:=AnchorStyles.Bottom Or AnchorStyles.Left)
        AgregarBoton(pestana, "Eliminar equipo", 183, 465, 160, AddressOf btnEliminarDispositivo_Click, Color.Firebrick,
                    anclaje:=AnchorStyles.Bottom Or AnchorStyles.Left)
        AgregarBoton(pestana, "Guardar clientes", 351, 465, 160, AddressOf btnGuardarClientesRed_Click,
                    anclaje:=AnchorStyles.Bottom Or AnchorStyles.Left)
        Return pestana
    End Function

    Private Function ConstruirPestanaHistorial() As TabPage
        Dim pestana As TabPage = Sesion.NuevaPestana(pestanas, "Historial")

        pestana.Controls.Add(New Label With {.Text = "Del:", .Location = New Point(15, 16), .Size = New Size(35, 20)})
        ' The default range is the last month up to today. CargarHistorial stretches the end date
        ' to the last second of that day.
        dtpDesde = New DateTimePicker With {.Location = New Point(50, 13), .Size = New Size(120, 24),
                                            .Format = DateTimePickerFormat.Short,
                                            .Value = Date.Today.AddMonths(-1)}
        pestana.Controls.Add(dtpDesde)
        pestana.Controls.Add(New Label With {.Text = "al:", .Location = New Point(180, 16), .Size = New Size(25, 20)})
        dtpHasta = New DateTimePicker With {.Location = New Point(205, 13), .Size = New Size(120, 24),
                                            .Format = DateTimePickerFormat.Short,
                                            .Value = Date.Today}
        pestana.Controls.Add(dtpHasta)
        AgregarBoton(pestana, "Consultar", 340, 11, 110, AddressOf btnHistorial_Click)
        AgregarBoton(pestana, "Todas las comunidades", 458, 11, 180, AddressOf btnHistorialGlobal_Click)

        dgvHistorial = New DataGridView With {.Location = New Point(15, 48), .Size = New Size(970, 230),
                                              .ReadOnly = True, .AllowUserToAddRows = False,
                                              .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                              .MultiSelect = False,
                                              .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                                              .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        ' Selecting a diagnosis loads its per-step rows into dgvHistorialDetalle.
        AddHandler dgvHistorial.SelectionChanged, AddressOf dgvHistorial_SelectionChanged
        pestana.Controls.Add(dgvHistorial)

        pestana.Controls.Add(New Label With {.Text = "Detalle del diagnóstico seleccionado:",
                                             .Location = New Point(15, 286), .Size = New Size(300, 20),
                                             .Anchor = AnchorStyles.Top Or AnchorStyles.Left})
        dgvHistorialDetalle = New DataGridView With {.Location = New Point(15, 308), .Size = New Size(970, 215),
                                                     .ReadOnly = True, .AllowUserToAddRows = False,
                                                     .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or
                                                               AnchorStyles.Left Or AnchorStyles.Right}
        pestana.Controls.Add(dgvHistorialDetalle)
        Return pestana
    End Function

    ''' <summary>
    ''' Builds a button 28 pixels high at the given position and width. Leaving color as Nothing
    ''' keeps the default text colour, and leaving anclaje out keeps it anchored top-left.
    ''' </summary>
    Private Sub AgregarBoton(contenedor As Control, texto As String, x As Integer, y As Integer,
                             ancho As Integer, manejador As EventHandler, Optional color As Color? = Nothing,
                             Optional anclaje As AnchorStyles = AnchorStyles.Top Or AnchorStyles.Left)
        Dim boton As New Button With {.Text = texto, .Location = New Point(x, y), .Size = New Size(ancho, 28), .Anchor = anclaje}
        If color.HasValue Then boton.ForeColor = color.Value
        AddHandler boton.Click, manejador
        contenedor.Controls.Add(boton)
        ' Registering here is what lets EstablecerEnEjecucion disable every button at once. A
        ' button added to a page without AgregarBoton would stay enabled during long operations.
        botones.Add(boton)
    End Sub

    ''' <summary>
    ''' Opens a connection, calls MikrotikEsquema.Asegurar and then fills the community combo on the
    ''' same connection. Any failure only reaches the status label, and the form stays open with an
    ''' empty combo.
    ''' </summary>
    Private Sub mikrotikDiagnostico_Load(sender As Object, e As EventArgs)
        Try
            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                MikrotikEsquema.Asegurar(conn, False)
                CargarComunidades(conn)
            End Using
        Catch ex As Exception
            MostrarEstado("Error al cargar comunidades: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads all communities ordered by description into variables.Comunidad objects. The same
    ''' id/description type is reused later for the client picker.
    ''' </summary>
    Private Sub CargarComunidades(conn As MySqlConnection)
        Dim comunidades As New List(Of variables.Comunidad)

        Using cmd As New MySqlCommand("SELECT id, descripcion FROM comunidad ORDER BY descripcion", conn)
            Using reader As MySqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    comunidades.Add(New variables.Comunidad With {.Id = Convert.ToInt32(reader("id")),
                                                                  .Descripcion = Convert.ToString(reader("descripcion"))})
                End While
            End Using
        End Using

        ' Assigning the list selects its first item when it is not empty, which raises
        ' SelectedIndexChanged and loads that community's data.
        cboComunidad.DataSource = comunidades
    End Sub

    ''' <summary>
    ''' Returns Nothing when nothing is selected or the item is of another type. Every caller exits
    ''' early in that case.
    ''' </summary>
    Private Function ComunidadSeleccionada() As variables.Comunidad
        Return TryCast(cboComunidad.SelectedItem, variables.Comunidad)
    End Function

    ''' <summary>
    ''' Reloads everything that depends on the community. The order matters: the prefix goes into
    ''' txtPrefijo first, because CargarDispositivos goes on to CargarClientesRed, which passes
    ''' txtPrefijo.Text to ObtenerEmisores.
    ''' </summary>
    Private Sub cboComunidad_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim comunidad As variables.Comunidad = ComunidadSeleccionada()
        If comunidad Is Nothing Then Exit Sub

        Try
            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                txtPrefijo.Text = DiagnosticoRed.ObtenerPrefijo(conn, comunidad.Id)
                CargarDispositivos(conn, comunidad.Id)
                ' Fills the picker used when a client is added at the end of the diagnosis chain.
                CargarClientesDeComunidad(conn, comunidad.Id)
            End Using
        Catch ex As Exception
            MostrarEstado("Error al cargar la comunidad: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces dispositivos with the community's active devices, ordered by orden and then id, and
    ''' rebinds the grid. It sets headings, swaps in the audit combo and reloads the client grid.
    ''' Every save, seed, discovery and delete calls this, so any unsaved edits in the grid are
    ''' discarded.
    ''' </summary>
    Private Sub CargarDispositivos(conn As MySqlConnection, comunidadId As Integer)
        dispositivos = New DataTable()
        Dim sql As String = "SELECT id, rol, nombre, ip, orden, en_trazo, auditoria, COALESCE(modelo,'') AS modelo
                   FROM comunidad_dispositivo
                   WHERE comunidad_id = @comunidad AND activo = 1
                   ORDER BY orden, id"
        Using cmd As New MySqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@comunidad", comunidadId)
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(dispositivos)
            End Using
        End Using

        ' Mono's combo cell neither shows a value's DisplayMember nor turns the chosen label back
        ' into its ValueMember, so the "Qué se le revisa" cell holds the label (auditoria_etiqueta,
        ' in auditoria's place) and each choice is carried back to auditoria, kept out of the grid.
        dispositivos.Columns.Add("auditoria_etiqueta", GetType(String)).SetOrdinal(dispositivos.Columns("auditoria").Ordinal)
        ' The code stays readable as row("auditoria"), which btnGuardarTopologia_Click sends to
        ' GuardarDispositivo.
        dispositivos.Columns("auditoria").ColumnMapping = MappingType.Hidden
        For Each fila As DataRow In dispositivos.Rows
            ' Each stored code is turned into its visible label with Auditoria.Descripcion.
            fila("auditoria_etiqueta") = Auditoria.Descripcion(Convert.ToString(fila("auditoria")))
        Next
        ' AcceptChanges after filling the labels makes every loaded row Unchanged again. Without
        ' it the save loop would treat all rows as Modified and rewrite them.
        dispositivos.AcceptChanges()
        ' Added after the loop, so the initial label fill does not run the reverse lookup.
        ' Whenever the label changes, the first Auditoria.Opciones pair whose Value equals the new
        ' label supplies its Key as the code. Rows added in the grid keep a null code until a
        ' label is picked, and the save then uses "enlace".
        AddHandler dispositivos.ColumnChanged, Sub(s, e) If e.Column.ColumnName = "auditoria_etiqueta" Then e.Row("auditoria") = Auditoria.Opciones().FirstOrDefault(Function(o) o.Value.Equals(e.ProposedValue)).Key
        dgvDispositivos.DataSource = dispositivos

        ' Each column is configured only if auto-generation created it, so the headings follow the
        ' SELECT. The id stays read-only because saving uses it to tell existing devices from new
        ' ones.
        If dgvDispositivos.Columns.Contains("id") Then
            dgvDispositivos.Columns("id").ReadOnly = True
            dgvDispositivos.Columns("id").HeaderText = "ID"
            dgvDispositivos.Columns("id").FillWeight = 40
        End If
        If dgvDispositivos.Columns.Contains("rol") Then
            dgvDispositivos.Columns("rol").HeaderText = "Rol (emisor_oficina / receptor_comunidad / emisor_cliente / otro)"
        End If
        If dgvDispositivos.Columns.Contains("nombre") Then
            dgvDispositivos.Columns("nombre").HeaderText = "Nombre"
        End If
        If dgvDispositivos.Columns.Contains("ip") Then
            dgvDispositivos.Columns("ip").HeaderText = "IP"
        End If
        If dgvDispositivos.Columns.Contains("orden") Then
            dgvDispositivos.Columns("orden").HeaderText = "Orden"
            dgvDispositivos.Columns("orden").FillWeight = 45
        End If
        If dgvDispositivos.Columns.Contains("en_trazo") Then
            dgvDispositivos.Columns("en_trazo").HeaderText = "En trazo"
            dgvDispositivos.Columns("en_trazo").FillWeight = 50
        End If
        If dgvDispositivos.Columns.Contains("modelo") Then
            dgvDispositivos.Columns("modelo").HeaderText = "Modelo"
            ' The model is not editable here. Saving sends back the loaded value, or "" when it is
            ' null.
            dgvDispositivos.Columns("modelo").ReadOnly = True
        End If

        ConvertirAuditoriaEnCombo()
        ' Reloading devices also refreshes the client grid, so its list of emitters matches the
        ' devices just saved or discovered.
        CargarClientesRed(conn, comunidadId)
    End Sub

    ''' <summary>
    ''' Lists the community's clients with estatus = 1. A missing emitter comes back as 0, which
    ''' matches the "(sin asignar)" row that AgregarVacio adds to emisores with id 0.
    ''' </summary>
    Private Sub CargarClientesRed(conn As MySqlConnection, comunidadId As Integer)
        clientesRed = New DataTable()
        Dim sql As String = "SELECT c.id, c.nombre, COALESCE(c.ip,'') AS ip,
                          COALESCE(c.emisor_id, 0) AS emisor_id
                   FROM cliente c
                   WHERE c.id_comunidad = @comunidad AND c.estatus = 1
                   ORDER BY c.nombre"
        Using cmd As New MySqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@comunidad", comunidadId)
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(clientesRed)
            End Using
        End Using

        ' A cell still in edit would be left behind by Columns.Clear (Mono: index out of range).
        dgvClientesRed.CurrentCell = Nothing
        dgvClientesRed.DataSource = Nothing
        dgvClientesRed.Columns.Clear()
        ' With auto-generation off, only the three columns added below are shown. id and emisor_id
        ' stay in the table for the save.
        dgvClientesRed.AutoGenerateColumns = False
        dgvClientesRed.DataSource = clientesRed

        dgvClientesRed.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "nombre",
            .HeaderText = "Cliente", .ReadOnly = True, .FillWeight = 120})
        dgvClientesRed.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "ip",
            .HeaderText = "IP", .ReadOnly = True, .FillWeight = 60})

        ' Uses whatever prefix is in the text box at this moment, which is why the community
        ' handler fills it before loading devices.
        emisores = DiagnosticoRed.ObtenerEmisores(conn, comunidadId, txtPrefijo.Text)
        ' The placeholder is inserted at position 0, so it is the first choice. Its id 0 also
        ' matches clients with no emitter.
        AgregarVacio(emisores, "(sin asignar)")
        ' Mono's combo cell neither shows a value's DisplayMember nor turns the chosen label back
        ' into its ValueMember, so the cell holds the emitter's label and the save looks up its id.
        clientesRed.Columns.Add("emisor", GetType(String))
        For Each fila As DataRow In clientesRed.Rows
            ' For each client, the label comes from the emitter row whose id equals its emisor_id.
            ' When none matches, FirstOrDefault yields Nothing.
            fila("emisor") = emisores.Rows.Cast(Of DataRow)().Where(Function(d) d("id").Equals(fila("emisor_id"))).Select(Function(d) d("etiqueta")).FirstOrDefault()
        Next
        ' Makes the filled labels count as unchanged, so only clients the user then edits are
        ' written by btnGuardarClientesRed_Click.
        clientesRed.AcceptChanges()
        Dim columna As New DataGridViewComboBoxColumn With {.DataPropertyName = "emisor",
            .HeaderText = "Cuelga del emisor", .FillWeight = 110, .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing}
        ' The items are the same label strings that the cells hold, so every loaded label is a
        ' valid choice in the combo.
        columna.Items.AddRange(emisores.Rows.Cast(Of DataRow)().Select(Function(d) d("etiqueta")).ToArray())
        dgvClientesRed.Columns.Add(columna)
    End Sub

    Private Sub ConvertirAuditoriaEnCombo()
        If dgvDispositivos.Columns.Contains("auditoria_etiqueta") Then
            Dim indice As Integer = dgvDispositivos.Columns("auditoria_etiqueta").Index
            dgvDispositivos.Columns.Remove("auditoria_etiqueta")

            Dim columna As New DataGridViewComboBoxColumn With {
                .Name = "auditoria", .DataPropertyName = "auditoria_etiqueta", .HeaderText = "Qué se le revisa",
                .FillWeight = 110, .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing}
            columna.Items.AddRange(Auditoria.Opciones().Select(Function(o) o.Value).ToArray())
            dgvDispositivos.Columns.Insert(indice, columna)
        End If
    End Sub

    ''' <summary>
    ''' Puts a row with id 0 and the given label at the top. The table must already have id and
    ''' etiqueta columns. The row is not accepted, but emisores is only read afterwards.
    ''' </summary>
    Private Sub AgregarVacio(tabla As DataTable, etiqueta As String)
        Dim fila As DataRow = tabla.NewRow()
        fila("id") = 0
        fila("etiqueta") = etiqueta
        tabla.Rows.InsertAt(fila, 0)
    End Sub

    ''' <summary>
    ''' Writes each edited client's emitter. The chosen label is looked up in emisores to get its
    ''' id, and the original emisor_id is kept when no label matches. For example, a client with
    ''' emitter 5 set to "(sin asignar)" is sent with id 0.
    ''' </summary>
    Private Sub btnGuardarClientesRed_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "cambiar los datos de red de los clientes") Then Exit Sub
        If ComunidadSeleccionada() Is Nothing OrElse clientesRed Is Nothing Then Exit Sub
        ' EndEdit commits the cell still being edited and EndCurrentEdit its row, so its change
        ' shows up as Modified.
        dgvClientesRed.EndEdit()
        BindingContext(clientesRed).EndCurrentEdit()

        Try
            Dim actualizados As Integer = 0
            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                For Each row As DataRow In clientesRed.Rows
                    ' Untouched rows are Unchanged thanks to the AcceptChanges in
                    ' CargarClientesRed, so each edited client gets exactly one AsignarEmisor
                    ' call.
                    If row.RowState <> DataRowState.Modified Then Continue For
                    Dim elegido As DataRow = emisores.Rows.Cast(Of DataRow)().FirstOrDefault(Function(d) d("etiqueta").Equals(row("emisor")))
                    DiagnosticoRed.AsignarEmisor(conn, Convert.ToInt32(row("id")),
                                                 Convert.ToInt32(If(elegido Is Nothing, row("emisor_id"), elegido("id"))))
                    actualizados += 1
                Next
                ' Accepting after the loop stops a second click from resending the same rows. If
                ' an exception stops the loop part-way, the earlier clients are already written
                ' and the rest stay Modified.
                clientesRed.AcceptChanges()
                MostrarEstado($"{actualizados} cliente(s) actualizados.", False)
            End Using
        Catch ex As Exception
            MostrarEstado("Error al guardar los datos de los clientes: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Requires a prefix that NormalizarPrefijo accepts, connects to the router, asks
    ''' DiagnosticoRed.DescubrirEquipos for new devices, saves the prefix and reloads the grid. The
    ''' count it reports is the number DescubrirEquipos returns.
    ''' </summary>
    Private Sub btnDescubrir_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "cambiar la topología") Then Exit Sub
        Dim comunidad As variables.Comunidad = ComunidadSeleccionada()
        If comunidad Is Nothing Then Exit Sub

        Dim prefijo As String = DiagnosticoRed.NormalizarPrefijo(txtPrefijo.Text)
        If prefijo = "" Then
            MostrarEstado("Captura primero el prefijo de red de la comunidad (por ejemplo 19 o 192.168.19).", True)
            Exit Sub
        End If

        ' Buttons are disabled before connecting. The Finally block re-enables them even when the
        ' early Exit Sub below leaves the Try.
        EstablecerEnEjecucion(True)
        Try
            Dim creados As Integer
            Using servicio As New MikrotikServicio()
                Dim conexion As ResultadoMikrotik = servicio.Conectar()
                If Not conexion.Exito Then
                    MostrarEstado(conexion.Mensaje, True)
                    ' Leaving here disposes the service through its Using and still runs Finally.
                    Exit Sub
                End If

                Using conn As New MySqlConnection(variables.CadenaConexion())
                    conn.Open()
                    creados = DiagnosticoRed.DescubrirEquipos(servicio, conn, comunidad.Id, prefijo)
                    ' The prefix is saved only after discovery has returned without an exception.
                    DiagnosticoRed.GuardarPrefijo(conn, comunidad.Id, prefijo)
                    CargarDispositivos(conn, comunidad.Id)
                End Using
            End Using
            MostrarEstado($"{creados} equipo(s) nuevo(s) encontrados en {prefijo}.0/24. Vienen marcados fuera del trazo: " &
                          "ponles el rol que les toca y marca 'En trazo' a los que sí forman parte del enlace.", False)
        Catch ex As Exception
            MostrarEstado("Error al descubrir equipos: " & ex.Message, True)
        Finally
            EstablecerEnEjecucion(False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the client picker with clients that have a non-empty IP, each shown as name and IP.
    ''' Unlike CargarClientesRed, it does not filter on estatus.
    ''' </summary>
    Private Sub CargarClientesDeComunidad(conn As MySqlConnection, comunidadId As Integer)
        Dim clientes As New List(Of variables.Comunidad)
        Dim sql As String = "SELECT id, CONCAT(nombre, ' — ', COALESCE(ip, 'sin IP')) AS etiqueta
                   FROM cliente
                   WHERE id_comunidad = @comunidad AND ip IS NOT NULL AND ip <> ''
                   ORDER BY nombre"
        Using cmd As New MySqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@comunidad", comunidadId)

            Using reader As MySqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    clientes.Add(New variables.Comunidad With {.Id = Convert.ToInt32(reader("id")),
                                                               .Descripcion = Convert.ToString(reader("etiqueta"))})
                End While
            End Using
        End Using

        cboCliente.DataSource = clientes
        ' With no clients, the checkbox is disabled and cleared, so a diagnosis never looks for a
        ' client that is not in the list.
        chkIncluirCliente.Enabled = clientes.Count > 0
        If clientes.Count = 0 Then chkIncluirCliente.Checked = False
    End Sub

    ''' <summary>
    ''' Asks DiagnosticoRed.SembrarTopologia to create the standard devices for the normalized
    ''' prefix. The normalized text is written back to the box, and the grid is reloaded to show
    ''' what was created.
    ''' </summary>
    Private Sub btnSembrar_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "cambiar la topología") Then Exit Sub
        Dim comunidad As variables.Comunidad = ComunidadSeleccionada()
        If comunidad Is Nothing Then Exit Sub

        Dim prefijo As String = DiagnosticoRed.NormalizarPrefijo(txtPrefijo.Text)
        If prefijo = "" Then
            MostrarEstado("Captura el prefijo de red de la comunidad (por ejemplo 13 o 192.168.13).", True)
            Exit Sub
        End If

        Try
            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                Dim creados As Integer = DiagnosticoRed.SembrarTopologia(conn, comunidad.Id, prefijo)
                txtPrefijo.Text = prefijo
                CargarDispositivos(conn, comunidad.Id)
                MostrarEstado($"Topología de {comunidad.Descripcion}: {creados} equipo(s) nuevo(s) sobre " &
                              $"la red {prefijo}.0/24. Ajusta o elimina los que no existan.", False)
            End Using
        Catch ex As Exception
            MostrarEstado("Error al crear la topología: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Saves Added and Modified rows one by one, validating each IP first. The first invalid IP
    ''' stops the loop with no reload: rows before it are already saved, and the grid keeps its
    ''' edits. Null cells fall back to Id 0 (new device), orden 0, en_trazo True, auditoria "enlace"
    ''' and modelo "".
    ''' </summary>
    Private Sub btnGuardarTopologia_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "cambiar la topología") Then Exit Sub
        Dim comunidad As variables.Comunidad = ComunidadSeleccionada()
        If comunidad Is Nothing OrElse dispositivos Is Nothing Then Exit Sub
        ' EndEdit commits the cell still being edited and EndCurrentEdit its row, so its row
        ' counts as Added or Modified.
        dgvDispositivos.EndEdit()
        BindingContext(dispositivos).EndCurrentEdit()

        Try
            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                Dim guardados As Integer = 0
                For Each row As DataRow In dispositivos.Rows
                    ' Deleted rows are skipped first, because reading their values such as
                    ' row("ip") throws.
                    If row.RowState = DataRowState.Deleted Then Continue For
                    If row.RowState <> DataRowState.Added AndAlso row.RowState <> DataRowState.Modified Then Continue For

                    ' A null IP becomes "" through Convert.ToString, so a new row without an IP
                    ' also fails validation.
                    Dim ip As String = Convert.ToString(row("ip")).Trim()
                    If Not MikrotikServicio.EsIPValida(ip) Then
                        MostrarEstado($"'{ip}' no es una IP válida. Corrígela antes de guardar.", True)
                        Exit Sub
                    End If

                    DiagnosticoRed.GuardarDispositivo(conn, comunidad.Id, New DispositivoRed With {
                        .Id = If(row.IsNull("id"), 0, Convert.ToInt32(row("id"))),
                        .Rol = Convert.ToString(row("rol")).Trim(),
                        .Nombre = Convert.ToString(row("nombre")).Trim(),
                        .Ip = ip,
                        .Orden = If(row.IsNull("orden"), 0, Convert.ToInt32(row("orden"))),
                        .EnTrazo = If(row.IsNull("en_trazo"), True, Convert.ToBoolean(row("en_trazo"))),
                        .TipoAuditoria = If(row.IsNull("auditoria"), "enlace", Convert.ToString(row("auditoria"))),
                        .Modelo = If(row.IsNull("modelo"), "", Convert.ToString(row("modelo")))})
                    guardados += 1
                Next

                ' The prefix is normalized the same way as seeding and discovery, and saved
                ' only when NormalizarPrefijo accepts it.
                Dim prefijoNormalizado As String = DiagnosticoRed.NormalizarPrefijo(txtPrefijo.Text)
                If prefijoNormalizado <> "" Then
                    DiagnosticoRed.GuardarPrefijo(conn, comunidad.Id, prefijoNormalizado)
                End If

                ' Reloading gives new rows their database ids and resets every RowState.
                CargarDispositivos(conn, comunidad.Id)
                MostrarEstado($"{guardados} equipo(s) guardados.", False)
            End Using
        Catch ex As Exception
            MostrarEstado("Error al guardar la topología: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the device in the selected row after confirmation. Rows with no id have never been
    ''' saved and are ignored. The reload that follows also drops unsaved edits in other rows.
    ''' </summary>
    Private Sub btnEliminarDispositivo_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "cambiar la topología") Then Exit Sub
        Dim comunidad As variables.Comunidad = ComunidadSeleccionada()
        If comunidad Is Nothing OrElse dgvDispositivos.CurrentRow Is Nothing Then Exit Sub

        Dim drv As DataRowView = TryCast(dgvDispositivos.CurrentRow.DataBoundItem, DataRowView)
        If drv Is Nothing OrElse drv.Row.IsNull("id") Then Exit Sub

        Dim id As Integer = Convert.ToInt32(drv.Row("id"))
        Dim nombre As String = Convert.ToString(drv.Row("nombre"))
        If MessageBox.Show(Me, $"¿Eliminar el equipo '{nombre}' de la topología?", "Confirmar",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        Try
            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                DiagnosticoRed.BorrarDispositivo(conn, id)
                CargarDispositivos(conn, comunidad.Id)
                MostrarEstado($"Equipo '{nombre}' eliminado.", False)
            End Using
        Catch ex As Exception
            MostrarEstado("Error al eliminar el equipo: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the topology fresh from the database, so unsaved grid edits do not take part. The
    ''' chosen client may be appended as the last step. When the list is empty, it moves to the
    ''' Topología tab. Otherwise it connects, runs the diagnosis, shows it and then tries to store
    ''' it under a folio.
    ''' </summary>
    Private Sub btnDiagnosticar_Click(sender As Object, e As EventArgs)
        Dim comunidad As variables.Comunidad = ComunidadSeleccionada()
        If comunidad Is Nothing Then Exit Sub

        EstablecerEnEjecucion(True)
        Try
            Dim topologia As List(Of DispositivoRed)
            ' Stays 0 when no client is included, and is passed to GuardarDiagnostico as is.
            Dim clienteId As Integer = 0

            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                topologia = DiagnosticoRed.ObtenerTopologia(conn, comunidad.Id)

                If chkIncluirCliente.Checked Then
                    Dim cliente As variables.Comunidad = TryCast(cboCliente.SelectedItem, variables.Comunidad)
                    If cliente IsNot Nothing Then
                        clienteId = cliente.Id
                        Dim extremo As DispositivoRed = ObtenerDatosCliente(conn, cliente.Id)
                        ' ObtenerDatosCliente returns Nothing if the client row no longer exists,
                        ' and then the chain runs without it.
                        If extremo IsNot Nothing Then topologia.Add(extremo)
                    End If
                End If
            End Using

            If topologia.Count = 0 Then
                MostrarEstado($"La comunidad {comunidad.Descripcion} no tiene equipos configurados. " &
                              "Ve a la pestaña 'Topología' y créala.", True)
                ' Index 1 is the Topología page, given the order the pages are added in
                ' ConstruirInterfaz.
                pestanas.SelectedIndex = 1
                Exit Sub
            End If

            Dim resultado As ResultadoDiagnostico
            Using servicio As New MikrotikServicio()
                Dim conexion As ResultadoMikrotik = servicio.Conectar()
                If Not conexion.Exito Then
                    MostrarEstado(conexion.Mensaje, True)
                    ' The connection failure goes to the log box too, so it stays visible after
                    ' later status messages.
                    Escribir(conexion.Mensaje)
                    Exit Sub
                End If

                resultado = DiagnosticoRed.EjecutarDiagnostico(servicio, topologia, 4)
            End Using

            ' Stored before the save attempt, so Copiar reporte works even when saving fails.
            ultimoResultado = resultado
            MostrarResultado(resultado)

            Dim folio As Integer = 0
            ' A separate Try means a failed save only logs a warning and does not hide the result
            ' already shown. folio then stays 0, and no folio suffix is added.
            Try
                Using conn As New MySqlConnection(variables.CadenaConexion())
                    conn.Open()
                    folio = DiagnosticoRed.GuardarDiagnostico(conn, comunidad.Id, clienteId, resultado)
                End Using
            Catch ex As Exception
                Escribir("AVISO: el diagnóstico se hizo pero no se pudo guardar: " & ex.Message)
            End Try

            Dim sufijoFolio As String = If(folio > 0, $" (folio {folio})", "")
            ' For example, a failed run with folio 12 shows "Falla detectada: " followed by the
            ' failure point and " (folio 12)" in red. A successful one shows "Enlace correcto
            ' (folio 12)" in green.
            MostrarEstado(If(resultado.Exito, "Enlace correcto" & sufijoFolio,
                             "Falla detectada: " & resultado.PuntoFalla & sufijoFolio), Not resultado.Exito)
        Catch ex As Exception
            MostrarEstado("Error al diagnosticar: " & ex.Message, True)
        Finally
            EstablecerEnEjecucion(False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the extra chain step for a client, with role "cliente", its name and IP, and Orden
    ''' 99. It returns Nothing when no row has that id.
    ''' </summary>
    Private Function ObtenerDatosCliente(conn As MySqlConnection, clienteId As Integer) As DispositivoRed
        Using cmd As New MySqlCommand("SELECT nombre, ip FROM cliente WHERE id = @id", conn)
            cmd.Parameters.AddWithValue("@id", clienteId)
            Using reader As MySqlDataReader = cmd.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Return New DispositivoRed With {.Rol = "cliente",
                                                .Nombre = Convert.ToString(reader("nombre")),
                                                .Ip = Convert.ToString(reader("ip")),
                                                .Orden = 99}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds an all-text table with one row per step. The "SÍ"/"NO" and percentage strings are
    ''' exactly what dgvResultado_CellFormatting compares, so changing them here changes the
    ''' colouring. Latency uses 0.##: 12.3 shows as "12.3 ms" and 15 as "15 ms". A device that did
    ''' not respond shows "—".
    ''' </summary>
    Private Sub MostrarResultado(resultado As ResultadoDiagnostico)
        Dim tabla As New DataTable()
        tabla.Columns.Add("Rol")
        tabla.Columns.Add("Equipo")
        tabla.Columns.Add("IP")
        tabla.Columns.Add("Responde")
        tabla.Columns.Add("Pérdida")
        tabla.Columns.Add("Latencia")
        tabla.Columns.Add("Detalle")

        For Each paso As PasoDiagnostico In resultado.Pasos
            tabla.Rows.Add(paso.Dispositivo.RolDescripcion, paso.Dispositivo.Nombre, paso.Dispositivo.Ip,
                           If(paso.Ping.Respondio, "SÍ", "NO"),
                           $"{paso.Ping.PerdidaPorcentaje}%",
                           If(paso.Ping.Respondio, $"{paso.Ping.LatenciaMs:0.##} ms", "—"),
                           paso.Ping.Detalle)
        Next

        dgvResultado.DataSource = tabla
        lblResumen.ForeColor = If(resultado.Exito, Color.DarkGreen, Color.Firebrick)
        lblResumen.Text = resultado.Resumen
        ' The full output goes to the log before the summary, so the log reads in the same order
        ' as the copied report.
        Escribir(resultado.Salida)
        Escribir(resultado.Resumen)
    End Sub

    ''' <summary>
    ''' Runs for each cell. It colours the whole row red when it did not respond, and pale yellow
    ''' when it responded with a loss other than "0%". For example, a row with "SÍ" and "25%" turns
    ''' yellow, while a row with "NO" turns red whatever its loss.
    ''' </summary>
    Private Sub dgvResultado_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Guards against indexes outside the current rows, which can show up while the DataSource
        ' is being replaced.
        If e.RowIndex < 0 OrElse e.RowIndex >= dgvResultado.Rows.Count Then Exit Sub
        Dim drv As DataRowView = TryCast(dgvResultado.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If drv Is Nothing OrElse Not drv.Row.Table.Columns.Contains("Responde") Then Exit Sub

        If Convert.ToString(drv.Row("Responde")) = "NO" Then
            e.CellStyle.BackColor = Color.MistyRose
            e.CellStyle.ForeColor = Color.Firebrick
        ElseIf Convert.ToString(drv.Row("Pérdida")) <> "0%" Then
            e.CellStyle.BackColor = Color.LightGoldenrodYellow
        End If
    End Sub

    ''' <summary>
    ''' Returns "" when no row is selected or the IP cell is empty. Callers treat "" as "nothing
    ''' selected".
    ''' </summary>
    Private Function IpSeleccionadaEnResultado() As String
        If dgvResultado.CurrentRow Is Nothing Then Return ""
        Dim celda As DataGridViewCell = dgvResultado.CurrentRow.Cells("IP")
        If celda Is Nothing OrElse celda.Value Is Nothing Then Return ""

        Return Convert.ToString(celda.Value)
    End Function

    ''' <summary>
    ''' Passes the selected IP to DiagnosticoRed.AbrirEnNavegador and reports its message in both
    ''' the log and the status label.
    ''' </summary>
    Private Sub btnAbrirAntena_Click(sender As Object, e As EventArgs)
        Dim ip As String = IpSeleccionadaEnResultado()
        If ip = "" Then
            MostrarEstado("Selecciona en la tabla el equipo que quieres abrir.", True)
            Exit Sub
        End If

        Dim resultado As ResultadoMikrotik = DiagnosticoRed.AbrirEnNavegador(ip)
        Escribir(resultado.Mensaje)
        MostrarEstado(resultado.Mensaje, Not resultado.Exito)
    End Sub

    ''' <summary>
    ''' The SSH query runs on the UI thread, so the form is put in its busy state first. Finally
    ''' restores it even if ConsultarAntena throws; there is no Catch here.
    ''' </summary>
    Private Sub btnConsultarAntena_Click(sender As Object, e As EventArgs)
        Dim ip As String = IpSeleccionadaEnResultado()
        If ip = "" Then
            MostrarEstado("Selecciona en la tabla el equipo que quieres consultar.", True)
            Exit Sub
        End If

        EstablecerEnEjecucion(True)
        Try
            Dim resultado As ResultadoMikrotik = DiagnosticoRed.ConsultarAntena(ip)
            Escribir(resultado.Mensaje)
            ' Raw command output is logged only when there is any.
            If Not String.IsNullOrWhiteSpace(resultado.Salida) Then Escribir(resultado.Salida)
            MostrarEstado(resultado.Mensaje, Not resultado.Exito)
        Finally
            EstablecerEnEjecucion(False)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a plain-text report of the last diagnosis, with the currently selected community
    ''' name, the current time and the operator, followed by its output and summary.
    ''' </summary>
    Private Sub btnCopiar_Click(sender As Object, e As EventArgs)
        If ultimoResultado Is Nothing Then
            MostrarEstado("Todavía no has corrido un diagnóstico.", True)
            Exit Sub
        End If

        Dim comunidad As variables.Comunidad = ComunidadSeleccionada()
        Dim texto As New System.Text.StringBuilder()
        texto.AppendLine($"Diagnóstico de enlace — {If(comunidad Is Nothing, "", comunidad.Descripcion)}")
        texto.AppendLine($"Fecha: {Date.Now:yyyy-MM-dd HH:mm}   Operador: {Sesion.NombreUsuarioActual}")
        texto.AppendLine()
        texto.AppendLine(ultimoResultado.Salida)
        texto.AppendLine(ultimoResultado.Resumen)
        Clipboard.SetText(texto.ToString())
        MostrarEstado("Reporte copiado al portapapeles.", False)
    End Sub

    ''' <summary>
    ''' With no community selected this passes 0, which the history query treats as "all
    ''' communities", the same as the global button.
    ''' </summary>
    Private Sub btnHistorial_Click(sender As Object, e As EventArgs)
        Dim comunidad As variables.Comunidad = ComunidadSeleccionada()
        CargarHistorial(If(comunidad Is Nothing, 0, comunidad.Id))
    End Sub

    Private Sub btnHistorialGlobal_Click(sender As Object, e As EventArgs)
        CargarHistorial(0)
    End Sub

    Private Sub CargarHistorial(comunidadId As Integer)
        Try
            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                Dim sql As String = "SELECT d.id AS folio, d.fecha, com.descripcion AS comunidad, c.nombre AS cliente,
                                  d.usuario, d.resultado, d.punto_falla, d.resumen
                           FROM diagnostico_red d
                           LEFT JOIN comunidad com ON com.id = d.comunidad_id
                           LEFT JOIN cliente c ON c.id = d.cliente_id
                           WHERE d.fecha BETWEEN @desde AND @hasta
                             AND (@comunidad = 0 OR d.comunidad_id = @comunidad)
                           ORDER BY d.fecha DESC"
                Dim tabla As New DataTable()
                Using cmd As New MySqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@desde", dtpDesde.Value.Date)
                    cmd.Parameters.AddWithValue("@hasta", dtpHasta.Value.Date.AddDays(1).AddSeconds(-1))
                    cmd.Parameters.AddWithValue("@comunidad", comunidadId)
                    Using adapter As New MySqlDataAdapter(cmd)
                        adapter.Fill(tabla)
                    End Using
                End Using
                dgvHistorial.DataSource = tabla
                ' Clears the old detail, since it belonged to a row of the previous list.
                dgvHistorialDetalle.DataSource = Nothing
                MostrarEstado($"{tabla.Rows.Count} diagnóstico(s) en el periodo.", False)
            End Using
        Catch ex As Exception
            MostrarEstado("Error al consultar el historial: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the per-step rows of the selected folio in chain order. This event also fires while
    ''' the grid is being rebound, hence the checks for a current row and a folio.
    ''' </summary>
    Private Sub dgvHistorial_SelectionChanged(sender As Object, e As EventArgs)
        If dgvHistorial.CurrentRow Is Nothing Then Exit Sub
        Dim drv As DataRowView = TryCast(dgvHistorial.CurrentRow.DataBoundItem, DataRowView)
        If drv Is Nothing OrElse drv.Row.IsNull("folio") Then Exit Sub

        Try
            Using conn As New MySqlConnection(variables.CadenaConexion())
                conn.Open()
                Dim sql As String = "SELECT orden, rol, nombre, ip, respondio, enviados, recibidos, perdida, latencia_ms, detalle
                           FROM diagnostico_detalle
                           WHERE diagnostico_id = @folio
                           ORDER BY orden, id"
                Dim tabla As New DataTable()
                Using cmd As New MySqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@folio", Convert.ToInt32(drv.Row("folio")))
                    Using adapter As New MySqlDataAdapter(cmd)
                        adapter.Fill(tabla)
                    End Using
                End Using
                dgvHistorialDetalle.DataSource = tabla
            End Using
        Catch ex As Exception
            MostrarEstado("Error al cargar el detalle: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Ignores blank text. Each entry gets an HH:mm:ss stamp, and trailing line breaks are trimmed
    ''' so it ends with exactly one CRLF. The caret moves to the end so the newest line is visible.
    ''' </summary>
    Private Sub Escribir(texto As String)
        If String.IsNullOrWhiteSpace(texto) Then Exit Sub
        txtSalida.AppendText($"[{Date.Now:HH:mm:ss}] {texto.TrimEnd()}{vbCrLf}")
        txtSalida.SelectionStart = txtSalida.TextLength
        txtSalida.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Shows or hides the moving bar, enables or disables every registered button and sets the wait
    ''' cursor. DoEvents lets these changes paint before the blocking work that follows runs on the
    ''' UI thread.
    ''' </summary>
    Private Sub EstablecerEnEjecucion(enEjecucion As Boolean)
        barraProgreso.Visible = enEjecucion
        barraProgreso.MarqueeAnimationSpeed = If(enEjecucion, 30, 0)
        For Each boton As Button In botones
            boton.Enabled = Not enEjecucion
        Next
        Cursor = If(enEjecucion, Cursors.WaitCursor, Cursors.Default)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Replaces the previous status text: red for errors, dark green otherwise.
    ''' </summary>
    Private Sub MostrarEstado(mensaje As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

#Region "Estado del formulario"
    ''' <summary>
    ''' Backs dgvDispositivos and is rebuilt by each CargarDispositivos. It holds the hidden audit
    ''' code next to its visible label.
    ''' </summary>
    Private dispositivos As DataTable
    ''' <summary>
    ''' Backs dgvClientesRed and is rebuilt by each CargarClientesRed. It keeps id and emisor_id,
    ''' which are not shown, plus the added emitter label column.
    ''' </summary>
    Private clientesRed As DataTable
    ''' <summary>
    ''' Emitter ids and labels plus the "(sin asignar)" row. They fill the combo items and map a
    ''' chosen label back to an id on save, so this must be the instance loaded together with
    ''' clientesRed.
    ''' </summary>
    Private emisores As DataTable

    ''' <summary>
    ''' Filled only by AgregarBoton, and used by EstablecerEnEjecucion.
    ''' </summary>
    Private botones As New List(Of Button)
    ''' <summary>
    ''' Stays Nothing until a diagnosis has run after a successful router connection. Read by
    ''' btnCopiar_Click.
    ''' </summary>
    Private ultimoResultado As ResultadoDiagnostico
#End Region
End Class
