' A Windows Forms window for keeping the catalog of service plans and checking clients against it.
' One tab edits plans, and the other lists clients whose charge or speed does not match a plan.
' Selecting a row in the catalog grid fills the edit fields and sets planSeleccionado, which
' Guardar and Eliminar then act on. The review tab keeps the last fetched table in fueraDePlan and
' filters it in memory with a DataView, so ticking a checkbox never goes back to the database.
' Only Actualizar, Guardar and Asignar fetch it again. Every outcome and error is written to one
' shared status label below both tabs.
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

Public Class planes
    Inherits Form

    Private pestanas As TabControl
    Private dgvPlanes As DataGridView
    Private dgvFuera As DataGridView
    Private chkSoloProblemas As CheckBox
    Private chkIncluirTronkales As CheckBox
    Private lblResumen As Label
    Private lblEstado As Label

    ' Formulario del plan.
    Private txtNombre As TextBox
    Private txtTarifa As TextBox
    Private txtSubida As TextBox
    Private txtBajada As TextBox
    Private chkActivo As CheckBox

    ''' <summary>
    ''' Id of the plan loaded in the edit fields. btnNuevo and a successful delete reset it to 0,
    ''' and Guardar passes it unchanged to CatalogoPlanes.Guardar, so 0 marks a plan still to be
    ''' created.
    ''' </summary>
    Private planSeleccionado As Integer = 0
    ''' <summary>
    ''' Last table returned by CatalogoPlanes.ClientesFueraDePlan. It stays Nothing until the first
    ''' successful load, which is why Considerados and FiltrarRevision check it before use. A failed
    ''' reload leaves the previous table in place.
    ''' </summary>
    Private fueraDePlan As DataTable

    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Text = "Planes de servicio"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(940, 600)
        MinimumSize = New Size(860, 520)

        ' The TabControl has to exist before the two tab builders run, because both pass it to
        ' Sesion.NuevaPestana.
        pestanas = New TabControl With {
            .Location = New Point(12, 12),
            .Size = New Size(916, 540),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(pestanas)
        pestanas.TabPages.Add(ConstruirPestanaCatalogo())
        pestanas.TabPages.Add(ConstruirPestanaRevision())

        ' Etiqueta compartida: muestra el resultado de cada acción y
        ' queda visible aunque cambie de pestaña.
        lblEstado = New Label With {
            .Location = New Point(12, 558),
            .Size = New Size(916, 34),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblEstado)

        ' Data is loaded on Load rather than in the constructor, so building the controls never
        ' touches the database.
        AddHandler Load, AddressOf CargarTodo
    End Sub

#Region "Pestañas"

    Private Function ConstruirPestanaCatalogo() As TabPage
        Dim pestana = Sesion.NuevaPestana(pestanas, "Planes")

        dgvPlanes = New DataGridView With {
            .Location = New Point(12, 12),
            .Size = New Size(880, 300),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        AddHandler dgvPlanes.SelectionChanged, AddressOf dgvPlanes_SelectionChanged
        pestana.Controls.Add(dgvPlanes)

        ' --- Formulario del plan ---
        ' La velocidad en planes de internet se escribe como en RouterOS:
        ' "1M" para un mega, "512k" para medio, "15M" para quince.
        Dim yF As Integer = 326

        pestana.Controls.Add(New Label With {.Text = "Nombre:", .Location = New Point(12, yF + 4), .Size = New Size(60, 20), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left})
        txtNombre = New TextBox With {.Location = New Point(76, yF), .Size = New Size(180, 24), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        pestana.Controls.Add(txtNombre)

        pestana.Controls.Add(New Label With {.Text = "Tarifa $:", .Location = New Point(268, yF + 4), .Size = New Size(60, 20), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left})
        txtTarifa = New TextBox With {.Location = New Point(330, yF), .Size = New Size(80, 24), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        pestana.Controls.Add(txtTarifa)

        pestana.Controls.Add(New Label With {.Text = "Subida:", .Location = New Point(422, yF + 4), .Size = New Size(55, 20), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left})
        txtSubida = New TextBox With {.Location = New Point(478, yF), .Size = New Size(60, 24), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        pestana.Controls.Add(txtSubida)

        pestana.Controls.Add(New Label With {.Text = "Bajada:", .Location = New Point(548, yF + 4), .Size = New Size(55, 20), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left})
        txtBajada = New TextBox With {.Location = New Point(604, yF), .Size = New Size(60, 24), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        pestana.Controls.Add(txtBajada)

        chkActivo = New CheckBox With {.Text = "Activo", .Location = New Point(676, yF + 2), .Size = New Size(70, 22), .Checked = True, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        pestana.Controls.Add(chkActivo)

        pestana.Controls.Add(New Label With {
            .Text = "La velocidad se escribe como en RouterOS (1M, 512k). Subida y bajada por separado: el plan de $350 es 5 Mb de bajada y 1 Mb de subida.",
            .Location = New Point(12, yF + 32),
            .Size = New Size(880, 20),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        })

        ' Botones: abajo del formulario, igualmente movibles.
        CrearBoton(pestana, "Nuevo", 12, yF + 58, 100, AddressOf btnNuevo_Click)
        CrearBoton(pestana, "Guardar", 120, yF + 58, 110, AddressOf btnGuardar_Click)
        ' CrearBoton returns the button, which lets the delete button get its warning colour in
        ' the same statement.
        CrearBoton(pestana, "Eliminar", 238, yF + 58, 110, AddressOf btnEliminar_Click).ForeColor = Color.Firebrick

        Return pestana
    End Function

    Private Function ConstruirPestanaRevision() As TabPage
        Dim pestana = Sesion.NuevaPestana(pestanas, "Clientes fuera de plan")

        chkSoloProblemas = New CheckBox With {
            .Text = "Mostrar sólo los que no cuadran",
            .Location = New Point(12, 12),
            .Size = New Size(230, 22),
            .Checked = True
        }
        AddHandler chkSoloProblemas.CheckedChanged, AddressOf FiltrarRevision
        pestana.Controls.Add(chkSoloProblemas)

        chkIncluirTronkales = New CheckBox With {
            .Text = "Incluir tronkales (no se les cobra)",
            .Location = New Point(560, 12),
            .Size = New Size(240, 22),
            .Checked = False
        }
        AddHandler chkIncluirTronkales.CheckedChanged, AddressOf FiltrarRevision
        pestana.Controls.Add(chkIncluirTronkales)

        ' CrearBoton anchors to the bottom by default. These two buttons sit above the grid, so
        ' they are re-anchored to the top to stay in line with the checkboxes.
        CrearBoton(pestana, "Asignar plan por tarifa", 250, 8, 180, AddressOf btnAsignar_Click).Anchor = AnchorStyles.Top Or AnchorStyles.Left
        CrearBoton(pestana, "Actualizar", 438, 8, 110, AddressOf btnActualizar_Click).Anchor = AnchorStyles.Top Or AnchorStyles.Left

        lblResumen = New Label With {
            .Location = New Point(12, 42),
            .Size = New Size(880, 20),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pestana.Controls.Add(lblResumen)

        dgvFuera = New DataGridView With {
            .Location = New Point(12, 68),
            .Size = New Size(880, 414),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        AddHandler dgvFuera.CellFormatting, AddressOf dgvFuera_CellFormatting
        pestana.Controls.Add(dgvFuera)

        Return pestana
    End Function

    ''' <summary>
    ''' Creates a button 28 pixels high, wires the handler to Click, adds it to the container and
    ''' returns it so the caller can adjust it further.
    ''' </summary>
    Private Function CrearBoton(contenedor As Control, texto As String, x As Integer, y As Integer,
                                ancho As Integer, manejador As EventHandler) As Button
        Dim boton = New Button With {
            .Text = texto,
            .Location = New Point(x, y),
            .Size = New Size(ancho, 28),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        AddHandler boton.Click, manejador
        contenedor.Controls.Add(boton)
        Return boton
    End Function

#End Region

#Region "Catálogo"

    Private Sub CargarPlanes()
        Try
            ' The columns are generated from whatever the query returns. Each adjustment first
            ' checks Contains, so a missing column is skipped instead of throwing.
            dgvPlanes.DataSource = CatalogoPlanes.Obtener(False)

            If dgvPlanes.Columns.Contains("id") Then dgvPlanes.Columns("id").Visible = False
            If dgvPlanes.Columns.Contains("tarifa") Then dgvPlanes.Columns("tarifa").DefaultCellStyle.Format = "C2"
            If dgvPlanes.Columns.Contains("velocidad_subida") Then dgvPlanes.Columns("velocidad_subida").HeaderText = "Subida"
            If dgvPlanes.Columns.Contains("velocidad_bajada") Then dgvPlanes.Columns("velocidad_bajada").HeaderText = "Bajada"

            MostrarEstado("Catálogo de planes cargado.", False)
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los planes: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected row into the edit fields. When there is no current row or the row is not
    ''' a DataRowView, it leaves the fields and planSeleccionado as they were.
    ''' </summary>
    Private Sub dgvPlanes_SelectionChanged(sender As Object, e As EventArgs)
        If dgvPlanes.CurrentRow Is Nothing Then Exit Sub
        Dim fila = TryCast(dgvPlanes.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing Then Exit Sub

        planSeleccionado = Convert.ToInt32(fila.Row("id"))
        txtNombre.Text = Convert.ToString(fila.Row("nombre"))
        ' The "0.##" format drops trailing zeros, so 350.00 shows as "350" and 12.50 as "12.5".
        ' The text still parses back through Decimal.TryParse in Guardar under the same culture.
        txtTarifa.Text = Convert.ToDecimal(fila.Row("tarifa")).ToString("0.##")
        txtSubida.Text = Convert.ToString(fila.Row("velocidad_subida"))
        txtBajada.Text = Convert.ToString(fila.Row("velocidad_bajada"))
        chkActivo.Checked = Convert.ToBoolean(fila.Row("activo"))
    End Sub

    Private Sub btnNuevo_Click(sender As Object, e As EventArgs)
        planSeleccionado = 0
        txtNombre.Clear()
        txtTarifa.Clear()
        txtSubida.Clear()
        txtBajada.Clear()
        chkActivo.Checked = True
        txtNombre.Focus()
        MostrarEstado("Captura el plan nuevo y presiona Guardar.", False)
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs)
        ' The read-only check runs before any validation. When it blocks the action, nothing is
        ' validated or saved.
        If Sesion.BloqueadoPorSoloConsulta(Me, "cambiar los planes") Then Exit Sub

        If String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MostrarEstado("El plan necesita nombre.", True)
            Exit Sub
        End If
        Dim tarifa As Decimal
        ' Zero is accepted and negative values are rejected. Parsing uses the current culture's
        ' decimal separator.
        If Not Decimal.TryParse(txtTarifa.Text.Trim(), tarifa) OrElse tarifa < 0 Then
            MostrarEstado("La tarifa debe ser un número válido.", True)
            Exit Sub
        End If
        If Not EsVelocidad(txtSubida.Text) OrElse Not EsVelocidad(txtBajada.Text) Then
            MostrarEstado("Las velocidades van en formato RouterOS: 512k, 1M, 15M.", True)
            Exit Sub
        End If

        Try
            CatalogoPlanes.Guardar(planSeleccionado, txtNombre.Text.Trim(), tarifa,
                                   txtSubida.Text.Trim(), txtBajada.Text.Trim(), chkActivo.Checked, "")
            ' Both lists are reloaded, because a changed tarifa or speed can change which clients
            ' match a plan.
            CargarPlanes()
            CargarRevision()
            MostrarEstado("Plan guardado.", False)
        Catch ex As Exception
            MostrarEstado("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

    Private Function EsVelocidad(valor As String) As Boolean
        ' Accepts digits, an optional fraction with a dot, and at most one unit letter k, M or G
        ' in either case. "512k", "1.5M" and "10" pass; "1 M", "1Mb", "M" and a blank field fail,
        ' so both speeds are required.
        Return Regex.IsMatch(valor.Trim(), "^\d+(\.\d+)?[kKmMgG]?$")
    End Function

    Private Sub btnEliminar_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "eliminar planes") Then Exit Sub

        If planSeleccionado = 0 Then
            MostrarEstado("Selecciona un plan de la lista.", True)
            Exit Sub
        End If

        ' The name in the question comes from txtNombre and may have been edited since the row was
        ' selected. The plan that gets deleted is always the one whose id is in planSeleccionado.
        Dim pregunta = MessageBox.Show(Me, $"¿Eliminar el plan '{txtNombre.Text}'?",
                                       "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If pregunta <> DialogResult.Yes Then Exit Sub

        Try
            ' Eliminar returns the message shown to the user. The review tab is not reloaded here.
            Dim resultado = CatalogoPlanes.Eliminar(planSeleccionado)
            planSeleccionado = 0
            CargarPlanes()
            MostrarEstado(resultado, False)
        Catch ex As Exception
            MostrarEstado("No se pudo eliminar: " & ex.Message, True)
        End Try
    End Sub

#End Region

#Region "Clientes fuera de plan"

    Private Sub btnActualizar_Click(sender As Object, e As EventArgs)
        CargarRevision()
    End Sub

    Private Sub btnAsignar_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "asignar planes") Then Exit Sub

        ' The count comes from the cached table and respects the tronkal checkbox. It can
        ' therefore differ from what AsignarPorTarifa actually assigns, and that real figure is
        ' what the status label reports afterwards.
        Dim candidatos = Contar("Sin plan asignado")
        If candidatos = 0 Then
            MostrarEstado("No hay clientes cuya tarifa coincida con un plan y estén sin asignar.", False)
            Exit Sub
        End If

        Dim pregunta = MessageBox.Show(Me,
            $"{candidatos} cliente(s) cobran justo lo que dice un plan pero no lo tienen asignado." & vbCrLf & vbCrLf &
            "Se les va a poner ese plan. No se les cambia ni la tarifa ni la velocidad: eso se revisa después con esta misma lista. ¿Continuar?",
            "Asignar plan por tarifa", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If pregunta <> DialogResult.Yes Then Exit Sub

        Try
            Dim asignados = CatalogoPlanes.AsignarPorTarifa()
            ' The table is fetched again so that the newly assigned clients move to their new
            ' estado.
            CargarRevision()
            MostrarEstado($"{asignados} cliente(s) quedaron con su plan asignado.", False)
        Catch ex As Exception
            MostrarEstado("No se pudieron asignar: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' On failure, the grid keeps showing the previous filter of the old table.
    ''' </summary>
    Private Sub CargarRevision()
        Try
            fueraDePlan = CatalogoPlanes.ClientesFueraDePlan()
            FiltrarRevision()
        Catch ex As Exception
            MostrarEstado("No se pudo revisar: " & ex.Message, True)
        End Try
    End Sub

    ' Clientes que entran en la cuenta del resumen: los tronkales quedan
    ' fuera salvo que se pida incluirlos.
    Private Function Considerados() As IEnumerable(Of DataRow)
        ' With no data loaded this returns no rows, so every count is 0.
        If fueraDePlan Is Nothing Then Return Enumerable.Empty(Of DataRow)()

        Dim filas = fueraDePlan.Rows.Cast(Of DataRow)()
        ' If the query has no tronkal column there is nothing to exclude, and all rows are
        ' counted.
        If chkIncluirTronkales.Checked OrElse Not fueraDePlan.Columns.Contains("tronkal") Then Return filas
        Return filas.Where(Function(f) Convert.ToInt32(f("tronkal")) = 0)
    End Function

    ''' <summary>
    ''' Matches the estado text exactly. A status spelled differently in the query is simply counted
    ''' under none of the totals.
    ''' </summary>
    Private Function Contar(estado As String) As Integer
        Return Considerados().Count(Function(f) Convert.ToString(f("estado")) = estado)
    End Function

    ''' <summary>
    ''' The parameters are optional so the method can serve as the CheckedChanged handler for both
    ''' checkboxes and can also be called directly from CargarRevision.
    ''' </summary>
    Private Sub FiltrarRevision(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        If fueraDePlan Is Nothing Then Exit Sub

        Dim condiciones As New List(Of String)
        If chkSoloProblemas.Checked Then condiciones.Add("estado <> 'Correcto'")
        If Not chkIncluirTronkales.Checked AndAlso fueraDePlan.Columns.Contains("tronkal") Then condiciones.Add("tronkal = 0")

        ' With both default settings (only problems shown, tronkales left out), the filter is
        ' "estado <> 'Correcto' AND tronkal = 0". With the first box unticked and the second
        ' ticked, the list is empty, so the RowFilter is blank and every row is shown.
        Dim vista As New DataView(fueraDePlan) With {
            .RowFilter = String.Join(" AND ", condiciones)
        }
        dgvFuera.DataSource = vista

        ' The totals go through Considerados, which only looks at the tronkal checkbox. Correct
        ' clients are therefore counted even when "only the ones that don't match" hides them from
        ' the grid.
        Dim correctos = Contar("Correcto")
        Dim sinPlan = Contar("Sin plan asignado")
        Dim problema = Contar("Cobro distinto al plan")
        Dim noCoincide = Contar("No coincide")
        Dim sinVelocidad = Contar("Sin velocidad capturada")
        Dim fuera = Contar("Tarifa sin plan")
        lblResumen.Text = $"{correctos} correctos · {sinPlan} sin plan asignado · {problema} con cobro distinto al plan · " &
                          $"{noCoincide} con velocidad que no coincide · {sinVelocidad} sin velocidad · {fuera} con tarifa fuera de catálogo"

        ' The hiding, formats and headers are repeated on every call, because each call binds a
        ' new DataView to the grid.
        If dgvFuera.Columns.Contains("id") Then dgvFuera.Columns("id").Visible = False
        If dgvFuera.Columns.Contains("tronkal") Then dgvFuera.Columns("tronkal").Visible = False
        If dgvFuera.Columns.Contains("tarifa") Then
            dgvFuera.Columns("tarifa").DefaultCellStyle.Format = "C2"
            dgvFuera.Columns("tarifa").HeaderText = "Se le cobra"
        End If
        If dgvFuera.Columns.Contains("tarifa_del_plan") Then
            dgvFuera.Columns("tarifa_del_plan").DefaultCellStyle.Format = "C2"
            dgvFuera.Columns("tarifa_del_plan").HeaderText = "Tarifa del plan"
        End If
        If dgvFuera.Columns.Contains("plan_servicio") Then dgvFuera.Columns("plan_servicio").HeaderText = "Plan"
        If dgvFuera.Columns.Contains("velocidad_actual") Then dgvFuera.Columns("velocidad_actual").HeaderText = "Velocidad (baj/sub)"
        If dgvFuera.Columns.Contains("velocidad_del_plan") Then dgvFuera.Columns("velocidad_del_plan").HeaderText = "La del plan"
    End Sub

    Private Sub dgvFuera_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Guards against an index outside the grid's current rows before the bound item is read.
        If e.RowIndex < 0 OrElse e.RowIndex >= dgvFuera.Rows.Count Then Exit Sub
        Dim fila = TryCast(dgvFuera.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If fila Is Nothing OrElse Not fila.Row.Table.Columns.Contains("estado") Then Exit Sub

        ' Colour is chosen from the row's estado and applied to every cell that gets formatted, so
        ' the whole row is painted alike. "Correcto" and any unlisted status keep the default
        ' style.
        Select Case Convert.ToString(fila.Row("estado"))
            Case "No coincide", "Cobro distinto al plan"
                e.CellStyle.BackColor = Color.MistyRose
                e.CellStyle.ForeColor = Color.Firebrick
            Case "Sin plan asignado"
                e.CellStyle.BackColor = Color.Honeydew
            Case "Tarifa sin plan"
                e.CellStyle.BackColor = Color.PapayaWhip
            Case "Sin velocidad capturada"
                e.CellStyle.BackColor = Color.LightGoldenrodYellow
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Errors are shown in red and everything else in green. Each call replaces the previous
    ''' message.
    ''' </summary>
    Private Sub MostrarEstado(mensaje As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

    ''' <summary>
    ''' Runs on Load: it attaches the window to the MDI parent, then fills the catalog first and the
    ''' review tab after it.
    ''' </summary>
    Private Sub CargarTodo(sender As Object, e As EventArgs)
        MdiParent = MDIParent1
        CargarPlanes()
        CargarRevision()
    End Sub

End Class
