' Diagnoses the chain of radio equipment that serves a community or a client and keeps that chain
' in the comunidad_dispositivo table. Every database method uses the open MySqlConnection passed
' in and never opens or closes it. A typed prefix is reduced by NormalizarPrefijo to a three-octet
' segment, which drives seeding, discovery and the segment-based chain queries. A chain from
' ObtenerTopologia, ObtenerTopologiaPorIp or ObtenerCadenaDeCliente goes to EjecutarDiagnostico,
' which pings each device through the router, parses the output with ParsearPing and builds a
' summary with ArmarResumen. GuardarDiagnostico then logs the run, and single antennas can be
' inspected over SSH or in a browser.
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

Public Module DiagnosticoRed

    ' Valores de `rol` guardados en la base para cada equipo de la cadena; la
    ' descripción que se muestra al técnico sale de DescribirRol.
    Public Const RolEmisorOficina As String = "emisor_oficina"
    Public Const RolReceptorComunidad As String = "receptor_comunidad"
    Public Const RolEmisorCliente As String = "emisor_cliente"
    Public Const RolCliente As String = "cliente"
    Public Const RolEnlaceInternet As String = "enlace_internet"

    ''' <summary>
    ''' Module-level compiled patterns shared by every ParsearPing call; each one reads only the
    ''' first match of its key in the router's ping text.
    ''' </summary>
    Private ReadOnly RegexEnviados As New Regex("sent=(\d+)", RegexOptions.Compiled)
    Private ReadOnly RegexRecibidos As New Regex("received=(\d+)", RegexOptions.Compiled)
    Private ReadOnly RegexPerdida As New Regex("packet-loss=(\d+)%", RegexOptions.Compiled)
    Private ReadOnly RegexLatencia As New Regex("avg-rtt=(\d+(?:\.\d+)?)(us|ms|s)?", RegexOptions.Compiled)

    ' ---- Topología (tabla comunidad_dispositivo) ----

    Public Function DescribirRol(rol As String) As String
        Select Case rol
            Case RolEmisorOficina : Return "Emisor de oficina"
            Case RolReceptorComunidad : Return "Receptor de la comunidad"
            Case RolEmisorCliente : Return "Emisor de clientes"
            Case RolCliente : Return "Cliente"
            Case RolEnlaceInternet : Return "Enlace de internet"
            ' Unknown roles come back unchanged, so a row inserted with rol 'otro' by
            ' DescubrirEquipos shows as "otro".
            Case Else : Return rol
        End Select
    End Function

    ''' <summary>
    ''' Returns the community's chain sorted by orden, with id breaking ties. Only active rows with
    ''' en_trazo = 1 and an audit type other than 'ninguna' are included. In SQL a NULL auditoria
    ''' also fails the &lt;&gt; test, so such rows are left out as well.
    ''' </summary>
    Public Function ObtenerTopologia(conn As MySqlConnection, comunidadId As Integer) As List(Of DispositivoRed)
        Dim lista As New List(Of DispositivoRed)
        Dim sql As String =
            "SELECT id, rol, nombre, ip, orden
                   FROM comunidad_dispositivo
                   WHERE comunidad_id = @comunidad AND activo = 1 AND en_trazo = 1
                     AND auditoria <> 'ninguna'
                   ORDER BY orden, id"
        Using cmd As New MySqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@comunidad", comunidadId)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    lista.Add(New DispositivoRed With {
                        .Id = Convert.ToInt32(reader("id")),
                        .Rol = Convert.ToString(reader("rol")),
                        .Nombre = Convert.ToString(reader("nombre")),
                        .Ip = Convert.ToString(reader("ip")),
                        .Orden = Convert.ToInt32(reader("orden"))
                    })
                End While
            End Using
        End Using
        Return lista
    End Function

    ' Topología por IP: se arma con los equipos del segmento de la IP del
    ' cliente, sin importar la comunidad.
    Public Function ObtenerTopologiaPorIp(conn As MySqlConnection, ip As String) As List(Of DispositivoRed)
        Dim lista As New List(Of DispositivoRed)
        Dim segmento = NormalizarPrefijo(ip)
        ' A prefix that cannot be normalized yields an empty list instead of running a LIKE with a
        ' meaningless pattern.
        If segmento = "" Then
            Return lista
        End If
        Dim sql As String =
            "SELECT id, rol, nombre, ip, orden
                   FROM comunidad_dispositivo
                   WHERE activo = 1 AND en_trazo = 1 AND rol <> @cliente AND ip LIKE @segmento
                   ORDER BY orden, id"
        Using cmd As New MySqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@cliente", RolCliente)
            cmd.Parameters.AddWithValue("@segmento", segmento & ".%")
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    lista.Add(New DispositivoRed With {
                        .Id = Convert.ToInt32(reader("id")),
                        .Rol = Convert.ToString(reader("rol")),
                        .Nombre = Convert.ToString(reader("nombre")),
                        .Ip = Convert.ToString(reader("ip")),
                        .Orden = Convert.ToInt32(reader("orden"))
                    })
                End While
            End Using
        End Using
        Return lista
    End Function

    ' ---- Cadena de un cliente: directo desde su emisor ----
    ' La cadena se arma con los equipos del segmento del cliente, dejando de los
    ' emisores de clientes solo el que el cliente lleva guardado
    ' (cliente.emisor_id); si aún no tiene uno, se usa la cadena del segmento.

    Public Function ObtenerDispositivo(conn As MySqlConnection, id As Integer) As DispositivoRed
        Dim tabla As System.Data.DataTable = Datos.Consultar(conn,
            "SELECT id, rol, nombre, ip, orden FROM comunidad_dispositivo WHERE id = @id",
            Datos.Parametros("@id", id))
        ' Looks up by id alone, with no activo or en_trazo filter, so it also finds inactive or
        ' hidden devices; a missing id yields Nothing.
        If tabla.Rows.Count = 0 Then Return Nothing
        Dim fila As System.Data.DataRow = tabla.Rows(0)
        Return New DispositivoRed With {
            .Id = Convert.ToInt32(fila("id")),
            .Rol = Convert.ToString(fila("rol")),
            .Nombre = Convert.ToString(fila("nombre")),
            .Ip = Convert.ToString(fila("ip")),
            .Orden = Convert.ToInt32(fila("orden"))
        }
    End Function

    ' Todos los emisores de clientes visibles desde un cliente: los de su propia
    ' comunidad y los de cualquier comunidad que ocupe su mismo segmento.
    Public Function ObtenerEmisores(conn As MySqlConnection, comunidadId As Integer, prefijo As String) As System.Data.DataTable
        ' With an empty segment the query's @segmento <> '' guard turns off the IP branch, so only
        ' the community's own client emitters are listed. The label wraps nombre in COALESCE
        ' because MySQL's CONCAT returns NULL when any argument is NULL.
        Dim seg = NormalizarPrefijo(prefijo)
        Return Datos.Consultar(conn,
            "SELECT id, CONCAT(COALESCE(nombre,''), ' — ', ip) AS etiqueta
               FROM comunidad_dispositivo
              WHERE activo = 1 AND rol = @rol
                AND (comunidad_id = @comunidad OR (@segmento <> '' AND ip LIKE CONCAT(@segmento, '.%')))
              ORDER BY ip",
            Datos.Parametros("@rol", RolEmisorCliente, "@comunidad", comunidadId, "@segmento", seg))
    End Function

    Public Sub AsignarEmisor(conn As MySqlConnection, clienteId As Integer, emisorId As Integer)
        ' An emisorId of zero or less stores NULL, which ObtenerCadenaDeCliente reads back as 0
        ' and treats as "no emitter assigned".
        Datos.Ejecutar(conn, "UPDATE cliente SET emisor_id = @emisor WHERE id = @cliente",
            Datos.Parametros("@emisor", If(emisorId > 0, CObj(emisorId), DBNull.Value),
                "@cliente", clienteId))
    End Sub

    Public Function ObtenerCadenaDeCliente(conn As MySqlConnection, clienteId As Integer, ipCliente As String,
                                           ByRef emisorAsignado As Boolean) As List(Of DispositivoRed)
        ' Cleared first so that every early return reports False.
        emisorAsignado = False
        ' COALESCE turns a NULL emisor_id into 0. The trailing 0 is passed as the value to use
        ' when no row is found, so a missing client also takes the unassigned path below.
        Dim emisorId = Datos.EscalarEntero(conn, "SELECT COALESCE(emisor_id, 0) FROM cliente WHERE id = @id",
            Datos.Parametros("@id", clienteId), 0)

        Dim segmento = NormalizarPrefijo(ipCliente)
        ' A client IP that does not normalize ends the lookup with an empty chain, even when an
        ' emitter is stored.
        If segmento = "" Then Return New List(Of DispositivoRed)

        ' Sin emisor asignado: arranca desde la cadena del segmento.
        If emisorId <= 0 Then
            Return ObtenerTopologiaPorIp(conn, ipCliente)
        End If

        ' Los equipos del segmento, sin los emisores de clientes que no son el
        ' asignado.
        Dim sql As String =
            "SELECT id, rol, nombre, ip, orden
                   FROM comunidad_dispositivo
                   WHERE activo = 1 AND en_trazo = 1 AND rol <> @cliente AND ip LIKE @segmento
                     AND (rol <> @emisorCliente OR id = @emisor)
                   ORDER BY orden, id"
        Dim cadena As New List(Of DispositivoRed)
        ' Same segment filter as ObtenerTopologiaPorIp, except that rows with the client-emitter
        ' role are kept only when their id is the assigned one. For example, a segment with
        ' emitters 12 and 13 and an assignment of 13 keeps 13 and drops 12, while the office
        ' emitter and receiver stay.
        Using cmd As New MySqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@cliente", RolCliente)
            cmd.Parameters.AddWithValue("@emisorCliente", RolEmisorCliente)
            cmd.Parameters.AddWithValue("@emisor", emisorId)
            cmd.Parameters.AddWithValue("@segmento", segmento & ".%")
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    cadena.Add(New DispositivoRed With {
                        .Id = Convert.ToInt32(reader("id")),
                        .Rol = Convert.ToString(reader("rol")),
                        .Nombre = Convert.ToString(reader("nombre")),
                        .Ip = Convert.ToString(reader("ip")),
                        .Orden = Convert.ToInt32(reader("orden"))
                    })
                End While
            End Using
        End Using

        ' El emisor asignado se agrega aunque no haya salido en la consulta del
        ' segmento.
        If Not cadena.Any(Function(d) d.Id = emisorId) Then
            ' The assigned emitter can be missing from the query because it lies in another
            ' segment, is inactive or has en_trazo = 0. It is then fetched by id without those
            ' filters and appended. If the id no longer exists, nothing is added.
            Dim emisorDisp = ObtenerDispositivo(conn, emisorId)
            If emisorDisp IsNot Nothing Then cadena.Add(emisorDisp)
        End If
        ' True only when the assigned emitter actually ended up in the chain. It stays False when
        ' the stored id points to a deleted row.
        emisorAsignado = cadena.Any(Function(d) d.Id = emisorId)

        ' Sorted again because the emitter added by ObtenerDispositivo sits at the end. Sorting by
        ' orden and then id puts it back in its place; an emitter with orden 3 lands between the
        ' receiver (2) and anything with 4 or more.
        Return cadena.OrderBy(Function(d) d.Orden).ThenBy(Function(d) d.Id).ToList()
    End Function

    ' ---- Descubrimiento de equipos desde el router ----

    Public Function DescubrirEquipos(servicio As MikrotikServicio, conn As MySqlConnection,
                                     comunidadId As Integer, prefijo As String) As Integer
        Dim segmento = NormalizarPrefijo(prefijo)
        ' Returns 0 inserts when the prefix cannot be normalized, and the router is never queried.
        If segmento = "" Then Return 0

        ' Agrega a la comunidad los vecinos del router que están en el mismo
        ' segmento y cuya IP no es ya la de un cliente.
        Dim yaRegistradas As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
        ' IPs already used by clients are collected trimmed and case-insensitively so that a
        ' neighbor with a client's address is never registered as equipment.
        For Each fila As System.Data.DataRow In Datos.Consultar(conn,
            "SELECT ip FROM cliente WHERE ip IS NOT NULL AND ip <> ''", Nothing).Rows
            yaRegistradas.Add(Convert.ToString(fila("ip")).Trim())
        Next

        Dim agregados As Integer = 0
        For Each vecino In servicio.ObtenerVecinos()
            ' Only neighbors whose segment text equals the normalized segment exactly are
            ' considered. Existing device rows are not checked here; duplicates depend on INSERT
            ' IGNORE and the table's unique keys.
            If vecino.Segmento = segmento AndAlso Not yaRegistradas.Contains(vecino.Ip) Then
                ' Uses the neighbor's trimmed identity as the name; when it is blank, the platform
                ' text is used instead.
                Dim nombre = If(vecino.Identidad.Trim() = "", vecino.Plataforma, vecino.Identidad.Trim())
                ' New rows get rol 'otro', orden 0, en_trazo 0 and auditoria 'ninguna'. That keeps
                ' them out of every chain query here until they are edited through
                ' GuardarDispositivo. Name and model are cut to 60 characters.
                agregados += Datos.Ejecutar(conn,
                    "INSERT IGNORE INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden, activo, en_trazo, auditoria, modelo)
                 VALUES (@comunidad, 'otro', @nombre, @ip, 0, 1, 0, 'ninguna', @modelo)",
                    Datos.Parametros("@comunidad", comunidadId, "@nombre", Recortar(nombre, 60),
                        "@ip", vecino.Ip, "@modelo", Recortar(vecino.Plataforma, 60)))
            End If
        Next
        ' The count sums the value returned for each insert; with INSERT IGNORE, a row rejected by
        ' a unique key affects zero rows.
        Return agregados
    End Function

    ' ---- Prefijo y siembra de la cadena base ----

    Public Function ObtenerPrefijo(conn As MySqlConnection, comunidadId As Integer) As String
        Using cmd As New MySqlCommand(
            "SELECT prefijo FROM comunidad_red WHERE comunidad_id = @comunidad", conn)
            cmd.Parameters.AddWithValue("@comunidad", comunidadId)
            Dim resultado = cmd.ExecuteScalar()
            ' Both a community with no comunidad_red row and a NULL prefix yield "".
            If resultado Is Nothing OrElse resultado Is DBNull.Value Then Return ""
            Return Convert.ToString(resultado).Trim()
        End Using
    End Function

    ''' <summary>
    ''' Upsert keyed on the table's unique key: the first call inserts, and later calls only replace
    ''' the prefix. SembrarTopologia passes the normalized segment, so "25" is stored as
    ''' "192.168.25".
    ''' </summary>
    Public Sub GuardarPrefijo(conn As MySqlConnection, comunidadId As Integer, prefijo As String)
        Dim sql As String =
            "INSERT INTO comunidad_red (comunidad_id, prefijo) VALUES (@comunidad, @prefijo)
                   ON DUPLICATE KEY UPDATE prefijo = VALUES(prefijo)"
        Using cmd As New MySqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@comunidad", comunidadId)
            cmd.Parameters.AddWithValue("@prefijo", prefijo.Trim())
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Crea la cadena base de la comunidad partiendo del prefijo: emisor de
    ' oficina, receptor de la comunidad y dos emisores de clientes del mismo
    ' segmento, y guarda el prefijo.
    Public Function SembrarTopologia(conn As MySqlConnection, comunidadId As Integer, prefijo As String) As Integer
        Dim segmento = NormalizarPrefijo(prefijo)
        ' An unusable prefix creates nothing and saves no prefix.
        If segmento = "" Then Return 0

        ' .2 oficina, .3 receptor de la comunidad, .4 y .5 emisores de clientes
        Dim plantilla As (consecutivo As Integer, rol As String, nombre As String, orden As Integer)() = {
            (2, RolEmisorOficina, "Emisor oficina", 1),
            (3, RolReceptorComunidad, "Receptor comunidad", 2),
            (4, RolEmisorCliente, "Emisor clientes 1", 3),
            (5, RolEmisorCliente, "Emisor clientes 2", 4)
        }

        Dim creados As Integer = 0
        For Each equipo In plantilla
            Dim ip As String = $"{segmento}.{equipo.consecutivo}"
            Dim sql As String =
                "INSERT IGNORE INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden, activo)
                       VALUES (@comunidad, @rol, @nombre, @ip, @orden, 1)"
            Using cmd As New MySqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@comunidad", comunidadId)
                cmd.Parameters.AddWithValue("@rol", equipo.rol)
                cmd.Parameters.AddWithValue("@nombre", equipo.nombre)
                cmd.Parameters.AddWithValue("@ip", ip)
                cmd.Parameters.AddWithValue("@orden", equipo.orden)
                ' ExecuteNonQuery returns affected rows. A seed row rejected by a unique key adds
                ' 0, so running the seed again over an existing chain can return 0.
                creados += cmd.ExecuteNonQuery()
            End Using
        Next

        ' The prefix is saved even when every insert was skipped.
        GuardarPrefijo(conn, comunidadId, segmento)
        Return creados
    End Function

    ' Acepta "25" (como 192.168.25), "192.168.25", "192.168.25." o una IP
    ' completa, y devuelve los tres primeros octetos.
    Public Function NormalizarPrefijo(prefijo As String) As String
        ' Null, empty and whitespace-only input all give "", which every caller treats as "no
        ' segment".
        If String.IsNullOrWhiteSpace(prefijo) Then Return ""

        ' All trailing dots are removed before splitting, so "192.168.25." and "192.168.25.." both
        ' become three parts.
        Dim texto = prefijo.Trim().TrimEnd("."c)
        Dim partes = texto.Split("."c)
        Select Case partes.Length
            Case 1
                Dim ultimoOcteto As Integer
                ' A single number from 0 to 255 is taken as the third octet of 192.168.x, so "25"
                ' becomes "192.168.25". Values like "300" or "abc" fall through to "".
                If Int32.TryParse(partes(0), ultimoOcteto) AndAlso ultimoOcteto >= 0 AndAlso ultimoOcteto <= 255 Then
                    Return $"192.168.{ultimoOcteto}"
                End If
            Case 3
                ' Three parts are returned as typed after trimming; their contents are not parsed.
                Return texto
            Case 4
                Return String.Join(".", partes.Take(3))
        End Select
        ' Any other part count, such as "192.168" or five parts, gives "".
        Return ""
    End Function

    ' ---- Guardado de equipos capturados a mano ----

    Public Sub GuardarDispositivo(conn As MySqlConnection, comunidadId As Integer, dispositivo As DispositivoRed)
        ' A positive Id updates that row in place. The UPDATE changes neither comunidad_id nor
        ' activo, so a device cannot be moved between communities or reactivated this way.
        If dispositivo.Id > 0 Then
            Dim sql As String =
                "UPDATE comunidad_dispositivo
                          SET rol = @rol, nombre = @nombre, ip = @ip, orden = @orden,
                              en_trazo = @enTrazo, modelo = @modelo, auditoria = @auditoria
                       WHERE id = @id"
            Using cmd As New MySqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@rol", dispositivo.Rol)
                cmd.Parameters.AddWithValue("@nombre", dispositivo.Nombre)
                cmd.Parameters.AddWithValue("@ip", dispositivo.Ip)
                cmd.Parameters.AddWithValue("@orden", dispositivo.Orden)
                ' en_trazo and auditoria decide whether the chain queries list the device, so
                ' editing them moves a discovered device into or out of diagnostics.
                cmd.Parameters.AddWithValue("@enTrazo", If(dispositivo.EnTrazo, 1, 0))
                cmd.Parameters.AddWithValue("@modelo", Recortar(dispositivo.Modelo, 60))
                cmd.Parameters.AddWithValue("@auditoria", Auditoria.Normalizar(dispositivo.TipoAuditoria))
                cmd.Parameters.AddWithValue("@id", dispositivo.Id)
                cmd.ExecuteNonQuery()
            End Using
        Else
            Dim sql As String =
                "INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden, activo, en_trazo, modelo, auditoria)
                       VALUES (@comunidad, @rol, @nombre, @ip, @orden, 1, @enTrazo, @modelo, @auditoria)
                       ON DUPLICATE KEY UPDATE rol = VALUES(rol), nombre = VALUES(nombre), orden = VALUES(orden),
                                               activo = 1, en_trazo = VALUES(en_trazo), modelo = VALUES(modelo),
                                               auditoria = VALUES(auditoria)"
            ' On a duplicate key, every listed field is overwritten and activo is set back to 1.
            ' ip and comunidad_id are not in the update list and keep their stored values.
            Using cmd As New MySqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@comunidad", comunidadId)
                cmd.Parameters.AddWithValue("@rol", dispositivo.Rol)
                cmd.Parameters.AddWithValue("@nombre", dispositivo.Nombre)
                cmd.Parameters.AddWithValue("@ip", dispositivo.Ip)
                cmd.Parameters.AddWithValue("@orden", dispositivo.Orden)
                cmd.Parameters.AddWithValue("@enTrazo", If(dispositivo.EnTrazo, 1, 0))
                cmd.Parameters.AddWithValue("@modelo", Recortar(dispositivo.Modelo, 60))
                cmd.Parameters.AddWithValue("@auditoria", Auditoria.Normalizar(dispositivo.TipoAuditoria))
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    Public Sub BorrarDispositivo(conn As MySqlConnection, id As Integer)
        Using cmd As New MySqlCommand(
            "DELETE FROM comunidad_dispositivo WHERE id = @id", conn)
            ' Removes the row outright rather than clearing activo. A client whose emisor_id still
            ' holds this id then gets emisorAsignado = False from ObtenerCadenaDeCliente.
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ---- Diagnóstico ----

    ' Recorre la cadena en orden y hace ping a cada equipo desde el router. El
    ' primero que no responde queda como punto de falla; el resumen señala
    ' además pérdida de paquetes o latencia alta cuando todos responden.
    Public Function EjecutarDiagnostico(servicio As MikrotikServicio, dispositivos As List(Of DispositivoRed),
                                        Optional intentos As Integer = 4) As ResultadoDiagnostico
        Dim resultado As New ResultadoDiagnostico()
        Dim salida As New StringBuilder()

        For Each dispositivo In dispositivos
            Dim ping As ResultadoPing
            If Not MikrotikServicio.EsIPValida(dispositivo.Ip) Then
                ' A missing or malformed IP is recorded as 0 sent, 0 received and 100% loss
                ' without contacting the router, and it still counts as a step.
                ping = New ResultadoPing With {.Detalle = "IP inválida o sin capturar", .Enviados = 0, .Recibidos = 0, .PerdidaPorcentaje = 100}
            Else
                ' The IP is escaped before being placed in the RouterOS command; intentos becomes
                ' the ping count, with 4 replies by default.
                ping = ParsearPing(servicio.Ejecutar(
                    $"/ping address={MikrotikServicio.EscaparValor(dispositivo.Ip)} count={intentos}"))
            End If

            resultado.Pasos.Add(New PasoDiagnostico With {.Dispositivo = dispositivo, .Ping = ping})
            salida.AppendLine($"{dispositivo.RolDescripcion} ({dispositivo.Ip}): " &
                If(ping.Respondio,
                    $"responde, {ping.PerdidaPorcentaje}% de pérdida, {ping.LatenciaMs:0.##} ms",
                    $"NO RESPONDE — {ping.Detalle}"))

            ' Only the first device that fails is kept as the failure point, because later
            ' failures find PuntoFalla already filled.
            If Not ping.Respondio AndAlso resultado.PuntoFalla = "" Then
                resultado.PuntoFalla = $"{dispositivo.RolDescripcion} ({dispositivo.Ip})"
            End If
        Next

        resultado.Salida = salida.ToString()
        ' The summary is built last because it reads both the completed steps and PuntoFalla.
        resultado.Resumen = ArmarResumen(resultado)
        Return resultado
    End Function

    Private Function ArmarResumen(resultado As ResultadoDiagnostico) As String
        ' An empty device list is reported as an unconfigured community rather than as a success
        ' or a failure.
        If resultado.Pasos.Count = 0 Then
            Return "No hay equipos configurados para esta comunidad."
        End If

        If resultado.Exito Then
            ' Toda la cadena responde: se distingue entre perder paquetes y
            ' simplemente contestar lento.

            ' Primero, pérdida de paquetes: el equipo con más pérdida.
            Dim conPerdida = resultado.Pasos.OrderByDescending(Function(p) p.Ping.PerdidaPorcentaje).First()
            ' OrderByDescending is stable, so equal losses keep chain order. With losses 0, 25 and
            ' 25, the first device at 25% is reported.
            If conPerdida.Ping.PerdidaPorcentaje > 0 Then
                Return $"Toda la cadena responde, pero hay pérdida de paquetes: {conPerdida.Dispositivo.RolDescripcion} ({conPerdida.Dispositivo.Ip}) al {conPerdida.Ping.PerdidaPorcentaje}%. El enlace está degradado."
            End If

            ' Sin pérdida: se señala el equipo con la latencia más alta.
            Dim masLento = resultado.Pasos.OrderByDescending(Function(p) p.Ping.LatenciaMs).First()
            ' Slowness is checked only when no step lost packets; the slowest step is reported
            ' when its Lento flag is set.
            If masLento.Lento Then
                Return $"Toda la cadena responde, pero {masLento.Dispositivo.RolDescripcion} ({masLento.Dispositivo.Ip}) contesta lento: {masLento.Ping.LatenciaMs:0.##} ms, arriba de los 50 ms que se dan por buenos. El equipo está prendido; lo que se está degradando es el enlace."
            End If
            Return $"Toda la cadena responde. Latencia más alta: {masLento.Dispositivo.RolDescripcion} con {masLento.Ping.LatenciaMs:0.##} ms."
        End If

        ' Si el cliente sí responde, su servicio está en pie y lo que falla son
        ' otros equipos de la red.
        Dim cliente = resultado.Pasos.FirstOrDefault(Function(p) p.Dispositivo.Rol = RolCliente)
        ' This branch applies only when the list passed in contains a step with role cliente. The
        ' segment-based chains here exclude that role, so callers must add the client themselves.
        If cliente IsNot Nothing AndAlso cliente.Ping.Respondio Then
            ' Lists every non-responding step, not just the first.
            Dim resto = resultado.Pasos.Where(Function(p) Not p.Ping.Respondio).
                        Select(Function(p) $"{p.Dispositivo.RolDescripcion} ({p.Dispositivo.Ip})").ToList()
            Return $"El cliente responde ({cliente.Ping.LatenciaMs:0.##} ms, {cliente.Ping.PerdidaPorcentaje}% de pérdida), " &
                   $"así que su servicio está en pie. Lo que no contesta en esta red es: {String.Join(", ", resto)}. " &
                   "Revísalo aparte, no afecta a este cliente."
        End If

        ' Si no responde el primer equipo, no hay eslabón anterior con qué
        ' comparar.
        Dim indice = resultado.Pasos.FindIndex(Function(p) Not p.Ping.Respondio)
        ' indice 0 means the first device failed, so there is no earlier device to compare. A
        ' result of -1 (nothing failed) also leaves anterior as Nothing and takes the first-link
        ' message.
        Dim anterior = If(indice > 0, resultado.Pasos(indice - 1), Nothing)
        If anterior Is Nothing Then
            Return $"No responde el primer eslabón: {resultado.PuntoFalla}. Revisa el enlace desde la oficina antes de salir a campo."
        End If
        Return $"Falla en {resultado.PuntoFalla}. El eslabón anterior ({anterior.Dispositivo.RolDescripcion}, {anterior.Dispositivo.Ip}) sí responde, " &
               "así que el problema está en ese salto: antena apagada, sin línea de vista, sin energía o desalineada."
    End Function

    Public Function ParsearPing(salida As String) As ResultadoPing
        Dim resultado As New ResultadoPing()

        If salida Is Nothing OrElse salida.StartsWith("ERROR:") Then
            ' A null output becomes "sin respuesta del router". An "ERROR:" reply keeps its text
            ' with the marker removed. Counts, loss and latency stay at their defaults in both
            ' cases.
            resultado.Detalle = If(salida, "sin respuesta del router").Replace("ERROR:", "").Trim()
            Return resultado
        End If

        ' Each field is filled only when its key appears in the output; a missing key leaves that
        ' field at its default.
        Dim coincidencia = RegexEnviados.Match(salida)
        If coincidencia.Success Then resultado.Enviados = Int32.Parse(coincidencia.Groups(1).Value)

        coincidencia = RegexRecibidos.Match(salida)
        If coincidencia.Success Then resultado.Recibidos = Int32.Parse(coincidencia.Groups(1).Value)

        coincidencia = RegexPerdida.Match(salida)
        If coincidencia.Success Then resultado.PerdidaPorcentaje = Int32.Parse(coincidencia.Groups(1).Value)

        coincidencia = RegexLatencia.Match(salida)
        ' Group 2 is empty or "ms" for milliseconds, "us" for microseconds and "s" for seconds. For example,
        ' "avg-rtt=1.25s" is stored as 1250 ms and "avg-rtt=3.4ms" as 3.4.
        If coincidencia.Success Then
            ' The invariant culture is used so that "3.4" parses as 3.4 even when the machine's
            ' culture uses a decimal comma.
            Dim latencia = Double.Parse(coincidencia.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture)
            If coincidencia.Groups(2).Value = "s" Then latencia *= 1000
            If coincidencia.Groups(2).Value = "us" Then latencia /= 1000
            resultado.LatenciaMs = latencia
        End If

        ' Si el equipo no respondió, se anota el motivo.
        If Not resultado.Respondio Then
            ' The reason is chosen by text: output containing "host unreachable" means there is no
            ' route, and anything else is treated as a timeout.
            resultado.Detalle = If(salida.Contains("host unreachable"), "host inalcanzable (no hay ruta)", "sin respuesta (timeout)")
        End If
        Return resultado
    End Function

    ' Entra por SSH a la antena y reúne su estado con el comando de AirOS y,
    ' como respaldo, los de RouterOS; el texto resultante se muestra completo.
    Public Function ConsultarAntena(ip As String) As ResultadoMikrotik
        ' Configuration is loaded before every query so that the SSH user, password, port and
        ' timeout come from the current settings.
        MikrotikConfiguracion.Cargar(False)

        If Not MikrotikServicio.EsIPValida(ip) Then
            Return ResultadoMikrotik.Falla($"'{ip}' no es una dirección IP válida.", "")
        End If

        Using ssh As New SshMikrotik()
            ' The address is validated before any connection is attempted. A failed login returns
            ' at once with the SSH error and a hint, and the Using block disposes the session on
            ' every return.
            If Not ssh.Connect(ip, MikrotikConfiguracion.UsuarioAntena, MikrotikConfiguracion.ClaveAntena,
                               MikrotikConfiguracion.PuertoAntena, MikrotikConfiguracion.TiempoEsperaSegundos) Then
                Return ResultadoMikrotik.Falla(
                    $"No se pudo entrar por SSH a la antena {ip}: {ssh.UltimoError}" & vbCrLf &
                    "Revisa el usuario y la clave de antenas en la configuración, o ábrela en el navegador para revisarla a mano.", "")
            End If

            ' Primero el comando de AirOS; luego los de RouterOS como respaldo en
            ' caso de que la antena sea MikroTik.
            Dim comandos = {"mca-status", "/system resource print",
                            "/interface wireless registration-table print detail without-paging",
                            "/interface wireless monitor numbers=0 once"}
            Dim acumulado As New StringBuilder()
            Dim algoRespondio As Boolean = False
            ' All four commands run even after one succeeds; output that is blank or starts with
            ' "ERROR:" is dropped, and the rest is kept under a "── comando ──" header.
            For Each comando In comandos
                Dim respuesta = ssh.ExecuteCommand(comando)
                If Not String.IsNullOrWhiteSpace(respuesta) AndAlso Not respuesta.StartsWith("ERROR:") Then
                    algoRespondio = True
                    acumulado.AppendLine($"── {comando} ──")
                    acumulado.AppendLine(respuesta.Trim())
                    acumulado.AppendLine()
                End If
            Next

            ' Failure is reported only when none of the commands produced usable output; one
            ' answer is enough for success.
            If Not algoRespondio Then
                Return ResultadoMikrotik.Falla($"La antena {ip} aceptó la conexión pero no respondió ninguno de los comandos de diagnóstico conocidos (AirOS / RouterOS).", "")
            End If

            Return ResultadoMikrotik.Ok($"Estado de la antena {ip} consultado.", acumulado.ToString())
        End Using
    End Function

    Public Function AbrirEnNavegador(ip As String) As ResultadoMikrotik
        MikrotikConfiguracion.Cargar(False)

        If Not MikrotikServicio.EsIPValida(ip) Then
            Return ResultadoMikrotik.Falla($"'{ip}' no es una dirección IP válida.", "")
        End If

        Try
            ' Uses https only when the configured protocol is "https" in any letter case; any
            ' other value falls back to http.
            Dim protocolo = If(MikrotikConfiguracion.ProtocoloAntena.ToLowerInvariant() = "https", "https", "http")
            Process.Start($"{protocolo}://{ip}")
            Return ResultadoMikrotik.Ok($"Se abrió {protocolo}://{ip} en el navegador. Inicia sesión en la antena para revisarla.", "")
        Catch ex As Exception
            Return ResultadoMikrotik.Falla("No se pudo abrir la antena en el navegador: " & ex.Message, "")
        End Try
    End Function

    ' ---- Bitácora ----

    ' Guarda el diagnóstico y cada eslabón revisado. Devuelve el folio asignado
    ' al diagnóstico.
    Public Function GuardarDiagnostico(conn As MySqlConnection, comunidadId As Integer, clienteId As Integer,
                                       resultado As ResultadoDiagnostico) As Integer
        Dim sqlMaestro As String =
            "INSERT INTO diagnostico_red
                                (fecha, comunidad_id, cliente_id, usuario, resultado, punto_falla, resumen)
                             VALUES
                                (@fecha, @comunidad, @cliente, @usuario, @resultado, @puntoFalla, @resumen)"

        Dim folio As Integer
        ' The master row is inserted first because every detail row needs its generated id, read
        ' through LastInsertedId and returned as the folio.
        Using cmdMaestro As New MySqlCommand(sqlMaestro, conn)
            cmdMaestro.Parameters.AddWithValue("@fecha", DateTime.Now)
            ' Ids of zero or less are stored as NULL, so a diagnosis can be logged without a
            ' community or a client.
            cmdMaestro.Parameters.AddWithValue("@comunidad", If(comunidadId > 0, CObj(comunidadId), DBNull.Value))
            cmdMaestro.Parameters.AddWithValue("@cliente", If(clienteId > 0, CObj(clienteId), DBNull.Value))
            cmdMaestro.Parameters.AddWithValue("@usuario", Sesion.NombreUsuarioActual)
            cmdMaestro.Parameters.AddWithValue("@resultado", If(resultado.Exito, "OK", "FALLA"))
            cmdMaestro.Parameters.AddWithValue("@puntoFalla", resultado.PuntoFalla)
            ' The summary is cut to its first 255 characters, as is each step's detail below.
            cmdMaestro.Parameters.AddWithValue("@resumen", Recortar(resultado.Resumen, 255))
            cmdMaestro.ExecuteNonQuery()
            folio = Convert.ToInt32(cmdMaestro.LastInsertedId)
        End Using

        ' One detail row per step, in the same order as the steps; it copies the device data as it
        ' was at diagnosis time.
        For Each paso In resultado.Pasos
            Dim sqlDetalle As String =
                "INSERT INTO diagnostico_detalle
                                 (diagnostico_id, orden, rol, nombre, ip, respondio, enviados, recibidos, perdida, latencia_ms, detalle)
                              VALUES
                                 (@folio, @orden, @rol, @nombre, @ip, @respondio, @enviados, @recibidos, @perdida, @latencia, @detalle)"
            Using cmdDetalle As New MySqlCommand(sqlDetalle, conn)
                cmdDetalle.Parameters.AddWithValue("@folio", folio)
                cmdDetalle.Parameters.AddWithValue("@orden", paso.Dispositivo.Orden)
                cmdDetalle.Parameters.AddWithValue("@rol", paso.Dispositivo.Rol)
                cmdDetalle.Parameters.AddWithValue("@nombre", paso.Dispositivo.Nombre)
                cmdDetalle.Parameters.AddWithValue("@ip", paso.Dispositivo.Ip)
                cmdDetalle.Parameters.AddWithValue("@respondio", If(paso.Ping.Respondio, 1, 0))
                cmdDetalle.Parameters.AddWithValue("@enviados", paso.Ping.Enviados)
                cmdDetalle.Parameters.AddWithValue("@recibidos", paso.Ping.Recibidos)
                cmdDetalle.Parameters.AddWithValue("@perdida", paso.Ping.PerdidaPorcentaje)
                cmdDetalle.Parameters.AddWithValue("@latencia", paso.Ping.LatenciaMs)
                cmdDetalle.Parameters.AddWithValue("@detalle", Recortar(paso.Ping.Detalle, 255))
                cmdDetalle.ExecuteNonQuery()
            End Using
        Next
        Return folio
    End Function

    Private Function Recortar(texto As String, largo As Integer) As String
        ' Null or empty text becomes "", and longer text keeps its first largo characters; a
        ' 300-character summary cut to 255 keeps characters 0 to 254.
        If String.IsNullOrEmpty(texto) Then Return ""
        Return If(texto.Length <= largo, texto, texto.Substring(0, largo))
    End Function

End Module
