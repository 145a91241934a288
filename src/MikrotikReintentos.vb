Imports MySql.Data.MySqlClient

''' <summary>
''' Cola de operaciones del router (activación o corte) que no se pudieron aplicar en su momento,
''' por ejemplo porque el router no respondía. La base queda al día y el router se pone al hilo
''' después con <see cref="Procesar"/>.
'''
''' La cola deja el pendiente visible y listo para reintentar cuando el router responda. Cuenta los
''' intentos fallidos y guarda el historial de lo resuelto y lo cancelado. La tabla
''' <c>mikrotik_pendiente</c> se crea sola en la primera llamada a <see cref="Asegurar"/>.
'''
''' <see cref="Asegurar"/>, <see cref="Encolar"/> y <see cref="Resolver"/> reciben la conexión abierta
''' de quien llama. <see cref="EncolarSeguro"/>, <see cref="Contar"/>, <see cref="Listar"/>,
''' <see cref="Cancelar"/> y <see cref="Procesar"/> abren la suya.
''' </summary>
Public Module MikrotikReintentos

    Public Const Activacion As String = "ACTIVACION"
    Public Const Corte As String = "CORTE"

    Private Const EstadoPendiente As String = "PENDIENTE"
    Private Const EstadoResuelto As String = "RESUELTO"
    Private Const EstadoCancelado As String = "CANCELADO"

    ''' <summary>Candado del proceso: dos llamadas simultáneas no deben correr el mismo reintento
    ''' al mismo tiempo, porque repetirían los mismos comandos en el router y se pisarían entre
    ''' sí.</summary>
    Private enProceso As Boolean
    Private ReadOnly candado As New Object()

    ''' <summary>Crea la tabla sola si no existe. El PK es <c>id</c>, no <c>cliente_id</c>, para
    ''' poder consultar el historial de pendientes de un cliente a lo largo del tiempo.</summary>
    Public Sub Asegurar(conn As MySqlConnection)
        ' In read-only mode the table is not created, so later queries depend on it already
        ' existing.
        If SoloConsulta Then Exit Sub
        Dim sql As String = "
            CREATE TABLE IF NOT EXISTS `mikrotik_pendiente` (
                `id` int NOT NULL AUTO_INCREMENT,
                `fecha` datetime NOT NULL,
                `cliente_id` int NOT NULL,
                `nombre` varchar(120) DEFAULT NULL,
                `operacion` varchar(20) NOT NULL COMMENT 'ACTIVACION | CORTE',
                `identificador` varchar(80) DEFAULT NULL,
                `motivo` varchar(255) DEFAULT NULL COMMENT 'Por qué no se pudo aplicar en su momento',
                `usuario` varchar(60) DEFAULT NULL,
                `intentos` int NOT NULL DEFAULT '0',
                `ultimo_intento` datetime DEFAULT NULL,
                `ultimo_mensaje` text,
                `estado` varchar(15) NOT NULL DEFAULT 'PENDIENTE' COMMENT 'PENDIENTE | RESUELTO | CANCELADO',
                `fecha_cierre` datetime DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_mikrotik_pendiente_estado` (`estado`, `fecha`),
                KEY `idx_mikrotik_pendiente_cliente` (`cliente_id`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3"
        Using cmd As New MySqlCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Encola una operación del router que no se pudo aplicar. Si el cliente ya tenía un pendiente,
    ''' su último estado deseado manda: lo nuevo reemplaza a lo viejo (un cliente no puede quedar
    ''' activo y cortado al mismo tiempo).
    ''' </summary>
    Public Sub Encolar(conn As MySqlConnection, clienteId As Integer, operacion As String, identificador As String,
                       nombre As String, motivo As String)
        ' Read-only mode, a non-positive client id or a blank identifier queue nothing and raise
        ' no error.
        If SoloConsulta OrElse clienteId <= 0 OrElse String.IsNullOrWhiteSpace(identificador) Then Exit Sub
        Asegurar(conn)

        ' Desplazar cualquier pendiente anterior del cliente: solo queda el último.
        Datos.Ejecutar(conn, "UPDATE mikrotik_pendiente
                SET estado = 'CANCELADO', fecha_cierre = @ahora,
                    ultimo_mensaje = CONCAT('Reemplazado por un pendiente de ', @operacion, ' más reciente.')
              WHERE cliente_id = @cliente AND estado = 'PENDIENTE'",
            Datos.Parametros("@ahora", DateTime.Now, "@operacion", operacion, "@cliente", clienteId))

        ' intentos starts at 1 because the failed attempt that caused the queueing counts, so a
        ' row retried twice without success reads 3. ultimo_mensaje starts as the motive.
        Datos.Ejecutar(conn, "INSERT INTO mikrotik_pendiente
                (fecha, cliente_id, nombre, operacion, identificador, motivo, usuario, intentos, ultimo_intento, ultimo_mensaje, estado)
             VALUES
                (@fecha, @cliente, @nombre, @operacion, @identificador, @motivo, @usuario, 1, @fecha, @motivo, 'PENDIENTE')",
            Datos.Parametros(
                "@fecha", DateTime.Now,
                "@cliente", clienteId,
                "@nombre", Recortar(nombre, 120),
                "@operacion", operacion,
                "@identificador", Recortar(identificador, 80),
                "@motivo", Recortar(motivo, 255),
                "@usuario", Sesion.NombreUsuarioActual))
    End Sub

    ''' <summary>
    ''' Any exception is swallowed, so a failure to queue is silent to the caller.
    ''' </summary>
    Public Sub EncolarSeguro(clienteId As Integer, operacion As String, identificador As String,
                             nombre As String, motivo As String)
        Try
            If SoloConsulta Then Exit Sub
            Using conn As MySqlConnection = Datos.AbrirConexion()
                Encolar(conn, clienteId, operacion, identificador, nombre, motivo)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only pending rows with the same operation are closed, so a pending CORTE survives resolving
    ''' an ACTIVACION. intentos is not increased here, and any error is swallowed.
    ''' </summary>
    Public Sub Resolver(conn As MySqlConnection, clienteId As Integer, operacion As String, mensaje As String)
        Try
            If SoloConsulta Then Exit Sub
            If clienteId <= 0 Then Exit Sub
            Asegurar(conn)
            Datos.Ejecutar(conn, "UPDATE mikrotik_pendiente
                    SET estado = 'RESUELTO', fecha_cierre = @ahora, ultimo_intento = @ahora,
                        ultimo_mensaje = @mensaje
                  WHERE cliente_id = @cliente AND operacion = @operacion AND estado = 'PENDIENTE'",
                Datos.Parametros("@ahora", DateTime.Now, "@mensaje", Recortar(mensaje, 255),
                                 "@cliente", clienteId, "@operacion", operacion))
        Catch
        End Try
    End Sub

    ''' <summary>Cuántas operaciones del router siguen sin aplicarse. Para auditoría rápida.</summary>
    Public Function Contar() As Integer
        ' 0 is also returned in read-only mode and on any error, so it does not prove the queue is
        ' empty.
        Try
            If SoloConsulta Then Return 0
            Using conn As MySqlConnection = Datos.AbrirConexion()
                Asegurar(conn)
                Return Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM mikrotik_pendiente WHERE estado = 'PENDIENTE'", Nothing, 0)
            End Using
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>Historial de pendientes. Con <paramref name="incluirCerrados"/> muestra también lo
    ''' resuelto y lo cancelado para dar trazabilidad; por defecto solo lo pendiente.</summary>
    Public Function Listar(Optional incluirCerrados As Boolean = False) As DataTable
        ' Unlike Contar, errors here reach the caller.
        Using conn As MySqlConnection = Datos.AbrirConexion()
            Asegurar(conn)
            Return Datos.Consultar(conn,
                "SELECT p.id AS Id,
                        p.fecha AS Solicitado,
                        COALESCE(p.nombre, '') AS Cliente,
                        p.operacion AS Operacion,
                        COALESCE(p.identificador, '') AS Identificador,
                        COALESCE(p.motivo, '') AS Motivo,
                        p.intentos AS Intentos,
                        p.ultimo_intento AS `Último intento`,
                        COALESCE(p.ultimo_mensaje, '') AS `Último mensaje`,
                        p.estado AS Estado,
                        p.cliente_id AS ClienteId
                   FROM mikrotik_pendiente p
                  WHERE (@todos = 1 OR p.estado = 'PENDIENTE')
                  ORDER BY (p.estado = 'PENDIENTE') DESC, p.fecha DESC",
                Datos.Parametros("@todos", If(incluirCerrados, 1, 0)))
        End Using
    End Function

    ''' <summary>Aparta un pendiente que el administrador decida no volver a intentar. Queda marcado
    ''' como cancelado para no perder el rastro de por qué ya no se aplica.</summary>
    Public Sub Cancelar(id As Integer, motivo As String)
        ' The estado condition leaves resolved or already cancelled rows unchanged, and an unknown
        ' id changes nothing.
        Using conn As MySqlConnection = Datos.AbrirConexion()
            Datos.Ejecutar(conn, "UPDATE mikrotik_pendiente
                    SET estado = 'CANCELADO', fecha_cierre = @ahora, ultimo_mensaje = @motivo
                  WHERE id = @id AND estado = 'PENDIENTE'",
                Datos.Parametros("@ahora", DateTime.Now, "@motivo", Recortar(motivo, 255), "@id", id))
        End Using
    End Sub

    ''' <summary>
    ''' Intenta aplicar todas las operaciones pendientes del router, con un solo intento de conexión.
    ''' Si el router sigue caído, se deja todo tal cual y solo se anota el intento adicional en cada
    ''' registro. Cada operación aplicada queda además registrada en la bitácora del cliente.
    ''' </summary>
    Public Function Procesar() As ResultadoReintento
        ' Rechazar el segundo intento simultáneo
        SyncLock candado
            ' The flag is only set and cleared under the lock, and the retry itself runs outside
            ' it, so a second caller gets this message at once instead of waiting for the router
            ' work to finish.
            If enProceso Then
                Return New ResultadoReintento With
                    {.Mensaje = "Ya hay un reintento en curso; espera a que termine."}
            End If
            enProceso = True
        End SyncLock

        ' Finally clears the flag even when the retry throws, so one failure never blocks every
        ' later run.
        Try
            Return ProcesarPendientes()
        Finally
            SyncLock candado
                enProceso = False
            End SyncLock
        End Try
    End Function

    Private Function ProcesarPendientes() As ResultadoReintento
        Dim resumen As New ResultadoReintento()
        If SoloConsulta Then Return resumen

        ' Se lee la lista de pendientes y se cierra la conexión antes de intentar conectarse al
        ' router: entremedio pueden tardar segundos, y no hay por qué mantener la de la base ocupada.
        Dim pendientes As List(Of OperacionPendiente)
        ' If the list cannot be read, nothing is sent to the router and the error text is returned
        ' in Mensaje.
        Try
            Using conn As MySqlConnection = Datos.AbrirConexion()
                Asegurar(conn)
                pendientes = LeerPendientes(conn)
            End Using
        Catch ex As Exception
            resumen.Mensaje = "No se pudo consultar la lista de pendientes del router: " & ex.Message
            Return resumen
        End Try

        ' An empty queue returns without connecting to the router, and Mensaje stays empty.
        resumen.Pendientes = pendientes.Count
        If pendientes.Count = 0 Then Return resumen

        Try
            Using servicio As New MikrotikServicio()
                Dim conectado As ResultadoMikrotik = servicio.Conectar()

                ' El router sigue sin responder: se anota SOLO el intento que se acaba de hacer y se
                ' deja todo listo para el próximo ciclo.
                If Not conectado.Exito Then
                    ' Every read row is counted as failed and written through its own connection,
                    ' because none was attempted.
                    AnotarIntentoFallido(pendientes, conectado.Mensaje)
                    resumen.Fallidos = pendientes.Count
                    resumen.Mensaje = $"Quedan {pendientes.Count} operación(es) pendiente(s) en el router: " &
                                      $"sigue sin haber comunicación con él. {conectado.Mensaje}"
                    Return resumen
                End If

                ' One database connection serves the whole loop, opened only after the router
                ' answered.
                Using conn As MySqlConnection = Datos.AbrirConexion()
                    For Each pendiente As OperacionPendiente In pendientes
                        ' La situación pudo cambiar mientras el router estaba caído: el cliente
                        ' pudo quedar al corriente, tener una prórroga vigente o haberse dado de
                        ' baja. En esos casos no se hace nada en el router y el pendiente se cierra
                        ' como cancelado con el motivo, para que el administrador vea la razón.
                        ' El pendiente pudo cancelarse o reemplazarse después de leer la lista.
                        If Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM mikrotik_pendiente WHERE id = @id AND estado = 'PENDIENTE'",
                                               Datos.Parametros("@id", pendiente.Id), 0) = 0 Then Continue For
                        Dim motivoCancelacion As String = MotivoParaCancelar(conn, pendiente)
                        ' An empty string means the operation still applies and goes to the
                        ' router.
                        If motivoCancelacion <> "" Then
                            Cerrar(conn, pendiente.Id, EstadoCancelado, motivoCancelacion)
                            resumen.Cancelados += 1
                            Continue For
                        End If

                        ' The IP is read at retry time, not taken from the queue, so it reflects
                        ' the client's current record; a null ip gives "".
                        Dim ip As String = IpDelCliente(conn, pendiente.ClienteId)
                        ' Any operation other than Corte is applied as an activation.
                        Dim resultadoAplicado As ResultadoMikrotik =
                            If(pendiente.Operacion = Corte,
                               ServicioCliente.Cortar(servicio, pendiente.ClienteId, pendiente.Identificador, ip),
                               ServicioCliente.Activar(servicio, pendiente.ClienteId, pendiente.Identificador, ip))

                        ' The attempt goes to the client log, with the REINTENTO_ prefix, whether
                        ' it succeeded or not.
                        MikrotikEsquema.Registrar(conn, pendiente.ClienteId, "REINTENTO_" & pendiente.Operacion,
                                                  pendiente.Identificador, pendiente.Nombre, resultadoAplicado)

                        If resultadoAplicado.Exito Then
                            ' Cerrar also adds one to intentos, so a row resolved on its first
                            ' retry after queueing reads 2.
                            Cerrar(conn, pendiente.Id, EstadoResuelto, resultadoAplicado.Mensaje)
                            resumen.Resueltos += 1
                        Else
                            ' Puede seguir habiendo una falla puntual por cliente (regla inexistente,
                            ' p. ej.): se anota el intento pero se deja la operación viva para verla.
                            AnotarIntento(conn, pendiente.Id, resultadoAplicado.Mensaje)
                            resumen.Fallidos += 1
                        End If
                    Next
                End Using
            End Using

            resumen.Mensaje = Redactar(resumen)
            Return resumen
        Catch ex As Exception
            resumen.Mensaje = "Falló el reintento de las operaciones pendientes del router: " & ex.Message
            Return resumen
        End Try
    End Function

    ''' <summary>Mensaje corto y claro para la bitácora o el panel; los detalles viven en los registros.</summary>
    Private Function Redactar(resumen As ResultadoReintento) As String
        Dim partes As New List(Of String)
        If resumen.Resueltos > 0 Then partes.Add($"{resumen.Resueltos} aplicada(s)")
        If resumen.Cancelados > 0 Then partes.Add($"{resumen.Cancelados} cancelada(s) porque ya no procedían")
        If resumen.Fallidos > 0 Then partes.Add($"{resumen.Fallidos} sigue(n) sin poderse aplicar")
        ' With no counters above zero the message is empty.
        If partes.Count = 0 Then Return ""
        Return $"Operaciones pendientes del router: {String.Join(", ", partes)}."
    End Function

    Private Function IpDelCliente(conn As MySqlConnection, clienteId As Integer) As String
        Return Convert.ToString(Datos.Escalar(conn,
            "SELECT COALESCE(ip,'') FROM cliente WHERE id = @id",
            Datos.Parametros("@id", clienteId)))
    End Function

    Private Function LeerPendientes(conn As MySqlConnection) As List(Of OperacionPendiente)
        ' Oldest first, so operations are applied in the order they were queued.
        Dim tabla As DataTable = Datos.Consultar(conn,
            "SELECT id, cliente_id, COALESCE(nombre,'') AS nombre, operacion,
                    COALESCE(identificador,'') AS identificador, intentos
               FROM mikrotik_pendiente
              WHERE estado = 'PENDIENTE'
              ORDER BY fecha",
            Nothing)

        Dim lista As New List(Of OperacionPendiente)()
        For Each fila As DataRow In tabla.Rows
            lista.Add(New OperacionPendiente With {
                .Id = Convert.ToInt32(fila("id")),
                .ClienteId = Convert.ToInt32(fila("cliente_id")),
                .Nombre = Convert.ToString(fila("nombre")),
                .Operacion = Convert.ToString(fila("operacion")),
                .Identificador = Convert.ToString(fila("identificador")),
                .Intentos = Convert.ToInt32(fila("intentos"))
            })
        Next
        Return lista
    End Function

    ''' <summary>Devuelve el motivo por el que el pendiente ya no procede, o cadena vacía si sigue
    ''' vigente y procede aplicarlo ahora mismo al router.</summary>
    Private Function MotivoParaCancelar(conn As MySqlConnection, pendiente As OperacionPendiente) As String
        Dim tabla As DataTable = Datos.Consultar(conn,
            "SELECT estatus FROM cliente WHERE id = @id",
            Datos.Parametros("@id", pendiente.ClienteId))

        ' A deleted client cancels the row rather than failing the loop.
        If tabla.Rows.Count = 0 Then Return "El cliente ya no existe en la base."
        ' Any estatus other than 1 counts as inactive.
        If Convert.ToInt32(tabla.Rows(0)("estatus")) <> 1 Then Return "El cliente ya no está activo en el sistema."

        ' Computed once and used by both the activation and the cut rules.
        Dim alCorrienteAhora As Boolean = CorteAdeudo.EstaAlCorriente(conn, pendiente.ClienteId, Nothing)

        ' Activación: ya no procede activar al cliente si volvió a quedar con adeudo.
        If pendiente.Operacion = Activacion AndAlso Not alCorrienteAhora Then _
            Return "El cliente volvió a quedar con adeudo: ya no procede reactivarlo por este pago."

        ' Corte: no tiene sentido cortarlo si ya se puso al corriente, o si lo cubre una prórroga
        ' vigente.
        If pendiente.Operacion = Corte Then
            If alCorrienteAhora Then _
                Return "El cliente se puso al corriente antes del reintento: el corte ya no procede."
            ' A prórroga is only checked for cuts; an activation never looks at it.
            Dim prorrogadoHasta = Prorrogas.VigenteHasta(conn, pendiente.ClienteId, Nothing)
            If prorrogadoHasta.HasValue Then _
                Return $"El cliente tiene prórroga hasta el {prorrogadoHasta.Value:dd/MM/yyyy}: el corte no procede."
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Matches by id; only a row still PENDIENTE is closed.
    ''' </summary>
    Private Sub Cerrar(conn As MySqlConnection, id As Integer, estado As String, mensaje As String)
        Datos.Ejecutar(conn, "UPDATE mikrotik_pendiente
                SET estado = @estado, fecha_cierre = @ahora, ultimo_intento = @ahora,
                    intentos = intentos + 1, ultimo_mensaje = @mensaje
              WHERE id = @id AND estado = 'PENDIENTE'",
            Datos.Parametros("@estado", estado, "@ahora", DateTime.Now, "@mensaje", Recortar(mensaje, 255),
                             "@id", id))
    End Sub

    ''' <summary>
    ''' The row stays PENDIENTE and intentos has no cap.
    ''' </summary>
    Private Sub AnotarIntento(conn As MySqlConnection, id As Integer, mensaje As String)
        Datos.Ejecutar(conn, "UPDATE mikrotik_pendiente
                SET intentos = intentos + 1, ultimo_intento = @ahora, ultimo_mensaje = @mensaje
              WHERE id = @id AND estado = 'PENDIENTE'",
            Datos.Parametros("@ahora", DateTime.Now, "@mensaje", Recortar(mensaje, 255), "@id", id))
    End Sub

    ''' <summary>Cuando el router no responde y el reintento se corta antes de tiempo, lo único que se
    ''' hace por cada pendiente es sumarle un intento, para que el administrador lo vea.</summary>
    Private Sub AnotarIntentoFallido(lista As List(Of OperacionPendiente), mensaje As String)
        Try
            Using conn As MySqlConnection = Datos.AbrirConexion()
                For Each pendiente As OperacionPendiente In lista
                    AnotarIntento(conn, pendiente.Id, mensaje)
                Next
            End Using
        Catch
            ' Si no se puede anotar, el pendiente sigue vivo y se vuelve a intentar el próximo ciclo.
        End Try
    End Sub

    ''' <summary>
    ''' Null or empty gives "". Longer text is cut to largo characters, so a 300-character motive is
    ''' stored as its first 255, matching the column sizes 120, 80 and 255.
    ''' </summary>
    Private Function Recortar(texto As String, largo As Integer) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        Return If(texto.Length <= largo, texto, texto.Substring(0, largo))
    End Function

End Module
