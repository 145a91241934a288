' Lists the clients that meet the cut condition, lets the operator choose which of them to cut,
' and then cuts the chosen ones on the router. All controls are built in code from the
' constructor. Load writes the header and calls CargarMorosos, which rebuilds `tabla`; the grid
' and every button work on that table. Prórroga and the cut both end by reloading the list.
' EjecutarCorte opens one MikrotikServicio connection for the whole batch, records each result,
' and queues failed cuts in MikrotikReintentos so they can be retried later.
Imports MySql.Data.MySqlClient

Partial Public Class corteMensual

    ''' <summary>
    ''' Holds the result of the last successful load. It is used only to compute the totals and
    ''' counts shown in the summary label.
    ''' </summary>
    Private morosos As List(Of ClienteMoroso)
    ''' <summary>
    ''' Backing table of the grid, and the only source the cut reads from. Each row carries the
    ''' Cortar flag plus the hidden id and ip. It stays Nothing until a load succeeds, which is why
    ''' MarcarTodos and btnCortar_Click check it first.
    ''' </summary>
    Private tabla As DataTable

    Public Sub New()
        ' Only builds the controls. The list is not loaded until the Load event that
        ' ConstruirInterfaz wires at its end.
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        ' Loads the router settings before anything else, because Host and
        ' PeriodosVencidosParaCortar are later shown in the summary and in the confirmation
        ' message.
        MikrotikConfiguracion.Cargar(False)

        Me.Text = "Corte del periodo"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(980, 620)
        Me.MinimumSize = New Size(860, 540)

        lblEncabezado = New Label() With {
            .Location = New Point(15, 12), .Size = New Size(950, 20),
            .Font = New Font(Me.Font, FontStyle.Bold),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(lblEncabezado)

        lblResumen = New Label() With {
            .Location = New Point(15, 34), .Size = New Size(950, 34),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(lblResumen)

        dgvMorosos = New DataGridView() With {
            .Location = New Point(15, 74), .Size = New Size(950, 300),
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        ' Colors each row by its months overdue and by whether it has a router identifier.
        AddHandler dgvMorosos.CellFormatting, AddressOf dgvMorosos_CellFormatting
        Me.Controls.Add(dgvMorosos)

        btnTodos = CrearBoton("Marcar todos", 15, 384, 130, AddressOf btnTodos_Click)
        btnNinguno = CrearBoton("Desmarcar todos", 153, 384, 130, AddressOf btnNinguno_Click)
        btnProrroga = CrearBoton("Dar prórroga al del renglón...", 291, 384, 210, AddressOf btnProrroga_Click)
        btnCortar = CrearBoton("Cortar a los marcados", 700, 384, 265, AddressOf btnCortar_Click)
        btnCortar.ForeColor = Color.Firebrick

        ' CrearBoton anchors every button Top|Left, so these anchors are reset here. That makes
        ' the buttons follow the grid's bottom edge when the form is resized. The cut button stays
        ' on the right, away from the others.
        For Each boton In {btnTodos, btnNinguno, btnProrroga}
            boton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        btnCortar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right

        barraProgreso = New ProgressBar() With {
            .Location = New Point(15, 418), .Size = New Size(950, 10),
            .Style = ProgressBarStyle.Continuous, .Visible = False,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(barraProgreso)

        txtSalida = New TextBox() With {
            .Location = New Point(15, 434), .Size = New Size(950, 118),
            .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
            .Font = New Font("Consolas", 8.5F),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(txtSalida)

        lblEstado = New Label() With {
            .Location = New Point(15, 560), .Size = New Size(830, 34),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(lblEstado)

        btnCerrar = New Button() With {
            .Text = "Cerrar", .Location = New Point(865, 560), .Size = New Size(100, 30),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
            .DialogResult = DialogResult.Cancel}
        Me.Controls.Add(btnCerrar)
        ' Pressing Escape clicks Cerrar.
        Me.CancelButton = btnCerrar

        AddHandler Me.Load, AddressOf corteMensual_Load
    End Sub

    ''' <summary>
    ''' Adds the button to the form and wires its Click handler. Its Top|Left anchor is a default
    ''' that callers may replace.
    ''' </summary>
    Private Function CrearBoton(texto As String, x As Integer, y As Integer, ancho As Integer,
                                manejador As EventHandler) As Button
        Dim boton As New Button() With {
            .Text = texto, .Location = New Point(x, y), .Size = New Size(ancho, 28),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        AddHandler boton.Click, manejador
        Me.Controls.Add(boton)
        Return boton
    End Function

    ''' <summary>
    ''' When the charge day of the month falls on a weekend, the cut date differs from the charge
    ''' date and the header explains the shift. For example, a charge day that falls on a Sunday
    ''' adds a note naming "domingo" after the cut date.
    ''' </summary>
    Private Sub corteMensual_Load(sender As Object, e As EventArgs)
        Dim fechaCorte = CorteAdeudo.FechaCorteDelMes(Date.Today)
        Dim fechaCargo = CorteAdeudo.FechaCargoDelMes(Date.Today)
        Dim nota = ""
        If fechaCorte <> fechaCargo Then
            nota = $" (el día {fechaCargo:dd} cayó en {Traducir(fechaCargo.DayOfWeek)}, se recorre al lunes)"
        End If
        lblEncabezado.Text = $"Corte correspondiente al {fechaCorte:dd/MM/yyyy}{nota}"

        CargarMorosos()
    End Sub

    ''' <summary>
    ''' Only Saturday and Sunday are translated. Any other day returns the enum name, and the note
    ''' in Load is built only when the two dates differ.
    ''' </summary>
    Private Function Traducir(dia As DayOfWeek) As String
        Select Case dia
            Case DayOfWeek.Saturday
                Return "sábado"
            Case DayOfWeek.Sunday
                Return "domingo"
            Case Else
                Return dia.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Uses a single connection to ensure the schema, fetch the clients to cut, and count those
    ''' left out by an active prórroga. Any failure is reported in the status label instead of being
    ''' raised, and the previous table stays bound.
    ''' </summary>
    Private Sub CargarMorosos()
        Try
            Dim conProrroga As Integer
            Using conn = Datos.AbrirConexion()
                MikrotikEsquema.Asegurar(conn, False)
                morosos = CorteAdeudo.ObtenerMorosos(conn, Nothing)
                conProrroga = CorteAdeudo.ConProrroga(conn, Nothing)
            End Using

            ' A new table is built on every call. Checkmarks the user changed are lost whenever
            ' the list is reloaded after a prórroga or a cut.
            tabla = New DataTable()
            tabla.Columns.Add("Cortar", GetType(Boolean))
            tabla.Columns.Add("id", GetType(Integer))
            tabla.Columns.Add("Cliente")
            tabla.Columns.Add("Comunidad")
            tabla.Columns.Add("Meses", GetType(Integer))
            tabla.Columns.Add("Adeudo", GetType(Decimal))
            tabla.Columns.Add("Desde")
            tabla.Columns.Add("Identificador")
            tabla.Columns.Add("ip")

            For Each m In morosos
                ' Every client starts marked for cutting. "Desde" is the month and year of the
                ' oldest unpaid charge.
                tabla.Rows.Add(True, m.ClienteId, m.Nombre, m.Comunidad,
                               m.PeriodosVencidos, m.Adeudo, m.CargoMasViejo.ToString("MMM yyyy"),
                               m.Identificador, m.Ip)
            Next

            dgvMorosos.DataSource = tabla
            ' id and ip are hidden but kept, because btnProrroga_Click and EjecutarCorte read them
            ' from the row.
            If dgvMorosos.Columns.Contains("id") Then dgvMorosos.Columns("id").Visible = False
            If dgvMorosos.Columns.Contains("ip") Then dgvMorosos.Columns("ip").Visible = False
            If dgvMorosos.Columns.Contains("Cortar") Then dgvMorosos.Columns("Cortar").FillWeight = 40
            If dgvMorosos.Columns.Contains("Meses") Then dgvMorosos.Columns("Meses").FillWeight = 45
            If dgvMorosos.Columns.Contains("Adeudo") Then dgvMorosos.Columns("Adeudo").DefaultCellStyle.Format = "C2"

            ' Only the checkbox column can be edited. The other columns are information only.
            For Each columna As DataGridViewColumn In dgvMorosos.Columns
                columna.ReadOnly = columna.Name <> "Cortar"
            Next

            ' Must run after the rows are added. Rows without an identifier cannot be cut from
            ' here, so their default mark is removed.
            DesmarcarSinIdentificador()

            ' For example, three clients owing 500, 300 and 200 give a total of 1,000. If one of
            ' them has a blank identifier, the summary's second line shows the warning instead of
            ' the note about day 4.
            Dim totalAdeudo = morosos.Sum(Function(m) m.Adeudo)
            Dim sinIdentificador = Enumerable.Count(morosos, Function(m) String.IsNullOrWhiteSpace(m.Identificador))
            Dim notaProrroga = If(conProrroga > 0,
                $" {conProrroga} más quedaron fuera por prórroga vigente (Red › Prórrogas de pago).", "")

            lblResumen.Text =
                $"{morosos.Count} cliente(s) con {MikrotikConfiguracion.PeriodosVencidosParaCortar} o más periodo(s) vencido(s). " &
                $"Adeudo total: {totalAdeudo:C2}.{notaProrroga}" & vbCrLf &
                If(sinIdentificador > 0,
                    $"AVISO: {sinIdentificador} no tienen identificador de router capturado y no se pueden cortar desde aquí.",
                    "No se cuenta el cargo generado este día 4, que cubre el mes siguiente.")

            MostrarEstado(If(morosos.Count = 0,
                "Nadie cumple la condición de corte. No hay nada que hacer.",
                "Revisa la lista y desmarca a quien no quieras cortar."), False)

            ' Cutting is offered only when the list is not empty.
            btnCortar.Enabled = morosos.Count > 0

        Catch ex As Exception
            MostrarEstado("No se pudo calcular el corte: " & ex.Message, True)
        End Try
    End Sub

    Private Sub DesmarcarSinIdentificador()
        For Each fila As DataRow In tabla.Rows
            If String.IsNullOrWhiteSpace(Convert.ToString(fila("Identificador"))) Then
                fila("Cortar") = False
            End If
        Next
    End Sub

    Private Sub dgvMorosos_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Skips header cells and any index past the current rows.
        If e.RowIndex < 0 OrElse e.RowIndex >= dgvMorosos.Rows.Count Then Return

        Dim vista = TryCast(dgvMorosos.Rows(e.RowIndex).DataBoundItem, DataRowView)
        ' The Meses check lets the handler do nothing until a table with the expected columns is
        ' bound.
        If vista Is Nothing OrElse Not vista.Row.Table.Columns.Contains("Meses") Then Return

        ' Clients without an identifier are greyed out to match their removed mark. Otherwise 3 or
        ' more months gets a red background, exactly 2 gets a light orange one, and 1 keeps the
        ' default style.
        If String.IsNullOrWhiteSpace(Convert.ToString(vista.Row("Identificador"))) Then
            e.CellStyle.ForeColor = Color.Gray
        Else
            Dim meses = Convert.ToInt32(vista.Row("Meses"))
            If meses >= 3 Then
                e.CellStyle.BackColor = Color.MistyRose
                e.CellStyle.ForeColor = Color.Firebrick
            ElseIf meses = 2 Then
                e.CellStyle.BackColor = Color.PapayaWhip
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prórroga sobre el renglón seleccionado en la lista, que es donde el
    ''' encargado ve a cada cliente.
    ''' </summary>
    Private Sub btnProrroga_Click(sender As Object, e As EventArgs)
        ' Read-only sessions stop here, before any change is made.
        If Sesion.BloqueadoPorSoloConsulta(Me, "otorgar prórrogas") Then Return

        ' Commits any cell still being edited before the current row is read.
        dgvMorosos.EndEdit()
        If dgvMorosos.CurrentRow Is Nothing Then
            MostrarEstado("Párate en el renglón del cliente al que le vas a dar la prórroga.", True)
            Return
        End If

        Dim vista = TryCast(dgvMorosos.CurrentRow.DataBoundItem, DataRowView)
        If vista Is Nothing Then Return

        Dim clienteId = Convert.ToInt32(vista.Row("id"))
        Dim nombre = Convert.ToString(vista.Row("Cliente"))

        ' On OK the list is reloaded so the client drops out of the cut list, and the message is
        ' written after the reload so CargarMorosos does not overwrite it. Vence is read while the
        ' dialog is still alive inside the Using.
        Using dialogo As New prorrogaDialogo(clienteId, nombre)
            If dialogo.ShowDialog(Me) = DialogResult.OK Then
                CargarMorosos()
                MostrarEstado($"{nombre} sale del corte: queda protegido hasta el {dialogo.Vence:dd/MM/yyyy}.", False)
            End If
        End Using
    End Sub

    Private Sub btnTodos_Click(sender As Object, e As EventArgs)
        MarcarTodos(True)
    End Sub

    Private Sub btnNinguno_Click(sender As Object, e As EventArgs)
        MarcarTodos(False)
    End Sub

    ''' <summary>
    ''' EndEdit runs first so that a checkbox still being edited does not override the bulk change.
    ''' Marking skips rows without an identifier, while unmarking clears every row.
    ''' </summary>
    Private Sub MarcarTodos(valor As Boolean)
        dgvMorosos.EndEdit()
        If tabla Is Nothing Then Return
        For Each fila As DataRow In tabla.Rows
            If valor AndAlso String.IsNullOrWhiteSpace(Convert.ToString(fila("Identificador"))) Then Continue For
            fila("Cortar") = valor
        Next
    End Sub

    Private Sub btnCortar_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "aplicar el corte") Then Return
        If tabla Is Nothing Then
            MostrarEstado("No hay clientes marcados.", True)
            Return
        End If
        ' Commits the last click on a checkbox so it is counted in the selection.
        dgvMorosos.EndEdit()

        ' The identifier is checked again here, because the user can re-tick a row without one by
        ' hand.
        Dim seleccionados = tabla.Rows.Cast(Of DataRow)().
            Where(Function(f) Not f.IsNull("Cortar") AndAlso Convert.ToBoolean(f("Cortar")) AndAlso
                               Not String.IsNullOrWhiteSpace(Convert.ToString(f("Identificador")))).ToList()

        If seleccionados.Count = 0 Then
            MostrarEstado("No hay clientes marcados.", True)
            Return
        End If

        Dim pregunta = $"Se va a CORTAR el servicio a {seleccionados.Count} cliente(s) en el router {MikrotikConfiguracion.Host}." & vbCrLf & vbCrLf &
                       "Se quedan sin internet de inmediato. ¿Continuar?"

        ' The default button is No, so pressing Enter cancels the cut.
        If MessageBox.Show(Me, pregunta, "Confirmar corte del periodo",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        EjecutarCorte(seleccionados)
    End Sub

    Private Sub EjecutarCorte(seleccionados As List(Of DataRow))
        ' The buttons are disabled before any router call. DoEvents inside the loop processes user
        ' clicks, and without this a second cut could start while the first is running.
        EstablecerEnEjecucion(True, seleccionados.Count)

        Dim exitosos = 0
        Dim fallidos = 0

        Try
            Using servicio As New MikrotikServicio()
                Dim resultado = servicio.Conectar()
                ' If the router connection fails, nobody is cut. Every selected client is queued
                ' as pending, and Finally still restores the form.
                If Not resultado.Exito Then
                    Escribir(resultado.Mensaje)
                    EncolarTodos(seleccionados, resultado.Mensaje)
                    MostrarEstado(resultado.Mensaje &
                        $" Los {seleccionados.Count} corte(s) quedaron pendientes; se reintentan al iniciar el sistema.", True)
                    Return
                End If

                ' One database connection is shared by the audit log and the retry queue for every
                ' client in the loop.
                Using conn = Datos.AbrirConexion()
                    For i = 0 To seleccionados.Count - 1
                        Dim fila = seleccionados(i)
                        Dim identificador = Convert.ToString(fila("Identificador"))
                        Dim nombre = Convert.ToString(fila("Cliente"))
                        Dim clienteId = Convert.ToInt32(fila("id"))

                        Dim res = ServicioCliente.Cortar(servicio, clienteId, identificador, Convert.ToString(fila("ip")))
                        If res.Exito Then exitosos += 1 Else fallidos += 1

                        Escribir($"{If(res.Exito, "OK  ", "FALLA")} {nombre} ({identificador}) — {res.Mensaje}")

                        ' Every attempt is logged, whether it succeeded or failed. A success
                        ' clears any pending CORTE retry for that client; a failure adds one.
                        MikrotikEsquema.Registrar(conn, clienteId, "CORTE_PERIODO", identificador, nombre, res)
                        If res.Exito Then
                            MikrotikReintentos.Resolver(conn, clienteId, "CORTE", res.Mensaje)
                        Else
                            MikrotikReintentos.Encolar(conn, clienteId, "CORTE", identificador, nombre, res.Mensaje)
                        End If

                        ' For example, with 5 selected clients the bar reaches its Maximum of 5
                        ' after the last one. DoEvents repaints the form between router calls,
                        ' since the loop runs on the UI thread.
                        barraProgreso.Value = i + 1
                        Application.DoEvents()
                    Next
                End Using
            End Using

            Dim notaFallidos = If(fallidos > 0,
                " Los que fallaron quedaron pendientes y se reintentan al iniciar el sistema.", "")
            ' The list is reloaded first: CargarMorosos writes its own status line, which would hide
            ' the result of the cut.
            CargarMorosos()
            MostrarEstado(
                $"Corte terminado: {exitosos} cortado(s), {fallidos} con error.{notaFallidos}", fallidos > 0)
        Catch ex As Exception
            MostrarEstado("Error durante el corte: " & ex.Message, True)
        Finally
            ' Runs on success, on error and on the early return, so the buttons and cursor are
            ' always restored.
            EstablecerEnEjecucion(False, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection. A failure here is only written to the output box, so the caller
    ''' can still show its status message.
    ''' </summary>
    Private Sub EncolarTodos(seleccionados As List(Of DataRow), motivo As String)
        Try
            Using conn = Datos.AbrirConexion()
                For Each fila In seleccionados
                    MikrotikReintentos.Encolar(conn,
                        Convert.ToInt32(fila("id")), "CORTE",
                        Convert.ToString(fila("Identificador")),
                        Convert.ToString(fila("Cliente")), motivo)
                Next
            End Using
        Catch ex As Exception
            Escribir("AVISO: no se pudieron anotar los cortes pendientes: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Blank messages are ignored. Each line gets a timestamp, and the box scrolls to the newest
    ''' line.
    ''' </summary>
    Private Sub Escribir(texto As String)
        If String.IsNullOrWhiteSpace(texto) Then Return
        txtSalida.AppendText($"[{Date.Now:HH:mm:ss}] {texto.TrimEnd()}" & vbCrLf)
        txtSalida.SelectionStart = txtSalida.TextLength
        txtSalida.ScrollToCaret()
    End Sub

    Private Sub EstablecerEnEjecucion(enEjecucion As Boolean, total As Integer)
        barraProgreso.Visible = enEjecucion
        If enEjecucion Then
            barraProgreso.Minimum = 0
            ' The maximum is at least 1 so the bar's range is never empty.
            barraProgreso.Maximum = Math.Max(1, total)
            barraProgreso.Value = 0
        End If
        For Each boton In {btnCortar, btnTodos, btnNinguno, btnProrroga}
            boton.Enabled = Not enEjecucion
        Next
        Me.Cursor = If(enEjecucion, Cursors.WaitCursor, Cursors.Default)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Errors are shown in red and progress in green. Each call replaces the previous message.
    ''' </summary>
    Private Sub MostrarEstado(mensaje As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

End Class
