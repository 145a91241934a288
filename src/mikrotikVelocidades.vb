' Compares each active client's captured upload/download speed with the value the router holds for
' that client's IP, and lets the operator fix one selected row at a time in either direction.
' Comparar opens one router session, reads the per-IP values, queries the clients, and fills the
' shared comparacion table. Filtrar and dgv_CellFormatting then show and colour that table. The
' two action buttons read the selected row from it, write to the router or the database, and call
' Comparar again on success. EstablecerEnEjecucion locks the buttons while router or database work
' is running.
Imports MySql.Data.MySqlClient

''' <summary>
''' Compara, renglón por renglón, la velocidad de cada cliente capturada en el sistema
''' (velocidad_subida y velocidad_bajada) contra el max-limit de su cola simple en el router.
''' Así el administrador ve de un vistazo qué clientes tienen una velocidad distinta entre un
''' lado y el otro.
'''
''' Cada diferencia se corrige a mano: o se toma lo del sistema y se pone en el router, o lo del
''' router se trae al sistema. Siempre renglón por renglón, nunca masivo.
''' </summary>
Partial Public Class mikrotikVelocidades
    Inherits System.Windows.Forms.Form

    ''' <summary>Filas de la comparación, para filtrar sin volver a llamar al router.</summary>
    Private comparacion As DataTable

    ''' <summary>
    ''' All controls are built in code here. The first comparison is deferred to the Load event, so
    ''' the constructor does no router or database work.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        ' Settings are loaded before any control exists, so that later MikrotikServicio instances
        ' can use them.
        MikrotikConfiguracion.Cargar(False)

        Me.Text = "Velocidades: sistema contra router"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ClientSize = New System.Drawing.Size(960, 600)
        Me.MinimumSize = New System.Drawing.Size(860, 520)

        Me.lblEncabezado = New System.Windows.Forms.Label()
        Me.lblEncabezado.Location = New System.Drawing.Point(15, 12)
        Me.lblEncabezado.Size = New System.Drawing.Size(930, 20)
        Me.lblEncabezado.Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)
        Me.lblEncabezado.Text = "Compara velocidad_subida/velocidad_bajada del cliente contra el max-limit de su cola simple"
        Me.lblEncabezado.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Controls.Add(Me.lblEncabezado)

        ' Buttons are created through CrearBoton, which also registers the click handler and adds
        ' the button to the form.
        Me.btnComparar = CrearBoton("Comparar", 15, 38, 130, AddressOf btnComparar_Click)

        Me.chkSoloDiferencias = New System.Windows.Forms.CheckBox()
        Me.chkSoloDiferencias.Text = "Mostrar sólo los que no concuerdan"
        Me.chkSoloDiferencias.Location = New System.Drawing.Point(155, 42)
        Me.chkSoloDiferencias.Size = New System.Drawing.Size(250, 22)
        ' The box starts checked, so the first view shows only rows whose state is not
        ' "Concuerda", including both "Sin ..." states.
        Me.chkSoloDiferencias.Checked = True
        ' Filtrar takes optional sender and e parameters, so the same method works as this handler
        ' and as a plain call from Comparar.
        AddHandler Me.chkSoloDiferencias.CheckedChanged, AddressOf Me.Filtrar
        Me.Controls.Add(Me.chkSoloDiferencias)

        Me.lblResumen = New System.Windows.Forms.Label()
        Me.lblResumen.Location = New System.Drawing.Point(410, 42)
        Me.lblResumen.Size = New System.Drawing.Size(535, 20)
        Me.lblResumen.ForeColor = System.Drawing.Color.DimGray
        Me.lblResumen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Controls.Add(Me.lblResumen)

        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.dgv.Location = New System.Drawing.Point(15, 72)
        Me.dgv.Size = New System.Drawing.Size(930, 400)
        Me.dgv.ReadOnly = True
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgv.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgv.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        AddHandler Me.dgv.CellFormatting, AddressOf dgv_CellFormatting
        Me.Controls.Add(Me.dgv)

        ' La aplicación de valores va siempre por renglón.
        Me.btnAlRouter = CrearBoton("Aplicar la del sistema al router", 15, 482, 240, AddressOf Me.btnAlRouter_Click)
        Me.btnAlSistema = CrearBoton("Traer la del router al sistema", 263, 482, 240, AddressOf Me.btnAlSistema_Click)

        Me.barraProgreso = New System.Windows.Forms.ProgressBar()
        Me.barraProgreso.Location = New System.Drawing.Point(15, 516)
        Me.barraProgreso.Size = New System.Drawing.Size(930, 10)
        Me.barraProgreso.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.barraProgreso.Visible = False
        Me.barraProgreso.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Controls.Add(Me.barraProgreso)

        ' El estado queda lo bastante abajo para alojar su texto en dos renglones.
        Me.lblEstado = New System.Windows.Forms.Label()
        Me.lblEstado.Location = New System.Drawing.Point(15, 534)
        Me.lblEstado.Size = New System.Drawing.Size(930, 50)
        Me.lblEstado.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Controls.Add(Me.lblEstado)

        ' Triggers the first comparison when the form loads; after that it only runs on request or
        ' after a successful correction.
        AddHandler Me.Load, Sub() Comparar()
    End Sub

    ''' <summary>
    ''' Every button gets the same height of 28 and a bottom-left anchor, and is added to Controls
    ''' before being returned to be stored in its field.
    ''' </summary>
    Private Function CrearBoton(ByVal texto As String, ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer, ByVal manejador As System.EventHandler) As System.Windows.Forms.Button
        Dim boton As New System.Windows.Forms.Button()
        boton.Text = texto
        boton.Location = New System.Drawing.Point(x, y)
        boton.Size = New System.Drawing.Size(ancho, 28)
        boton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        AddHandler boton.Click, manejador
        Me.Controls.Add(boton)
        Return boton
    End Function

    Private Sub btnComparar_Click(ByVal sender As Object, ByVal e As EventArgs)
        Comparar()
    End Sub

#Region "La comparación"

    ''' <summary>
    ''' Rebuilds comparacion from scratch: one router read, one database query, then a state per
    ''' client decided in memory.
    ''' </summary>
    Private Sub Comparar()
        EstablecerEnEjecucion(True, 0)

        Try
            ' El router se consulta una sola vez; la comparación se arma en memoria. La conexión
            ' va acotada, así queda suelta antes de pintar.
            Dim coloresPorIp As Dictionary(Of String, String)
            ' The Using block closes the session before the grid is painted, so the connection is
            ' not held while the table is built.
            Using ssh As New MikrotikServicio()
                Dim respuesta As ResultadoMikrotik = ssh.Conectar()
                If Not respuesta.Exito Then
                    MostrarEstado(respuesta.Mensaje, True)
                    ' Leaving here still runs the Finally block, so the buttons are re-enabled
                    ' even when the connection fails.
                    Exit Sub
                End If

                coloresPorIp = ssh.ObtenerColasPorIp()
            End Using

            ' Only clients with estatus 1 and a non-empty IP are compared. COALESCE turns NULL
            ' text columns into empty strings, so the later Trim and emptiness checks never see
            ' DBNull.
            Dim clientes As DataTable = Datos.Consultar("SELECT c.id, c.nombre, COALESCE(com.descripcion,'') AS comunidad, COALESCE(c.ip,'') AS ip,
                        COALESCE(c.velocidad_subida,'') AS subida, COALESCE(c.velocidad_bajada,'') AS bajada
                 FROM cliente c
                 LEFT JOIN comunidad com ON com.id = c.id_comunidad
                 WHERE c.estatus = 1 AND c.ip IS NOT NULL AND c.ip <> ''
                 ORDER BY com.descripcion, c.nombre", Nothing)

            ' The table is replaced on each run. Every column except id is text, which lets
            ' RowFilter and the state comparisons work on plain strings.
            comparacion = New DataTable()
            comparacion.Columns.Add("id", GetType(Integer))
            comparacion.Columns.Add("Cliente")
            comparacion.Columns.Add("Comunidad")
            comparacion.Columns.Add("IP")
            comparacion.Columns.Add("Sistema")
            comparacion.Columns.Add("Router")
            comparacion.Columns.Add("Estado")

            For Each fila As DataRow In clientes.Rows
                Dim ip As String = Convert.ToString(fila("ip")).Trim()
                Dim subida As String = Convert.ToString(fila("subida")).Trim()
                Dim bajada As String = Convert.ToString(fila("bajada")).Trim()

                ' Sólo hay velocidad en el sistema si las dos dimensiones están capturadas.
                Dim sistema As String = If(subida = "" OrElse bajada = "", "", $"{subida}/{bajada}")
                ' The lookup uses the trimmed IP exactly as written, so the dictionary key must
                ' match it character for character.
                Dim router As String = If(coloresPorIp.ContainsKey(ip), coloresPorIp(ip), "")

                ' The checks run in a fixed order: a client with neither a router value nor a
                ' system speed is labelled "Sin cola en el router".
                Dim estado As String
                If router = "" Then
                    estado = "Sin cola en el router"
                ElseIf sistema = "" Then
                    estado = "Sin velocidad en el sistema"
                ElseIf Normalizar(sistema) = Normalizar(router) Then
                    estado = "Concuerda"
                Else
                    estado = "NO CONCUERDA"
                End If

                comparacion.Rows.Add(Convert.ToInt32(fila("id")), Convert.ToString(fila("nombre")), Convert.ToString(fila("comunidad")), ip, sistema, router, estado)
            Next

            ' The filter is applied before the counts, so the grid already shows the new table
            ' while the summary is computed.
            Filtrar()

            ' The counts are taken over the whole table, not the filtered view, so the summary
            ' stays the same whichever way the checkbox is set.
            Dim total As Integer = comparacion.Rows.Count
            Dim noConcuerdan As Integer = Contar("NO CONCUERDA")
            Dim sinCola As Integer = Contar("Sin cola en el router")
            Dim sinVelocidad As Integer = Contar("Sin velocidad en el sistema")

            lblResumen.Text = $"{total} clientes · {noConcuerdan} no concuerdan · {sinCola} sin cola · {sinVelocidad} sin velocidad capturada"
            ' The status is shown in the error colour only when at least one row does not match.
            MostrarEstado(If(noConcuerdan = 0, "Todas las velocidades capturadas concuerdan con el router.", $"{noConcuerdan} cliente(s) con la velocidad distinta entre el sistema y el router."), noConcuerdan > 0)
        Catch ex As Exception
            MostrarEstado("No se pudo comparar: " & ex.Message, True)
        Finally
            EstablecerEnEjecucion(False, 0)
        End Try
    End Sub

    ''' <summary>Lleva un max-limit a una forma comparable, pasando cada lado por igual a bits por
    ''' segundo, así "2M/2M" y "2000000/2000000" concuerdan.</summary>
    Private Function Normalizar(ByVal limite As String) As String
        ' A value without exactly one slash is compared as trimmed upper-case text. For example,
        ' "2m/4m" becomes "2000000/4000000".
        Dim partes() As String = limite.Split("/"c)
        If partes.Length <> 2 Then
            Return limite.Trim().ToUpperInvariant()
        End If

        Return $"{ABits(partes(0))}/{ABits(partes(1))}"
    End Function

    ''' <summary>Convierte "51M" a 51000000, "1.5k" a 1500, o un valor ya en bits a sí mismo.</summary>
    Private Function ABits(ByVal valor As String) As Long
        Dim limpio As String = valor.Trim()
        If limpio = "" Then
            Return 0
        End If

        Dim multiplicador As Long = 1
        ' Only a trailing K, M or G, in either case, is treated as a decimal suffix and stripped.
        ' Any other ending leaves the multiplier at 1.
        Select Case Char.ToUpperInvariant(limpio(limpio.Length - 1))
            Case "K"c
                multiplicador = 1000
                limpio = limpio.Substring(0, limpio.Length - 1)
            Case "M"c
                multiplicador = 1000000
                limpio = limpio.Substring(0, limpio.Length - 1)
            Case "G"c
                multiplicador = 1000000000
                limpio = limpio.Substring(0, limpio.Length - 1)
        End Select

        Dim numero As Double
        ' Invariant culture makes "1.5" parse the same on any regional setting. Text that still
        ' fails to parse becomes 0.
        If Not Double.TryParse(limpio, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, numero) Then
            Return 0
        End If

        ' For example, "1.5k" becomes 1.5 × 1000 = 1500. CLng rounds any fractional result.
        Return CLng(numero * multiplicador)
    End Function

    ''' <summary>
    ''' Returns the number of rows in comparacion with exactly the given state text, or 0 before any
    ''' comparison has built the table.
    ''' </summary>
    Private Function Contar(ByVal estado As String) As Integer
        If comparacion Is Nothing Then
            Return 0
        End If

        Return comparacion.Rows.Cast(Of DataRow)().Where(Function(f) Convert.ToString(f("Estado")) = estado).Count()
    End Function

    ''' <summary>Aplica el filtro de sólo-lo-que-no-concuerda.</summary>
    Private Sub Filtrar(Optional ByVal sender As Object = Nothing, Optional ByVal e As EventArgs = Nothing)
        ' This can be reached from the checkbox before the first comparison has finished, when
        ' there is no table yet.
        If comparacion Is Nothing Then
            Exit Sub
        End If

        ' A new DataView is used each time, so unchecking the box shows every row again with no
        ' filter.
        Dim vista As New DataView(comparacion)
        If chkSoloDiferencias.Checked Then
            vista.RowFilter = "Estado <> 'Concuerda'"
        End If

        dgv.DataSource = vista

        ' The id column stays in the data for the row actions but is hidden once the grid has
        ' generated its columns.
        If dgv.Columns.Contains("id") Then
            dgv.Columns("id").Visible = False
        End If
    End Sub

    ''' <summary>Tinturas de renglón para apreciar las diferencias de un vistazo.</summary>
    Private Sub dgv_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs)
        ' This event fires for every cell, so the whole row gets the colour of its state. The
        ' bounds check skips header cells.
        If e.RowIndex < 0 OrElse e.RowIndex >= dgv.Rows.Count Then
            Exit Sub
        End If

        ' The state is read from the bound row, not from a cell, so the colour does not depend on
        ' the column order.
        Dim vista As DataRowView = TryCast(dgv.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If vista Is Nothing OrElse Not vista.Row.Table.Columns.Contains("Estado") Then
            Exit Sub
        End If

        Select Case Convert.ToString(vista.Row("Estado"))
            Case "NO CONCUERDA"
                e.CellStyle.BackColor = System.Drawing.Color.MistyRose
                e.CellStyle.ForeColor = System.Drawing.Color.Firebrick
            Case "Sin cola en el router", "Sin velocidad en el sistema"
                e.CellStyle.BackColor = System.Drawing.Color.LightGoldenrodYellow
        End Select
    End Sub

#End Region

#Region "Acciones por renglón"

    ''' <summary>
    ''' The row behind the current grid row is found through its DataRowView, so it is the row in
    ''' comparacion even when a filter is active. Returns Nothing when no row is current.
    ''' </summary>
    Private Function FilaSeleccionada() As DataRow
        If dgv.CurrentRow Is Nothing Then
            Return Nothing
        End If

        Dim vista As DataRowView = TryCast(dgv.CurrentRow.DataBoundItem, DataRowView)
        Return If(vista Is Nothing, Nothing, vista.Row)
    End Function

    ''' <summary>Toma la velocidad capturada en el sistema y se la pone a la cola simple del renglón
    ''' seleccionado en el router.</summary>
    Private Sub btnAlRouter_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim renglon As DataRow = FilaSeleccionada()
        If renglon Is Nothing Then
            MostrarEstado("Selecciona un renglón.", True)
            Exit Sub
        End If

        Dim sistema As String = Convert.ToString(renglon("Sistema"))
        ' The Sistema column is empty only when one of the two speeds is missing. Otherwise it
        ' holds "subida/bajada", which is split below.
        If sistema = "" Then
            MostrarEstado("Ese cliente no tiene velocidad capturada en el sistema; no hay qué aplicar.", True)
            Exit Sub
        End If

        Dim partes() As String = sistema.Split("/"c)
        Dim ip As String = Convert.ToString(renglon("IP"))
        Dim cliente As String = Convert.ToString(renglon("Cliente"))
        Dim comunidad As String = Convert.ToString(renglon("Comunidad"))
        Dim idCliente As Integer = Convert.ToInt32(renglon("id"))

        ' Nothing touches the router until the user answers Yes. Any other answer leaves without
        ' locking the form.
        Dim confirmacion As DialogResult = MessageBox.Show(Me, $"Se va a poner {sistema} en la cola de {cliente} ({ip}) en el router. ¿Continuar?", "Aplicar al router", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If confirmacion <> DialogResult.Yes Then
            Exit Sub
        End If

        EstablecerEnEjecucion(True, 0)

        Try
            Dim respuesta As ResultadoMikrotik
            Using ssh As New MikrotikServicio()
                Dim apertura As ResultadoMikrotik = ssh.Conectar()
                If Not apertura.Exito Then
                    MostrarEstado(apertura.Mensaje, True)
                    Exit Sub
                End If

                ' The label passed to CambiarVelocidad is built from the community, the name and
                ' the client id, and trimmed in case the community is empty. The first part goes
                ' in as upload and the second as download.
                respuesta = ssh.CambiarVelocidad($"{comunidad} {cliente} #{idCliente}".Trim(), ip, partes(0), partes(1), True)
            End Using

            ' Se registra el ajuste para poder rastrearlo; si el registro falla, el ajuste ya
            ' quedó y no conviene interrumpirlo por la bitácora.
            Try
                ' The log entry is written with the result even when the change failed, so failed
                ' attempts are logged too.
                Using conn As MySqlConnection = Datos.AbrirConexion()
                    MikrotikEsquema.Registrar(conn, idCliente, "VELOCIDAD_AJUSTE", ip, cliente, respuesta)
                End Using
            Catch
            End Try

            ' The message comes from the router call, so the user sees its own success or error
            ' text.
            MostrarEstado(respuesta.Mensaje, Not respuesta.Exito)
            ' Comparar locks the buttons again and then releases them, and this method's Finally
            ' releases them once more.
            If respuesta.Exito Then
                ' La aplicación cambió el router, así que la tabla se vuelve a leer.
                Comparar()
            End If
        Finally
            EstablecerEnEjecucion(False, 0)
        End Try
    End Sub

    ''' <summary>Toma la velocidad que el router tiene en la cola del renglón seleccionado
    ''' y la copia al sistema.</summary>
    Private Sub btnAlSistema_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim renglon As DataRow = FilaSeleccionada()
        If renglon Is Nothing Then
            MostrarEstado("Selecciona un renglón.", True)
            Exit Sub
        End If

        ' The Router column holds the value read for that IP, in the same upload/download order
        ' that the Sistema column uses.
        Dim routerLimite As String = Convert.ToString(renglon("Router"))
        If routerLimite = "" Then
            MostrarEstado("Ese cliente no tiene cola en el router; no hay qué traer.", True)
            Exit Sub
        End If

        ' The value is saved only if it has exactly two parts; otherwise the user gets a message
        ' and nothing is written.
        Dim partes() As String = routerLimite.Split("/"c)
        If partes.Length <> 2 Then
            MostrarEstado($"El límite del router ('{routerLimite}') no tiene el formato subida/bajada.", True)
            Exit Sub
        End If

        Dim idCliente As Integer = Convert.ToInt32(renglon("id"))

        Dim confirmacion As DialogResult = MessageBox.Show(Me, $"Se va a guardar {routerLimite} como la velocidad de {Convert.ToString(renglon("Cliente"))} en el sistema. ¿Continuar?", "Traer al sistema", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If confirmacion <> DialogResult.Yes Then
            Exit Sub
        End If

        Try
            ' The router text is stored as is, so "5M/10M" saves "5M" as velocidad_subida and
            ' "10M" as velocidad_bajada, without converting them to bits.
            Datos.Ejecutar("UPDATE cliente SET velocidad_subida = @subida, velocidad_bajada = @bajada WHERE id = @id",
                Datos.Parametros("@subida", partes(0), "@bajada", partes(1), "@id", idCliente))

            MostrarEstado($"Velocidad de {Convert.ToString(renglon("Cliente"))} actualizada en el sistema a {routerLimite}.", False)
            ' Re-running the comparison reconnects to the router so the corrected row shows its
            ' new state. Comparar reports its own errors and does not throw into the Catch below.
            Comparar()
        Catch ex As Exception
            MostrarEstado("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

#End Region

#Region "Estado"

    ''' <summary>Bloquea los botones y prende la barra mientras corre una consulta al router.</summary>
    Private Sub EstablecerEnEjecucion(ByVal enEjecucion As Boolean, ByVal total As Integer)
        ' The marquee style animates without a known total, so the bar only shows that work is
        ' running.
        barraProgreso.Visible = enEjecucion
        barraProgreso.Style = If(enEjecucion, ProgressBarStyle.Marquee, ProgressBarStyle.Continuous)

        ' All three action buttons are switched together, so a second comparison or correction
        ' cannot start while one is running.
        Dim acciones() As System.Windows.Forms.Button = {btnComparar, btnAlRouter, btnAlSistema}
        For Each boton As System.Windows.Forms.Button In acciones
            boton.Enabled = Not enEjecucion
        Next

        Me.Cursor = If(enEjecucion, Cursors.WaitCursor, Cursors.Default)
        ' DoEvents lets the disabled buttons, the bar and the cursor repaint before the blocking
        ' router or database work starts on the UI thread.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Shows a message in the status label, red for errors and dark green otherwise; the new text
    ''' replaces the previous one.
    ''' </summary>
    Private Sub MostrarEstado(ByVal mensaje As String, ByVal esError As Boolean)
        lblEstado.ForeColor = If(esError, System.Drawing.Color.Firebrick, System.Drawing.Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

#End Region
End Class
