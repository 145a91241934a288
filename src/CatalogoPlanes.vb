Public Module CatalogoPlanes

    ''' <summary>
    ''' This flag is module-wide, so it is shared by every connection for the life of the process.
    ''' It is set only after seeding finishes, so if any step throws, the next call runs every step
    ''' again.
    ''' </summary>
    Dim _verificado As Boolean = False

    ''' <summary>Crea la tabla del catálogo la primera vez y la siembra con los
    ''' cuatro planes de referencia. También agrega la columna plan_id a
    ''' cliente si no existe. En modo consulta no se toca nada.</summary>
    Public Sub Asegurar(conn As MySql.Data.MySqlClient.MySqlConnection)
        ' With SoloConsulta set, nothing is created, so the later queries rely on the table and
        ' column already being there.
        If SoloConsulta OrElse _verificado Then Return

        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `plan_servicio` (
                `id` int NOT NULL AUTO_INCREMENT,
                `nombre` varchar(60) NOT NULL,
                `tarifa` decimal(10,2) NOT NULL,
                `velocidad_subida` varchar(10) NOT NULL,
                `velocidad_bajada` varchar(10) NOT NULL,
                `activo` tinyint(1) NOT NULL DEFAULT '1',
                `notas` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                UNIQUE KEY `uq_plan_nombre` (`nombre`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)

        ' ADD COLUMN fails if the column already exists, so information_schema is checked first to
        ' keep this step repeatable.
        If Not ExisteColumna(conn, "cliente", "plan_id") Then
            Datos.Ejecutar(conn, "ALTER TABLE `cliente` ADD COLUMN `plan_id` int DEFAULT NULL COMMENT 'Plan contratado'", Nothing)
        End If

        ' INSERT IGNORE skips on uq_plan_nombre, so edited prices survive. Seeding runs only while
        ' the catalogue is empty, so a seed plan that was renamed or deleted stays so.
        If EscalarEntero(conn, "SELECT COUNT(*) FROM plan_servicio", Nothing, 0) = 0 Then Sembrar(conn)
        _verificado = True
    End Sub

    ''' <summary>Valores de referencia. INSERT IGNORE respeta los planes que ya
    ''' existan con ese nombre.</summary>
    Private Sub Sembrar(conn As MySql.Data.MySqlClient.MySqlConnection)
        ' Tuple order is (name, fee, upload, download): Básico uploads 1M and downloads 5M.
        Dim semilla = {
                ("Básico", 350D, "1M", "5M"),
                ("Intermedio", 450D, "2M", "7M"),
                ("Avanzado", 550D, "3M", "10M"),
                ("Empresarial", 1200D, "15M", "15M")}

        For Each t In semilla
            Datos.Ejecutar(conn, "INSERT IGNORE INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada, activo)
                 VALUES (@nombre, @tarifa, @subida, @bajada, 1)",
                     Parametros("@nombre", t.Item1, "@tarifa", t.Item2,
                                "@subida", t.Item3, "@bajada", t.Item4))
        Next
    End Sub

    ''' <summary>Catálogo completo para las pantallas de Planes (gestión).</summary>
    Public Function Obtener(Optional soloActivos As Boolean = False) As DataTable
        Using conn = AbrirConexion()
            Asegurar(conn)

            Return Datos.Consultar(conn,
                "SELECT id, nombre, tarifa, velocidad_subida, velocidad_bajada, activo, notas
                 FROM plan_servicio" & If(soloActivos, " WHERE activo = 1", "") & " ORDER BY tarifa", Nothing)
        End Using
    End Function

    ''' <summary>El catálogo en forma de combo. Salen los planes activos y,
    ''' además, el que el cliente tenga asignado aunque ya no se venda.</summary>
    Public Function ParaCombo(conn As MySql.Data.MySqlClient.MySqlConnection,
                              Optional incluirSinPlan As Boolean = False,
                              Optional planActual As Integer = 0) As DataTable
        ' planActual defaults to 0, which matches no AUTO_INCREMENT id, so by default only active
        ' plans come back.
        Asegurar(conn)

        ' Si el cliente ya tiene asignado un plan que ya no se vende, ese se
        ' sigue mostrando aunque esté inactivo.
        Dim tabla = Datos.Consultar(conn,
            "SELECT id, nombre, tarifa, velocidad_subida, velocidad_bajada
             FROM plan_servicio
             WHERE activo = 1 OR id = @actual
             ORDER BY tarifa",
            Parametros("@actual", planActual))

        ' The etiqueta column is computed here, not stored, so it exists only in this combo table.
        tabla.Columns.Add("etiqueta", GetType(String))
        For Each f As DataRow In tabla.Rows
            f("etiqueta") = Desde(f).Etiqueta
        Next

        If incluirSinPlan Then
            Dim f = tabla.NewRow()
            f("id") = 0
            f("nombre") = "(sin plan)"
            f("tarifa") = 0D
            f("velocidad_subida") = ""
            f("velocidad_bajada") = ""
            f("etiqueta") = New PlanServicio().Etiqueta
            ' Inserting at position 0 keeps it first despite the fee order. Id 0 is the value
            ' AsignarACliente reads as "no plan".
            tabla.Rows.InsertAt(f, 0)
        End If

        ' The added row and labels are marked unchanged, so the table does not report pending
        ' edits.
        tabla.AcceptChanges()
        Return tabla
    End Function

    ''' <summary>Un solo plan por id, o Nothing si no lo hay.</summary>
    Public Function Obtener(conn As MySql.Data.MySqlClient.MySqlConnection,
                            id As Integer) As PlanServicio
        ' Ids of 0 or less, including the "(sin plan)" row, return Nothing without querying.
        If id <= 0 Then Return Nothing

        Asegurar(conn)
        Dim tabla = Datos.Consultar(conn,
            "SELECT id, nombre, tarifa, velocidad_subida, velocidad_bajada
             FROM plan_servicio WHERE id = @id",
            Parametros("@id", id))

        If tabla.Rows.Count = 0 Then Return Nothing
        Return Desde(tabla.Rows(0))
    End Function

    Private Function Desde(fila As DataRow) As PlanServicio
        Return New PlanServicio With {
            .Id = Convert.ToInt32(fila("id")),
            .Nombre = Convert.ToString(fila("nombre")),
            .Tarifa = If(fila.IsNull("tarifa"), 0D, Convert.ToDecimal(fila("tarifa"))),
            .Subida = Convert.ToString(fila("velocidad_subida")),
            .Bajada = Convert.ToString(fila("velocidad_bajada"))}
    End Function

    ''' <summary>Da de alta o actualiza un plan.</summary>
    Public Sub Guardar(id As Integer, nombre As String, tarifa As Decimal,
                       subida As String, bajada As String, activo As Boolean,
                       notas As String)
        Using conn = AbrirConexion()
            Asegurar(conn)

            ' Only a positive id updates; any other value inserts a new plan. A repeated name
            ' throws on uq_plan_nombre in both branches, because neither uses IGNORE.
            If id > 0 Then
                Datos.Ejecutar(conn, "UPDATE plan_servicio SET nombre=@nombre, tarifa=@tarifa, velocidad_subida=@subida,
                                              velocidad_bajada=@bajada, activo=@activo, notas=@notas
                     WHERE id=@id",
                         Parametros("@nombre", nombre, "@tarifa", tarifa, "@subida", subida, "@bajada", bajada,
                                    "@activo", If(activo, 1, 0), "@notas", notas, "@id", id))
            Else
                Datos.Ejecutar(conn, "INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada, activo, notas)
                     VALUES (@nombre, @tarifa, @subida, @bajada, @activo, @notas)",
                         Parametros("@nombre", nombre, "@tarifa", tarifa, "@subida", subida, "@bajada", bajada,
                                    "@activo", If(activo, 1, 0), "@notas", notas))
            End If
        End Using
    End Sub

    ''' <summary>Borra un plan, salvo que ya lo tenga asignado algún cliente (se
    ''' desactiva en ese caso, para no perder la referencia). Devuelve la
    ''' advertencia si se desactivó en vez de borrarse.</summary>
    Public Function Eliminar(id As Integer) As String
        Using conn = AbrirConexion()
            Asegurar(conn)

            ' Inactive clients are counted too, so a plan held only by former clients is
            ' deactivated rather than deleted.
            Dim enUso = EscalarEntero(conn,
                "SELECT COUNT(*) FROM cliente WHERE plan_id = @id",
                Parametros("@id", id), 0)

            If enUso > 0 Then
                Datos.Ejecutar(conn, "UPDATE plan_servicio SET activo = 0 WHERE id = @id",
                         Parametros("@id", id))
                Return $"El plan tiene {enUso} cliente(s) asignados, así que se desactivó en vez de borrarse."
            End If

            ' A nonexistent id deletes nothing but still reports success.
            Datos.Ejecutar(conn, "DELETE FROM plan_servicio WHERE id = @id",
                     Parametros("@id", id))
            Return "Plan eliminado."
        End Using
    End Function

    ''' <summary>Asigna un plan a un cliente dejándolo todo consistente para
    ''' el cobro: plan_id, la tarifa en cantidad y la velocidad en los campos
    ''' de cliente. plan = Nothing (o id 0) deja al cliente sin plan.</summary>
    Public Sub AsignarACliente(conn As MySql.Data.MySqlClient.MySqlConnection,
                               clienteId As Integer, plan As PlanServicio)
        Asegurar(conn)

        ' Only plan_id is cleared; the client's fee and speeds stay as they were.
        If plan Is Nothing OrElse plan.Id = 0 Then
            Datos.Ejecutar(conn, "UPDATE cliente SET plan_id = NULL WHERE id = @id",
                     Parametros("@id", clienteId))
            Return
        End If

        ' The client's fee is overwritten with the catalog fee, so any custom price is lost.
        Datos.Ejecutar(conn, "UPDATE cliente
                SET plan_id = @plan, cantidad = @tarifa,
                    velocidad_subida = @subida, velocidad_bajada = @bajada
              WHERE id = @id",
                 Parametros("@plan", plan.Id, "@tarifa", plan.Tarifa,
                            "@subida", plan.Subida, "@bajada", plan.Bajada,
                            "@id", clienteId))
    End Sub

    ''' <summary>Alinea a los clientes activos reconociendo su plan por la tarifa
    ''' que pagan. Solo toca a los que no tienen plan, y deja fuera a los que
    ''' cobran una tarifa fuera del catálogo. Devuelve los que alineó.</summary>
    Public Function AsignarPorTarifa() As Integer
        Using conn = AbrirConexion()
            Asegurar(conn)

            ' Solo se asigna por tarifa si el plan es inequívoco. Si dos planes
            ' activos comparten precio, no se puede adivinar cuál le tocó al
            ' cliente, así que eso se revisa caso por caso.
            Return Datos.Ejecutar(conn,
                "UPDATE cliente c
                   JOIN (SELECT tarifa, MIN(id) AS id
                           FROM plan_servicio
                          WHERE activo = 1
                       GROUP BY tarifa
                         HAVING COUNT(*) = 1) p ON p.tarifa = c.cantidad
                    SET c.plan_id = p.id
                  WHERE c.plan_id IS NULL AND c.estatus = 1", Nothing)
        End Using
    End Function

    ''' <summary>Diagnóstico de los clientes activos frente a su plan: sin plan
    ''' asignado, con tarifa fuera de catálogo, cobrándoles otra cosa que no es
    ''' su tarifa o con otra velocidad. Cada fila trae el estado, para revisarlos
    ''' caso por caso.</summary>
    Public Function ClientesFueraDePlan() As DataTable
        Using conn = AbrirConexion()
            Asegurar(conn)

            ' Clients without plan_id are matched by fee to active plans, so a fee shared by two
            ' active plans lists that client twice. The CASE order decides the state: "Tarifa sin
            ' plan" wins over everything else. TRONKAL clients skip the price check but still get
            ' the speed check. COALESCE to 0 keeps NOT IN from yielding NULL for a client with no
            ' type. Speeds read download/upload, so Básico shows "5M/1M".
            Return Datos.Consultar(conn,
                "SELECT c.id, c.nombre, COALESCE(com.descripcion,'') AS comunidad,
                        COALESCE(p.nombre,'(fuera de catálogo)') AS plan_servicio,
                        c.cantidad AS tarifa,
                        COALESCE(p.tarifa, 0) AS tarifa_del_plan,
                        CONCAT(COALESCE(c.velocidad_bajada,'?'),'/',COALESCE(c.velocidad_subida,'?')) AS velocidad_actual,
                        CONCAT(COALESCE(p.velocidad_bajada,'?'),'/',COALESCE(p.velocidad_subida,'?')) AS velocidad_del_plan,
                        CASE
                          WHEN p.id IS NULL THEN 'Tarifa sin plan'
                          WHEN c.plan_id IS NULL THEN 'Sin plan asignado'
                          WHEN c.cantidad <> p.tarifa AND COALESCE(c.id_tiposcliente, 0) NOT IN
                 (SELECT id FROM tiposcliente WHERE UPPER(TRIM(descripcion)) = 'TRONKAL') THEN 'Cobro distinto al plan'
                          WHEN c.velocidad_subida IS NULL OR c.velocidad_bajada IS NULL THEN 'Sin velocidad capturada'
                          WHEN c.velocidad_subida = p.velocidad_subida AND c.velocidad_bajada = p.velocidad_bajada THEN 'Correcto'
                          ELSE 'No coincide'
                        END AS estado,
                        CASE WHEN COALESCE(c.id_tiposcliente, 0) NOT IN
                 (SELECT id FROM tiposcliente WHERE UPPER(TRIM(descripcion)) = 'TRONKAL') THEN 0 ELSE 1 END AS tronkal
                 FROM cliente c
                 LEFT JOIN comunidad com ON com.id = c.id_comunidad
                 LEFT JOIN plan_servicio p
                        ON p.id = c.plan_id
                        OR (c.plan_id IS NULL AND p.tarifa = c.cantidad AND p.activo = 1)
                 WHERE c.estatus = 1
                 ORDER BY estado, com.descripcion, c.nombre", Nothing)
        End Using
    End Function

    Private Function ExisteColumna(conn As MySql.Data.MySqlClient.MySqlConnection,
                                   tabla As String, columna As String) As Boolean
        ' DATABASE() limits the check to the schema this connection uses.
        Return EscalarEntero(conn,
            "SELECT COUNT(*) FROM information_schema.COLUMNS
             WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @tabla AND COLUMN_NAME = @columna",
            Parametros("@tabla", tabla, "@columna", columna), 0) > 0
    End Function

End Module
