' A Windows Forms MDI child screen that loads the report identified by the shared idquejas value,
' shows its data, and saves a follow-up for it. Load first builds the extra controls through
' ConstruirTipo and ConstruirSeguimiento. It then fills the fields and records statusOriginal,
' claveTipo and clienteId, which the buttons and the save handler read later. A pending
' installation report has its status combo locked and can only be closed through
' CierreInstalacion. A save writes detalles to the reporte table, then passes the response, status
' and pending note to SeguimientoReportes.Anotar, closes, and reopens RepQuejas.
Imports MySql.Data.MySqlClient

Public Class modReportes
    Private lblTipo As Label
    Private btnCerrarInstalacion As Button
    Private btnFichaCliente As Button
    Private btnDiagnostico As Button

    ''' <summary>
    ''' When focus leaves the form, it opens RepQuejas under MDIParent1 if cerrar is zero, and
    ''' otherwise opens Principal.
    ''' </summary>
    Private Sub modReportes_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        If cerrar = 0 Then
            RepQuejas.MdiParent = MDIParent1
            RepQuejas.Show()
        Else
            Principal.MdiParent = MDIParent1
            Principal.Show()
        End If
    End Sub
    Private Sub consultaRep_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1

        ' This must run before the fields are filled, because lblTipo, txtPendiente,
        ' gridMovimientos and the three extra buttons are Nothing until it creates them, and the
        ' lines below would throw.
        ConstruirTipo()

        Try
            Dim reporte As DataTable = Datos.Consultar(
                "SELECT * FROM vista_reportes WHERE no_reporte = @reporte",
                Datos.Parametros("@reporte", idquejas))

            ' If no report matches, a message is shown and the form closes before any field is
            ' touched.
            If reporte.Rows.Count = 0 Then
                MessageBox.Show(Me, "No se encontró el reporte " & Convert.ToString(idquejas) & ".", "Reporte",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Close()
                Return
            End If

            ' Only the first matching row is shown.
            Dim fila As DataRow = reporte.Rows(0)
            TextBox1.Text = Texto(fila, "No_Reporte")
            TextBox2.Text = Texto(fila, "nombre")
            TextBox3.Text = Texto(fila, "telefono")
            TextBox4.Text = Texto(fila, "comunidad")
            TextBox5.Text = Texto(fila, "celular")
            TextBox6.Text = Texto(fila, "fecha_alta")
            TextBox7.Text = Texto(fila, "fecha_cierre")

            RichTextBox1.Text = Texto(fila, "detalles")
            RichTextBox2.Text = ""
            txtPendiente.Text = Texto(fila, "pendiente")

            Dim status As Integer
            ' A status is applied only if it parses and is a valid combo index. With four items,
            ' "2" selects index 2. An empty value leaves status at 0, and "7" keeps 7, while both
            ' leave the combo and statusOriginal unchanged.
            If Integer.TryParse(Texto(fila, "status"), status) AndAlso status >= 0 AndAlso status < ComboBox1.Items.Count Then
                ComboBox1.SelectedIndex = status
                statusOriginal = status
            End If

            claveTipo = Texto(fila, "tipo_clave")
            lblTipo.Text = "Tipo: " & Texto(fila, "tipo")

            ' COALESCE turns a missing cliente_id into 0, and 0 is also passed as the fallback, so
            ' both client buttons stay disabled for reports without a client.
            clienteId = Datos.EscalarEntero(
                "SELECT COALESCE(cliente_id, 0) FROM reporte WHERE id = @reporte",
                Datos.Parametros("@reporte", idquejas), 0)
            btnFichaCliente.Enabled = clienteId > 0
            btnDiagnostico.Enabled = clienteId > 0

            ' This receives the parsed status, which is 0 when the column did not parse.
            AjustarCierreDeInstalacion(status)
            CargarMovimientos()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo cargar el reporte: " & ex.Message, "Reporte",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" for a missing column or a DBNull value, so callers never need a null check. For
    ''' example, an open report with no fecha_cierre shows an empty box.
    ''' </summary>
    Private Function Texto(fila As DataRow, columna As String) As String
        If Not fila.Table.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return ""
        Return Convert.ToString(fila(columna))
    End Function

    ' El label del tipo y los botones extra se agregan aquí en Load para no tener
    ' que tocar el Diseñador.
    Private Sub ConstruirTipo()
        lblTipo = New Label With {
            .Location = New Point(486, 74),
            .Size = New Size(290, 20),
            .Font = New Font(Me.Font, FontStyle.Bold)}
        Me.Controls.Add(lblTipo)

        btnCerrarInstalacion = New Button With {
            .Text = "Cerrar instalación…",
            .Location = New Point(94, 375),
            .Size = New Size(160, 23),
            .Visible = False}
        ' The lambdas discard sender and e, so each click only calls the matching Abrir method.
        AddHandler btnCerrarInstalacion.Click, Sub() AbrirCierreDeInstalacion()
        Me.Controls.Add(btnCerrarInstalacion)

        btnFichaCliente = New Button With {
            .Text = "Ficha del cliente…",
            .Location = New Point(390, 375),
            .Size = New Size(150, 23),
            .Enabled = False}
        AddHandler btnFichaCliente.Click, Sub() AbrirFichaDelCliente()
        Me.Controls.Add(btnFichaCliente)

        btnDiagnostico = New Button With {
            .Text = "Diagnóstico…",
            .Location = New Point(548, 375),
            .Size = New Size(150, 23),
            .Enabled = False}
        AddHandler btnDiagnostico.Click, Sub() AbrirDiagnostico()
        Me.Controls.Add(btnDiagnostico)

        ' This must run last: it moves btnCerrarInstalacion, btnFichaCliente and btnDiagnostico,
        ' which have to exist by then.
        ConstruirSeguimiento()
    End Sub

    ' El seguimiento aterriza entero en esta pantalla: la tabla completa del reporte
    ' a la derecha y el aviso de qué le falta al reporte. Ese aviso, el campo donde el
    ' técnico escribe lo que falta antes de cerrarlo, vive arriba de estos botones.
    Private statusOriginal As Integer = 0

    Private txtPendiente As TextBox
    Private gridMovimientos As DataGridView
    ''' <summary>
    ''' Compared case-insensitively with ReporteTipos.ClaveInstalacion to detect installation
    ''' reports.
    ''' </summary>
    Private claveTipo As String = ""
    ' Cliente al que se le hace el diagnóstico; lo referencia el reporte.
    Private clienteId As Integer = 0

    Private Sub ConstruirSeguimiento()
        ' The form is widened so the history grid at x 730 fits beside the original controls.
        Me.ClientSize = New Size(1120, 500)

        ' La respuesta se achica para dejarle sitio abajo al aviso.
        RichTextBox2.Size = New Size(608, 78)
        Label3.Location = New Point(10, 272)
        Label3.Text = "Se hizo hoy:"

        Dim lblFalta As New Label With {
            .Text = "Falta para cerrarlo:",
            .Location = New Point(10, 360),
            .Size = New Size(105, 16)}
        Me.Controls.Add(lblFalta)

        txtPendiente = New TextBox With {
            .Location = New Point(118, 357),
            .Size = New Size(584, 20),
            .MaxLength = 160}
        Me.Controls.Add(txtPendiente)

        ' Each button keeps its X position but drops to y 400, below txtPendiente at y 357.
        For Each boton As Button In {Button1, btnCerrarInstalacion, btnFichaCliente, btnDiagnostico}
            boton.Location = New Point(boton.Location.X, 400)
        Next

        Dim lblHistorial As New Label With {
            .Text = "Lo que se le ha hecho a este reporte",
            .Location = New Point(730, 14),
            .Size = New Size(240, 16),
            .Font = New Font(Me.Font, FontStyle.Bold)}
        Me.Controls.Add(lblHistorial)

        ' Fill mode lets the FillWeight values set in CargarMovimientos divide the grid width
        ' between the columns.
        gridMovimientos = New DataGridView With {
            .Location = New Point(730, 34),
            .Size = New Size(374, 389),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Me.Controls.Add(gridMovimientos)
    End Sub

    ' La cadena completa de lo que se le ha hecho al reporte: cuándo, quién, desde dónde y
    ' qué hizo.
    Private Sub CargarMovimientos()
        Try
            ' The connection is disposed as soon as Movimientos returns, after its result has been
            ' bound to the grid.
            Using conexion = Datos.AbrirConexion()
                gridMovimientos.DataSource = SeguimientoReportes.Movimientos(conexion, CInt(idquejas))
            End Using

            ' Each column is renamed only if the source returned it. The weights 26, 18, 14 and 42
            ' add up to 100, so they act as percentages of the width.
            With gridMovimientos
                If .Columns.Contains("fecha") Then
                    .Columns("fecha").HeaderText = "Cuándo"
                    .Columns("fecha").FillWeight = 26
                End If
                If .Columns.Contains("quien") Then
                    .Columns("quien").HeaderText = "Quién"
                    .Columns("quien").FillWeight = 18
                End If
                If .Columns.Contains("origen") Then
                    .Columns("origen").HeaderText = "Desde"
                    .Columns("origen").FillWeight = 14
                End If
                If .Columns.Contains("nota") Then
                    .Columns("nota").HeaderText = "Qué se hizo"
                    .Columns("nota").FillWeight = 42
                End If
            End With
        Catch
            ' Es ayuda, no es la pantalla: si no se puede cargar el historial, igual se atiende
            ' el reporte.
        End Try
    End Sub

    Private Sub AbrirFichaDelCliente()
        ' This guard mirrors the button being disabled when there is no client.
        If clienteId <= 0 Then Return

        If Not Sesion.PuedeAbrir("modClientes") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: modClientes",
                            "Ficha del cliente", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' variables.idcliente is switched to this report's client only while the modal modClientes
        ' dialog is open. The Finally block restores the previous value even if the dialog throws.
        Dim idAnterior = variables.idcliente
        variables.idcliente = clienteId.ToString()
        Try
            Using ficha As New modClientes
                ficha.ShowDialog(Me)
            End Using
        Finally
            variables.idcliente = idAnterior
        End Try
    End Sub


    Private Sub AbrirDiagnostico()
        If clienteId <= 0 Then Return

        If Not Sesion.PuedeAbrir("diagnosticoCliente") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: diagnosticoCliente",
                            "Diagnóstico", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The client id is passed through the constructor instead of through shared variables.
        Using diagnostico As New diagnosticoCliente(clienteId)
            diagnostico.ShowDialog(Me)
        End Using
    End Sub

    ' Una instalación pendiente no se cierra con el combo de status: se cierra con
    ' CierreInstalacion, donde se le toman al cliente la IP y la MAC que le dio el router,
    ' se le crea la cola con su velocidad y su cuenta, y pasa a cliente activo. Marcarla
    ' como terminado desde aquí la deja sin servicio y fuera de la lista de instalaciones.
    Private Sub AjustarCierreDeInstalacion(status As Integer)
        Dim esInstalacion = claveTipo.Equals(ReporteTipos.ClaveInstalacion, StringComparison.OrdinalIgnoreCase)
        Dim yaCerrado = status = ReporteTipos.StatusTerminado

        ' The button shows only for an installation that is not yet Terminado. Whenever it shows,
        ' the combo is disabled, so the status cannot be changed by hand.
        btnCerrarInstalacion.Visible = esInstalacion AndAlso Not yaCerrado
        ComboBox1.Enabled = Not btnCerrarInstalacion.Visible
    End Sub

    Private Sub AbrirCierreDeInstalacion()
        Dim folio As Integer
        ' The folio comes from TextBox1, which holds No_Reporte. If that text is not numeric,
        ' nothing happens.
        If Not Integer.TryParse(TextBox1.Text.Trim(), folio) Then Return

        Using cierre As New CierreInstalacion(folio)
            ' Any result other than OK keeps this form open. Only a completed close returns to
            ' RepQuejas.
            If cierre.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using

        Close()
        RepQuejas.MdiParent = MDIParent1
        RepQuejas.Show()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The read-only session check runs before any validation or prompt.
        If Sesion.BloqueadoPorSoloConsulta(Me, "actualizar reportes") Then Return

        ' This also blocks saving an installation report through this path, even if the combo was
        ' somehow changed.
        If btnCerrarInstalacion.Visible Then
            MessageBox.Show(Me,
                            "Este es un reporte de instalación pendiente y se cierra con el botón «Cerrar instalación»." & vbCrLf & vbCrLf &
                            "Ahí se le toman al cliente la IP y la MAC de los leases del router, " &
                            "se le crea la cola con su velocidad y su cuenta, y pasa a cliente activo. " &
                            "Marcarlo como terminado desde aquí lo dejaría sin servicio y fuera de la lista de instalaciones.",
                            "Cierre de instalación", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim respuesta As String = RichTextBox2.Text.Trim()
        ' SelectedIndex is -1 when nothing is chosen.
        Dim status As Integer = ComboBox1.SelectedIndex
        If status < 0 Then
            MessageBox.Show(Me, "Elige el status del reporte de la lista.", "Reporte",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            ComboBox1.Focus()
            Return
        End If

        ' Quien le escribe algo a un reporte sin atender y no le cambió el status lo deja
        ' en seguimiento.
        If status = statusOriginal AndAlso respuesta <> "" AndAlso status = ReporteTipos.StatusActivo Then
            status = ReporteTipos.StatusEnProceso
        End If

        ' Closing a report requires a written response. An empty or whitespace-only response stops
        ' the save.
        If status = ReporteTipos.StatusTerminado AndAlso respuesta = "" Then
            MessageBox.Show(Me,
                            "Para cerrar el reporte hay que escribir qué se hizo." & vbCrLf & vbCrLf &
                            "Es lo único que va a quedar de esta visita.",
                            "Cierre del reporte", MessageBoxButtons.OK, MessageBoxIcon.Information)
            RichTextBox2.Focus()
            Return
        End If

        ' The prompt shows the final status, including any promotion to EnProceso made above.
        If MsgBox("Se va a guardar y el reporte queda: " & SeguimientoReportes.NombreEstatus(status),
                  MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Return

        Try
            ' Los detalles se guardan en el reporte; el seguimiento lo anota SeguimientoReportes.
            Datos.Ejecutar("UPDATE reporte SET detalles = @detalles WHERE id = @id",
                           Datos.Parametros("@detalles", RichTextBox1.Text, "@id", TextBox1.Text))

            Using conexion = Datos.AbrirConexion()
                ' Anotar receives the trimmed response and pending note, the final status, and the
                ' fixed values "app" and "".
                SeguimientoReportes.Anotar(conexion, CInt(idquejas), respuesta, status, txtPendiente.Text.Trim(), "app", "")
            End Using

            ' The confirmation and the return to RepQuejas happen only after both writes succeed.
            MsgBox("Actualizado")
            Me.Close()
            RepQuejas.MdiParent = MDIParent1
            RepQuejas.Show()

        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo actualizar el reporte: " & ex.Message, "Reporte",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
