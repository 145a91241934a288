' Lets the operator pick an active customer, usually one with overdue charges, and grant a payment
' extension that keeps them out of the overdue cutoff, or cancel one that is still running. The
' first tab loads every customer once into a table, and the search box and checkbox filter it in
' memory. Each selection change asks the Prorrogas helper how many extension days remain this
' period and whether one is already running, and that answer decides whether the grant button is
' enabled. After a grant or a cancellation, both tabs reload so the lists and highlights match the
' database.
Imports MySql.Data.MySqlClient

''' <summary>
''' Prórrogas de pago: se elige a un cliente con adeudo y se le aplaza el corte por adeudo hasta
''' la fecha que el operador acuerde con él. El tope de días por periodo lo da
''' <see cref="Prorrogas.DiasMaximos"/>.
''' </summary>
Partial Class prorrogaPago
    ''' <summary>
    ''' Full result of the customer query, kept between reloads. Filtrar never queries the database
    ''' again; it only lays a filtered DataView over this table.
    ''' </summary>
    Private tablaClientes As DataTable
    ''' <summary>
    ''' When true, Filtrar does nothing. This guards against filter events that fire while the grid
    ''' is being rebuilt.
    ''' </summary>
    Private cargando As Boolean = False
    ''' <summary>
    ''' Id of the customer in the current grid row, or 0 when there is none or the lookup failed.
    ''' btnOtorgar_Click does nothing on 0.
    ''' </summary>
    Private clienteSeleccionado As Integer = 0
    ''' <summary>
    ''' Extension days still available to the selected customer this period. Zero or less disables
    ''' the grant button.
    ''' </summary>
    Private diasDisponibles As Integer = 0

    Public Sub New()
        ConstruirInterfaz()
    End Sub

    ''' <summary>
    ''' Builds the whole form in code: a tab control with two pages and a status label along the
    ''' bottom. Data is loaded in Load, after the MDI parent is set, not in the constructor.
    ''' </summary>
    Private Sub ConstruirInterfaz()
        Me.Text = "Prórrogas de pago"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(980, 620)
        Me.MinimumSize = New Size(880, 540)

        pestanas = New TabControl() With {
            .Location = New Point(12, 12),
            .Size = New Size(956, 560),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Me.Controls.Add(pestanas)

        pestanas.TabPages.Add(ConstruirPestanaOtorgar())
        pestanas.TabPages.Add(ConstruirPestanaVigentes())

        lblEstado = New Label() With {
            .Location = New Point(12, 578),
            .Size = New Size(956, 34),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Me.Controls.Add(lblEstado)

        ' Both lists load here, so a database failure shows up in the status label instead of
        ' stopping the form from being created.
        AddHandler Me.Load, Sub()
                                Me.MdiParent = MDIParent1
                                CargarClientes()
                                CargarVigentes()
                            End Sub
    End Sub

#Region "Pestaña: otorgar prórroga"

    Private Function ConstruirPestanaOtorgar() As TabPage
        Dim pagina = Sesion.NuevaPestana(pestanas, "Otorgar prórroga")

        ' The day cap is read once, when the tab is built. If the setting changes while the form
        ' is open, this text stays stale until the form is reopened.
        Dim lblRegla As New Label() With {
            .Text = "Mientras la prórroga esté corriendo, el corte por adeudo deja al cliente " &
                    "en paz. El tope son " & CStr(Prorrogas.DiasMaximos()) & " día(s) por periodo y " &
                    "se cambia en Red › Configuración del router.",
            .Location = New Point(12, 8), .Size = New Size(920, 18),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pagina.Controls.Add(lblRegla)

        pagina.Controls.Add(New Label() With {
            .Text = "Buscar:", .Location = New Point(12, 36), .Size = New Size(55, 20)
        })
        txtBuscar = New TextBox() With {.Location = New Point(68, 33), .Size = New Size(250, 24)}
        AddHandler txtBuscar.TextChanged, Sub() Filtrar()
        pagina.Controls.Add(txtBuscar)

        ' Starts checked, so on opening the list shows only customers with at least one overdue
        ' month.
        chkSoloAdeudo = New CheckBox() With {
            .Text = "Sólo los que traen adeudo",
            .Location = New Point(332, 35), .Size = New Size(200, 22),
            .Checked = True
        }
        AddHandler chkSoloAdeudo.CheckedChanged, Sub() Filtrar()
        pagina.Controls.Add(chkSoloAdeudo)

        Dim btnActualizar As New Button() With {
            .Text = "Actualizar", .Location = New Point(822, 32), .Size = New Size(110, 26),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        AddHandler btnActualizar.Click, Sub() CargarClientes()
        pagina.Controls.Add(btnActualizar)

        dgvClientes = New DataGridView() With {
            .Location = New Point(12, 64), .Size = New Size(920, 300),
            .ReadOnly = True, .AllowUserToAddRows = False, .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        AddHandler dgvClientes.SelectionChanged, AddressOf dgvClientes_SelectionChanged
        AddHandler dgvClientes.CellFormatting, AddressOf dgvClientes_CellFormatting
        pagina.Controls.Add(dgvClientes)

        lblSeleccion = New Label() With {
            .Location = New Point(12, 372), .Size = New Size(920, 34),
            .Font = New Font(Me.Font, FontStyle.Bold),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pagina.Controls.Add(lblSeleccion)

        btnOtorgar = New Button() With {
            .Text = "Otorgar prórroga...", .Location = New Point(762, 411), .Size = New Size(170, 28),
            .Enabled = False,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        AddHandler btnOtorgar.Click, AddressOf btnOtorgar_Click
        pagina.Controls.Add(btnOtorgar)

        Return pagina
    End Function

    ''' <summary>
    ''' Reloads the customer table and rebinds the grid through Filtrar. Debt counts only unpaid
    ''' charges dated before this period's charge date, so the current month's charge does not count
    ''' yet. Example: a customer owing two earlier months plus the current one shows meses = 2.
    ''' prorroga_hasta is the latest extension that is not cancelled and ends today or later, and it
    ''' is NULL otherwise. Inactive customers and the excluded customer type are left out. The rows
    ''' are sorted by most months owed first.
    ''' </summary>
    Private Sub CargarClientes()
        Try
            Using conn = Datos.AbrirConexion()
                ' The schema check runs before the query so the extension table exists before it
                ' is joined.
                MikrotikEsquema.Asegurar(conn, False)
                tablaClientes = Datos.Consultar(conn,
                    "SELECT c.id, c.nombre AS cliente, COALESCE(com.descripcion,'') AS comunidad," & vbLf &
                    "                            COALESCE(d.periodos, 0) AS meses, COALESCE(d.adeudo, 0) AS adeudo," & vbLf &
                    "                            pr.vence AS prorroga_hasta" & vbLf &
                    "                       FROM cliente c" & vbLf &
                    "                       LEFT JOIN comunidad com ON com.id = c.id_comunidad" & vbLf &
                    "                       LEFT JOIN (SELECT p.cliente_id, COUNT(*) AS periodos, SUM(p.cantidad) AS adeudo" & vbLf &
                    "                                    FROM pagos p" & vbLf &
                    "                                   WHERE p.fecha_pago IS NULL AND p.fecha_cargo < @cargoDelPeriodo" & vbLf &
                    "                                   GROUP BY p.cliente_id) d ON d.cliente_id = c.id" & vbLf &
                    "                       LEFT JOIN (SELECT cliente_id, MAX(vence) AS vence" & vbLf &
                    "                                    FROM prorroga_pago" & vbLf &
                    "                                   WHERE cancelada = 0 AND vence >= @hoy" & vbLf &
                    "                                   GROUP BY cliente_id) pr ON pr.cliente_id = c.id" & vbLf &
                    "                      WHERE c.estatus = 1" & vbLf &
                    "                        AND COALESCE(c.id_tiposcliente, 0) NOT IN" & vbLf &
                    "                 (SELECT id FROM tiposcliente WHERE UPPER(TRIM(descripcion)) = 'TRONKAL')" & vbLf &
                    "                      ORDER BY meses DESC, c.nombre",
                    Datos.Parametros("@cargoDelPeriodo", CorteAdeudo.FechaCargoDelMes(Date.Today),
                                     "@hoy", Date.Today))
            End Using

            ' The old error message is cleared only after the query succeeds. On failure the grid
            ' keeps its previous data.
            MostrarEstado("", False)
            dgvClientes.DataSource = tablaClientes
            Filtrar()
        Catch ex As Exception
            MostrarEstado("No se pudo cargar la lista de clientes: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after every rebind, because assigning a new DataView regenerates the grid columns and
    ''' drops the headers and formats. Each column is checked with Contains first, so a missing
    ''' column is skipped instead of throwing.
    ''' </summary>
    Private Sub FormatearColumnas()
        If dgvClientes.Columns.Contains("id") Then dgvClientes.Columns("id").Visible = False
        Encabezado("cliente", "Cliente")
        Encabezado("comunidad", "Comunidad")
        Encabezado("meses", "Meses que debe")
        Encabezado("adeudo", "Adeudo")
        Encabezado("prorroga_hasta", "Prórroga hasta")
        If dgvClientes.Columns.Contains("adeudo") Then _
            dgvClientes.Columns("adeudo").DefaultCellStyle.Format = "C2"
        If dgvClientes.Columns.Contains("prorroga_hasta") Then _
            dgvClientes.Columns("prorroga_hasta").DefaultCellStyle.Format = "dd/MM/yyyy"
        If dgvClientes.Columns.Contains("meses") Then dgvClientes.Columns("meses").FillWeight = 60
    End Sub

    Private Sub Encabezado(columna As String, texto As String)
        If dgvClientes.Columns.Contains(columna) Then dgvClientes.Columns(columna).HeaderText = texto
    End Sub

    ''' <summary>
    ''' Joins the active conditions with AND into a RowFilter. With no conditions the filter is an
    ''' empty string and every row is shown. The search looks at both the customer name and the
    ''' community, as a substring match in either one.
    ''' </summary>
    Private Sub Filtrar()
        If cargando OrElse tablaClientes Is Nothing Then Return

        Dim cond As New List(Of String)
        If chkSoloAdeudo.Checked Then cond.Add("meses > 0")

        Dim buscar = txtBuscar.Text.Trim()
        If buscar <> "" Then
            Dim t = Escapar(buscar)
            cond.Add("(cliente LIKE '%" & t & "%' OR comunidad LIKE '%" & t & "%')")
        End If

        ' Each call binds a new view, which can move the current row, so the selection description
        ' is rebuilt right after.
        dgvClientes.DataSource = New DataView(tablaClientes) With {.RowFilter = String.Join(" AND ", cond)}
        FormatearColumnas()
        DescribirSeleccion()
    End Sub

    ''' <summary>
    ''' Escapes user text for a DataView LIKE expression. Brackets are handled first so the brackets
    ''' added for % and * are not escaped again. Quotes are doubled for the string literal. Example:
    ''' 50%'s becomes 50[%]''s.
    ''' </summary>
    Private Function Escapar(valor As String) As String
        Return valor.Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]").Replace("'", "''")
    End Function

    Private Sub dgvClientes_SelectionChanged(sender As Object, e As EventArgs)
        DescribirSeleccion()
    End Sub

    ''' <summary>
    ''' Paints green every cell of a row whose customer already has an extension running. The index
    ''' check skips header cells and events that arrive for rows outside the current grid.
    ''' </summary>
    Private Sub dgvClientes_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= dgvClientes.Rows.Count Then Return
        Dim fila = TryCast(dgvClientes.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If fila Is Nothing OrElse Not fila.Row.Table.Columns.Contains("prorroga_hasta") Then Return
        If fila.Row.IsNull("prorroga_hasta") Then Return
        e.CellStyle.BackColor = Color.Honeydew
        e.CellStyle.ForeColor = Color.DarkGreen
    End Sub

    ''' <summary>
    ''' The stored id and day count are reset first, so a failed lookup or an empty selection can
    ''' never leave the previous customer's values in place for the grant button. Every selection
    ''' change opens its own connection to ask the Prorrogas helper.
    ''' </summary>
    Private Sub DescribirSeleccion()
        clienteSeleccionado = 0
        diasDisponibles = 0

        Dim fila = If(dgvClientes.CurrentRow Is Nothing, Nothing, TryCast(dgvClientes.CurrentRow.DataBoundItem, DataRowView))
        If fila Is Nothing Then
            lblSeleccion.Text = "Selecciona un cliente de la lista."
            lblSeleccion.ForeColor = Color.DimGray
            btnOtorgar.Enabled = False
            Return
        End If

        clienteSeleccionado = Convert.ToInt32(fila.Row("id"))
        Dim nombre = Convert.ToString(fila.Row("cliente"))
        Dim meses = Convert.ToInt32(fila.Row("meses"))
        Dim vigente As Date? = Nothing

        Try
            Using conn = Datos.AbrirConexion()
                ' Both queries pass Nothing as the last argument, the same way CargarVigentes
                ' calls Prorrogas.Vigentes.
                diasDisponibles = Prorrogas.DiasDisponibles(conn, clienteSeleccionado, Nothing)
                vigente = Prorrogas.VigenteHasta(conn, clienteSeleccionado, Nothing)
            End Using
        Catch ex As Exception
            MostrarEstado("No se pudo revisar la prórroga del cliente: " & ex.Message, True)
            lblSeleccion.Text = nombre & " — no se pudo revisar su prórroga."
            lblSeleccion.ForeColor = Color.Firebrick
            btnOtorgar.Enabled = False
            Return
        End Try

        ' Example: meses = 3 gives "debe 3 mes(es)". A running extension adds its end date to the
        ' same line.
        Dim estadoAdeudo = If(meses = 0, "sin adeudo vencido", "debe " & meses & " mes(es)")
        Dim estadoProrroga = If(vigente.HasValue, " Ya trae prórroga hasta el " & vigente.Value.ToString("dd/MM/yyyy") & ".", "")

        ' Only the remaining day count decides whether a grant is allowed. A customer with no debt
        ' can still receive one if days remain.
        If diasDisponibles <= 0 Then
            lblSeleccion.Text = nombre & " — " & estadoAdeudo & "." & estadoProrroga & vbCrLf &
                "Ya agotó los " & Prorrogas.DiasMaximos() & " día(s) de prórroga de este periodo: " &
                "no se le puede dar más."
            lblSeleccion.ForeColor = Color.Firebrick
            btnOtorgar.Enabled = False
        Else
            lblSeleccion.Text = nombre & " — " & estadoAdeudo & "." & estadoProrroga & vbCrLf &
                "Le quedan " & diasDisponibles & " día(s) de prórroga en este periodo."
            lblSeleccion.ForeColor = Color.DarkGreen
            btnOtorgar.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The read-only check runs before anything else. The dialog gets the customer id and name.
    ''' Nothing changes here unless it returns OK.
    ''' </summary>
    Private Sub btnOtorgar_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "otorgar prórrogas") Then Return
        If clienteSeleccionado = 0 Then Return

        Dim nombre = NombreSeleccionado()
        Using dialogo As New prorrogaDialogo(clienteSeleccionado, nombre)
            If dialogo.ShowDialog(Me) <> DialogResult.OK Then Return

            ' Both tabs reload so the new end date shows in the customer grid and in the list of
            ' running extensions. The reload also recomputes the selected customer's remaining
            ' days.
            CargarClientes()
            CargarVigentes()
            ' The confirmation uses the end date from the dialog itself, not a value read back
            ' from the database.
            MostrarEstado(String.Format("{0} queda protegido del corte hasta el {1:dd/MM/yyyy}.",
                nombre, dialogo.Vence), False)
        End Using
    End Sub

    ''' <summary>
    ''' Falls back to a generic phrase when no row is current, so the dialog and messages always get
    ''' some text.
    ''' </summary>
    Private Function NombreSeleccionado() As String
        Dim fila = If(dgvClientes.CurrentRow Is Nothing, Nothing, TryCast(dgvClientes.CurrentRow.DataBoundItem, DataRowView))
        If fila Is Nothing Then Return "el cliente"
        Return Convert.ToString(fila.Row("cliente"))
    End Function

#End Region

#Region "Pestaña: prórrogas vigentes"

    Private Function ConstruirPestanaVigentes() As TabPage
        Dim pagina = Sesion.NuevaPestana(pestanas, "Prórrogas vigentes")

        pagina.Controls.Add(New Label() With {
            .Text = "Los clientes que hoy están protegidos del corte. Al vencer desaparecen solos " &
                    "de esta lista y vuelven a entrar al corte.",
            .Location = New Point(12, 8), .Size = New Size(920, 18),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })

        Dim btnActualizar As New Button() With {
            .Text = "Actualizar", .Location = New Point(822, 30), .Size = New Size(110, 26),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        AddHandler btnActualizar.Click, Sub() CargarVigentes()
        pagina.Controls.Add(btnActualizar)

        lblResumenVigentes = New Label() With {
            .Location = New Point(12, 34), .Size = New Size(800, 20),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pagina.Controls.Add(lblResumenVigentes)

        dgvVigentes = New DataGridView() With {
            .Location = New Point(12, 62), .Size = New Size(920, 400),
            .ReadOnly = True, .AllowUserToAddRows = False, .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pagina.Controls.Add(dgvVigentes)

        btnCancelar = New Button() With {
            .Text = "Cancelar la prórroga marcada", .Location = New Point(12, 472), .Size = New Size(230, 28),
            .ForeColor = Color.Firebrick,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        AddHandler btnCancelar.Click, AddressOf btnCancelar_Click
        pagina.Controls.Add(btnCancelar)

        Return pagina
    End Function

    ''' <summary>
    ''' Loads the running extensions from the Prorrogas helper and relabels its columns. The id
    ''' columns are hidden, but they must stay in the data because btnCancelar_Click reads id from
    ''' the selected row.
    ''' </summary>
    Private Sub CargarVigentes()
        Try
            Dim tabla As DataTable
            Using conn = Datos.AbrirConexion()
                MikrotikEsquema.Asegurar(conn, False)
                tabla = Prorrogas.Vigentes(conn, Nothing)
            End Using

            dgvVigentes.DataSource = tabla

            Dim encabezados As (String, String)() = {
                ("cliente", "Cliente"), ("comunidad", "Comunidad"), ("dias", "Días"),
                ("fecha_otorga", "Se otorgó"), ("vence", "Vence"), ("le_quedan", "Le quedan"),
                ("motivo", "Motivo"), ("usuario", "La otorgó")}
            For Each par In encabezados
                If dgvVigentes.Columns.Contains(par.Item1) Then dgvVigentes.Columns(par.Item1).HeaderText = par.Item2
            Next
            For Each columna In {"id", "cliente_id"}
                If dgvVigentes.Columns.Contains(columna) Then dgvVigentes.Columns(columna).Visible = False
            Next
            If dgvVigentes.Columns.Contains("fecha_otorga") Then _
                dgvVigentes.Columns("fecha_otorga").DefaultCellStyle.Format = "dd/MM/yyyy"
            If dgvVigentes.Columns.Contains("vence") Then _
                dgvVigentes.Columns("vence").DefaultCellStyle.Format = "dd/MM/yyyy"
            If dgvVigentes.Columns.Contains("dias") Then dgvVigentes.Columns("dias").FillWeight = 40
            If dgvVigentes.Columns.Contains("le_quedan") Then dgvVigentes.Columns("le_quedan").FillWeight = 50

            lblResumenVigentes.Text = tabla.Rows.Count & " cliente(s) con prórroga corriendo hoy."
            ' Cancel is enabled only when there is at least one row, so an empty list leaves
            ' nothing to act on.
            btnCancelar.Enabled = tabla.Rows.Count > 0
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar las prórrogas vigentes: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels the extension in the selected row by its own id, not by customer id. The
    ''' confirmation defaults to No, so pressing Enter does not cancel by accident. Its text warns
    ''' that the days already granted still count against the period cap.
    ''' </summary>
    Private Sub btnCancelar_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "cancelar prórrogas") Then Return
        If dgvVigentes.CurrentRow Is Nothing Then Return
        Dim fila = TryCast(dgvVigentes.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing Then Return

        Dim idProrroga = Convert.ToInt32(fila.Row("id"))
        Dim nombre = Convert.ToString(fila.Row("cliente"))

        If MessageBox.Show(Me, "Se va a cancelar la prórroga de " & nombre & "." & vbCrLf & vbCrLf &
                "Vuelve a entrar al corte por adeudo desde este momento. Los días que se le " &
                "habían dado NO se le devuelven al tope del periodo: la promesa ya se hizo. " &
                "¿Continuar?",
                "Cancelar prórroga", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Try
            Using conn = Datos.AbrirConexion()
                Prorrogas.Cancelar(conn, idProrroga)
            End Using

            ' Both tabs reload: the customer loses their green highlight and prorroga_hasta, and
            ' the running list drops the row.
            CargarVigentes()
            CargarClientes()
            MostrarEstado("Se canceló la prórroga de " & nombre & ".", False)
        Catch ex As Exception
            MostrarEstado("No se pudo cancelar: " & ex.Message, True)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' A single status line for the whole form. Errors show in red, success in green, and an empty
    ''' message clears it.
    ''' </summary>
    Private Sub MostrarEstado(mensaje As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub
End Class
