Imports MySql.Data.MySqlClient

''' <summary>Las cifras que entrega el monitor del consumo de los créditos de
''' Internet (TR142), ya traducidas del router a datos del sistema.</summary>
Public Class LecturaConsumo
    ''' <summary>El usuario del hotspot, tal como quedó de alta el cliente.</summary>
    Public Property Cuenta As String = ""
    Public Property BytesEntrada As Long
    Public Property BytesSalida As Long
    Public Property SegundosConectado As Long
End Class

''' <summary>Lo que arrojó la captura del consumo del periodo.</summary>
Public Class ResumenConsumo
    Public Property Leidas As Integer
    Public Property Guardadas As Integer
    Public Property Reiniciadas As Integer
    ''' <summary>
    ''' Counted within Leidas as well, and these accounts can also count as Guardadas.
    ''' </summary>
    Public Property SinCliente As Integer
    Public Property Mensaje As String = ""
    Public Property Exito As Boolean
End Class

Public Module ConsumoMensual

    Private _verificado As Boolean = False

    ''' <summary>Crea la tabla del consumo mensual si falta.</summary>
    Public Sub Asegurar(conn As MySqlConnection)
        If _verificado OrElse SoloConsulta Then Exit Sub

        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `consumo_mensual` (
                `id` int NOT NULL AUTO_INCREMENT,
                `cliente_id` int DEFAULT NULL,
                `cuenta` varchar(60) NOT NULL COMMENT 'Nombre de la cuenta en el router (la MAC)',
                `periodo` date NOT NULL COMMENT 'fecha_cargo del periodo que cubre',
                `bytes_entrada` bigint NOT NULL DEFAULT '0',
                `bytes_salida` bigint NOT NULL DEFAULT '0',
                `segundos_conectado` bigint NOT NULL DEFAULT '0',
                `fecha_lectura` datetime NOT NULL,
                `reiniciado` tinyint(1) NOT NULL DEFAULT '0' COMMENT 'Si se logro poner el contador en cero',
                `base_baja` bigint DEFAULT NULL COMMENT 'Lo que traia la sesion viva al reiniciar; se resta para el consumo del periodo',
                `base_sub` bigint DEFAULT NULL,
                PRIMARY KEY (`id`),
                UNIQUE KEY `uq_consumo_periodo` (`cuenta`, `periodo`),
                KEY `idx_consumo_cliente` (`cliente_id`, `periodo`),
                KEY `idx_consumo_periodo` (`periodo`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        _verificado = True
    End Sub

    ''' <summary>Lee el consumo del periodo en el router, lo guarda y pone los
    ''' contadores en cero para empezar el periodo que viene.</summary>
    ''' <remarks>Hay que abrirlo cuando el mes ya cerró, porque poner el contador
    ''' en cero borra lo que se acumuló en él.</remarks>
    Public Function CapturarYReiniciar(periodo As Date) As ResumenConsumo
        ' Read-only mode returns Nothing rather than a summary, so callers must check for it.
        If SoloConsulta Then Return Nothing

        Dim resultado As New ResumenConsumo
        Try
            Dim lecturas As List(Of LecturaConsumo)
            Using mk As New MikrotikServicio
                Dim conexion As ResultadoMikrotik = mk.Conectar()
                If Not conexion.Exito Then
                    resultado.Mensaje = "No se pudo entrar al router, así que este mes no se capturó el consumo: " &
                        conexion.Mensaje & " Los contadores siguen acumulando y se capturan la próxima vez."
                    Return resultado
                End If

                lecturas = mk.LeerConsumoHotspot()
                resultado.Leidas = lecturas.Count

                Using conn = Datos.AbrirConexion()
                    Asegurar(conn)
                    Dim cuentas = CuentasDeClientes(conn)

                    For Each lectura In lecturas
                        Dim clienteId As Integer = 0
                        ' An unmatched account keeps clienteId 0. It is still saved, with a NULL
                        ' cliente_id, and counted in SinCliente.
                        If Not cuentas.TryGetValue(lectura.Cuenta.ToUpperInvariant(), clienteId) Then
                            resultado.SinCliente += 1
                        End If

                        ' The reset happens only after the save succeeded. If the save fails, the
                        ' router counter keeps accumulating and nothing is lost. Reversing this
                        ' order would wipe usage that was never stored.
                        If Guardar(conn, clienteId, lectura, periodo) Then
                            resultado.Guardadas += 1
                            ' Solo se pone en cero lo que quedo a salvo en la base
                            If mk.ReiniciarContadorHotspot(lectura.Cuenta) Then
                                resultado.Reiniciadas += 1
                                ' Errors here end the capture with Exito false. The router counter is
                                ' then already at zero while the row keeps reiniciado = 0.
                                MarcarReiniciado(conn, lectura.Cuenta, periodo)
                            End If
                        End If
                    Next
                End Using
            End Using

            ' Exito is true even if some accounts failed to save or reset. Compare Guardadas and
            ' Reiniciadas with Leidas.
            resultado.Exito = True
            resultado.Mensaje = $"Consumo del periodo capturado: {resultado.Guardadas} de {resultado.Leidas} cuentas, " &
                $"{resultado.Reiniciadas} contador(es) puesto(s) en cero."
            If resultado.SinCliente > 0 Then
                resultado.Mensaje &= $" {resultado.SinCliente} cuenta(s) sin cliente asignado quedaron guardadas sin dueño."
            End If
        Catch ex As Exception
            ' If an exception happens mid-loop, the accounts already processed stay saved and
            ' reset, and Exito stays false.
            resultado.Mensaje = "No se pudo capturar el consumo del periodo: " & ex.Message
        End Try

        Return resultado
    End Function

    ''' <summary>Mapea las cuentas (usuario del hotspot, o la MAC) a los clientes
    ''' dados de alta, para saber a qué cliente corresponde el consumo.</summary>
    Private Function CuentasDeClientes(conn As MySqlConnection) As Dictionary(Of String, Integer)
        Dim mapa As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' usuario_mk takes precedence. When it is blank, the MAC is used in upper case.
        Dim dt = Datos.Consultar(conn, "SELECT id, COALESCE(NULLIF(TRIM(usuario_mk),''), UPPER(TRIM(COALESCE(mac,'')))) AS cuenta
               FROM cliente
              WHERE COALESCE(NULLIF(TRIM(usuario_mk),''), TRIM(COALESCE(mac,''))) <> ''", Nothing)
        For Each r As DataRow In dt.Rows
            Dim cuenta As String = Convert.ToString(r("cuenta")).Trim().ToUpperInvariant()
            ' When two clients share an account, the first row returned wins and the rest are
            ' ignored. The query sets no order.
            If cuenta <> "" AndAlso Not mapa.ContainsKey(cuenta) Then
                mapa(cuenta) = Convert.ToInt32(r("id"))
            End If
        Next
        Return mapa
    End Function

    ''' <summary>Rellena las bases (lo que se acumuló antes de poner en cero) de
    ''' los periodos reiniciados cuyo corte aún no se ha tomado.</summary>
    ''' <remarks>Hay que hacerlo antes de tomar el corte, el reinicio no es fiable
    ''' para siempre, y sin la base ese periodo se cierra con el consumo de la
    ''' sesión actual en vez del mes completo.</remarks>
    Public Function FijarBasesPendientes(conn As MySqlConnection) As Integer
        If SoloConsulta Then Return 0
        Try
            Asegurar(conn)
            ' The base is the first monitor sample taken at or after the read time. Rows with no
            ' such sample keep a NULL base and are retried on the next call. Any error returns 0,
            ' the same as having nothing to fill.
            Return Datos.Ejecutar(conn, "
                UPDATE consumo_mensual cm
                   JOIN (SELECT c.cliente_id, c.periodo,
                                (SELECT mc.bytes_baja FROM monitoreo_consumo mc
                                  WHERE mc.cliente_id = c.cliente_id AND mc.fecha >= c.fecha_lectura
                                  ORDER BY mc.fecha LIMIT 1) AS baja,
                                (SELECT mc.bytes_sub FROM monitoreo_consumo mc
                                  WHERE mc.cliente_id = c.cliente_id AND mc.fecha >= c.fecha_lectura
                                  ORDER BY mc.fecha LIMIT 1) AS sub
                           FROM consumo_mensual c
                          WHERE c.base_baja IS NULL AND c.reiniciado = 1
                            AND c.cliente_id IS NOT NULL) t
                     ON t.cliente_id = cm.cliente_id AND t.periodo = cm.periodo
                    SET cm.base_baja = t.baja, cm.base_sub = t.sub
                  WHERE t.baja IS NOT NULL", Nothing)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>Guarda la cifra de un periodo, o la actualiza si ya estaba. Un
    ''' contador nunca disminuye para un mismo periodo; si el valor que llega es
    ''' menor es porque el router se reinició, y entonces se queda el que había.</summary>
    ''' <remarks>No toca el reinicio: solo se marca cuando el contador efectivamente
    ''' quedó a salvo en la base, y hasta entonces el monitor sigue acumulando para
    ''' el tablero. Llevarlo a cero antes de guardar sería perder el uso real.</remarks>
    Private Function Guardar(conn As MySqlConnection, clienteId As Integer, lectura As LecturaConsumo, periodo As Date) As Boolean
        Try
            ' Upsert keyed on (cuenta, periodo). GREATEST keeps the larger count, so a stored 5 GB
            ' survives a later 1 GB read, whether that read follows a router reboot or a second
            ' run after the reset. COALESCE keeps the existing owner when this read has none, and
            ' fecha_lectura always moves to now.
            Datos.Ejecutar(conn, "INSERT INTO consumo_mensual
                    (cliente_id, cuenta, periodo, bytes_entrada, bytes_salida, segundos_conectado, fecha_lectura)
                 VALUES (@cliente, @cuenta, @periodo, @entrada, @salida, @segundos, @ahora)
                 ON DUPLICATE KEY UPDATE
                    cliente_id = COALESCE(VALUES(cliente_id), cliente_id),
                    bytes_entrada = GREATEST(bytes_entrada, VALUES(bytes_entrada)),
                    bytes_salida = GREATEST(bytes_salida, VALUES(bytes_salida)),
                    segundos_conectado = GREATEST(segundos_conectado, VALUES(segundos_conectado)),
                    fecha_lectura = VALUES(fecha_lectura)",
                Datos.Parametros("@cliente", If(clienteId > 0, CObj(clienteId), Nothing),
                                 "@cuenta", lectura.Cuenta,
                                 "@periodo", periodo,
                                 "@entrada", lectura.BytesEntrada,
                                 "@salida", lectura.BytesSalida,
                                 "@segundos", lectura.SegundosConectado,
                                 "@ahora", DateTime.Now))
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Marca el periodo como reiniciado: a partir de ese momento baja,
    ''' sub y la velocidad salen del monitor, que ya arranca del cero.</summary>
    Private Sub MarcarReiniciado(conn As MySqlConnection, cuenta As String, periodo As Date)
        Datos.Ejecutar(conn, "UPDATE consumo_mensual SET reiniciado = 1 WHERE cuenta = @cuenta AND periodo = @periodo",
            Datos.Parametros("@cuenta", cuenta, "@periodo", periodo))
    End Sub

    ''' <summary>Las cifras capturadas de un cliente, del más reciente al más viejo.</summary>
    Public Function DelCliente(conn As MySqlConnection, clienteId As Integer) As DataTable
        Asegurar(conn)
        ' Rows saved without an owner never appear here.
        Return Datos.Consultar(conn, "SELECT periodo, bytes_entrada, bytes_salida, segundos_conectado, fecha_lectura, reiniciado
               FROM consumo_mensual
              WHERE cliente_id = @cliente
              ORDER BY periodo DESC",
            Datos.Parametros("@cliente", clienteId))
    End Function

    ''' <summary>Convierte bytes a una cifra legible, como en las cápsulas del hotspot.</summary>
    Public Function Legible(bytes As Long) As String
        ' Zero or negative counts show "0", with no unit.
        If bytes <= 0 Then Return "0"
        Dim unidades As String() = {"B", "KB", "MB", "GB", "TB"}
        Dim valor As Double = bytes
        Dim i As Integer = 0
        ' Each step divides by 1024, so 1,572,864 gives "1.5 MB". The loop stops at TB, so larger
        ' values stay in TB. The format "0.##" uses the current culture's decimal separator.
        Do While valor >= 1024 AndAlso i < unidades.Length - 1
            valor /= 1024
            i += 1
        Loop
        Return String.Format("{0:0.##} {1}", valor, unidades(i))
    End Function
End Module
