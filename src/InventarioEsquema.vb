' Brings an existing MySQL inventory database up to the layout the rest of the program reads, in
' steps that Aplicar runs in a fixed order on the one connection it is given. It creates the
' location, photo and movement tables, widens and adds columns on inventarios, seeds a location
' tree, then places each captured article in that tree by parsing its old free-text location.
' After that it logs one 'alta' movement per article and builds the views. Most steps check before
' writing (IF NOT EXISTS, information_schema lookups, NOT EXISTS, rows still lacking
' ubicacion_id), so a second run only fills gaps, while the views and widened columns are
' redefined every time.
Option Strict On
Option Explicit On

Imports MySql.Data.MySqlClient
Imports System.Text.RegularExpressions

''' <summary>
''' Has only shared members, and the private constructor keeps it from being instantiated.
''' </summary>
Public NotInheritable Class InventarioEsquema

    ''' <summary>Familia de insumos: se maneja por cantidad.</summary>
    Private Const FamiliaInsumos As Integer = 3

    ''' <summary>Proveedor que marca artículos de segunda mano.</summary>
    Private Const ProveedorUsado As Integer = 3

    ''' <summary>Familia de artículos reparados.</summary>
    Private Const FamiliaReparacion As Integer = 6

    Private Sub New()
    End Sub

    ''' <summary>Deja la base lista para arrancar: las tablas nuevas y las vistas.</summary>
    ''' <remarks>
    ''' Todo aquí es en modo "add-only": si vuelve a correr solo completa lo que falta.
    ''' </remarks>
    Public Shared Sub Aplicar(cn As MySqlConnection)

        ' The order matters: AcomodarArticulos needs the columns from AgregarColumnas and the tree
        ' from SembrarUbicaciones. SembrarAltas copies the ubicacion_id just assigned into each
        ' alta. CrearVistas comes last because vista_inventario names the new columns and tables,
        ' and MySQL resolves those when the view is created.
        CrearTablas(cn)
        AgregarColumnas(cn)
        SembrarUbicaciones(cn)
        AcomodarArticulos(cn)
        SembrarAltas(cn)
        CrearVistas(cn)

    End Sub

    ' --- Tablas nuevas -------------------------------------------------------

    Private Shared Sub CrearTablas(cn As MySqlConnection)

        ' padre_id points back into this same table to form the tree, but no foreign key enforces
        ' it, so the tree's shape depends on the inserts in CrearUbicacion.
        Datos.Ejecutar(cn, "
            CREATE TABLE IF NOT EXISTS `inventario_ubicacion` (
                `id` int NOT NULL AUTO_INCREMENT,
                `padre_id` int DEFAULT NULL,
                `nombre` varchar(60) NOT NULL,
                `tipo` varchar(20) NOT NULL DEFAULT 'otro',
                `activo` tinyint(1) NOT NULL DEFAULT 1,
                PRIMARY KEY (`id`),
                KEY `idx_inv_ubicacion_padre` (`padre_id`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)

        ' The unique key on archivo means the same file name can be registered only once across
        ' all articles.
        Datos.Ejecutar(cn, "
            CREATE TABLE IF NOT EXISTS `inventario_foto` (
                `id` int NOT NULL AUTO_INCREMENT,
                `inventario_id` int NOT NULL,
                `archivo` varchar(120) NOT NULL,
                `sha256` char(64) DEFAULT NULL,
                `bytes` int DEFAULT NULL,
                `principal` tinyint(1) NOT NULL DEFAULT 0,
                `tomada_en` datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
                `subida_por` varchar(60) DEFAULT NULL,
                PRIMARY KEY (`id`),
                UNIQUE KEY `uq_inv_foto_archivo` (`archivo`),
                KEY `idx_inv_foto_articulo` (`inventario_id`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)

        ' The composite key on (inventario_id, fecha) serves per-article history read in date
        ' order; the separate fecha key serves queries across all articles by date.
        Datos.Ejecutar(cn, "
            CREATE TABLE IF NOT EXISTS `inventario_movimiento` (
                `id` int NOT NULL AUTO_INCREMENT,
                `inventario_id` int NOT NULL,
                `tipo` varchar(20) NOT NULL,
                `fecha` datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
                `ubicacion_origen_id` int DEFAULT NULL,
                `ubicacion_destino_id` int DEFAULT NULL,
                `cliente_id` int DEFAULT NULL,
                `empleado_id` int DEFAULT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `cantidad` double(10,2) NOT NULL DEFAULT 1,
                `nota` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_inv_mov_articulo` (`inventario_id`,`fecha`),
                KEY `idx_inv_mov_fecha` (`fecha`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)

    End Sub

    ' --- Columnas nuevas en inventarios ---------------------------------------

    Private Shared Sub AgregarColumnas(cn As MySqlConnection)

        ' Los campos de texto ganan espacio. No importa el ancho actual, solo que alcance.
        Ensanchar(cn, "descripcion", "varchar(120) DEFAULT NULL")
        ' MODIFY rewrites the whole column definition, so the type and the DEFAULT NULL given here
        ' replace whatever the column had.
        Ensanchar(cn, "noserie", "varchar(60) DEFAULT NULL")
        Ensanchar(cn, "ubicacion", "varchar(120) DEFAULT NULL")

        ' Each Agregar is skipped when the column already exists, so a column added by an earlier
        ' run keeps its current definition even if the text here changes.
        Agregar(cn, "codigo", "varchar(20) DEFAULT NULL")
        Agregar(cn, "estado_fisico", "varchar(15) NOT NULL DEFAULT 'desconocido'")
        Agregar(cn, "ubicacion_id", "int DEFAULT NULL")
        Agregar(cn, "ubicado_desde", "datetime DEFAULT NULL")
        Agregar(cn, "marca_id", "int DEFAULT NULL")
        Agregar(cn, "modelo_id", "int DEFAULT NULL")
        Agregar(cn, "mac", "varchar(20) DEFAULT NULL")
        Agregar(cn, "cliente_id", "int DEFAULT NULL")
        Agregar(cn, "costo", "decimal(10,2) DEFAULT NULL")
        Agregar(cn, "fecha_compra", "date DEFAULT NULL")
        Agregar(cn, "foto_id", "int DEFAULT NULL")
        Agregar(cn, "etiqueta_impresa", "datetime DEFAULT NULL")
        Agregar(cn, "por_cantidad", "tinyint(1) NOT NULL DEFAULT 0")
        Agregar(cn, "activo", "tinyint(1) NOT NULL DEFAULT 1")

        ' The index's existence is the flag: codes are numbered only on the run that creates it.
        If Not ExisteIndice(cn, "inventarios", "uq_inventarios_codigo") Then
            ' Antes del índice único hay que rellenar los códigos.
            NumerarArticulos(cn)
            ' NumerarArticulos gives every empty or NULL code a value built from the row's unique
            ' id. This keeps blank codes from colliding when the unique index is built.
            Datos.Ejecutar(cn, "CREATE UNIQUE INDEX uq_inventarios_codigo ON inventarios (codigo)", Nothing)
        End If

        If Not ExisteIndice(cn, "inventarios", "idx_inventarios_ubicacion") Then
            Datos.Ejecutar(cn, "CREATE INDEX idx_inventarios_ubicacion ON inventarios (ubicacion_id, activo)", Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Column name and definition are written into the ALTER text as given, with the name wrapped
    ''' in backticks.
    ''' </summary>
    Private Shared Sub Agregar(cn As MySqlConnection, columna As String, definicion As String)
        If Not ExisteColumna(cn, "inventarios", columna) Then
            Datos.Ejecutar(cn, $"ALTER TABLE inventarios ADD COLUMN `{columna}` {definicion}", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Unlike Agregar, this acts only when the column already exists, and then runs MODIFY on every
    ''' call.
    ''' </summary>
    Private Shared Sub Ensanchar(cn As MySqlConnection, columna As String, definicion As String)
        If ExisteColumna(cn, "inventarios", columna) Then
            Datos.Ejecutar(cn, $"ALTER TABLE inventarios MODIFY `{columna}` {definicion}", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Scoped to DATABASE(), so only the schema the connection is using is checked, not same-named
    ''' tables elsewhere.
    ''' </summary>
    Private Shared Function ExisteColumna(cn As MySqlConnection, tabla As String, columna As String) As Boolean
        Return Datos.EscalarEntero(cn,
            "SELECT COUNT(*) FROM information_schema.columns
             WHERE table_schema = DATABASE() AND table_name = @t AND column_name = @c",
            Datos.Parametros({"@t", tabla, "@c", columna}), 0) > 0
    End Function

    ''' <summary>
    ''' information_schema.statistics has one row per indexed column, so a two-column index such as
    ''' idx_inventarios_ubicacion counts 2. That is why the test is &gt; 0 rather than = 1.
    ''' </summary>
    Private Shared Function ExisteIndice(cn As MySqlConnection, tabla As String, indice As String) As Boolean
        Return Datos.EscalarEntero(cn,
            "SELECT COUNT(*) FROM information_schema.statistics
             WHERE table_schema = DATABASE() AND table_name = @t AND index_name = @i",
            Datos.Parametros({"@t", tabla, "@i", indice}), 0) > 0
    End Function

    ''' <summary>Código corto y escaneable para la etiqueta.</summary>
    Public Shared Function CodigoDe(id As Integer) As String
        ' Pads to at least five digits, so id 42 gives "INV-00042". This is the same text
        ' NumerarArticulos builds in SQL with LPAD.
        Return "INV-" & id.ToString("00000")
    End Function

    Private Shared Sub NumerarArticulos(cn As MySqlConnection)
        ' Only blank or NULL codes are filled, so codes already set are left alone.
        Datos.Ejecutar(cn,
            "UPDATE inventarios SET codigo = CONCAT('INV-', LPAD(id, 5, '0'))
             WHERE codigo IS NULL OR codigo = ''", Nothing)
    End Sub

    ' --- Ubicaciones ---------------------------------------------------------

    Private Shared Sub SembrarUbicaciones(cn As MySqlConnection)

        ' Seeding happens only when the table is completely empty; if any location exists, missing
        ' default locations are not added back.
        If Datos.EscalarEntero(cn, "SELECT COUNT(*) FROM inventario_ubicacion", Nothing, 0) > 0 Then Exit Sub

        ' Una bodega con dos estantes, cinco repisas cada uno.
        Dim bodega = CrearUbicacion(cn, Nothing, "Bodega", "bodega")
        ' Creates Bodega, two Estantes, ten Repisas, Vitrina, Abajo del aire and the root Por
        ' ubicar: 16 rows in all. The names must match what InterpretarUbicacion returns and what
        ' BuscarUbicacion looks up.
        For Each i In {1, 2}
            Dim estante = CrearUbicacion(cn, bodega, "Estante " & i, "estante")
            For j = 1 To 5
                CrearUbicacion(cn, estante, "Repisa " & j, "repisa")
            Next
        Next

        CrearUbicacion(cn, bodega, "Vitrina", "vitrina")
        CrearUbicacion(cn, bodega, "Abajo del aire", "otro")

        ' Bucket transitorio: permite adoptar el inventario hoy y acomodarlo con calma.
        CrearUbicacion(cn, Nothing, "Por ubicar", "otro")

    End Sub

    ''' <summary>
    ''' Nothing as padreId is sent as DBNull, making a root node. The new id is read back with
    ''' LAST_INSERT_ID, which MySQL tracks per connection, so both statements must share cn.
    ''' </summary>
    Private Shared Function CrearUbicacion(cn As MySqlConnection, padreId As Object, nombre As String, tipo As String) As Integer
        Datos.Ejecutar(cn,
            "INSERT INTO inventario_ubicacion (padre_id, nombre, tipo) VALUES (@p, @n, @t)",
            Datos.Parametros({"@p", If(padreId, DBNull.Value), "@n", nombre, "@t", tipo}))
        Return Datos.EscalarEntero(cn, "SELECT LAST_INSERT_ID()", Nothing, 0)
    End Function

    ' --- Acomodo del inventario capturado ------------------------------------

    ''' <summary>Interpreta el texto libre de ubicación que había en el campo viejo.</summary>
    ''' <returns>Ruta desde la Bodega, o Nothing si la captura fue coloquial y no se pudo leer.</returns>
    Friend Shared Function InterpretarUbicacion(texto As String) As String()
        If texto Is Nothing Then Return Nothing

        ' Trimming, upper-casing and collapsing whitespace first means " est 2   rep 03 " becomes
        ' "EST 2 REP 03" before matching.
        Dim t = Regex.Replace(texto.Trim().ToUpperInvariant(), "\s+", " ")
        If t = "" Then Return Nothing

        ' Accepts abbreviated or full words with or without spaces, e.g. "ESTANTE1REPISA5". CInt
        ' drops leading zeros, so "REP 03" yields "Repisa 3", matching the seeded names.
        Dim m = Regex.Match(t, "^EST(?:ANTE)?\s*(\d+)\s*REP(?:ISA)?\s*(\d+)$")
        If m.Success Then
            Return {"Estante " & CInt(m.Groups(1).Value), "Repisa " & CInt(m.Groups(2).Value)}
        End If

        If Regex.IsMatch(t, "^VITRIN A?$|^VITRINA$|^VITRIN$") Then Return {"Vitrina"}
        ' Accepts both "ABAJO AIRE" and "ABAJO DEL AIRE". Any other text returns Nothing and the
        ' article goes to Por ubicar.
        If Regex.IsMatch(t, "^ABAJO (DEL )?AIRE$") Then Return {"Abajo del aire"}

        Return Nothing
    End Function

    ''' <summary>
    ''' Starts at the root named Bodega and descends one child per path element. For {"Estante 2",
    ''' "Repisa 3"} it finds Estante 2 under Bodega, then Repisa 3 under that. Any missing step
    ''' returns 0.
    ''' </summary>
    Private Shared Function BuscarUbicacion(cn As MySqlConnection, ruta As String()) As Integer
        ' Las vistas aún no existen a esta altura, así que recorremos el árbol a la antigua.
        Dim padre = Datos.Escalar(cn, "SELECT id FROM inventario_ubicacion WHERE padre_id IS NULL AND nombre = 'Bodega'", Nothing)
        Dim id As Integer = 0
        For Each nombre In ruta
            id = Datos.EscalarEntero(cn,
                "SELECT id FROM inventario_ubicacion WHERE padre_id = @p AND nombre = @n",
                Datos.Parametros({"@p", padre, "@n", nombre}), 0)
            If id = 0 Then Return 0
            padre = id
        Next
        Return id
    End Function

    Private Shared Sub AcomodarArticulos(cn As MySqlConnection)

        ' Looked up by name as a root node, the same way SembrarUbicaciones created it.
        Dim porUbicar = Datos.EscalarEntero(cn, "SELECT id FROM inventario_ubicacion WHERE padre_id IS NULL AND nombre = 'Por ubicar'", Nothing, 0)

        ' Only rows with no ubicacion_id are read, so articles already placed, by an earlier run
        ' or by hand, are never moved again.
        Dim dt = Datos.Consultar(cn,
            "SELECT id, ubicacion, noserie, observaciones, existencia, id_familia, id_provedor, fecha_ingreso
             FROM inventarios WHERE ubicacion_id IS NULL", Nothing)

        For Each fila As DataRow In dt.Rows
            Dim id = Convert.ToInt32(fila("id"))
            Dim ruta = InterpretarUbicacion(Convert.ToString(fila("ubicacion")))
            Dim ubicacionId = If(ruta Is Nothing, 0, BuscarUbicacion(cn, ruta))
            ' Both unparseable text and a path that BuscarUbicacion cannot find fall back to Por
            ' ubicar.
            If ubicacionId = 0 Then ubicacionId = porUbicar

            ' COALESCE keeps an existing ubicado_desde and otherwise starts the clock at
            ' fecha_ingreso. The serial, state and quantity flags are recomputed from the old
            ' columns on this same pass.
            Datos.Ejecutar(cn,
                "UPDATE inventarios
                 SET ubicacion_id = @u,
                     ubicado_desde = COALESCE(ubicado_desde, fecha_ingreso),
                     noserie = @s,
                     estado_fisico = @e,
                     por_cantidad = @q
                 WHERE id = @id",
                Datos.Parametros({
                    "@u", ubicacionId,
                    "@s", If(SerieUtil(Convert.ToString(fila("noserie"))), CObj(DBNull.Value)),
                    "@e", DeducirEstado(fila),
                    "@q", If(EsPorCantidad(fila), 1, 0),
                    "@id", id
                }))
        Next

    End Sub

    ''' <summary>Traduce la serie capturada en el campo viejo: los vendedores anotaban
    ''' "NO LEGIBLE" cuando no podían ver el número, y para el inventario eso cuenta como vacío.</summary>
    Friend Shared Function SerieUtil(serie As String) As String
        If serie Is Nothing Then Return Nothing
        ' Internal runs of whitespace collapse to one space, so " ABC   123 " is stored as "ABC
        ' 123".
        Dim s = Regex.Replace(serie.Trim(), "\s+", " ")
        If s = "" Then Return Nothing
        ' Case-insensitive and tolerant of the common misspellings, so " no  legible " and "SO
        ' LOGIBLE" both become Nothing, stored as NULL.
        If Regex.IsMatch(s, "^(NO|SO)\s*(LEGIBLE|LOGIBLE|APLICA|APLICAR)$", RegexOptions.IgnoreCase) Then Return Nothing
        Return s
    End Function

    ''' <summary>Punto de partida del estado físico, a revisar en el inventario.</summary>
    Friend Shared Function DeducirEstado(fila As DataRow) As String
        ' Convert.ToString turns DBNull into an empty string, so missing observations simply match
        ' nothing below.
        Dim obs = Convert.ToString(fila("observaciones")).ToUpperInvariant()
        Dim familia = If(IsDBNull(fila("id_familia")), 0, Convert.ToInt32(fila("id_familia")))
        Dim proveedor = If(IsDBNull(fila("id_provedor")), 0, Convert.ToInt32(fila("id_provedor")))

        ' The order of these tests decides conflicts. "USADO, BAJA" gives baja; a family-6 article
        ' noted "NUEVO" gives reparado. The supplier is consulted only when the notes mention
        ' neither. The \b anchors keep "BAJAR" from counting as BAJA.
        If Regex.IsMatch(obs, "\bBAJA\b") Then Return "baja"
        If familia = FamiliaReparacion Then Return "reparado"
        If Regex.IsMatch(obs, "\bUSAD[AO]\b") Then Return "usado"
        If Regex.IsMatch(obs, "\bNUEV[AO]\b") Then Return "nuevo"
        If proveedor = ProveedorUsado Then Return "usado"

        Return "desconocido"
    End Function

    ''' <summary>Las salidas se manejan por cantidad: por familia de insumos o cuando hay más de una unidad.</summary>
    Friend Shared Function EsPorCantidad(fila As DataRow) As Boolean
        ' A NULL existencia counts as one unit. So existencia 2 gives True, while existencia 1 or
        ' NULL gives True only for the supplies family.
        Dim unidades = If(IsDBNull(fila("existencia")), 1D, Convert.ToDecimal(fila("existencia")))
        Dim familia = If(IsDBNull(fila("id_familia")), 0, Convert.ToInt32(fila("id_familia")))
        Return unidades > 1 OrElse familia = FamiliaInsumos
    End Function

    ' --- Historial -----------------------------------------------------------

    Private Shared Sub SembrarAltas(cn As MySqlConnection)
        ' Cada artículo arranca la bitácora con un alta. Así el kardex hecho de eventos y el kardex
        ' hecho de corrida nunca discrepan desde la primera línea.
        Datos.Ejecutar(cn, "
            INSERT INTO inventario_movimiento
                (inventario_id, tipo, fecha, ubicacion_destino_id, cantidad, usuario, nota)
            SELECT i.id, 'alta', COALESCE(i.fecha_ingreso, NOW()), i.ubicacion_id,
                   COALESCE(i.existencia, 1), 'migración',
                   'Alta original del inventario capturado en 2018'
            FROM inventarios i
            WHERE NOT EXISTS (
                SELECT 1 FROM inventario_movimiento m
                WHERE m.inventario_id = i.id AND m.tipo = 'alta')", Nothing)
    End Sub

    ' --- Vistas --------------------------------------------------------------

    Private Shared Sub CrearVistas(cn As MySqlConnection)

        ' The anchor casts ruta to CHAR(300) because the non-recursive part fixes the column type;
        ' a narrower type would cut long paths. Roots get nivel 1. Nodes that cannot be reached
        ' from a root are left out.
        Datos.Ejecutar(cn, "
            CREATE OR REPLACE VIEW vista_inventario_ubicacion AS
            WITH RECURSIVE arbol AS (
                SELECT id, padre_id, nombre, tipo, activo,
                       CAST(nombre AS CHAR(300)) AS ruta, 1 AS nivel
                FROM inventario_ubicacion WHERE padre_id IS NULL
                UNION ALL
                SELECT u.id, u.padre_id, u.nombre, u.tipo, u.activo,
                       CONCAT(a.ruta, ' / ', u.nombre), a.nivel + 1
                FROM inventario_ubicacion u JOIN arbol a ON a.id = u.padre_id
            )
            SELECT id, padre_id, nombre, tipo, activo, ruta, nivel FROM arbol", Nothing)

        ' LEFT JOINs keep articles that lack a family, supplier, location, client or photo,
        ' showing NULL for those fields. dias_ahi is NULL while ubicado_desde is unset. This view
        ' must be created after vista_inventario_ubicacion, which it joins.
        Datos.Ejecutar(cn, "
            CREATE OR REPLACE VIEW vista_inventario AS
            SELECT i.id,
                   i.codigo,
                   i.descripcion,
                   f.descripcion  AS familia,
                   i.noserie,
                   i.mac,
                   i.estado_fisico,
                   i.por_cantidad,
                   i.existencia,
                   u.ruta         AS ubicacion,
                   i.ubicacion_id,
                   i.ubicado_desde,
                   TIMESTAMPDIFF(DAY, i.ubicado_desde, NOW()) AS dias_ahi,
                   c.nombre       AS cliente,
                   i.cliente_id,
                   p.descripcion  AS proveedor,
                   i.fecha_compra,
                   i.costo,
                   fo.archivo     AS foto,
                   i.etiqueta_impresa,
                   i.observaciones,
                   i.activo,
                   i.ubicacion    AS ubicacion_original
            FROM inventarios i
            LEFT JOIN familias             f  ON f.id  = i.id_familia
            LEFT JOIN provedores           p  ON p.id  = i.id_provedor
            LEFT JOIN vista_inventario_ubicacion u ON u.id = i.ubicacion_id
            LEFT JOIN cliente              c  ON c.id  = i.cliente_id
            LEFT JOIN inventario_foto      fo ON fo.id = i.foto_id", Nothing)

    End Sub

End Class
