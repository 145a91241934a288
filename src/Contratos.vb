''' <summary>
''' El contrato del suscriptor. Un cliente suele tener varios — el primero
''' de instalación y los que se firman después, por renovación, traslado,
''' upgrade de equipo, etc. — así que es una tabla hija de <c>cliente</c>.
'''
''' El texto del contrato (la plantilla con cláusulas y <c>{MARCADORES}</c>)
''' vive aparte y es reutilizable; al guardar un texto nuevo queda como la
''' plantilla vigente y el sistema usa esa en el siguiente contrato. La cara
''' del documento (membrete, suscriptor, folio, tarifas…) sí sale de la captura.
'''
''' Las tablas se crean solo si aún no existen.
''' </summary>
Public Module Contratos

    Public Const ModalidadComodato As String = "COMODATO"
    Public Const ModalidadCompraventa As String = "COMPRAVENTA"

    Private _verificado As Boolean = False
    Public Sub Asegurar(conn As MySql.Data.MySqlClient.MySqlConnection)
        ' In read-only mode nothing is created and the flag stays false, so every later call
        ' checks again. Otherwise the checks run once per process.
        If _verificado OrElse variables.SoloConsulta Then Return

        ' CREATE TABLE IF NOT EXISTS makes this safe to run against a schema that already has the
        ' table. Existing tables are never altered here.
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `contrato` (
                `id` int NOT NULL AUTO_INCREMENT,
                `cliente_id` int NOT NULL,
                `folio_crt` varchar(40) DEFAULT NULL,
                `fecha_firma` date DEFAULT NULL,
                `plazo_forzoso_meses` int NOT NULL DEFAULT '0' COMMENT '0 = indefinido sin penalidad',
                `aplica_reconexion` tinyint(1) NOT NULL DEFAULT '0',
                `tarifa_reconexion` decimal(10,2) NOT NULL DEFAULT '0.00',
                `modalidad_equipo` varchar(20) DEFAULT 'COMODATO',
                `monto_equipo` decimal(10,2) NOT NULL DEFAULT '0.00',
                `metodo_pago` varchar(40) DEFAULT NULL,
                `costo_instalacion` decimal(10,2) NOT NULL DEFAULT '0.00',
                `plan_id` int DEFAULT NULL,
                `tarifa` decimal(10,2) NOT NULL DEFAULT '0.00',
                `notas` varchar(255) DEFAULT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `capturado` datetime NOT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_contrato_cliente` (`cliente_id`, `fecha_firma`),
                KEY `idx_contrato_folio` (`folio_crt`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)

        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `contrato_plantilla` (
                `id` int NOT NULL AUTO_INCREMENT,
                `nombre` varchar(60) NOT NULL,
                `texto` longtext,
                `vigente` tinyint(1) NOT NULL DEFAULT '1',
                `actualizado` datetime DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_plantilla_vigente` (`vigente`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4", Nothing)

        ' RFC, tipo de persona y representante legal también viven en el
        ' cliente: el CRT los pide.
        For Each col As (String, String) In New (String, String)() {
            ("tipo_persona", "varchar(10) DEFAULT NULL COMMENT 'FISICA | MORAL'"),
            ("rfc", "varchar(20) DEFAULT NULL"),
            ("representante_legal", "varchar(120) DEFAULT NULL")
        }
            ' The existence check is needed because MySQL's ADD COLUMN fails on a column that is
            ' already there. With it, the loop only adds the columns that are missing.
            If Not ExisteColumna(conn, "cliente", col.Item1) Then
                Datos.Ejecutar(conn, $"ALTER TABLE `cliente` ADD COLUMN `{col.Item1}` {col.Item2}", Nothing)
            End If
        Next

        _verificado = True
    End Sub

    Private Function ExisteColumna(conn As MySql.Data.MySqlClient.MySqlConnection,
                                   tabla As String, columna As String) As Boolean
        ' DATABASE() limits the search to the schema of this connection, so a same-named table in
        ' another schema does not count.
        Return Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM information_schema.COLUMNS
              WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND COLUMN_NAME = @c",
            Datos.Parametros("@t", tabla, "@c", columna), 0) > 0
    End Function

    ''' <returns>El id del contrato recién guardado.</returns>
    Public Function Guardar(conn As MySql.Data.MySqlClient.MySqlConnection, contrato As Contrato) As Integer
        Asegurar(conn)
        ' FolioCrt and Notas are trimmed here, so they must not be Nothing.
        Datos.Ejecutar(conn, "INSERT INTO contrato
                (cliente_id, folio_crt, fecha_firma, plazo_forzoso_meses, aplica_reconexion,
                 tarifa_reconexion, modalidad_equipo, monto_equipo, metodo_pago,
                 costo_instalacion, plan_id, tarifa, notas, usuario, capturado)
             VALUES (@cliente, @folio, @firma, @plazo, @aplicaRec, @tarifaRec, @modalidad, @montoEquipo,
                     @metodo, @instalacion, @plan, @tarifa, @notas, @usuario, @ahora)",
            Datos.Parametros("@cliente", contrato.ClienteId,
                             "@folio", contrato.FolioCrt.Trim(),
                             "@firma", contrato.FechaFirma.Date,
                             "@plazo", contrato.PlazoForzosoMeses,
                             "@aplicaRec", If(contrato.AplicaReconexion, 1, 0),
                             "@tarifaRec", contrato.TarifaReconexion,
                             "@modalidad", contrato.ModalidadEquipo,
                             "@montoEquipo", contrato.MontoEquipo,
                             "@metodo", contrato.MetodoPago,
                             "@instalacion", contrato.CostoInstalacion,
                             "@plan", If(contrato.PlanId > 0, CType(contrato.PlanId, Object), Nothing),
                             "@tarifa", contrato.Tarifa,
                             "@notas", contrato.Notas.Trim(),
                             "@usuario", Sesion.NombreUsuarioActual,
                             "@ahora", DateTime.Now))
        ' LAST_INSERT_ID() is per connection, so it must run on the same conn, right after the
        ' INSERT, with no other insert in between.
        Return Datos.EscalarEntero(conn, "SELECT LAST_INSERT_ID()", Nothing, 0)
    End Function

    ''' <summary>Guarda la ficha fiscal en el cliente para no volver a pedirla la próxima vez.</summary>
    Public Sub GuardarDatosFiscales(conn As MySql.Data.MySqlClient.MySqlConnection, clienteId As Integer,
                                    tipoPersona As String, rfc As String, representante As String)
        Asegurar(conn)
        ' The RFC is stored trimmed and upper-cased, so "abc123 " becomes "ABC123". The rfc and
        ' representante arguments must not be Nothing.
        Datos.Ejecutar(conn, "UPDATE cliente SET tipo_persona = @tipo, rfc = @rfc, representante_legal = @rep WHERE id = @id",
            Datos.Parametros("@tipo", tipoPersona, "@rfc", rfc.Trim().ToUpperInvariant(),
                             "@rep", representante.Trim(), "@id", clienteId))
    End Sub

    Public Function DelCliente(conn As MySql.Data.MySqlClient.MySqlConnection, clienteId As Integer) As DataTable
        Asegurar(conn)
        ' Newest first. id DESC breaks ties between contracts signed on the same date. Rows with
        ' no fecha_firma come last, because MySQL sorts NULL lowest.
        Return Datos.Consultar(conn, "SELECT id, folio_crt, fecha_firma, plazo_forzoso_meses, modalidad_equipo,
                    metodo_pago, costo_instalacion, tarifa, COALESCE(usuario,'') AS usuario
               FROM contrato WHERE cliente_id = @cliente ORDER BY fecha_firma DESC, id DESC",
            Datos.Parametros("@cliente", clienteId))
    End Function

    ''' <summary>El texto de la plantilla que se firma hoy (la última vigente).</summary>
    Public Function TextoVigente(conn As MySql.Data.MySqlClient.MySqlConnection) As String
        Asegurar(conn)
        ' Even if several rows are marked vigente, the highest id wins. Convert.ToString turns a
        ' null or DBNull result into "", and the printout treats that as having no clauses.
        Return Convert.ToString(Datos.Escalar(conn,
            "SELECT texto FROM contrato_plantilla WHERE vigente = 1 ORDER BY id DESC LIMIT 1", Nothing))
    End Function

    ''' <summary>
    ''' Si aún no existe ninguna plantilla, deja sembrada la del contrato
    ''' físico de la casa para no partir de cero.
    ''' </summary>
    Public Sub SembrarPlantillaDeLaCasa(conn As MySql.Data.MySqlClient.MySqlConnection)
        Asegurar(conn)
        Dim total As Integer = Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM contrato_plantilla", Nothing, 0)
        ' Seeding only happens on an empty table. If all existing rows have been set to vigente =
        ' 0, nothing is seeded.
        If total > 0 Then Return
        GuardarTexto(conn, "Contrato de prestación de servicios (el de siempre)", PlantillaContrato.Texto)
    End Sub

    ''' <summary>Guarda un nuevo texto de plantilla como la vigente.</summary>
    Public Sub GuardarTexto(conn As MySql.Data.MySqlClient.MySqlConnection, nombre As String, texto As String)
        Asegurar(conn)
        ' Marking the old rows first keeps at most one vigente row. TextoVigente does not rely on
        ' that, because it picks the highest id.
        Datos.Ejecutar(conn, "UPDATE contrato_plantilla SET vigente = 0 WHERE vigente = 1", Nothing)
        Datos.Ejecutar(conn, "INSERT INTO contrato_plantilla (nombre, texto, vigente, actualizado)
             VALUES (@nombre, @texto, 1, @ahora)",
            Datos.Parametros("@nombre", nombre, "@texto", texto, "@ahora", DateTime.Now))
    End Sub

    Public Function MetodosDePago() As String()
        ' A new array is built on every call, so a caller can change its copy.
        Return New String() {"EFECTIVO", "TRANSFERENCIA BANCARIA", "DEPOSITO A CUENTA",
                             "PAGO EN OXXO", "DOMICILIADO CON TARJETA"}
    End Function
End Module
