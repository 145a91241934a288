Imports MySql.Data.MySqlClient

''' <summary>
''' Catálogo de equipos: qué <b>modelos</b> hay (MikroTik, Ubiquiti...), cada uno
''' con su tipo y su banda, para que el técnico escoja de una lista y no escriba
''' texto libre que sale distinto cada vez ("LiteBeam M5", "LITEBEAM5",
''' "LIDEBEAM M5"...).
''' <para/>
''' Las tablas <c>equipo_marca</c> y <c>equipo_modelo</c> se crean aquí mismo,
''' sin tocar SQL Maestro: el mismo patrón del resto del sistema. La idea es sacar
''' de ser texto el <c>modelo</c> y la <c>marca</c> de <c>comunidad_dispositivo</c>
''' y guardarlos <b>con id</b>, manteniendo el texto al lado como caché para pintar
''' sin un JOIN. Si el catálogo se borrara, el texto sigue ahí como respaldo.
''' </summary>
Public Module CatalogoEquipos

    ''' <summary>
    ''' Rol de los equipos del cliente. Es el <b>mismo valor</b> que usa la pestaña
    ''' CPE del módulo de clientes, así un equipo capturado ahí aparece acá y al
    ''' revés, sin doble captura.
    ''' </summary>
    Public Const RolCpeCliente As String = "cpe_cliente"

    ''' <summary>
    ''' This flag is module-level, so it is shared by the whole process and not tied to a
    ''' connection. It is set only after every step succeeds, so a failure part way through
    ''' repeats all of Asegurar on the next call. Every step is idempotent (IF NOT EXISTS,
    ''' column check, INSERT IGNORE).
    ''' </summary>
    Private _verificado As Boolean = False

    ''' <summary>
    ''' Las columnas que el catálogo le agrega a <c>comunidad_dispositivo</c> sin
    ''' ensuciar SQL Maestro: que un equipo pueda saberse <b>de un cliente</b>,
    ''' guardar su marca y modelo por id, y conocer su MAC y su versión.
    ''' </summary>
    Private ReadOnly ColumnasDispositivo As (Nombre As String, Definicion As String)() =
    {
        ("marca_id", "int DEFAULT NULL COMMENT 'Marca del equipo (equipo_marca)'"),
        ("modelo_id", "int DEFAULT NULL COMMENT 'Modelo del equipo (equipo_modelo)'"),
        ("marca", "varchar(30) DEFAULT NULL COMMENT 'Marca en texto, deducida de la MAC (OUI) cuando el equipo no anuncia modelo'"),
        ("mac", "varchar(20) DEFAULT NULL COMMENT 'MAC del equipo'"),
        ("firmware", "varchar(30) DEFAULT NULL COMMENT 'Version reportada por el equipo'"),
        ("cliente_id", "int DEFAULT NULL COMMENT 'Cliente dueño del equipo, cuando es su CPE'"),
        ("visto_router", "tinyint(1) NOT NULL DEFAULT '0' COMMENT 'Si el router lo reporto en el ultimo inventario'"),
        ("fecha_inventario", "datetime DEFAULT NULL COMMENT 'Ultima vez que se le vio en la red'")
    }

    ''' <summary>
    ''' Crea el catálogo y siembra los modelos más comunes. Se llama antes de tocar
    ''' cualquier dato, una sola vez por sesión.
    ''' </summary>
    Public Sub Asegurar(conn As MySqlConnection)
        ' In read-only mode nothing is created or seeded, and the flag stays False, so every
        ' call returns here.
        If variables.SoloConsulta OrElse _verificado Then Return

        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `equipo_marca` (
                `id` int NOT NULL AUTO_INCREMENT,
                `nombre` varchar(40) NOT NULL,
                `activo` tinyint(1) NOT NULL DEFAULT '1',
                PRIMARY KEY (`id`),
                UNIQUE KEY `uq_equipo_marca` (`nombre`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)

        ' Model names are unique per brand, not globally, and the INSERT IGNOREs in this
        ' module rely on this key to skip repeats.
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `equipo_modelo` (
                `id` int NOT NULL AUTO_INCREMENT,
                `marca_id` int NOT NULL,
                `nombre` varchar(60) NOT NULL,
                `tipo` enum('sectorial','cpe','router','switch','otro') NOT NULL DEFAULT 'cpe',
                `banda` varchar(10) DEFAULT NULL,
                `activo` tinyint(1) NOT NULL DEFAULT '1',
                PRIMARY KEY (`id`),
                UNIQUE KEY `uq_equipo_modelo` (`marca_id`, `nombre`),
                KEY `idx_equipo_modelo_marca` (`marca_id`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)

        ' Columns are checked one at a time, so a table missing only some of them gets just
        ' those. Names and definitions are interpolated into the DDL and come only from
        ' ColumnasDispositivo.
        For Each col In ColumnasDispositivo
            If Not ExisteColumna(conn, "comunidad_dispositivo", col.Nombre) Then
                Datos.Ejecutar(conn, $"ALTER TABLE `comunidad_dispositivo` ADD COLUMN `{col.Nombre}` {col.Definicion}", Nothing)
            End If
        Next

        Sembrar(conn)
        ' This is set last, so an exception in any earlier step leaves it False.
        _verificado = True
    End Sub

    ''' <summary>
    ''' Modelos que se usan en el día a día, para que el técnico no parta de cero.
    ''' Lista inicial, no cerrada: el técnico puede registrar el suyo.
    ''' </summary>
    Private Sub Sembrar(conn As MySqlConnection)
        ' (marca, modelo, tipo, banda).
        Dim modelos As (Marca As String, Modelo As String, Tipo As String, Banda As String)() =
        {
            ("MikroTik", "RB922UAGS-5HPacD", "router", "5GHz"),
            ("MikroTik", "RB2011UiAS-2HnD", "router", "2.4GHz"),
            ("MikroTik", "RBDisc-5nD", "cpe", "5GHz"),
            ("MikroTik", "RBDiscG-5acD", "cpe", "5GHz"),
            ("MikroTik", "RBDynaDishG-5HacDr3", "cpe", ""),
            ("MikroTik", "RBSXTsq5nD", "cpe", "5GHz"),
            ("MikroTik", "RB SXT 5nD r2", "cpe", "5GHz"),
            ("Ubiquiti", "Rocket M2", "sectorial", "2.4GHz"),
            ("Ubiquiti", "Rocket M5", "sectorial", "5GHz"),
            ("Ubiquiti", "PowerBeam M5 300", "cpe", "5GHz"),
            ("Ubiquiti", "PowerBeam M5 400", "cpe", "5GHz"),
            ("Ubiquiti", "LiteBeam M5", "cpe", "5GHz"),
            ("Ubiquiti", "NanoStation loco M5", "cpe", "5GHz"),
            ("Ubiquiti", "NanoStation M5", "cpe", "5GHz"),
            ("Ubiquiti", "NanoStation M2", "cpe", "2.4GHz"),
            ("Ubiquiti", "NanoBeam M5 16", "cpe", "5GHz"),
            ("Ubiquiti", "AirGrid M5 HP", "cpe", "5GHz")
        }

        ' Brands must exist before models, because each model insert selects its marca_id by
        ' brand name. If the brand is missing, the INSERT…SELECT adds zero rows without
        ' raising an error.
        For Each marca In {"MikroTik", "Ubiquiti"}
            Datos.Ejecutar(conn, "INSERT IGNORE INTO equipo_marca (nombre, activo) VALUES (@nombre, 1)",
                           Datos.Parametros("@nombre", marca))
        Next

        ' An empty band is stored as NULL (for example "RBDynaDishG-5HacDr3"), which is why
        ' readers wrap banda in COALESCE(banda,'').
        For Each [mod] In modelos
            Datos.Ejecutar(conn, "INSERT IGNORE INTO equipo_modelo (marca_id, nombre, tipo, banda, activo)
                 SELECT id, @modelo, @tipo, @banda, 1 FROM equipo_marca WHERE nombre = @marca",
                           Datos.Parametros("@modelo", [mod].Modelo, "@tipo", [mod].Tipo,
                                            "@banda", If([mod].Banda = "", Nothing, [mod].Banda),
                                            "@marca", [mod].Marca))
        Next
    End Sub

    ''' <summary>
    ''' Convierte un modelo escrito a un id del catálogo, creándolo si hace falta.
    ''' Sirve para los equipos que llegan por importación, por el router o por la
    ''' captura rápida: se les asigna el id sin pedirle nada al técnico a cambio.
    ''' Si el modelo no está en el catálogo se registra como CPE, con la marca y la
    ''' banda deducidas del nombre: un RB922 cae como MikroTik y un LiteBeam como
    ''' Ubiquiti.
    ''' </summary>
    ''' <returns>El id de <c>equipo_modelo</c>, o 0 si no hay modelo.</returns>
    Public Function ResolverPorPlataforma(conn As MySqlConnection, plataforma As String) As Integer
        ' A null name becomes empty. An empty name, or the bare brand word (matched
        ' case-insensitively), returns 0 before any query runs, so the catalogue is not
        ' touched.
        Dim modelo As String = If(plataforma, String.Empty).Trim()
        If modelo = String.Empty OrElse modelo.Equals("MikroTik", StringComparison.OrdinalIgnoreCase) Then Return 0

        Asegurar(conn)

        ' El mismo modelo puede traer guion, espacios o mayúsculas; se busca sin ellos.
        Dim existente As Integer = Datos.EscalarEntero(conn,
            "SELECT id FROM equipo_modelo
              WHERE REPLACE(REPLACE(UPPER(nombre),'-',''),' ','') = REPLACE(REPLACE(UPPER(@modelo),'-',''),' ','')
              ORDER BY id LIMIT 1",
            Datos.Parametros("@modelo", modelo), 0)
        ' A match is returned whatever its brand or activo flag, so an inactive model is still
        ' reused. When several names normalise to the same key, the lowest id wins. Only
        ' hyphens and spaces are ignored, so "LiteBeam M5", "LITEBEAM-M5" and "litebeam m5"
        ' all compare as LITEBEAMM5.
        If existente > 0 Then Return existente

        ' The brand is deduced only for names not in the catalogue. New models are always
        ' stored as 'cpe', even when the name suggests a router. An unknown brand inserts the
        ' literal "Otra" as a brand row.
        Dim marca As String = DeducirMarca(modelo)
        Datos.Ejecutar(conn, "INSERT IGNORE INTO equipo_marca (nombre, activo) VALUES (@marca, 1)",
                       Datos.Parametros("@marca", marca))
        ' INSERT IGNORE with UNIQUE(marca_id, nombre): if that pair already exists, nothing is
        ' inserted. An empty deduced band is stored as NULL.
        Datos.Ejecutar(conn, "INSERT IGNORE INTO equipo_modelo (marca_id, nombre, tipo, banda, activo)
             SELECT id, @modelo, 'cpe', @banda, 1 FROM equipo_marca WHERE nombre = @marca",
                       Datos.Parametros("@modelo", modelo, "@banda", If(DeducirBanda(modelo) = "", Nothing, DeducirBanda(modelo)),
                                        "@marca", marca))
        ' This lookup is by exact name across all brands and has no ORDER BY. When no row
        ' matches, it returns 0.
        Return Datos.EscalarEntero(conn, "SELECT id FROM equipo_modelo WHERE nombre = @modelo",
                                   Datos.Parametros("@modelo", modelo), 0)
    End Function

    ''' <summary>
    ''' Deduce la marca a partir del nombre del modelo: lo que empieza con
    ''' <c>RB</c> o menciona MikroTik o RouterBoard es MikroTik; las líneas
    ''' conocidas de Ubiquiti (LiteBeam, NanoStation, Rocket...) son Ubiquiti; lo
    ''' demás queda como "Otra".
    ''' </summary>
    Public Function DeducirMarca(modelo As String) As String
        Dim m As String = If(modelo, String.Empty).Trim().ToUpperInvariant()
        If m = String.Empty Then Return "Otra"

        ' The RB prefix is tested before the other brand's product lines, so any uppercased
        ' name starting with RB goes to the first brand, whatever else it contains.
        If m.StartsWith("RB") OrElse m.Contains("MIKROTIK") OrElse m.Contains("ROUTERBOARD") Then
            Return "MikroTik"
        End If

        ' Nombres de las líneas de Ubiquiti.
        For Each pista In {"LITEBEAM", "POWERBEAM", "NANOBEAM", "NANOSTATION", "AIRGRID", "ROCKET", "LITEAP", "LOCO", "BULLET"}
            ' Any single substring hit is enough, so the order of the hints does not change
            ' the result. For example, "NanoStation loco M5" contains both NANOSTATION and
            ' LOCO.
            If m.Contains(pista) Then Return "Ubiquiti"
        Next

        Return "Otra"
    End Function

    ''' <summary>
    ''' La banda casi siempre viene en el nombre del modelo; si no se reconoce, se
    ''' devuelve vacía.
    ''' </summary>
    Public Function DeducirBanda(modelo As String) As String
        Dim m As String = If(modelo, String.Empty).Trim().ToUpperInvariant()
        If m = String.Empty Then Return ""
        ' The 2.4 GHz markers are checked before the 5 GHz ones, so a name containing both
        ' gets 2.4GHz. For example, "RB2011UiAS-2HnD" becomes RB2011UIAS-2HND, matches "2HND"
        ' and gives 2.4GHz, while "RBDisc-5nD" matches "5N" and gives 5GHz. All matches are
        ' plain substrings.
        If m.Contains("M2") OrElse m.Contains("2ND") OrElse m.Contains("-2N") OrElse m.Contains("2HND") Then Return "2.4GHz"
        If m.Contains("M5") OrElse m.Contains("5N") OrElse m.Contains("5AC") OrElse m.Contains("5HP") Then Return "5GHz"
        Return ""
    End Function

    ''' <summary>
    ''' Le pone marca y modelo, por id, a los equipos del sistema que se reportan
    ''' por el router. El texto que manda el router (<see cref="VecinoRed.Modelo"/>)
    ''' se convierte a id en el momento. Devuelve cuántos se identificaron.
    ''' </summary>
    Public Function DescubrirDesdeRouter(servicio As MikrotikServicio, conn As MySqlConnection) As Integer
        Asegurar(conn)

        ' Solo interesan los equipos del sistema, identificados por IP.
        Dim deAqui As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim conModelo As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each reg As DataRow In Datos.Consultar(conn,
            "SELECT id, ip, modelo_id FROM comunidad_dispositivo WHERE ip IS NOT NULL AND ip <> ''", Nothing).Rows
            Dim ip As String = Convert.ToString(reg("ip")).Trim()
            ' Without an ORDER BY, which row wins when several share an IP depends on the
            ' order the database returns them. Only that row is updated later. Keys are
            ' trimmed IPs compared case-insensitively.
            If Not deAqui.ContainsKey(ip) Then
                deAqui(ip) = Convert.ToInt32(reg("id"))
                ' Con modelo. Uno ya capturado gana sobre el que manda el router.
                If Not reg.IsNull("modelo_id") Then conModelo.Add(ip)
            End If
        Next
        ' With no system device that has an IP, the router is never queried and the result is
        ' 0.
        If deAqui.Count = 0 Then Return 0

        Dim identificados As Integer = 0
        ' A single timestamp for the whole pass, so every device seen in this run shares the
        ' same fecha_inventario.
        Dim ahora As Date = Date.Now

        For Each vec As VecinoRed In servicio.ObtenerVecinos()
            ' Router neighbours with no matching row are ignored; this method never creates
            ' rows.
            If Not deAqui.ContainsKey(vec.Ip) Then Continue For

            ' No se pisa el modelo de quien ya trae uno capturado; la MAC y la
            ' versión sí, ésas los pone el router.
            Dim modeloId As Integer = 0
            ' A device that already has a model is never reassigned one, but it still gets its
            ' MAC, firmware and inventory time below.
            If Not conModelo.Contains(vec.Ip) Then
                modeloId = ResolverPorPlataforma(conn, vec.Modelo)
                ' Only newly resolved models are counted. A device that was updated but
                ' already had a model, or whose model text was empty, does not count.
                If modeloId > 0 Then identificados += 1
            End If
            ' A model id of 0 leaves modelo_id, marca_id and the cached modelo text untouched.
            ' NULLIF turns a blank MAC or firmware into NULL so COALESCE keeps the stored
            ' value, and an empty report never erases one. This method only ever sets
            ' visto_router to 1; nothing here sets it back to 0 for devices the router no
            ' longer reports.
            Datos.Ejecutar(conn, "UPDATE comunidad_dispositivo
                    SET mac = COALESCE(NULLIF(@mac,''), mac),
                        firmware = COALESCE(NULLIF(@firmware,''), firmware),
                        modelo_id = IF(@modelo = 0, modelo_id, @modelo),
                        marca_id = IF(@modelo = 0, marca_id, (SELECT marca_id FROM equipo_modelo WHERE id = @modelo)),
                        modelo = IF(@modelo = 0, modelo, (SELECT nombre FROM equipo_modelo WHERE id = @modelo)),
                        visto_router = 1, fecha_inventario = @fecha
                  WHERE id = @id",
                           Datos.Parametros("@mac", MikrotikServicio.NormalizarMac(vec.Mac),
                                            "@firmware", vec.Version,
                                            "@modelo", modeloId, "@fecha", ahora,
                                            "@id", deAqui(vec.Ip)))
        Next

        Return identificados
    End Function

    ''' <summary>Marcas disponibles, con una opción al inicio para "sin capturar".</summary>
    Public Function MarcasParaCombo(conn As MySqlConnection, Optional marcaActual As Integer = 0) As DataTable
        Asegurar(conn)

        ' Se incluye la inactiva si el equipo ya la usa: nadie le quita la marca
        ' a un modelo por desactivarla después.
        Dim tabla As DataTable = Datos.Consultar(conn,
            "SELECT id, nombre FROM equipo_marca WHERE activo = 1 OR id = @actual ORDER BY nombre",
            Datos.Parametros("@actual", marcaActual))

        ' The placeholder id 0 matches the convention used elsewhere, where an id of 0 or less
        ' means "none" and is stored as NULL.
        Dim fila As DataRow = tabla.NewRow()
        fila("id") = 0
        fila("nombre") = "(sin capturar)"
        tabla.Rows.InsertAt(fila, 0)
        ' Marks the placeholder as unchanged, so the table reports no pending changes.
        tabla.AcceptChanges()
        Return tabla
    End Function

    ''' <summary>Modelos de una marca, listos para un ComboBox con etiqueta lista.</summary>
    Public Function ModelosParaCombo(conn As MySqlConnection, marcaId As Integer, Optional modeloActual As Integer = 0) As DataTable
        Asegurar(conn)

        Dim tabla As DataTable = Datos.Consultar(conn,
            "SELECT id, nombre, tipo, COALESCE(banda,'') AS banda
               FROM equipo_modelo
              WHERE marca_id = @marca AND (activo = 1 OR id = @actual)
              ORDER BY nombre",
            Datos.Parametros("@marca", marcaId, "@actual", modeloActual))

        ' La etiqueta la arma EquipoModelo, para que se vea igual donde se escoja y
        ' donde se liste.
        tabla.Columns.Add("etiqueta", GetType(String))
        ' Tipo is not passed to EquipoModelo, so the label is built from id, name and band
        ' only.
        For Each reg As DataRow In tabla.Rows
            Dim m As New EquipoModelo With {
                .Id = Convert.ToInt32(reg("id")),
                .Nombre = Convert.ToString(reg("nombre")),
                .Banda = Convert.ToString(reg("banda"))}
            reg("etiqueta") = m.Etiqueta
        Next

        ' Every column is filled so that binding does not meet a DBNull. 'otro' is a valid
        ' tipo value, and the empty banda matches the COALESCE in the query.
        Dim fila As DataRow = tabla.NewRow()
        fila("id") = 0
        fila("nombre") = "(sin capturar)"
        fila("tipo") = "otro"
        fila("banda") = ""
        fila("etiqueta") = "(sin capturar)"
        tabla.Rows.InsertAt(fila, 0)
        tabla.AcceptChanges()
        Return tabla
    End Function

    ''' <summary>La marca de un modelo, sin obligar a que el técnico la escoja también.</summary>
    Public Function MarcaDelModelo(conn As MySqlConnection, modeloId As Integer) As Integer
        ' Non-positive ids return 0 without running Asegurar.
        If modeloId <= 0 Then Return 0

        Asegurar(conn)
        ' An unknown id returns the default 0.
        Return Datos.EscalarEntero(conn, "SELECT marca_id FROM equipo_modelo WHERE id = @id",
                                   Datos.Parametros("@id", modeloId), 0)
    End Function

    ''' <summary>
    ''' Los equipos que el cliente tiene instalados, para mostrarlos bajo su nombre.
    ''' Un cliente puede tener más de uno; la IP de su servicio, si se pasa, marca
    ''' cuál está "dando" el internet.
    ''' </summary>
    Public Function EquiposDeCliente(conn As MySqlConnection, clienteId As Integer, Optional ipDelServicio As String = "") As List(Of EquipoCliente)
        Dim lista As New List(Of EquipoCliente)
        ' A non-positive client returns an empty list, never Nothing, and runs no query.
        If clienteId <= 0 Then Return lista

        Asegurar(conn)
        ' aparato prefers the catalogue name over the cached text. For example, "Ubiquiti"
        ' plus "LiteBeam M5" becomes "Ubiquiti LiteBeam M5", and a row with no brand and
        ' cached text "RB SXT" becomes "RB SXT" after TRIM.
        Dim tabla As DataTable = Datos.Consultar(conn,
            "SELECT d.id, d.comunidad_id, COALESCE(d.marca_id,0) AS marca_id, COALESCE(d.modelo_id,0) AS modelo_id,
                    COALESCE(d.mac,'') AS mac, COALESCE(d.ip,'') AS ip, COALESCE(d.firmware,'') AS firmware,
                    COALESCE(d.nombre,'') AS nombre, d.orden,
                    TRIM(CONCAT(COALESCE(mk.nombre,''), ' ', COALESCE(mo.nombre, COALESCE(d.modelo,'')))) AS aparato
               FROM comunidad_dispositivo d
               LEFT JOIN equipo_marca mk ON mk.id = d.marca_id
               LEFT JOIN equipo_modelo mo ON mo.id = d.modelo_id
              WHERE d.cliente_id = @cliente AND d.rol = @rol
              ORDER BY d.orden, d.id",
            Datos.Parametros("@cliente", clienteId, "@rol", RolCpeCliente))

        ' A blank service IP never marks any device as the one giving service.
        Dim servicio As String = If(ipDelServicio, String.Empty).Trim()
        For Each reg As DataRow In tabla.Rows
            Dim ip As String = Convert.ToString(reg("ip")).Trim()
            lista.Add(New EquipoCliente With {
                .Id = Convert.ToInt32(reg("id")),
                .ComunidadId = Convert.ToInt32(reg("comunidad_id")),
                .MarcaId = Convert.ToInt32(reg("marca_id")),
                .ModeloId = Convert.ToInt32(reg("modelo_id")),
                .Mac = Convert.ToString(reg("mac")),
                .Ip = ip,
                .Firmware = Convert.ToString(reg("firmware")),
                .Nombre = Convert.ToString(reg("nombre")),
                .Aparato = Convert.ToString(reg("aparato")),
                .Orden = Convert.ToInt32(reg("orden")),
                .DaElServicio = servicio <> String.Empty AndAlso servicio.Equals(ip, StringComparison.OrdinalIgnoreCase)})
        Next

        Return lista
    End Function

    ''' <summary>
    ''' Guarda un AP o CPE del cliente desde su pestaña Antena, siempre uno a la vez.
    ''' <para/>
    ''' <paramref name="id"/> en cero es uno nuevo. Con id la fila se corrige; si
    ''' cambió la IP el <c>ON DUPLICATE</c> cubriría otra fila y perdería el rol, así
    ''' que al editar se actualiza por id y nada más.
    ''' </summary>
    ''' <returns>Id de la fila, para que el modal la reabra.</returns>
    Public Function GuardarAparatoDeCliente(conn As MySqlConnection, id As Integer, clienteId As Integer,
                                            comunidadId As Integer, nombre As String, ip As String,
                                            mac As String, marcaId As Integer, modeloId As Integer,
                                            orden As Integer) As Integer
        Asegurar(conn)

        Dim ipLimpia As String = If(ip, String.Empty).Trim()
        ' An id of zero or less gives empty text, which is stored as NULL below.
        Dim textoModelo As String = TextoDelModelo(conn, modeloId)

        ' Ids of 0 are stored as NULL, never 0. In VB a Nothing MAC compares equal to
        ' String.Empty, so a null MAC also becomes NULL. The name is cut to 60 characters
        ' after trimming.
        Dim p As Dictionary(Of String, Object) = Datos.Parametros(
            "@comunidad", comunidadId,
            "@nombre", Recortar(If(nombre, String.Empty).Trim(), 60),
            "@ip", ipLimpia,
            "@mac", If(mac = String.Empty, Nothing, mac),
            "@marca", If(marcaId > 0, CType(marcaId, Object), Nothing),
            "@modelo", If(modeloId > 0, CType(modeloId, Object), Nothing),
            "@modeloTexto", If(textoModelo = String.Empty, Nothing, textoModelo),
            "@cliente", clienteId,
            "@rol", RolCpeCliente,
            "@orden", orden)

        ' Editing updates only by id. rol and cliente_id are not in this SET, so the row keeps
        ' them.
        If id > 0 Then
            p("@id") = id
            Datos.Ejecutar(conn, "UPDATE comunidad_dispositivo
                    SET comunidad_id = @comunidad, nombre = @nombre, ip = @ip, mac = @mac,
                        marca_id = @marca, modelo_id = @modelo, modelo = @modeloTexto,
                        orden = @orden, activo = 1
                  WHERE id = @id", p)
            Return id
        End If

        ' Nuevo: crear, o reutilizar si ese AP o ese CPE ya existía en la comunidad
        ' con la misma IP.
        Datos.Ejecutar(conn, "INSERT INTO comunidad_dispositivo
                (comunidad_id, rol, nombre, ip, mac, marca_id, modelo_id, modelo, cliente_id, orden, activo, en_trazo)
             VALUES
                (@comunidad, @rol, @nombre, @ip, @mac, @marca, @modelo, @modeloTexto, @cliente, @orden, 1, 0)
             ON DUPLICATE KEY UPDATE
                rol = VALUES(rol), nombre = VALUES(nombre), mac = VALUES(mac),
                marca_id = VALUES(marca_id), modelo_id = VALUES(modelo_id), modelo = VALUES(modelo),
                cliente_id = VALUES(cliente_id), orden = VALUES(orden), activo = 1, en_trazo = 0", p)

        ' The INSERT does not return the id, so the row is read back by (comunidad, trimmed
        ' IP), the same values written above. It returns 0 if no row matches.
        Return Datos.EscalarEntero(conn, "SELECT id FROM comunidad_dispositivo WHERE comunidad_id = @comunidad AND ip = @ip",
                                   Datos.Parametros("@comunidad", comunidadId, "@ip", ipLimpia), 0)
    End Function

    ''' <summary>Quita un aparato de la instalación del cliente, sin tocar los demás.</summary>
    Public Sub EliminarAparatoDeCliente(conn As MySqlConnection, id As Integer, clienteId As Integer)
        ' Nothing runs for non-positive ids.
        If id <= 0 OrElse clienteId <= 0 Then Return
        Asegurar(conn)

        ' Por id y cliente, para que un mal clic nunca borre el equipo de otro.
        Datos.Ejecutar(conn, "DELETE FROM comunidad_dispositivo WHERE id = @id AND cliente_id = @cliente AND rol = @rol",
                       Datos.Parametros("@id", id, "@cliente", clienteId, "@rol", RolCpeCliente))
    End Sub

    ''' <summary>
    ''' Devuelve el primer equipo registrado del cliente, o Nothing si no tiene aún.
    ''' Es lo que pinta la pestaña Antena del módulo de clientes.
    ''' </summary>
    Public Function EquipoDeCliente(conn As MySqlConnection, clienteId As Integer) As EquipoCliente
        If clienteId <= 0 Then Return Nothing

        Asegurar(conn)

        Dim tabla As DataTable = Datos.Consultar(conn,
            "SELECT id, comunidad_id, COALESCE(marca_id,0) AS marca_id, COALESCE(modelo_id,0) AS modelo_id,
                    COALESCE(mac,'') AS mac, COALESCE(ip,'') AS ip, COALESCE(firmware,'') AS firmware
               FROM comunidad_dispositivo
              WHERE cliente_id = @cliente AND rol = @rol
              ORDER BY id LIMIT 1",
            Datos.Parametros("@cliente", clienteId, "@rol", RolCpeCliente))
        If tabla.Rows.Count = 0 Then Return Nothing

        ' This is the lowest id, while EquiposDeCliente orders by orden first, so this can
        ' differ from the first item in that list. Nombre, Aparato and Orden are left unset
        ' here.
        Dim reg As DataRow = tabla.Rows(0)
        Return New EquipoCliente With {
            .Id = Convert.ToInt32(reg("id")),
            .ComunidadId = Convert.ToInt32(reg("comunidad_id")),
            .MarcaId = Convert.ToInt32(reg("marca_id")),
            .ModeloId = Convert.ToInt32(reg("modelo_id")),
            .Mac = Convert.ToString(reg("mac")),
            .Ip = Convert.ToString(reg("ip")),
            .Firmware = Convert.ToString(reg("firmware"))}
    End Function

    ''' <summary>
    ''' Guarda el equipo que el cliente cuelga de su comunidad. Si ya tenía uno, lo
    ''' actualiza sin crear duplicado; la IP nueva queda en <c>comunidad_dispositivo</c>
    ''' con el rol <c>cpe_cliente</c>, así la pestaña CPE del cliente lo reconoce
    ''' después. Se actualiza la marca y el modelo, y la comunidad si la cambiaron.
    ''' </summary>
    ''' <returns>Un aviso corto para que Clientes diga qué pasó.</returns>
    Public Function GuardarEquipoDeCliente(conn As MySqlConnection, clienteId As Integer, comunidadId As Integer,
                                           nombreCliente As String, ip As String, mac As String,
                                           marcaId As Integer, modeloId As Integer) As String
        Asegurar(conn)

        Dim ipLimpia As String = If(ip, String.Empty).Trim()
        ' An empty IP saves nothing. The empty return tells the caller that nothing happened.
        If ipLimpia = String.Empty Then Return String.Empty

        ' Se ubica el equipo que se está guardando: por IP, por MAC o, si el
        ' cliente tiene uno solo, ese.
        Dim existente As EquipoCliente = AparatoQueSeEstaGuardando(conn, clienteId, ipLimpia, mac)

        ' El nombre lo pone el sistema: "CPE <cliente>". Si ya tenía uno se
        ' conserva, lo editó el técnico a mano y eso no se pisa.
        Dim nombre As String = Recortar($"CPE {nombreCliente}".Trim(), 60)
        ' A stored non-empty name always wins over the generated one. With an empty
        ' nombreCliente the generated name is just "CPE".
        If existente IsNot Nothing AndAlso existente.Nombre <> String.Empty Then nombre = existente.Nombre

        Dim textoModelo As String = TextoDelModelo(conn, modeloId)

        Dim p As Dictionary(Of String, Object) = Datos.Parametros(
            "@comunidad", comunidadId,
            "@nombre", nombre,
            "@ip", ipLimpia,
            "@mac", If(mac = String.Empty, Nothing, mac),
            "@marca", If(marcaId > 0, CType(marcaId, Object), Nothing),
            "@modelo", If(modeloId > 0, CType(modeloId, Object), Nothing),
            "@modeloTexto", If(textoModelo = String.Empty, Nothing, textoModelo),
            "@cliente", clienteId,
            "@rol", RolCpeCliente)

        ' This update does not change orden, rol or cliente_id. With the single-device
        ' fallback it may also move that device to a new IP.
        If existente IsNot Nothing Then
            p("@id") = existente.Id
            Datos.Ejecutar(conn, "UPDATE comunidad_dispositivo
                    SET comunidad_id = @comunidad, nombre = @nombre, ip = @ip, mac = @mac,
                        marca_id = @marca, modelo_id = @modelo, modelo = @modeloTexto, activo = 1
                  WHERE id = @id", p)
            Return "Se actualizó el equipo del cliente en el inventario."
        End If

        ' La IP puede existir ya en la comunidad sin dueño y UNIQUE(comunidad_id, ip)
        ' impide repetirla. Se reutiliza el renglón y ahí mismo se ata al cliente.
        Datos.Ejecutar(conn, "INSERT INTO comunidad_dispositivo
                (comunidad_id, rol, nombre, ip, mac, marca_id, modelo_id, modelo, cliente_id, orden, activo, en_trazo)
             VALUES
                (@comunidad, @rol, @nombre, @ip, @mac, @marca, @modelo, @modeloTexto, @cliente, 99, 1, 0)
             ON DUPLICATE KEY UPDATE
                rol = VALUES(rol), nombre = VALUES(nombre), mac = VALUES(mac),
                marca_id = VALUES(marca_id), modelo_id = VALUES(modelo_id), modelo = VALUES(modelo),
                cliente_id = VALUES(cliente_id), activo = 1, en_trazo = 0", p)
        Return "Se registró el equipo del cliente en el inventario."
    End Function

    ''' <summary>
    ''' Ubica al equipo del cliente que se está guardando: por su IP, si no por su
    ''' MAC, y si el cliente tiene uno solo, ese.
    ''' </summary>
    Private Function AparatoQueSeEstaGuardando(conn As MySqlConnection, clienteId As Integer, ip As String, mac As String) As EquipoCliente
        Dim delCliente As List(Of EquipoCliente) = EquiposDeCliente(conn, clienteId, "")
        If delCliente.Count = 0 Then Return Nothing

        ' Rows with an empty stored IP or MAC never match. Both comparisons are
        ' case-insensitive but otherwise exact, so a MAC written with different separators
        ' does not match.
        Dim porIp As EquipoCliente = delCliente.FirstOrDefault(Function(e) e.Ip <> String.Empty AndAlso e.Ip.Equals(ip, StringComparison.OrdinalIgnoreCase))
        If porIp IsNot Nothing Then Return porIp

        If mac <> String.Empty Then
            Dim porMac As EquipoCliente = delCliente.FirstOrDefault(Function(e) e.Mac <> String.Empty AndAlso e.Mac.Equals(mac, StringComparison.OrdinalIgnoreCase))
            If porMac IsNot Nothing Then Return porMac
        End If

        ' A client with exactly one device always has that device updated, even when both IP
        ' and MAC differ. With two or more devices and no match, a new row is created.
        Return If(delCliente.Count = 1, delCliente(0), Nothing)
    End Function

    ''' <summary>El nombre del modelo por su id, para guardarlo también como texto.</summary>
    Private Function TextoDelModelo(conn As MySqlConnection, modeloId As Integer) As String
        If modeloId <= 0 Then Return String.Empty
        Return Convert.ToString(Datos.Escalar(conn, "SELECT nombre FROM equipo_modelo WHERE id = @id",
                                              Datos.Parametros("@id", modeloId)))
    End Function

    ''' <summary>
    ''' Actualiza un equipo que ya está dado de alta, para corregirle el nombre, la
    ''' marca o el modelo. Se identifica por su id, que se conoce porque se editó
    ''' sobre la fila del DataGridView.
    ''' </summary>
    Public Sub GuardarEquipoDelSistema(conn As MySqlConnection, id As Integer, nombre As String,
                                       mac As String, firmware As String, marcaId As Integer,
                                       modeloId As Integer, activo As Boolean,
                                       Optional comunidadId As Integer = 0, Optional rol As String = "",
                                       Optional ip As String = "")
        ' marca_id and modelo_id are always overwritten, with NULL when 0. The cached modelo
        ' text keeps its old value when the id is NULL or unknown. Unlike the router path, an
        ' empty MAC or firmware here clears the stored value. Zero community, empty rol and
        ' empty IP keep the current values.
        Asegurar(conn)

        ' El texto del modelo se toma del catálogo por su id. La comunidad, el rol y
        ' la IP solo cambian si vienen con valor.
        Datos.Ejecutar(conn, "UPDATE comunidad_dispositivo
                SET nombre = @nombre, mac = @mac, firmware = @firmware,
                    marca_id = @marca, modelo_id = @modelo,
                    modelo = COALESCE((SELECT nombre FROM equipo_modelo WHERE id = @modelo), modelo),
                    activo = @activo,
                    comunidad_id = IF(@comunidad > 0, @comunidad, comunidad_id),
                    rol = IF(@rol = '', rol, @rol),
                    ip = IF(@ip = '', ip, @ip)
              WHERE id = @id",
                       Datos.Parametros("@nombre", Recortar(nombre, 60),
                                        "@mac", If(mac = String.Empty, Nothing, mac),
                                        "@firmware", If(firmware = String.Empty, Nothing, firmware),
                                        "@marca", If(marcaId > 0, CType(marcaId, Object), Nothing),
                                        "@modelo", If(modeloId > 0, CType(modeloId, Object), Nothing),
                                        "@activo", If(activo, 1, 0),
                                        "@comunidad", comunidadId, "@rol", rol, "@ip", ip,
                                        "@id", id))
    End Sub

    ''' <summary>
    ''' Crea un equipo del sistema desde la pantalla de enlaces, con los datos ya
    ''' conocidos: MAC, firmware y marca/modelo, en una comunidad y rol escogidos.
    ''' Deja el orden en el siguiente lugar libre de la comunidad para no chocar con
    ''' los demás equipos del mapa. Marcado como <c>auditoria = enlace</c>.
    ''' </summary>
    ''' <returns>El id de la fila, para reabrirla en el trazo.</returns>
    Public Function CrearEquipoDelSistema(conn As MySqlConnection, comunidadId As Integer, rol As String,
                                          nombre As String, ip As String, mac As String,
                                          firmware As String, marcaId As Integer, modeloId As Integer) As Integer
        Asegurar(conn)

        ' The next free order is max + 1; an empty community starts at 1. For example, orders
        ' 1, 2 and 5 give 6.
        Dim nuevoOrden As Integer = Datos.EscalarEntero(conn,
            "SELECT COALESCE(MAX(orden), 0) + 1 FROM comunidad_dispositivo WHERE comunidad_id = @comunidad",
            Datos.Parametros("@comunidad", comunidadId), 0)

        ' Unlike the client paths, this row starts with en_trazo = 1. With no model, the
        ' cached text is '' rather than NULL.
        Datos.Ejecutar(conn, "INSERT INTO comunidad_dispositivo
                 (comunidad_id, rol, nombre, ip, orden, activo, en_trazo, mac, firmware,
                  marca_id, modelo_id, modelo, auditoria)
             VALUES
                 (@comunidad, @rol, @nombre, @ip, @orden, 1, 1, @mac, @firmware,
                  @marca, @modelo, COALESCE((SELECT nombre FROM equipo_modelo WHERE id = @modelo), ''), @auditoria)",
                       Datos.Parametros("@comunidad", comunidadId, "@rol", rol,
                                        "@nombre", Recortar(nombre, 60), "@ip", ip,
                                        "@orden", nuevoOrden,
                                        "@mac", If(mac = String.Empty, Nothing, mac),
                                        "@firmware", If(firmware = String.Empty, Nothing, firmware),
                                        "@marca", If(marcaId > 0, CType(marcaId, Object), Nothing),
                                        "@modelo", If(modeloId > 0, CType(modeloId, Object), Nothing),
                                        "@auditoria", "enlace"))

        ' The read-back uses the IP exactly as it was inserted, without trimming.
        Return Datos.EscalarEntero(conn, "SELECT id FROM comunidad_dispositivo WHERE comunidad_id = @comunidad AND ip = @ip",
                                   Datos.Parametros("@comunidad", comunidadId, "@ip", ip), 0)
    End Function

    ''' <summary>
    ''' Comunidades disponibles para colgar un equipo nuevo. Sin las retiradas, que
    ''' ya no reciben clientes.
    ''' </summary>
    Public Function ComunidadesParaCombo(conn As MySqlConnection) As DataTable

        ' A NULL estatus counts as active.
        Return Datos.Consultar(conn,
            "SELECT id, descripcion FROM comunidad WHERE IFNULL(estatus,1) = 1 ORDER BY descripcion",
            Nothing)
    End Function

    ''' <summary>Cuántos clientes cuelgan todavía de ese equipo.</summary>
    Public Function ClientesQueCuelgan(conn As MySqlConnection, id As Integer) As Integer
        Return Datos.EscalarEntero(conn,
            "SELECT COUNT(*) FROM cliente WHERE emisor_id = @id",
            Datos.Parametros("@id", id), 0)
    End Function

    ''' <summary>
    ''' Borra el equipo. Antes desvincula a los clientes que dependen de él, para que
    ''' no queden colgados de un equipo que ya no existe.
    ''' </summary>
    Public Sub Eliminar(conn As MySqlConnection, id As Integer)
        Datos.ExigirBaseDeOperacion()
        ' Clients are unlinked before the row is removed, so no cliente.emisor_id is left
        ' pointing at the deleted id. Unlike EliminarAparatoDeCliente, this delete does not
        ' filter by rol.
        Datos.Ejecutar(conn, "UPDATE cliente SET emisor_id = NULL WHERE emisor_id = @id",
                       Datos.Parametros("@id", id))
        Datos.Ejecutar(conn, "DELETE FROM comunidad_dispositivo WHERE id = @id",
                       Datos.Parametros("@id", id))
    End Sub

    ''' <summary>
    ''' Todos los equipos de las comunidades, para el catálogo del Sistema, con el
    ''' resultado de su último diagnóstico.
    ''' <para/>
    ''' Los equipos de cliente no entran en esta lista. Como viven en la misma
    ''' tabla, lo que se corrige aquí vale igual en los demás módulos.
    ''' </summary>
    Public Function EquiposDelSistema(conn As MySqlConnection) As DataTable
        Asegurar(conn)

        ' The threshold is formatted with InvariantCulture, so the SQL gets "50" and not a
        ' comma-decimal form. For example, 72.4 ms shows as "Lento · 72 ms" and 30 ms as
        ' "Responde · 30 ms". The latest diagnostic is chosen per IP, newest date then highest
        ' id, so devices that share an IP show the same result.
        Return Datos.Consultar(conn,
            "SELECT d.id, COALESCE(com.descripcion,'') AS comunidad, d.rol, COALESCE(d.nombre,'') AS nombre,
                    d.ip, COALESCE(d.mac,'') AS mac,
                    COALESCE(mk.nombre, COALESCE(d.marca,'')) AS marca,
                    COALESCE(mo.nombre, COALESCE(d.modelo,'')) AS modelo,
                    COALESCE(mo.tipo,'') AS tipo, COALESCE(mo.banda,'') AS banda,
                    COALESCE(d.firmware,'') AS firmware,
                    dr.fecha AS probado,
                    CASE
                      WHEN dd.id IS NULL THEN ''
                      WHEN dd.respondio = 0 THEN 'No responde'
                      WHEN dd.latencia_ms IS NULL THEN 'Responde'
                      WHEN dd.latencia_ms > " & (50.0).ToString(Globalization.CultureInfo.InvariantCulture) & " THEN CONCAT('Lento · ', ROUND(dd.latencia_ms), ' ms')
                      ELSE CONCAT('Responde · ', ROUND(dd.latencia_ms), ' ms')
                    END AS resultado,
                    d.en_trazo, d.activo, d.marca_id, d.modelo_id, d.comunidad_id
               FROM comunidad_dispositivo d
               LEFT JOIN comunidad com ON com.id = d.comunidad_id
               LEFT JOIN equipo_marca mk ON mk.id = d.marca_id
               LEFT JOIN equipo_modelo mo ON mo.id = d.modelo_id
               LEFT JOIN diagnostico_detalle dd ON dd.id = (
                    SELECT dd2.id
                      FROM diagnostico_detalle dd2
                      INNER JOIN diagnostico_red dr2 ON dr2.id = dd2.diagnostico_id
                     WHERE dd2.ip = d.ip
                     ORDER BY dr2.fecha DESC, dd2.id DESC
                     LIMIT 1)
               LEFT JOIN diagnostico_red dr ON dr.id = dd.diagnostico_id
              WHERE d.rol <> @rol
              ORDER BY com.descripcion, d.orden, d.ip",
            Datos.Parametros("@rol", RolCpeCliente))
    End Function

    ''' <summary>
    ''' Todos los equipos de los clientes, para la pestaña del Sistema. Los que no
    ''' tienen modelo van primero. Cada equipo lleva el cliente y su comunidad, y
    ''' trae <c>tronkal</c> para que el cliente se abra por su tipo.
    ''' </summary>
    Public Function EquiposDeClientes(conn As MySqlConnection) As DataTable
        Asegurar(conn)

        ' (modelo_id IS NULL) evaluates to 1 for devices without a model, so DESC puts them
        ' first. tronkal is 0 when there is no client or the client's type is not TRONKAL.
        ' '(sin cliente)' also appears for a client whose estatus is NULL.
        Return Datos.Consultar(conn,
            "SELECT d.id, COALESCE(com.descripcion,'') AS comunidad,
                    COALESCE(c.nombre,'(sin cliente)') AS cliente,
                    d.ip, COALESCE(d.mac,'') AS mac,
                    COALESCE(mk.nombre, COALESCE(d.marca,'')) AS marca,
                    COALESCE(mo.nombre, COALESCE(d.modelo,'')) AS modelo,
                    COALESCE(mo.banda,'') AS banda, COALESCE(d.firmware,'') AS firmware,
                    CASE WHEN c.estatus = 1 THEN 'Activo'
                         WHEN c.estatus = 2 THEN 'Por instalar'
                         WHEN c.estatus IS NULL THEN '(sin cliente)'
                         ELSE 'Baja' END AS estado_cliente,
                    CASE WHEN c.id IS NULL THEN 0
                         WHEN COALESCE(c.id_tiposcliente, 0) NOT IN
                 (SELECT id FROM tiposcliente WHERE UPPER(TRIM(descripcion)) = 'TRONKAL') THEN 0
                         ELSE 1 END AS tronkal
               FROM comunidad_dispositivo d
               LEFT JOIN comunidad com ON com.id = d.comunidad_id
               LEFT JOIN cliente c ON c.id = d.cliente_id
               LEFT JOIN equipo_marca mk ON mk.id = d.marca_id
               LEFT JOIN equipo_modelo mo ON mo.id = d.modelo_id
              WHERE d.rol = @rol
              ORDER BY (d.modelo_id IS NULL) DESC, com.descripcion, c.nombre",
            Datos.Parametros("@rol", RolCpeCliente))
    End Function

    ''' <summary>
    ''' El catálogo puro: modelo por modelo, cuántos equipos activos tiene el sistema
    ''' y cuántos tienen los clientes.
    ''' </summary>
    Public Function Inventario(conn As MySqlConnection) As DataTable
        Asegurar(conn)

        ' In MySQL a comparison inside SUM counts 1 or 0. A model with no active devices still
        ' yields one LEFT JOIN row whose SUM is NULL, so COALESCE gives 0 and COUNT(d.id)
        ' gives 0. A device whose rol is NULL adds to total only, not to either split column.
        Return Datos.Consultar(conn,
            "SELECT mk.nombre AS marca, mo.nombre AS modelo, mo.tipo, COALESCE(mo.banda,'') AS banda,
                    COALESCE(SUM(d.rol <> @rol), 0) AS del_sistema,
                    COALESCE(SUM(d.rol = @rol), 0) AS de_clientes,
                    COUNT(d.id) AS total
               FROM equipo_modelo mo
               JOIN equipo_marca mk ON mk.id = mo.marca_id
               LEFT JOIN comunidad_dispositivo d ON d.modelo_id = mo.id AND d.activo = 1
              GROUP BY mo.id, mk.nombre, mo.nombre, mo.tipo, mo.banda
              ORDER BY total DESC, mk.nombre, mo.nombre",
            Datos.Parametros("@rol", RolCpeCliente))
    End Function

    ''' <summary>
    ''' Equipos capturados y activos que todavía no traen modelo.
    ''' </summary>
    Public Function SinModelo(conn As MySqlConnection) As Integer
        Asegurar(conn)

        ' This counts system devices and client devices together.
        Return Datos.EscalarEntero(conn,
            "SELECT COUNT(*) FROM comunidad_dispositivo WHERE activo = 1 AND modelo_id IS NULL",
            Nothing, 0)
    End Function

    Private Function Recortar(texto As String, largo As Integer) As String
        ' Null or empty input gives "". Longer text is cut to the first largo characters with
        ' no trimming, so a 70-character name keeps its first 60.
        If String.IsNullOrEmpty(texto) Then Return String.Empty
        Return If(texto.Length <= largo, texto, texto.Substring(0, largo))
    End Function

    Private Function ExisteColumna(conn As MySqlConnection, tabla As String, columna As String) As Boolean
        ' DATABASE() limits the check to the current schema, so a table with the same name in
        ' another schema does not count.
        Return Datos.EscalarEntero(conn,
            "SELECT COUNT(*) FROM information_schema.COLUMNS
             WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @tabla AND COLUMN_NAME = @columna",
            Datos.Parametros("@tabla", tabla, "@columna", columna), 0) > 0
    End Function

End Module
