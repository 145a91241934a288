Imports MySql.Data.MySqlClient

''' <summary>
''' Un pago aplicado al cliente equivocado no se mueve aquí directamente: se
''' PIDE. Una fila en <c>pago_movimiento</c> queda ahí, PENDIENTE, y el rango
''' superior la revisa y la aprueba o la rechaza.
''' </summary>
Public Module MovimientoPago

    ''' <summary>
    ''' The estado column is varchar(12), so a new state name must fit in 12 characters.
    ''' </summary>
    Public Const EstadoPendiente As String = "PENDIENTE"
    Public Const EstadoAutorizado As String = "AUTORIZADO"
    Public Const EstadoRechazado As String = "RECHAZADO"
    Public Const EstadoAplicado As String = "APLICADO"
    Public Const EstadoError As String = "ERROR"

    ''' <summary>
    ''' Same per-process flag as in ConfiguracionSistema: the DDL runs once unless forzar is passed.
    ''' </summary>
    Private _verificado As Boolean = False

    Public Sub Asegurar(conn As MySqlConnection, Optional forzar As Boolean = False)
        If variables.SoloConsulta Then Return
        If _verificado AndAlso Not forzar Then Return
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `pago_movimiento` (
                `id` int NOT NULL AUTO_INCREMENT,
                `fecha` datetime NOT NULL COMMENT 'Cuándo se pidió',
                `usuario` varchar(60) DEFAULT NULL COMMENT 'Quién la pidió',
                `cliente_origen` int NOT NULL COMMENT 'A quien se le aplicó por error',
                `nombre_origen` varchar(120) DEFAULT NULL,
                `cliente_destino` int NOT NULL COMMENT 'A quien le tocaba',
                `nombre_destino` varchar(120) DEFAULT NULL,
                `pagos_ids` varchar(255) NOT NULL COMMENT 'Los renglones de pagos que se mueven',
                `importe` decimal(10,2) NOT NULL,
                `motivo` varchar(255) DEFAULT NULL,
                `estado` varchar(12) NOT NULL DEFAULT 'PENDIENTE',
                `avisado` tinyint(1) NOT NULL DEFAULT 0 COMMENT 'Ya se mandó a Telegram',
                `fecha_resolucion` datetime DEFAULT NULL,
                `usuario_resuelve` varchar(60) DEFAULT NULL,
                `resultado` text COMMENT 'Qué se hizo, con el detalle del router',
                PRIMARY KEY (`id`),
                KEY `idx_pago_movimiento_estado` (`estado`, `avisado`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        _verificado = True
    End Sub

    ''' <summary>
    ''' Los pagos que este cliente ya tiene cobrados: la única cosa que se
    ''' puede transferir, porque el que no está pagado no tiene con qué.
    ''' </summary>
    Public Function PagosCobrados(conn As MySqlConnection, clienteId As Integer) As DataTable
        ' Only payments with fecha_pago set are offered, at most the 40 most recent by payment
        ' date.
        Return Datos.Consultar(conn, "SELECT p.id, p.fecha_cargo, p.fecha_pago, p.cantidad,
                    COALESCE(f.descripcion,'') AS forma,
                    DATE_FORMAT(p.fecha_cargo, '%M %Y') AS mes_que_cubre
               FROM pagos p
               LEFT JOIN formapagos f ON f.id = p.forma_pago
              WHERE p.cliente_id = @id AND p.fecha_pago IS NOT NULL
              ORDER BY p.fecha_pago DESC, p.fecha_cargo DESC
              LIMIT 40",
                               Datos.Parametros("@id", clienteId))
    End Function

    ''' <summary>
    ''' Pide la transferencia. NO la aplica: deja la solicitud en la cola y el
    ''' rango superior decide. Devuelve el id del movimiento.
    ''' </summary>
    Public Function Solicitar(conn As MySqlConnection, clienteOrigen As Integer,
                              clienteDestino As Integer, pagosIds As IEnumerable(Of Integer),
                              motivo As String) As Integer
        Datos.ExigirBaseDeOperacion()
        Asegurar(conn)
        ' Repeated ids are removed first, so the count check below compares against distinct rows.
        Dim ids As List(Of Integer) = pagosIds.Distinct().ToList()
        If ids.Count = 0 Then Throw New ArgumentException("No señalaste ningún pago que mover.")
        If clienteOrigen = clienteDestino Then Throw New ArgumentException("El origen y el destino son el mismo cliente.")

        ' Se vuelve a mirar el origen en este instante: lo que se autorice es
        ' lo que haya ahora, no la foto de hace un rato. Si un pago ya no está
        ' cobrado o no es de ese cliente, no hay de qué mover.
        Dim ahora As String = String.Join(",", ids)
        ' The ids are Integers, so the joined list holds only digits and commas. For example, {12,
        ' 15} becomes "12,15", and the same text is stored in pagos_ids.
        Dim t As DataTable = Datos.Consultar(conn,
            $"SELECT COALESCE(SUM(cantidad),0) AS total, COUNT(*) AS cuantos
                FROM pagos WHERE id IN ({ahora}) AND cliente_id = @origen AND fecha_pago IS NOT NULL",
            Datos.Parametros("@origen", clienteOrigen))
        ' A payment that is missing, unpaid or belongs to another client lowers cuantos. Any
        ' mismatch rejects the whole request instead of moving part of it.
        If Convert.ToInt32(t.Rows(0)("cuantos")) <> ids.Count Then
            Throw New InvalidOperationException("Alguno de esos pagos ya no está cobrado o ya no es de ese cliente. Vuelve a abrir la pantalla.")
        End If
        ' The amount is summed here from the database, not taken from the screen. For example,
        ' payments of 300.00 and 250.00 give 550.00.
        Dim importe As Decimal = Convert.ToDecimal(t.Rows(0)("total"))

        ' The names are copied at request time, so the log shows them as they were then. A client
        ' id with no row stores a NULL name.
        Datos.Ejecutar(conn, "
            INSERT INTO pago_movimiento
                (fecha, usuario, cliente_origen, nombre_origen, cliente_destino, nombre_destino,
                 pagos_ids, importe, motivo, estado, avisado)
            SELECT @fecha, @usuario, @origen, (SELECT nombre FROM cliente WHERE id=@origen),
                   @destino, (SELECT nombre FROM cliente WHERE id=@destino),
                   @ids, @importe, @motivo, @estado, 0",
                       Datos.Parametros("@fecha", Date.Now,
                                        "@usuario", Sesion.NombreUsuarioActual,
                                        "@origen", clienteOrigen, "@destino", clienteDestino,
                                        "@ids", ahora, "@importe", importe,
                                        "@motivo", Recortar(motivo, 255),
                                        "@estado", EstadoPendiente))
        ' LAST_INSERT_ID is kept per connection, so it must run on the same conn right after the
        ' INSERT.
        Return Datos.EscalarEntero(conn, "SELECT LAST_INSERT_ID()", Nothing, 0)
    End Function

    ''' <summary>
    ''' Las solicitudes recientes, para la bitácora de trámites.
    ''' </summary>
    Public Function Solicitudes(conn As MySqlConnection) As DataTable
        Asegurar(conn)
        Return Datos.Consultar(conn, "SELECT id, fecha, usuario, nombre_origen, nombre_destino, importe,
                    estado, fecha_resolucion, usuario_resuelve, LEFT(COALESCE(resultado,''),200) AS resultado,
                    COALESCE(motivo,'') AS motivo
               FROM pago_movimiento ORDER BY id DESC LIMIT 60", Nothing)
    End Function

    Private Function Recortar(texto As String, tope As Integer) As String
        If texto Is Nothing Then Return Nothing
        Dim t As String = texto.Trim()
        ' A blank or whitespace-only motivo is stored as NULL rather than empty text. Longer text
        ' is cut at tope to fit varchar(255).
        If t = "" Then Return Nothing
        Return If(t.Length <= tope, t, t.Substring(0, tope))
    End Function

End Module
