Option Strict On
Option Explicit On

''' <summary>
''' Estado de red (ICMP) de un cliente ANTENA: si respondió cuando se le
''' hizo ping y cuándo. Lo alimentan los diagnósticos y la rutina de la
''' mañana.
''' </summary>
Public Class EstadoCliente
    Public Property ClienteId As Integer
    Public Property Responde As Boolean
    Public Property Fecha As Date
    Public Property PerdidaPorcentaje As Integer
    ''' <summary>
    ''' Stays 0 when the stored latency is NULL, which is the case for every check that did not
    ''' respond.
    ''' </summary>
    Public Property LatenciaMs As Double
    Public Property Origen As String = ""

    Public ReadOnly Property Texto As String
        Get
            Return If(Responde, "Prendido", "Apagado")
        End Get
    End Property
End Class

''' <summary>
''' Foto de la red por cliente y bitácora de las revisiones.
''' <c>cliente_estado_red</c> es la foto de la última revisión de cada
''' cliente. <c>cliente_revision</c> guarda cada revisión del
''' cliente (ping de la mañana o diagnóstico) para ver el historial.
''' </summary>
Public Module EstadoRedCliente

    Public Const OrigenRutina As String = "rutina"
    Public Const OrigenDiagnostico As String = "diagnostico"

    ''' <summary>
    ''' The flag lives per process: once both tables are created, later calls skip the CREATE
    ''' statements. It is set only after both succeed, so a failure is retried on the next call. In
    ''' read-only mode nothing is created and the flag stays off.
    ''' </summary>
    Private _verificado As Boolean = False

    ''' <summary>Crea las tablas si faltan. Se invoca solo.</summary>
    Public Sub Asegurar(conn As MySql.Data.MySqlClient.MySqlConnection)
        If _verificado OrElse variables.SoloConsulta Then Exit Sub
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `cliente_estado_red` (
                `cliente_id` int NOT NULL,
                `responde` tinyint(1) NOT NULL DEFAULT '0',
                `fecha` datetime NOT NULL,
                `perdida` int NOT NULL DEFAULT '0',
                `latencia_ms` double DEFAULT NULL,
                `origen` varchar(20) DEFAULT NULL COMMENT 'rutina | diagnostico',
                PRIMARY KEY (`cliente_id`),
                KEY `idx_estado_red_fecha` (`fecha`),
                KEY `idx_estado_red_responde` (`responde`, `fecha`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `cliente_revision` (
                `id` int NOT NULL AUTO_INCREMENT,
                `cliente_id` int NOT NULL,
                `fecha` datetime NOT NULL,
                `responde` tinyint(1) NOT NULL DEFAULT '0',
                `perdida` int NOT NULL DEFAULT '0',
                `latencia_ms` double DEFAULT NULL,
                `origen` varchar(20) DEFAULT NULL COMMENT 'rutina | diagnostico',
                PRIMARY KEY (`id`),
                KEY `idx_revision_cliente` (`cliente_id`, `fecha`),
                KEY `idx_revision_fecha` (`fecha`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        _verificado = True
    End Sub

    ''' <summary>
    ''' Anota la revisión de un cliente: la actual en
    ''' <c>cliente_estado_red</c> y el log en <c>cliente_revision</c>.
    ''' No estorba al flujo si falla.
    ''' </summary>
    Public Sub Registrar(conn As MySql.Data.MySqlClient.MySqlConnection, clienteId As Integer, ping As ResultadoPing, origen As String)
        ' Invalid ids and missing ping results are ignored without error.
        If clienteId <= 0 OrElse ping Is Nothing Then Exit Sub
        Try
            Asegurar(conn)
            ' cliente_id is the primary key, so this keeps one row per client, overwritten by the
            ' latest check whatever its origin. Latency is stored only when the client answered.
            Datos.Ejecutar(conn,
                "INSERT INTO cliente_estado_red (cliente_id, responde, fecha, perdida, latencia_ms, origen)
                 VALUES (@cliente, @responde, @ahora, @perdida, @latencia, @origen)
                 ON DUPLICATE KEY UPDATE
                    responde = VALUES(responde), fecha = VALUES(fecha),
                    perdida = VALUES(perdida), latencia_ms = VALUES(latencia_ms),
                    origen = VALUES(origen)",
                Datos.Parametros("@cliente", clienteId, "@responde", If(ping.Respondio, 1, 0), "@ahora", Date.Now,
                                 "@perdida", ping.PerdidaPorcentaje, "@latencia", If(ping.Respondio, CType(ping.LatenciaMs, Object), Nothing),
                                 "@origen", origen))
            ' Each call adds one history row. The two inserts are not in a transaction: if this
            ' one fails, the snapshot above is already updated and the Catch hides it.
            Datos.Ejecutar(conn,
                "INSERT INTO cliente_revision (cliente_id, fecha, responde, perdida, latencia_ms, origen)
                 VALUES (@cliente, @ahora, @responde, @perdida, @latencia, @origen)",
                Datos.Parametros("@cliente", clienteId, "@ahora", Date.Now, "@responde", If(ping.Respondio, 1, 0),
                                 "@perdida", ping.PerdidaPorcentaje,
                                 "@latencia", If(ping.Respondio, CType(ping.LatenciaMs, Object), Nothing),
                                 "@origen", origen))
        Catch
            ' El estado de red es auxiliar: si la tabla no existe o no hay
            ' permiso, el diagnóstico mismo no se detiene.
        End Try
    End Sub

    ''' <summary>
    ''' Última revisión de un cliente, o <c>Nothing</c> si nunca se le ha
    ''' checado o la tabla no existe todavía.
    ''' </summary>
    Public Function Obtener(conn As MySql.Data.MySqlClient.MySqlConnection, clienteId As Integer) As EstadoCliente
        If clienteId <= 0 Then Return Nothing
        Try
            Asegurar(conn)
            Dim dt = Datos.Consultar(conn,
                "SELECT responde, fecha, perdida, latencia_ms, COALESCE(origen,'') AS origen
                   FROM cliente_estado_red WHERE cliente_id = @cliente", Datos.Parametros("@cliente", clienteId))
            ' No row means the client has never been checked.
            If dt.Rows.Count = 0 Then Return Nothing
            Dim row = dt.Rows(0)
            Return New EstadoCliente() With {
                .ClienteId = clienteId,
                .Responde = Convert.ToBoolean(row("responde")),
                .Fecha = Convert.ToDateTime(row("fecha")),
                .PerdidaPorcentaje = Convert.ToInt32(row("perdida")),
                .LatenciaMs = If(row.IsNull("latencia_ms"), 0.0, Convert.ToDouble(row("latencia_ms"))),
                .Origen = Convert.ToString(row("origen"))
            }
        Catch
            ' Any error, including a missing table or no permission, also returns Nothing, so
            ' callers cannot tell it apart from a client never checked.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clientes cuya última revisión no respondió, con datos de la
    ''' comunidad/plan y antigüedad en horas. No incluye a los cortados
    ''' desde el panel.
    ''' </summary>
    Public Function Apagados(conn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        ' Unlike Registrar and Obtener, errors here reach the caller.
        Asegurar(conn)
        ' horas counts hours since the last check, not since the client stopped answering. Clients
        ' without a monitoreo_servicio row count as not cut. The oldest checks come first.
        Return Datos.Consultar(conn,
            "SELECT c.id, c.nombre, COALESCE(com.descripcion,'') AS comunidad,
                    COALESCE(c.ip,'') AS ip, COALESCE(p.nombre,'(sin plan)') AS plan,
                    e.fecha, COALESCE(e.origen,'') AS origen,
                    TIMESTAMPDIFF(HOUR, e.fecha, NOW()) AS horas
               FROM cliente_estado_red e
               JOIN cliente c ON c.id = e.cliente_id
               LEFT JOIN comunidad com ON com.id = c.id_comunidad
               LEFT JOIN plan_servicio p ON p.id = c.plan_id
               LEFT JOIN monitoreo_servicio s ON s.cliente_id = c.id
              WHERE e.responde = 0 AND c.estatus = 1
                AND COALESCE(s.cortado, 0) <> 1
              ORDER BY e.fecha, com.descripcion, c.nombre", Nothing)
    End Function

    ''' <summary>
    ''' Cuenta los clientes cortados desde el panel que siguen sin
    ''' responder.
    ''' </summary>
    Public Function CortadosQueNoResponden(conn As MySql.Data.MySqlClient.MySqlConnection) As Integer
        ' This is the counterpart of Apagados: it counts only clients with a monitoreo_servicio
        ' row marked cortado = 1. It returns 0 when there are none.
        Return Datos.EscalarEntero(conn,
            "SELECT COUNT(*) FROM cliente_estado_red e
               JOIN cliente c ON c.id = e.cliente_id
               JOIN monitoreo_servicio s ON s.cliente_id = c.id
              WHERE e.responde = 0 AND c.estatus = 1 AND s.cortado = 1", Nothing, 0)
    End Function

    ''' <summary>
    ''' Historial de revisiones de un cliente (ping de la mañana y
    ''' diagnósticos), del más reciente al más viejo. <paramref name="dias"/>
    ''' acota la ventana hacia atrás.
    ''' </summary>
    Public Function HistorialDeRevisiones(conn As MySql.Data.MySqlClient.MySqlConnection, clienteId As Integer, Optional dias As Integer = 60) As DataTable
        Asegurar(conn)
        ' The window is measured from the database clock, not the local machine's.
        Return Datos.Consultar(conn,
            "SELECT fecha, responde, perdida, latencia_ms, COALESCE(origen,'') AS origen
               FROM cliente_revision
              WHERE cliente_id = @cliente AND fecha >= DATE_SUB(NOW(), INTERVAL @dias DAY)
              ORDER BY fecha DESC", Datos.Parametros("@cliente", clienteId, "@dias", dias))
    End Function

    ''' <summary>
    ''' Estadística de revisiones del cliente: cuántas veces se le ha
    ''' checado la red en los últimos <paramref name="dias"/>, cuántas
    ''' respondió y cuántas se le apagó.
    ''' </summary>
    Public Function EstadisticaDeRevisiones(conn As MySql.Data.MySqlClient.MySqlConnection, clienteId As Integer, Optional dias As Integer = 30) As DataRow
        Asegurar(conn)
        ' In MySQL, responde = 0 evaluates to 1 or 0, so SUM counts the failed checks.
        ' dias_con_falla counts calendar days, not checks: three failures on one day and one on
        ' the next give 2.
        Dim dt = Datos.Consultar(conn,
            "SELECT COUNT(*) AS revisiones,
                    COALESCE(SUM(responde),0) AS respondio,
                    COALESCE(SUM(responde = 0),0) AS apagado,
                    MIN(fecha) AS desde, MAX(fecha) AS hasta,
                    (SELECT COUNT(DISTINCT DATE(fecha)) FROM cliente_revision
                      WHERE cliente_id = @cliente AND responde = 0
                        AND fecha >= DATE_SUB(NOW(), INTERVAL @dias DAY)) AS dias_con_falla
               FROM cliente_revision
              WHERE cliente_id = @cliente AND fecha >= DATE_SUB(NOW(), INTERVAL @dias DAY)",
            Datos.Parametros("@cliente", clienteId, "@dias", dias))
        ' An aggregate without GROUP BY returns one row even with no history: revisiones is 0 and
        ' desde/hasta are NULL.
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
    End Function

    ''' <summary>
    ''' Indica si la tabla <c>cliente_estado_red</c> ya existe.
    ''' </summary>
    Public Function Existe() As Boolean
        Try
            Return Datos.EscalarEntero("SELECT COUNT(*) FROM information_schema.TABLES
                  WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'cliente_estado_red'", Nothing, 0) > 0
        Catch
            ' Any error is reported as the table not existing.
            Return False
        End Try
    End Function

End Module
