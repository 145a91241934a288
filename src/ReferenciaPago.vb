Imports MySql.Data.MySqlClient

''' <summary>
''' Los numeros de operacion ("folios") que el cliente lleva al pagar, para
''' tenerlos contra que cruzarlos cuando llegue el estado de cuenta del banco.
''' Cada que se le recibe un pago se le piden al cliente, y quedan en esta
''' tabla hermana de los pagos.
''' </summary>
Public Module ReferenciaPago

    ''' <summary>
    ''' Shared by every connection in the process. It is set only after every step of Asegurar
    ''' succeeds, so a failure retries on the next call.
    ''' </summary>
    Private _verificado As Boolean = False

    ''' <summary>
    ''' Reconoce una forma de pago OXXO por el nombre que trae escrito.
    ''' </summary>
    Public Function EsOxxoPorNombre(descripcion As String) As Boolean
        ' Nothing counts as "", so a missing name is never OXXO.
        Return (If(descripcion, "")).ToUpperInvariant().Contains("OXXO")
    End Function

    ''' <summary>
    ''' Si la forma de pago (transferencia, deposito u OXXO) requiere que se
    ''' capture el folio de la operacion.
    ''' </summary>
    Public Function RequiereReferencia(formaPagoId As Integer) As Boolean
        ' Both spellings of DEPOSITO are checked since the accent may or may not be typed. An
        ' unknown id gives "", which needs no reference.
        Dim d As String = DescripcionForma(formaPagoId).ToUpperInvariant()
        Return d.Contains("TRANSFER") OrElse d.Contains("DEPOSITO") OrElse
               d.Contains("DEPÓSITO") OrElse d.Contains("OXXO")
    End Function

    ''' <summary>
    ''' Si la forma de pago sale escrita como "OXXO".
    ''' </summary>
    Public Function EsOxxo(formaPagoId As Integer) As Boolean
        Return EsOxxoPorNombre(DescripcionForma(formaPagoId))
    End Function

    ''' <summary>
    ''' La misma definicion de "OXXO" para usar dentro de un SELECT.
    ''' </summary>
    Public Function EsOxxoSql(columna As String) As String
        ' columna is pasted into the SQL as written, so pass a column name only. UPPER plus
        ' LIKE matches the same names as EsOxxoPorNombre.
        Return "CASE WHEN UPPER(COALESCE(" & columna & ",'')) LIKE '%OXXO%' THEN 1 ELSE 0 END"
    End Function

    ''' <summary>
    ''' Crea o completa la tabla de folios pagados, para que siempre exista con
    ''' los campos que la pantalla necesita. <paramref name="forzar"/> vuelve a
    ''' correr todo aun cuando ya se reviso una vez.
    ''' </summary>
    Public Sub Asegurar(conn As MySqlConnection, Optional forzar As Boolean = False)
        If _verificado AndAlso Not forzar Then Return
        ' Read-only sessions skip all DDL and leave _verificado False, so they come back here
        ' on every call.
        If variables.SoloConsulta Then Exit Sub
        ' Holds the full shape for new databases. The ALTERs below bring older tables up to
        ' the same columns.
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `pago_referencia` (
                `id` int NOT NULL AUTO_INCREMENT,
                `pago_id` int NOT NULL COMMENT 'pagos.id del recibo cobrado',
                `cliente_id` int DEFAULT NULL,
                `forma_pago` int DEFAULT NULL,
                `folio` varchar(40) NOT NULL COMMENT 'Folio de operacion del banco o de OXXO',
                `fecha_operacion` datetime DEFAULT NULL,
                `cuenta_abono` varchar(20) DEFAULT NULL COMMENT 'Ultimos digitos de la cuenta que recibio',
                `descripcion` varchar(120) DEFAULT NULL COMMENT 'Lo que escribio el cliente en el concepto',
                `tienda` varchar(60) DEFAULT NULL COMMENT 'Tienda OXXO donde se hizo el deposito',
                `importe` decimal(10,2) DEFAULT NULL,
                `capturado` datetime NOT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `conciliado` tinyint(1) NOT NULL DEFAULT '0',
                `fecha_conciliacion` datetime DEFAULT NULL,
                `usuario_concilia` varchar(60) DEFAULT NULL,
                `nota` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_referencia_pago` (`pago_id`),
                KEY `idx_referencia_cliente` (`cliente_id`),
                KEY `idx_referencia_pendiente` (`conciliado`, `fecha_operacion`),
                KEY `idx_referencia_folio` (`folio`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        If Not ExisteColumna(conn, "pago_referencia", "tienda") Then
            Datos.Ejecutar(conn, "ALTER TABLE `pago_referencia`
                    ADD COLUMN `tienda` varchar(60) DEFAULT NULL COMMENT 'Tienda OXXO donde se hizo el deposito'", Nothing)
        End If
        ' A charge that isn't a monthly payment has no pagos row, so adding entrada_id goes
        ' with making pago_id nullable. Both run under this one check, so a failed MODIFY is
        ' not retried once the column exists.
        If Not ExisteColumna(conn, "pago_referencia", "entrada_id") Then
            Datos.Ejecutar(conn, "ALTER TABLE `pago_referencia`
                    ADD COLUMN `entrada_id` int DEFAULT NULL COMMENT 'entradassalidas.id cuando el cobro no es una mensualidad',
                    ADD KEY `idx_referencia_entrada` (`entrada_id`)", Nothing)
            Datos.Ejecutar(conn, "ALTER TABLE `pago_referencia` MODIFY COLUMN `pago_id` int NULL", Nothing)
        End If
        ' Columnas que se fueron pidiendo conforme fue creciendo la pantalla:
        ' el total del comprobante y la foto del voucher.
        For Each col In {
                ("importe_deposito", "decimal(10,2) DEFAULT NULL COMMENT 'Total del comprobante; puede cubrir a varios clientes'"),
                ("comprobante", "varchar(80) DEFAULT NULL COMMENT 'Archivo de la imagen del comprobante (sha256.jpg): 64 del sha256 mas .jpg'"),
                ("comprobante_subido", "datetime DEFAULT NULL"),
                ("comprobante_por", "varchar(60) DEFAULT NULL")}
            ' Checked one column at a time so a partly upgraded table only gets what it lacks.
            If Not ExisteColumna(conn, "pago_referencia", col.Item1) Then
                Datos.Ejecutar(conn, $"ALTER TABLE `pago_referencia` ADD COLUMN `{col.Item1}` {col.Item2}", Nothing)
            End If
        Next
        ' Compared trimmed and uppercased so an existing "Pago en oxxo " is not duplicated.
        ' The name contains OXXO, so EsOxxo recognizes it.
        Datos.Ejecutar(conn, "INSERT INTO formapagos (descripcion)
             SELECT 'PAGO EN OXXO' FROM DUAL
              WHERE NOT EXISTS (SELECT 1 FROM formapagos WHERE UPPER(TRIM(descripcion)) = 'PAGO EN OXXO')", Nothing)

        _verificado = True
    End Sub

    Private Function ExisteColumna(conn As MySqlConnection, tabla As String, columna As String) As Boolean
        ' DATABASE() keeps the lookup to the schema this connection is using.
        Return Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM information_schema.COLUMNS
              WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND COLUMN_NAME = @c",
            Datos.Parametros("@t", tabla, "@c", columna), 0) > 0
    End Function

    ''' <summary>
    ''' El nombre de una forma de pago (o "" si no se sabe cual es).
    ''' </summary>
    Public Function DescripcionForma(formaPagoId As Integer) As String
        ' Ids of 0 or less skip the query. Any error reading the name also gives "".
        If formaPagoId <= 0 Then Return ""
        Try
            Return Convert.ToString(Datos.Escalar("SELECT descripcion FROM formapagos WHERE id = @id",
                Datos.Parametros("@id", formaPagoId)))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Guarda la referencia de un pago de un recibo, dentro de la misma
    ''' transaccion que el cobro.
    ''' </summary>
    Public Function Guardar(conn As MySqlConnection, transaccion As MySqlTransaction, pagoId As Integer,
                            clienteId As Integer, formaPagoId As Integer, referencia As ReferenciaDePago,
                            Optional entradaId As Integer = 0) As Integer
        ' A blank folio saves nothing and returns 0, so callers can read 0 as "no reference
        ' stored".
        If referencia Is Nothing OrElse referencia.Folio.Trim() = "" Then Return 0
        Using cmd = New MySqlCommand("INSERT INTO pago_referencia
                (pago_id, entrada_id, cliente_id, forma_pago, folio, fecha_operacion, cuenta_abono,
                 descripcion, tienda, importe, importe_deposito, capturado, usuario)
             VALUES (@pago, @entrada, @cliente, @forma, @folio, @operacion, @cuenta, @descripcion,
                     @tienda, @importe, @deposito, @ahora, @usuario)", conn, transaccion)
            With cmd.Parameters
                ' Ids of 0 or less are stored as NULL, so a row can point at a pagos row, an
                ' entradassalidas row, or neither.
                .AddWithValue("@pago", If(pagoId > 0, CObj(pagoId), DBNull.Value))
                .AddWithValue("@entrada", If(entradaId > 0, CObj(entradaId), DBNull.Value))
                .AddWithValue("@cliente", clienteId)
                .AddWithValue("@forma", formaPagoId)
                .AddWithValue("@folio", referencia.Folio.Trim())
                .AddWithValue("@operacion", referencia.FechaOperacion)
                .AddWithValue("@cuenta", referencia.CuentaAbono.Trim())
                .AddWithValue("@descripcion", referencia.Descripcion.Trim())
                .AddWithValue("@tienda", referencia.Tienda.Trim())
                .AddWithValue("@importe", referencia.Importe)
                ' Example: Importe 500 with ImporteDeposito 0 stores 500 in both. A 1500
                ' voucher split among three customers stores 1500 on each of the three rows.
                .AddWithValue("@deposito", If(referencia.ImporteDeposito > 0, referencia.ImporteDeposito, referencia.Importe))
                .AddWithValue("@ahora", DateTime.Now)
                .AddWithValue("@usuario", Sesion.NombreUsuarioActual)
            End With
            cmd.ExecuteNonQuery()
        End Using
        ' LAST_INSERT_ID is per connection, so it has to run on this connection and
        ' transaction right after the insert.
        Return Datos.EscalarEntero(conn, transaccion, "SELECT LAST_INSERT_ID()", Nothing, 0)
    End Function

    ''' <summary>
    ''' El reparto de lo capturado bajo un mismo folio: a quien y cuanto se
    ''' aplico, el total del comprobante y la suma de lo aplicado.
    ''' </summary>
    Public Function RepartoDelFolio(conn As MySqlConnection, folio As String) As (Total As Decimal, Capturado As Decimal, Lineas As List(Of String))
        Asegurar(conn)
        ' Rows are grouped by customer name, and rows with no customer form one "(sin
        ' cliente)" line. Every row repeats the voucher total, so MAX takes it once where SUM
        ' would multiply it.
        Dim tabla = Datos.Consultar(conn, "SELECT COALESCE(c.nombre, '(sin cliente)') AS nombre,
                    SUM(r.importe) AS aplicado,
                    MAX(COALESCE(r.importe_deposito, 0)) AS total
               FROM pago_referencia r
               LEFT JOIN cliente c ON c.id = r.cliente_id
              WHERE r.folio = @folio
              GROUP BY c.nombre
              ORDER BY MIN(r.capturado)",
            Datos.Parametros("@folio", folio.Trim()))
        Dim total As Decimal = 0
        Dim capturado As Decimal = 0
        Dim lineas As New List(Of String)
        For Each f As DataRow In tabla.Rows
            Dim aplicado = If(f.IsNull("aplicado"), 0D, Convert.ToDecimal(f("aplicado")))
            capturado += aplicado
            ' Example: rows of 500 and 1000 on a 1500 voucher give Total 1500 and Capturado
            ' 1500. Capturado below Total means part of the voucher is still unassigned.
            total = Math.Max(total, If(f.IsNull("total"), 0D, Convert.ToDecimal(f("total"))))
            lineas.Add($"{Convert.ToString(f("nombre"))} — ${aplicado:N2}")
        Next
        Return (total, capturado, lineas)
    End Function

    ''' <summary>
    ''' Los cobros que ya tienen el mismo folio.
    ''' </summary>
    Public Function FolioYaUsado(conn As MySqlConnection, folio As String, clienteId As Integer) As DataTable
        Asegurar(conn)
        ' Returns every row with the folio, reconciled or not, oldest capture first. clienteId
        ' plays no part in the filter.
        Return Datos.Consultar(conn, "SELECT r.id, r.cliente_id, c.nombre, r.fecha_operacion, r.importe, r.capturado
               FROM pago_referencia r
               LEFT JOIN cliente c ON c.id = r.cliente_id
              WHERE r.folio = @folio
              ORDER BY r.capturado",
            Datos.Parametros("@folio", folio.Trim()))
    End Function

    ''' <summary>
    ''' Los folios pagados todavia sin cruzar contra el estado de cuenta, los mas
    ''' viejos al principio.
    ''' </summary>
    Public Function Pendientes(conn As MySqlConnection) As DataTable
        Asegurar(conn)
        ' cuenta_casa must exist before the join below.
        CuentasCasa.Asegurar(conn, False)
        ' The receiving account is matched on the last 4 digits of cuenta_abono. A blank one
        ' shows 'sin capturar' and no match shows 'NO ES NUESTRA'. dias is NULL when
        ' fecha_operacion is NULL.
        Return Datos.Consultar(conn, "SELECT r.id, r.folio, r.fecha_operacion, COALESCE(c.nombre,'(sin cliente)') AS cliente,
                    COALESCE(f.descripcion,'') AS forma, r.cuenta_abono,
                    CASE WHEN r.entrada_id IS NOT NULL
                         THEN CONCAT('INSTALACION   ', COALESCE(r.descripcion, ''))
                         ELSE r.descripcion END AS descripcion,
                    COALESCE(r.tienda,'') AS tienda,
                    " & EsOxxoSql("f.descripcion") & " AS es_oxxo,
                    r.importe, r.capturado, COALESCE(r.usuario,'') AS usuario,
                    TIMESTAMPDIFF(DAY, r.fecha_operacion, NOW()) AS dias,
                    COALESCE(r.comprobante,'') AS comprobante,
                    CASE WHEN COALESCE(r.comprobante,'') = '' THEN 'FALTA' ELSE 'sí' END AS con_imagen,
                    COALESCE(cc.alias, '') AS cayo_en,
                    CASE
                         WHEN COALESCE(r.cuenta_abono,'') = '' THEN 'sin capturar'
                         WHEN cc.id IS NULL THEN 'NO ES NUESTRA'
                         WHEN cc.activa = 0 THEN 'DADA DE BAJA'
                         ELSE 'ok' END AS cuenta_ok
               FROM pago_referencia r
               LEFT JOIN cliente c ON c.id = r.cliente_id
               LEFT JOIN formapagos f ON f.id = r.forma_pago
               LEFT JOIN cuenta_casa cc ON cc.terminacion = RIGHT(r.cuenta_abono, 4)
              WHERE r.conciliado = 0
              ORDER BY r.fecha_operacion, r.folio", Nothing)
    End Function

    ''' <summary>
    ''' Los folios ya cruzados, los mas recientes primero (para poder desmarcar
    ''' uno que se haya marcado mal).
    ''' </summary>
    Public Function Conciliadas(conn As MySqlConnection, desde As Date, hasta As Date) As DataTable
        Asegurar(conn)
        ' DATE() compares whole days, so anything reconciled during the hasta day is included.
        Return Datos.Consultar(conn, "SELECT r.folio, r.fecha_operacion, COALESCE(c.nombre,'(sin cliente)') AS cliente,
                    COALESCE(f.descripcion,'') AS forma, r.importe,
                    r.fecha_conciliacion, COALESCE(r.usuario_concilia,'') AS concilio,
                    COALESCE(r.nota,'') AS nota
               FROM pago_referencia r
               LEFT JOIN cliente c ON c.id = r.cliente_id
               LEFT JOIN formapagos f ON f.id = r.forma_pago
              WHERE r.conciliado = 1 AND DATE(r.fecha_conciliacion) BETWEEN @desde AND @hasta
              ORDER BY r.fecha_conciliacion DESC",
            Datos.Parametros("@desde", desde.Date, "@hasta", hasta.Date))
    End Function

    ''' <summary>
    ''' Marca como cruzados contra el banco los pendientes de un folio.
    ''' </summary>
    Public Function Conciliar(conn As MySqlConnection, folio As String, nota As String) As Integer
        Asegurar(conn)
        ' Touches only the folio's pending rows and returns how many changed, 0 if none were
        ' pending.
        Return Datos.Ejecutar(conn, "UPDATE pago_referencia
                SET conciliado = 1, fecha_conciliacion = @ahora, usuario_concilia = @usuario, nota = @nota
              WHERE folio = @folio AND conciliado = 0",
            Datos.Parametros("@ahora", DateTime.Now, "@usuario", Sesion.NombreUsuarioActual, "@nota", nota, "@folio", folio.Trim()))
    End Function

    ''' <summary>
    ''' Por si se marco mal: el folio vuelve a la bolsa de los pendientes.
    ''' </summary>
    Public Function Desconciliar(conn As MySqlConnection, folio As String) As Integer
        Asegurar(conn)
        ' Clears who and when, but nota stays as written at reconciliation.
        Return Datos.Ejecutar(conn, "UPDATE pago_referencia
                SET conciliado = 0, fecha_conciliacion = NULL, usuario_concilia = NULL
              WHERE folio = @folio",
            Datos.Parametros("@folio", folio.Trim()))
    End Function

End Module
