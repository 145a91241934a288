Option Strict On
Option Explicit On

Imports System.Text
Imports MySql.Data.MySqlClient

''' <summary>
''' Bitácora de los cambios de IP/MAC que se le hacen a un cliente ANTENA.
''' Cada cambio deja un folio con lo que había y con lo nuevo; si la
''' escritura al router no queda anotada, el folio sale en
''' <see cref="BitacoraRed.Pendientes"/>.
''' </summary>
Public Module BitacoraRed

    ''' <summary>
    ''' Same rule as in EstadoRedCliente: the flag is set only after the CREATE succeeds, and never
    ''' in read-only mode.
    ''' </summary>
    Private _verificado As Boolean = False

    ''' <summary>Crea la tabla si falta. Se invoca solo.</summary>
    Public Sub Asegurar(conn As MySqlConnection)
        If _verificado OrElse variables.SoloConsulta Then Exit Sub
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `bitacora_red` (
                `id` int NOT NULL AUTO_INCREMENT,
                `cliente_id` int NOT NULL,
                `cliente` varchar(60) DEFAULT NULL,
                `fecha` datetime NOT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `ip_anterior` varchar(20) DEFAULT NULL,
                `ip_nueva` varchar(20) DEFAULT NULL,
                `mac_anterior` varchar(20) DEFAULT NULL,
                `mac_nueva` varchar(20) DEFAULT NULL,
                `motivo` varchar(255) DEFAULT NULL,
                `aplicado_router` tinyint(1) NOT NULL DEFAULT '0',
                `resultado_router` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_bitacora_red_cliente` (`cliente_id`, `fecha`),
                KEY `idx_bitacora_red_fecha` (`fecha`),
                KEY `idx_bitacora_red_pendiente` (`aplicado_router`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        _verificado = True
    End Sub

    ''' <summary>Apunta el folio del cambio y devuelve su número.</summary>
    Public Function Registrar(conn As MySqlConnection, clienteId As Integer, nombre As String, ipAnterior As String, ipNueva As String, macAnterior As String, macNueva As String, motivo As String) As Integer
        ' Errors are not caught here, so the caller sees them. A new folio starts with
        ' aplicado_router = 0 and appears in Pendientes until AnotarResultado marks it applied.
        Asegurar(conn)
        Datos.Ejecutar(conn,
            "INSERT INTO bitacora_red
                (cliente_id, cliente, fecha, usuario, ip_anterior, ip_nueva, mac_anterior, mac_nueva, motivo)
             VALUES (@cliente, @nombre, @ahora, @usuario, @ipVieja, @ipNueva, @macVieja, @macNueva, @motivo)",
            Datos.Parametros("@cliente", clienteId, "@nombre", Recortar(nombre, 60), "@ahora", Date.Now,
                             "@usuario", Sesion.NombreUsuarioActual,
                             "@ipVieja", ipAnterior, "@ipNueva", ipNueva,
                             "@macVieja", macAnterior, "@macNueva", macNueva, "@motivo", Recortar(motivo, 255)))
        ' LAST_INSERT_ID is per connection, so it must run on the same conn as the insert. A 0
        ' here makes AnotarResultado do nothing, and the folio stays pending.
        Return Datos.EscalarEntero(conn, "SELECT LAST_INSERT_ID()", Nothing, 0)
    End Function

    Public Sub AnotarResultado(conn As MySqlConnection, folio As Integer, aplicado As Boolean, mensaje As String)
        If folio <= 0 Then Exit Sub
        Try
            ' Passing aplicado = False also leaves the folio in Pendientes. The message is cut to
            ' fit resultado_router, which is varchar(255).
            Datos.Ejecutar(conn, "UPDATE bitacora_red SET aplicado_router = @aplicado, resultado_router = @mensaje WHERE id = @id",
                Datos.Parametros("@aplicado", If(aplicado, 1, 0), "@mensaje", Recortar(mensaje, 255), "@id", folio))
        Catch
            ' La bitácora es auxiliar: si no puede anotar el resultado,
            ' el cambio en panel sigue valiendo.
        End Try
    End Sub

    ''' <summary>
    ''' Escribe el alta del cliente en el router reemplazándole lo que
    ''' ya tenía: en un re-ip, los objetos viejos que colgaban del DATO
    ''' VIEJO (el hotspot-user por MAC vieja, el lease por MAC vieja, la
    ''' cola por IP vieja) se borran y se vuelven a crear con los nuevos.
    ''' </summary>
    Public Function AplicarEnRouter(servicio As MikrotikServicio, comentario As String, ipAnterior As String, ipNueva As String,
                                           macAnterior As String, macNueva As String, subida As String, bajada As String) As ResultadoMikrotik
        Dim salida As New StringBuilder()

        ' Los objetos atados a un DATO viejo se le quitan, o quedarían
        ' huérfanos y pisan los nuevos.
        If macAnterior <> "" AndAlso Not macAnterior.Equals(macNueva, StringComparison.OrdinalIgnoreCase) Then
            ' MACs are compared ignoring case, so a change of case alone removes nothing. Remove
            ' output is collected but not checked, and a failed remove does not stop the move.
            salida.AppendLine(servicio.Ejecutar($"/ip hotspot user remove [find name=""{MikrotikServicio.EscaparValor(macAnterior)}""]"))
            salida.AppendLine(servicio.Ejecutar($"/ip dhcp-server lease remove [find mac-address=""{MikrotikServicio.EscaparValor(macAnterior)}""]"))
        End If
        If ipAnterior <> "" AndAlso Not ipAnterior.Equals(ipNueva, StringComparison.OrdinalIgnoreCase) Then
            ' The queue is matched by the old IP as a /32 target.
            salida.AppendLine(servicio.Ejecutar($"/queue simple remove [find target=""{MikrotikServicio.EscaparValor(ipAnterior)}/32""]"))
        End If

        ' If the alta fails, the removals above have already run, and their output is not part of
        ' the returned result.
        Dim r = servicio.AltaCliente(comentario, ipNueva, macNueva, subida, bajada, "", "")
        If Not r.Exito Then Return r
        Return ResultadoMikrotik.Ok(
            "El cliente quedó movido en el router: se quitó lo que colgaba de los datos anteriores y se le dejó el lease, la cola y la cuenta con los nuevos." & vbCrLf & vbCrLf & r.Mensaje,
            salida.ToString() & vbCrLf & r.Salida)
    End Function

    ''' <summary>Folios cuya escritura al router no quedó anotada.</summary>
    Public Function Pendientes(conn As MySqlConnection) As DataTable
        Asegurar(conn)
        Return Datos.Consultar(conn,
            "SELECT id, fecha, cliente, ip_anterior, ip_nueva, mac_anterior, mac_nueva,
                    motivo, COALESCE(resultado_router,'') AS resultado
               FROM bitacora_red
              WHERE aplicado_router = 0
              ORDER BY fecha DESC", Nothing)
    End Function

    Private Function Recortar(texto As String, largo As Integer) As String
        ' Null becomes empty, and the text is trimmed before cutting; a 300-character message
        ' keeps its first 255.
        Dim t = If(texto, "").Trim()
        Return If(t.Length > largo, t.Substring(0, largo), t)
    End Function

End Module
