' Builds the login dialog in code when the form loads. It moves the designer's picture and title
' onto a blue brand panel on the left, stacks the user, password and database fields on the right,
' and adds a database selector and a connection-setup button. Picking an item in the selector
' calls variables.SeleccionarBase, which sets SoloConsulta and so whether the read-only warning
' shows. OK first checks the chosen database through BaseListaOAtendida and then runs
' validarUsuario1. validarUsuario1 matches the user against the usuarios table, fills Sesion,
' applies permissions and opens MDIParent1. Each login outcome is recorded through log.
Imports MySql.Data.MySqlClient

Partial Public Class PLoginForm1

    '  ESTO INICIALIZA EL SISTEMA DE LOGIN
    ' Un ítem de la lista desplegable de bases; Nombre es el nombre real
    ' de la base de MySQL y el texto es lo que se muestra en la lista.
    Private Class OpcionBase
        Public ReadOnly Nombre As String
        Private ReadOnly _texto As String
        Public Sub New(nombre As String, texto As String)
            Me.Nombre = nombre
            _texto = texto
        End Sub
        ''' <summary>
        ''' The ComboBox shows each item through ToString, so the list displays the friendly text
        ''' while Nombre stays available for selecting the database.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _texto
        End Function
    End Class

    ' Un solo formulario de entrada: el usuario elige la base y escribe usuario
    ' y contraseña en la misma pantalla.
    Private cboBase As ComboBox
    Private lblAvisoBase As Label

    ''' <summary>
    ''' Lays out every control from a running y coordinate, where each placement starts where the
    ''' previous one ended. SuspendLayout and ResumeLayout group all the changes so layout runs once
    ''' at the end.
    ''' </summary>
    Private Sub ArmarPantallaDeAcceso()
        Me.SuspendLayout()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(760, 430)
        Me.BackColor = TemaVisual.Superficie
        Me.Font = TemaVisual.FuenteBase
        Me.Text = "Acceso al sistema"

        ' Panel de marca a la izquierda
        Dim panelMarca As New Panel() With {
            .Location = New Point(0, 0), .Size = New Size(300, Me.ClientSize.Height),
            .BackColor = TemaVisual.Primario}
        Me.Controls.Add(panelMarca)

        ' Reparenting makes the picture's coordinates relative to the 300-pixel brand panel
        ' instead of the form.
        PictureBox1.Parent = panelMarca
        PictureBox1.Image = ImagenDeLaMarca()
        PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
        PictureBox1.BackColor = Color.White
        PictureBox1.Size = New Size(196, 196)
        ' Centers the picture in the panel: (300 - 196) \ 2 = 52 pixels from the left.
        PictureBox1.Location = New Point((300 - PictureBox1.Width) \ 2, 54)
        ' With no resource and no icon the picture is hidden, and the title still sits 26 pixels
        ' below its bounds.
        PictureBox1.Visible = (PictureBox1.Image IsNot Nothing)

        Label1.Parent = panelMarca
        Label1.AutoSize = False
        Label1.Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold)
        Label1.ForeColor = Color.White
        Label1.TextAlign = ContentAlignment.MiddleCenter
        Label1.Text = "Sistema Integral de Administración"
        Label1.SetBounds(16, PictureBox1.Bottom + 26, 268, 26)

        Dim lblVersion As New Label() With {
            .AutoSize = False, .Font = New Font("Segoe UI", 9.5F),
            .ForeColor = Color.FromArgb(170, 200, 240),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Text = String.Format("Versión {0}", ModVersionApp.VersionApp), .Parent = panelMarca}
        lblVersion.SetBounds(16, Label1.Bottom + 4, 268, 22)

        ' Panel derecho: formulario de acceso
        Dim xIz As Integer = 300 + 28
        Dim ancho As Integer = Me.ClientSize.Width - xIz - 28
        Dim y As Integer = 46

        Dim lblTitulo As New Label() With {
            .Text = "Acceso al sistema",
            .Font = New Font("Segoe UI Semibold", 15, FontStyle.Bold),
            .ForeColor = TemaVisual.Primario, .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft}
        lblTitulo.SetBounds(xIz, y, ancho, 34)
        Me.Controls.Add(lblTitulo)
        ' Title occupies 46 to 80, so the first field starts at 80 + 18 = 98.
        y = lblTitulo.Bottom + 18

        ' Each field pair takes 20 + 4 + 26 + 12 = 62 pixels, so the password starts at 160 and
        ' the database label at 222.
        y = ColocarCampo(UsernameLabel, usuario, "Nombre de usuario", xIz, y, ancho)
        y = ColocarCampo(PasswordLabel, contraseña, "Contraseña", xIz, y, ancho)

        Dim lblBase As New Label() With {
            .Text = "Base de datos", .AutoSize = False,
            .ForeColor = TemaVisual.TextoSuave, .TextAlign = ContentAlignment.MiddleLeft}
        lblBase.SetBounds(xIz, y, ancho, 20)
        Me.Controls.Add(lblBase)

        ' DropDownList blocks typed text, so SelectedItem is either an OpcionBase or Nothing.
        cboBase = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboBase.Items.Add(New OpcionBase("wisp_op", "Operación (cobros y cambios)"))
        cboBase.Items.Add(New OpcionBase("wisp", "Histórico — solo consulta"))
        cboBase.SelectedIndex = 0
        ' The handler is attached after SelectedIndex = 0 is set. The initial selection therefore
        ' does not run it, which matters because lblAvisoBase is not created until further down
        ' and the handler writes to it.
        AddHandler cboBase.SelectedIndexChanged, AddressOf cboBase_SelectedIndexChanged
        cboBase.SetBounds(xIz, lblBase.Bottom + 4, ancho, 26)
        Me.Controls.Add(cboBase)
        y = cboBase.Bottom + 10

        lblAvisoBase = New Label() With {
            .ForeColor = TemaVisual.Peligro, .AutoSize = False, .Visible = False}
        lblAvisoBase.SetBounds(xIz, y, ancho, 36)
        Me.Controls.Add(lblAvisoBase)
        y = lblAvisoBase.Bottom + 8

        ' Splits the column into two buttons with a 10-pixel gap: (404 - 10) \ 2 = 197 each.
        Dim ancho2 As Integer = (ancho - 10) \ 2
        OK.SetBounds(xIz, y, ancho2, 34)
        Cancel.SetBounds(xIz + ancho2 + 10, y, ancho2, 34)
        ' Enter triggers OK and Esc triggers Cancel from any field.
        Me.AcceptButton = OK
        Me.CancelButton = Cancel

        Dim btnConexion As Button = ConstruirBotonConexion(OK.Bottom + 10)
        ' SetBounds replaces the provisional location and size from ConstruirBotonConexion with
        ' the full column width.
        btnConexion.SetBounds(xIz, OK.Bottom + 10, ancho, 30)

        ' The window grows only when the stacked controls end below the starting 430 height. The
        ' brand panel is then stretched to match.
        Dim alto As Integer = btnConexion.Bottom + 28
        If Me.ClientSize.Height < alto Then Me.ClientSize = New Size(Me.ClientSize.Width, alto)
        panelMarca.Height = Me.ClientSize.Height

        ' Estilo de los controles heredados
        TemaVisual.EstilarBoton(OK)
        TemaVisual.EstilarBoton(Cancel)
        btnConexion.FlatStyle = FlatStyle.Flat
        btnConexion.BackColor = TemaVisual.Superficie
        btnConexion.ForeColor = TemaVisual.TextoSuave
        btnConexion.FlatAppearance.BorderColor = TemaVisual.Borde
        btnConexion.Cursor = Cursors.Hand
        For Each c As TextBox In {usuario, contraseña}
            c.BorderStyle = BorderStyle.FixedSingle
            c.BackColor = TemaVisual.Superficie
            c.ForeColor = TemaVisual.TextoPrincipal
        Next

        Me.ResumeLayout()
        ' Recentered after layout, because the height may have grown since CenterScreen placed the
        ' window.
        CentrarEnLaPantalla()
        usuario.Focus()
    End Sub

    ' Centra la ventana en el monitor donde está abierta.
    Private Sub CentrarEnLaPantalla()
        ' Math.Max keeps the top-left corner inside the working area when the window is larger
        ' than the monitor.
        Dim area As Rectangle = System.Windows.Forms.Screen.FromControl(Me).WorkingArea
        Me.Location = New Point(area.Left + Math.Max(0, (area.Width - Me.Width) \ 2),
                                area.Top + Math.Max(0, (area.Height - Me.Height) \ 2))
    End Sub

    ' Coloca en cascada una etiqueta y su campo de texto y devuelve y para el siguiente.
    Private Function ColocarCampo(etiqueta As Label, campo As TextBox, texto As String,
                                  x As Integer, y As Integer, ancho As Integer) As Integer
        etiqueta.AutoSize = False
        etiqueta.Text = texto
        etiqueta.ForeColor = TemaVisual.TextoSuave
        etiqueta.TextAlign = ContentAlignment.MiddleLeft
        etiqueta.SetBounds(x, y, ancho, 20)
        campo.SetBounds(x, etiqueta.Bottom + 4, ancho, 26)
        ' Returns the next free y, which is 12 pixels below the text box.
        Return campo.Bottom + 12
    End Function

    ' Imagen de la marca: el recurso incrustado de clientes y, si no está,
    ' el ícono del formulario como respaldo. Devuelve Nothing si no hay ninguno.
    Private Function ImagenDeLaMarca() As Image
        Try
            Dim recursos As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
            ' Matched by suffix and without regard to case, because manifest resource names carry
            ' a namespace prefix in front of the file name.
            Dim nombreRecurso As String = recursos.GetManifestResourceNames().
                FirstOrDefault(Function(r) r.EndsWith("wisp-clientes.jpg", StringComparison.OrdinalIgnoreCase))
            If nombreRecurso IsNot Nothing Then
                Using flujo As System.IO.Stream = recursos.GetManifestResourceStream(nombreRecurso)
                    If flujo IsNot Nothing Then
                        Using original As Image = Image.FromStream(flujo)
                            ' The image is copied into a new Bitmap because an image loaded with
                            ' Image.FromStream needs its stream to stay open, and both Using
                            ' blocks dispose the stream here.
                            Return New Bitmap(original)
                        End Using
                    End If
                End Using
            End If
        Catch
        End Try
        ' Any failure reading the resource falls through to this icon fallback.
        Try
            If Me.Icon IsNot Nothing Then Return Me.Icon.ToBitmap()
        Catch
        End Try
        Return Nothing
    End Function

    ' Devuelve el botón "Configurar conexión" para que el llamador lo acomode.
    Private Function ConstruirBotonConexion(arriba As Integer) As Button
        ' The location and size set here are provisional; the caller sets the final bounds.
        Dim btn As New Button With {
            .Text = "Configurar conexión",
            .Location = New Point(PasswordLabel.Left, arriba),
            .Size = New Size(170, OK.Height)}
        AddHandler btn.Click, AddressOf btnConexion_Click
        Me.Controls.Add(btn)
        Return btn
    End Function

    Private Sub btnConexion_Click(sender As Object, e As EventArgs)
        Using cfg As New conexionConfig()
            ' Cancelling the dialog leaves the selector and variables untouched.
            If cfg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        End Using
        ' Se sincroniza el selector con la base elegida en Configurar conexión.
        For Each item As Object In cboBase.Items
            Dim op As OpcionBase = TryCast(item, OpcionBase)
            ' Setting SelectedItem raises SelectedIndexChanged, which reapplies SeleccionarBase
            ' and the warning. If variables.bd matches no option, or that option is already
            ' selected, nothing changes.
            If op IsNot Nothing AndAlso String.Equals(op.Nombre, variables.bd, StringComparison.OrdinalIgnoreCase) Then
                cboBase.SelectedItem = item
                Exit Sub
            End If
        Next
    End Sub

    Private Sub cboBase_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim op As OpcionBase = TryCast(cboBase.SelectedItem, OpcionBase)
        If op Is Nothing Then Exit Sub
        variables.SeleccionarBase(op.Nombre)
        ' The label is shown only for the read-only database, and its text is cleared otherwise.
        lblAvisoBase.Visible = variables.SoloConsulta
        lblAvisoBase.Text = If(variables.SoloConsulta,
            "Vas a entrar al HISTÓRICO. Puedes consultar todo, pero no se puede cobrar ni modificar nada.",
            "")
    End Sub

    Private Sub UsernameTextBox_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' A blank or whitespace-only user name keeps focus on the user box; anything else moves
        ' focus to the password.
        If Len(Trim(usuario.Text)) = 0 Then
            usuario.Focus()
        Else
            contraseña.Focus()
        End If
    End Sub

    Private Sub PasswordTextBox_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' A blank password sends focus back to the user box. A non-blank one keeps focus on the
        ' password and enables OK.
        If Len(Trim(contraseña.Text)) = 0 Then
            usuario.Focus()
        Else
            contraseña.Focus()

            OK.Enabled = True
        End If
    End Sub

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        ' Credentials are checked only after the database check succeeds.
        If Not BaseListaOAtendida() Then Exit Sub
        validarUsuario1()
    End Sub

    ' Comprueba que la base elegida exista y tenga las tablas que necesita el
    ' sistema. Si no esta configurada, ofrece crearla sola; si le falta algo
    ' importante, se lo dice al usuario sin dejarlo que entre.
    Private Function BaseListaOAtendida() As Boolean
        ' The read-only database skips the existence and creation check entirely.
        If variables.SoloConsulta Then Return True  ' el histórico ya existe

        Dim huboAviso As Boolean
        Me.Cursor = Cursors.WaitCursor
        Dim estado As String = conexionConfig.OfrecerCrear(Me, variables.server, variables.puerto,
                                                            variables.user, variables.pass,
                                                            variables.bd, huboAviso)
        Me.Cursor = Cursors.Default
        ' huboAviso starts False. If the call leaves it False, the database needs nothing and
        ' login continues.
        If Not huboAviso Then Return True  ' esta en orden

        ' Only a message starting with "Base creada" counts as success. Any other notice is shown
        ' and blocks the login.
        If estado.StartsWith("Base creada") Then
            ' La base se acaba de crear; se puede entrar.
            Return True
        Else
            MessageBox.Show(Me, estado & vbCrLf & vbCrLf &
                "Revisa los datos en Configurar conexión.",
                            "No se puede entrar", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        Return False
    End Function

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub validarUsuario1()
        Dim cadena As String = variables.CadenaConexion()
        Dim username As String = usuario.Text.Trim()
        ' Both values are trimmed, so the hash is computed over the password without its
        ' surrounding spaces.
        Dim pass As String = contraseña.Text.Trim()

        ' La contraseña se guarda como SHA-256 en password_hash; se autentica
        ' comparando usuario y password_hash.
        Dim hash As String = variables.CifrarSHA256(pass)

        Using conn As New MySqlConnection(cadena)
            ' Parameters carry the values into the query. LIMIT 1 means only the first matching
            ' row's id is used.
            Dim cmdText As String = "SELECT id FROM usuarios WHERE usuario = @username AND password_hash = @pass2 LIMIT 1"
            Dim cmd As MySqlCommand = New MySqlCommand(cmdText, conn)
            cmd.Parameters.AddWithValue("@username", username)
            cmd.Parameters.AddWithValue("@pass2", hash)
            Try
                conn.Open()
                Dim dr As MySqlDataReader = cmd.ExecuteReader()
                If dr.Read() Then
                    Dim usuarioID As Integer = Convert.ToInt32(dr("id"))

                    variables.userOnline = username
                    Sesion.UsuarioActualID = usuarioID
                    Sesion.NombreUsuarioActual = username
                    Sesion.UsuarioWeb = username
                    Sesion.ClaveWeb = pass
                    ' The reader is closed before the same connection runs the catalog, profile
                    ' and permission commands.
                    dr.Close()
                    ' Alinea el catálogo de formularios antes de aplicar permisos.
                    Sesion.SincronizarCatalogoFormularios(conn)

                    Sesion.PerfilActual = PerfilesUsuario.Del(conn, usuarioID)
                    PerfilesUsuario.AplicarPermisos(conn, usuarioID, Sesion.PerfilActual)

                    ' Carga los perfiles del usuario
                    Sesion.cargarPerfiles(conn)

                    ' The main window is shown before this form hides, and success is logged last.
                    MDIParent1.Show()
                    Me.Hide()
                    log(True, "")
                Else
                    log(False, "Usuario o contraseña incorrectos")
                    MessageBox.Show(Me, "Usuario o contraseña incorrectos")
                End If
            Catch ex As Exception
                log(False, "Error al conectar con la base de datos: " & ex.Message)
                MessageBox.Show(Me, "Error al conectar con la base de datos: " & ex.Message)
            End Try
        End Using
    End Sub

    Private Sub log(exito As Boolean, motivo As String)
        ' Registro de acceso al sistema.
        BitacoraAcceso.Registrar(usuario.Text.Trim(), exito, motivo)
    End Sub

    Private Sub LoginForm1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' All layout is built at load time, so the designer's positions are replaced before the
        ' form is shown.
        ArmarPantallaDeAcceso()
    End Sub

    Private Sub usuario_GotFocus(sender As Object, e As EventArgs) Handles usuario.GotFocus
        ' Al entrar el foco en Usuario se seleccionará el texto mediante Select All
        usuario.SelectAll()
    End Sub

    Private Sub contraseña_GotFocus(sender As Object, e As EventArgs) Handles contraseña.GotFocus
        ' Al entrar el foco en Contraseña se seleccionará el texto mediante Select All
        contraseña.SelectAll()
    End Sub

End Class
