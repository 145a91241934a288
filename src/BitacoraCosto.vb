Public Module BitacoraCosto

    ''' <summary>
    ''' Once set, the CREATE TABLE is not sent again while the process runs.
    ''' </summary>
    Private _verificado As Boolean = False

    Public Sub Asegurar(conn As MySql.Data.MySqlClient.MySqlConnection)
        If _verificado Then Return
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `bitacora_costo` (
                `id` int NOT NULL AUTO_INCREMENT,
                `fecha` datetime NOT NULL,
                `usuario_id` int DEFAULT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `cliente_id` int NOT NULL,
                `cliente_nombre` varchar(60) DEFAULT NULL,
                `costo_anterior` decimal(10,2) DEFAULT NULL,
                `costo_nuevo` decimal(10,2) DEFAULT NULL,
                `motivo` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_bitacora_costo_fecha` (`fecha`),
                KEY `idx_bitacora_costo_cliente` (`cliente_id`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        ' This is set only after Ejecutar returns, so a failed CREATE is attempted again on the
        ' next call.
        _verificado = True
    End Sub

    Public Sub Registrar(conn As MySql.Data.MySqlClient.MySqlConnection,
                         clienteId As Integer, clienteNombre As String,
                         anterior As Decimal, nuevo As Decimal, motivo As String)
        Asegurar(conn)
        Datos.Ejecutar(conn,
            "INSERT INTO bitacora_costo
                (fecha, usuario_id, usuario, cliente_id, cliente_nombre, costo_anterior, costo_nuevo, motivo)
             VALUES (@fecha, @usuarioId, @usuario, @cliente, @nombre, @anterior, @nuevo, @motivo)",
            Datos.Parametros(
                "@fecha", DateTime.Now,
                "@usuarioId", If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value),
                "@usuario", Sesion.NombreUsuarioActual,
                "@cliente", clienteId,
                "@nombre", clienteNombre,
                "@anterior", anterior,
                "@nuevo", nuevo,
                "@motivo", motivo))
    End Sub

    ''' <summary>
    ''' Cambios de costo hechos por otros usuarios desde el último acceso del
    ''' propio usuario, o sea los que el encargado debe conocer. Si no hay
    ''' ningún acceso anterior se regresa vacío para no mostrar el historial
    ''' entero como si fueran pendientes.
    ''' </summary>
    Public Function CambiosDesdeElAccesoAnterior(conn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Asegurar(conn)

        ' The current login is written only after the main window's Load has run this (the login
        ' screen logs it after MDIParent1.Show), so the newest successful login is the previous
        ' one. With no successful login yet there is no row, and the result is Nothing.
        Dim anterior = Datos.Escalar(conn,
            "SELECT fecha FROM log_login
             WHERE usuario_nombre = @usuario AND exito = 1
             ORDER BY fecha DESC LIMIT 1",
            Datos.Parametros("@usuario", variables.userOnline))

        If anterior Is Nothing Then Return New DataTable()

        ' COALESCE turns a NULL usuario into '' so the row still passes the <> test. A bare NULL
        ' comparison would drop it.
        Return Datos.Consultar(conn,
            "SELECT fecha, usuario, cliente_id, cliente_nombre, costo_anterior, costo_nuevo, motivo
             FROM bitacora_costo
             WHERE fecha > @desde AND COALESCE(usuario,'') <> @usuario
             ORDER BY fecha DESC",
            Datos.Parametros("@desde", anterior,
                             "@usuario", Sesion.NombreUsuarioActual))
    End Function

    ''' <summary>
    ''' Muestra un aviso si hubo cambios de costo que el usuario que entra no
    ''' había visto.
    ''' </summary>
    Public Sub AvisarCambiosPendientes(propietario As Form)
        ' Any exception ends the method without showing a message.
        Try
            Dim cambios As DataTable
            Using conn = Datos.AbrirConexion()
                cambios = CambiosDesdeElAccesoAnterior(conn)
            End Using
            ' With no changes, no message box is shown at all.
            If cambios.Rows.Count = 0 Then Return

            Dim texto As New Text.StringBuilder()
            texto.AppendLine($"Se cambió el costo mensual de {cambios.Rows.Count} cliente(s) desde tu acceso anterior:")
            texto.AppendLine()
            For Each fila As DataRow In cambios.Rows
                texto.AppendLine($"  {Convert.ToDateTime(fila("fecha")):dd/MM/yyyy HH:mm}  {Convert.ToString(fila("usuario"))}  ·  {Convert.ToString(fila("cliente_nombre"))} (#{Convert.ToString(fila("cliente_id"))})")
                texto.AppendLine($"      {Convert.ToDecimal(fila("costo_anterior")):C2}  ->  {Convert.ToDecimal(fila("costo_nuevo")):C2}   {Convert.ToString(fila("motivo"))}")
            Next

            MessageBox.Show(propietario, texto.ToString(),
                "Cambios de costo mensual", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch
        End Try
    End Sub

End Module
