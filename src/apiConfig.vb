''' <summary>
''' La ventana de la API: generar y revocar llaves, y leer la bitácora.
''' </summary>
Partial Public Class apiConfig

    ''' <summary>Tope de filas de la bitácora que se traen de una vez.</summary>
    Private Const TopeBitacora As Integer = 1000

    ''' <summary>Fuente tachada de las llaves revocadas; se crea una vez y se libera con la ventana.</summary>
    Private fuenteTachada As Font

    ''' <summary>
    ''' The constructor only builds controls. The data loads later, from the Load handler wired in
    ''' ConstruirInterfaz.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    ''' <summary>
    ''' The form and both pages are given explicit sizes before ConstruirLlaves and
    ''' ConstruirBitacora place their controls at fixed coordinates. The Right and Bottom anchors
    ''' record their margins against those sizes, and they keep those margins when the docked
    ''' TabControl resizes with the window.
    ''' </summary>
    Private Sub ConstruirInterfaz()
        Text = "API de Wisp: llaves y bitácora"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(1040, 640)
        MinimumSize = New Size(900, 520)

        pestanas = New TabControl() With {.Dock = DockStyle.Fill}
        Dim tabLlaves As New TabPage("Llaves")
        Dim tabBitacora As New TabPage("Bitácora")
        pestanas.TabPages.Add(tabLlaves)
        pestanas.TabPages.Add(tabBitacora)
        pestanas.Size = ClientSize
        ' With the 1040x640 client, each page is laid out as 1032x614. The key grid at x=12 with
        ' width 1010 therefore keeps a 10-pixel right margin, and its Right anchor preserves that
        ' margin on resize.
        Dim areaTab As New Size(ClientSize.Width - 8, ClientSize.Height - 26)
        tabLlaves.Size = areaTab
        tabBitacora.Size = areaTab
        Controls.Add(pestanas)

        ConstruirLlaves(tabLlaves)
        ConstruirBitacora(tabBitacora)

        ' Both lists load when the form first appears. Each loader catches its own errors and
        ' writes them to its own label, so a failure reading keys does not stop the log from
        ' loading.
        AddHandler Load, Sub()
                             CargarTokens()
                             CargarBitacora()
                         End Sub
        ' Switching tabs reloads only the page that becomes visible, so a list is refreshed when
        ' the user looks at it.
        AddHandler pestanas.SelectedIndexChanged, Sub() RefrescarPestanaActual()
        ' F5 reloads both lists no matter which control has focus. That works only because of the
        ' KeyPreview setting below.
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.F5 Then
                                    CargarTokens()
                                    CargarBitacora()
                                End If
                            End Sub
        ' This lets the form receive key presses before the focused child control, which the F5
        ' handler above depends on.
        KeyPreview = True
    End Sub

    ' =====================================================================
    '  PESTAÑA "LLAVES"
    ' =====================================================================

