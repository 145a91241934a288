Imports MySql.Data.MySqlClient

''' <summary>
''' Corte y reactivación automática por adeudo. Un cliente entra al corte solo si
''' reúne todo esto:
'''   • servicio instalado (estatus = 1);
'''   • NO es TRONKAL;
'''   • sin pago registrado en los periodos vencidos (quedan en NULL);
'''   • sin prórroga vigente (prorroga_pago): con prórroga vigente no se entra al corte.
'''
''' Definición del periodo: pagos tiene una fila por servicio y mes, con fecha_pago
''' en NULL hasta registrar el pago. Un periodo se adeuda si su fecha de cargo es
''' anterior a la fecha de cargo del mes vigente y la fila sigue sin pago.
''' </summary>
Public Module CorteAdeudo

    ''' <summary>
    ''' SQL fragment appended right after "COALESCE(c.id_tiposcliente, 0) ", so it must begin with
    ''' NOT IN. The COALESCE turns a NULL type into 0, so untyped customers are still compared and
    ''' stay cuttable instead of the test yielding NULL. The match ignores case and surrounding
    ''' spaces.
    ''' </summary>
    Private Const TiposcNoCortables = "NOT IN
                 (SELECT id FROM tiposcliente WHERE UPPER(TRIM(descripcion)) = 'TRONKAL')"

    ''' <summary>Fecha de corte del mes de <paramref name="referencia"/>; si cae en
    ''' sábado o domingo se recorre al lunes siguiente.</summary>
    Public Function FechaCorteDelMes(referencia As Date) As Date
        ' Last month's cut that the weekend shift pushed into this month rules until this
        ' month's own cut, so it still becomes due.
        Dim anterior = CorteRecorrido(referencia.AddMonths(-1))
        Dim propia = CorteRecorrido(referencia)
        If anterior.Month = referencia.Month AndAlso referencia.Date < propia Then Return anterior
        Return propia
    End Function

    Private Function CorteRecorrido(referencia As Date) As Date
        ' The configured day is clamped to 1 through the month length, so a cut day of 31 lands on
        ' the 28th in a 28-day month. The weekend shift can push the result into the next month.
        Dim dia = Math.Min(Math.Max(MikrotikConfiguracion.DiaCorte, 1), Date.DaysInMonth(referencia.Year, referencia.Month))
        Dim fecha = New Date(referencia.Year, referencia.Month, dia)
        Select Case fecha.DayOfWeek
            Case DayOfWeek.Saturday
                Return fecha.AddDays(2)
            Case DayOfWeek.Sunday
                Return fecha.AddDays(1)
            Case Else
                Return fecha
        End Select
    End Function

    ''' <summary>Fecha de cargo del mes de <paramref name="referencia"/>: marca el
    ''' inicio del periodo vigente.</summary>
    Public Function FechaCargoDelMes(referencia As Date) As Date
        ' Same clamp as the cut day, with no weekend shift, so the charge date can fall on a
        ' Saturday or Sunday.
        Dim dia = Math.Min(Math.Max(MikrotikConfiguracion.DiaCargo, 1), Date.DaysInMonth(referencia.Year, referencia.Month))
        Return New Date(referencia.Year, referencia.Month, dia)
    End Function

    ''' <summary>¿Ya le toca corte al día que te pasen, o hoy?</summary>
    Public Function TocaCortar(Optional hoy As Date? = Nothing) As Boolean
        ' The time is dropped so the comparison is by whole day.
        Dim h = If(hoy.HasValue, hoy.Value.Date, Date.Today)
        Return h >= FechaCorteDelMes(h)
    End Function

    ''' <summary>True si la bitácora ya tiene un corte de periodo desde la fecha de
    ''' corte vigente, para no repetirlo.</summary>
    Public Function YaSeCorrioEstePeriodo(conn As MySqlConnection, Optional hoy As Date? = Nothing) As Boolean
        ' Only log entries dated on or after this month's cut date count, so a run from last month
        ' does not block this one.
        Dim desde = FechaCorteDelMes(If(hoy.HasValue, hoy.Value.Date, Date.Today))
        Return Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM mikrotik_bitacora WHERE operacion = 'CORTE_PERIODO' AND fecha >= @desde",
            Datos.Parametros("@desde", desde), 0) > 0
    End Function

    ''' <summary>Clientes a los que la siguiente corrida les tocaría corte: servicio
    ''' instalado, no TRONKAL, sin prórroga vigente y con al menos
    ''' <see cref="MikrotikConfiguracion.PeriodosVencidosParaCortar"/> periodos de
    ''' internet sin pago. NO corta nada.</summary>
    Public Function ObtenerMorosos(conn As MySqlConnection, Optional hoy As Date? = Nothing) As List(Of ClienteMoroso)
        Dim h = If(hoy.HasValue, hoy.Value.Date, Date.Today)
        ' Inicio del periodo vigente; los cargos de este periodo en adelante no cuentan aún.
        Dim cargoDelPeriodo = FechaCargoDelMes(h)
        ' Each pagos row still unpaid and charged before the current charge date is one overdue
        ' period. With a charge day of 5 and a minimum of 2, on the 20th the unpaid rows from the
        ' two previous months qualify but this month's does not. The extension test is inclusive:
        ' an extension that expires today still protects the customer. The LEFT JOIN keeps
        ' customers with no community, shown as ''.
        Dim tabla = Datos.Consultar(conn, "SELECT c.id, c.nombre, COALESCE(com.descripcion,'') AS comunidad,
                    COALESCE(c.ip,'') AS ip, COALESCE(c.usuario_mk,'') AS usuario_mk,
                    COALESCE(c.mac,'') AS mac,
                    COUNT(*) AS periodos, COALESCE(SUM(p.cantidad),0) AS adeudo,
                    MIN(p.fecha_cargo) AS cargo_mas_viejo
             FROM pagos p
             INNER JOIN cliente c ON c.id = p.cliente_id
             LEFT JOIN comunidad com ON com.id = c.id_comunidad
             WHERE p.fecha_pago IS NULL
               AND c.estatus = 1
               AND COALESCE(c.id_tiposcliente, 0) " & TiposcNoCortables & "
               AND NOT EXISTS (SELECT 1 FROM prorroga_pago pr" & vbCrLf & "                  WHERE pr.cliente_id = c.id AND pr.cancelada = 0 AND pr.vence >= @hoy)
               AND p.fecha_cargo < @cargoDelPeriodo
             GROUP BY c.id, c.nombre, com.descripcion, c.ip, c.usuario_mk, c.mac
             HAVING COUNT(*) >= @minimo
             ORDER BY periodos DESC, com.descripcion, c.nombre",
            Datos.Parametros("@cargoDelPeriodo", cargoDelPeriodo, "@hoy", h, "@minimo", MikrotikConfiguracion.PeriodosVencidosParaCortar))

        ' cargo_mas_viejo is never NULL here, because every grouped row passed fecha_cargo <
        ' @cargoDelPeriodo.
        Dim resultado As New List(Of ClienteMoroso)
        For Each reg As DataRow In tabla.Rows
            resultado.Add(New ClienteMoroso() With {
                .ClienteId = Convert.ToInt32(reg("id")),
                .Nombre = Convert.ToString(reg("nombre")),
                .Comunidad = Convert.ToString(reg("comunidad")),
                .Ip = Convert.ToString(reg("ip")),
                .Identificador = ResolverIdentificador(reg),
                .PeriodosVencidos = Convert.ToInt32(reg("periodos")),
                .Adeudo = Convert.ToDecimal(reg("adeudo")),
                .CargoMasViejo = Convert.ToDateTime(reg("cargo_mas_viejo"))
            })
        Next
        Return resultado
    End Function

    ''' <summary>Cuántos clientes cumplirían las condiciones de corte pero lo evitan
    ''' por tener una prórroga vigente.</summary>
    Public Function ConProrroga(conn As MySqlConnection, Optional hoy As Date? = Nothing) As Integer
        Dim h = If(hoy.HasValue, hoy.Value.Date, Date.Today)
        Dim cargoDelPeriodo = FechaCargoDelMes(h)
        ' Mirror of ObtenerMorosos with EXISTS in place of NOT EXISTS. Keep the other filters
        ' identical so the two results split the same candidate set.
        Return Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM (
                SELECT c.id
                  FROM pagos p
                  INNER JOIN cliente c ON c.id = p.cliente_id
                 WHERE p.fecha_pago IS NULL
                   AND c.estatus = 1
                   AND COALESCE(c.id_tiposcliente, 0) " & TiposcNoCortables & "
                   AND EXISTS (SELECT 1 FROM prorroga_pago pr" & vbCrLf & "                  WHERE pr.cliente_id = c.id AND pr.cancelada = 0 AND pr.vence >= @hoy)
                   AND p.fecha_cargo < @cargoDelPeriodo
                 GROUP BY c.id
                HAVING COUNT(*) >= @minimo
             ) protegidos",
            Datos.Parametros("@cargoDelPeriodo", cargoDelPeriodo, "@hoy", h, "@minimo", MikrotikConfiguracion.PeriodosVencidosParaCortar), 0)
    End Function

    ''' <summary>
    ''' In IP modes the IP is always used. Otherwise the order is router user, then MAC (hotspot by
    ''' MAC only), then IP, which may be ''.
    ''' </summary>
    Private Function ResolverIdentificador(fila As DataRow) As String
        If MikrotikConfiguracion.IdentificadorEsIP(MikrotikConfiguracion.Modo) Then
            Return Convert.ToString(fila("ip"))
        End If
        ' Usuario del router si está capturado; en hotspot por MAC, la MAC; si no, la IP.
        Dim mkUser = Convert.ToString(fila("usuario_mk")).Trim()
        ' The value is trimmed, so a router user of only spaces counts as not captured.
        If mkUser <> "" Then Return mkUser
        If MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot AndAlso
           MikrotikConfiguracion.UsuarioHotspotEsMac Then
            Dim mac = MikrotikServicio.NormalizarMac(Convert.ToString(fila("mac")))
            If mac <> "" Then Return mac
        End If
        Return Convert.ToString(fila("ip"))
    End Function

    ''' <summary>¿El cliente ya está al día? (ningún periodo vencido sin liquidar).</summary>
    Public Function EstaAlCorriente(conn As MySqlConnection, clienteId As Integer, Optional hoy As Date? = Nothing) As Boolean
        ' Mismo inicio de periodo que usa ObtenerMorosos.
        Dim cargoDelPeriodo = FechaCargoDelMes(If(hoy.HasValue, hoy.Value.Date, Date.Today))
        ' Ignores estatus and extensions. A customer with no pagos rows at all counts as paid up.
        Return Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM pagos
             WHERE cliente_id = @id AND fecha_pago IS NULL AND fecha_cargo < @cargoDelPeriodo",
            Datos.Parametros("@id", clienteId, "@cargoDelPeriodo", cargoDelPeriodo), 0) = 0
    End Function

    ''' <summary>Si el cliente tiene una prórroga vigente, lo reactiva en el router
    ''' aunque todavía deba, y registra el resultado en la bitácora. Devuelve Nothing
    ''' si no tiene prórroga vigente o el cliente no existe.</summary>
    Public Function ReactivarPorProrroga(clienteId As Integer) As ResultadoMikrotik
        Try
            Dim identificador As String, nombre As String, ip As String
            ' The connection is closed before the router call. A new connection is opened
            ' afterwards for logging.
            Using conn = Datos.AbrirConexion()
                ' Same extension rule as the cut queries: not cancelled and expiring today or
                ' later.
                If Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM prorroga_pago pr
                      WHERE pr.cliente_id = @id AND pr.cancelada = 0 AND pr.vence >= @hoy",
                      Datos.Parametros("@id", clienteId, "@hoy", Date.Today), 0) = 0 Then
                    Return Nothing
                End If
                Dim d = Datos.Consultar(conn, "SELECT COALESCE(ip,'') AS ip, COALESCE(usuario_mk,'') AS usuario_mk,
                            COALESCE(mac,'') AS mac, nombre
                     FROM cliente WHERE id = @id", Datos.Parametros("@id", clienteId))
                If d.Rows.Count = 0 Then Return Nothing
                identificador = ResolverIdentificador(d.Rows(0))
                nombre = Convert.ToString(d.Rows(0)("nombre"))
                ip = Convert.ToString(d.Rows(0)("ip"))
            End Using

            ' With no identifier, no router call is made and no retry is queued.
            If String.IsNullOrWhiteSpace(identificador) Then
                Return ResultadoMikrotik.Falla(nombre & " tiene su prórroga, pero no tiene identificador de router capturado: reactívalo a mano.", "")
            End If

            Dim resultado As ResultadoMikrotik
            Using svc As New MikrotikServicio()
                Dim conexion = svc.Conectar()
                If Not conexion.Exito Then
                    ' Nothing is written to the log here; only the retry is queued, without an
                    ' open connection.
                    MikrotikReintentos.EncolarSeguro(clienteId, "ACTIVACION", identificador, nombre, conexion.Mensaje)
                    Return AvisarPendiente(conexion)
                End If
                resultado = ServicioCliente.Activar(svc, clienteId, identificador, ip)
            End Using
            ' Logging errors are swallowed so the router result, already applied, is still
            ' returned.
            Try
                Using conn = Datos.AbrirConexion()
                    MikrotikEsquema.Registrar(conn, clienteId, "REACTIVACION_PRORROGA", identificador, nombre, resultado)
                    ' A success clears any pending activation retry; a failure queues one.
                    If resultado.Exito Then MikrotikReintentos.Resolver(conn, clienteId, "ACTIVACION", resultado.Mensaje) _
                    Else MikrotikReintentos.Encolar(conn, clienteId, "ACTIVACION", identificador, nombre, resultado.Mensaje)
                End Using
            Catch
                If Not resultado.Exito Then MikrotikReintentos.EncolarSeguro(clienteId, "ACTIVACION", identificador, nombre, resultado.Mensaje)
            End Try
            If resultado.Exito Then Return resultado
            Return AvisarPendiente(resultado)
        Catch ex As Exception
            ' Any exception, including one from the database checks, ends up here without queuing
            ' a retry.
            Return ResultadoMikrotik.Falla("No se pudo reactivar por la prórroga: " & ex.Message, "")
        End Try
    End Function

    ''' <summary>Si acaba de liquidarse el último pendiente y la reactivación
    ''' automática está encendida, conecta, habilita y registra en la bitácora.
    ''' Devuelve Nothing cuando no procede (no está al corriente, no existe o la
    ''' reactivación automática está apagada).</summary>
    Public Function ReactivarSiProcede(clienteId As Integer) As ResultadoMikrotik
        ' Checked before any connection is opened.
        If Not MikrotikConfiguracion.ReactivarAlPagar Then Return Nothing

        Try
            Dim identificador As String, nombre As String, ip As String
            Using conn = Datos.AbrirConexion()
                ' Uses today's date, so "paid up" means no unpaid period before this month's
                ' charge date.
                If Not EstaAlCorriente(conn, clienteId) Then Return Nothing
                Dim d = Datos.Consultar(conn, "SELECT COALESCE(ip,'') AS ip, COALESCE(usuario_mk,'') AS usuario_mk,
                            COALESCE(mac,'') AS mac, nombre
                     FROM cliente WHERE id = @id", Datos.Parametros("@id", clienteId))
                If d.Rows.Count = 0 Then Return Nothing
                identificador = ResolverIdentificador(d.Rows(0))
                nombre = Convert.ToString(d.Rows(0)("nombre"))
                ip = Convert.ToString(d.Rows(0)("ip"))
            End Using

            If String.IsNullOrWhiteSpace(identificador) Then
                Return ResultadoMikrotik.Falla(nombre & " quedó al corriente, pero no tiene identificador de router capturado: reactívalo a mano.", "")
            End If

            Dim resultado As ResultadoMikrotik
            Using svc As New MikrotikServicio()
                Dim conexion = svc.Conectar()
                If Not conexion.Exito Then
                    MikrotikReintentos.EncolarSeguro(clienteId, "ACTIVACION", identificador, nombre, conexion.Mensaje)
                    Return AvisarPendiente(conexion)
                End If
                resultado = ServicioCliente.Activar(svc, clienteId, identificador, ip)
            End Using
            Try
                Using conn = Datos.AbrirConexion()
                    MikrotikEsquema.Registrar(conn, clienteId, "REACTIVACION_PAGO", identificador, nombre, resultado)
                    If resultado.Exito Then MikrotikReintentos.Resolver(conn, clienteId, "ACTIVACION", resultado.Mensaje) _
                    Else MikrotikReintentos.Encolar(conn, clienteId, "ACTIVACION", identificador, nombre, resultado.Mensaje)
                End Using
            Catch
                If Not resultado.Exito Then MikrotikReintentos.EncolarSeguro(clienteId, "ACTIVACION", identificador, nombre, resultado.Mensaje)
            End Try
            If resultado.Exito Then Return resultado
            Return AvisarPendiente(resultado)
        Catch ex As Exception
            Return ResultadoMikrotik.Falla("No se pudo reactivar automáticamente: " & ex.Message, "")
        End Try
    End Function

    ' Agrega al mensaje que la reactivación quedó pendiente y se reintentará.
    Private Function AvisarPendiente(resultado As ResultadoMikrotik) As ResultadoMikrotik
        ' Keeps the router output from the original result and only extends the message.
        Return ResultadoMikrotik.Falla(resultado.Mensaje & vbCrLf & vbCrLf &
            "La reactivación quedó anotada como pendiente: el sistema la reintenta solo la próxima vez que inicie, y también puedes aplicarla en Red › Pendientes del router.",
            resultado.Salida)
    End Function

End Module
