Imports MySql.Data.MySqlClient

''' <summary>
''' El seguimiento de un reporte: cada consulta, visita o ajuste que se le hace,
''' con fecha y con quién.
'''
''' Vive aparte de <c>reporte</c> porque un reporte se atiende a lo largo del
''' tiempo y acumula un historial de quién hizo qué y cuándo. Cada movimiento
''' guarda el usuario que lo hizo y su origen (app, telegram o histórico).
''' </summary>
Public Module SeguimientoReportes

    ''' <summary>Los estatus del reporte, en texto, para donde se necesiten.</summary>
    Public Function NombreEstatus(status As Integer) As String
        ' These texts must match the CASE in vista_reportes.
        Select Case status
            Case ReporteTipos.StatusActivo : Return "Sin atender"
            Case ReporteTipos.StatusEnProceso : Return "En seguimiento"
            Case ReporteTipos.StatusTerminado : Return "Terminado"
            Case Else : Return "Estatus " & status
        End Select
    End Function

    ''' <summary>
    ''' Separate from the flag in ReporteTipos. SembrarDeRespuestas forces a recheck regardless of
    ''' either flag.
    ''' </summary>
    Private _verificado As Boolean = False

    ''' <summary>
    ''' Deja listo el esquema del seguimiento. Como <see cref="ReporteTipos.Asegurar"/>,
    ''' se llama antes de leer y antes de escribir: en un equipo recién actualizado
    ''' todavía no existe la tabla.
    ''' </summary>
    Public Sub Asegurar(conn As MySqlConnection, Optional forzar As Boolean = False)
        If variables.SoloConsulta Then Exit Sub
        If _verificado AndAlso Not forzar Then Exit Sub

        ' Una tabla por movimiento y no un campo acumulado en el reporte, porque
        ' el historial pide justo lo que un acumulado pierde: la fecha, el tipo y
        ' el autor de cada uno, ordenados. Lleva también el cliente, para que el
        ' movimiento viaje con él.
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `reporte_seguimiento` (
                `id` int NOT NULL AUTO_INCREMENT,
                `reporte_id` int NOT NULL,
                `cliente_id` int DEFAULT NULL COMMENT 'Para que el movimiento viaje al baul con el cliente',
                `fecha` datetime NOT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `origen` varchar(20) NOT NULL DEFAULT 'app' COMMENT 'app | telegram | historico',
                `status_anterior` int DEFAULT NULL,
                `status_nuevo` int DEFAULT NULL,
                `nota` text,
                PRIMARY KEY (`id`),
                KEY `idx_reporte_seguimiento_reporte` (`reporte_id`, `fecha`),
                KEY `idx_reporte_seguimiento_cliente` (`cliente_id`, `fecha`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3")

        ' AgregarColumna checks first, so repeating the pass adds nothing twice.
        AgregarColumna(conn, "reporte", "pendiente",
            "`pendiente` varchar(160) DEFAULT NULL COMMENT 'Que falta para poder cerrarlo'")
        AgregarColumna(conn, "reporte", "fecha_movimiento",
            "`fecha_movimiento` datetime DEFAULT NULL COMMENT 'Ultima vez que se le hizo algo'")

        ' El baúl (reporte_archivo) lleva las mismas columnas que reporte.
        If MigracionesBD.ExisteTabla(conn, "reporte_archivo") Then
            AgregarColumna(conn, "reporte_archivo", "pendiente",
                "`pendiente` varchar(160) DEFAULT NULL")
            AgregarColumna(conn, "reporte_archivo", "fecha_movimiento",
                "`fecha_movimiento` datetime DEFAULT NULL")
        End If

        _verificado = True
    End Sub

    ''' <summary>
    ''' tabla and definicion go straight into the SQL. Only fixed strings from this module are
    ''' passed.
    ''' </summary>
    Private Sub AgregarColumna(conn As MySqlConnection, tabla As String, columna As String, definicion As String)
        If MigracionesBD.ExisteColumna(conn, tabla, columna) Then Exit Sub
        Datos.Ejecutar(conn, "ALTER TABLE `" & tabla & "` ADD COLUMN " & definicion)
    End Sub

    ''' <summary>
    ''' Siembra el historial con lo que ya estaba anotado a mano en cada reporte:
    ''' la respuesta de cada reporte pasa a ser un movimiento. Solo siembra si la
    ''' tabla está vacía, así que correrlo dos veces no duplica nada.
    ''' </summary>
    Public Sub SembrarDeRespuestas(conn As MySqlConnection)
        ' Forces the schema pass because this writes to the new columns and table right after.
        Asegurar(conn, forzar:=True)

        ' Seeds only while the table is empty. Once any movement exists, including one written by
        ' Anotar, old answers are never imported.
        If Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM reporte_seguimiento") = 0 Then
            ' Con la fecha de cierre para los terminados y con la de alta para el
            ' resto.
            Datos.Ejecutar(conn, "
                INSERT INTO reporte_seguimiento
                    (reporte_id, cliente_id, fecha, usuario, origen, status_anterior, status_nuevo, nota)
                SELECT r.id, r.cliente_id,
                       COALESCE(r.fecha_cierre, r.fecha_alta, NOW()),
                       NULL, 'historico', NULL, r.status, r.respuesta
                  FROM reporte r
                 WHERE r.respuesta IS NOT NULL AND TRIM(r.respuesta) <> ''")
        End If

        ' Only fills rows that have no date yet, so a second run changes nothing.
        Datos.Ejecutar(conn, "
            UPDATE reporte SET fecha_movimiento = COALESCE(fecha_cierre, fecha_alta)
             WHERE fecha_movimiento IS NULL")

        ' Los reportes que no están terminados no llevan fecha de cierre.
        Datos.Ejecutar(conn, "UPDATE reporte SET fecha_cierre = NULL WHERE status <> @terminado AND fecha_cierre IS NOT NULL",
            Datos.Parametros("@terminado", ReporteTipos.StatusTerminado))
    End Sub

    ''' <summary>
    ''' Anota un movimiento y deja el reporte al día. Es lo único que escribe en
    ''' las dos tablas a la vez, así que todo lo que atiende un reporte debe pasar
    ''' por aquí y no por un Datos.Ejecutar suelto sobre <c>reporte</c>.
    ''' </summary>
    Public Sub Anotar(conn As MySqlConnection, reporteId As Integer, nota As String,
                      statusNuevo As Integer, Optional pendiente As String = "",
                      Optional origen As String = "app", Optional usuario As String = "")
        Asegurar(conn)

        Dim actual As DataTable = Datos.Consultar(conn,
            "SELECT COALESCE(status, 0) AS status, COALESCE(cliente_id, 0) AS cliente_id
               FROM reporte WHERE id = @id",
            Datos.Parametros("@id", reporteId))
        ' An unknown report writes nothing in either table.
        If actual.Rows.Count = 0 Then Exit Sub

        Dim statusAnterior As Integer = Convert.ToInt32(actual.Rows(0)("status"))
        Dim clienteId As Integer = Convert.ToInt32(actual.Rows(0)("cliente_id"))
        Dim ahora As DateTime = DateTime.Now
        ' A Nothing note is treated as empty.
        nota = If(nota, "").Trim()

        ' With an empty note no movement is recorded, but the status and dates below are still
        ' updated.
        If nota <> "" Then
            Datos.Ejecutar(conn, "INSERT INTO reporte_seguimiento
                    (reporte_id, cliente_id, fecha, usuario, origen, status_anterior, status_nuevo, nota)
                 VALUES (@reporte, @cliente, @ahora, @usuario, @origen, @antes, @despues, @nota)",
                Datos.Parametros("@reporte", reporteId,
                    "@cliente", If(clienteId > 0, clienteId, CType(DBNull.Value, Object)),
                    "@ahora", ahora,
                    "@usuario", If(usuario = "", Sesion.NombreUsuarioActual, usuario),
                    "@origen", origen,
                    "@antes", statusAnterior, "@despues", statusNuevo,
                    "@nota", nota))
        End If

        ' El "qué falta": si no se dijo y el reporte sigue en proceso, se toma la
        ' primera línea de la nota. Al cerrar se quita, porque de terminado ya no
        ' hay pendientes.
        If pendiente = "" AndAlso statusNuevo = ReporteTipos.StatusEnProceso Then
            ' A pendiente passed by the caller is kept as is.
            pendiente = PrimeraLinea(nota)
        End If
        If statusNuevo = ReporteTipos.StatusTerminado Then pendiente = ""

        ' respuesta keeps the last non-empty note. Any status other than terminado clears
        ' fecha_cierre, so reopening a report erases its closing date. The cut to 160 matches
        ' varchar(160).
        Datos.Ejecutar(conn, "UPDATE reporte
                SET status = @status,
                    respuesta = CASE WHEN @nota = '' THEN respuesta ELSE @nota END,
                    pendiente = NULLIF(@pendiente, ''),
                    fecha_movimiento = @ahora,
                    fecha_cierre = CASE WHEN @status = @terminado THEN @ahora ELSE NULL END
              WHERE id = @id",
            Datos.Parametros("@status", statusNuevo, "@nota", nota,
                "@pendiente", Recortar(pendiente, 160), "@ahora", ahora,
                "@terminado", ReporteTipos.StatusTerminado, "@id", reporteId))
    End Sub

    ''' <summary>
    ''' Los movimientos de un reporte, del más reciente al más viejo, para pintar
    ''' la línea de tiempo.
    ''' </summary>
    Public Function Movimientos(conn As MySqlConnection, reporteId As Integer) As DataTable
        Asegurar(conn)
        ' id breaks ties between movements made in the same second, newest first.
        Return Datos.Consultar(conn,
            "SELECT fecha,
                    COALESCE(NULLIF(usuario, ''), IF(origen = 'historico', '(antes)', '-')) AS quien,
                    origen, nota
               FROM reporte_seguimiento
              WHERE reporte_id = @id
              ORDER BY fecha DESC, id DESC",
            Datos.Parametros("@id", reporteId))
    End Function

    Private Function PrimeraLinea(texto As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return ""
        Dim corte As Integer = texto.IndexOfAny({ChrW(13), ChrW(10)})
        ' "Falta antena" + CR LF + "Volver el lunes" gives "Falta antena". A text that starts with
        ' a line break is returned whole, trimmed.
        Return (If(corte > 0, texto.Substring(0, corte), texto)).Trim()
    End Function

    Private Function Recortar(texto As String, largo As Integer) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        Return If(texto.Length <= largo, texto, texto.Substring(0, largo))
    End Function

End Module
