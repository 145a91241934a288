''' <summary>
''' Builds a tree of map nodes for the network, from the internet root through the balancer router
''' and its active uplinks, then the client router, communities, their devices and finally their
''' clients. Each node is colored by the newest ping result recorded for its IP within the history
''' window. Construir opens one connection and loads those results once into a dictionary that every
''' level shares. Root and balancer status are derived from the uplink nodes, so the uplinks must be
''' added before that summary runs. Clients attach to the emisor_cliente nodes collected while
''' devices are added, so devices must be added before clients.
''' </summary>
Public Module MapaRedDatos

    ''' <summary>
    ''' Days of diagnostic history looked back over; an IP with no check inside this window is
    ''' treated as never checked.
    ''' </summary>
    Private Const DiasDeHistorial As Integer = 30

    ''' <summary>
    ''' Result of the newest check of one IP: when it ran, whether it answered, loss percentage and
    ''' latency in ms. A null loss or latency is stored as 0.
    ''' </summary>
    Public Class EstadoIp
        Public Property Fecha As Date
        Public Property Respondio As Boolean
        Public Property Perdida As Integer
        Public Property Latencia As Double
    End Class

    ''' <summary>
    ''' A comunidadId of 0 includes every active community, and any other value includes only that
    ''' one. When incluirClientes is False the client query is skipped entirely. The connection is
    ''' disposed when the root is returned.
    ''' </summary>
    Public Function Construir(Optional comunidadId As Integer = 0, Optional incluirClientes As Boolean = True) As NodoMapa
        Using conn As MySql.Data.MySqlClient.MySqlConnection = Datos.AbrirConexion()
            ' Runs before any query and before HostBalanceador and Host are read below.
            MikrotikEsquema.Asegurar(conn, False)
            MikrotikConfiguracion.Cargar(False)

            ' Loaded once and passed down to every level, so each node's status is an in-memory
            ' lookup rather than a query per node.
            Dim estados As Dictionary(Of String, EstadoIp) = UltimosEstados(conn)
            Dim raiz As New NodoMapa With {.Clave = "internet", .Titulo = "INTERNET", .Tipo = "internet"}

            'el balanceador cuelga lo módems; cada enlace ya trae su revisión
            'normal, así que su estado se conoce
            Dim balanceador As NodoMapa = raiz.Agregar(New NodoMapa With {
                .Clave = "balanceador", .Titulo = "Router balanceador",
                .Subtitulo = "reparte las salidas", .Ip = MikrotikConfiguracion.HostBalanceador,
                .Tipo = "router", .Estado = EstadoNodo.Desconocido,
                .Detalle = "Es el que tiene colgados los módems y decide por cuál sale el tráfico."})

            AgregarSalidas(conn, balanceador, estados)

            'la luz del internet sale de TODAS las salidas activas: con que
            'una salga el tráfico camina, así que el internet responde
            'aunque una lámpara esté apagada
            Dim salidas = balanceador.Hijos.Where(Function(h) h.Tipo = "modem").ToList()
            ' Only uplinks with a known status count. Example: three modems that are Responde,
            ' NoResponde and Desconocido give revisadas 2 and sanas 1, so the root is Responde
            ' with "1 de 3 salidas responden". A Degradado modem is not counted as healthy. With
            ' Degradado and NoResponde and no Responde, the root is Degradado.
            Dim revisadas = salidas.Where(Function(m) m.Estado <> EstadoNodo.Desconocido).ToList()
            If revisadas.Count > 0 Then
                Dim sanas = revisadas.Where(Function(m) m.Estado = EstadoNodo.Responde).Count()
                raiz.Estado = If(sanas > 0, EstadoNodo.Responde,
                                 If(revisadas.All(Function(m) m.Estado = EstadoNodo.NoResponde),
                                    EstadoNodo.NoResponde, EstadoNodo.Degradado))
                raiz.Subtitulo = $"{sanas} de {salidas.Count} salidas responden"
                ' The balancer copies the root status only when at least one uplink was checked;
                ' otherwise it stays Desconocido.
                balanceador.Estado = raiz.Estado
            ElseIf salidas.Count > 0 Then
                ' The root status is left unset here. With no active uplinks at all, it gets no
                ' subtitle either.
                raiz.Subtitulo = $"{salidas.Count} salidas, ninguna revisada todavía"
            End If

            ' No Estado is set, so this router keeps NodoMapa's default status.
            Dim rCCR As NodoMapa = balanceador.Agregar(New NodoMapa With {
                .Clave = "ccr", .Titulo = "Router de clientes",
                .Subtitulo = "hotspot por comunidad", .Ip = MikrotikConfiguracion.Host,
                .Tipo = "router", .Detalle = "Aquí viven las cuentas de hotspot y las colas de velocidad."})

            AgregarComunidades(conn, rCCR, estados, comunidadId, incluirClientes)
            Return raiz
        End Using
    End Function

    Private Sub AgregarSalidas(conn As MySql.Data.MySqlClient.MySqlConnection, balanceador As NodoMapa, estados As Dictionary(Of String, EstadoIp))
        ' Only active links are read, ordered by orden and then ip. Each node key is built from
        ' the IP.
        For Each row As DataRow In Datos.Consultar(conn, "SELECT nombre, ip FROM enlace_internet WHERE activo = 1 ORDER BY orden, ip", Nothing).Rows
            Dim ip As String = Convert.ToString(row("ip"))
            balanceador.Agregar(New NodoMapa With {
                .Clave = "enlace:" & ip, .Titulo = Convert.ToString(row("nombre")),
                .Subtitulo = "salida a internet", .Ip = ip, .Tipo = "modem",
                .Estado = EstadoDe(estados, ip), .Detalle = DetalleDe(estados, ip)})
        Next
    End Sub

    ''' <summary>
    ''' A community with a null estatus counts as active. One with no comunidad_red row gets an
    ''' empty prefix as its subtitle.
    ''' </summary>
    Private Sub AgregarComunidades(conn As MySql.Data.MySqlClient.MySqlConnection, padre As NodoMapa, estados As Dictionary(Of String, EstadoIp), comunidadId As Integer, incluirClientes As Boolean)
        Dim tabla As DataTable = Datos.Consultar(conn,
            "SELECT com.id, com.descripcion, COALESCE(cr.prefijo,'') AS prefijo
             FROM comunidad com
             LEFT JOIN comunidad_red cr ON cr.comunidad_id = com.id
             WHERE IFNULL(com.estatus, 1) = 1 AND (@filtro = 0 OR com.id = @filtro)
             ORDER BY com.descripcion",
            Datos.Parametros("@filtro", comunidadId))

        For Each row As DataRow In tabla.Rows
            Dim id As Integer = Convert.ToInt32(row("id"))
            Dim nComunidad As NodoMapa = padre.Agregar(New NodoMapa With {
                .Clave = "comunidad:" & id, .Titulo = Convert.ToString(row("descripcion")),
                .Subtitulo = Convert.ToString(row("prefijo")), .Tipo = "comunidad"})
            AgregarEquipos(conn, nComunidad, id, estados, incluirClientes)
        Next
    End Sub

    Private Sub AgregarEquipos(conn As MySql.Data.MySqlClient.MySqlConnection, comunidad As NodoMapa, comunidadId As Integer, estados As Dictionary(Of String, EstadoIp), incluirClientes As Boolean)
        Dim tabla As DataTable = Datos.Consultar(conn,
            "SELECT id, rol, COALESCE(nombre,'') AS nombre, ip, orden, en_trazo, COALESCE(modelo,'') AS modelo
             FROM comunidad_dispositivo
             WHERE comunidad_id = @comunidad AND activo = 1 AND rol <> 'cpe_cliente'
             ORDER BY orden, id",
            Datos.Parametros("@comunidad", comunidadId))

        ' Maps a device id to its emisor_cliente node so that AgregarClientes can hang clients
        ' under it.
        Dim porId As New Dictionary(Of Integer, NodoMapa)
        ' These hold the latest office emitter and community receiver seen in orden/id order, so
        ' row order decides which parent later devices get.
        Dim nEmisor As NodoMapa = Nothing
        Dim nReceptor As NodoMapa = Nothing

        For Each row As DataRow In tabla.Rows
            Dim rol As String = Convert.ToString(row("rol"))
            Dim ip As String = Convert.ToString(row("ip"))
            ' Devices outside the trace are always Desconocido, even when their IP has a result,
            ' but their Detalle still shows that result.
            Dim enTrazo As Boolean = Convert.ToBoolean(row("en_trazo"))
            Dim modelo As String = Convert.ToString(row("modelo"))

            Dim nodo As New NodoMapa With {
                .Clave = "equipo:" & Convert.ToString(row("id")),
                .Titulo = If(Convert.ToString(row("nombre")) = "", DiagnosticoRed.DescribirRol(rol), Convert.ToString(row("nombre"))),
                .Subtitulo = DiagnosticoRed.DescribirRol(rol) & If(enTrazo, "", " · fuera del trazo"),
                .Ip = ip, .Tipo = rol,
                .Estado = If(enTrazo, EstadoDe(estados, ip), EstadoNodo.Desconocido),
                .Detalle = (If(modelo = "", "", "Modelo: " & modelo & vbCrLf) & DetalleDe(estados, ip)).Trim()}

            'la jerarquía sigue al trazo real: el emisor de la oficina manda,
            'vive bajo la comunidad y arrastra al receptor de su enlace
            Select Case rol
                Case "emisor_oficina"
                    comunidad.Agregar(nodo)
                    nEmisor = nodo
                Case "receptor_comunidad"
                    ' The receiver hangs under an office emitter only if one appeared earlier in
                    ' row order; otherwise it goes under the community.
                    Call If(nEmisor, comunidad).Agregar(nodo)
                    nReceptor = nodo
                Case "emisor_cliente"
                    ' Parent fallback is receiver, then emitter, then community. Example: rows
                    ' ordered emisor_oficina, receptor_comunidad, emisor_cliente nest as community
                    ' > emitter > receiver > client emitter.
                    Call If(nReceptor, If(nEmisor, comunidad)).Agregar(nodo)
                    ' Only emisor_cliente devices are registered, so a client whose emisor_id
                    ' points at another role falls back to the community.
                    porId(Convert.ToInt32(row("id"))) = nodo
                Case Else
                    comunidad.Agregar(nodo)
            End Select
        Next

        If incluirClientes Then AgregarClientes(conn, comunidad, comunidadId, porId, estados)
    End Sub

    Private Sub AgregarClientes(conn As MySql.Data.MySqlClient.MySqlConnection, comunidad As NodoMapa, comunidadId As Integer, porEmisor As Dictionary(Of Integer, NodoMapa), estados As Dictionary(Of String, EstadoIp))
        ' The cpe_cliente devices excluded from the device query show up here only as the antenna
        ' brand and model. Status is taken from the client's own IP.
        Dim tabla As DataTable = Datos.Consultar(conn,
            "SELECT c.id, c.nombre, COALESCE(c.ip,'') AS ip, COALESCE(c.emisor_id,0) AS emisor_id,
                    COALESCE(CONCAT(mk.nombre,' ',mo.nombre),'') AS antena,
                    COALESCE(c.velocidad_subida,'') AS subida, COALESCE(c.velocidad_bajada,'') AS bajada
             FROM cliente c
             LEFT JOIN comunidad_dispositivo d ON d.cliente_id = c.id AND d.rol = 'cpe_cliente'
             LEFT JOIN equipo_modelo mo ON mo.id = d.modelo_id
             LEFT JOIN equipo_marca mk ON mk.id = mo.marca_id
             WHERE c.id_comunidad = @comunidad AND c.estatus = 1
             ORDER BY c.nombre",
            Datos.Parametros("@comunidad", comunidadId))

        For Each row As DataRow In tabla.Rows
            Dim emisorId As Integer = Convert.ToInt32(row("emisor_id"))
            Dim ip As String = Convert.ToString(row("ip"))
            Dim antena As String = Convert.ToString(row("antena"))
            ' With both speeds empty this is "/" and is omitted. Example: subida "5M" and an empty
            ' bajada gives "5M/".
            Dim velocidad As String = Convert.ToString(row("subida")) & "/" & Convert.ToString(row("bajada"))

            ' Empty entries are filtered out when joining. DetalleDe never returns an empty
            ' string, so its text is always the last line.
            Dim linea As New List(Of String) From {If(antena <> "", "Antena: " & antena, "Antena: sin capturar")}
            If velocidad <> "/" Then linea.Add("Velocidad: " & velocidad)
            If emisorId <= 0 Then linea.Add("Sin emisor asignado: su diagnóstico revisa todos los del segmento.")
            linea.Add(DetalleDe(estados, ip))

            Dim nCliente As New NodoMapa With {
                .Clave = "cliente:" & Convert.ToString(row("id")),
                .Titulo = Convert.ToString(row("nombre")),
                .Subtitulo = If(antena = "", "sin antena capturada", antena),
                .Ip = ip, .Tipo = "cliente", .EsCliente = True,
                .Estado = EstadoDe(estados, ip),
                .Detalle = String.Join(vbCrLf, linea.Where(Function(t) t <> ""))}

            ' An emisor_id of 0 (null in the table) or one not registered in porEmisor places the
            ' client directly under the community.
            If emisorId > 0 AndAlso porEmisor.ContainsKey(emisorId) Then
                porEmisor(emisorId).Agregar(nCliente)
            Else
                comunidad.Agregar(nCliente)
            End If
        Next
    End Sub

    Private Function UltimosEstados(conn As MySql.Data.MySqlClient.MySqlConnection) As Dictionary(Of String, EstadoIp)
        ' Keys are case-insensitive and trimmed on insert; EstadoDe and DetalleDe trim the same
        ' way on lookup.
        Dim lista As New Dictionary(Of String, EstadoIp)(StringComparer.OrdinalIgnoreCase)

        'recorriendo las filas en orden dejamos al último vencer: el estado
        'actual de una dirección es el de su última revisión del mes
        For Each fila As DataRow In Datos.Consultar(conn,
            "SELECT d.ip, d.respondio, d.perdida, d.latencia_ms, e.fecha
               FROM diagnostico_detalle d
               INNER JOIN diagnostico_red e ON e.id = d.diagnostico_id
              WHERE e.fecha >= @desde AND d.ip IS NOT NULL AND d.ip <> ''
              ORDER BY e.fecha",
            Datos.Parametros("@desde", Date.Today.AddDays(-DiasDeHistorial))).Rows

            ' Each row overwrites any earlier one for the same IP. Because rows come in ascending
            ' fecha order, the newest check wins. Only respondio = 1 counts as answered.
            lista(Convert.ToString(fila("ip")).Trim()) = New EstadoIp With {
                .Fecha = Convert.ToDateTime(fila("fecha")),
                .Respondio = Convert.ToInt32(fila("respondio")) = 1,
                .Perdida = If(fila.IsNull("perdida"), 0, Convert.ToInt32(fila("perdida"))),
                .Latencia = If(fila.IsNull("latencia_ms"), 0.0, Convert.ToDouble(fila("latencia_ms")))}
        Next
        Return lista
    End Function

    Private Function EstadoDe(estados As Dictionary(Of String, EstadoIp), ip As String) As EstadoNodo
        ' No IP or no record gives Desconocido, no answer gives NoResponde, and any loss gives
        ' Degradado. Example: an answer with 20% loss is Degradado.
        If String.IsNullOrWhiteSpace(ip) OrElse Not estados.ContainsKey(ip.Trim()) Then Return EstadoNodo.Desconocido
        Dim e = estados(ip.Trim())
        If Not e.Respondio Then Return EstadoNodo.NoResponde
        If e.Perdida > 0 Then Return EstadoNodo.Degradado
        Return EstadoNodo.Responde
    End Function

    Private Function DetalleDe(estados As Dictionary(Of String, EstadoIp), ip As String) As String
        If String.IsNullOrWhiteSpace(ip) Then Return "Sin IP capturada."
        If Not estados.ContainsKey(ip.Trim()) Then Return "Nunca se ha revisado (o no en los últimos 30 días)."
        Dim e = estados(ip.Trim())
        ' Example: 05/03/2024 at 14:07 formats as "Revisado el 05/03/2024 14:07".
        Dim cuando As String = $"Revisado el {e.Fecha:dd/MM/yyyy HH:mm}"
        If Not e.Respondio Then Return cuando & ": NO RESPONDIÓ."
        ' Latency shows up to two decimals without trailing zeros, so 12.5 prints "12.5" and 8
        ' prints "8".
        Return $"{cuando}: respondió con {e.Perdida}% de pérdida y {e.Latencia:0.##} ms."
    End Function

    ''' <summary>
    ''' Desconocido and any other unlisted value map to "Sin datos".
    ''' </summary>
    Public Function DescribirEstado(estado As EstadoNodo) As String
        Select Case estado
            Case EstadoNodo.Responde : Return "Responde"
            Case EstadoNodo.Degradado : Return "Responde con pérdida"
            Case EstadoNodo.NoResponde : Return "No responde"
            Case Else : Return "Sin datos"
        End Select
    End Function

End Module
