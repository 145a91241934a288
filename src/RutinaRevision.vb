Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

''' <summary>
''' Revisión diaria automática.
'''
''' La revisión tiene tres capas:
'''   1) Puertas de enlace a internet — el salto *cero* de toda la ruta
'''      (<see cref="SalidasInternet"/>).
'''   2) Comunidades — la topología capturada de cada comunidad se revisa de
'''      punta a punta.
'''   3) Clientes — revisión de los equipos de los clientes.
''' </summary>
Public Module RutinaRevision

    ' ----------------------------------------------------------------------
    '  Capa 1: puertas de enlace a internet (salto cero)
    ' ----------------------------------------------------------------------

    ''' <summary>
    ''' Lista de enlaces a internet guardados en la tabla de control, en formato
    ''' DispositivoRed. Es lo que se revisa: las puertas de enlace y sus módems.
    ''' </summary>
    Public Function ObtenerEnlaces(conn As MySqlConnection) As List(Of DispositivoRed)
        ' The schema is ensured before reading enlace_internet, as every public entry here does.
        MikrotikEsquema.Asegurar(conn, False)

        Dim lista As New List(Of DispositivoRed)
        ' Rows whose auditoria is 'ninguna' are skipped, and so are rows where it is NULL, because
        ' NULL <> 'ninguna' is not true in SQL.
        For Each fila As DataRow In Datos.Consultar(
                conn,
                "SELECT id, nombre, ip, orden FROM enlace_internet
               WHERE activo = 1 AND auditoria <> @oo
               ORDER BY orden, ip",
                Datos.Parametros("@oo", "ninguna")).Rows

            lista.Add(New DispositivoRed With {
                .Id = CInt(fila("id")),
                .Rol = "enlace_internet",
                .Nombre = CStr(fila("nombre")),
                .Ip = CStr(fila("ip")),
                .Orden = CInt(fila("orden"))})
        Next

        Return lista
    End Function

    ''' <summary>
    ''' Descubre los enlaces a internet y módems nuevos a partir de la tabla de
    ''' enrutamiento. Identifica direcciones .254 que hacen ping y cuya red
    ''' apunta a la salida principal configurada en el balanceador.
    ''' </summary>
    Public Function Descubrir(servicio As MikrotikServicio) As List(Of DispositivoRed)
        Dim nuevos As New List(Of DispositivoRed)

        ' Only active routes are read, so inactive uplinks are never discovered.
        Dim rutas As DataTable = MikrotikParser.ParsearTerse(servicio.Ejecutar("/ip route print terse without-paging where active=yes"))

        ' Obtener salida principal configurada en el balanceador
        MikrotikConfiguracion.Cargar(False)
        Dim salidaPrincipal As String = MikrotikConfiguracion.HostBalanceador.Trim()

        ' Buscar redes 192.168.X.0/24 cuya puerta de enlace apunte a la salida principal
        Dim subredesUnicas As New SortedSet(Of Integer)()
        For Each fila As DataRow In rutas.Rows
            ' Both columns are checked because the terse parse only holds the keys that appeared
            ' in the output.
            If rutas.Columns.Contains("dst-address") AndAlso Not fila.IsNull("dst-address") AndAlso rutas.Columns.Contains("gateway") AndAlso Not fila.IsNull("gateway") Then
                Dim gateway As String = CStr(fila("gateway")).Trim()
                If MikrotikServicio.EsIPValida(gateway) Then
                    ' Validar que el gateway de esta red apunte a la salida principal (si hay una configurada)
                    If salidaPrincipal = "" OrElse gateway.Equals(salidaPrincipal, StringComparison.OrdinalIgnoreCase) Then
                        Dim dst As String = CStr(fila("dst-address"))
                        Dim m As Match = Regex.Match(dst, "^192\.168\.(\d+)\.0/24$")
                        If m.Success Then
                            subredesUnicas.Add(Integer.Parse(m.Groups(1).Value))
                        End If
                    End If
                End If
            End If
        Next

        ' Conjunto de direcciones ocupadas para evitar duplicados
        Dim ocupadas As HashSet(Of String) = DireccionesOcupadas()

        ' Nombres registrados para las salidas
        Dim nombresRegistrados As Dictionary(Of String, String) = SalidasInternet.NombresDeWan()

        For Each subred In subredesUnicas
            Dim ip As String = $"192.168.{subred}.254"
            ' If DireccionesOcupadas hit a database error it returned an empty set, so every
            ' candidate .254 gets pinged.
            If Not ocupadas.Contains(ip) Then
                ' Verificar si tiene ping exitoso
                Dim resPing As ResultadoPing = DiagnosticoRed.ParsearPing(servicio.Ejecutar($"/ping address={ip} count=2"))
                ' Only addresses that answer the two-packet ping are proposed. Silent ones are
                ' simply left out.
                If resPing.Respondio Then
                    Dim nombreSugerido As String
                    If nombresRegistrados.ContainsKey(ip) Then
                        ' A registered WAN name keeps the subnet as a suffix, for example "name
                        ' (192.168.12)".
                        nombreSugerido = $"{nombresRegistrados(ip)} (192.168.{subred})"
                    Else
                        nombreSugerido = $"Módem 192.168.{subred}"
                    End If

                    nuevos.Add(New DispositivoRed With {
                        .Rol = "enlace_internet",
                        .Nombre = nombreSugerido,
                        .Ip = ip,
                        .Orden = subred})
                End If
            End If
        Next

        Return nuevos
    End Function

    ''' <summary>
    ''' Un conjunto de todas las direcciones IP actualmente ocupadas por
    ''' clientes, dispositivos de comunidades o enlaces a internet ya
    ''' registrados, para evitar duplicados en el
    ''' descubrimiento automático.
    ''' </summary>
    Private Function DireccionesOcupadas() As HashSet(Of String)
        ' Addresses are compared trimmed and ignoring case, matching the candidate strings built
        ' later.
        Dim ips As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Using conn = Datos.AbrirConexion()
                For Each fila As DataRow In Datos.Consultar(
                        conn, "SELECT ip FROM cliente WHERE ip IS NOT NULL AND ip <> ''
                     UNION
                     SELECT ip FROM comunidad_dispositivo WHERE activo = 1
                     UNION
                     SELECT ip FROM enlace_internet WHERE ip IS NOT NULL AND ip <> ''", Nothing).Rows
                    ips.Add(CStr(fila("ip")).Trim())
                Next
            End Using
        Catch
            ' Si la base falla, regresamos un conjunto vacío para no trabar el descubrimiento
        End Try
        Return ips
    End Function

    Public Function RegistrarEnlaces(conn As MySqlConnection,
                                     enlaces As List(Of DispositivoRed)) As Integer
        MikrotikEsquema.Asegurar(conn, False)

        Dim agregadas As Integer = 0
        For Each enlace As DispositivoRed In enlaces
            ' INSERT IGNORE adds 0 for a row a unique key rejects, so the total counts only links
            ' actually inserted.
            agregadas += Datos.Ejecutar(conn,
                "INSERT IGNORE INTO enlace_internet (nombre, ip, orden, activo) VALUES (@nombre, @ip, @orden, 1)",
                Datos.Parametros("@nombre", enlace.Nombre, "@ip", enlace.Ip, "@orden", enlace.Orden))
        Next
        Return agregadas
    End Function

    ' ----------------------------------------------------------------------
    '  Ejecución completa (equipos + clientes)
    ' ----------------------------------------------------------------------

    ''' <summary>
    ''' Corre toda la rutina. "avance(titulo, hecho, total)" permite mostrar el
    ''' progreso.
    ''' </summary>
    Public Function Ejecutar(servicio As MikrotikServicio,
                             Optional avance As Action(Of String, Integer, Integer) = Nothing) As ResultadoRutina

        Dim rutina As New ResultadoRutina

        ' One connection serves the whole run, and LAST_INSERT_ID in RegistrarCorrida relies on
        ' that.
        Using conn = Datos.AbrirConexion()
            MikrotikEsquema.Asegurar(conn, False)

            ' Comunidades a revisar: las que tienen topología capturada. Las que
            ' no tienen ningún equipo se señalan para que alguien registre su
            ' topología — no se pueden revisar a ciegas.
            Dim tablaCom As DataTable = Datos.Consultar(conn,
                "SELECT com.id, com.descripcion,
                        (SELECT COUNT(*) FROM comunidad_dispositivo cd
                          WHERE cd.comunidad_id = com.id AND cd.activo = 1 AND cd.en_trazo = 1) AS equipos
                 FROM comunidad com
                 WHERE IFNULL(com.estatus, 1) = 1
                 ORDER BY com.descripcion", Nothing)

            Dim bloques As New List(Of BloqueRevision)
            For Each fila As DataRow In tablaCom.Rows
                ' Only active devices with en_trazo = 1 count. Communities with none are reported
                ' instead of revised.
                If CInt(fila("equipos")) = 0 Then
                    rutina.SinTopologia.Add(CStr(fila("descripcion")))
                Else
                    bloques.Add(New BloqueRevision With {
                        .Titulo = CStr(fila("descripcion")),
                        .ComunidadId = CInt(fila("id"))})
                End If
            Next

            ' Step 1 is the gateways, steps 2 to bloques+1 are communities, and the last step is
            ' clients. With 3 communities the total is 5, communities report 2 to 4, and clients
            ' report 5.
            Dim totalPasos As Integer = bloques.Count + 2   ' +1 enlaces, +1 clientes

            If avance IsNot Nothing Then avance("Puertas de enlace a internet", 1, totalPasos)

            ' --- 1) Puertas de enlace a internet (salto cero) ---
            rutina.Salidas = SalidasInternet.Revisar(servicio, conn)
            GuardarBloqueDeSalidas(conn, rutina)

            ' --- 2) Comunidades ---
            For i As Integer = 0 To bloques.Count - 1
                Dim bloque As BloqueRevision = bloques(i)
                If avance IsNot Nothing Then avance(bloque.Titulo, i + 2, totalPasos)

                Dim topologia As List(Of DispositivoRed) =
                    DiagnosticoRed.ObtenerTopologia(conn, bloque.ComunidadId)

                ' A community can pass the count query and still come back with no topology. It is
                ' then listed as lacking topology and gets no block.
                If topologia.Count = 0 Then
                    rutina.SinTopologia.Add(bloque.Titulo)
                    Continue For
                End If

                bloque.Resultado = DiagnosticoRed.EjecutarDiagnostico(servicio, topologia, 3)

                ' Guarda el folio como cualquier otra revisión, para que quede
                ' en el índice.
                Try
                    ' If saving fails, Folio keeps its default value, but the block is still added
                    ' and summarized.
                    bloque.Folio = DiagnosticoRed.GuardarDiagnostico(conn, bloque.ComunidadId, 0, bloque.Resultado)
                Catch
                    ' un fallo al guardar no debe tumbar la rutina
                End Try

                rutina.Bloques.Add(bloque)
            Next

            ' --- 3) Clientes ---
            If avance IsNot Nothing Then avance("Equipos de los clientes", totalPasos, totalPasos)

            Try
                ' If Ejecutar succeeds but Guardar throws, Clientes keeps its results even though
                ' they were never saved.
                rutina.Clientes = RevisionClientes.Ejecutar(servicio, conn, Nothing, 2)
                RevisionClientes.Guardar(conn, rutina.Clientes)
            Catch
                ' un fallo de los clientes no debe tumbar la rutina completa
            End Try

            ' The summary must exist before RegistrarCorrida, which stores it in the run record.
            rutina.Resumen = ArmarResumen(rutina)

            ' --- Bitácora de la corrida, para consultar folios más adelante ---
            Try
                ' If recording the run fails, Folio keeps its default and the result is still
                ' returned.
                rutina.Folio = RegistrarCorrida(conn, rutina)
            Catch
                ' no dejar de reportar la corrida por un fallo de historial
            End Try
        End Using

        Return rutina
    End Function

    ''' <summary>
    ''' Graba el resumen de puertas de enlace como un folio más, para que
    ''' también aparezca en el índice de revisiones.
    ''' </summary>
    Private Sub GuardarBloqueDeSalidas(conn As MySqlConnection,
                                       rutina As ResultadoRutina)
        ' Without gateways, no gateway block is added and nothing is saved.
        If rutina.Salidas Is Nothing OrElse rutina.Salidas.Salidas.Count = 0 Then Exit Sub

        Dim resultado As New ResultadoDiagnostico
        Dim orden As Integer = 0
        For Each s As SalidaInternet In rutina.Salidas.Salidas
            orden += 1
            ' The ping is built from the gateway status, not measured: Enviados is always 3 and
            ' Recibidos is 3 or 0.
            resultado.Pasos.Add(New PasoDiagnostico With {
                .Dispositivo = New DispositivoRed With {
                    .Rol = "enlace_internet",
                    .Nombre = s.Nombre,
                    .Ip = s.Ip,
                    .Orden = orden},
                .Ping = New ResultadoPing With {
                    .Enviados = 3,
                    .Recibidos = If(s.Responde, 3, 0),
                    .PerdidaPorcentaje = s.PerdidaPorcentaje,
                    .LatenciaMs = s.LatenciaMs,
                    .Detalle = If(s.Detalle = "", s.Estado, s.Detalle)}})

            ' Only the first gateway that is not Correcta becomes the failure point.
            If Not s.Correcta AndAlso resultado.PuntoFalla = "" Then
                resultado.PuntoFalla = $"{s.Nombre} ({s.Ip}): {s.Estado}"
            End If
        Next

        resultado.Resumen = rutina.Salidas.Resumen
        resultado.Salida = rutina.Salidas.Detalle

        Dim bloque As New BloqueRevision With {
            .Titulo = "Puertas de enlace a internet",
            .ComunidadId = 0,
            .Resultado = resultado}

        Try
            ' Community id 0 marks the gateway block among the saved diagnostics.
            bloque.Folio = DiagnosticoRed.GuardarDiagnostico(conn, 0, 0, resultado)
        Catch
            ' un fallo de guardado no debe tumbar la rutina
        End Try

        ' Inserting at index 0 keeps the gateway block ahead of any community block in Bloques.
        rutina.Bloques.Insert(0, bloque)
    End Sub

    ''' <summary>
    ''' Indica si ya existe al menos una revisión automática registrada hoy.
    ''' Sirve para no correr dos veces en el mismo día.
    ''' </summary>
    Public Function YaSeCorrioHoy(conn As MySqlConnection) As Boolean
        MikrotikEsquema.Asegurar(conn, False)
        ' Any row dated from local midnight onward counts, including rows dated later than now.
        Return Datos.EscalarEntero(conn,
            "SELECT COUNT(*) FROM revision_diaria WHERE fecha >= @desde",
            Datos.Parametros("@desde", Date.Today), 0) > 0
    End Function

    ''' <summary>
    ''' Fecha y hora de la última corrida registrada, o Nothing si nunca se ha
    ''' corrido.
    ''' </summary>
    Public Function UltimaCorrida(conn As MySqlConnection) As Date?
        MikrotikEsquema.Asegurar(conn, False)
        Dim valor = Datos.Escalar(conn, "SELECT MAX(fecha) FROM revision_diaria", Nothing)
        If valor Is Nothing Then Return Nothing
        Return CDate(valor)
    End Function

    ''' <summary>
    ''' Registra el resultado de una corrida automática como un folio más. Así
    ''' se puede saber cuándo se revisó por última vez y consultar folios
    ''' anteriores.
    ''' </summary>
    Private Function RegistrarCorrida(conn As MySqlConnection,
                                      rutina As ResultadoRutina) As Integer
        Datos.Ejecutar(conn,
            "INSERT INTO revision_diaria
                (fecha, usuario, bloques, bloques_con_falla, equipos, equipos_caidos, internet, resumen)
             VALUES
                (@fecha, @usuario, @bloques, @conFalla, @equipos, @caidos, @internet, @resumen)",
            Datos.Parametros(
                "@fecha", Date.Now,
                "@usuario", Sesion.NombreUsuarioActual,
                "@bloques", rutina.Bloques.Count,
                "@conFalla", rutina.BloquesConFalla,
                "@equipos", rutina.TotalEquipos,
                "@caidos", rutina.EquiposCaidos,
                "@internet", If(rutina.Salidas Is Nothing, "", rutina.Salidas.Estado),
                "@resumen", rutina.Resumen))
        ' LAST_INSERT_ID is per connection, so it has to run on the same connection as the INSERT.
        Return Datos.EscalarEntero(conn, "SELECT LAST_INSERT_ID()", Nothing, 0)
    End Function

    ''' <summary>
    ''' Historial de corridas automáticas entre dos fechas.
    ''' </summary>
    Public Function HistorialRevisiones(desde As Date, hasta As Date) As DataTable
        Using conn = Datos.AbrirConexion()
            MikrotikEsquema.Asegurar(conn, False)
            Return Datos.Consultar(conn,
                "SELECT id AS Folio, fecha AS Fecha, COALESCE(usuario,'') AS Usuario,
                        bloques AS Bloques, bloques_con_falla AS `Con falla`,
                        equipos AS Equipos, equipos_caidos AS Caídos,
                        COALESCE(internet,'') AS Internet, COALESCE(resumen,'') AS Resumen
                   FROM revision_diaria
                  WHERE fecha >= @desde AND fecha < @hasta
                  ORDER BY fecha DESC",
                Datos.Parametros("@desde", desde.Date, "@hasta", hasta.Date.AddDays(1)))
        End Using
    End Function

    ''' <summary>
    ''' Redacta el resumen en español con los puntos de falla.
    ''' </summary>
    Private Function ArmarResumen(rutina As ResultadoRutina) As String
        Dim texto As New System.Text.StringBuilder

        If rutina.Salidas IsNot Nothing Then
            texto.AppendLine(rutina.Salidas.Resumen)
        End If

        ' Blocks with no result are neither counted as failing nor listed.
        Dim comunidades As List(Of BloqueRevision) =
            rutina.Bloques.Where(Function(b) b.ComunidadId <> 0).ToList()
        Dim bloquesCaidos As List(Of BloqueRevision) =
            comunidades.Where(Function(b) b.Resultado IsNot Nothing AndAlso Not b.Resultado.Exito).ToList()

        If bloquesCaidos.Count = 0 Then
            texto.AppendLine($"Comunidades: {comunidades.Count} bloque(s) revisados, todo responde.")
        Else
            texto.AppendLine($"Comunidades: {bloquesCaidos.Count} de {comunidades.Count} bloque(s) con problema.")
            For Each bloque As BloqueRevision In bloquesCaidos
                texto.AppendLine($"  · {bloque.Titulo}: {bloque.Resultado.PuntoFalla}")
            Next
        End If

        If rutina.SinTopologia.Count > 0 Then
            texto.AppendLine($"Sin equipos capturados (no se pudieron revisar): {String.Join(", ", rutina.SinTopologia)}.")
        End If

        ' TrimEnd drops the newline left by the last AppendLine.
        Return texto.ToString().TrimEnd()
    End Function

End Module
