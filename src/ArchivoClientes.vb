Imports MySql.Data.MySqlClient

Public Module ArchivoClientes

    ''' <summary>
    ''' Tablas cuya historia se guarda en el baúl porque son datos reales de la
    ''' relación con el cliente (no se copian a su cliente nuevo al reintegrar).
    ''' </summary>
    Private ReadOnly TablasHistoricas() As String = {
        "pagos", "reporte", "reporte_seguimiento", "entradassalidas",
         "ordenes", "contrato", "bitacora_costo", "bitacora_plan",
         "prorroga_pago", "mikrotik_bitacora"
    }

    ''' <summary>
    ''' La tabla propia del baúl es cliente_archivo; cada tabla histórica tiene
    ''' además su copia *_archivo, con un archivo_id que la amarra al folio.
    ''' </summary>
    Private _verificado As Boolean = False

    Public Sub Asegurar(conn As MySqlConnection, Optional forzar As Boolean = False)
        ' The check runs once per process. Later calls return at once unless forzar is True.
        If _verificado AndAlso Not forzar Then Return

        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `cliente_archivo` (
                `id` int NOT NULL AUTO_INCREMENT,
                `cliente_id_original` int NOT NULL,
                `fecha_baja` datetime NOT NULL,
                `usuario_baja` varchar(60) DEFAULT NULL,
                `motivo` varchar(255) DEFAULT NULL,
                `nombre` varchar(60) DEFAULT NULL,
                `direccion` varchar(80) DEFAULT NULL,
                `telefono` varchar(20) DEFAULT NULL,
                `celular` varchar(20) DEFAULT NULL,
                `email` varchar(45) DEFAULT NULL,
                `observaciones` longtext,
                `comunidad` varchar(45) DEFAULT NULL,
                `tipo_cliente` varchar(45) DEFAULT NULL,
                `ip` varchar(20) DEFAULT NULL,
                `mac` varchar(20) DEFAULT NULL,
                `usuario_mk` varchar(60) DEFAULT NULL,
                `velocidad_subida` varchar(10) DEFAULT NULL,
                `velocidad_bajada` varchar(10) DEFAULT NULL,
                `cantidad` int DEFAULT NULL,
                `fecha_alta` datetime DEFAULT NULL,
                `ult_pago` datetime DEFAULT NULL,
                `cargos_totales` int DEFAULT NULL,
                `cargos_pagados` int DEFAULT NULL,
                `adeudo_final` decimal(10,2) DEFAULT NULL,
                `meses_con_nosotros` int DEFAULT NULL,
                `dias_con_nosotros` int DEFAULT NULL,
                `meses_sin_pagar` int DEFAULT NULL,
                `ultimo_pago_real` datetime DEFAULT NULL,
                `primer_cargo_impago` datetime DEFAULT NULL,
                `dias_sin_pagar` int DEFAULT NULL,
                `cliente_id_nuevo` int DEFAULT NULL,
                `fecha_reintegro` datetime DEFAULT NULL,
                `usuario_reintegro` varchar(60) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_cliente_archivo_original` (`cliente_id_original`),
                KEY `idx_cliente_archivo_nombre` (`nombre`),
                KEY `idx_cliente_archivo_fecha` (`fecha_baja`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3")

        ' CREATE TABLE IF NOT EXISTS leaves an existing cliente_archivo untouched. These calls add
        ' the newer columns to tables created before them. Each call is a no-op once the column
        ' exists.
        AsegurarColumna(conn, "cliente_archivo", "meses_con_nosotros", "`meses_con_nosotros` int DEFAULT NULL")
        AsegurarColumna(conn, "cliente_archivo", "dias_con_nosotros", "`dias_con_nosotros` int DEFAULT NULL")
        AsegurarColumna(conn, "cliente_archivo", "meses_sin_pagar", "`meses_sin_pagar` int DEFAULT NULL")
        AsegurarColumna(conn, "cliente_archivo", "ultimo_pago_real", "`ultimo_pago_real` datetime DEFAULT NULL")
        AsegurarColumna(conn, "cliente_archivo", "primer_cargo_impago", "`primer_cargo_impago` datetime DEFAULT NULL")
        AsegurarColumna(conn, "cliente_archivo", "dias_sin_pagar", "`dias_sin_pagar` int DEFAULT NULL")
        AsegurarColumna(conn, "cliente_archivo", "cliente_id_nuevo", "`cliente_id_nuevo` int DEFAULT NULL")
        AsegurarColumna(conn, "cliente_archivo", "fecha_reintegro", "`fecha_reintegro` datetime DEFAULT NULL")
        AsegurarColumna(conn, "cliente_archivo", "usuario_reintegro", "`usuario_reintegro` varchar(60) DEFAULT NULL")

        For Each tabla In TablasHistoricas
            AsegurarTablaArchivo(conn, tabla)
        Next

        ' Un fallo al sembrar la bitácora no detiene la verificación.
        Try
            ' Any exception here is swallowed, and _verificado is still set below.
            BajaBitacora.SembrarDeArchivoHistorico(conn)
        Catch
        End Try

        _verificado = True
    End Sub

    ''' <summary>
    ''' Crea la copia *_archivo de una tabla histórica (misma estructura, sin
    ''' filas) con la columna archivo_id al frente, si todavía no existe.
    ''' </summary>
    Private Sub AsegurarTablaArchivo(conn As MySqlConnection, tabla As String)
        Dim archivo As String = $"{tabla}_archivo"
        ' A copy is made only while the live table exists. When it is absent no copy is made, and
        ' MudarHistorial later skips that table.
        If ExisteTabla(conn, tabla) AndAlso Not ExisteTabla(conn, archivo) Then
            ' CREATE TABLE ... SELECT with WHERE 1 = 0 copies column types but no rows and none of
            ' the live table's keys. The only index on the copy is the one on archivo_id added
            ' next.
            Datos.Ejecutar(conn, $"CREATE TABLE `{archivo}` AS SELECT * FROM `{tabla}` WHERE 1 = 0")
            ' archivo_id goes first; MudarHistorial names the columns it copies, so their order
            ' after archivo_id does not matter. Columns added later to the live table are added
            ' to an existing copy below.
            Datos.Ejecutar(conn, $"ALTER TABLE `{archivo}` ADD COLUMN `archivo_id` int NOT NULL FIRST, ADD KEY `idx_{archivo}` (`archivo_id`)")
        ElseIf ExisteTabla(conn, tabla) Then
            For Each f As DataRow In ColumnasDe(conn, tabla).Rows
                Dim col As String = Convert.ToString(f("COLUMN_NAME"))
                AsegurarColumna(conn, archivo, col, $"`{col}` {Convert.ToString(f("COLUMN_TYPE"))} NULL")
            Next
        End If
    End Sub

    Private Function ColumnasDe(conn As MySqlConnection, tabla As String) As DataTable
        Return Datos.Consultar(conn,
            "SELECT COLUMN_NAME, COLUMN_TYPE FROM information_schema.COLUMNS
              WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t ORDER BY ORDINAL_POSITION",
            Datos.Parametros("@t", tabla))
    End Function

    Private Sub AsegurarColumna(conn As MySqlConnection, tabla As String, columna As String, definicion As String)
        Dim existe As Integer = Datos.EscalarEntero(conn,
            "SELECT COUNT(*) FROM information_schema.COLUMNS
              WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND COLUMN_NAME = @c",
            Datos.Parametros("@t", tabla, "@c", columna), 0)
        If existe <= 0 Then
            Datos.Ejecutar(conn, $"ALTER TABLE `{tabla}` ADD COLUMN {definicion}")
        End If
    End Sub

    ''' <summary>
    ''' Da de baja a un cliente archivándolo. Primero congela el resumen y los
    ''' totales de su relación como una fila legible de cliente_archivo, y
    ''' después mueve los registros de todas sus tablas históricas a sus copias
    ''' *_archivo (amarrando cada uno a la fila a través de archivo_id). Por
    ''' último, el cliente sale del catálogo activo: se borra, o se le regresa
    ''' el estatus 0 si se quiere conservar.
    ''' Todo corre en una transacción: si algo falla, no se toca nada.
    ''' </summary>
    Public Function Archivar(conn As MySqlConnection, clienteId As Integer, motivo As String, eliminarRegistro As Boolean) As String
        ' Runs before BeginTransaction because MySQL commits implicitly on CREATE/ALTER TABLE.
        ' Schema changes inside the transaction would commit the half-done archive.
        Asegurar(conn)

        Dim dt As DataTable = Datos.Consultar(conn,
            "SELECT c.*, COALESCE(com.descripcion,'') AS comunidad_nombre, COALESCE(tc.descripcion,'') AS tipo_nombre
             FROM cliente c
             LEFT JOIN comunidad com ON com.id = c.id_comunidad
             LEFT JOIN tiposcliente tc ON tc.id = c.id_tiposcliente
             WHERE c.id = @id", Datos.Parametros("@id", clienteId))
        If dt.Rows.Count = 0 Then Return $"No existe el cliente {clienteId}."
        Dim r As DataRow = dt.Rows(0)

        ' These are read before the transaction and used after Commit, for the equipment log and
        ' for router cleanup.
        Dim ip As String = Convert.ToString(Valor(r, "ip"))
        Dim mac As String = Convert.ToString(Valor(r, "mac"))
        Dim usuarioMk As String = Convert.ToString(Valor(r, "usuario_mk"))

        ' Resumen de los pagos en el momento de la baja.
        Dim ahora As DateTime = Date.Now
        ' An aggregate with no GROUP BY always returns exactly one row, so Rows(0) holds even for
        ' a client with no charges: cargos 0, the COALESCEd sums 0, and ultimo_pago and
        ' primer_impago NULL. Example: three charges of 300, one paid, gives cargos 3, pagados 1,
        ' sin_pagar 2, adeudo 600.
        Dim totales As DataRow = Datos.Consultar(conn,
            "SELECT COUNT(*) AS cargos,
                    COALESCE(SUM(fecha_pago IS NOT NULL),0) AS pagados,
                    COALESCE(SUM(fecha_pago IS NULL),0) AS sin_pagar,
                    COALESCE(SUM(CASE WHEN fecha_pago IS NULL THEN cantidad ELSE 0 END),0) AS adeudo,
                    MAX(fecha_pago) AS ultimo_pago,
                    MIN(CASE WHEN fecha_pago IS NULL THEN fecha_cargo END) AS primer_impago
             FROM pagos WHERE cliente_id = @id", Datos.Parametros("@id", clienteId)).Rows(0)

        ' Estimados desde fechas: aproximaciones legibles, no fuente del cálculo
        ' principal (eso vive en pagos). Los huecos quedan NULL.
        Dim fechaAlta As DateTime? = FechaONada(r, "fecha_alta")
        Dim ultimoPago As DateTime? = FechaONada(totales, "ultimo_pago")
        Dim primerImpago As DateTime? = FechaONada(totales, "primer_impago")
        ' Starting point for días sin pagar: the latest payment, else the first unpaid charge,
        ' else the alta date. If none of the three exists it stays Nothing and dias_sin_pagar is
        ' stored as NULL.
        Dim referencia As DateTime? = If(ultimoPago, If(primerImpago, fechaAlta))

        ' Meses y días desde el alta hasta hoy; días sin pagar desde el último
        ' pago (o el primer cargo impago, o el alta) hasta hoy.
        Dim mesesConNosotros As Object = Meses(fechaAlta, ahora)
        Dim diasConNosotros As Object = Dias(fechaAlta, ahora)
        Dim diasSinPagar As Object = Dias(referencia, ahora)

        Using tx As MySqlTransaction = conn.BeginTransaction()
            Dim confirmada As Boolean = False
            Try
                Dim archivoId As Long
                Using c As New MySqlCommand("INSERT INTO cliente_archivo
                        (cliente_id_original, fecha_baja, usuario_baja, motivo, nombre, direccion, telefono,
                         celular, email, observaciones, comunidad, tipo_cliente, ip, mac, usuario_mk,
                         velocidad_subida, velocidad_bajada, cantidad, fecha_alta, ult_pago,
                         cargos_totales, cargos_pagados, adeudo_final,
                         meses_con_nosotros, dias_con_nosotros, meses_sin_pagar,
                         ultimo_pago_real, primer_cargo_impago, dias_sin_pagar)
                     VALUES
                        (@id, @fecha, @usuario, @motivo, @nombre, @direccion, @telefono,
                         @celular, @email, @observaciones, @comunidad, @tipo, @ip, @mac, @usuariomk,
                         @subida, @bajada, @cantidad, @alta, @ultpago,
                         @cargos, @pagados, @adeudo,
                         @mesescon, @diascon, @messinpagar,
                         @ultimopagoreal, @primerimpago, @diassinpagar)", conn, tx)
                    With c.Parameters
                        .AddWithValue("@id", clienteId)
                        .AddWithValue("@fecha", ahora)
                        .AddWithValue("@usuario", Sesion.NombreUsuarioActual)
                        ' Truncated to the 255 characters of cliente_archivo.motivo. Nothing
                        ' passes through unchanged.
                        .AddWithValue("@motivo", If(motivo Is Nothing OrElse motivo.Length <= 255, motivo, motivo.Substring(0, 255)))
                        .AddWithValue("@nombre", Valor(r, "nombre"))
                        .AddWithValue("@direccion", Valor(r, "direccion"))
                        .AddWithValue("@telefono", Valor(r, "telefono"))
                        .AddWithValue("@celular", Valor(r, "celular"))
                        .AddWithValue("@email", Valor(r, "email"))
                        .AddWithValue("@observaciones", Valor(r, "observaciones"))
                        .AddWithValue("@comunidad", Valor(r, "comunidad_nombre"))
                        .AddWithValue("@tipo", Valor(r, "tipo_nombre"))
                        .AddWithValue("@ip", Valor(r, "ip"))
                        .AddWithValue("@mac", Valor(r, "mac"))
                        .AddWithValue("@usuariomk", Valor(r, "usuario_mk"))
                        .AddWithValue("@subida", Valor(r, "velocidad_subida"))
                        .AddWithValue("@bajada", Valor(r, "velocidad_bajada"))
                        .AddWithValue("@cantidad", Valor(r, "cantidad"))
                        .AddWithValue("@alta", Valor(r, "fecha_alta"))
                        .AddWithValue("@ultpago", Valor(r, "ult_pago"))
                        .AddWithValue("@cargos", totales("cargos"))
                        .AddWithValue("@pagados", totales("pagados"))
                        .AddWithValue("@adeudo", totales("adeudo"))
                        .AddWithValue("@mesescon", mesesConNosotros)
                        .AddWithValue("@diascon", diasConNosotros)
                        ' meses_sin_pagar stores the count of unpaid charges, not a difference of
                        ' dates.
                        .AddWithValue("@messinpagar", totales("sin_pagar"))
                        .AddWithValue("@ultimopagoreal", Valor(totales, "ultimo_pago"))
                        .AddWithValue("@primerimpago", Valor(totales, "primer_impago"))
                        .AddWithValue("@diassinpagar", diasSinPagar)
                    End With
                    c.ExecuteNonQuery()
                    ' This id is the folio. Every row moved into a *_archivo copy carries it as
                    ' archivo_id, so the insert must come before the loop below.
                    archivoId = c.LastInsertedId
                End Using

                ' Se mudan al baúl los registros de todas las tablas históricas.
                Dim movidas As New List(Of String)
                ' A table whose *_archivo copy does not exist returns 0 and its rows stay in the
                ' live table. Only the counts above 0 go into the summary.
                For Each tabla In TablasHistoricas
                    Dim n As Integer = MudarHistorial(conn, tx, tabla, clienteId, archivoId)
                    If n > 0 Then movidas.Add($"{n} de {tabla}")
                Next

                ' También lo que cargaba con el número del cliente y no forma parte
                ' de su relación: se desliga o se borra.
                Desligar(conn, tx, "comunidad_dispositivo", clienteId)
                Desligar(conn, tx, "diagnostico_red", clienteId)
                Borrar(conn, tx, "mikrotik_pendiente", clienteId)

                ' With eliminarRegistro False the cliente row stays with estatus 0. Its history is
                ' still moved out, so the row remains with no live pagos or reportes.
                If eliminarRegistro Then
                    Using c As New MySqlCommand("DELETE FROM cliente WHERE id = @id", conn, tx)
                        c.Parameters.AddWithValue("@id", clienteId)
                        c.ExecuteNonQuery()
                    End Using
                Else
                    Using c As New MySqlCommand("UPDATE cliente SET estatus = 0 WHERE id = @id", conn, tx)
                        c.Parameters.AddWithValue("@id", clienteId)
                        c.ExecuteNonQuery()
                    End Using
                End If

                tx.Commit()
                confirmada = True

                ' Rastro en la bitácora de equipos, con la MAC y la IP que traía.
                ' Un fallo al anotar no detiene la baja ya comprometida.
                Try
                    EquipoBitacora.Anotar(conn, mac, "NO_RECUPERADO", clienteId,
                                          Convert.ToString(Valor(r, "nombre")),
                                          Convert.ToString(Valor(r, "comunidad_nombre")),
                                          ip, "", "", "Baja del cliente. Motivo: " & motivo)
                Catch
                End Try

                ' Se lo quita del router ya con la base comprometida: si el router
                ' estaba caído no tumba la baja; queda el aviso para quitarlo a mano.
                Dim quedoEnElRouter As String = LimpiarEnElRouter(ip, mac, usuarioMk)

                Dim resumen As String = $"Folio {archivoId}: {Valor(r, "nombre")} archivado ({If(movidas.Count = 0, "sin historial que mudar", String.Join(", ", movidas))})."
                Dim relacion As String = ResumenDeLaRelacion(mesesConNosotros, totales("sin_pagar"), diasSinPagar, ultimoPago)
                If relacion <> "" Then resumen &= vbCrLf & relacion
                If quedoEnElRouter = "" Then
                    resumen &= vbCrLf & "Se le quitaron del router su cuenta y su cola."
                Else
                    resumen &= vbCrLf & vbCrLf & "OJO: " & quedoEnElRouter & vbCrLf &
                               "Quitaselos a mano desde Red > Panel del router: mientras existan, su equipo puede volver a conectarse, y si esa antena se reutiliza en otro cliente quedaran dos cuentas con el mismo nombre y cortar a uno cortara al otro."
                End If
                Return resumen
            Catch
                If Not confirmada Then tx.Rollback()
                Throw
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Arma la explicación de cómo acabó la relación con el cliente: meses con
    ''' nosotros, meses sin pagar y días sin pagar al darse de baja.
    ''' </summary>
    Private Function ResumenDeLaRelacion(meses As Object, mesesSinPagar As Object, diasSinPagar As Object, ultimoPago As DateTime?) As String
        Dim partes As New List(Of String)
        ' Meses and Dias return DBNull for a missing date. mesesSinPagar is never DBNull, because
        ' the totals query COALESCEs it to 0.
        If Not IsDBNull(meses) Then
            partes.Add($"estuvo {Convert.ToInt32(meses)} mes(es) con nosotros")
        End If
        If Not IsDBNull(mesesSinPagar) Then
            partes.Add($"dejó {Convert.ToInt32(mesesSinPagar)} mes(es) sin pagar")
        End If
        If Not IsDBNull(diasSinPagar) Then
            ' ultimoPago Nothing means no charge in pagos had a fecha_pago when the client was
            ' archived.
            Dim apoyo As String = If(ultimoPago IsNot Nothing, $" (último pago el {ultimoPago.Value:dd/MM/yyyy})", " (nunca pagó)")
            partes.Add($"llevaba {Convert.ToInt32(diasSinPagar)} día(s) sin pagar cuando se dio de baja{apoyo}")
        End If
        If partes.Count = 0 Then Return ""
        Return String.Join("; ", partes) & "."
    End Function

    ''' <summary>
    ''' Le quita del router su cuenta por nombre y por MAC, su host y su lease
    ''' de DHCP, y su cola por IP.
    ''' Devuelve "" si salió bien o si no tenía nada que quitar, y el motivo si
    ''' se quedó pendiente.
    ''' </summary>
    Private Function LimpiarEnElRouter(ip As String, mac As String, cuenta As String) As String
        Dim cuentas As New List(Of String)
        ' The account name and the MAC are both tried, each as hotspot user name and as MAC
        ' address, so the account is removed whichever one it was keyed by. The case-insensitive
        ' check stops an account named by its own MAC from being sent twice.
        For Each posible In {cuenta, mac}
            Dim c As String = If(posible, "").Trim()
            If c <> "" AndAlso Not cuentas.Any(Function(x) x.Equals(c, StringComparison.OrdinalIgnoreCase)) Then
                cuentas.Add(c)
            End If
        Next
        Dim laCola As String = If(ip, "").Trim()

        ' With no account, no MAC and no IP, nothing is removed and the router is never contacted.
        If cuentas.Count = 0 AndAlso laCola = "" Then Return ""

        Try
            Using mk As New MikrotikServicio()
                Dim res As ResultadoMikrotik = mk.Conectar()
                ' A failed connection comes back as a message, not an exception, so Archivar still
                ' reports success with the warning.
                If Not res.Exito Then
                    Return "No se pudo entrar al router para quitarle su cuenta y su cola: " & res.Mensaje
                End If

                For Each c In cuentas
                    mk.Ejecutar($"/ip hotspot user remove [find name=""{MikrotikServicio.EscaparValor(c)}""]")
                    mk.Ejecutar($"/ip hotspot host remove [find mac-address=""{MikrotikServicio.EscaparValor(c)}""]")
                    mk.Ejecutar($"/ip dhcp-server lease remove [find mac-address=""{MikrotikServicio.EscaparValor(c)}""]")
                Next

                If laCola <> "" Then
                    mk.Ejecutar($"/queue simple remove [find target=""{MikrotikServicio.EscaparValor(laCola)}/32""]")
                End If
            End Using
            Return ""
        Catch ex As Exception
            Return "No se le pudo quitar la cuenta y la cola del router: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Mueve las filas de una tabla a su copia *_archivo, amarrando cada fila a
    ''' la entrada del baúl (archivo_id), y las borra de la tabla viva.
    ''' Devuelve cuántas filas se archivaron.
    ''' </summary>
    Private Function MudarHistorial(conn As MySqlConnection, transaccion As MySqlTransaction, tabla As String, clienteId As Integer, archivoId As Long) As Integer
        Dim archivo As String = $"{tabla}_archivo"
        ' Without its archive copy the table is skipped and its rows remain in the live table.
        If Not ExisteTabla(conn, archivo) Then Return 0

        Dim movidas As Integer
        Dim enArchivo As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each f As DataRow In ColumnasDe(conn, archivo).Rows
            enArchivo.Add(Convert.ToString(f("COLUMN_NAME")))
        Next
        Dim columnas As New List(Of String)
        For Each f As DataRow In ColumnasDe(conn, tabla).Rows
            Dim col As String = Convert.ToString(f("COLUMN_NAME"))
            If enArchivo.Contains(col) Then columnas.Add($"`{col}`")
        Next
        Dim lista As String = String.Join(", ", columnas)
        ' The columns are named, so @archivo lands in archivo_id and each live column in the copy's
        ' column of the same name. Any error here makes Archivar roll back the whole baja.
        Using c1 As New MySqlCommand($"INSERT INTO `{archivo}` (`archivo_id`, {lista}) SELECT @archivo, {lista} FROM `{tabla}` t WHERE t.cliente_id = @id", conn, transaccion)
            c1.Parameters.AddWithValue("@archivo", archivoId)
            c1.Parameters.AddWithValue("@id", clienteId)
            movidas = c1.ExecuteNonQuery()
        End Using

        ' The rows are deleted only after they were copied. Both statements run in the caller's
        ' transaction, so a rollback restores them.
        If movidas > 0 Then
            Using c2 As New MySqlCommand($"DELETE FROM `{tabla}` WHERE cliente_id = @id", conn, transaccion)
                c2.Parameters.AddWithValue("@id", clienteId)
                c2.ExecuteNonQuery()
            End Using
        End If

        Return movidas
    End Function

    ''' <summary>Deja en NULL el cliente_id de un registro que guardaba el número
    ''' de su antiguo titular nada más por datos, sin ser parte de su relación.</summary>
    Private Sub Desligar(conn As MySqlConnection, transaccion As MySqlTransaction, tabla As String, clienteId As Integer)
        If Not ExisteTabla(conn, tabla) Then Return
        Using c As New MySqlCommand($"UPDATE `{tabla}` SET cliente_id = NULL WHERE cliente_id = @id", conn, transaccion)
            c.Parameters.AddWithValue("@id", clienteId)
            c.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Borrar(conn As MySqlConnection, transaccion As MySqlTransaction, tabla As String, clienteId As Integer)
        If Not ExisteTabla(conn, tabla) Then Return
        Using c As New MySqlCommand($"DELETE FROM `{tabla}` WHERE cliente_id = @id", conn, transaccion)
            c.Parameters.AddWithValue("@id", clienteId)
            c.ExecuteNonQuery()
        End Using
    End Sub

    Private Function ExisteTabla(conn As MySqlConnection, tabla As String) As Boolean
        Return Datos.EscalarEntero(conn,
            "SELECT COUNT(*) FROM information_schema.TABLES
              WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t",
            Datos.Parametros("@t", tabla), 0) > 0
    End Function

    Private Function Valor(fila As DataRow, columna As String) As Object
        ' A missing column or a NULL both become DBNull.Value. A query without that column still
        ' inserts NULL instead of failing.
        If Not fila.Table.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return DBNull.Value
        Return fila(columna)
    End Function

    Private Function FechaONada(fila As DataRow, columna As String) As DateTime?
        If Not fila.Table.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return Nothing
        Return Convert.ToDateTime(fila(columna))
    End Function

    Private Function Dias(desde As DateTime?, hasta As DateTime) As Object
        If desde Is Nothing Then Return DBNull.Value
        ' Only calendar days count, and a start after hasta gives 0. Example: 28/02 23:00 to 01/03
        ' 08:00 in a non-leap year is 1 day.
        Return CInt(Math.Max(0, (hasta.Date - desde.Value.Date).TotalDays))
    End Function

    Private Function Meses(desde As DateTime?, hasta As DateTime) As Object
        If desde Is Nothing Then Return DBNull.Value
        ' Whole months, less one if hasta's day of month has not yet reached desde's. Example:
        ' 15/01 to 10/03 gives 2 - 1 = 1. The result is never below 0.
        Dim m As Integer = (hasta.Year - desde.Value.Year) * 12 + (hasta.Month - desde.Value.Month)
        If hasta.Day < desde.Value.Day Then m -= 1
        Return Math.Max(0, m)
    End Function

    ''' <summary>
    ''' Registros archivados (uno por cada baja). Si se manda filtro, busca por
    ''' nombre o por el id original del cliente.
    ''' </summary>
    Public Function Consultar(filtro As String) As DataTable
        Using conn As MySqlConnection = Datos.AbrirConexion()
            Asegurar(conn)
            ' filtro must not be Nothing, since it is trimmed. An empty filter returns every
            ' folio. Numeric text also matches cliente_id_original exactly, and other text
            ' compares the id with -1.
            Return Datos.Consultar(conn,
                "SELECT id AS folio, cliente_id_original AS id_anterior, fecha_baja, nombre, comunidad,
                        telefono, celular, ip, mac, cantidad AS costo,
                        meses_con_nosotros, dias_con_nosotros,
                        cargos_totales, cargos_pagados, meses_sin_pagar,
                        ultimo_pago_real, dias_sin_pagar, adeudo_final,
                        usuario_baja, motivo,
                        cliente_id_nuevo AS reintegrado_como, fecha_reintegro
                 FROM cliente_archivo
                 WHERE @filtro = '' OR nombre LIKE @like OR cliente_id_original = @idExacto
                 ORDER BY fecha_baja DESC",
                Datos.Parametros("@filtro", filtro.Trim(),
                                 "@like", "%" & filtro.Trim() & "%",
                                 "@idExacto", If(IsNumeric(filtro.Trim()) AndAlso Math.Abs(CDbl(filtro.Trim())) < Integer.MaxValue, CInt(filtro.Trim()), -1)))
        End Using
    End Function

    ''' <summary>Las solicitudes de servicio que se llevó el baúl: cada queja
    ''' con fecha, clase, estado y lo más reciente que reportó al abrirla. Se
    ''' lee sobre las copias reporte_archivo del folio pedido; en esas el id es
    ''' el folio del reporte, así que no choca con el folio del baúl.</summary>
    Public Function ReportesDelFolio(archivoId As Integer) As DataTable
        Using conn As MySqlConnection = Datos.AbrirConexion()
            Asegurar(conn)
            ' Any failure of the first query, not only a missing table, falls through to the
            ' version with movimientos fixed at 0.
            Try
                Return Datos.Consultar(conn,
                    "SELECT r.id AS folio, r.fecha_alta, r.fecha_cierre,
                            COALESCE(rt.descripcion, '(sin clasificar)') AS tipo,
                            CASE r.status WHEN 0 THEN 'SIN ATENDER'
                                          WHEN 1 THEN 'EN SEGUIMIENTO'
                                          WHEN 2 THEN 'terminado'
                                          ELSE CONCAT('estatus ', r.status) END AS estado,
                            LEFT(COALESCE(r.detalles, ''), 200) AS reporta,
                            LEFT(COALESCE(r.respuesta, ''), 200) AS ultima_nota,
                            (SELECT COUNT(*) FROM reporte_seguimiento_archivo sg
                              WHERE sg.archivo_id = r.archivo_id AND sg.reporte_id = r.id) AS movimientos
                       FROM reporte_archivo r
                       LEFT JOIN reporte_tipo rt ON rt.id = r.tipo_id
                      WHERE r.archivo_id = @folio
                      ORDER BY r.fecha_alta DESC",
                    Datos.Parametros("@folio", archivoId))
            Catch
                ' Si la tabla de movimientos no está en el servidor, sale la
                ' lista con movimientos en cero.
                Return Datos.Consultar(conn,
                    "SELECT r.id AS folio, r.fecha_alta, r.fecha_cierre,
                            COALESCE(rt.descripcion, '(sin clasificar)') AS tipo,
                            CASE r.status WHEN 0 THEN 'SIN ATENDER'
                                          WHEN 1 THEN 'EN SEGUIMIENTO'
                                          WHEN 2 THEN 'terminado'
                                          ELSE CONCAT('estatus ', r.status) END AS estado,
                            LEFT(COALESCE(r.detalles, ''), 200) AS reporta,
                            LEFT(COALESCE(r.respuesta, ''), 200) AS ultima_nota,
                            0 AS movimientos
                       FROM reporte_archivo r
                       LEFT JOIN reporte_tipo rt ON rt.id = r.tipo_id
                      WHERE r.archivo_id = @folio
                      ORDER BY r.fecha_alta DESC",
                    Datos.Parametros("@folio", archivoId))
            End Try
        End Using
    End Function

    ''' <summary>Número de folio de la última baja de un cliente (0 si no
    ''' tiene).</summary>
    Public Function FolioDe(conn As MySqlConnection, clienteId As Integer) As Integer
        ' Ids only grow, so MAX(id) is the client's latest baja. 0 means the client was never
        ' archived.
        Return Datos.EscalarEntero(conn,
            "SELECT COALESCE(MAX(id), 0) FROM cliente_archivo WHERE cliente_id_original = @id",
            Datos.Parametros("@id", clienteId), 0)
    End Function

    ''' <summary>Cobros registrados a un folio del baúl, ordenados por fecha de
    ''' cargo.</summary>
    Public Function PagosDelFolio(archivoId As Integer) As DataTable
        Using conn As MySqlConnection = Datos.AbrirConexion()
            Asegurar(conn)
            Return Datos.Consultar(conn,
                "SELECT fecha_cargo, cantidad, fecha_pago FROM pagos_archivo
                 WHERE archivo_id = @folio ORDER BY fecha_cargo",
                Datos.Parametros("@folio", archivoId))
        End Using
    End Function

    ''' <summary>
    ''' Reintegra a un cliente archivado como cliente NUEVO. Copia desde el baúl
    ''' únicamente sus datos personales (nombre, dirección, contacto, costo), los
    ''' da de alta con HOY como fecha de alta y deja ligado el folio del baúl con
    ''' su id nuevo. Toda la historia antigua (pagos, quejas, movimientos) se
    ''' queda intacta en el baúl, bajo su folio.
    ''' </summary>
    Public Function Reintegrar(conn As MySqlConnection, folioArchivo As Integer, idComunidad As Integer, idTipo As Integer, direccion As String) As ResultadoReintegro
        Asegurar(conn)
        Datos.ExigirBaseDeOperacion()

        ' These checks throw before anything is written.
        If idComunidad <= 0 Then
            Throw New InvalidOperationException("No se puede reintegrar sin comunidad: escógela en la ventana de reintegro.")
        End If
        If idTipo <= 0 Then
            Throw New InvalidOperationException("No se puede reintegrar sin tipo de cliente: escógelo en la ventana de reintegro.")
        End If

        Dim dt As DataTable = Datos.Consultar(conn,
            "SELECT * FROM cliente_archivo WHERE id = @folio",
            Datos.Parametros("@folio", folioArchivo))
        If dt.Rows.Count = 0 Then Throw New InvalidOperationException($"No existe el folio {folioArchivo} en el baúl.")
        Dim r As DataRow = dt.Rows(0)

        ' A folio can be reintegrated only once. A client who leaves again gets a new folio, and
        ' that newer folio is the one to reintegrate.
        If Not r.IsNull("cliente_id_nuevo") Then
            Dim cuando As DateTime? = FechaONada(r, "fecha_reintegro")
            Throw New InvalidOperationException(
                $"Ese folio ya se había reintegrado{If(cuando Is Nothing, "", $" el {cuando.Value:dd/MM/yyyy}")}, " &
                $"como cliente {Convert.ToInt32(r("cliente_id_nuevo"))}." & vbCrLf &
                "Si volvió a irse y regresa otra vez, lo que se reintegra es el folio de su última baja.")
        End If

        Dim nombre As String = Convert.ToString(Valor(r, "nombre"))
        Dim avisos As New List(Of String)
        Dim direccionFinal As Object = Valor(r, "direccion")
        ' A blank or whitespace direccion keeps the archived address.
        If Not String.IsNullOrWhiteSpace(direccion) Then direccionFinal = direccion.Trim()

        Dim hoy As DateTime = Date.Now
        Dim nuevoId As Integer
        Using tx As MySqlTransaction = conn.BeginTransaction()
            Try
                ' Only personal data and the cost are copied. fecha_alta and ult_pago both get
                ' today's date with no time, and estatus is set to 2.
                nuevoId = NumeracionClientes.InsertarCliente(conn, tx,
                    "nombre, direccion, telefono, celular, email, observaciones,
                     id_comunidad, id_tiposcliente, fecha_alta, ult_pago, estatus, cantidad",
                    "@nombre, @direccion, @telefono, @celular, @email, @observaciones,
                     @comunidad, @tipo, @alta, @alta, 2, @cantidad",
                    Datos.Parametros(
                        "@nombre", nombre,
                        "@direccion", direccionFinal,
                        "@telefono", Valor(r, "telefono"),
                        "@celular", Valor(r, "celular"),
                        "@email", Valor(r, "email"),
                        "@observaciones", Valor(r, "observaciones"),
                        "@comunidad", idComunidad,
                        "@tipo", idTipo,
                        "@alta", hoy.Date,
                        "@cantidad", Valor(r, "cantidad")))

                ' Única liga entre el folio del baúl y su nuevo cliente.
                Using c As New MySqlCommand("UPDATE cliente_archivo
                        SET cliente_id_nuevo = @nuevo, fecha_reintegro = @fecha, usuario_reintegro = @usuario
                      WHERE id = @folio", conn, tx)
                    c.Parameters.AddWithValue("@nuevo", nuevoId)
                    ' fecha_reintegro keeps the full time, while the new client's dates above are
                    ' date-only.
                    c.Parameters.AddWithValue("@fecha", hoy)
                    c.Parameters.AddWithValue("@usuario", Sesion.NombreUsuarioActual)
                    c.Parameters.AddWithValue("@folio", folioArchivo)
                    c.ExecuteNonQuery()
                End Using

                ' The commit comes before the installation report. A failure opening the report
                ' does not undo the new client. It becomes a warning, and FolioReporte stays 0.
                tx.Commit()
            Catch
                tx.Rollback()
                Throw
            End Try
        End Using

        ' Built only after a successful commit. On rollback the exception propagates and no result
        ' is returned.
        Dim resultado As New ResultadoReintegro With {.ClienteId = nuevoId, .Nombre = nombre}

        ' Se le abre el reporte de instalación pendiente.
        Try
            resultado.FolioReporte = ReporteTipos.AbrirInstalacionPendiente(
                conn, nuevoId, DetalleDelReintegro(r, folioArchivo, nuevoId))
        Catch ex As Exception
            avisos.Add("No se le pudo abrir el reporte de instalación: " & ex.Message & " Ábrelo a mano para que no se pierda el pendiente.")
        End Try

        resultado.Aviso = String.Join(vbCrLf, avisos)
        Return resultado
    End Function

    ''' <summary>
    ''' El detalle inicial del reporte de instalación: cuenta de dónde salió el
    ''' cliente y que va de cero, sin la cartera del baúl encima.
    ''' </summary>
    Private Function DetalleDelReintegro(fila As DataRow, folioArchivo As Integer, clienteId As Integer) As String
        Dim txt As New System.Text.StringBuilder
        Dim bajaFecha As DateTime? = FechaONada(fila, "fecha_baja")
        ' cliente_id_original is NOT NULL in cliente_archivo, so this conversion always has a
        ' value.
        Dim antesId As Integer = Convert.ToInt32(Valor(fila, "cliente_id_original"))

        txt.AppendLine($"Reintegración de un cliente que estaba en el baúl (folio {folioArchivo}).")
        If bajaFecha IsNot Nothing Then
            txt.AppendLine($"Se dio de baja el {bajaFecha.Value:dd/MM/yyyy}. Motivo: {Convert.ToString(Valor(fila, "motivo"))}")
        End If
        txt.AppendLine($"Antes era el cliente {antesId}; ahora es el {clienteId} y empieza con historial nuevo:")
        txt.AppendLine("sus pagos, quejas y movimientos anteriores se quedan en el baúl, bajo su folio.")
        txt.AppendLine()
        txt.AppendLine("Al archivarlo se le quitaron del router su cuenta y su cola, así que hoy no tiene servicio.")
        txt.AppendLine("Al cerrar este reporte se le toman la IP y la MAC de los leases, se le asigna el paquete")
        txt.AppendLine("y vuelve a quedar activo; su cobranza empieza a contar desde ese día.")
        ' Trim drops the newline that AppendLine leaves after the last line.
        Return txt.ToString().Trim()
    End Function

    ''' <summary>
    ''' Aviso is "" when everything succeeded, and FolioReporte is 0 when no report was opened.
    ''' </summary>
    Public Class ResultadoReintegro
        Public Property ClienteId As Integer
        Public Property Nombre As String = ""
        Public Property FolioReporte As Integer
        Public Property Aviso As String = ""
    End Class

End Module
