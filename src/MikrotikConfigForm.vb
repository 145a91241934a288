' Edits the router, billing-cutoff and antenna settings kept in the shared MikrotikConfiguracion
' members, in a dialog whose controls are all built in code. The constructor builds the controls
' and then fills them from the loaded settings. The "Probar conexión" and "Guardar" buttons both
' go through AplicarValores. It checks every field first and writes to MikrotikConfiguracion only
' when all checks pass. "Guardar" then persists those values to the settings file, while "Probar"
' leaves them written in memory without calling Guardar. Status and errors are shown in a coloured
' label at the bottom.
Partial Public Class mikrotikConfig

    ''' <summary>Elemento del combo de modo: guarda el modo y muestra su descripción.</summary>
    Private Class ElementoModo
        ''' <summary>
        ''' Enum value that the item stands for; the form compares and stores this value, never the
        ''' displayed text.
        ''' </summary>
        Public ReadOnly Modo As MikrotikConfiguracion.ModoOperacion

        Public Sub New(ByVal modo As MikrotikConfiguracion.ModoOperacion)
            Me.Modo = modo
        End Sub

        ''' <summary>
        ''' The ComboBox shows each item's ToString result, so this is what makes the list show the
        ''' mode's description instead of the class name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return MikrotikConfiguracion.DescripcionModo(Modo)
        End Function
    End Class

