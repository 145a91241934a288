Imports MySql.Data.MySqlClient

''' <summary>
''' El catálogo de tipos de reporte. Aquí queda como una tabla que maneja el menú
''' <b>Tipos de reporte</b>. El tipo se elige de la lista y no se escribe a mano
''' en cada reporte.
'''
''' El esquema (<c>reporte_tipo</c> y la columna <c>tipo_id</c> en
''' <c>reporte</c>) lo crea y migra esta clase en caliente. Así se actualiza solo
''' en cada equipo que conecta.
''' </summary>
Public Module ReporteTipos

    ''' <summary>
    ''' Clave fija del único tipo que tiene comportamiento propio: el que se abre
    ''' al dar de alta un cliente sin IP ni MAC.
    ''' </summary>
    Public Const ClaveInstalacion As String = "INSTALACION"

    ''' <summary>
    ''' Los estatus del reporte. Se codifican aquí y no van a la BD como lista
    ''' aparte.
    ''' </summary>
    Public Const StatusActivo As Integer = 0
    Public Const StatusEnProceso As Integer = 1
    Public Const StatusTerminado As Integer = 2

    ''' <summary>
    ''' Once this is True, later calls skip every schema check until forzar is passed. It is only
    ''' set at the end of a full pass, so a pass that throws partway is repeated on the next call.
    ''' </summary>
    Private _verificado As Boolean = False

    ''' <summary>
    ''' Deja listo el catálogo y la columna del reporte. Debe correr antes de
    ''' leer estas tablas, porque en un equipo recién actualizado todavía no
    ''' existen.
    ''' </summary>
    Public Sub Asegurar(conn As MySqlConnection, Optional forzar As Boolean = False)
        ' In read-only mode nothing is created or altered, and the flag is never set, so this exit
        ' is taken on every call. Reads on such a station need the schema to exist already.
        If variables.SoloConsulta Then Exit Sub
        ' forzar repeats the whole pass, and passes the same value to
        ' SeguimientoReportes.Asegurar.
        If _verificado AndAlso Not forzar Then Exit Sub

        ' La clave alfanumérica (VISITA, INSTALACION...) es la forma estable de
        ' nombrar a los tipos del sistema sin depender del id. La descripción
        ' es la que se ve y se puede renombrar; por eso no se usa como llave,
        ' pero sí lleva su índice único.
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `reporte_tipo` (
                `id` int NOT NULL AUTO_INCREMENT,
                `clave` varchar(30) DEFAULT NULL COMMENT 'Clave fija de los tipos con comportamiento propio. NULL en los que se dan de alta a mano.',
                `descripcion` varchar(60) NOT NULL,
                `orden` int NOT NULL DEFAULT '100',
                `activo` tinyint(1) NOT NULL DEFAULT '1',
                `notas` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                UNIQUE KEY `uq_reporte_tipo_clave` (`clave`),
                UNIQUE KEY `uq_reporte_tipo_descripcion` (`descripcion`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3")

        ' ADD COLUMN fails if the column already exists, so each migration checks first. That
        ' keeps the pass safe to repeat.
        If Not MigracionesBD.ExisteColumna(conn, "reporte", "tipo_id") Then
            Datos.Ejecutar(conn, "ALTER TABLE `reporte` ADD COLUMN `tipo_id` int DEFAULT NULL COMMENT 'reporte_tipo.id'")
        End If
        ' The archive table is optional. It only gets the column when it is there.
        If MigracionesBD.ExisteTabla(conn, "reporte_archivo") AndAlso
           Not MigracionesBD.ExisteColumna(conn, "reporte_archivo", "tipo_id") Then
            Datos.Ejecutar(conn, "ALTER TABLE `reporte_archivo` ADD COLUMN `tipo_id` int DEFAULT NULL COMMENT 'reporte_tipo.id'")
        End If

        ' The order matters. The view reads reporte_seguimiento and the pendiente,
        ' fecha_movimiento and tipo_id columns, so every step that creates them must run before
        ' AsegurarVista.
        Sembrar(conn)
        SeguimientoReportes.Asegurar(conn, forzar)
        AsegurarVista(conn)
        _verificado = True
    End Sub

    ''' <summary>
    ''' Runs on every full pass. It only adds rows that are missing and never restores renamed,
    ''' reordered or deactivated types.
    ''' </summary>
    Private Sub Sembrar(conn As MySqlConnection)
        ' Orden como va a salir en el selector.
        Dim base = {
            (Clave:=ClaveInstalacion, Descripcion:="Instalación pendiente", Orden:=10,
             Nota:="Se abre solo al dar de alta un cliente sin IP ni MAC. Para cerrarlo hay que elegir su equipo en los leases del router."),
            (Clave:="VISITA", Descripcion:="Visita técnica", Orden:=20,
             Nota:="Falla reportada por el cliente que se atiende en campo."),
            (Clave:="CONFIG", Descripcion:="Configuración", Orden:=30,
             Nota:="Ajustes en el equipo del cliente o en el router, sin cambio de servicio."),
            (Clave:="CAMBIO_PLAN", Descripcion:="Cambio de plan", Orden:=40,
             Nota:="El cliente pide otro paquete. El cambio se aplica en Modificar clientes.")}
        ' INSERT IGNORE skips a row that clashes with either unique key. If a hand-made type
        ' already uses one of these descriptions, that system type is never created, and
        ' IdPorClave returns 0 for its key.
        For Each t In base
            Datos.Ejecutar(conn, "INSERT IGNORE INTO reporte_tipo (clave, descripcion, orden, activo, notas)
                 VALUES (@clave, @descripcion, @orden, 1, @notas)",
                 Datos.Parametros("@clave", t.Clave, "@descripcion", t.Descripcion, "@orden", t.Orden, "@notas", t.Nota))
        Next
    End Sub

    ''' <summary>
    ''' La vista que se comparte: reportes con sus datos de contacto y su tipo ya
    ''' resuelto a nombre, para no armar la consulta en cada lugar.
    ''' </summary>
    Private Sub AsegurarVista(conn As MySqlConnection)
        ' This is rebuilt on every full pass. The inner join drops reports whose client is not in
        ' vista_clientes. dias counts up to now while fecha_cierre is NULL, so a report opened on
        ' the 1st and still open on the 10th shows 9. The CASE texts must match NombreEstatus.
        Datos.Ejecutar(conn, "
            CREATE OR REPLACE VIEW `vista_reportes` AS
            SELECT r.`id`              AS `No_Reporte`,
                   vc.`Nombre`         AS `nombre`,
                   vc.`Comunidad`      AS `comunidad`,
                   r.`detalles`        AS `detalles`,
                   r.`fecha_alta`      AS `fecha_alta`,
                   vc.`Direccion`      AS `direccion`,
                   vc.`Telefono`       AS `telefono`,
                   vc.`Celular`        AS `celular`,
                   r.`fecha_cierre`    AS `fecha_cierre`,
                   vc.`Clave`          AS `clave`,
                   r.`respuesta`       AS `respuesta`,
                   r.`status`          AS `status`,
                   r.`tipo_id`         AS `tipo_id`,
                   COALESCE(rt.`descripcion`, '(sin clasificar)') AS `tipo`,
                   COALESCE(rt.`clave`, '')                       AS `tipo_clave`,
                   CASE r.`status`
                        WHEN 0 THEN 'Sin atender'
                        WHEN 1 THEN 'En seguimiento'
                        WHEN 2 THEN 'Terminado'
                        ELSE CONCAT('Estatus ', r.`status`) END   AS `estado`,
                   r.`pendiente`                                  AS `pendiente`,
                   r.`fecha_movimiento`                           AS `fecha_movimiento`,
                   DATEDIFF(COALESCE(r.`fecha_cierre`, NOW()), r.`fecha_alta`) AS `dias`,
                   (SELECT COUNT(*) FROM `reporte_seguimiento` sg
                     WHERE sg.`reporte_id` = r.`id`)              AS `movimientos`
              FROM `reporte` r
              JOIN `vista_clientes` vc ON vc.`Clave` = r.`cliente_id`
              LEFT JOIN `reporte_tipo` rt ON rt.`id` = r.`tipo_id`")
    End Sub

    ''' <summary>El catálogo completo para el menú ordenado.</summary>
    Public Function Obtener(Optional soloActivos As Boolean = False) As DataTable
        ' Opens and closes its own connection, unlike the functions that take conn.
        Using conn As MySqlConnection = Datos.AbrirConexion()
            Asegurar(conn)
            ' Only fixed text is concatenated here. The values come from the catalogue itself.
            Return Datos.Consultar(conn,
                "SELECT id, COALESCE(clave,'') AS clave, descripcion, orden, activo, COALESCE(notas,'') AS notas
                   FROM reporte_tipo" & If(soloActivos, " WHERE activo = 1", "") & "
                  ORDER BY orden, descripcion")
        End Using
    End Function

    ''' <summary>
    ''' Los tipos para llenar un combo, sin abrir otra conexión. Los activos y,
    ''' además, el tipo que el reporte ya traía aunque esté inactivo; si se pide,
    ''' con una primera fila para "(sin clasificar)".
    ''' </summary>
    Public Function ParaCombo(conn As MySqlConnection, Optional tipoActual As Integer = 0,
                              Optional incluirSinTipo As Boolean = False) As DataTable
        ' Por si el formulario se abre antes que el catálogo (un equipo sin
        ' actualizar).
        Asegurar(conn)
        ' id = @actual keeps an inactive type selectable for the report that already has it. With
        ' tipoActual 0, no AUTO_INCREMENT id matches, so only active types come back.
        Dim t As DataTable = Datos.Consultar(conn,
            "SELECT id, descripcion FROM reporte_tipo
              WHERE activo = 1 OR id = @actual
              ORDER BY orden, descripcion",
            Datos.Parametros("@actual", tipoActual))
        If incluirSinTipo Then
            ' The placeholder uses id 0, which no catalogue row has. Callers can read 0 as "no
            ' type".
            Dim fila As DataRow = t.NewRow()
            fila("id") = 0
            fila("descripcion") = "(sin clasificar)"
            t.Rows.InsertAt(fila, 0)
        End If
        ' Leaves every row, including the inserted one, unchanged. The table then carries no
        ' pending additions.
        t.AcceptChanges()
        Return t
    End Function

    Public Function IdPorClave(conn As MySqlConnection, clave As String) As Integer
        Asegurar(conn)
        ' clave is unique, so at most one row matches. COALESCE turns "no such key" into 0 instead
        ' of NULL.
        Return Datos.EscalarEntero(conn, "SELECT COALESCE(MIN(id), 0) FROM reporte_tipo WHERE clave = @clave",
            Datos.Parametros("@clave", clave), 0)
    End Function

    ''' <summary>
    ''' El reporte de instalación que siga pendiente de ese cliente (0 = ninguno).
    ''' Por si ya había uno abierto, para no duplicarlo.
    ''' </summary>
    Public Function InstalacionAbiertaDe(conn As MySqlConnection, clienteId As Integer) As Integer
        Dim idTipo = IdPorClave(conn, ClaveInstalacion)
        ' Without the installation type there can be no installation report to find.
        If idTipo <= 0 Then Return 0
        ' If more than one is open, the oldest id wins.
        Return Datos.EscalarEntero(conn,
            "SELECT COALESCE(MIN(id), 0) FROM reporte
              WHERE cliente_id = @cliente AND tipo_id = @tipo AND status <> @terminado",
            Datos.Parametros("@cliente", clienteId, "@tipo", idTipo,
                             "@terminado", StatusTerminado), 0)
    End Function

    ''' <summary>
    ''' La clave del tipo del reporte dado. Para no pedirle al llamador que haga
    ''' un JOIN para una pregunta de una sola columna.
    ''' </summary>
    Public Function ClaveDeReporte(conn As MySqlConnection, reporteId As Integer) As String
        Asegurar(conn)
        Dim v = Datos.Escalar(conn,
            "SELECT COALESCE(rt.clave, '') FROM reporte r
               LEFT JOIN reporte_tipo rt ON rt.id = r.tipo_id
              WHERE r.id = @id",
            Datos.Parametros("@id", reporteId))
        ' Nothing means the report does not exist. An existing report with no type yields '' from
        ' the COALESCE.
        If v Is Nothing OrElse v Is DBNull.Value Then Return ""
        Return Convert.ToString(v)
    End Function

    Public Sub Guardar(id As Integer, descripcion As String, orden As Integer,
                       activo As Boolean, notas As String)
        Using conn As MySqlConnection = Datos.AbrirConexion()
            Asegurar(conn)
            ' A repeated description breaks uq_reporte_tipo_descripcion in both branches.
            If id > 0 Then
                ' Un tipo de sistema (con clave) también se renombra y se oculta,
                ' pero la clave no se toca: es la que el sistema busca.
                Datos.Ejecutar(conn, "UPDATE reporte_tipo SET descripcion = @descripcion, orden = @orden,
                                             activo = @activo, notas = @notas
                      WHERE id = @id",
                      Datos.Parametros("@descripcion", descripcion, "@orden", orden,
                                       "@activo", If(activo, 1, 0), "@notas", notas, "@id", id))
            Else
                ' Hand-made types get a NULL clave. MySQL lets many NULLs share the unique key, so
                ' they never collide with each other.
                Datos.Ejecutar(conn, "INSERT INTO reporte_tipo (clave, descripcion, orden, activo, notas)
                     VALUES (NULL, @descripcion, @orden, @activo, @notas)",
                     Datos.Parametros("@descripcion", descripcion, "@orden", orden,
                                      "@activo", If(activo, 1, 0), "@notas", notas))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Borra un tipo solo si nadie lo usa y no es de los del sistema. Si ya se
    ''' usó, el historial seguiría apuntando a un tipo que no existe, así que se
    ''' oculta en lugar de borrarse; los reportes nuevos ya no lo verán porque el
    ''' selector solo trae los activos.
    ''' </summary>
    Public Function Eliminar(id As Integer) As String
        Using conn As MySqlConnection = Datos.AbrirConexion()
            Asegurar(conn)
            Dim clave As String = Convert.ToString(
                Datos.Escalar(conn, "SELECT COALESCE(clave,'') FROM reporte_tipo WHERE id = @id",
                              Datos.Parametros("@id", id)))
            ' Any non-empty key marks a system type. Those are only hidden, even if unused.
            If clave <> "" Then
                Datos.Ejecutar(conn, "UPDATE reporte_tipo SET activo = 0 WHERE id = @id",
                    Datos.Parametros("@id", id))
                Return "Es un tipo del sistema y no se puede borrar: quedó inactivo, " &
                       "así que ya no aparece al abrir un reporte nuevo."
            End If
            ' Only rows in reporte are counted.
            Dim usos As Integer = Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM reporte WHERE tipo_id = @id",
                Datos.Parametros("@id", id), 0)
            If usos > 0 Then
                Datos.Ejecutar(conn, "UPDATE reporte_tipo SET activo = 0 WHERE id = @id",
                    Datos.Parametros("@id", id))
                Return $"Ya se usó en {usos} reporte(s), así que no se borró: quedó inactivo " &
                       "y ya no aparece al abrir uno nuevo."
            End If
            Datos.Ejecutar(conn, "DELETE FROM reporte_tipo WHERE id = @id",
                Datos.Parametros("@id", id))
        End Using
        ' An empty string means the row was deleted. Any other text explains why it was hidden
        ' instead.
        Return ""
    End Function

    ''' <summary>
    ''' Abre el reporte de instalación pendiente de un cliente y devuelve su
    ''' número. También lo usa <see cref="AbrirPendientesQueYaExistian"/> para
    ''' los clientes que ya venían así.
    ''' </summary>
    Public Function AbrirInstalacionPendiente(conn As MySqlConnection, clienteId As Integer,
                                              detalle As String) As Integer
        ' This does not check for an existing open report; InstalacionAbiertaDe is for that. If
        ' the type is missing, tipo_id is stored as NULL. That report is then unclassified, is not
        ' found as an open installation, and does not hold back billing.
        Dim idTipo As Integer = IdPorClave(conn, ClaveInstalacion)
        Datos.Ejecutar(conn, "INSERT INTO reporte (cliente_id, tipo_id, detalles, status) VALUES (@cliente, @tipo, @detalles, @status)",
            Datos.Parametros("@cliente", clienteId,
                             "@tipo", If(idTipo > 0, CObj(idTipo), Nothing),
                             "@detalles", detalle, "@status", StatusActivo))
        ' LAST_INSERT_ID is per connection, so it must use the same conn as the INSERT.
        Return Datos.EscalarEntero(conn, "SELECT LAST_INSERT_ID()")
    End Function

    ''' <summary>
    ''' Abre el reporte de instalación de los clientes que ya venían marcados
    ''' como "por instalar" y que no tienen uno abierto. Devuelve cuántos abrió.
    ''' </summary>
    Public Function AbrirPendientesQueYaExistian(conn As MySqlConnection) As Integer
        Dim idTipo As Integer = IdPorClave(conn, ClaveInstalacion)
        If idTipo <= 0 Then Return 0

        ' NOT EXISTS skips clients that already have an open installation. Running this twice
        ' opens nothing new the second time.
        Dim clientes As DataTable = Datos.Consultar(conn,
            "SELECT c.id, c.nombre, c.fecha_alta,
                    COALESCE(com.descripcion,'') AS comunidad,
                    COALESCE(c.direccion,'')     AS direccion,
                    COALESCE(p.nombre,'')        AS plan,
                    COALESCE(c.ip,'')            AS ip,
                    COALESCE(c.mac,'')           AS mac
               FROM cliente c
               LEFT JOIN comunidad com ON com.id = c.id_comunidad
               LEFT JOIN plan_servicio p ON p.id = c.plan_id
              WHERE c.estatus = 2
                AND NOT EXISTS (SELECT 1 FROM reporte r
                                 WHERE r.cliente_id = c.id AND r.tipo_id = @tipo AND r.status <> @terminado)",
            Datos.Parametros("@tipo", idTipo, "@terminado", StatusTerminado))

        Dim abiertos As Integer = 0
        For Each fila As DataRow In clientes.Rows
            Dim d As New Text.StringBuilder()
            d.AppendLine("Instalación pendiente que ya venía marcada en el sistema.")
            ' fecha_alta may be NULL; the line is then left out.
            If Not fila.IsNull("fecha_alta") Then
                d.AppendLine($"Dado de alta el {Convert.ToDateTime(fila("fecha_alta")):dd/MM/yyyy}.")
            End If
            Dim plan As String = Convert.ToString(fila("plan"))
            If plan <> "" Then d.AppendLine($"Paquete: {plan}")
            Dim domicilio As String = Convert.ToString(fila("direccion"))
            If domicilio <> "" Then d.AppendLine($"Domicilio: {domicilio}")
            Dim ip As String = Convert.ToString(fila("ip"))
            Dim mac As String = Convert.ToString(fila("mac"))
            ' The IP/MAC line only appears when at least one of the two was captured.
            If ip <> "" OrElse mac <> "" Then
                d.AppendLine($"Ya trae capturado: IP {If(ip = "", "(sin capturar)", ip)} / MAC {If(mac = "", "(sin capturar)", mac)}")
            End If
            ' Trim removes the line break left by the last AppendLine.
            AbrirInstalacionPendiente(conn, Convert.ToInt32(fila("id")), d.ToString().Trim())
            abiertos += 1
        Next
        Return abiertos
    End Function

End Module
