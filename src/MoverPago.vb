' A Windows Forms window for requesting that already-collected payments be moved from one client
' (the origin) to another (the destination); it records a request and does not apply any move. The
' user searches each client by name or IP, picks the origin so its collected payments load into a
' grid, ticks the rows to move, picks the destination, writes a reason and presses the button.
' Pedir validates those inputs, collects the ticked payment ids and passes them to
' MovimientoPago.Solicitar on a fresh connection. The fields origenId and destinoId carry the two
' selections between the event handlers. After a successful request, the origin's payments and the
' history grid are reloaded.
Imports MySql.Data.MySqlClient

''' <summary>
''' Salón del "te cobré de más": saca un pago de quien pagó por error y se
''' lo pasa a quien sí le tocaba.
'''
''' Aquí no se mueve nada: se pide la corrección, se manda a Telegram qué
''' mover, y nadie mueve nada hasta que alguien lo autorice.
''' </summary>
Public Class MoverPago
    Inherits Form

    Private txtOrigen As TextBox
    Private lstOrigen As ListBox
    Private dgvPagos As DataGridView
    Private txtDestino As TextBox
    Private lstDestino As ListBox
    Private txtMotivo As TextBox
    Private lblEstado As Label
    Private dgvHistorial As DataGridView

    ''' <summary>
    ''' Zero means "no client chosen", matching what IdDeLaLista returns for an empty selection;
    ''' Pedir refuses to continue while either id is zero.
    ''' </summary>
    Private origenId As Integer = 0
    Private destinoId As Integer = 0

    ''' <summary>
    ''' Armar must run before CargarHistorial, because CargarHistorial writes to dgvHistorial, which
    ''' Armar creates.
    ''' </summary>
    Public Sub New()
        Me.Text = "Mover un pago al cliente correcto"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimumSize = New Drawing.Size(980, 700)
        Me.Size = New Drawing.Size(1040, 760)

        Armar()
        CargarHistorial()
    End Sub

    ''' <summary>
    ''' Builds a fixed-height (20 px) label at the given position, bold if asked and 420 px wide by
    ''' default. It adds the label to the form and returns it so a caller can keep it, as lblEstado
    ''' does.
    ''' </summary>
    Private Function Etiqueta(texto As String, x As Integer, y As Integer,
                              Optional negrita As Boolean = False,
                              Optional ancho As Integer = 420) As Label
        Dim l As New Label() With {
            .Text = texto, .Location = New Point(x, y),
            .Size = New Size(ancho, 20), .AutoSize = False
        }
        If negrita Then l.Font = New Font(Me.Font, FontStyle.Bold)
        Me.Controls.Add(l)
        Return l
    End Function

    Private Sub Armar()
        ' ===== Lado izquierdo: a quién se le aplicó por error. =====
        Etiqueta("1 · ¿A QUIÉN se le aplicó por error?", 14, 12, True)
        txtOrigen = New TextBox() With {.Location = New Point(14, 36), .Width = 330}
        ' The lambda reads lstOrigen only when the event fires, so it does not matter that the
        ' list is created on the lines below. Every keystroke reruns the search.
        AddHandler txtOrigen.TextChanged, Sub() BuscarClientes(txtOrigen, lstOrigen)
        Me.Controls.Add(txtOrigen)

        lstOrigen = New ListBox() With {.Location = New Point(14, 62), .Size = New Size(330, 96)}
        AddHandler lstOrigen.SelectedIndexChanged, Sub() OrigenElegido()
        Me.Controls.Add(lstOrigen)

        ' Los pagos del que se va a mover: el usuario elige cuál.
        Etiqueta("Sus pagos ya cobrados — marca el que NO era suyo:", 14, 166, True, 600)
        ' With AutoGenerateColumns off, only the columns OrigenElegido adds are shown; any other
        ' columns in the bound table stay hidden.
        dgvPagos = New DataGridView() With {
            .Location = New Point(14, 190), .Size = New Size(620, 210),
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoGenerateColumns = False
        }
        Me.Controls.Add(dgvPagos)

        ' ===== Lado derecho: a quién le tocaba. =====
        Etiqueta("2 · ¿A QUIÉN le tocaba ese pago?", 660, 12, True)
        txtDestino = New TextBox() With {.Location = New Point(660, 36), .Width = 330}
        AddHandler txtDestino.TextChanged, Sub() BuscarClientes(txtDestino, lstDestino)
        Me.Controls.Add(txtDestino)

        lstDestino = New ListBox() With {.Location = New Point(660, 62), .Size = New Size(330, 96)}
        ' Only the destination's id is kept; no payments are loaded for that side.
        AddHandler lstDestino.SelectedIndexChanged, Sub() destinoId = IdDeLaLista(lstDestino)
        Me.Controls.Add(lstDestino)

        ' ===== Motivo y el botón de pedir. =====
        Etiqueta("3 · ¿Qué pasó? (queda en la bitácora)", 660, 166, True)
        txtMotivo = New TextBox() With {
            .Location = New Point(660, 190), .Size = New Size(330, 90), .Multiline = True
        }
        Me.Controls.Add(txtMotivo)

        Dim btnPedir As New Button() With {
            .Text = "Pedir autorización", .Location = New Point(660, 292), .Size = New Size(330, 44)
        }
        btnPedir.Font = New Font(Me.Font, FontStyle.Bold)
        AddHandler btnPedir.Click, Sub() Pedir()
        Me.Controls.Add(btnPedir)

        Etiqueta("No se aplica aquí: se manda a Telegram para que se autorice.", 660, 342, False, 340)

        lblEstado = Etiqueta("", 14, 410, True, 980)

        Etiqueta("Solicitudes recientes", 14, 440, True)
        ' Anchored on all four sides, so it is the control that grows when the window is resized.
        ' Its columns come from whatever table Solicitudes returns.
        dgvHistorial = New DataGridView() With {
            .Location = New Point(14, 464), .Size = New Size(976, 232),
            .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Me.Controls.Add(dgvHistorial)
    End Sub

    ''' <summary>
    ''' Text shorter than three characters after trimming leaves the list empty. Otherwise the text
    ''' is wrapped as "%text%", so "ana" matches any name or IP containing it, and up to 25 hits are
    ''' returned sorted by name.
    ''' </summary>
    Private Sub BuscarClientes(caja As TextBox, lista As ListBox)
        Dim f = caja.Text.Trim()
        ' The list is cleared before the length check, so deleting characters down to two empties
        ' it.
        lista.Items.Clear()
        If f.Length < 3 Then Exit Sub
        Try
            Using cn = Datos.AbrirConexion()
                Dim dt = Datos.Consultar(cn,
                    "SELECT c.id, c.nombre, COALESCE(co.descripcion,'') AS comunidad
                       FROM cliente c LEFT JOIN comunidad co ON co.id = c.id_comunidad
                      WHERE c.nombre LIKE @q OR c.ip LIKE @q
                      ORDER BY c.nombre LIMIT 25",
                    Datos.Parametros("@q", "%" & f & "%"))
                For Each r As DataRow In dt.Rows
                    ' Each item pairs the client id with its display text; DisplayMember "Value"
                    ' shows the text, while IdDeLaLista reads the Key.
                    lista.Items.Add(New KeyValuePair(Of Integer, String)(
                        Convert.ToInt32(r("id")), $"{r("nombre")}  ·  {r("comunidad")}"))
                Next
                lista.DisplayMember = "Value"
            End Using
        Catch ex As Exception
            MostrarEstado("No se pudo buscar: " & ex.Message, True)
        End Try
    End Sub

    Private Function IdDeLaLista(lista As ListBox) As Integer
        If lista.SelectedItem Is Nothing Then Return 0
        ' CType unboxes the pair that BuscarClientes stored, so only KeyValuePair items may be put
        ' in these lists.
        Dim par = CType(lista.SelectedItem, KeyValuePair(Of Integer, String))
        Return par.Key
    End Function

    Private Sub OrigenElegido()
        origenId = IdDeLaLista(lstOrigen)
        ' Columns and data are wiped first, so losing the selection or switching clients never
        ' leaves the previous client's payments visible.
        dgvPagos.Columns.Clear()
        dgvPagos.DataSource = Nothing
        If origenId = 0 Then Exit Sub
        Try
            Using cn = Datos.AbrirConexion()
                MovimientoPago.Asegurar(cn, False)
                Dim pagos = MovimientoPago.PagosCobrados(cn, origenId)

                ' Primera columna: un check para marcar cuál es el que va a mover.
                dgvPagos.Columns.Add(New DataGridViewCheckBoxColumn() With {
                    .Name = "mover", .HeaderText = "Mover", .Width = 50})
                dgvPagos.Columns.Add(New DataGridViewTextBoxColumn() With {
                    .Name = "id", .DataPropertyName = "id", .HeaderText = "Folio",
                    .Width = 60, .ReadOnly = True})
                dgvPagos.Columns.Add(New DataGridViewTextBoxColumn() With {
                    .Name = "mes_que_cubre", .DataPropertyName = "mes_que_cubre",
                    .HeaderText = "Mes que cubre", .Width = 160, .ReadOnly = True})
                dgvPagos.Columns.Add(New DataGridViewTextBoxColumn() With {
                    .Name = "fecha_pago", .DataPropertyName = "fecha_pago",
                    .HeaderText = "Se cobró", .Width = 110, .ReadOnly = True})
                ' "C2" shows the amount as currency with two decimals in the current culture.
                dgvPagos.Columns.Add(New DataGridViewTextBoxColumn() With {
                    .Name = "cantidad", .DataPropertyName = "cantidad",
                    .HeaderText = "Importe", .Width = 90, .ReadOnly = True,
                    .DefaultCellStyle = New DataGridViewCellStyle() With {
                        .Format = "C2", .Alignment = DataGridViewContentAlignment.MiddleRight}})
                dgvPagos.Columns.Add(New DataGridViewTextBoxColumn() With {
                    .Name = "forma", .DataPropertyName = "forma",
                    .HeaderText = "Forma", .Width = 130, .ReadOnly = True})
                dgvPagos.DataSource = pagos

                ' An empty result is reported in red, but the column headers stay so the grid
                ' still shows its layout.
                If pagos.Rows.Count = 0 Then
                    MostrarEstado("Ese cliente no tiene pagos cobrados.", True)
                Else
                    MostrarEstado("", False)
                End If
            End Using
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar sus pagos: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>Pide la corrección a la bitácora de autorizaciones: no
    ''' mueve nada, nomás la registra y manda el aviso a Telegram.</summary>
    Private Sub Pedir()
        ' The read-only-session check runs before any field validation.
        If Sesion.BloqueadoPorSoloConsulta(Me, "mover pagos") Then Exit Sub
        If origenId = 0 OrElse destinoId = 0 Then
            MostrarEstado("Faltan los dos clientes: a quién se le aplicó y a quién le tocaba.", True)
            Exit Sub
        End If
        If origenId = destinoId Then
            MostrarEstado("Es el mismo cliente de los dos lados.", True)
            Exit Sub
        End If
        If txtMotivo.Text.Trim() = "" Then
            MostrarEstado("Escribe qué pasó: es lo que va a leer quien autorice.", True)
            txtMotivo.Focus()
            Exit Sub
        End If

        ' Los pagos marcados.
        dgvPagos.EndEdit()
        Dim idsPago As New List(Of Integer)
        For Each fila As DataGridViewRow In dgvPagos.Rows
            ' An unbound checkbox cell starts as Nothing until it is touched, so it is tested
            ' before Convert.ToBoolean.
            If fila.Cells("mover").Value IsNot Nothing AndAlso
                    Convert.ToBoolean(fila.Cells("mover").Value) Then
                idsPago.Add(Convert.ToInt32(fila.Cells("id").Value))
            End If
        Next
        If idsPago.Count = 0 Then
            MostrarEstado("Marca cuál de sus pagos es el que no era suyo.", True)
            Exit Sub
        End If

        Try
            Using cn = Datos.AbrirConexion()
                ' The reason is passed as typed, without trimming; the trim above is only used to
                ' reject a blank reason. The returned request id is shown to the user and in the
                ' status line.
                Dim idBit = MovimientoPago.Solicitar(cn, origenId, destinoId, idsPago, txtMotivo.Text)
                MessageBox.Show(Me,
                    $"Queda pedida la corrección (solicitud {idBit})." & vbCrLf & vbCrLf &
                    "Se mandó a Telegram para que se autorice. NO se ha movido nada " &
                    "todavía: ni el pago ni el servicio de ninguno de los dos." & vbCrLf & vbCrLf &
                    "En cuanto se autorice, al que se le aplicó por error se le vuelve " &
                    "a cortar y al que sí pagó se le reactiva.",
                    "Autorización pedida", MessageBoxButtons.OK, MessageBoxIcon.Information)
                txtMotivo.Clear()
                ' Reloading the origin clears every tick and calls MostrarEstado, so the success
                ' message is set afterwards to keep it from being overwritten.
                OrigenElegido()
                CargarHistorial()
                MostrarEstado($"Solicitud {idBit} en espera de autorización.", False)
            End Using
        Catch ex As Exception
            MostrarEstado("No se pudo pedir: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Headers are renamed only when those columns exist. Any failure, including a missing table,
    ''' leaves the grid as it was.
    ''' </summary>
    Private Sub CargarHistorial()
        Try
            Using cn = Datos.AbrirConexion()
                dgvHistorial.DataSource = MovimientoPago.Solicitudes(cn)
                With dgvHistorial
                    If .Columns.Contains("nombre_origen") Then .Columns("nombre_origen").HeaderText = "Se le quitó a"
                    If .Columns.Contains("nombre_destino") Then .Columns("nombre_destino").HeaderText = "Se le puso a"
                    If .Columns.Contains("usuario_resuelve") Then .Columns("usuario_resuelve").HeaderText = "Autorizó"
                End With
            End Using
        Catch
            ' Sin historial todavía: se queda vacío.
        End Try
    End Sub

    ''' <summary>
    ''' Red marks an error or blocking message, green a normal one; an empty text simply clears the
    ''' line.
    ''' </summary>
    Private Sub MostrarEstado(texto As String, malo As Boolean)
        lblEstado.Text = texto
        lblEstado.ForeColor = If(malo, Color.Firebrick, Color.SeaGreen)
    End Sub
End Class
