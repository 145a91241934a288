Imports MySql.Data.MySqlClient
Imports System.Windows.Forms

Public Class permisos
    ' Selector de perfil del usuario elegido en el combo: Administrador = ve todo,
    ' Colaborador = sin dinero ni configuración. Se construye por código junto al
    ' combo que ya existe. Evita la re-entrada mientras se carga el valor por código.
    Private cmbPerfil As ComboBox
    Private lblPerfil As Label
    Private btnAplicarPerfil As Button
    Private _cargandoPerfil As Boolean = False

    Private Sub permisos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The selector must exist before the users combo is filled. Binding raises
        ' SelectedIndexChanged, and MostrarPerfil returns early while cmbPerfil is Nothing.
        ConstruirSelectorDePerfil()
        CargarComboUsuarios()

        ' ComboBox1.ValueMember es id (int), así que casteamos
        If TypeOf ComboBox1.SelectedValue Is Integer Then
            Dim idUsuario As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
            MostrarPerfil(idUsuario)
            CargarFormulariosConPermisos(idUsuario)
        End If
    End Sub

    ' --- Selector de perfil: un combo y un botón que se ubican junto al combo de usuarios.
    ' Se construye por código para no depender del Diseñador de Formularios de VB. ---
    Private Sub ConstruirSelectorDePerfil()
        Try
            lblPerfil = New Label With {
                .Text = "Perfil:",
                .Location = New System.Drawing.Point(ComboBox1.Right + 24, ComboBox1.Top + 4),
                .Size = New System.Drawing.Size(50, 20)
            }
            Me.Controls.Add(lblPerfil)

            cmbPerfil = New ComboBox With {
                .Location = New System.Drawing.Point(ComboBox1.Right + 78, ComboBox1.Top),
                .Size = New System.Drawing.Size(320, 24),
                .DropDownStyle = ComboBoxStyle.DropDownList
            }
            cmbPerfil.Items.Add("Administrador — ve todo")          ' indice 0 = ADMIN
            cmbPerfil.Items.Add("Colaborador — sin dinero ni configuración")  ' indice 1 = COLABORADOR
            AddHandler cmbPerfil.SelectedIndexChanged, AddressOf CambiarPerfil
            Me.Controls.Add(cmbPerfil)
            ' Bringing the control to the front keeps it from being covered by the designer
            ' controls.
            cmbPerfil.BringToFront()

            btnAplicarPerfil = New Button With {
                .Text = "Aplicar permisos del perfil",
                .Location = New System.Drawing.Point(cmbPerfil.Right + 10, ComboBox1.Top - 1),
                .Size = New System.Drawing.Size(170, 26)
            }
            ' The button always asks for confirmation before applying the profile.
            AddHandler btnAplicarPerfil.Click, Sub() AplicarPerfilAhora(True)
            Me.Controls.Add(btnAplicarPerfil)
            btnAplicarPerfil.BringToFront()
        Catch
            ' si el formulario no permite crear controles, el selector simplemente no estará
        End Try
    End Sub

    ' Todo perfil distinto de COLABORADOR se muestra como Administrador
    Private Sub MostrarPerfil(ByVal idUsuario As Integer)
        If cmbPerfil Is Nothing Then Return
        Try
            ' Setting SelectedIndex below raises CambiarPerfil. The flag keeps that from opening
            ' the confirmation dialog.
            _cargandoPerfil = True
            Dim perfil As String
            Using cn As MySqlConnection = AbrirConexion()
                perfil = PerfilesUsuario.Del(cn, idUsuario)
            End Using
            ' Any stored value other than "COLABORADOR", including an empty one, shows as
            ' Administrador.
            cmbPerfil.SelectedIndex = If(perfil = "COLABORADOR", 1, 0)
        Catch
            ' If the lookup fails, the combo falls back to Administrador.
            cmbPerfil.SelectedIndex = 0
        Finally
            _cargandoPerfil = False
        End Try
    End Sub

    ' Cambiar el perfil no aplica nada sin avisar: primero pregunta, y recién al
    ' confirmar aplica el perfil.
    Private Sub CambiarPerfil()
        If _cargandoPerfil Then Return   ' ignorar los cambios hechos por programación
        AplicarPerfilAhora(True)
    End Sub

    ' Guarda el perfil elegido en el combo y aplica sus permisos;
    ' con preguntar = True pide confirmación antes.
    Private Sub AplicarPerfilAhora(ByVal preguntar As Boolean)
        ' While the users combo is binding, SelectedValue can be a row object rather than an id,
        ' so nothing is saved until a real integer id is selected.
        If cmbPerfil Is Nothing OrElse Not (TypeOf ComboBox1.SelectedValue Is Integer) Then Return
        Dim idUsuario As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
        ' Only index 1 means COLABORADOR. Any other index, including -1, saves ADMIN.
        Dim perfil = If(cmbPerfil.SelectedIndex = 1, "COLABORADOR", "ADMIN")

        If preguntar Then
            Dim aviso As String
            If perfil = "COLABORADOR" Then
                aviso = "Va a quedar como COLABORADOR: se le RETIRAN el corte del periodo " &
                        "por adeudo, los reportes de pagos, el resumen mensual, la conciliación, " &
                        "ingresos y egresos, la caja, y la configuración del sistema " &
                        "(permisos, usuarios, planes, empresa, contrato, router, mantenimiento " &
                        "y el baúl). En el corte de caja sólo alcanzará el periodo de cobros en curso."
            Else
                aviso = "Va a quedar como ADMINISTRADOR y se le dan TODAS las pantallas " &
                        "del sistema, incluidas las que hoy tuviera sin marcar."
            End If
            If MessageBox.Show(Me, aviso & vbCrLf & vbCrLf & "¿Aplicarlo ahora?", "Perfil del usuario",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                ' The flag is set inside MostrarPerfil, so restoring the stored profile does not
                ' ask again.
                MostrarPerfil(idUsuario) ' reponer el de antes
                Return
            End If
        End If

        Try
            Dim ajustados As Integer
            Using cn As MySqlConnection = AbrirConexion()
                PerfilesUsuario.Guardar(cn, idUsuario, perfil)
                ajustados = PerfilesUsuario.AplicarPermisos(cn, idUsuario, perfil)
            End Using
            ' Reloading the grid shows the permissions the profile just set.
            CargarFormulariosConPermisos(idUsuario)
            MessageBox.Show(Me, $"Perfil aplicado ({ajustados} permiso(s) ajustado(s))." & vbCrLf & vbCrLf &
                            "Si el usuario tiene la sesión abierta, el cambio le toma efecto al volver a entrar.",
                            "Perfil del usuario", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo aplicar el perfil: " & ex.Message)
            MostrarPerfil(idUsuario) ' reponer el de antes
        End Try
    End Sub

    Private Sub CargarFormulariosConPermisos(ByVal idUsuario As Integer)
        Try
            ' La consulta trae todas las pantallas; "tiene_permiso" refleja el permiso guardado
            Dim dt = Datos.Consultar("SELECT f.id, f.nombre_formulario, f.descripcion,
                            IF(p.puede_abrir IS NULL, 0, 1) AS tiene_permiso
                     FROM formularios f
                     LEFT JOIN permisos p ON f.id = p.formulario_id AND p.usuario_id = @idUsuario
                     ORDER BY f.nombre_formulario",
                     Parametros("@idUsuario", idUsuario))

            ' La casilla se liga a una columna Boolean: con el 1/0 de la consulta Mono la pinta sin marcar
            dt.Columns.Add("permiso", GetType(Boolean))
            For Each row As DataRow In dt.Rows
                ' conversión segura, en caso de que sea TinyInt o Boolean
                row("permiso") = (Convert.ToInt32(row("tiene_permiso")) = 1)
            Next

            With DataGridView1
                ' Without clearing the columns and turning off auto-generation, each reload would
                ' add the columns again or duplicate them from the table. The current cell goes first:
                ' Mono's Columns.Clear leaves it on a row that no longer exists (Index was out of range).
                .CurrentCell = Nothing
                .Columns.Clear()
                .AutoGenerateColumns = False
                .DataSource = dt

                ' Columna de casilla (check)
                Dim chkCol As New DataGridViewCheckBoxColumn()
                ' CellValueChanged looks this column up by the name "chkPermiso". Renaming it
                ' breaks saving.
                chkCol.Name = "chkPermiso"
                chkCol.HeaderText = "✔ Permiso"
                chkCol.DataPropertyName = "permiso"
                chkCol.Width = 80
                .Columns.Add(chkCol)

                ' Columna nombre del formulario
                Dim nombreCol As New DataGridViewTextBoxColumn()
                nombreCol.DataPropertyName = "nombre_formulario"
                nombreCol.HeaderText = "Formulario"
                nombreCol.ReadOnly = True
                nombreCol.Width = 150
                .Columns.Add(nombreCol)

                ' Columna descripción
                Dim descCol As New DataGridViewTextBoxColumn()
                descCol.DataPropertyName = "descripcion"
                descCol.HeaderText = "Descripción"
                descCol.ReadOnly = True
                descCol.Width = 300
                .Columns.Add(descCol)

                ' Columna oculta con ID del formulario
                Dim idCol As New DataGridViewTextBoxColumn()
                idCol.DataPropertyName = "id"
                ' CellValueChanged reads the screen id through the name "id".
                idCol.Name = "id"
                idCol.HeaderText = "ID"
                idCol.Visible = False
                DataGridView1.Columns.Add(idCol)
            End With
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar permisos: " & ex.Message)
        End Try
    End Sub

    Private Sub CargarComboUsuarios()
        Try
            Dim dt = Datos.Consultar("SELECT id, nombre FROM usuarios ORDER BY nombre")
            With ComboBox1
                .DataSource = dt
                .DisplayMember = "nombre"
                .ValueMember = "id"
                .SelectedValue = 1 ' si existe un usuario con id = 1
            End With
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar usuarios: " & ex.Message)
        End Try
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        If TypeOf ComboBox1.SelectedValue Is Integer Then
            Dim idUsuario As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
            MostrarPerfil(idUsuario)
            CargarFormulariosConPermisos(idUsuario)
        End If
    End Sub

    Private Sub DataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        ' A negative row index is the header row, which has no screen to save.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = DataGridView1.Columns("chkPermiso").Index Then
            Dim row = DataGridView1.Rows(e.RowIndex)
            Dim idUsuario As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
            Dim idFormulario As Integer = Convert.ToInt32(row.Cells("id").Value)
            Dim estadoCelda = row.Cells("chkPermiso").Value
            ' A DBNull cell is treated as not granted.
            Dim tienePermiso As Boolean = Not IsDBNull(estadoCelda) AndAlso Convert.ToBoolean(estadoCelda)

            GuardarPermiso(idUsuario, idFormulario, tienePermiso)
        End If
    End Sub

    ''' <summary>
    ''' A checkbox click only marks the cell dirty. Committing it here raises CellValueChanged at
    ''' once, so each tick is saved without leaving the cell.
    ''' </summary>
    Private Sub DataGridView1_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView1.CurrentCellDirtyStateChanged
        If DataGridView1.IsCurrentCellDirty Then
            DataGridView1.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' Mono never raises CurrentCellDirtyStateChanged: there the tick is ended here, when the
    ''' checkbox is clicked, so it is saved at once as well and not only on leaving the cell.
    ''' </summary>
    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick
        DataGridView1.EndEdit()
    End Sub

    Private Sub GuardarPermiso(ByVal idUsuario As Integer, ByVal idFormulario As Integer, ByVal tienePermiso As Boolean)
        Try
            Dim sql As String
            If tienePermiso Then
                ' The NOT EXISTS guard makes ticking an already granted screen do nothing, so the
                ' pair never gets a second row.
                sql = "INSERT INTO permisos (usuario_id, formulario_id, puede_abrir)
                       SELECT @idUsuario, @idFormulario, 1
                       FROM DUAL
                       WHERE NOT EXISTS (
                           SELECT 1 FROM permisos WHERE usuario_id = @idUsuario AND formulario_id = @idFormulario
                       )"
            Else
                sql = "DELETE FROM permisos WHERE usuario_id = @idUsuario AND formulario_id = @idFormulario"
            End If

            Datos.Ejecutar(sql, Parametros("@idUsuario", idUsuario, "@idFormulario", idFormulario))
        Catch ex As Exception
            MessageBox.Show(Me, "Error al guardar permiso: " & ex.Message)
        End Try

        ' Reloading from the database after every write, even a failed one, makes the grid show
        ' what is actually stored rather than the clicked value. BeginInvoke: the reload runs once
        ' the grid has finished its own CellValueChanged, not from inside it.
        BeginInvoke(Sub() CargarFormulariosConPermisos(idUsuario))
    End Sub


End Class