#Region "Construcción"

    ''' <summary>
    ''' The order matters here: CargarValores writes into text boxes and combos that only exist once
    ''' ConstruirInterfaz has created them.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
        CargarValores()
    End Sub

    Private Sub ConstruirInterfaz()
        Me.Text = "Configuración del router MikroTik"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' Running vertical position for the next row. Each row adds its own height plus a gap, so
        ' inserting or removing a row means adjusting the increments below it, or rows will
        ' overlap.
        Dim y As Integer = 15

        AgregarTitulo("Conexión al router", y)
        y += 28
        txtHost = AgregarCampo("Host / IP:", y)
        y += 32
        txtBalanceador = AgregarCampo("Router balanceador:", y)
        y += 26
        Me.Controls.Add(New Label() With {
            .Text = "El que tiene colgados los módems; de ahí se saca si cada salida tiene internet. Entra con el mismo usuario y clave.",
            .Location = New Point(150, y), .Size = New Size(390, 32),
            .ForeColor = Color.DimGray})
        y += 36
        txtPuerto = AgregarCampo("Puerto SSH:", y)
        y += 32
        txtUsuario = AgregarCampo("Usuario:", y)
        y += 32
        txtClave = AgregarCampo("Contraseña:", y)
        y += 32
        txtClave.UseSystemPasswordChar = True

        AgregarEtiqueta("Modo:", y)
        cboModo = New ComboBox() With {
            .Location = New Point(150, y - 3), .Size = New Size(390, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Enum.GetValues returns the values sorted by their underlying number. Every mode in the
        ' enum gets one item in that order, so a new mode shows up here without changes.
        For Each modo As MikrotikConfiguracion.ModoOperacion In [Enum].GetValues(GetType(MikrotikConfiguracion.ModoOperacion))
            cboModo.Items.Add(New ElementoModo(modo))
        Next
        ' The handler is attached before CargarValores picks the stored mode. That selection
        ' therefore already raises the event and fills the help label when the form opens.
        AddHandler cboModo.SelectedIndexChanged, AddressOf cboModo_SelectedIndexChanged
        Me.Controls.Add(cboModo)
        y += 30
        lblAyudaModo = New Label() With {
            .Location = New Point(150, y), .Size = New Size(390, 34),
            .ForeColor = Color.DimGray}
        Me.Controls.Add(lblAyudaModo)
        y += 40
        txtPerfilActivo = AgregarCampo("Perfil activo:", y)
        y += 32
        txtListaBloqueo = AgregarCampo("Address-list de cortados:", y)
        y += 32
        txtServidorDhcp = AgregarCampo("Servidor DHCP (opcional):", y)
        y += 32

        AgregarEtiqueta("Velocidad por defecto:", y)
        txtSubida = New TextBox() With {
            .Location = New Point(150, y - 3), .Size = New Size(80, 24)}
        Me.Controls.Add(txtSubida)
        Me.Controls.Add(New Label() With {
            .Text = "subida  /", .Location = New Point(236, y), .Size = New Size(60, 20)})
        txtBajada = New TextBox() With {
            .Location = New Point(300, y - 3), .Size = New Size(80, 24)}
        Me.Controls.Add(txtBajada)
        Me.Controls.Add(New Label() With {
            .Text = "bajada", .Location = New Point(386, y), .Size = New Size(60, 20)})
        y += 32
        txtEspera = AgregarCampo("Tiempo de espera (seg):", y)
        y += 30
        chkVelocidadPorCola = New CheckBox() With {
            .Text = "La velocidad se controla con colas simples por IP (no con rate-limit de la cuenta)",
            .Location = New Point(150, y), .Size = New Size(390, 22)}
        Me.Controls.Add(chkVelocidadPorCola)
        y += 24
        chkUsuarioEsMac = New CheckBox() With {
            .Text = "El usuario de hotspot es la MAC del equipo (login por MAC, sin contraseña)",
            .Location = New Point(150, y), .Size = New Size(390, 22)}
        Me.Controls.Add(chkUsuarioEsMac)
        y += 34

        ' Politica de corte por adeudo: el dia que se corta, el dia del cargo y
        ' cuanto se le puede aplazar a quien pide prorroga.
        AgregarTitulo("Corte por adeudo", y)
        y += 28
        AgregarEtiqueta("Día del corte:", y)
        txtDiaCorte = New TextBox() With {
            .Location = New Point(150, y - 3), .Size = New Size(60, 24)}
        Me.Controls.Add(txtDiaCorte)
        Me.Controls.Add(New Label() With {
            .Text = "de cada mes", .Location = New Point(216, y), .Size = New Size(100, 20)})
        y += 24
        Me.Controls.Add(New Label() With {
            .Text = "El día que se cortan los morosos. Si cae en sábado o domingo se recorre al lunes. El corte se aplica solo al abrir el sistema.",
            .Location = New Point(150, y), .Size = New Size(390, 32),
            .ForeColor = Color.DimGray})
        y += 40
        AgregarEtiqueta("Día del cargo:", y)
        txtDiaCargo = New TextBox() With {
            .Location = New Point(150, y - 3), .Size = New Size(60, 24)}
        Me.Controls.Add(txtDiaCargo)
        Me.Controls.Add(New Label() With {
            .Text = "de cada mes", .Location = New Point(216, y), .Size = New Size(100, 20)})
        y += 24
        Me.Controls.Add(New Label() With {
            .Text = "El día con que nacen las mensualidades. NO es el día del corte: es el que identifica al periodo en curso, que es prepago. Moverlo cambia qué cargos cuentan como atraso, así que sólo se toca si de verdad cambió el ciclo de facturación.",
            .Location = New Point(150, y), .Size = New Size(390, 46),
            .ForeColor = Color.Firebrick})
        y += 54
        AgregarEtiqueta("Prórroga máxima:", y)
        txtDiasProrroga = New TextBox() With {
            .Location = New Point(150, y - 3), .Size = New Size(60, 24)}
        Me.Controls.Add(txtDiasProrroga)
        Me.Controls.Add(New Label() With {
            .Text = "días", .Location = New Point(216, y), .Size = New Size(40, 20)})
        y += 24
        Me.Controls.Add(New Label() With {
            .Text = "Lo más que se le puede aplazar el corte a un cliente que pide tiempo para pagar. El tope se cuenta por periodo, no por prórroga.",
            .Location = New Point(150, y), .Size = New Size(390, 32),
            .ForeColor = Color.DimGray})
        y += 44

        AgregarTitulo("Antenas (diagnóstico de enlace)", y)
        y += 28
        txtUsuarioAntena = AgregarCampo("Usuario:", y)
        y += 32
        txtClaveAntena = AgregarCampo("Contraseña:", y)
        y += 32
        txtClaveAntena.UseSystemPasswordChar = True
        txtPuertoAntena = AgregarCampo("Puerto SSH:", y)
        y += 32
        AgregarEtiqueta("Abrir antena con:", y)
        cboProtocoloAntena = New ComboBox() With {
            .Location = New Point(150, y - 3), .Size = New Size(120, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Only these two exact lowercase strings can ever be selected and saved, because
        ' CargarValores maps anything else to "http".
        cboProtocoloAntena.Items.AddRange(New Object() {"http", "https"})
        Me.Controls.Add(cboProtocoloAntena)
        y += 40

        lblEstado = New Label() With {
            .Location = New Point(20, y), .Size = New Size(520, 34)}
        Me.Controls.Add(lblEstado)
        y += 40

        Dim btnProbar As New Button() With {
            .Text = "Probar conexión", .Location = New Point(20, y), .Size = New Size(150, 30)}
        AddHandler btnProbar.Click, AddressOf btnProbar_Click
        Me.Controls.Add(btnProbar)

        Dim btnGuardar As New Button() With {
            .Text = "Guardar", .Location = New Point(340, y), .Size = New Size(100, 30)}
        AddHandler btnGuardar.Click, AddressOf btnGuardar_Click
        Me.Controls.Add(btnGuardar)

        Dim btnCerrar As New Button() With {
            .Text = "Cerrar", .Location = New Point(448, y), .Size = New Size(92, 30),
            .DialogResult = DialogResult.Cancel}
        Me.Controls.Add(btnCerrar)
        ' With CancelButton set, Esc acts like "Cerrar". Because that button has DialogResult
        ' Cancel, clicking it closes the form when shown as a dialog, without applying or saving
        ' anything.
        Me.CancelButton = btnCerrar
        ' The height follows the last row of buttons, with the same margin as the top.
        Me.ClientSize = New Size(560, y + 30 + 15)
    End Sub

    ''' <summary>
    ''' Section heading spanning the full form width, in a bold copy of the form's font.
    ''' </summary>
    Private Sub AgregarTitulo(ByVal texto As String, ByVal y As Integer)
        Me.Controls.Add(New Label() With {
            .Text = texto, .Location = New Point(20, y), .Size = New Size(520, 20),
            .Font = New Font(Me.Font, FontStyle.Bold)})
    End Sub

    ''' <summary>
    ''' Left-column label at x = 20. Input controls start at x = 150, so labels wider than 125
    ''' pixels would run under them.
    ''' </summary>
    Private Sub AgregarEtiqueta(ByVal texto As String, ByVal y As Integer)
        Me.Controls.Add(New Label() With {
            .Text = texto, .Location = New Point(20, y), .Size = New Size(125, 20)})
    End Sub

    ''' <summary>
    ''' Adds a label and a full-width text box on the same row. The box is placed 3 pixels higher so
    ''' its text lines up with the label text.
    ''' </summary>
    Private Function AgregarCampo(ByVal etiqueta As String, ByVal y As Integer) As TextBox
        AgregarEtiqueta(etiqueta, y)
        Dim txt As New TextBox() With {
            .Location = New Point(150, y - 3), .Size = New Size(390, 24)}
        Me.Controls.Add(txt)
        Return txt
    End Function