#Region "Llaves"

    ''' <summary>
    ''' The status label created here is shared by loading, the blank-name warning and revocation
    ''' results, so each of them overwrites the others' message.
    ''' </summary>
    Private Sub ConstruirLlaves(tab As TabPage)
        tab.Controls.Add(New Label() With {
            .Text = "Cada llave es una puerta a la API. Se muestra UNA sola vez, al generarla; " &
                    "aquí solo queda su huella. La API no puede emitir ni revocar llaves: solo esta pantalla.",
            .Location = New Point(12, 10), .Size = New Size(1000, 36),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right})

        tab.Controls.Add(New Label() With {.Text = "Nombre de la llave:", .Location = New Point(12, 56), .Size = New Size(120, 20)})

        ' MaxLength 60 matches the 60-character cut in ApiTokens.Generar, so what can be typed is
        ' what gets stored.
        txtNombre = New TextBox() With {.Location = New Point(135, 53), .Size = New Size(300, 24), .MaxLength = 60}
        tab.Controls.Add(txtNombre)
        ' Enter goes through the button's click, so it runs the same validation as a mouse click.
        ' SuppressKeyPress keeps the box from processing the keystroke further.
        AddHandler txtNombre.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              btnGenerar.PerformClick()
                                          End If
                                      End Sub

        btnGenerar = New Button() With {.Text = "Generar llave", .Location = New Point(445, 51), .Size = New Size(140, 28)}
        AddHandler btnGenerar.Click, AddressOf btnGenerar_Click
        tab.Controls.Add(btnGenerar)

        dgvTokens = New DataGridView() With {
            .Location = New Point(12, 92), .Size = New Size(1010, 450),
            .ReadOnly = True, .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        AddHandler dgvTokens.CellFormatting, AddressOf dgvTokens_CellFormatting
        ' The strikeout font is created lazily while formatting cells. The null check covers forms
        ' where no revoked row was ever painted.
        AddHandler Disposed, Sub() fuenteTachada?.Dispose()
        tab.Controls.Add(dgvTokens)

        btnRevocar = New Button() With {.Text = "Revocar la seleccionada", .Location = New Point(12, 552),
                                        .Size = New Size(180, 28), .ForeColor = Color.DarkRed,
                                        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnRevocar.Click, AddressOf btnRevocar_Click
        tab.Controls.Add(btnRevocar)

        lblTokens = New Label() With {.Location = New Point(204, 558), .Size = New Size(800, 20),
                                      .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(lblTokens)
    End Sub

    Private Sub CargarTokens()
        Try
            Dim tabla = ApiTokens.Listar()
            dgvTokens.DataSource = tabla

            If dgvTokens.Columns.Contains("Id") Then dgvTokens.Columns("Id").Width = 50
            If dgvTokens.Columns.Contains("Revocado") Then dgvTokens.Columns("Revocado").Visible = False  ' el estado ya lo dice
            For Each nombre In {"Creado", "UltimoUso"}
                If dgvTokens.Columns.Contains(nombre) Then dgvTokens.Columns(nombre).DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
            Next
            If dgvTokens.Columns.Contains("UltimaIp") Then dgvTokens.Columns("UltimaIp").HeaderText = "Última IP"
            If dgvTokens.Columns.Contains("UltimoUso") Then dgvTokens.Columns("UltimoUso").HeaderText = "Último uso"

            ' The count uses the Estado text that the query computes. For example, 5 keys with 2
            ' revoked give "Mostrando: 5 · Vigentes: 3".
            Dim vigentes = tabla.AsEnumerable().Count(Function(f) Convert.ToString(f("Estado")) = "Vigente")
            lblTokens.Text = $"Mostrando: {tabla.Rows.Count}  ·  Vigentes: {vigentes}"
            btnRevocar.Enabled = vigentes > 0
        Catch ex As Exception
            ' Errors go to the label rather than a dialog, so loading on Load, F5 or a tab switch
            ' never blocks the window.
            lblTokens.Text = "No se pudo leer las llaves: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Every cell of a revoked row is greyed and struck out, based on that row's Estado text.
    ''' Header cells (row -1) are skipped. One font instance is reused for all such cells instead of
    ''' creating one per cell.
    ''' </summary>
    Private Sub dgvTokens_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        If Convert.ToString(dgvTokens.Rows(e.RowIndex).Cells("Estado").Value) = "Revocado" Then
            e.CellStyle.ForeColor = Color.Gray
            If fuenteTachada Is Nothing Then fuenteTachada = New Font(dgvTokens.Font, FontStyle.Strikeout)
            e.CellStyle.Font = fuenteTachada
        End If
    End Sub

    ''' <summary>
    ''' A blank name is caught here, before Generar would throw. On success the order is: clear the
    ''' box, reload the grid so the new row shows, then show the token. The plain token exists only
    ''' in this local variable and in the dialog.
    ''' </summary>
    Private Sub btnGenerar_Click(sender As Object, e As EventArgs)
        Try
            Dim nombre = txtNombre.Text.Trim()
            If nombre = "" Then
                ' Letrero, no más: el resto de la pantalla se sigue pudiendo usar.
                txtNombre.BackColor = Color.MistyRose : txtNombre.Focus()
                lblTokens.Text = "Ponle un nombre a la llave (por ejemplo «servidor de la caja»)."
                Exit Sub
            End If
            ' This restores the normal colour after an earlier blank attempt.
            txtNombre.BackColor = SystemColors.Window

            ' Generar trims and cuts the name again and writes only the hash. Any exception from
            ' it, including database errors, ends in the warning dialog.
            Dim token = ApiTokens.Generar(nombre)
            txtNombre.Clear()
            CargarTokens()
            MostrarTokenUnaVez(nombre, token)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo generar la llave: " & ex.Message, "API",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Muestra el token en claro por única vez, con un botón para copiarlo.
    ''' </summary>
    Private Sub MostrarTokenUnaVez(nombre As String, token As String)
        ' The dialog is disposed as soon as ShowDialog returns. After that, nothing in the window
        ' keeps the plain token.
        Using f As New Form()
            f.Text = "Llave generada"
            f.StartPosition = FormStartPosition.CenterParent
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.MaximizeBox = False : f.MinimizeBox = False : f.ShowInTaskbar = False
            f.ClientSize = New Size(640, 190)

            f.Controls.Add(New Label() With {
                .Text = $"Llave «{nombre}». Cópiala AHORA: es la única vez que se muestra. " &
                        "Si se pierde, se revoca y se genera otra.",
                .Location = New Point(14, 14), .Size = New Size(610, 40)})

            ' The box is read-only but selectable, so the token can still be copied by hand.
            ' Generar produces 32 random bytes, which show as 64 hex characters in this monospaced
            ' box.
            Dim txt As New TextBox() With {.Text = token, .ReadOnly = True,
                                           .Font = New Font("Consolas", 10.0F),
                                           .Location = New Point(14, 62), .Size = New Size(610, 26)}
            f.Controls.Add(txt)

            Dim btnCopiar As New Button() With {.Text = "Copiar", .Location = New Point(14, 104), .Size = New Size(110, 30)}
            ' A clipboard failure only changes the button text. The dialog stays open, so the user
            ' still has the token.
            AddHandler btnCopiar.Click, Sub()
                                            Try
                                                Clipboard.SetText(token) : btnCopiar.Text = "Copiada"
                                            Catch
                                                btnCopiar.Text = "No se pudo copiar"  ' el token sigue visible para copiarlo a mano
                                            End Try
                                        End Sub
            f.Controls.Add(btnCopiar)

            ' The OK DialogResult closes the modal dialog, and AcceptButton makes Enter do the
            ' same.
            Dim btnOk As New Button() With {.Text = "Ya la guardé", .DialogResult = DialogResult.OK,
                                            .Location = New Point(514, 104), .Size = New Size(110, 30)}
            f.Controls.Add(btnOk)
            f.AcceptButton = btnOk

            ' Selection is done once the form is shown, so the whole token is highlighted and
            ' ready to copy.
            AddHandler f.Shown, Sub()
                                    txt.SelectAll()
                                    txt.Focus()
                                End Sub
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Only the current row is used, because the grid allows a single selection. The local Estado
    ''' check gives an immediate message without touching the database. The UPDATE inside Revocar
    ''' also requires revocado to be null, so a key revoked elsewhere in the meantime returns False
    ''' and gets the same message.
    ''' </summary>
    Private Sub btnRevocar_Click(sender As Object, e As EventArgs)
        Dim fila = dgvTokens.CurrentRow
        If fila Is Nothing Then Exit Sub
        Try
            If Convert.ToString(fila.Cells("Estado").Value) = "Revocado" Then
                lblTokens.Text = "Esa llave ya estaba revocada." : Exit Sub
            End If
            Dim id As Integer = Convert.ToInt32(fila.Cells("Id").Value)
            Dim nombre As String = Convert.ToString(fila.Cells("Nombre").Value)
            ' Button2 (No) is the default, so pressing Enter on the question does not revoke.
            If MessageBox.Show(Me, $"¿Revocar la llave «{nombre}»?" & vbCrLf & vbCrLf &
                               "Es inmediato: quien la use dejará de poder entrar a la API desde su siguiente llamada.",
                               "Revocar llave", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                               MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub

            lblTokens.Text = If(ApiTokens.Revocar(id), $"Llave «{nombre}» revocada.", "Esa llave ya estaba revocada.")
            ' Reloading refreshes the grey rows, the active count and whether the revoke button
            ' stays enabled.
            CargarTokens()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo revocar: " & ex.Message, "API",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

    ' =====================================================================
    '  PESTAÑA "BITÁCORA"
    ' =====================================================================

#Region "Bitácora"

    ''' <summary>
    ''' The range defaults to the last seven days through today. The pickers show only dates, and
    ''' Bitacora drops any time part and adds a day to the end, so both ends are inclusive.
    ''' </summary>
    Private Sub ConstruirBitacora(tab As TabPage)
        tab.Controls.Add(New Label() With {.Text = "Desde:", .Location = New Point(12, 16), .Size = New Size(50, 20)})
        dtpDesde = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy",
                                              .Value = Date.Today.AddDays(-7), .Location = New Point(65, 13), .Size = New Size(110, 24)}
        tab.Controls.Add(dtpDesde)
        tab.Controls.Add(New Label() With {.Text = "Hasta:", .Location = New Point(190, 16), .Size = New Size(50, 20)})
        dtpHasta = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy",
                                              .Value = Date.Today, .Location = New Point(243, 13), .Size = New Size(110, 24)}
        tab.Controls.Add(dtpHasta)
        Dim bActualizar As New Button() With {.Text = "Actualizar", .Location = New Point(370, 11), .Size = New Size(110, 28)}
        ' Changing a picker does not reload by itself; the log is read again only through this
        ' button, F5 or a tab switch.
        AddHandler bActualizar.Click, Sub() CargarBitacora()
        tab.Controls.Add(bActualizar)

        dgvBitacora = New DataGridView() With {
            .Location = New Point(12, 50), .Size = New Size(1010, 500),
            .ReadOnly = True, .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        AddHandler dgvBitacora.CellFormatting, AddressOf dgvBitacora_CellFormatting
        tab.Controls.Add(dgvBitacora)

        lblBitacora = New Label() With {.Location = New Point(12, 560), .Size = New Size(1000, 20),
                                        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(lblBitacora)
    End Sub

    ''' <summary>
    ''' This loads up to TopeBitacora rows, newest first, then runs a separate count over the same
    ''' range. If the count is higher, the label says the view was cut. For example, 1500 entries in
    ''' range show "Mostrando: 1000 de 1500 (tope 1000; ...)". Rows written between the two queries
    ''' can make the figures differ.
    ''' </summary>
    Private Sub CargarBitacora()
        Try
            Dim tabla = ApiTokens.Bitacora(dtpDesde.Value, dtpHasta.Value, TopeBitacora)
            dgvBitacora.DataSource = tabla

            If dgvBitacora.Columns.Contains("Fecha") Then
                dgvBitacora.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm:ss"
                dgvBitacora.Columns("Fecha").Width = 130
            End If
            If dgvBitacora.Columns.Contains("Codigo") Then dgvBitacora.Columns("Codigo").HeaderText = "HTTP"
            ' In Fill mode, a FillWeight of 250 against the default of 100 gives Resultado two and
            ' a half times the share of width of each other column.
            If dgvBitacora.Columns.Contains("Resultado") Then dgvBitacora.Columns("Resultado").FillWeight = 250

            Dim total = ApiTokens.TotalBitacora(dtpDesde.Value, dtpHasta.Value)
            lblBitacora.Text = If(total > tabla.Rows.Count,
                                  $"Mostrando: {tabla.Rows.Count} de {total} (tope {TopeBitacora}; acota las fechas para ver el resto)",
                                  $"Mostrando: {tabla.Rows.Count}")
        Catch ex As Exception
            lblBitacora.Text = "No se pudo leer la bitácora: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Each cell of a row turns dark red when its HTTP code is 400 or higher. Parsing the text form
    ''' accepts any numeric column type, and an empty value fails the parse. For example, 404 turns
    ''' red, while 200 or an empty value keeps the default colour.
    ''' </summary>
    Private Sub dgvBitacora_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        Dim codigo = dgvBitacora.Rows(e.RowIndex).Cells("Codigo").Value
        Dim n As Integer
        If codigo IsNot Nothing AndAlso Integer.TryParse(Convert.ToString(codigo), n) AndAlso n >= 400 Then
            e.CellStyle.ForeColor = Color.DarkRed
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Index 0 is the key page, which was added first; any other index reloads the log.
    ''' </summary>
    Private Sub RefrescarPestanaActual()
        If pestanas.SelectedIndex = 0 Then CargarTokens() Else CargarBitacora()
    End Sub

End Class
