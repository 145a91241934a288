' Brings the MySQL schema for the router features up to date on an open connection. It adds
' missing columns to cliente and creates the log, topology, diagnostic, internet-link and
' daily-review tables. It then runs the Asegurar of MikrotikReintentos and Prorrogas. Each step
' can be repeated: tables use CREATE TABLE IF NOT EXISTS, and columns and indexes are added only
' when information_schema does not list them. A module-wide flag makes the work happen once per
' process. Registrar writes one log row per router operation and never lets a logging failure
' reach the caller.
Imports MySql.Data.MySqlClient

Public Module MikrotikEsquema

    ''' <summary>
    ''' Each tuple holds a column name and the SQL definition text that is appended verbatim after
    ''' it in ALTER TABLE ADD COLUMN. Columns are added in array order, and only those the table
    ''' lacks.
    ''' </summary>
    Private ReadOnly ColumnasCliente As (String, String)() = {
        ("mac", "varchar(20) DEFAULT NULL COMMENT 'MAC del equipo del cliente, para el lease fijo'"),
        ("usuario_mk", "varchar(60) DEFAULT NULL COMMENT 'Identificador del cliente en el router (usuario hotspot / secret PPPoE)'"),
        ("velocidad_subida", "varchar(10) DEFAULT NULL COMMENT 'Velocidad de subida contratada, formato RouterOS (5M)'"),
        ("velocidad_bajada", "varchar(10) DEFAULT NULL COMMENT 'Velocidad de bajada contratada, formato RouterOS (10M)'"),
        ("emisor_id", "int DEFAULT NULL COMMENT 'Emisor del que cuelga el cliente (comunidad_dispositivo.id)'")
    }

    ''' <summary>
    ''' en_trazo and modelo also appear in the CREATE TABLE, so on a freshly created table only
    ''' auditoria is added. Older tables get whichever of the three they lack.
    ''' </summary>
    Private ReadOnly ColumnasDispositivo As (String, String)() = {
        ("en_trazo", "tinyint(1) NOT NULL DEFAULT '1' COMMENT 'Si cuenta para el recorrido del diagnóstico'"),
        ("modelo", "varchar(60) DEFAULT NULL COMMENT 'Modelo reportado por el router (platform)'"),
        ("auditoria", $"varchar(12) NOT NULL DEFAULT '{Auditoria.Enlace}' COMMENT 'Qué se le revisa cada mañana: internet | enlace | ninguna'")
    }

    ''' <summary>
    ''' The auditoria default here is internet, while devices default to enlace. Every column after
    ''' the base CREATE TABLE comes only through this list.
    ''' </summary>
    Private ReadOnly ColumnasEnlace As (String, String)() = {
        ("auditoria", $"varchar(12) NOT NULL DEFAULT '{Auditoria.Internet}' COMMENT 'Qué se le revisa cada mañana: internet | enlace | ninguna'"),
        ("marca_id", "int DEFAULT NULL COMMENT 'Marca del equipo (equipo_marca)'"),
        ("modelo_id", "int DEFAULT NULL COMMENT 'Modelo del equipo (equipo_modelo)'"),
        ("mac", "varchar(20) DEFAULT NULL COMMENT 'MAC del módem'"),
        ("firmware", "varchar(30) DEFAULT NULL COMMENT 'Version reportada por el equipo'"),
        ("visto_router", "tinyint(1) NOT NULL DEFAULT '0' COMMENT 'Si el router lo reporto en el ultimo inventario'"),
        ("fecha_inventario", "datetime DEFAULT NULL COMMENT 'Ultima vez que se le vio en la red'")
    }

    ''' <summary>
    ''' Shared by every caller for the life of the process. It is set only after every step
    ''' finishes, so an exception leaves it False and the next call runs all steps again.
    ''' </summary>
    Private _verificado As Boolean = False

    Public Sub Asegurar(conn As MySqlConnection, Optional forzar As Boolean = False)
        ' In read-only mode no DDL runs at all. forzar repeats the checks even when they already
        ' passed in this process.
        If variables.SoloConsulta OrElse (_verificado AndAlso Not forzar) Then Exit Sub

        AgregarColumnasCliente(conn)
        CrearBitacora(conn)
        CrearTopologia(conn)
        CrearDiagnostico(conn)
        CrearEnlaces(conn)
        CrearRevisionDiaria(conn)
        ' These run after the tables above, on the same connection.
        MikrotikReintentos.Asegurar(conn)
        Prorrogas.Asegurar(conn)

        _verificado = True
    End Sub

    Private Sub CrearEnlaces(conn As MySqlConnection)
        Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `enlace_internet` (
                `id` int NOT NULL AUTO_INCREMENT,
                `nombre` varchar(60) NOT NULL,
                `ip` varchar(20) NOT NULL,
                `proveedor` varchar(60) DEFAULT NULL,
                `activo` tinyint(1) NOT NULL DEFAULT '1',
                `orden` int NOT NULL DEFAULT '0',
                `notas` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                UNIQUE KEY `uq_enlace_ip` (`ip`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3")

        For Each col In ColumnasEnlace
            If Not ExisteColumna(conn, "enlace_internet", col.Item1) Then
                Ejecutar(conn, $"ALTER TABLE `enlace_internet` ADD COLUMN `{col.Item1}` {col.Item2}")
                ' When auditoria is first added, every existing row takes the default 'internet'.
                ' Inactive links are then switched to 'ninguna'. With three links, one of them
                ' activo = 0, this leaves two 'internet' and one 'ninguna'. The update runs only
                ' at creation time, so later edits are never overwritten.
                If col.Item1 = "auditoria" Then
                    Ejecutar(conn, $"UPDATE `enlace_internet` SET `auditoria` = '{Auditoria.Ninguna}' WHERE `activo` = 0")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Needs the cliente table to already exist. If an ALTER fails, the exception leaves Asegurar
    ''' before _verificado is set.
    ''' </summary>
    Private Sub AgregarColumnasCliente(conn As MySqlConnection)
        For Each col In ColumnasCliente
            If Not ExisteColumna(conn, "cliente", col.Item1) Then
                Using cmd As New MySqlCommand($"ALTER TABLE `cliente` ADD COLUMN `{col.Item1}` {col.Item2}", conn)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    Private Sub CrearRevisionDiaria(conn As MySqlConnection)
        Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `revision_diaria` (
                `id` int NOT NULL AUTO_INCREMENT,
                `fecha` datetime NOT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `bloques` int NOT NULL DEFAULT '0',
                `bloques_con_falla` int NOT NULL DEFAULT '0',
                `equipos` int NOT NULL DEFAULT '0',
                `equipos_caidos` int NOT NULL DEFAULT '0',
                `internet` varchar(20) DEFAULT NULL COMMENT 'SI | NO | DEGRADADO',
                `resumen` text,
                PRIMARY KEY (`id`),
                KEY `idx_revision_diaria_fecha` (`fecha`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3")
    End Sub

    Private Sub CrearBitacora(conn As MySqlConnection)
        Const SQL As String = "
            CREATE TABLE IF NOT EXISTS `mikrotik_bitacora` (
                `id` int NOT NULL AUTO_INCREMENT,
                `fecha` datetime NOT NULL,
                `usuario_id` int DEFAULT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `cliente_id` int DEFAULT NULL,
                `operacion` varchar(30) NOT NULL,
                `identificador` varchar(80) DEFAULT NULL,
                `detalle` varchar(255) DEFAULT NULL,
                `exito` tinyint(1) NOT NULL DEFAULT '0',
                `mensaje` text,
                PRIMARY KEY (`id`),
                KEY `idx_mikrotik_bitacora_cliente` (`cliente_id`),
                KEY `idx_mikrotik_bitacora_fecha` (`fecha`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3"

        ' Runs the statement with its own command, which has the same effect as Ejecutar.
        Using cmd As New MySqlCommand(SQL, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub CrearTopologia(conn As MySqlConnection)
        ' The primary key allows one row per community.
        Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `comunidad_red` (
                `comunidad_id` int NOT NULL,
                `prefijo` varchar(20) DEFAULT NULL COMMENT 'Primeros tres octetos, p. ej. 192.168.13',
                `notas` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`comunidad_id`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3")

        ' The unique key allows the same IP in different communities but not twice within one.
        Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `comunidad_dispositivo` (
                `id` int NOT NULL AUTO_INCREMENT,
                `comunidad_id` int NOT NULL,
                `rol` varchar(30) NOT NULL COMMENT 'emisor_oficina | receptor_comunidad | emisor_cliente | otro',
                `nombre` varchar(60) DEFAULT NULL,
                `ip` varchar(20) NOT NULL,
                `orden` int NOT NULL DEFAULT '0',
                `activo` tinyint(1) NOT NULL DEFAULT '1',
                `en_trazo` tinyint(1) NOT NULL DEFAULT '1',
                `modelo` varchar(60) DEFAULT NULL,
                PRIMARY KEY (`id`),
                UNIQUE KEY `uq_comunidad_dispositivo_ip` (`comunidad_id`, `ip`),
                KEY `idx_comunidad_dispositivo_orden` (`comunidad_id`, `orden`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3")

        For Each col In ColumnasDispositivo
            If Not ExisteColumna(conn, "comunidad_dispositivo", col.Item1) Then
                Ejecutar(conn, $"ALTER TABLE `comunidad_dispositivo` ADD COLUMN `{col.Item1}` {col.Item2}")
                ' Seeding happens only when the column has just been created, so existing choices
                ' are kept on later runs.
                If col.Item1 = "auditoria" Then SembrarAuditoria(conn)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Devices left out of the trace or marked inactive get 'ninguna'. The rest keep the column
    ''' default 'enlace'. For example, a row with en_trazo = 1 and activo = 0 becomes 'ninguna'.
    ''' </summary>
    Private Sub SembrarAuditoria(conn As MySqlConnection)
        Ejecutar(conn, $"
            UPDATE `comunidad_dispositivo`
               SET `auditoria` = '{Auditoria.Ninguna}'
             WHERE `en_trazo` = 0 OR `activo` = 0")
    End Sub

    Private Sub CrearDiagnostico(conn As MySqlConnection)
        ' diagnostico_red holds one header per run. Its rows in diagnostico_detalle point back
        ' through diagnostico_id, which has an index but no foreign key.
        Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `diagnostico_red` (
                `id` int NOT NULL AUTO_INCREMENT,
                `fecha` datetime NOT NULL,
                `comunidad_id` int DEFAULT NULL,
                `cliente_id` int DEFAULT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `resultado` varchar(20) NOT NULL COMMENT 'OK | FALLA',
                `punto_falla` varchar(80) DEFAULT NULL,
                `resumen` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_diagnostico_red_fecha` (`fecha`),
                KEY `idx_diagnostico_red_comunidad` (`comunidad_id`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3")

        Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `diagnostico_detalle` (
                `id` int NOT NULL AUTO_INCREMENT,
                `diagnostico_id` int NOT NULL,
                `orden` int NOT NULL DEFAULT '0',
                `rol` varchar(30) DEFAULT NULL,
                `nombre` varchar(60) DEFAULT NULL,
                `ip` varchar(20) DEFAULT NULL,
                `respondio` tinyint(1) NOT NULL DEFAULT '0',
                `enviados` int DEFAULT NULL,
                `recibidos` int DEFAULT NULL,
                `perdida` int DEFAULT NULL,
                `latencia_ms` decimal(8,2) DEFAULT NULL,
                `detalle` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_diagnostico_detalle_encabezado` (`diagnostico_id`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3")

        ' These indexes are not in the CREATE TABLE text above, so existing tables would never get
        ' them without this check.
        AsegurarIndice(conn, "diagnostico_detalle", "idx_diagnostico_detalle_ip", "`ip`")
        AsegurarIndice(conn, "diagnostico_red", "idx_diagnostico_red_cliente", "`cliente_id`, `fecha`")
    End Sub

    ''' <summary>
    ''' CREATE TABLE IF NOT EXISTS no crea los índices añadidos después de que
    ''' la tabla ya exista, así que se comprueban por separado.
    ''' </summary>
    Private Sub AsegurarIndice(conn As MySqlConnection, tabla As String, nombre As String, columnas As String)
        ' The check is by index name only, so an index with that name on other columns is left as
        ' it is. STATISTICS has one row per indexed column, so a two-column index counts 2. Any
        ' count above zero means it exists.
        Dim SQL As String = "SELECT COUNT(*) FROM information_schema.STATISTICS
              WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @tabla AND INDEX_NAME = @indice"

        Dim cantidad As Integer = Datos.EscalarEntero(conn, SQL, Datos.Parametros("@tabla", tabla, "@indice", nombre), 0)

        If cantidad <= 0 Then
            ' columnas is inserted verbatim, which is why callers pass an already backtick-quoted
            ' list such as "`cliente_id`, `fecha`".
            Ejecutar(conn, $"ALTER TABLE `{tabla}` ADD INDEX `{nombre}` ({columnas})")
        End If
    End Sub

    Private Sub Ejecutar(conn As MySqlConnection, sql As String)
        Using cmd As New MySqlCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Asegurar is not called here, so the mikrotik_bitacora table must already exist. Otherwise
    ''' the insert fails and the Try below swallows the error.
    ''' </summary>
    Public Sub Registrar(conn As MySqlConnection, clienteId As Integer, operacion As String,
                         identificador As String, detalle As String, resultado As ResultadoMikrotik)
        ' Any failure, including a Nothing resultado, ends with no row written and no exception
        ' for the caller.
        Try
            Const SQL As String = "INSERT INTO mikrotik_bitacora
                          (fecha, usuario_id, usuario, cliente_id, operacion, identificador, detalle, exito, mensaje)
                       VALUES
                          (@fecha, @usuarioId, @usuario, @clienteId, @operacion, @identificador, @detalle, @exito, @mensaje)"

            Using cmd As New MySqlCommand(SQL, conn)
                cmd.Parameters.AddWithValue("@fecha", DateTime.Now)
                ' A user id of 0 or below is stored as NULL rather than as a number.
                cmd.Parameters.AddWithValue("@usuarioId", If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@usuario", Sesion.NombreUsuarioActual)
                ' The client id follows the same rule: values of 0 or below become NULL, for
                ' operations not tied to a client.
                cmd.Parameters.AddWithValue("@clienteId", If(clienteId > 0, CType(clienteId, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@operacion", operacion)
                cmd.Parameters.AddWithValue("@identificador", identificador)
                ' detalle is cut to the 255 characters of its column. Nothing becomes an empty
                ' string instead of NULL.
                cmd.Parameters.AddWithValue("@detalle", Recortar(detalle, 255))
                cmd.Parameters.AddWithValue("@exito", If(resultado.Exito, 1, 0))
                ' mensaje goes into a text column, so it is not trimmed.
                cmd.Parameters.AddWithValue("@mensaje", resultado.Mensaje)
                cmd.ExecuteNonQuery()
            End Using

        Catch
            ' La bitácora nunca debe tumbar el cambio que ya se hizo.
        End Try
    End Sub

    Private Function ExisteColumna(conn As MySqlConnection, tabla As String, columna As String) As Boolean
        ' DATABASE() limits the lookup to the current schema, so a table of the same name in
        ' another schema is ignored.
        Const SQL As String = "SELECT COUNT(*) FROM information_schema.COLUMNS
                   WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @tabla AND COLUMN_NAME = @columna"

        Using cmd As New MySqlCommand(SQL, conn)
            cmd.Parameters.AddWithValue("@tabla", tabla)
            cmd.Parameters.AddWithValue("@columna", columna)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' A 300-character text returns its first 255 characters. Nothing or empty input returns "".
    ''' </summary>
    Private Function Recortar(texto As String, largo As Integer) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        If texto.Length <= largo Then Return texto
        Return texto.Substring(0, largo)
    End Function

End Module
