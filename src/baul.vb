' Windows Forms window for permanently archiving clients into the "baúl" and for looking up,
' annotating and reinstating archived ones. The constructor builds every control in code, and data
' is loaded only when the form's Load event fires. The first tab turns the MySQL client query into
' the candidatos table, where the user checks rows; each checked client then goes to
' ArchivoClientes.Archivar over one shared connection. The second tab lists
' ArchivoClientes.Consultar results; selecting a row loads its payments, reports and BajaBitacora
' state, and its buttons record antenna pickup or loss or reinstate the client through
' ReintegroDialogo. btnArchivar.Enabled doubles as the busy flag that blocks closing the form
' during an archive run.
Imports MySql.Data.MySqlClient

Public Class baul

    ''' <summary>
    ''' Table bound to dgvCandidatos and shared by CargarCandidatos, MarcarTodos and
    ''' btnArchivar_Click; it stays Nothing until the first successful load and is replaced on every
    ''' reload, so any checkmarks are lost whenever the list is refreshed.
    ''' </summary>
    Private candidatos As DataTable

    ''' <summary>
    ''' Only builds controls; nothing touches the database until Load, so opening the form cannot
    ''' fail here on a connection error.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Text = "Bajas permanentes (baúl)"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New System.Drawing.Size(980, 640)
        MinimumSize = New System.Drawing.Size(900, 560)

        pestanas = New TabControl With {
            .Location = New System.Drawing.Point(12, 12),
            .Size = New System.Drawing.Size(956, 578),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        }
        Controls.Add(pestanas)
        pestanas.TabPages.Add(ConstruirPestanaBaja())
        pestanas.TabPages.Add(ConstruirPestanaConsulta())

        barraProgreso = New ProgressBar With {
            .Location = New System.Drawing.Point(12, 596),
            .Size = New System.Drawing.Size(956, 10),
            .Style = System.Windows.Forms.ProgressBarStyle.Continuous,
            .Visible = False,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(barraProgreso)

        lblEstado = New Label With {
            .Location = New System.Drawing.Point(12, 610),
            .Size = New System.Drawing.Size(956, 26),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblEstado)

        ' While an archive run is going, btnArchivar is disabled and Application.DoEvents lets the
        ' user still click the close box; cancelling FormClosing then keeps the form alive until
        ' EstablecerEnEjecucion re-enables the button.
        AddHandler FormClosing, Sub(s, e) If Not btnArchivar.Enabled Then e.Cancel = True
        ' The grids are loaded after the form joins MDIParent1. Binding the combo in
        ' CargarComunidades can already raise SelectedIndexChanged, which runs CargarCandidatos,
        ' so the candidates may load twice on startup.
        AddHandler Load, Sub()
                             MdiParent = MDIParent1
                             CargarComunidades()
                             CargarCandidatos()
                             CargarArchivo()
                         End Sub
    End Sub

#Region "Pestaña 1: dar de baja"

    Private Function ConstruirPestanaBaja() As TabPage
        ' Builds the archiving tab; the SelectedIndexChanged and Enter-key handlers make changing
        ' the community or pressing Enter in the search box reload the candidates immediately.
        Dim pestana = Sesion.NuevaPestana(pestanas, "Dar de baja")

        pestana.Controls.Add(New Label With {.Text = "Comunidad:", .Location = New System.Drawing.Point(12, 16), .Size = New System.Drawing.Size(75, 20)})
        cboComunidad = New ComboBox With {.Location = New System.Drawing.Point(90, 12), .Size = New System.Drawing.Size(220, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        AddHandler cboComunidad.SelectedIndexChanged, AddressOf CargarCandidatos
        pestana.Controls.Add(cboComunidad)

        pestana.Controls.Add(New Label With {.Text = "Buscar:", .Location = New System.Drawing.Point(324, 16), .Size = New System.Drawing.Size(50, 20)})
        txtBuscarActivo = New TextBox With {.Location = New System.Drawing.Point(376, 12), .Size = New System.Drawing.Size(200, 24)}
        AddHandler txtBuscarActivo.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then CargarCandidatos()
        pestana.Controls.Add(txtBuscarActivo)

        CrearBoton(pestana, "Actualizar", 586, 10, 110, AddressOf CargarCandidatos, AnchorStyles.Top Or AnchorStyles.Left)

        dgvCandidatos = New DataGridView With {
            .Location = New System.Drawing.Point(12, 46),
            .Size = New System.Drawing.Size(920, 330),
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        }
        pestana.Controls.Add(dgvCandidatos)

        pestana.Controls.Add(New Label With {.Text = "Motivo de la baja:", .Location = New System.Drawing.Point(12, 392), .Size = New System.Drawing.Size(115, 20), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left})
        ' MaxLength 255 caps the reason typed in; the trimmed text is what reaches
        ' ArchivoClientes.Archivar.
        txtMotivo = New TextBox With {.Location = New System.Drawing.Point(130, 388), .Size = New System.Drawing.Size(420, 24), .MaxLength = 255, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        pestana.Controls.Add(txtMotivo)

        ' Its Checked value is read once per run and passed to ArchivoClientes.Archivar as
        ' eliminarRegistro; it also picks which warning text the confirmation box shows.
        chkEliminarRegistro = New CheckBox With {
            .Text = "Borrar el registro del cliente (libera el ID para reciclarlo)",
            .Location = New System.Drawing.Point(12, 418),
            .Size = New System.Drawing.Size(420, 22),
            .Checked = True,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        pestana.Controls.Add(chkEliminarRegistro)

        pestana.Controls.Add(New Label With {
            .Text = "Al archivar se guarda una foto de los datos del cliente y su historial (pagos, quejas, movimientos) se MUEVE al baúl.",
            .Location = New System.Drawing.Point(12, 442),
            .Size = New System.Drawing.Size(920, 20),
            .ForeColor = System.Drawing.Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        })

        ' These act on every row in candidatos, that is, on whatever the current community and
        ' name filter loaded, not on rows hidden by some other grid filter.
        btnTodosVisibles = CrearBoton(pestana, "Marcar todos los visibles", 12, 468, 200, Sub() MarcarTodos(True), AnchorStyles.Bottom Or AnchorStyles.Left)
        CrearBoton(pestana, "Desmarcar todos", 220, 468, 160, Sub() MarcarTodos(False), AnchorStyles.Bottom Or AnchorStyles.Left)
        btnArchivar = CrearBoton(pestana, "Archivar los marcados", 700, 468, 232, AddressOf btnArchivar_Click, AnchorStyles.Bottom Or AnchorStyles.Right)
        btnArchivar.ForeColor = System.Drawing.Color.Firebrick

        Return pestana
    End Function

#End Region

#Region "Pestaña 2: consultar lo archivado"

    Private Function ConstruirPestanaConsulta() As TabPage
        ' Builds the lookup tab; the archive grid is single-select so FolioSeleccionado, the
        ' selection handler and reinstatement all work on one folio at a time.
        Dim pestana = Sesion.NuevaPestana(pestanas, "Consultar archivados")

        pestana.Controls.Add(New Label With {.Text = "Nombre o ID anterior:", .Location = New System.Drawing.Point(12, 16), .Size = New System.Drawing.Size(135, 20)})
        txtBuscarArchivo = New TextBox With {.Location = New System.Drawing.Point(150, 12), .Size = New System.Drawing.Size(240, 24)}
        AddHandler txtBuscarArchivo.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then CargarArchivo()
        pestana.Controls.Add(txtBuscarArchivo)
        CrearBoton(pestana, "Buscar", 400, 10, 110, AddressOf CargarArchivo, AnchorStyles.Top Or AnchorStyles.Left)
        btnReintegrar = CrearBoton(pestana, "Reintegrar al sistema…", 520, 10, 190, AddressOf btnReintegrar_Click, AnchorStyles.Top Or AnchorStyles.Left)
        btnReintegrar.ForeColor = System.Drawing.Color.DarkGreen

        dgvArchivo = New DataGridView With {
            .Location = New System.Drawing.Point(12, 46),
            .Size = New System.Drawing.Size(920, 280),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        AddHandler dgvArchivo.SelectionChanged, AddressOf dgvArchivo_SelectionChanged
        pestana.Controls.Add(dgvArchivo)

        pestana.Controls.Add(New Label With {.Text = "Historial de cobranza del cliente archivado:", .Location = New System.Drawing.Point(12, 334), .Size = New System.Drawing.Size(320, 20), .Anchor = AnchorStyles.Top Or AnchorStyles.Left})
        dgvPagosArchivo = New DataGridView With {
            .Location = New System.Drawing.Point(12, 356),
            .Size = New System.Drawing.Size(920, 180),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        }
        pestana.Controls.Add(dgvPagosArchivo)

        pestana.Controls.Add(New Label With {.Text = "Sus reportes (por qué se fue, y si algo quedó sin atender):", .Location = New System.Drawing.Point(12, 544), .Size = New System.Drawing.Size(420, 20), .Anchor = AnchorStyles.Top Or AnchorStyles.Left})
        dgvReportesArchivo = New DataGridView With {
            .Location = New System.Drawing.Point(12, 566),
            .Size = New System.Drawing.Size(920, 150),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        }
        pestana.Controls.Add(dgvReportesArchivo)

        ' Estado de un pendiente de baja del cliente archivado seleccionado (si lo hay).
        lblPendienteBaja = New Label With {
            .Location = New System.Drawing.Point(12, 724),
            .Size = New System.Drawing.Size(520, 22),
            .Font = New System.Drawing.Font(Font, FontStyle.Bold),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        pestana.Controls.Add(lblPendienteBaja)
        ' All three buttons act on FolioSeleccionado and do nothing without a selected archived
        ' row.
        CrearBoton(pestana, "Falta recoger antena", 540, 720, 170, AddressOf MarcarFaltaAntena, AnchorStyles.Bottom Or AnchorStyles.Left)
        CrearBoton(pestana, "Ya recogí la antena", 716, 720, 170, AddressOf MarcarAntenaRecogida, AnchorStyles.Bottom Or AnchorStyles.Left)
        CrearBoton(pestana, "No la entregó (perdida)", 892, 720, 170, AddressOf MarcarAntenaPerdida, AnchorStyles.Bottom Or AnchorStyles.Left)

        Return pestana
    End Function

    ''' <summary>
    ''' Returns the selected archived row's folio, or 0 when there is no grid, no current row, no
    ''' bound DataRowView or a null folio; callers treat 0 as "nothing selected".
    ''' </summary>
    Private Function FolioSeleccionado() As Integer
        If dgvArchivo Is Nothing OrElse dgvArchivo.CurrentRow Is Nothing Then Return 0
        Dim rowView = TryCast(dgvArchivo.CurrentRow.DataBoundItem, DataRowView)
        If rowView Is Nothing OrElse rowView.Row.IsNull("folio") Then Return 0
        Return Convert.ToInt32(rowView.Row("folio"))
    End Function

    ' Marca el pendiente de recogida de la antena del cliente archivado.
    Private Sub MarcarFaltaAntena()
        Dim folio = FolioSeleccionado()
        ' OrElse short-circuits, so with no selection the read-only check in Sesion is never
        ' called and the sub just returns silently.
        If folio = 0 OrElse Sesion.BloqueadoPorSoloConsulta(Me, "marcar pendientes del baúl") Then Return
        Try
            BajaBitacora.PonerPendiente(folio, "Recoger antena")
            MostrarPendienteDeBaja(folio)
            MostrarEstado("Anotado: falta recoger su antena.", False)
        Catch ex As Exception
            MostrarEstado("No se pudo anotar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub MarcarAntenaRecogida()
        Dim folio = FolioSeleccionado()
        If folio = 0 OrElse Sesion.BloqueadoPorSoloConsulta(Me, "marcar pendientes del baúl") Then Return
        ' Cancelling the InputBox yields an empty string rather than aborting, so the pickup is
        ' still recorded and AnotarAntenaRecuperada falls back to its default note.
        Dim nota = InputBox("¿Algo que anotar? (quién la recogió, en qué estado venía…)",
                            "Antena recogida").Trim()
        Try
            ' The pending item is resolved first. The equipment history written next swallows its
            ' own errors, so a failure there leaves the pending closed and still reports success.
            BajaBitacora.ResolverPorFolio(folio, nota)
            ' La recuperación queda escrita en la historia del equipo.
            AnotarAntenaRecuperada(folio, nota)
            MostrarPendienteDeBaja(folio)
            MostrarEstado("Anotado: la antena ya se recogió.", False)
        Catch ex As Exception
            MostrarEstado("No se pudo anotar: " & ex.Message, True)
        End Try
    End Sub

    ' El cliente dijo que no la entrega: queda registrado como equipo perdido
    ' y se cierra el pendiente de recogerla.
    Private Sub MarcarAntenaPerdida()
        Dim folio = FolioSeleccionado()
        If folio = 0 OrElse Sesion.BloqueadoPorSoloConsulta(Me, "marcar pendientes del baúl") Then Return
        ' The default button is No, so pressing Enter on this warning does not mark the antenna as
        ' lost.
        If MessageBox.Show(Me, "Se va a dar por PERDIDA la antena de este cliente." & vbCrLf & vbCrLf &
                               "Eso cierra el pendiente de recogerla: deja de aparecer en la lista de " &
                               "equipos por recuperar y queda registrado que el cliente no la entregó." &
                               vbCrLf & vbCrLf & "¿Es así?",
                            "Equipo perdido", MessageBoxButtons.YesNo,
                            MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        ' As with the pickup, Cancel gives an empty note instead of stopping. Because the prompt
        ' is prefilled, pressing OK without typing sends the default sentence.
        Dim nota = InputBox("¿Qué dijo el cliente? (queda en la historia del equipo)",
                            "Equipo perdido", "El cliente no la quiso entregar.").Trim()
        Try
            ' An empty note is replaced here with a closing text for the pending, while
            ' AnotarAntenaPerdida receives the raw note and applies its own default.
            BajaBitacora.ResolverPorFolio(folio,
                If(nota = "", "El cliente no la entregó.", nota))
            AnotarAntenaPerdida(folio, nota)
            MostrarPendienteDeBaja(folio)
            MostrarEstado("Anotado: el cliente no entregó la antena, queda dada por perdida.", False)
        Catch ex As Exception
            MostrarEstado("No se pudo anotar: " & ex.Message, True)
        End Try
    End Sub

    ' Recuperación de la antena, escrita en la historia del equipo.
    Private Sub AnotarAntenaRecuperada(folio As Integer, nota As String)
        Try
            Using conexion = Datos.AbrirConexion()
                Dim eq = Datos.Consultar(conexion,
                    "SELECT COALESCE(mac,'') AS mac, COALESCE(nombre,'') AS nombre,
                            COALESCE(comunidad,'') AS comunidad, COALESCE(ip,'') AS ip
                       FROM cliente_archivo WHERE id = @folio", Datos.Parametros("@folio", folio))
                ' No archived row means no equipment to note, so it exits quietly rather than
                ' writing an entry with blank data.
                If eq.Rows.Count = 0 Then Exit Sub
                Dim f = eq.Rows(0)
                EquipoBitacora.Anotar(conexion, Convert.ToString(f("mac")), "RETIRADO",
                    0, Convert.ToString(f("nombre")), Convert.ToString(f("comunidad")),
                    Convert.ToString(f("ip")), "", "",
                    If(nota = "", "Recogida tras la baja.", nota))
            End Using
        Catch
            ' La bitácora guarda dato; no puede estorbar a la baja ya hecha.
        End Try
    End Sub

    ' Equipo perdido: el cliente se fue y no entregó la antena. Queda escrito
    ' en la historia del equipo.
    Private Sub AnotarAntenaPerdida(folio As Integer, nota As String)
        Try
            Using conexion = Datos.AbrirConexion()
                Dim eq = Datos.Consultar(conexion,
                    "SELECT COALESCE(mac,'') AS mac, COALESCE(nombre,'') AS nombre,
                            COALESCE(comunidad,'') AS comunidad, COALESCE(ip,'') AS ip
                       FROM cliente_archivo WHERE id = @folio", Datos.Parametros("@folio", folio))
                If eq.Rows.Count = 0 Then Exit Sub
                Dim f = eq.Rows(0)
                EquipoBitacora.Anotar(conexion, Convert.ToString(f("mac")), "PERDIDA",
                    0, Convert.ToString(f("nombre")), Convert.ToString(f("comunidad")),
                    Convert.ToString(f("ip")), "", "",
                    If(nota = "", "El cliente no la quiso entregar.", nota))
            End Using
        Catch
            ' La bitácora guarda dato; no puede estorbar a la baja ya hecha.
        End Try
    End Sub

    ''' <summary>
    ''' Any status text starting with "PENDIENTE" is shown in red; every other text, including a
    ''' resolved or empty state, is shown in green. It runs on each selection change and after each
    ''' antenna action.
    ''' </summary>
    Private Sub MostrarPendienteDeBaja(folio As Integer)
        Dim estado = BajaBitacora.EstadoDelFolio(folio)
        lblPendienteBaja.Text = estado
        lblPendienteBaja.ForeColor = If(estado.StartsWith("PENDIENTE"),
                                        System.Drawing.Color.Firebrick, System.Drawing.Color.SeaGreen)
    End Sub

#End Region

#Region "Logica"

    ''' <summary>
    ''' Overload for parameterless actions such as CargarCandidatos or the MarcarTodos lambdas; the
    ''' click's sender and arguments are dropped by the wrapping lambda. Every button gets a fixed
    ''' height of 28.
    ''' </summary>
    Private Function CrearBoton(contenedor As Control, texto As String, x As Integer, y As Integer,
                                ancho As Integer, accion As Action, anclaje As AnchorStyles) As Button
        Dim boton = New Button With {.Text = texto, .Location = New System.Drawing.Point(x, y),
                                     .Size = New System.Drawing.Size(ancho, 28), .Anchor = anclaje}
        AddHandler boton.Click, Sub() accion()
        contenedor.Controls.Add(boton)
        Return boton
    End Function

    ''' <summary>
    ''' Overload for real event handlers that take sender and EventArgs, such as btnArchivar_Click
    ''' and btnReintegrar_Click.
    ''' </summary>
    Private Function CrearBoton(contenedor As Control, texto As String, x As Integer, y As Integer,
                                ancho As Integer, manejador As EventHandler, anclaje As AnchorStyles) As Button
        Dim boton = New Button With {.Text = texto, .Location = New System.Drawing.Point(x, y),
                                     .Size = New System.Drawing.Size(ancho, 28), .Anchor = anclaje}
        AddHandler boton.Click, manejador
        contenedor.Controls.Add(boton)
        Return boton
    End Function

    Private Sub CargarComunidades()
        Try
            Dim lista As New List(Of variables.Comunidad) From {New variables.Comunidad() With {.Id = 0, .Descripcion = "Todas"}}
            For Each fila As DataRow In Datos.Consultar("SELECT id, descripcion FROM comunidad ORDER BY descripcion", Nothing).Rows
                lista.Add(New variables.Comunidad() With {.Id = Convert.ToInt32(fila("id")), .Descripcion = Convert.ToString(fila("descripcion"))})
            Next
            cboComunidad.DataSource = lista
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar las comunidades: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the candidate list from the current combo and search box. A null combo item (before
    ''' communities load) becomes 0, which means all communities.
    ''' </summary>
    Private Sub CargarCandidatos()
        Try
            Dim comunidad = TryCast(cboComunidad.SelectedItem, variables.Comunidad)
            Dim idComunidad = If(comunidad Is Nothing, 0, comunidad.Id)
            Dim filtro = txtBuscarActivo.Text.Trim()

            ' Adeudos = cuántos pagos del cliente siguen pendientes; el
            ' estatus se muestra como "Activo"/"Baja" para no obligar a aprenderse
            ' los numeros que usa el sistema por dentro.
            Dim tabla = Datos.Consultar("SELECT c.id, c.nombre, COALESCE(com.descripcion,'') AS comunidad, c.estatus,
                        COALESCE(c.ip,'') AS ip, c.cantidad,
                        (SELECT COUNT(*) FROM pagos p WHERE p.cliente_id = c.id AND p.fecha_pago IS NULL) AS adeudos,
                        c.ult_pago
                 FROM cliente c
                 LEFT JOIN comunidad com ON com.id = c.id_comunidad
                 WHERE (@comunidad = 0 OR c.id_comunidad = @comunidad)
                   AND (@filtro = '' OR c.nombre LIKE @like)
                 ORDER BY c.estatus, com.descripcion, c.nombre",
                Datos.Parametros("@comunidad", idComunidad, "@filtro", filtro, "@like", "%" & filtro & "%"))

            ' A separate table is built so the first column is Boolean, which the DataGridView
            ' shows as a checkbox column the user can tick.
            candidatos = New DataTable()
            candidatos.Columns.Add("Archivar", GetType(Boolean))
            candidatos.Columns.Add("id", GetType(Integer))
            candidatos.Columns.Add("Cliente")
            candidatos.Columns.Add("Comunidad")
            candidatos.Columns.Add("Estatus")
            candidatos.Columns.Add("IP")
            candidatos.Columns.Add("Costo", GetType(Integer))
            candidatos.Columns.Add("Adeudos", GetType(Integer))

            For Each fila As DataRow In tabla.Rows
                ' estatus 1 becomes "Activo" and any other value becomes "Baja"; a null cantidad
                ' shows as 0 cost. Each row starts unmarked.
                candidatos.Rows.Add(False, Convert.ToInt32(fila("id")), Convert.ToString(fila("nombre")),
                    Convert.ToString(fila("comunidad")),
                    If(Convert.ToInt32(fila("estatus")) = 1, "Activo", "Baja"),
                    Convert.ToString(fila("ip")),
                    If(fila.IsNull("cantidad"), 0, Convert.ToInt32(fila("cantidad"))),
                    Convert.ToInt32(fila("adeudos")))
            Next

            dgvCandidatos.DataSource = candidatos
            If dgvCandidatos.Columns.Contains("id") Then dgvCandidatos.Columns("id").ReadOnly = True
            ' Only the Archivar checkbox column stays editable; every other column, including id,
            ' becomes read-only.
            For Each columna As DataGridViewColumn In dgvCandidatos.Columns
                columna.ReadOnly = (columna.Name <> "Archivar")
            Next
            ' With the default fill weight of 100 on the other columns, 45 makes the checkbox
            ' column less than half as wide as each of them.
            If dgvCandidatos.Columns.Contains("Archivar") Then dgvCandidatos.Columns("Archivar").FillWeight = 45
            MostrarEstado($"{candidatos.Rows.Count} cliente(s) en la lista.", False)
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los clientes: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' EndEdit first commits any checkbox the user is still editing, so that cell's pending value
    ''' cannot overwrite the value set here.
    ''' </summary>
    Private Sub MarcarTodos(valor As Boolean)
        If candidatos Is Nothing Then Return
        dgvCandidatos.EndEdit()
        For Each row As DataRow In candidatos.Rows
            row("Archivar") = valor
        Next
    End Sub

    Private Sub btnArchivar_Click(sender As Object, e As EventArgs)
        ' EndEdit commits the last clicked checkbox, which the grid otherwise keeps in edit mode;
        ' without it the most recent mark could be missing from candidatos.
        If Sesion.BloqueadoPorSoloConsulta(Me, "archivar clientes") OrElse candidatos Is Nothing Then Return
        dgvCandidatos.EndEdit()

        ' A null Archivar value counts as unmarked. The checks run in this order: marked rows,
        ' then a reason, then the confirmation, so an empty selection is reported before the
        ' reason is asked for.
        Dim marcados = candidatos.Rows.Cast(Of DataRow)().
            Where(Function(f) Not f.IsNull("Archivar") AndAlso Convert.ToBoolean(f("Archivar"))).ToList()
        If marcados.Count = 0 Then
            MostrarEstado("No hay clientes marcados.", True)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MostrarEstado("Captura el motivo de la baja: queda guardado en el baúl.", True)
            txtMotivo.Focus()
            Return
        End If

        ' The wording follows the checkbox so the user confirms exactly what eliminarRegistro will
        ' do; No is the default button.
        Dim queda = If(chkEliminarRegistro.Checked,
                       "Se BORRARÁ el registro del cliente y su historial se moverá al baúl.",
                       "El cliente quedará en estatus de baja y su historial se moverá al baúl.")
        If MessageBox.Show(Me, $"Se van a archivar {marcados.Count} cliente(s)." & vbCrLf & vbCrLf &
                               queda & vbCrLf & vbCrLf & "Esta acción no se puede deshacer desde el sistema. ¿Continuar?",
                           "Confirmar baja permanente", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Dim motivo = txtMotivo.Text.Trim()
        Dim eliminarRegistro = chkEliminarRegistro.Checked
        ' Shows the progress bar sized to the marked count and disables btnArchivar, which also
        ' blocks closing the form until the Finally block.
        EstablecerEnEjecucion(True, marcados.Count)
        Dim archivados = 0
        Dim errores As New List(Of String)
        Try
            Using conexion = Datos.AbrirConexion()
                ' One connection serves the whole run, but each client has its own Try. A failing
                ' client is recorded and the loop goes on. For example, with 3 marked and the
                ' second failing, the result is 2 archived and 1 error.
                For indice = 0 To marcados.Count - 1
                    Dim fila = marcados(indice)
                    Dim idCliente = Convert.ToInt32(fila("id"))
                    Try
                        ' The reason and the checkbox were read once, before the loop.
                        ArchivoClientes.Archivar(conexion, idCliente, motivo, eliminarRegistro)
                        archivados += 1
                    Catch ex As Exception
                        errores.Add($"{Convert.ToString(fila("Cliente"))}: {ex.Message}")
                    End Try
                    ' The Value goes from 1 to marked.Count, matching the Maximum set in
                    ' EstablecerEnEjecucion; DoEvents lets the bar and form repaint between
                    ' clients.
                    barraProgreso.Value = indice + 1
                    Application.DoEvents()
                Next
            End Using

            ' Both grids are reloaded whether or not errors happened, so archived clients leave
            ' the candidate list and appear in the baúl.
            CargarCandidatos()
            CargarArchivo()

            If errores.Count = 0 Then
                MostrarEstado($"{archivados} cliente(s) archivados correctamente.", False)
            Else
                ' Only the first error is shown, as "client name: message"; the other messages are
                ' not displayed.
                MostrarEstado($"{archivados} archivados, {errores.Count} con error. Primero: {errores(0)}", True)
            End If
        Catch ex As Exception
            MostrarEstado("Error al archivar: " & ex.Message, True)
        Finally
            EstablecerEnEjecucion(False, 0)
        End Try
    End Sub

    ''' <summary>
    ''' The search text is passed to ArchivoClientes.Consultar as typed. If the result has an
    ''' adeudo_final column, it gets the "C2" format, currency with two decimals.
    ''' </summary>
    Private Sub CargarArchivo()
        Try
            dgvArchivo.DataSource = ArchivoClientes.Consultar(txtBuscarArchivo.Text)
            If dgvArchivo.Columns.Contains("adeudo_final") Then
                dgvArchivo.Columns("adeudo_final").DefaultCellStyle.Format = "C2"
            End If
        Catch ex As Exception
            MostrarEstado("No se pudo consultar el baúl: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the payment and report history of the newly selected archived folio; with no row or a
    ''' null folio it returns and leaves the previous details showing.
    ''' </summary>
    Private Sub dgvArchivo_SelectionChanged(sender As Object, e As EventArgs)
        If dgvArchivo.CurrentRow Is Nothing Then Return
        Dim rowView = TryCast(dgvArchivo.CurrentRow.DataBoundItem, DataRowView)
        If rowView Is Nothing OrElse rowView.Row.IsNull("folio") Then Return
        Dim folio = Convert.ToInt32(rowView.Row("folio"))
        Try
            dgvPagosArchivo.DataSource = ArchivoClientes.PagosDelFolio(folio)
            dgvReportesArchivo.DataSource = ArchivoClientes.ReportesDelFolio(folio)
            ' Headers are renamed only for columns the query actually returned, so a missing
            ' column is skipped instead of throwing.
            With dgvReportesArchivo
                If .Columns.Contains("folio") Then .Columns("folio").HeaderText = "Reporte"
                If .Columns.Contains("fecha_alta") Then .Columns("fecha_alta").HeaderText = "Se abrió"
                If .Columns.Contains("fecha_cierre") Then .Columns("fecha_cierre").HeaderText = "Se cerró"
                If .Columns.Contains("estado") Then .Columns("estado").HeaderText = "Estado"
                If .Columns.Contains("reporta") Then .Columns("reporta").HeaderText = "Lo que reportó"
                If .Columns.Contains("ultima_nota") Then .Columns("ultima_nota").HeaderText = "Última nota"
                If .Columns.Contains("movimientos") Then .Columns("movimientos").HeaderText = "Se le hizo"
            End With
            ' Reports still "SIN ATENDER" or "EN SEGUIMIENTO" are painted rose with red text.
            ' Other reports with no movements are painted yellow; a non-numeric movimientos value
            ' fails TryParse, stays 0 and is also painted yellow.
            For Each fila As DataGridViewRow In dgvReportesArchivo.Rows
                Dim estado = Convert.ToString(fila.Cells("estado").Value)
                Dim movimientos = 0
                Integer.TryParse(Convert.ToString(fila.Cells("movimientos").Value), movimientos)
                If estado = "SIN ATENDER" OrElse estado = "EN SEGUIMIENTO" Then
                    fila.DefaultCellStyle.BackColor = System.Drawing.Color.MistyRose
                    fila.DefaultCellStyle.ForeColor = System.Drawing.Color.Firebrick
                ElseIf movimientos = 0 Then
                    fila.DefaultCellStyle.BackColor = System.Drawing.Color.LemonChiffon
                End If
            Next
            ' Refreshed last so the pending label always matches the folio whose history is now
            ' shown.
            MostrarPendienteDeBaja(folio)
        Catch ex As Exception
            MostrarEstado("No se pudo cargar el historial: " & ex.Message, True)
        End Try
    End Sub

#End Region

#Region "Reintegrar del baúl"

    ' Trae de vuelta a un cliente que se había archivado: se capturan comunidad,
    ' tipo y dirección, se reinserta en el sistema y se avisa de lo que no regresó.
    Private Sub btnReintegrar_Click(sender As Object, e As EventArgs)
        ' Reinstatement needs a selected folio that has not been reinstated before; a non-null
        ' reintegrado_como means it already has a client number, and that number is shown instead.
        If Sesion.BloqueadoPorSoloConsulta(Me, "reintegrar clientes") Then Return
        If dgvArchivo.CurrentRow Is Nothing Then
            MostrarEstado("Selecciona en la lista al cliente que vas a reintegrar.", True)
            Return
        End If
        Dim rowView = TryCast(dgvArchivo.CurrentRow.DataBoundItem, DataRowView)
        If rowView Is Nothing OrElse rowView.Row.IsNull("folio") Then Return

        Dim folio = Convert.ToInt32(rowView.Row("folio"))
        Dim nombre = Convert.ToString(rowView.Row("nombre"))
        If Not rowView.Row.IsNull("reintegrado_como") Then
            MostrarEstado($"{nombre} ya se había reintegrado como cliente {Convert.ToInt32(rowView.Row("reintegrado_como"))}.", True)
            Return
        End If

        ' The dialog supplies community, type and address for the folio. Cancelling it ends the
        ' click without touching the database, and the Using disposes it on every path.
        Using dialogo As New ReintegroDialogo(folio)
        If dialogo.ShowDialog(Me) <> DialogResult.OK Then Return

        Try
            Dim resultado As ArchivoClientes.ResultadoReintegro
            Using conexion = Datos.AbrirConexion()
                ' Uses a connection of its own. The grids reload only after it succeeds, so the
                ' folio then shows its reintegrado_como and the new client appears among the
                ' candidates.
                resultado = ArchivoClientes.Reintegrar(conexion, folio, dialogo.ComunidadId,
                                                       dialogo.TipoId, dialogo.Direccion)
            End Using
            CargarCandidatos()
            CargarArchivo()

            ' Mensaje final: se reinsertó, si se abrió reporte de instalación
            ' y qué cosas NO regresaron.
            Dim mensaje = $"{resultado.Nombre} quedó reintegrado como cliente {resultado.ClienteId}."
            ' The installation-report line appears only when FolioReporte is positive, and the
            ' "OJO" block only when Aviso is not empty.
            If resultado.FolioReporte > 0 Then
                mensaje &= vbCrLf & $"Se le abrió el reporte de instalación {resultado.FolioReporte}, con fecha de hoy."
            End If
            If resultado.Aviso <> "" Then mensaje &= vbCrLf & vbCrLf & "OJO:" & vbCrLf & resultado.Aviso
            MessageBox.Show(Me, mensaje, "Reintegrar del baúl", MessageBoxButtons.OK, MessageBoxIcon.Information)
            MostrarEstado($"{resultado.Nombre} reintegrado como cliente {resultado.ClienteId}.", False)
        Catch ex As Exception
            ' The failure is shown in both the status label and a message box so it is not missed
            ' after the dialog closes.
            MostrarEstado("No se pudo reintegrar: " & ex.Message, True)
            MessageBox.Show(Me, ex.Message, "Reintegrar del baúl", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        End Using
    End Sub

#End Region

#Region "Estado visual"

    ''' <summary>
    ''' Maximum is kept at least 1, e.g. a total of 0 still gives a range of 0–1. Turning it off
    ''' hides the bar, re-enables btnArchivar and restores the cursor; DoEvents repaints at once.
    ''' </summary>
    Private Sub EstablecerEnEjecucion(enEjecucion As Boolean, total As Integer)
        barraProgreso.Visible = enEjecucion
        If enEjecucion Then
            barraProgreso.Minimum = 0
            barraProgreso.Maximum = Math.Max(1, total)
            barraProgreso.Value = 0
        End If
        btnArchivar.Enabled = Not enEjecucion
        Cursor = If(enEjecucion, Cursors.WaitCursor, Cursors.Default)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Each call replaces the previous status text; errors are shown in red and other messages in
    ''' dark green.
    ''' </summary>
    Private Sub MostrarEstado(mensaje As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, System.Drawing.Color.Firebrick, System.Drawing.Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

#End Region

End Class
