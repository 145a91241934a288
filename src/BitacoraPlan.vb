' Keeps a MySQL audit table of plan changes, one row per change, holding the old and new plan
' name, fee and speed, who made the change, the reason and the router state. Asegurar creates the
' table on first use, and every other method calls it before touching the table. Registrar writes
' the row and returns its id. AnotarResultadoRouter later sets the router state and message on
' that id. The two queries read the rows back, either as pending work for all active clients or as
' one client's history.
Imports MySql.Data.MySqlClient

''' <summary>
''' Cada vez que al cliente se le fija un paquete queda una foto
''' aquí: qué cobraba, qué cobra, cuándo y quién lo cambió, y si
''' la velocidad nueva ya se aplicó en el router.
''' </summary>
Public Module BitacoraPlan

    ''' <summary>
    ''' Module-wide flag, so the CREATE runs at most once per process. If Datos.Ejecutar throws, the
    ''' flag stays False and the next call tries again.
    ''' </summary>
    Private _verificado As Boolean = False

    Public Sub Asegurar(conn As MySqlConnection)
        If _verificado Then Return
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `bitacora_plan` (
                `id` int NOT NULL AUTO_INCREMENT,
                `fecha` datetime NOT NULL,
                `usuario_id` int DEFAULT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `cliente_id` int NOT NULL,
                `cliente_nombre` varchar(60) DEFAULT NULL,
                `plan_anterior_id` int DEFAULT NULL,
                `plan_anterior` varchar(60) DEFAULT NULL,
                `tarifa_anterior` decimal(10,2) DEFAULT NULL,
                `velocidad_anterior` varchar(24) DEFAULT NULL,
                `plan_nuevo_id` int DEFAULT NULL,
                `plan_nuevo` varchar(60) DEFAULT NULL,
                `tarifa_nueva` decimal(10,2) DEFAULT NULL,
                `velocidad_nueva` varchar(24) DEFAULT NULL,
                `motivo` varchar(255) NOT NULL,
                `aplicado_router` tinyint(1) NOT NULL DEFAULT '0' COMMENT '0 pendiente, 1 aplicado, 2 no se intento',
                `mensaje_router` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_bitacora_plan_fecha` (`fecha`),
                KEY `idx_bitacora_plan_cliente` (`cliente_id`),
                KEY `idx_bitacora_plan_router` (`aplicado_router`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        _verificado = True
    End Sub

    ''' <summary>
    ''' Values stored in aplicado_router. Any value other than 1 counts as not yet applied in
    ''' PendientesDeAplicar.
    ''' </summary>
    Public Const EstadoPendiente As Integer = 0
    Public Const EstadoAplicado As Integer = 1
    Public Const EstadoNoIntentado As Integer = 2

    ''' <summary>Registra un cambio de paquete y regresa el folio.</summary>
    Public Function Registrar(conn As MySqlConnection, clienteId As Integer, clienteNombre As String,
                              anterior As PlanServicio, velocidadAnterior As String, nuevo As PlanServicio,
                              motivo As String, estadoRouter As Integer) As Integer
        ' @usuarioId goes in as NULL when UsuarioActualID is 0 or less. A null plan is stored as
        ' "(sin paquete)" with fee 0. A plan with Id 0 keeps its name but gets a NULL id. The new
        ' speed is written as Bajada/Subida, so "10M" and "2M" become "10M/2M".
        Asegurar(conn)
        Datos.Ejecutar(conn,
            "INSERT INTO bitacora_plan
                (fecha, usuario_id, usuario, cliente_id, cliente_nombre,
                 plan_anterior_id, plan_anterior, tarifa_anterior, velocidad_anterior,
                 plan_nuevo_id, plan_nuevo, tarifa_nueva, velocidad_nueva, motivo, aplicado_router)
             VALUES
                (@fecha, @usuarioId, @usuario, @cliente, @nombre,
                 @planAnt, @nombreAnt, @tarifaAnt, @velAnt,
                 @planNue, @nombreNue, @tarifaNue, @velNue, @motivo, @estado)",
            Datos.Parametros("@fecha", DateTime.Now,
                "@usuarioId", If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), Nothing),
                "@usuario", Sesion.NombreUsuarioActual,
                "@cliente", clienteId, "@nombre", Recortar(clienteNombre, 60),
                "@planAnt", If(anterior Is Nothing OrElse anterior.Id = 0, Nothing, CType(anterior.Id, Object)),
                "@nombreAnt", If(anterior Is Nothing, "(sin paquete)", anterior.Nombre),
                "@tarifaAnt", If(anterior Is Nothing, 0D, anterior.Tarifa), "@velAnt", velocidadAnterior,
                "@planNue", If(nuevo Is Nothing OrElse nuevo.Id = 0, Nothing, CType(nuevo.Id, Object)),
                "@nombreNue", If(nuevo Is Nothing, "(sin paquete)", nuevo.Nombre),
                "@tarifaNue", If(nuevo Is Nothing, 0D, nuevo.Tarifa),
                "@velNue", If(nuevo Is Nothing, "", $"{nuevo.Bajada}/{nuevo.Subida}"),
                "@motivo", Recortar(motivo, 255), "@estado", estadoRouter))
        ' LAST_INSERT_ID is tracked per MySQL connection, so it must be read on the same conn the
        ' INSERT used, before any other insert runs there.
        Return Datos.EscalarEntero(conn, "SELECT LAST_INSERT_ID()", Nothing, 0)
    End Function

    Public Sub AnotarResultadoRouter(conn As MySqlConnection, folio As Integer, estado As Integer, mensaje As String)
        ' A folio of 0 or less is skipped without a query, for example when Registrar did not
        ' return a real id.
        If folio <= 0 Then Return
        Asegurar(conn)
        Datos.Ejecutar(conn,
            "UPDATE bitacora_plan SET aplicado_router = @estado, mensaje_router = @mensaje WHERE id = @id",
            Datos.Parametros("@estado", estado, "@mensaje", Recortar(mensaje, 255), "@id", folio))
    End Sub

    ''' <summary>
    ''' Cambios de paquete que todavía no llegan al router. Solo de
    ''' clientes activos y solo el más reciente de cada quien.
    ''' </summary>
    Public Function PendientesDeAplicar() As DataTable
        ' Each call opens and disposes its own connection. The DataTable stays usable after the
        ' Using block ends.
        Using conn = Datos.AbrirConexion()
            Asegurar(conn)
            ' The subquery keeps only the highest id per client, so an older pending row is hidden
            ' once a newer change has been applied. Both states 0 and 2 are listed. A client with
            ' no matching cliente row gets estatus 0 through COALESCE and is left out.
            Return Datos.Consultar(conn,
                "SELECT b.id, b.fecha, b.usuario, b.cliente_id, b.cliente_nombre,
                        b.plan_anterior, b.plan_nuevo, b.velocidad_anterior, b.velocidad_nueva,
                        b.motivo, COALESCE(b.mensaje_router,'') AS mensaje_router,
                        COALESCE(c.ip,'') AS ip, COALESCE(com.descripcion,'') AS comunidad
                   FROM bitacora_plan b
                   JOIN (SELECT cliente_id, MAX(id) AS ultimo FROM bitacora_plan GROUP BY cliente_id) u
                     ON u.ultimo = b.id
                   LEFT JOIN cliente c ON c.id = b.cliente_id
                   LEFT JOIN comunidad com ON com.id = c.id_comunidad
                  WHERE b.aplicado_router <> @aplicado AND COALESCE(c.estatus, 0) = 1
                  ORDER BY b.fecha DESC",
                Datos.Parametros("@aplicado", EstadoAplicado))
        End Using
    End Function

    Public Function HistorialDePlanes(clienteId As Integer) As DataTable
        Using conn = Datos.AbrirConexion()
            Asegurar(conn)
            ' Returns every row for the client, newest first. Any router state other than 1 or 2
            ' is labelled as pending.
            Return Datos.Consultar(conn,
                "SELECT fecha, usuario, plan_anterior, tarifa_anterior, velocidad_anterior,
                        plan_nuevo, tarifa_nueva, velocidad_nueva, motivo,
                        CASE aplicado_router WHEN 1 THEN 'Aplicado en el router'
                                             WHEN 2 THEN 'No se intentó'
                                             ELSE 'PENDIENTE en el router' END AS router
                   FROM bitacora_plan
                  WHERE cliente_id = @cliente
                  ORDER BY fecha DESC",
                Datos.Parametros("@cliente", clienteId))
        End Using
    End Function

    ''' <summary>
    ''' Cuts text to the column's varchar size so MySQL never receives an oversized value. Null or
    ''' empty input becomes "", and a 300-character reason keeps its first 255 characters.
    ''' </summary>
    Private Function Recortar(texto As String, largo As Integer) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        If texto.Length <= largo Then Return texto
        Return texto.Substring(0, largo)
    End Function

End Module
