''' <summary>
''' Monitoreo en vivo: lo que el monitor de la red (un programa aparte) va
''' dejando en la base. Quién está en línea (vista_monitoreo_estado), las
''' caídas (vista_incidencia) y la historia de consumo o disponibilidad del
''' renglón elegido (PanelHistorial). Sólo lee, y se vuelve a leer solo
''' mientras está abierto.
''' </summary>
Public Class MonitoreoRed

    ' Cada cuánto se vuelve a leer lo que escribió el monitor.
    Private Const SegundosEntreLecturas As Integer = 30
    ' Si la lectura más nueva es más vieja que esto, el monitor parece detenido.
    Private Const MinutosSinLectura As Integer = 10

    ' El renglón elegido para la historia: su objetivo (monitoreo_servicio.id)
    ' y su cliente (0 si es un equipo de la red).
    Private objetivoElegido As Integer = 0
    Private clienteElegido As Integer = 0
    ''' <summary>
    ''' Used as the title above the history and inside its messages. Only Elegir assigns these three
    ''' fields, so they keep the last pick even after a reload drops that row from both lists.
    ''' </summary>
    Private nombreElegido As String = ""

    ' Mientras se vuelven a llenar las rejillas, la selección que cambia sola
    ' no cuenta como elección.
    Private recargando As Boolean = False

    ''' <summary>
    ''' Every control is built in code here. The filter handlers are attached later, in Load, so
    ''' that setting their starting values does not trigger reads.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Me.Text = "Monitoreo en vivo (en línea, incidencias y consumo)"
        Me.ClientSize = New Size(1020, 640)
        Me.StartPosition = FormStartPosition.CenterParent

        ' Lo que va en Fill se agrega antes que lo de arriba, para que el
        ' acomodo deje la franja superior completa.
        tabs = New TabControl With {.Dock = DockStyle.Fill}
        Me.Controls.Add(tabs)

        ' El ancho se fija antes de poner los controles anclados a la derecha.
        Dim arriba As New Panel With {.Dock = DockStyle.Top, .Height = 44, .Width = Me.ClientSize.Width}
        ' The status line, written by CargarEnLinea and by the error paths of both loaders. Its
        ' right anchor lets it stretch with the window.
        lblEncabezado = New Label With {
            .Location = New Point(12, 12), .Size = New Size(760, 22),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .Font = New Font(Me.Font, FontStyle.Bold)}
        arriba.Controls.Add(lblEncabezado)
        chkCortados = New CheckBox With {
            .Text = "Ver cortados", .Location = New Point(784, 12), .Size = New Size(110, 24),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        arriba.Controls.Add(chkCortados)
        Dim btnActualizar As New Button With {
            .Text = "Actualizar", .Location = New Point(902, 8), .Size = New Size(106, 30),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' Actualizar does the same full read as a timer tick.
        AddHandler btnActualizar.Click, Sub(s, e) Cargar()
        arriba.Controls.Add(btnActualizar)
        Me.Controls.Add(arriba)

        ' ---- En línea ----
        tabEnLinea = New TabPage("En línea")
        ' In this grid the column id is the monitored target itself (monitoreo_servicio.id), so
        ' Elegir takes the target from id.
        dgvEnLinea = Rejilla()
        AddHandler dgvEnLinea.SelectionChanged, Sub(s, e) Elegir(dgvEnLinea, "id")
        ' RowIndex >= 0 ignores double clicks on the header. The click has already set the chosen
        ' row, and the tab change handler added in Load draws the history.
        AddHandler dgvEnLinea.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then tabs.SelectedTab = tabHistorial
        AddHandler dgvEnLinea.CellFormatting, AddressOf PintarEstado
        ' Columns are regenerated on each binding, so hiding and renaming them has to happen after
        ' every fill.
        AddHandler dgvEnLinea.DataBindingComplete, AddressOf AcomodarEnLinea
        tabEnLinea.Controls.Add(dgvEnLinea)
        tabs.TabPages.Add(tabEnLinea)

        ' ---- Incidencias ----
        tabIncidencias = New TabPage("Incidencias")
        dgvIncidencias = Rejilla()
        ' Here id is the incident's own id, so the target comes from objetivo_id instead. Picking
        ' an incident therefore shows the same history as picking its device in En línea.
        AddHandler dgvIncidencias.SelectionChanged, Sub(s, e) Elegir(dgvIncidencias, "objetivo_id")
        AddHandler dgvIncidencias.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then tabs.SelectedTab = tabHistorial
        AddHandler dgvIncidencias.DataBindingComplete, AddressOf AcomodarIncidencias
        tabIncidencias.Controls.Add(dgvIncidencias)
        Dim franjaInc As New Panel With {.Dock = DockStyle.Top, .Height = 34}
        franjaInc.Controls.Add(New Label With {.Text = "Mostrar:", .Location = New Point(6, 9), .Size = New Size(56, 20)})
        cboPeriodo = New ComboBox With {.Location = New Point(64, 6), .Size = New Size(260, 24),
                                        .DropDownStyle = ComboBoxStyle.DropDownList}
        cboPeriodo.Items.AddRange({"Abiertas y de las últimas 24 horas", "Abiertas y de los últimos 7 días", "Abiertas y de los últimos 30 días"})
        ' Index 1 is the 7-day option, which is also the value CargarIncidencias falls back to for
        ' any index other than 0 or 2.
        cboPeriodo.SelectedIndex = 1
        franjaInc.Controls.Add(cboPeriodo)
        ' The strip is added after the grid, following the same docking rule as the top strip: the
        ' Fill grid keeps whatever space the Top strip leaves.
        tabIncidencias.Controls.Add(franjaInc)
        tabs.TabPages.Add(tabIncidencias)

        ' ---- Consumo / Historial ----
        tabHistorial = New TabPage("Consumo / Historial")
        panelHistoria = New PanelHistorial With {.Dock = DockStyle.Fill}
        tabHistorial.Controls.Add(panelHistoria)
        ' The tab follows the same order: the Fill panel first, then the Bottom summary, then the
        ' Top strip, so the chart gets the space left between them.
        lblResumen = New Label With {.Dock = DockStyle.Bottom, .Height = 40, .Padding = New Padding(6, 4, 6, 4)}
        tabHistorial.Controls.Add(lblResumen)
        Dim franjaHist As New Panel With {.Dock = DockStyle.Top, .Height = 34, .Width = Me.ClientSize.Width}
        rbConsumo = New RadioButton With {.Text = "Consumo", .Location = New Point(6, 6), .Size = New Size(90, 24), .Checked = True}
        rbDisponibilidad = New RadioButton With {.Text = "Disponibilidad", .Location = New Point(100, 6), .Size = New Size(120, 24)}
        cboRango = New ComboBox With {.Location = New Point(226, 6), .Size = New Size(160, 24),
                                      .DropDownStyle = ComboBoxStyle.DropDownList}
        ' En el orden de RangoConsumo (Dia, Semana, Mes).
        cboRango.Items.AddRange({"Últimas 24 horas", "Últimos 7 días", "Últimos 30 días"})
        ' MostrarHistoria casts this index straight to RangoConsumo, so index 0 has to be Dia and
        ' the items must stay in enum order.
        cboRango.SelectedIndex = 0
        lblHistoria = New Label With {.Location = New Point(400, 9), .Size = New Size(600, 20),
                                      .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                                      .Font = New Font(Me.Font, FontStyle.Bold)}
        franjaHist.Controls.AddRange({rbConsumo, rbDisponibilidad, cboRango, lblHistoria})
        tabHistorial.Controls.Add(franjaHist)
        tabs.TabPages.Add(tabHistorial)

        ' The timer is created stopped and started only in Load, after the first read. 30 × 1000
        ' gives one read every 30000 ms. As a Windows Forms timer it ticks on the window's thread,
        ' so each read runs there.
        reloj = New System.Windows.Forms.Timer With {.Interval = SegundosEntreLecturas * 1000}
    End Sub

    ''' <summary>
    ''' Full-row, single selection lets Elegir treat the selected current row as the one pick.
    ''' Read-only with no add row means every row is bound to a DataRowView.
    ''' </summary>
    Private Function Rejilla() As DataGridView
        Return New DataGridView With {
            .Dock = DockStyle.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    End Function

    Private Sub MonitoreoRed_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set before the handler exists, so the starting value does not trigger FiltrarCortados.
        chkCortados.Checked = ArrancaConCortados()
        ' Los manejadores van después de fijar los valores de arranque, para
        ' que la primera lectura sea una sola.
        AddHandler chkCortados.CheckedChanged, Sub(s, a) FiltrarCortados()
        AddHandler cboPeriodo.SelectedIndexChanged, Sub(s, a) CargarIncidencias()
        AddHandler rbConsumo.CheckedChanged, Sub(s, a) If rbConsumo.Checked Then MostrarHistoria()
        AddHandler rbDisponibilidad.CheckedChanged, Sub(s, a) If rbDisponibilidad.Checked Then MostrarHistoria()
        AddHandler cboRango.SelectedIndexChanged, Sub(s, a) MostrarHistoria()
        ' The history is drawn only while its tab is visible. Switching to the tab draws it for
        ' the current pick.
        AddHandler tabs.SelectedIndexChanged, Sub(s, a) If tabs.SelectedTab Is tabHistorial Then MostrarHistoria()

        ' The first read happens now; the next comes one interval later, from reloj_Tick.
        Cargar()
        reloj.Start()
    End Sub

    Private Sub MonitoreoRed_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The timer is stopped and disposed so that no tick reads into controls of a closed
        ' window.
        reloj.Stop()
        reloj.Dispose()
    End Sub

    Private Sub reloj_Tick(sender As Object, e As EventArgs) Handles reloj.Tick
        Cargar()
    End Sub

    ''' <summary>
    ''' Los primeros días después del corte (MikrotikConfiguracion.DiasVerCortados)
    ''' el monitoreo arranca mostrando también a los cortados.
    ''' </summary>
    Private Function ArrancaConCortados() As Boolean
        Try
            ' The configuration is reloaded before the cut date is computed. Any failure here just
            ' starts with cut clients hidden. Example: with DiasVerCortados = 3 and a cut date on
            ' the 5th, the 5th, 6th and 7th give 0, 1 and 2 days, so the window starts showing cut
            ' clients. The 8th gives 3, so they start hidden. Any day before the cut gives a
            ' negative count, so they also start hidden.
            MikrotikConfiguracion.Cargar(False)
            Dim dias = (Date.Today - CorteAdeudo.FechaCorteDelMes(Date.Today)).TotalDays
            Return dias >= 0 AndAlso dias < MikrotikConfiguracion.DiasVerCortados
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both lists are read on every call. The history is reread only when its tab is on screen,
    ''' which avoids a query for a hidden chart.
    ''' </summary>
    Private Sub Cargar()
        CargarEnLinea()
        CargarIncidencias()
        If tabs.SelectedTab Is tabHistorial Then MostrarHistoria()
    End Sub

#Region "En línea"
    Private Sub CargarEnLinea()
        Try
            ' Se usa el reloj de la base, el mismo con que escribe el monitor.
            Dim tabla = Datos.Consultar(
                "SELECT id, cliente_id, nombre AS Nombre, comunidad AS Comunidad, ip AS IP, " &
                "       CASE WHEN servicio = 'CORTADO' THEN 'CORTADO' " &
                "            WHEN estado = 'CAIDO' THEN 'CAÍDO' " &
                "            ELSE 'EN LÍNEA' END AS Estado, " &
                "       caido_desde, TIMESTAMPDIFF(MINUTE, caido_desde, NOW()) AS minutos_caido, " &
                "       ping_ms, ultima_lectura, TIMESTAMPDIFF(SECOND, ultima_lectura, NOW()) AS hace_seg " &
                "  FROM vista_monitoreo_estado " &
                " ORDER BY (servicio <> 'CORTADO' AND estado = 'CAIDO') DESC, caido_desde, comunidad, nombre", Nothing)

            tabla.Columns.Add("Caído", GetType(String))
            Dim enLinea = 0, caidos = 0, cortados = 0
            ' Long.MaxValue means no reading was found. The loop keeps the smallest hace_seg,
            ' which is the freshest reading of any row, hidden cut rows included.
            Dim haceMenos As Long = Long.MaxValue
            For Each r As DataRow In tabla.Rows
                ' The query's CASE checks servicio first, so a cut client that is also down is
                ' counted as CORTADO, not as CAÍDO.
                Select Case Convert.ToString(r("Estado"))
                    Case "CAÍDO"
                        caidos += 1
                        ' Caído is filled only for down rows that have a start time; every other
                        ' row leaves it empty.
                        If Not IsDBNull(r("minutos_caido")) Then r("Caído") = PanelHistorial.Duracion(Convert.ToDouble(r("minutos_caido")))
                    Case "CORTADO"
                        cortados += 1
                    Case Else
                        enLinea += 1
                End Select
                If Not IsDBNull(r("hace_seg")) Then haceMenos = Math.Min(haceMenos, Convert.ToInt64(r("hace_seg")))
            Next

            ' El filtro va antes de llenar, para que el renglón elegido se
            ' recupere sobre lo que sí se ve.
            tabla.DefaultView.RowFilter = FiltroCortados()
            Llenar(dgvEnLinea, tabla, "id")

            ' The tab title shows how many are down, so an outage is visible from the other tabs.
            tabEnLinea.Text = If(caidos > 0, $"En línea ({caidos} caído(s))", "En línea")
            Dim texto = $"{enLinea} en línea · {caidos} caído(s) · {cortados} cortado(s)"
            ' Example with MinutosSinLectura = 10: a limit of 600 s. A freshest reading 45 s old
            ' shows the time since then, while 700 s shows the warning. No rows at all shows the
            ' empty message instead of counts. Math.Max keeps the shown age from going negative.
            If tabla.Rows.Count = 0 Then
                texto = "El monitor todavía no ha escrito nada."
            ElseIf haceMenos = Long.MaxValue OrElse haceMenos > MinutosSinLectura * 60 Then
                texto &= "   ·   ¡Sin lecturas recientes! El monitor parece detenido."
            Else
                texto &= $"   ·   última lectura hace {PanelHistorial.Duracion(Math.Max(0, haceMenos) / 60.0)}"
            End If
            lblEncabezado.Text = texto
            lblEncabezado.ForeColor = If(caidos > 0, Color.DarkRed, SystemColors.ControlText)
        Catch ex As Exception
            ' Con el reloj corriendo, un aviso en ventana saldría cada lectura.
            lblEncabezado.Text = "No se pudo leer el monitoreo: " & ex.Message
            lblEncabezado.ForeColor = Color.DarkRed
        End Try
    End Sub

    ''' <summary>
    ''' Only the view filter changes; nothing is queried again. Refiltering rebuilds the rows, so
    ''' recargando keeps the resulting selection changes from counting as a pick. The previous pick
    ''' stays in the fields even when its row is now hidden.
    ''' </summary>
    Private Sub FiltrarCortados()
        Dim tabla = TryCast(dgvEnLinea.DataSource, DataTable)
        If tabla Is Nothing Then Exit Sub
        recargando = True
        Try
            tabla.DefaultView.RowFilter = FiltroCortados()
        Finally
            recargando = False
        End Try
    End Sub

    ' Las columnas de la rejilla que no está a la vista se crean hasta que se
    ' muestra: se acomodan cada vez que termina de llenarse.
    Private Sub AcomodarEnLinea(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        ' The hidden columns stay in the data because Elegir reads id and cliente_id, and the
        ' loaders already used the minute and second values.
        With dgvEnLinea
            For Each oculta In {"id", "cliente_id", "minutos_caido", "hace_seg"}
                If .Columns.Contains(oculta) Then .Columns(oculta).Visible = False
            Next
            ' Caído is the last column added to the DataTable, so without this it would show at
            ' the far right instead of beside Estado.
            If .Columns.Contains("Caído") AndAlso .Columns.Contains("Estado") Then .Columns("Caído").DisplayIndex = .Columns("Estado").DisplayIndex + 1
            If .Columns.Contains("caido_desde") Then .Columns("caido_desde").HeaderText = "Caído desde"
            If .Columns.Contains("ping_ms") Then .Columns("ping_ms").HeaderText = "Ping (ms)"
            If .Columns.Contains("ultima_lectura") Then .Columns("ultima_lectura").HeaderText = "Última lectura"
        End With
    End Sub

    Private Function FiltroCortados() As String
        ' An empty filter shows every row. Otherwise the filter hides the rows whose query-built
        ' Estado is CORTADO.
        Return If(chkCortados.Checked, "", "Estado <> 'CORTADO'")
    End Function

    Private Sub PintarEstado(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Negative column indexes are header cells. Only the Estado column is colored.
        If e.ColumnIndex < 0 OrElse dgvEnLinea.Columns(e.ColumnIndex).Name <> "Estado" Then Exit Sub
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
    End Sub
#End Region

#Region "Incidencias"
    Private Sub CargarIncidencias()
        Try
            ' Index 0 gives 1 day, 2 gives 30, and 1 or no selection (-1) gives 7. Open incidents
            ' are included whatever their age.
            Dim dias = If(cboPeriodo.SelectedIndex = 0, 1, If(cboPeriodo.SelectedIndex = 2, 30, 7))
            ' Las abiertas van siempre, arriba; luego las más recientes.
            Dim tabla = Datos.Consultar(
                "SELECT id, objetivo_id, cliente_id, nombre AS Nombre, comunidad AS Comunidad, ip AS IP, " &
                "       inicio AS Inicio, fin AS Fin, parpadeo, detalle AS Detalle, " &
                "       TIMESTAMPDIFF(SECOND, inicio, COALESCE(fin, NOW())) AS segundos " &
                "  FROM vista_incidencia " &
                " WHERE fin IS NULL OR inicio >= NOW() - INTERVAL @dias DAY " &
                " ORDER BY (fin IS NULL) DESC, inicio DESC",
                Datos.Parametros("@dias", dias))

            tabla.Columns.Add("Duración", GetType(String))
            Dim abiertas = 0
            For Each r As DataRow In tabla.Rows
                ' segundos runs up to now for open incidents, and is divided by 60 because
                ' Duracion takes minutes, as in CargarEnLinea. Example: 5400 s becomes 90.0
                ' minutes.
                Dim dur = If(IsDBNull(r("segundos")), "", PanelHistorial.Duracion(Convert.ToDouble(r("segundos")) / 60.0))
                If IsDBNull(r("Fin")) Then
                    abiertas += 1
                    r("Duración") = "sigue caído · " & dur
                ElseIf Convert.ToInt32(r("parpadeo")) = 1 Then
                    r("Duración") = dur & " (parpadeo)"
                Else
                    r("Duración") = dur
                End If
            Next

            Llenar(dgvIncidencias, tabla, "id")
            ' While any incident is open the title counts open ones; otherwise it counts every row
            ' in the chosen period.
            tabIncidencias.Text = If(abiertas > 0, $"Incidencias ({abiertas} abierta(s))", $"Incidencias ({tabla.Rows.Count})")
        Catch ex As Exception
            ' Cargar runs this after CargarEnLinea, so this message replaces that status line
            ' until the next successful read.
            tabIncidencias.Text = "Incidencias (sin leer)"
            lblEncabezado.Text = "No se pudieron leer las incidencias: " & ex.Message
            lblEncabezado.ForeColor = Color.DarkRed
        End Try
    End Sub
    Private Sub AcomodarIncidencias(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        With dgvIncidencias
            For Each oculta In {"id", "objetivo_id", "cliente_id", "parpadeo", "segundos"}
                If .Columns.Contains(oculta) Then .Columns(oculta).Visible = False
            Next
            ' Duración, added last to the DataTable, is moved next to Fin, which it describes.
            If .Columns.Contains("Duración") AndAlso .Columns.Contains("Fin") Then .Columns("Duración").DisplayIndex = .Columns("Fin").DisplayIndex + 1
        End With
    End Sub
#End Region

#Region "Rejillas"
    ''' <summary>
    ''' Cambia los datos de la rejilla sin perder el renglón elegido ni dónde
    ''' iba la lista: cada lectura del reloj vuelve a llenarla.
    ''' </summary>
    Private Sub Llenar(rejilla As DataGridView, tabla As DataTable, columnaId As String)
        ' The id and the scroll position are taken from the old rows before the new table replaces
        ' them.
        Dim idAntes As Object = Nothing
        If rejilla.CurrentRow IsNot Nothing AndAlso rejilla.Columns.Contains(columnaId) Then idAntes = rejilla.CurrentRow.Cells(columnaId).Value
        Dim primera = rejilla.FirstDisplayedScrollingRowIndex

        recargando = True
        Try
            ' Binding a new table moves the current row to the first one and raises
            ' SelectionChanged. recargando stops Elegir from switching the history to that first
            ' row.
            rejilla.DataSource = tabla
            rejilla.ClearSelection()
            ' The search matches by the id value, so the same record is found even if it moved to
            ' another position. Only rows left visible by the filter are searched.
            If idAntes IsNot Nothing AndAlso Not IsDBNull(idAntes) Then
                For Each fila As DataGridViewRow In rejilla.Rows
                    If Object.Equals(fila.Cells(columnaId).Value, idAntes) Then
                        rejilla.CurrentCell = fila.Cells(rejilla.Columns(columnaId).Index)
                        fila.Selected = True
                        Exit For
                    End If
                Next
            End If
            ' The scroll position is restored only when that index still exists in the new,
            ' possibly shorter, list.
            If primera >= 0 AndAlso primera < rejilla.Rows.Count Then rejilla.FirstDisplayedScrollingRowIndex = primera
        Catch
            ' Si el renglón de antes ya no se puede mostrar, la lista queda sin elegir.
        Finally
            recargando = False
        End Try
    End Sub

    ''' <summary>El renglón elegido en cualquiera de las dos listas es el de la historia.</summary>
    Private Sub Elegir(rejilla As DataGridView, columnaObjetivo As String)
        ' After ClearSelection the grid can still have a current row that is not selected. That
        ' case, and every change made during a reload, is ignored, so only a real pick changes the
        ' history.
        If recargando OrElse rejilla.CurrentRow Is Nothing OrElse Not rejilla.CurrentRow.Selected Then Exit Sub
        Dim vista = TryCast(rejilla.CurrentRow.DataBoundItem, DataRowView)
        If vista Is Nothing Then Exit Sub

        ' Each grid passes its own target column (id or objetivo_id). A null target or client
        ' becomes 0, which MostrarHistoria reads as absent.
        objetivoElegido = If(IsDBNull(vista(columnaObjetivo)), 0, Convert.ToInt32(vista(columnaObjetivo)))
        clienteElegido = If(IsDBNull(vista("cliente_id")), 0, Convert.ToInt32(vista("cliente_id")))
        nombreElegido = Convert.ToString(vista("Nombre"))
        If tabs.SelectedTab Is tabHistorial Then MostrarHistoria()
    End Sub
#End Region

#Region "Consumo / Historial"
    Private Sub MostrarHistoria()
        ' An index of -1 is treated as 0 (Dia).
        Dim rango = CType(Math.Max(0, cboRango.SelectedIndex), RangoConsumo)
        lblHistoria.Text = nombreElegido

        ' Consumption needs a client and availability needs a target. Example: a network device
        ' row has no cliente_id, so clienteElegido is 0. Consumo then shows the device message,
        ' while Disponibilidad draws its target's history.
        If objetivoElegido = 0 AndAlso clienteElegido = 0 Then
            panelHistoria.Limpiar("Señala un renglón en En línea o en Incidencias para ver su historia.")
        ElseIf rbConsumo.Checked Then
            If clienteElegido = 0 Then
                panelHistoria.Limpiar(nombreElegido & " es un equipo de la red: no tiene consumo. Elige Disponibilidad.")
            Else
                panelHistoria.MostrarConsumo(clienteElegido, nombreElegido, rango)
            End If
        Else
            If objetivoElegido = 0 Then
                panelHistoria.Limpiar("El monitor no mide la disponibilidad de " & nombreElegido & ".")
            Else
                panelHistoria.MostrarDisponibilidad(objetivoElegido, nombreElegido, rango)
            End If
        End If
        ' Resumen is read after the panel has been filled or cleared, so the summary matches what
        ' is drawn.
        lblResumen.Text = panelHistoria.Resumen
    End Sub
#End Region

End Class
