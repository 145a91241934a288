Imports MySql.Data.MySqlClient

''' <summary>Resumen de las revisiones guardadas de un cliente, para responder de
''' inmediato "¿a éste ya se le había diagnosticado?" y "¿cómo viene su línea?".</summary>
Public Class ResumenDiagnosticoCliente
    Public Property Revisiones As Integer
    Public Property Fallas As Integer
    Public Property RevisionesRecientes As Integer
    Public Property FallasRecientes As Integer
    Public Property Primera As Date?
    Public Property Ultima As Date?
    ''' <summary>El punto de falla que más se repite a este cliente; cadena vacía si no hay.</summary>
    Public Property PuntoFallaFrecuente As String = ""
    Public Property VecesPuntoFalla As Integer
    Public Property LatenciaPromedio As Decimal
    Public Property LatenciaMaxima As Decimal
    Public Property PerdidaPromedio As Decimal
    Public ReadOnly Property PorcentajeFalla As Integer
        Get
            ' CInt rounds halves to even, so 1 failure in 8 checks (12.5) shows 12 and 3 in 8
            ' (37.5) shows 38. Zero checks gives 0 instead of dividing by zero.
            Return If(Revisiones = 0, 0, CInt(Fallas * 100.0 / Revisiones))
        End Get
    End Property
End Class

''' <summary>
''' Consultas para el historial de diagnósticos: el que ve el asistente al atender
''' a un cliente ("¿ya se le había diagnosticado?") y los reportes para el gerente.
''' </summary>
Public Module HistorialDiagnosticos

    ''' <summary>Días hacia atrás que cuentan como revisiones "recientes".</summary>
    Public Const DiasRecientes As Integer = 90

    ''' <summary>Las revisiones guardadas a un cliente, de la más nueva a la más vieja,
    ''' con la latencia y la pérdida que obtuvo SU equipo del lado del cliente.</summary>
    Public Function DeCliente(ByVal conn As MySqlConnection, ByVal clienteId As Integer,
                              Optional ByVal tope As Integer = 200) As DataTable
        ' tope is an Integer, so only digits are joined into the SQL text. It must not be
        ' negative, because LIMIT rejects that. The LEFT JOIN keeps checks that have no
        ' client-side row, leaving their latency and loss null.
        Return Datos.Consultar(conn,
            "SELECT d.id AS folio, d.fecha, d.resultado,
                    COALESCE(d.punto_falla,'') AS punto_falla,
                    COALESCE(d.usuario,'')     AS usuario,
                    dc.latencia_ms             AS latencia_cliente,
                    dc.perdida                 AS perdida_cliente,
                    COALESCE(d.resumen,'')     AS resumen
               FROM diagnostico_red d
               LEFT JOIN diagnostico_detalle dc
                      ON dc.diagnostico_id = d.id AND dc.rol = @rolCliente
              WHERE d.cliente_id = @cliente
              ORDER BY d.fecha DESC
              LIMIT " & tope,
            Datos.Parametros("@cliente", clienteId, "@rolCliente", "cliente"))
    End Function

    ''' <summary>Los datos de la pantalla de pronto: conteos, fechas, el punto de falla
    ''' que más se repite y la latencia del equipo del cliente.</summary>
    Public Function ResumenDeCliente(ByVal conn As MySqlConnection,
                                     ByVal clienteId As Integer) As ResumenDiagnosticoCliente
        Dim resumen As New ResumenDiagnosticoCliente
        ' SUM of a comparison counts the rows where it is true. COALESCE turns the NULL that
        ' SUM gives over no rows into 0. @desde is midnight 90 days back, so that whole day
        ' counts as recent.
        Dim t As DataTable = Datos.Consultar(conn,
            "SELECT COUNT(*) AS revisiones,
                    COALESCE(SUM(resultado = 'FALLA'), 0) AS fallas,
                    COALESCE(SUM(fecha >= @desde), 0) AS recientes,
                    COALESCE(SUM(fecha >= @desde AND resultado = 'FALLA'), 0) AS fallas_recientes,
                    MIN(fecha) AS primera, MAX(fecha) AS ultima
               FROM diagnostico_red
              WHERE cliente_id = @cliente",
            Datos.Parametros("@cliente", clienteId, "@desde", Date.Today.AddDays(-DiasRecientes)))
        If t.Rows.Count > 0 Then
            With t.Rows(0)
                resumen.Revisiones = Convert.ToInt32(.Item("revisiones"))
                resumen.Fallas = Convert.ToInt32(.Item("fallas"))
                resumen.RevisionesRecientes = Convert.ToInt32(.Item("recientes"))
                resumen.FallasRecientes = Convert.ToInt32(.Item("fallas_recientes"))
                ' MIN and MAX are NULL when the client has no checks, so the dates stay empty.
                If Not .IsNull("primera") Then resumen.Primera = Convert.ToDateTime(.Item("primera"))
                If Not .IsNull("ultima") Then resumen.Ultima = Convert.ToDateTime(.Item("ultima"))
            End With
        End If
        ' With no checks the other two queries are skipped, leaving the point of failure as ""
        ' and the latency figures at 0.
        If resumen.Revisiones = 0 Then Return resumen

        ' El punto de falla que más se repite en el domicilio del cliente.
        Dim puntos As DataTable = Datos.Consultar(conn,
            "SELECT punto_falla, COUNT(*) AS veces
               FROM diagnostico_red
              WHERE cliente_id = @cliente AND resultado = 'FALLA' AND COALESCE(punto_falla,'') <> ''
              GROUP BY punto_falla
              ORDER BY veces DESC, MAX(fecha) DESC
              LIMIT 1",
            Datos.Parametros("@cliente", clienteId))
        ' On equal counts, ORDER BY picks the point that failed most recently. Failures with a
        ' blank point are never counted.
        If puntos.Rows.Count > 0 Then
            resumen.PuntoFallaFrecuente = Convert.ToString(puntos.Rows(0).Item("punto_falla"))
            resumen.VecesPuntoFalla = Convert.ToInt32(puntos.Rows(0).Item("veces"))
        End If

        ' La latencia y la pérdida que ha obtenido su equipo revisión tras revisión.
        Dim lat As DataTable = Datos.Consultar(conn,
            "SELECT AVG(dd.latencia_ms) AS promedio, MAX(dd.latencia_ms) AS maxima, AVG(dd.perdida) AS perdida
               FROM diagnostico_detalle dd
               JOIN diagnostico_red d ON d.id = dd.diagnostico_id
              WHERE d.cliente_id = @cliente AND dd.rol = @rolCliente AND dd.respondio = 1",
            Datos.Parametros("@cliente", clienteId, "@rolCliente", "cliente"))
        ' Only detail rows where the client's device answered are averaged. If none answered,
        ' AVG is NULL and the fields stay 0.
        If lat.Rows.Count > 0 Then
            With lat.Rows(0)
                If Not .IsNull("promedio") Then resumen.LatenciaPromedio = Convert.ToDecimal(.Item("promedio"))
                If Not .IsNull("maxima") Then resumen.LatenciaMaxima = Convert.ToDecimal(.Item("maxima"))
                If Not .IsNull("perdida") Then resumen.PerdidaPromedio = Convert.ToDecimal(.Item("perdida"))
            End With
        End If
        Return resumen
    End Function

    ''' <summary>La bitácora de una revisión: cada equipo probado, en orden.</summary>
    Public Function Detalle(ByVal conn As MySqlConnection, ByVal folio As Integer) As DataTable
        ' id breaks ties between steps that share the same orden.
        Return Datos.Consultar(conn,
            "SELECT orden, rol, nombre, ip,
                    IF(respondio = 1, 'SÍ', 'NO') AS responde,
                    enviados, recibidos, perdida, latencia_ms, COALESCE(detalle,'') AS detalle
               FROM diagnostico_detalle
              WHERE diagnostico_id = @folio
              ORDER BY orden, id",
            Datos.Parametros("@folio", folio))
    End Function

    ''' <summary>Lo que se le lee al asistente cuando va a ATENDER a un cliente: las
    ''' revisiones anteriores y cómo ha venido su línea.</summary>
    Public Function Leer(ByVal resumen As ResumenDiagnosticoCliente) As String
        If resumen.Revisiones = 0 Then
            Return "A este cliente todavía no se le ha guardado ninguna revisión."
        End If
        Dim partes As New List(Of String)
        partes.Add($"{resumen.Revisiones} revisión(es), {resumen.Fallas} con falla ({resumen.PorcentajeFalla}%).")
        ' The recent-window sentence is left out when nothing falls inside the last
        ' DiasRecientes days.
        If resumen.RevisionesRecientes > 0 Then
            partes.Add($"En los últimos {DiasRecientes} días: {resumen.RevisionesRecientes}, {resumen.FallasRecientes} con falla.")
        End If
        If resumen.Ultima.HasValue Then
            partes.Add($"Última: {resumen.Ultima.Value:dd/MM/yyyy HH:mm}.")
        End If
        If resumen.PuntoFallaFrecuente <> "" Then
            partes.Add($"Donde más se le rompe: {resumen.PuntoFallaFrecuente} ({resumen.VecesPuntoFalla} vez/veces).")
        End If
        ' A zero average is read as "no latency recorded", so the sentence is skipped. A true
        ' 0 ms average is skipped the same way.
        If resumen.LatenciaPromedio > 0 Then
            partes.Add($"Su equipo contesta en {resumen.LatenciaPromedio:0.##} ms de promedio (máxima {resumen.LatenciaMaxima:0.##} ms), " &
                       $"con {resumen.PerdidaPromedio:0.#}% de pérdida.")
        End If
        ' The sentences are always read in this fixed order, separated by single spaces.
        Return String.Join(" ", partes)
    End Function

    ''' <summary>Reporte gerencial: las revisiones del rango, por cliente, con cuántas
    ''' tuvo falla, cuándo fue su última revisión y la latencia promedio de su equipo.</summary>
    Public Function PorCliente(ByVal conn As MySqlConnection,
                               ByVal desde As Date, ByVal hasta As Date) As DataTable
        ' The join to the detail rows can repeat a check, so revisiones and fallas use
        ' COUNT(DISTINCT d.id). Each group has at least one check, so the percentage never
        ' divides by zero. Any estatus other than 1 or 2 shows as 'Baja'. BETWEEN includes
        ' both ends. A hasta at midnight leaves out later checks that day.
        Return Datos.Consultar(conn,
            "SELECT d.cliente_id AS clave,
                    c.nombre AS cliente,
                    COALESCE(com.descripcion,'') AS comunidad,
                    CASE c.estatus WHEN 1 THEN 'Activo'
                                   WHEN 2 THEN 'Por instalar'
                                   ELSE 'Baja' END AS situacion,
                    COUNT(DISTINCT d.id) AS revisiones,
                    COUNT(DISTINCT CASE WHEN d.resultado = 'FALLA' THEN d.id END) AS fallas,
                    ROUND(COUNT(DISTINCT CASE WHEN d.resultado = 'FALLA' THEN d.id END) * 100
                          / COUNT(DISTINCT d.id)) AS porcentaje_falla,
                    MAX(d.fecha) AS ultima_revision,
                    MAX(CASE WHEN d.resultado = 'FALLA' THEN d.fecha END) AS ultima_falla,
                    ROUND(AVG(CASE WHEN dd.respondio = 1 THEN dd.latencia_ms END), 2) AS latencia_promedio
               FROM diagnostico_red d
               JOIN cliente c ON c.id = d.cliente_id
               LEFT JOIN comunidad com ON com.id = c.id_comunidad
               LEFT JOIN diagnostico_detalle dd
                      ON dd.diagnostico_id = d.id AND dd.rol = @rolCliente
              WHERE d.cliente_id IS NOT NULL AND d.fecha BETWEEN @desde AND @hasta
              GROUP BY d.cliente_id, c.nombre, com.descripcion, c.estatus
              ORDER BY fallas DESC, revisiones DESC, cliente",
            Datos.Parametros("@desde", desde, "@hasta", hasta, "@rolCliente", "cliente"))
    End Function

    ''' <summary>Reporte gerencial: las revisiones por comunidad dentro del rango, con
    ''' conteo de fallas y de clientes distintos revisados en cada una.</summary>
    Public Function PorComunidad(ByVal conn As MySqlConnection,
                                 ByVal desde As Date, ByVal hasta As Date) As DataTable
        ' The community is the one stored on the check, not the client's current community as
        ' in PorCliente. Checks with no community are grouped under '(sin comunidad)'.
        ' COUNT(DISTINCT d.cliente_id) skips checks with no client.
        Return Datos.Consultar(conn,
            "SELECT COALESCE(com.descripcion,'(sin comunidad)') AS comunidad,
                    COUNT(*) AS revisiones,
                    COALESCE(SUM(d.resultado = 'FALLA'), 0) AS fallas,
                    ROUND(SUM(d.resultado = 'FALLA') * 100 / COUNT(*)) AS porcentaje_falla,
                    COUNT(DISTINCT d.cliente_id) AS clientes_revisados,
                    MAX(d.fecha) AS ultima_revision
               FROM diagnostico_red d
               LEFT JOIN comunidad com ON com.id = d.comunidad_id
              WHERE d.fecha BETWEEN @desde AND @hasta
              GROUP BY com.descripcion
              ORDER BY fallas DESC, revisiones DESC, comunidad",
            Datos.Parametros("@desde", desde, "@hasta", hasta))
    End Function

    ''' <summary>Reporte gerencial: por cada equipo probado (módem, AP, router, el
    ''' extremo final…), las veces que no respondió y su latencia promedio.
    ''' De aquí se sabe qué se cae y en qué punto de la red.</summary>
    Public Function PorEquipo(ByVal conn As MySqlConnection,
                              ByVal desde As Date, ByVal hasta As Date,
                              Optional ByVal incluirRetirados As Boolean = False) As DataTable
        ' The name comes first from a community device with that IP, then from an internet
        ' link, and last from the name saved in the check. Active records are preferred, then
        ' the lowest id. A device is 'Se monitorea' when it is active with an auditoria other
        ' than 'ninguna'. It is 'Sin monitorear' when it is active with 'ninguna', and
        ' 'Retirado' otherwise. Unless incluirRetirados is True, only monitored IPs pass the
        ' filter, so the other two states appear only then. Client-role rows and blank IPs are
        ' always excluded. Average loss includes rows that did not respond, while average
        ' latency covers only rows that did.
        Return Datos.Consultar(conn,
            "SELECT dd.ip,
                    COALESCE(
                        (SELECT cd.nombre FROM comunidad_dispositivo cd WHERE cd.ip = dd.ip ORDER BY cd.activo DESC, cd.id LIMIT 1),
                        (SELECT ei.nombre FROM enlace_internet ei WHERE ei.ip = dd.ip ORDER BY ei.activo DESC, ei.id LIMIT 1),
                        MAX(dd.nombre)) AS equipo,
                    MAX(dd.rol) AS rol,
                    CASE WHEN EXISTS(SELECT 1 FROM comunidad_dispositivo cd WHERE cd.ip = dd.ip AND cd.activo = 1 AND cd.auditoria <> 'ninguna')
             OR EXISTS(SELECT 1 FROM enlace_internet ei WHERE ei.ip = dd.ip AND ei.activo = 1 AND ei.auditoria <> 'ninguna') THEN 'Se monitorea'
                         WHEN EXISTS(SELECT 1 FROM comunidad_dispositivo cd WHERE cd.ip = dd.ip AND cd.activo = 1)
             OR EXISTS(SELECT 1 FROM enlace_internet ei WHERE ei.ip = dd.ip AND ei.activo = 1) THEN 'Sin monitorear'
                         ELSE 'Retirado' END AS situacion,
                    COUNT(*) AS veces_probado,
                    COALESCE(SUM(dd.respondio = 0), 0) AS veces_sin_responder,
                    ROUND(SUM(dd.respondio = 0) * 100 / COUNT(*)) AS porcentaje_caido,
                    ROUND(AVG(CASE WHEN dd.respondio = 1 THEN dd.latencia_ms END), 2) AS latencia_promedio,
                    ROUND(AVG(dd.perdida), 1) AS perdida_promedio,
                    MAX(CASE WHEN dd.respondio = 0 THEN d.fecha END) AS ultima_caida
               FROM diagnostico_detalle dd
               JOIN diagnostico_red d ON d.id = dd.diagnostico_id
              WHERE d.fecha BETWEEN @desde AND @hasta
                AND dd.rol <> @rolCliente
                AND COALESCE(dd.ip,'') <> ''
                AND (@retirados = 1 OR EXISTS(SELECT 1 FROM comunidad_dispositivo cd WHERE cd.ip = dd.ip AND cd.activo = 1 AND cd.auditoria <> 'ninguna')
             OR EXISTS(SELECT 1 FROM enlace_internet ei WHERE ei.ip = dd.ip AND ei.activo = 1 AND ei.auditoria <> 'ninguna'))
              GROUP BY dd.ip
              ORDER BY veces_sin_responder DESC, porcentaje_caido DESC, veces_probado DESC",
            Datos.Parametros("@desde", desde, "@hasta", hasta,
                             "@rolCliente", "cliente",
                             "@retirados", If(incluirRetirados, 1, 0)))
    End Function

End Module
