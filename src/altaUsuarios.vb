Public Class altaUsuarios
    ' Hay dos perfiles: ADMIN (ve y hace todo el sistema) y COLABORADOR (entra
    ' al sistema sin ver el dinero del negocio: cobrado del mes, gastos,
    ' conciliación y acumulados, y en la consulta del corte de caja sólo
    ' alcanza el periodo en curso).
    '
    ' El selector nace al cargar el formulario, debajo de los campos que ya
    ' tiene: el botón se mueve hasta abajo para darle lugar y, si hace falta,
    ' se agranda el formulario. Por defecto queda como estaba: ADMIN.
    Private cmbPerfil As ComboBox

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim nombre As String = txtNombre.Text.Trim()
        Dim usuario As String = txtUsuario.Text.Trim()
        ' The password is not trimmed, so its spaces are kept. One made only of spaces is still
        ' rejected below.
        Dim password As String = txtContraseña.Text

        If String.IsNullOrWhiteSpace(nombre) OrElse String.IsNullOrWhiteSpace(usuario) OrElse String.IsNullOrWhiteSpace(password) Then
            MessageBox.Show(Me, "Por favor completa todos los campos.")
            Exit Sub
        End If

        Dim perfil As String = PerfilSeleccionado()

        Dim rNuevoUsuario As Integer = variables.CrearUsuarioConClavePersonalizada(nombre, usuario, password)
        ' The profile is stored only when the returned id is positive.
        If rNuevoUsuario > 0 Then
            ' Se guarda el perfil y se aplican los permisos que corresponden.
            Try
                Using context = Datos.AbrirConexion()
                    PerfilesUsuario.Guardar(context, rNuevoUsuario, perfil)
                    PerfilesUsuario.AplicarPermisos(context, rNuevoUsuario, perfil)
                End Using
                MessageBox.Show(Me, If(perfil = "COLABORADOR",
                    "Queda como COLABORADOR: no ve el dinero del negocio —cobrado del mes, gastos, conciliación, acumulados— ni la configuración del sistema, y en el corte de caja sólo alcanza el periodo de cobros en curso.",
                    "Queda como ADMINISTRADOR: ve todo el sistema."),
                    "Perfil aplicado", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ' El usuario ya quedó creado; un tropiezo al guardar o aplicar
                ' el perfil no debe tumbar el alta, pero se avisa para que no
                ' se le entregue la cuenta sin revisarlo.
                MessageBox.Show(Me, "El usuario se creó, pero no se le pudieron aplicar los permisos de su perfil: " & ex.Message & vbCrLf & vbCrLf &
                    "Revísalo en Gestión de permisos antes de entregarle la cuenta.",
                    "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try
        End If
    End Sub

    Private Function PerfilSeleccionado() As String
        ' If building the selector failed, cmbPerfil stays Nothing and the account falls back to
        ' ADMIN. Index 1 is the second item added below, so reordering the items changes which
        ' profile is saved.
        If cmbPerfil IsNot Nothing AndAlso cmbPerfil.SelectedIndex = 1 Then
            Return "COLABORADOR"
        Else
            Return "ADMIN"
        End If
    End Function

    Private Sub altaUsuarios_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConstruirSelectorDePerfil()
    End Sub

    Private Sub ConstruirSelectorDePerfil()
        Try
            ' With the designer layout, txtContraseña ends at 139, so y = 155; the help text
            ' starts at 185 and ends at 231, and the button moves to 245.
            Dim y As Integer = Math.Max(txtContraseña.Bottom, txtUsuario.Bottom) + 16

            Me.Controls.Add(New Label() With {.Text = "Perfil:", .Location = New Point(txtContraseña.Left - 90, y + 4), .Size = New Size(86, 20), .TextAlign = ContentAlignment.MiddleRight})

            cmbPerfil = New ComboBox() With {
                .Location = New Point(txtContraseña.Left, y),
                .Size = New Size(txtContraseña.Width, 24),
                .DropDownStyle = ComboBoxStyle.DropDownList
            }
            cmbPerfil.Items.Add("Administrador — ve todo")
            cmbPerfil.Items.Add("Colaborador — sin dinero ni configuración")
            cmbPerfil.SelectedIndex = 0
            Me.Controls.Add(cmbPerfil)
            ' Until the button is moved, its old spot (165 to 222) overlaps the selector, so the
            ' new controls are brought to the front.
            cmbPerfil.BringToFront()

            Dim txtAyuda As New Label() With {
                .Location = New Point(txtContraseña.Left, y + 30),
                .Size = New Size(Math.Max(txtContraseña.Width, 260), 46),
                .ForeColor = Drawing.Color.DimGray,
                .Text = "El colaborador cobra y atiende quejas y reportes, pero no ve lo cobrado del mes, los gastos ni los acumulados; del corte de caja sólo alcanza el periodo en curso."
            }
            Me.Controls.Add(txtAyuda)
            txtAyuda.BringToFront()

            Button1.Location = New Point(Button1.Left, txtAyuda.Bottom + 14)

            ' The form only grows and never shrinks. With the default 366-pixel height and the
            ' button ending at 302, nothing changes.
            If Me.ClientSize.Height < Button1.Bottom + 20 Then
                Me.ClientSize = New Size(Me.ClientSize.Width, Button1.Bottom + 20)
            End If
        Catch
        End Try
    End Sub

End Class
