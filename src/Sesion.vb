Imports MySql.Data.MySqlClient
Module Sesion
    ' Variables públicas
    Public UsuarioActualID As Integer = 0
    Public NombreUsuarioActual As String = ""
    ''' <summary>
    ''' Keys compare without regard to case, so a form name matches its permission row in any
    ''' casing.
    ''' </summary>
    Public Permisos As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Public UsuarioWeb As String = "" ' Usuario con acceso al servidor web
    Public ClaveWeb As String = "" ' Contraseña con acceso al servidor web
    Public PerfilActual As String = "ADMIN" ' ADMIN o COLABORADOR

    Public ReadOnly Property EsColaborador As Boolean
        Get
            ' This is an exact, case-sensitive match, so any other value, including the default
            ' ADMIN, skips the profile restriction.
            Return PerfilActual = "COLABORADOR"
        End Get
    End Property

    ' ==================== VALIDACIÓN CENTRALIZADA DE APERTURA ====================
    ' Única fuente de verdad para abrir cualquier formulario del sistema.
    ' Aplica, en orden:
    '   1) Permiso por usuario.
    '   2) Si el perfil es COLABORADOR, no puede abrir formularios vedados por el
    '      catálogo (PerfilesUsuario).
    Public Function PuedeAbrir(nombreFormulario As String) As Boolean
        If String.IsNullOrEmpty(nombreFormulario) Then Return False
        ' 1) Permiso por usuario
        If Not Permisos.ContainsKey(nombreFormulario) OrElse Not Permisos(nombreFormulario) Then
            Return False
        End If
        ' 2) Restricción de perfil
        If EsColaborador AndAlso PerfilesUsuario.EsVedadaParaColaborador(nombreFormulario) Then
            Return False
        End If
        Return True
    End Function

    ' Punto de entrada ÚNICO para abrir un formulario hijo desde CUALQUIER menú o botón:
    ' valida permisos y perfil y, si pasa, abre el formulario ajustándolo al área del MDI.
    Public Sub AbrirFormularioConPermiso(nombreFormulario As String, formulario As Form, mdiParent As Form)
        If PuedeAbrir(nombreFormulario) Then
            ' Cierra las pestañas/formularios que estuvieran abiertos para no acumularlos
            CerrarLasQueEstabanAbiertas(mdiParent)
            formulario.MdiParent = mdiParent
            formulario.Show()
            ' Se asegura de que entre en el área de trabajo ANTES de maximizar:
            ' así Maximized coincide con el área del MDI y nada queda fuera.
            AjustarAlAreaMdi(formulario, mdiParent)
            formulario.WindowState = FormWindowState.Maximized
        Else
            MessageBox.Show(mdiParent, "No tienes permisos para acceder a: " & nombreFormulario)
        End If
    End Sub

    ' Cierra cualquier formulario hijo abierto del MDI antes de abrir uno nuevo
    Public Sub CerrarLasQueEstabanAbiertas(mdiParent As Form)
        If mdiParent Is Nothing Then Exit Sub
        Try
            ' The loop runs over a copy because closing a child changes MdiChildren. Failures are
            ' ignored, and a child whose closing is cancelled stays open.
            For Each f As Form In mdiParent.MdiChildren.ToArray()
                f.Close()
            Next
        Catch
            ' Sin acción
        End Try
    End Sub

    ' ==================== SOLO CONSULTA (HISTÓRICA) ====================
    ' La base HISTÓRICA es de solo consulta. Cuando hay sesión activa con
    ' SoloConsulta, las acciones que modifican datos quedan bloqueadas.
    ' Devuelve True si quedó bloqueada (mostrando el aviso), False si puede seguir.
    Public Function BloqueadoPorSoloConsulta(duenio As IWin32Window, accion As String) As Boolean
        ' Callers must stop the action when this returns True.
        If Not variables.SoloConsulta Then Return False
        MessageBox.Show(duenio, _
        "Estás trabajando sobre la base HISTÓRICA, que es de solo consulta." & vbCrLf & vbCrLf & _
        String.Format("Para {0}, cierra sesión y vuelve a entrar eligiendo la base de operación.", accion), _
        "Solo consulta", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return True
    End Function

    ' ==================== FORMULARIOS MDI CON PESTAÑAS ====================
    ' Nueva pestaña de tamaño fijo para usar dentro de un TabControl (patrón "MDI
    ' interno" usado por los formularios con pestañas).
    Public Function NuevaPestana(pestanas As TabControl, titulo As String) As TabPage
        Dim pg As New TabPage(titulo)
        If pestanas IsNot Nothing Then
            ' A 600x400 TabControl gives a 592x370 page, and neither side goes below 50. Without a
            ' TabControl the page keeps its default size.
            pg.Size = New Size(Math.Max(pestanas.Width - 8, 50), Math.Max(pestanas.Height - 30, 50))
        End If
        Return pg
    End Function

    ' Ajusta el tamaño/posición del formulario hijo para que entre siempre dentro
    ' del área de trabajo del MDI y nada quede fuera de la pantalla.
    Public Sub AjustarAlAreaMdi(formulario As Form, mdiParent As Form)
        If formulario Is Nothing OrElse mdiParent Is Nothing OrElse formulario.WindowState <> FormWindowState.Normal Then Exit Sub

        ' The MdiClient area is preferred because the parent's ClientSize also covers menus and
        ' toolbars.
        Dim area As Size = mdiParent.ClientSize
        For Each ctl As Control In mdiParent.Controls
            Dim cliente As MdiClient = TryCast(ctl, MdiClient)
            If cliente IsNot Nothing Then
                area = cliente.ClientSize
                Exit For
            End If
        Next
        ' A zero area, as with a minimized parent, leaves the form untouched.
        If area.Width <= 0 OrElse area.Height <= 0 Then Exit Sub

        ' A 1200x800 form in a 1000x700 area becomes 1000x700 at 0,0. A form that already fits
        ' keeps its size and position.
        Dim ancho As Integer = Math.Min(formulario.Width, area.Width)
        Dim alto As Integer = Math.Min(formulario.Height, area.Height)
        If ancho <> formulario.Width OrElse alto <> formulario.Height Then
            ' Reduce el mínimo si excedería el área (evita que el MinimumSize impida achicarse)
            If formulario.MinimumSize.Width > ancho OrElse formulario.MinimumSize.Height > alto Then
                formulario.MinimumSize = New Size(Math.Min(formulario.MinimumSize.Width, ancho), Math.Min(formulario.MinimumSize.Height, alto))
            End If
            formulario.Size = New Size(ancho, alto)
            formulario.Location = New Point(0, 0)
        End If
    End Sub

    ' ==================== SINCRONIZAR FORMULARIOS AUTOMÁTICAMENTE ====================
    ' Sincroniza el catálogo completo de formularios (CatalogoFormularios) y otorga
    ' permiso al usuario actual sobre los formularios que se agregan por primera vez.
    Public Sub SincronizarCatalogoFormularios(conn As MySqlConnection)
        ' The read-only archive receives no catalogue writes.
        If variables.SoloConsulta Then Exit Sub
        For Each f As (Nombre As String, Descripcion As String) In CatalogoFormularios.Formularios
            Try
                ' Con la conexión por omisión (filas encontradas), el INSERT de abajo también da 1
                ' para un formulario que ya estaba igual; por eso se pregunta antes si es nuevo.
                Dim esNuevo As Boolean = Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM formularios WHERE nombre_formulario = @nombre",
                                                             Datos.Parametros("@nombre", f.Nombre), 0) = 0
                ' 1. Insertar o actualizar la descripción del formulario en la tabla principal
                Dim actualizado As Integer
                Using cmd As New MySqlCommand("INSERT INTO formularios (nombre_formulario, descripcion) VALUES (@nombre, @descripcion) ON DUPLICATE KEY UPDATE descripcion = VALUES(descripcion)", conn)
                    cmd.Parameters.AddWithValue("@nombre", f.Nombre)
                    cmd.Parameters.AddWithValue("@descripcion", f.Descripcion)
                    ' A result of 1 is taken to mean the form row was newly inserted.
                    actualizado = cmd.ExecuteNonQuery()
                End Using

                ' 2. Si es un formulario nuevo en la BD, dale permiso al usuario actual
                If esNuevo AndAlso actualizado = 1 AndAlso UsuarioActualID > 0 Then
                    Dim formId As Long = 0
                    Using cmdId As New MySqlCommand("SELECT id FROM formularios WHERE nombre_formulario = @nombre", conn)
                        cmdId.Parameters.AddWithValue("@nombre", f.Nombre)
                        Dim result = cmdId.ExecuteScalar()
                        ' A missing row leaves formId at 0, which skips the grant.
                        If result IsNot Nothing Then formId = Convert.ToInt64(result)
                    End Using

                    If formId > 0 Then
                        ' NOT EXISTS keeps any existing row, including a denial, instead of
                        ' replacing it or adding a duplicate.
                        Using cmdPermiso As New MySqlCommand("
                            INSERT INTO permisos (usuario_id, formulario_id, puede_abrir)
                            SELECT @usuario, @formulario, 1
                            FROM DUAL
                            WHERE NOT EXISTS (
                                SELECT 1 FROM permisos WHERE usuario_id = @usuario AND formulario_id = @formulario
                            );", conn)
                            cmdPermiso.Parameters.AddWithValue("@usuario", UsuarioActualID)
                            cmdPermiso.Parameters.AddWithValue("@formulario", formId)
                            cmdPermiso.ExecuteNonQuery()
                        End Using
                    End If
                End If
            Catch ex As Exception
                ' An error on one form is shown and the loop continues with the next.
                MessageBox.Show(Form.ActiveForm, $"Error al sincronizar el formulario '{f.Nombre}': {ex.Message}")
            End Try
        Next
    End Sub

    ' ==================== CARGAR PERMISOS AL INICIAR ====================
    Public Sub cargarPerfiles(conn As MySqlConnection)
        Try
            ' Permisos is left unchanged when there is no user.
            If UsuarioActualID = 0 Then
                MessageBox.Show(Form.ActiveForm, "El ID del usuario no está definido.")
                Return
            End If
            Dim query As String = "
            SELECT f.nombre_formulario, p.puede_abrir 
            FROM permisos p 
            JOIN formularios f ON f.id = p.formulario_id 
            WHERE p.usuario_id = @id"

            Dim cmd As New MySqlCommand(query, conn)
            cmd.Parameters.AddWithValue("@id", UsuarioActualID)

            Dim dr As MySqlDataReader = cmd.ExecuteReader()

            If Permisos Is Nothing Then
                Permisos = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
            End If
            ' The set is cleared only after the query has run, so a previous user's permissions
            ' don't survive a reload. If the query fails, the old set stays.
            Permisos.Clear()

            While dr.Read()
                Dim nombreForm As String = dr("nombre_formulario").ToString()
                Dim permitido As Boolean = Convert.ToBoolean(dr("puede_abrir"))
                ' Assignment is used rather than Add, so a repeated name keeps the last row read.
                Permisos(nombreForm) = permitido
            End While
            ' The reader is closed so the connection can run later commands.
            dr.Close()
        Catch ex As Exception
            MessageBox.Show(Form.ActiveForm, "Error al cargar permisos: " & ex.Message)
        End Try
    End Sub

End Module
