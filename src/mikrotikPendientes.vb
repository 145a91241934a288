''' <summary>
''' Shows the router operations, cuts and reactivations, that could not be applied, and lets the
''' user retry them or discard one. The whole interface is built in code from the constructor.
''' Cargar fills the grid from MikrotikReintentos.Listar, counts the PENDIENTE rows for the summary,
''' and enables the retry button only when there are some. Both actions first check
''' Sesion.BloqueadoPorSoloConsulta and reload the list when they finish. The label at the bottom
''' shows each outcome, red for errors and green otherwise.
''' </summary>
Public Class mikrotikPendientes
    Inherits Form

    Private lblEncabezado As Label
    Private lblResumen As Label
    Private chkCerrados As CheckBox
    Private dgv As DataGridView
    Private lblEstado As Label
    Private btnReintentar As Button
    Private btnDescartar As Button
    Private btnActualizar As Button

    ''' <summary>
    ''' Holds the table from the last successful Cargar and is also the grid's DataSource. Contar
    ''' reads it, and it stays Nothing until the first load succeeds.
    ''' </summary>
    Private listado As DataTable

    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Text = "Pendientes del router"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1000, 560)
        MinimumSize = New Size(880, 480)

        lblEncabezado = New Label With {
            .Location = New Point(15, 12),
            .Size = New Size(970, 20),
            .Font = New Font(Font, FontStyle.Bold),
            .Text = "Cortes y reactivaciones que no se pudieron aplicar en el router",
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblEncabezado)

        chkCerrados = New CheckBox With {
            .Text = "Mostrar también los ya resueltos o cancelados",
            .Location = New Point(15, 40),
            .Size = New Size(310, 22)
        }
        ' Each toggle reloads at once, passing the checkbox state to Listar so closed rows are
        ' included or left out.
        AddHandler chkCerrados.CheckedChanged, Sub() Cargar()
        Controls.Add(chkCerrados)

        lblResumen = New Label With {
            .Location = New Point(335, 42),
            .Size = New Size(650, 20),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblResumen)

        dgv = New DataGridView With {
            .Location = New Point(15, 70),
            .Size = New Size(970, 390),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        AddHandler dgv.CellFormatting, AddressOf dgv_CellFormatting
        Controls.Add(dgv)

        btnReintentar = CrearBoton("Reintentar ahora", 15, 470, 160, AddressOf btnReintentar_Click)
        btnReintentar.ForeColor = Color.DarkGreen
        btnDescartar = CrearBoton("Descartar el seleccionado", 183, 470, 190, AddressOf btnDescartar_Click)
        ' The lambda adapts Cargar to the EventHandler signature that CrearBoton expects.
        btnActualizar = CrearBoton("Actualizar", 381, 470, 120,
                                   Sub(remitente, argumentos) Cargar())

        lblEstado = New Label With {
            .Location = New Point(15, 506),
            .Size = New Size(970, 44),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblEstado)

        ' The first load runs when the form loads, not in the constructor.
        AddHandler Load, Sub() Cargar()
    End Sub

    Private Function CrearBoton(texto As String, x As Integer, y As Integer,
                                ancho As Integer, manejador As EventHandler) As Button
        Dim b As New Button With {
            .Text = texto,
            .Location = New Point(x, y),
            .Size = New Size(ancho, 28),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        AddHandler b.Click, manejador
        Controls.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' If Listar throws, the assignment does not happen. The grid, the summary and the button keep
    ''' what the previous load set, and only the status line shows the error.
    ''' </summary>
    Private Sub Cargar()
        Try
            listado = MikrotikReintentos.Listar(chkCerrados.Checked)
            dgv.DataSource = listado

            ' The grid builds its columns from whatever the returned table contains, so each
            ' column is checked before it is adjusted.
            If dgv.Columns.Contains("ClienteId") Then
                dgv.Columns("ClienteId").Visible = False
            End If
            If dgv.Columns.Contains("Id") Then
                dgv.Columns("Id").Width = 50
            End If

            ' For example, 3 PENDIENTE rows and 2 RESUELTO rows give "3 operación(es) esperando
            ' aplicarse." and enable Reintentar. With 0 pending rows the button is disabled and
            ' the empty message is shown.
            Dim pendientes = Contar("PENDIENTE")
            lblResumen.Text = If(pendientes = 0,
                                 "No hay nada pendiente en el router.",
                                 String.Format("{0} operación(es) esperando aplicarse.", pendientes))
            btnReintentar.Enabled = pendientes > 0

            ' A successful load always clears the status line, so callers must set their own
            ' message after calling Cargar.
            MostrarEstado("", False)
        Catch ex As Exception
            MostrarEstado("No se pudo leer la lista de pendientes: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' The comparison is exact and case-sensitive. A DBNull Estado converts to an empty string and
    ''' so never counts.
    ''' </summary>
    Private Function Contar(estado As String) As Integer
        If listado Is Nothing Then Return 0
        Dim n = 0
        For Each r As DataRow In listado.Rows
            If Convert.ToString(r("Estado")) = estado Then n += 1
        Next
        Return n
    End Function

    Private Sub btnReintentar_Click(sender As Object, e As EventArgs)
        ' Returns early when Sesion.BloqueadoPorSoloConsulta reports the session blocked for this
        ' action.
        If Sesion.BloqueadoPorSoloConsulta(Me, "operar el router") Then Return
        Cursor = Cursors.WaitCursor
        ' The button is disabled while the retry runs. On success Cargar re-enables it from the
        ' new pending count. If Procesar throws, it stays disabled until a later reload.
        btnReintentar.Enabled = False
        Try
            Dim resultado = MikrotikReintentos.Procesar()
            ' The list is reloaded first: Cargar blanks the status line, which would hide the outcome.
            Cargar()
            If Not resultado.HuboTrabajo Then
                MostrarEstado("No había nada pendiente.", False)
            Else
                ' An empty Mensaje falls back to a generic text. Any failed operation shows the
                ' message in the error colour.
                MostrarEstado(If(String.IsNullOrWhiteSpace(resultado.Mensaje),
                                 "Reintento terminado.", resultado.Mensaje),
                              resultado.Fallidos > 0)
            End If
        Catch ex As Exception
            MostrarEstado("Error al reintentar: " & ex.Message, True)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnDescartar_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "descartar un pendiente") Then Return

        Dim fila = FilaSeleccionada()
        If fila Is Nothing Then
            MostrarEstado("Selecciona un pendiente de la lista.", True)
            Return
        End If
        ' Only rows still marked PENDIENTE can be discarded.
        If Convert.ToString(fila("Estado")) <> "PENDIENTE" Then
            MostrarEstado("Ese renglón ya está cerrado; no hay nada que descartar.", True)
            Return
        End If

        ' Button2 makes No the default, so pressing Enter does not discard the row.
        Dim confirmacion = MessageBox.Show(Me,
            String.Format("Se va a descartar el pendiente de {0} de:", Convert.ToString(fila("Operacion"))) _
            & vbCrLf & vbCrLf _
            & String.Format("  {0} ({1})", Convert.ToString(fila("Cliente")), Convert.ToString(fila("Identificador"))) _
            & vbCrLf & vbCrLf _
            & "El sistema ya no lo va a reintentar. Hazlo sólo si ya lo resolviste por otro lado. ¿Continuar?",
            "Descartar pendiente", MessageBoxButtons.YesNo,
            MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
        If confirmacion <> DialogResult.Yes Then Return

        Try
            ' The row Id identifies the pending item, and the note records the current user's
            ' name. The success message is set after Cargar, because Cargar clears the status
            ' line.
            MikrotikReintentos.Cancelar(Convert.ToInt32(fila("Id")),
                                        String.Format("Descartado a mano por {0}.", Sesion.NombreUsuarioActual))
            Cargar()
            MostrarEstado("Pendiente descartado.", False)
        Catch ex As Exception
            MostrarEstado("No se pudo descartar: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no current row or when the row is not bound to a DataRowView.
    ''' </summary>
    Private Function FilaSeleccionada() As DataRow
        If dgv.CurrentRow Is Nothing Then Return Nothing
        Dim vista = TryCast(dgv.CurrentRow.DataBoundItem, DataRowView)
        If vista Is Nothing Then Return Nothing
        Return vista.Row
    End Function

    Private Sub dgv_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Every cell of a row takes its colour from that row's Estado value, so the whole row is
        ' tinted.
        If e.RowIndex < 0 OrElse e.RowIndex >= dgv.Rows.Count Then Return
        Dim celda = dgv.Rows(e.RowIndex).Cells("Estado")
        If celda Is Nothing OrElse celda.Value Is Nothing Then Return

        ' Red marks pending rows, green marks resolved ones, and any other state, such as
        ' cancelled, is grey.
        Select Case Convert.ToString(celda.Value)
            Case "PENDIENTE"
                e.CellStyle.ForeColor = Color.Firebrick
            Case "RESUELTO"
                e.CellStyle.ForeColor = Color.DarkGreen
            Case Else
                e.CellStyle.ForeColor = Color.DimGray
        End Select
    End Sub

    Private Sub MostrarEstado(texto As String, esError As Boolean)
        lblEstado.Text = texto
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
    End Sub

End Class
