' Lists the clients whose equipment is shown as off, and the revision history and 30-day figures
' for whichever one is selected. Load calls Cargar, which fills the upper grid and the header and
' then calls CargarHistorial. Changing the selection calls CargarHistorial again, and it fills the
' lower grid and the two detail labels from the selected id. Diagnosticar opens a modal dialog for
' that id and then runs Cargar again. Each load opens its own connection through
' Datos.AbrirConexion, and a Using block closes it when the load ends.
Imports MySql.Data.MySqlClient

''' <summary>
''' Clientes cuyo equipo no respondió en su última revisión, del que
''' lleva más tiempo así al que menos, y, para el que se elija, su
''' historial de revisiones con su estadística. Es informativo: que un
''' equipo esté apagado no marca a ninguna comunidad como caída. Los
''' cortados que tampoco responden no se listan, solo se cuentan.
''' </summary>
Public Class equiposApagados

    ''' <summary>
    ''' The controls are created here, before the Load event runs Cargar, so every grid and label
    ''' already exists when data is bound to it.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Me.Text = "Equipos apagados"
        Me.ClientSize = New Size(1020, 640)
        Me.StartPosition = FormStartPosition.CenterParent

        lblEncabezado = New Label With {
            .Location = New Point(16, 14), .Size = New Size(760, 22),
            .Font = New Font(Me.Font, FontStyle.Bold)}
        Me.Controls.Add(lblEncabezado)
        Me.Controls.Add(New Label With {
            .Text = "Informativo: que el equipo de un cliente esté apagado no marca a su comunidad como caída.",
            .Location = New Point(16, 36), .Size = New Size(760, 20), .ForeColor = Color.DimGray})

        Dim btnRefrescar As New Button With {
            .Text = "Actualizar", .Location = New Point(898, 12), .Size = New Size(106, 30)}
        AddHandler btnRefrescar.Click, Sub(s, e) Cargar()
        Me.Controls.Add(btnRefrescar)

        Dim btnDiagnosticar As New Button With {
            .Text = "Diagnosticar…", .Location = New Point(778, 12), .Size = New Size(114, 30)}
        AddHandler btnDiagnosticar.Click, Sub(s, e) Diagnosticar()
        Me.Controls.Add(btnDiagnosticar)

        dgvApagados = Rejilla(16, 62, 988, 280)
        ' The selection can change while Cargar rebinds the grid. Cargar also calls
        ' CargarHistorial explicitly at its end, so the history matches the row that is selected
        ' when loading finishes.
        AddHandler dgvApagados.SelectionChanged, Sub(s, e) CargarHistorial()
        ' A double-click uses the current row, the same way the Diagnosticar button does, and not
        ' the clicked cell.
        AddHandler dgvApagados.CellDoubleClick, Sub(s, e) Diagnosticar()
        Me.Controls.Add(dgvApagados)

        lblDetalle = New Label With {
            .Location = New Point(16, 352), .Size = New Size(988, 20),
            .Font = New Font(Me.Font, FontStyle.Bold)}
        Me.Controls.Add(lblDetalle)

        lblEstadistica = New Label With {
            .Location = New Point(16, 374), .Size = New Size(988, 20),
            .ForeColor = Color.DimGray}
        Me.Controls.Add(lblEstadistica)

        dgvHistorial = Rejilla(16, 398, 988, 220)
        Me.Controls.Add(dgvHistorial)
    End Sub

    ''' <summary>
    ''' Both grids are read-only and select one whole row at a time. Because MultiSelect is off,
    ''' SelectedRows holds at most one row, and ClienteSeleccionado relies on that.
    ''' </summary>
    Private Function Rejilla(x As Integer, y As Integer,
            ancho As Integer, alto As Integer) As DataGridView
        Return New DataGridView With {
            .Location = New Point(x, y),
            .Size = New Size(ancho, alto),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    End Function

    Private Sub equiposApagados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            Dim cortados As Integer
            Dim apagados As Integer
            ' One connection serves both the list query and the count of cut-off clients. It is
            ' closed before the headers are renamed.
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                dgvApagados.DataSource = EstadoRedCliente.Apagados(conexion)
                cortados = EstadoRedCliente.CortadosQueNoResponden(conexion)
            End Using

            With dgvApagados
                ' A header is renamed only if its column exists, so a result with other columns
                ' does not throw. Columns not handled here keep their database names.
                If .Columns.Contains("id") Then .Columns("id").HeaderText = "Id"
                If .Columns.Contains("comunidad") Then .Columns("comunidad").HeaderText = "Comunidad"
                If .Columns.Contains("nombre") Then .Columns("nombre").HeaderText = "Cliente"
                If .Columns.Contains("plan") Then .Columns("plan").HeaderText = "Paquete"
                If .Columns.Contains("fecha") Then .Columns("fecha").HeaderText = "Última revisión"
                If .Columns.Contains("origen") Then .Columns("origen").HeaderText = "De dónde"
                If .Columns.Contains("horas") Then .Columns("horas").HeaderText = "Horas así"
            End With

            ' AllowUserToAddRows is off, so the blank new-row line is not counted. For example, 3
            ' rows and 2 cortados give "3 equipo(s) sin responder… · 2 cortado(s) tampoco
            ' responden…".
            apagados = dgvApagados.Rows.Count
            lblEncabezado.Text = If(apagados = 0,
                "Ningún equipo aparece apagado.",
                String.Format("{0} equipo(s) sin responder en su última revisión, del que lleva más tiempo así al que menos.", apagados))
            If cortados > 0 Then
                lblEncabezado.Text &=
                    String.Format("   ·   {0} cortado(s) tampoco responden, y no se listan: es lo esperado.", cortados)
            End If

            CargarHistorial()

        Catch ex As Exception
            ' If either query or the formatting fails, only the header shows the error. If the
            ' failure comes before the new rows are bound, the grids keep what they showed before.
            lblEncabezado.Text = "No se pudo cargar: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' 0 means nothing is selected, and every caller treats id &lt;= 0 as no selection.
    ''' SelectedRows is checked as well because CurrentRow can stay set while no row is selected.
    ''' </summary>
    Private Function ClienteSeleccionado() As Integer
        If dgvApagados.CurrentRow Is Nothing OrElse dgvApagados.SelectedRows.Count = 0 Then Return 0
        Dim vista As DataRowView = TryCast(dgvApagados.CurrentRow.DataBoundItem, DataRowView)
        If vista Is Nothing OrElse Not vista.Row.Table.Columns.Contains("id") Then Return 0
        Return Convert.ToInt32(vista.Row("id"))
    End Function

    Private Function NombreSeleccionado() As String
        ' This is called only after ClienteSeleccionado has found an id, so a bound row is
        ' available.
        If dgvApagados.CurrentRow Is Nothing Then Return ""
        Dim vista As DataRowView = TryCast(dgvApagados.CurrentRow.DataBoundItem, DataRowView)
        If vista Is Nothing Then Return ""
        Return Convert.ToString(vista.Row("nombre"))
    End Function

    ''' <summary>Carga el expediente de revisiones del cliente elegido, y
    ''' la estadística de sus últimos 30 días.</summary>
    Private Sub CargarHistorial()
        Dim id As Integer = ClienteSeleccionado()
        ' With no selection the whole detail area is emptied, so nothing from the previous client
        ' stays on screen.
        If id <= 0 Then
            dgvHistorial.DataSource = Nothing
            lblDetalle.Text = "Selecciona un cliente para ver su expediente de revisiones."
            lblEstadistica.Text = ""
            Exit Sub
        End If

        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                dgvHistorial.DataSource = EstadoRedCliente.HistorialDeRevisiones(conexion, id, 60)
                Dim estadistica As DataRow = EstadoRedCliente.EstadisticaDeRevisiones(conexion, id, 30)
                ' A missing statistics row and a row with zero revisions produce the same message.
                If estadistica Is Nothing OrElse Convert.ToInt32(estadistica("revisiones")) = 0 Then
                    lblEstadistica.Text = "Sin revisiones registradas en los últimos 30 días."
                Else
                    ' For example, revisiones 10, respondio 7 and dias_con_falla 2 give "Últimos
                    ' 30 días: 10 revisión(es), respondió en 7. No respondió en 2 día(s)
                    ' distinto(s)."
                    Dim rev As Integer = Convert.ToInt32(estadistica("revisiones"))
                    Dim respondio As Integer = Convert.ToInt32(estadistica("respondio"))
                    Dim dias As Integer = Convert.ToInt32(estadistica("dias_con_falla"))
                    lblEstadistica.Text = String.Format("Últimos 30 días: {0} revisión(es), respondió en {1}. ", rev, respondio) &
                        String.Format("No respondió en {0} día(s) distinto(s).", dias)
                End If
            End Using

            With dgvHistorial
                If .Columns.Contains("fecha") Then .Columns("fecha").HeaderText = "Cuándo"
                If .Columns.Contains("responde") Then .Columns("responde").HeaderText = "Respondió"
                If .Columns.Contains("perdida") Then .Columns("perdida").HeaderText = "Pérdida %"
                If .Columns.Contains("latencia_ms") Then .Columns("latencia_ms").HeaderText = "Latencia ms"
                If .Columns.Contains("origen") Then .Columns("origen").HeaderText = "De dónde"
            End With
            ' The client's name is written only after both queries succeed. On failure the catch
            ' below puts the error in this label instead.
            lblDetalle.Text = String.Format("Expediente de revisiones de {0}:", NombreSeleccionado())

        Catch ex As Exception
            ' A failure here changes only lblDetalle, so the header and the upper list stay as
            ' they were.
            lblDetalle.Text = "No se pudo cargar el expediente: " & ex.Message
        End Try
    End Sub

    Private Sub Diagnosticar()
        Dim id As Integer = ClienteSeleccionado()
        If id <= 0 Then Exit Sub

        ' Permission is checked by the dialog's name before it is created. If it is denied, a
        ' notice is shown and nothing opens.
        If Not Sesion.PuedeAbrir("diagnosticoCliente") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: diagnosticoCliente", "Diagnóstico",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The Using block disposes the dialog once ShowDialog returns.
        Using dialogo As New diagnosticoCliente(id)
            dialogo.ShowDialog(Me)
        End Using
        ' The list and the history are reloaded every time the dialog closes. The value ShowDialog
        ' returns is not used.
        Cargar()
    End Sub

End Class