#End Region

    Private Sub CargarValores()
        ' Every control is then overwritten from the loaded values, so what the form shows always
        ' matches MikrotikConfiguracion at the moment it opens.
        MikrotikConfiguracion.Cargar(True)
        txtHost.Text = MikrotikConfiguracion.Host
        txtBalanceador.Text = MikrotikConfiguracion.HostBalanceador
        txtPuerto.Text = MikrotikConfiguracion.Puerto.ToString()
        txtUsuario.Text = MikrotikConfiguracion.Usuario
        txtClave.Text = MikrotikConfiguracion.Clave
        txtPerfilActivo.Text = MikrotikConfiguracion.PerfilActivo
        txtListaBloqueo.Text = MikrotikConfiguracion.ListaBloqueo
        txtServidorDhcp.Text = MikrotikConfiguracion.ServidorDhcp
        txtSubida.Text = MikrotikConfiguracion.SubidaPorDefecto
        txtBajada.Text = MikrotikConfiguracion.BajadaPorDefecto
        txtEspera.Text = MikrotikConfiguracion.TiempoEsperaSegundos.ToString()
        chkVelocidadPorCola.Checked = MikrotikConfiguracion.VelocidadPorCola
        chkUsuarioEsMac.Checked = MikrotikConfiguracion.UsuarioHotspotEsMac
        txtDiasProrroga.Text = MikrotikConfiguracion.DiasMaximosProrroga.ToString()
        txtDiaCorte.Text = MikrotikConfiguracion.DiaCorte.ToString()
        txtDiaCargo.Text = MikrotikConfiguracion.DiaCargo.ToString()
        txtUsuarioAntena.Text = MikrotikConfiguracion.UsuarioAntena
        txtClaveAntena.Text = MikrotikConfiguracion.ClaveAntena
        txtPuertoAntena.Text = MikrotikConfiguracion.PuertoAntena.ToString()
        ' The comparison ignores case, so "HTTPS" selects "https", and any other stored value,
        ' such as "ftp", falls back to "http".
        cboProtocoloAntena.SelectedItem = If(MikrotikConfiguracion.ProtocoloAntena.ToLowerInvariant() = "https",
                                             "https", "http")
        ' Picks the item whose mode equals the stored one. If none matches, the combo is left with
        ' no selection, and AplicarValores then keeps the stored mode untouched.
        For Each elemento As ElementoModo In cboModo.Items
            If elemento.Modo = MikrotikConfiguracion.Modo Then
                cboModo.SelectedItem = elemento
                Exit For
            End If
        Next
        ' Neutral grey marks this as information. MostrarEstado later switches the label to red or
        ' green.
        lblEstado.Text = $"Archivo de configuración: {MikrotikConfiguracion.RutaArchivo()}"
        lblEstado.ForeColor = Color.DimGray
    End Sub

    Private Sub cboModo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' SelectedItem is Nothing when the selection is cleared (index -1), so the guard avoids
        ' reading Modo from nothing.
        Dim elemento As ElementoModo = TryCast(cboModo.SelectedItem, ElementoModo)
        If elemento Is Nothing Then
            Exit Sub
        End If
        Select Case elemento.Modo
            Case MikrotikConfiguracion.ModoOperacion.Hotspot
                lblAyudaModo.Text = "El cliente se identifica por su usuario de hotspot (columna 'Usuario router'). El corte lo deshabilita y le tira la sesión."
            Case MikrotikConfiguracion.ModoOperacion.Pppoe
                lblAyudaModo.Text = "El cliente se identifica por su secret PPPoE (columna 'Usuario router'). El corte lo deshabilita y le tira la sesión."
            ' Any mode that is neither Hotspot nor Pppoe gets the fixed-IP text, including modes
            ' added to the enum later.
            Case Else
                lblAyudaModo.Text = "El cliente se identifica por su IP fija. El corte lo mete a la address-list bloqueada por firewall; la velocidad va en su cola simple."
        End Select
    End Sub

    ''' <summary>
    ''' Returns False at the first invalid field, shows why in the status label, and writes nothing.
    ''' Only after every check and the optional confirmation pass are all fields copied into
    ''' MikrotikConfiguracion, so a failure never leaves half the settings changed.
    ''' </summary>
    Private Function AplicarValores() As Boolean
        If String.IsNullOrWhiteSpace(txtHost.Text) Then
            MostrarEstado("Captura el host o la IP del router.", True)
            Return False
        End If
        Dim puerto As Integer
        ' TryParse fails on empty or non-numeric text and on numbers too large for Integer, so
        ' these cases get the same message as 0 or 70000.
        If Not Integer.TryParse(txtPuerto.Text.Trim(), puerto) OrElse puerto <= 0 OrElse puerto > 65535 Then
            MostrarEstado("El puerto SSH debe ser un número entre 1 y 65535.", True)
            Return False
        End If
        Dim puertoAntena As Integer
        If Not Integer.TryParse(txtPuertoAntena.Text.Trim(), puertoAntena) OrElse puertoAntena <= 0 _
                OrElse puertoAntena > 65535 Then
            MostrarEstado("El puerto SSH de las antenas debe ser un número entre 1 y 65535.", True)
            Return False
        End If
        Dim espera As Integer
        If Not Integer.TryParse(txtEspera.Text.Trim(), espera) OrElse espera <= 0 Then
            MostrarEstado("El tiempo de espera debe ser un número de segundos mayor que cero.", True)
            Return False
        End If
        Dim prorroga As Integer
        ' Unlike the day checks below, this upper limit of 31 is a count of days, not a day of the
        ' month.
        If Not Integer.TryParse(txtDiasProrroga.Text.Trim(), prorroga) OrElse prorroga < 1 OrElse prorroga > 31 Then
            MostrarEstado("La prórroga máxima debe ser un número de días entre 1 y 31.", True)
            Return False
        End If
        Dim diaCorte As Integer
        ' The limit is 28 because February has 28 days in most years. Day 30, for instance, would
        ' not exist in February.
        If Not Integer.TryParse(txtDiaCorte.Text.Trim(), diaCorte) OrElse diaCorte < 1 OrElse diaCorte > 28 Then
            MostrarEstado("El día del corte debe estar entre 1 y 28, para que exista en todos los meses.", True)
            Return False
        End If
        Dim diaCargo As Integer
        If Not Integer.TryParse(txtDiaCargo.Text.Trim(), diaCargo) OrElse diaCargo < 1 OrElse diaCargo > 28 Then
            MostrarEstado("El día del cargo debe estar entre 1 y 28, para que exista en todos los meses.", True)
            Return False
        End If
        ' Se pide confirmacion: no mueve el corte, mueve el ancla del periodo en curso.
        If diaCargo <> MikrotikConfiguracion.DiaCargo Then
            Dim confirmacion As DialogResult = MessageBox.Show(Me,
                $"Vas a mover el día del cargo del {MikrotikConfiguracion.DiaCargo} al {diaCargo}." & ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) _
                & "Las mensualidades ya emitidas siguen fechadas con el día anterior, así que a partir de ahora el sistema puede leer como vencido un cargo que todavía no lo está —y cortar a quien no debe—." & ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) _
                & "Esto sólo se cambia si de verdad cambió el ciclo de facturación. ¿Continuar?",
                "Cambiar el día del cargo",
                MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
            If confirmacion <> DialogResult.Yes Then
                Return False
            End If
        End If

        ' Read before any assignment, so the mode can be skipped when the combo has no selection
        ' without affecting the other fields.
        Dim elemento As ElementoModo = TryCast(cboModo.SelectedItem, ElementoModo)
        MikrotikConfiguracion.DiaCorte = diaCorte
        MikrotikConfiguracion.DiaCargo = diaCargo
        MikrotikConfiguracion.DiasMaximosProrroga = prorroga
        MikrotikConfiguracion.Host = txtHost.Text.Trim()
        MikrotikConfiguracion.HostBalanceador = txtBalanceador.Text.Trim()
        MikrotikConfiguracion.Puerto = puerto
        MikrotikConfiguracion.Usuario = txtUsuario.Text.Trim()
        ' Passwords are stored exactly as typed, without Trim, so leading or trailing spaces stay
        ' part of the password. Every other text field is trimmed.
        MikrotikConfiguracion.Clave = txtClave.Text
        If elemento IsNot Nothing Then
            MikrotikConfiguracion.Modo = elemento.Modo
        End If
        MikrotikConfiguracion.PerfilActivo = txtPerfilActivo.Text.Trim()
        MikrotikConfiguracion.ListaBloqueo = txtListaBloqueo.Text.Trim()
        MikrotikConfiguracion.ServidorDhcp = txtServidorDhcp.Text.Trim()
        MikrotikConfiguracion.SubidaPorDefecto = txtSubida.Text.Trim()
        MikrotikConfiguracion.BajadaPorDefecto = txtBajada.Text.Trim()
        MikrotikConfiguracion.TiempoEsperaSegundos = espera
        MikrotikConfiguracion.VelocidadPorCola = chkVelocidadPorCola.Checked
        MikrotikConfiguracion.UsuarioHotspotEsMac = chkUsuarioEsMac.Checked
        MikrotikConfiguracion.UsuarioAntena = txtUsuarioAntena.Text.Trim()
        MikrotikConfiguracion.ClaveAntena = txtClaveAntena.Text
        MikrotikConfiguracion.PuertoAntena = puertoAntena
        ' Convert.ToString turns a Nothing item into an empty string instead of throwing.
        MikrotikConfiguracion.ProtocoloAntena = Convert.ToString(cboProtocoloAntena.SelectedItem)
        Return True
    End Function

    Private Sub btnProbar_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The test runs only after the on-screen values have been validated and written into
        ' MikrotikConfiguracion. They stay there even if the user then closes without saving.
        If Not AplicarValores() Then
            Exit Sub
        End If
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Using disposes the service even if the test throws. The Finally block restores the
            ' cursor in that case too, although the exception itself is not caught here.
            Using servicio As New MikrotikServicio()
                Dim resultado As ResultadoMikrotik = servicio.ProbarConexion()
                ' The label turns red on failure and green on success. A successful test also
                ' shows the router's output in the message box.
                MostrarEstado(resultado.Mensaje, Not resultado.Exito)
                If resultado.Exito Then
                    MessageBox.Show(Me, resultado.Mensaje & ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) & resultado.Salida,
                                    "Prueba de conexión", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(Me, resultado.Mensaje, "Prueba de conexión",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End Using
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnGuardar_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' If saving fails, the values already applied to MikrotikConfiguracion remain in memory
        ' and only the file write is lost.
        If Not AplicarValores() Then
            Exit Sub
        End If
        Try
            MikrotikConfiguracion.Guardar()
            MostrarEstado($"Configuración guardada en {MikrotikConfiguracion.RutaArchivo()}.", False)
        Catch ex As Exception
            ' Any exception from Guardar is reported in the label instead of a message box, and
            ' the dialog stays open so the user can retry.
            MostrarEstado("No se pudo guardar la configuración: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Single point that colours the status label: Firebrick for errors, DarkGreen for success.
    ''' </summary>
    Private Sub MostrarEstado(ByVal mensaje As String, ByVal esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

End Class
