' A connection settings dialog that builds its controls in code, fills them from the current
' server, puerto, user, pass and bd values, and lets the user test or save them. A test opens the
' typed database and reads the usuarios table. When that fails, OfrecerCrear uses ExisteBase to
' tell an unreachable server from a missing base, and with the user's consent CrearBase fills a
' new base from the embedded schema. Saving repeats the test and retries it after a creation. On
' failure it warns, with No as the default, before GuardarConfiguracionConexion is called.
Imports System.Drawing
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

Partial Public Class conexionConfig

    ''' <summary>
    ''' The controls must exist before CargarValoresActuales writes into them.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
        CargarValoresActuales()
    End Sub

    Private Sub ConstruirInterfaz()
        Text = "Configurar conexión a la base de datos"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(430, 320)

        ' Each field advances y by 46 and the last one by 50. The fields sit at 14, 60, 106, 152
        ' and 198, the status label at 248 and the buttons at 294.
        Dim y As Integer = 14
        txtServidor = AgregarCampo("Servidor (nombre o IP)", y) : y += 46
        txtPuerto = AgregarCampo("Puerto", y) : y += 46
        txtUsuario = AgregarCampo("Usuario de MySQL", y) : y += 46
        txtClave = AgregarCampo("Contraseña", y) : y += 46
        txtClave.UseSystemPasswordChar = True
        txtBase = AgregarCampo("Base de datos", y) : y += 50

        lblEstado = New Label With {.Location = New Point(14, y), .Size = New Size(402, 40),
                                    .ForeColor = Color.DimGray}
        Controls.Add(lblEstado)
        y += 46

        btnProbar = New Button With {.Text = "Probar conexión", .Location = New Point(14, y), .Size = New Size(130, 28)}
        AddHandler btnProbar.Click, AddressOf btnProbar_Click
        Controls.Add(btnProbar)

        btnGuardar = New Button With {.Text = "Guardar", .Location = New Point(206, y), .Size = New Size(100, 28)}
        AddHandler btnGuardar.Click, AddressOf btnGuardar_Click
        Controls.Add(btnGuardar)

        ' Its DialogResult together with CancelButton lets Esc or a click close the form with
        ' Cancel, without any handler.
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Location = New Point(316, y), .Size = New Size(100, 28),
                                          .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCerrar)
        CancelButton = btnCerrar
    End Sub

    Private Function AgregarCampo(etiqueta As String, y As Integer) As TextBox
        Controls.Add(New Label With {.Text = etiqueta, .Location = New Point(14, y), .Size = New Size(180, 18)})
        ' The text box sits 3 pixels above its label so their text lines up.
        Dim txt As New TextBox With {.Location = New Point(200, y - 3), .Size = New Size(216, 22)}
        Controls.Add(txt)
        Return txt
    End Function

    Private Sub CargarValoresActuales()
        txtServidor.Text = server
        txtPuerto.Text = puerto
        txtUsuario.Text = user
        txtClave.Text = pass
        txtBase.Text = bd
        MostrarEstado($"Guardada en {RutaConfiguracionActual()}", False)
    End Sub

    ''' <summary>
    ''' Unlike the server-only string in InicializadorBase, this one names the database, so opening
    ''' it also fails when the base is missing. The password goes through the builder property, so
    ''' characters such as a semicolon are quoted instead of splitting the string.
    ''' </summary>
    Private Function CadenaDePrueba() As String
        Dim cadena As New MySqlConnectionStringBuilder(
               $"Server={txtServidor.Text.Trim()};Port={txtPuerto.Text.Trim()};" &
               $"Database={txtBase.Text.Trim()};" &
               $"Uid={txtUsuario.Text.Trim()};" &
               "SslMode=None;AllowPublicKeyRetrieval=True;Connection Timeout=8;")
        cadena.Password = txtClave.Text
        Return cadena.ConnectionString
    End Function

    Private Function Validar() As Boolean
        If txtServidor.Text.Trim() = "" Then
            MostrarEstado("Falta el servidor. Si la base está en esta misma máquina, escribe localhost.", True)
            Return False
        End If
        Dim puertoNum As Integer
        ' Accepts only 1 to 65535, so 0, 70000 or non-numeric text are rejected. The user and the
        ' password are not checked, which allows an empty password.
        If Not Integer.TryParse(txtPuerto.Text.Trim(), puertoNum) OrElse puertoNum <= 0 OrElse puertoNum > 65535 Then
            MostrarEstado("El puerto no es válido. El de MySQL normalmente es 3306.", True)
            Return False
        End If
        If txtBase.Text.Trim() = "" Then
            MostrarEstado("Falta el nombre de la base de datos.", True)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' An empty string means success. Any exception, whether from connecting or from the query,
    ''' comes back as its message.
    ''' </summary>
    Private Function Probar() As String
        Try
            Using cnn As New MySqlConnection(CadenaDePrueba())
                cnn.Open()
                ' Consultar una tabla prueba que la base corresponde a este sistema,
                ' no una cualquiera que tenga permisos para conectarse.
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM usuarios", cnn)
                    cmd.ExecuteScalar()
                End Using
            End Using
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Sub btnProbar_Click(sender As Object, e As EventArgs)
        If Not Validar() Then Return
        Cursor = Cursors.WaitCursor
        MostrarEstado("Probando…", False)
        ' Lets the label repaint with the progress text before Probar blocks the UI thread.
        Application.DoEvents()
        Dim nota As String = Probar()
        Cursor = Cursors.Default
        If nota = "" Then
            MostrarEstado("Conecta bien y la base tiene los usuarios del sistema.", False)
        ElseIf Not OfrecerCrearBase() Then
            MostrarEstado("No conecta: " & nota, True)
        End If
    End Sub

    ''' Si el servidor está bien pero falta la base, pregunta si se crea con el
    ''' esquema inicial. Devuelve si se atendió (creó o el usuario lo canceló).
    Private Function OfrecerCrearBase() As Boolean
        Dim atendido As Boolean
        Dim nota As String = OfrecerCrear(Me, txtServidor.Text.Trim(), txtPuerto.Text.Trim(),
                                          txtUsuario.Text.Trim(), txtClave.Text, txtBase.Text.Trim(), atendido)
        ' The note is shown in red unless it starts with "Base creada", which is the success text
        ' OfrecerCrear returns.
        If nota <> "" Then MostrarEstado(nota, Not nota.StartsWith("Base creada"))
        Return atendido
    End Function

    ''' atendido = se preguntó y se resolvió (creó o no)
    Public Shared Function OfrecerCrear(propietario As IWin32Window, servidor As String,
                                        puerto As String, usuario As String, clave As String,
                                        baseDatos As String, ByRef atendido As Boolean) As String
        ' If the base exists or the server does not respond, this returns "" with atendido False,
        ' leaving the caller's own error in place. Otherwise atendido becomes True whether the
        ' user creates the base, declines, or creation fails.
        atendido = False
        Dim fallo As String = ""
        ' An existing base means the test failed for some other reason, such as a missing usuarios
        ' table, which creating a base cannot solve.
        If ExisteBase(servidor, puerto, usuario, clave, baseDatos, fallo) Then Return ""
        ' Que no conecte no se soluciona creando una base.
        If fallo <> "" Then Return ""
        atendido = True
        If MessageBox.Show(propietario,
                           $"El servidor {servidor} responde, pero no existe la base '{baseDatos}'." & vbCrLf & vbCrLf &
                           "¿Crearla ahora? Se crea con la estructura del sistema y sus catálogos, " &
                           "sin clientes ni pagos: queda lista para empezar a capturar." & vbCrLf & vbCrLf &
                           "Si lo que quieres es pasar a esta máquina una operación que ya existe, " &
                           "NO la crees aquí: hay que restaurar un respaldo de la otra base.",
                           "La base no existe", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return $"La base '{baseDatos}' no existe en {servidor}."
        End If
        ' If the schema fails partway, CrearBase drops a base it had just created, so a retry
        ' starts from nothing.
        Dim crearFallo As String = CrearBase(servidor, puerto, usuario, clave, baseDatos)
        If crearFallo <> "" Then
            MessageBox.Show(propietario, "No se pudo crear la base:" & vbCrLf & vbCrLf & crearFallo,
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return "No se pudo crear la base: " & crearFallo
        End If
        MessageBox.Show(propietario, $"Base '{baseDatos}' creada." & vbCrLf & vbCrLf &
                        "Entra con el usuario admin y contraseña admin, y cámbiala en cuanto puedas " &
                        "desde Alta de usuarios.", "Lista", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The returned text begins with "Base creada", which OfrecerCrearBase relies on to choose
        ' the non-error colour.
        Return "Base creada. Ya puedes entrar con admin / admin."
    End Function

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs)
        If Not Validar() Then Return
        Cursor = Cursors.WaitCursor
        Dim nota As String = Probar()
        Cursor = Cursors.Default
        ' Retests only when the offer was handled. After a creation the second Probar should pass;
        ' after a refusal it fails again and falls through to the warning.
        If nota <> "" AndAlso OfrecerCrearBase() Then nota = Probar()
        ' Button2 makes No the default, so pressing Enter does not save settings that failed the
        ' test.
        If nota <> "" AndAlso MessageBox.Show(Me,
                              "Con estos datos no se pudo conectar:" & vbCrLf & vbCrLf & nota & vbCrLf & vbCrLf &
                              "Si los guardas así, el sistema no va a poder abrir hasta que se corrijan. " &
                              "¿Guardar de todas formas?",
                              "La conexión no responde", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                              MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        ' The password is passed untrimmed, as in CadenaDePrueba, because spaces may be part of
        ' it.
        Dim err As String = GuardarConfiguracionConexion(txtServidor.Text.Trim(), txtPuerto.Text.Trim(),
                                                         txtUsuario.Text.Trim(), txtClave.Text, txtBase.Text.Trim())
        If err <> "" Then
            MostrarEstado("No se pudo guardar: " & err, True)
            Return
        End If
        MessageBox.Show(Me, $"Conexión guardada en {RutaConfiguracionActual()}.",
                        "Listo", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Setting DialogResult to OK tells the caller that the settings were saved.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub MostrarEstado(texto As String, esError As Boolean)
        lblEstado.Text = texto
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DimGray)
    End Sub

End Class
