Imports MySql.Data.MySqlClient

''' <summary>
''' Cambios de esquema de la base, numerados. Cada cambio aplicado se anota en
''' la tabla sistema_migraciones (qué cambio, qué número de esquema, con qué
''' versión del programa y cuándo), así que el esquema en que va una base es el
''' número más alto anotado ahí. MDIParent1 los revisa al entrar y los ofrece;
''' la pantalla mantenimientoBD los muestra y los aplica a pedido.
''' Aquí también viven ExisteTabla / ExisteColumna, que usan los Asegurar del
''' resto del programa.
''' </summary>
Public Module MigracionesBD

    Private Const TablaRegistro As String = "sistema_migraciones"

    ''' <summary>
    ''' Los cambios de esquema, en orden. El número más alto debe coincidir con
    ''' ModVersionApp.EsquemaRequerido: aplicados todos, la base queda en el
    ''' esquema que pide el programa.
    ''' </summary>
    Private ReadOnly Migraciones As New List(Of DefinicionMigracion) From {
        New DefinicionMigracion() With {
            .Id = "55_inventario_ubicaciones_y_vistas",
            .NumeroEsquema = 55,
            .VersionApp = "16.8",
            .Descripcion = "Inventario por ubicaciones: tablas de ubicaciones, fotos y movimientos, " &
                           "columnas nuevas de inventarios y las vistas vista_inventario y vista_inventario_ubicacion",
            .AccionCondicional = AddressOf InventarioEsquema.Aplicar}
    }

    ''' <summary>
    ''' Si la tabla (o vista) existe en la base de esta conexión. DATABASE()
    ''' limita la búsqueda al esquema actual: una tabla del mismo nombre en otra
    ''' base no cuenta.
    ''' </summary>
    Public Function ExisteTabla(conn As MySqlConnection, tabla As String) As Boolean
        Return Datos.EscalarEntero(conn,
            "SELECT COUNT(*) FROM information_schema.TABLES
              WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t",
            Datos.Parametros("@t", tabla), 0) > 0
    End Function

    ''' <summary>
    ''' Si la tabla tiene la columna, en la base de esta conexión (DATABASE()).
    ''' Una tabla que no existe da False.
    ''' </summary>
    Public Function ExisteColumna(conn As MySqlConnection, tabla As String, columna As String) As Boolean
        Return Datos.EscalarEntero(conn,
            "SELECT COUNT(*) FROM information_schema.COLUMNS
              WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND COLUMN_NAME = @c",
            Datos.Parametros("@t", tabla, "@c", columna), 0) > 0
    End Function

    ''' <summary>
    ''' El esquema en que va la base: el número más alto anotado en
    ''' sistema_migraciones. Sin la tabla, o sin nada anotado, es 0.
    ''' </summary>
    Public Function EsquemaActual(conn As MySqlConnection) As Integer
        If Not ExisteTabla(conn, TablaRegistro) Then Return 0
        Return Datos.EscalarEntero(conn, "SELECT MAX(numero_esquema) FROM sistema_migraciones", Nothing, 0)
    End Function

    ''' <summary>
    ''' Los cambios que esta base todavía no tiene anotados, en el orden en que
    ''' se aplican (por número de esquema). Sólo lee: no cambia nada.
    ''' </summary>
    Public Function Pendientes(conn As MySqlConnection) As List(Of DefinicionMigracion)
        Dim aplicadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If ExisteTabla(conn, TablaRegistro) Then
            For Each fila As DataRow In Datos.Consultar(conn, "SELECT migracion FROM sistema_migraciones", Nothing).Rows
                aplicadas.Add(Convert.ToString(fila("migracion")))
            Next
        End If

        Return Migraciones.Where(Function(m) Not aplicadas.Contains(m.Id)) _
                          .OrderBy(Function(m) m.NumeroEsquema) _
                          .ThenBy(Function(m) m.Id, StringComparer.Ordinal) _
                          .ToList()
    End Function

    ''' <summary>
    ''' Aplica, en orden, los cambios pendientes y anota cada uno en
    ''' sistema_migraciones en cuanto termina. Si uno falla, se detiene ahí y
    ''' lanza el error: los anteriores quedan aplicados y anotados, el que falló
    ''' y los siguientes siguen pendientes. Devuelve cuántos se aplicaron.
    ''' </summary>
    ''' <param name="avance">Opcional: recibe un texto por cada cambio que empieza
    ''' y termina (para mostrarlo en pantalla). Nothing = sin avisos.</param>
    Public Function AplicarPendientes(conn As MySqlConnection, avance As Action(Of String)) As Integer
        ' Nada se toca en la base histórica.
        Datos.ExigirBaseDeOperacion()

        Dim lista = Pendientes(conn)
        If lista.Count = 0 Then Return 0

        AsegurarRegistro(conn)

        Dim aplicados As Integer = 0
        For Each m In lista
            If avance IsNot Nothing Then avance($"Aplicando esquema {m.NumeroEsquema} ({m.VersionApp}): {m.Descripcion}")
            Try
                For Each sentencia In m.Sqls
                    Datos.Ejecutar(conn, sentencia, Nothing)
                Next
                If m.AccionCondicional IsNot Nothing Then m.AccionCondicional.Invoke(conn)
            Catch ex As Exception
                Throw New InvalidOperationException(
                    $"Falló el cambio de esquema {m.NumeroEsquema} ({m.Id}): {ex.Message}", ex)
            End Try

            Datos.Ejecutar(conn,
                "INSERT INTO sistema_migraciones (migracion, numero_esquema, descripcion, version_app)
                 VALUES (@migracion, @esquema, @descripcion, @version)",
                Datos.Parametros(
                    "@migracion", m.Id,
                    "@esquema", m.NumeroEsquema,
                    "@descripcion", Recortar(m.Descripcion, 255),
                    "@version", ModVersionApp.VersionApp))
            aplicados += 1
            If avance IsNot Nothing Then avance($"  Listo: esquema {m.NumeroEsquema} anotado en sistema_migraciones.")
        Next

        Return aplicados
    End Function

    ''' <summary>
    ''' Crea la tabla de registro si la base aún no la tiene (bases anteriores a
    ''' ella). Igual a la del esquema estándar.
    ''' </summary>
    Private Sub AsegurarRegistro(conn As MySqlConnection)
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `sistema_migraciones` (
                `id` int NOT NULL AUTO_INCREMENT,
                `migracion` varchar(80) NOT NULL COMMENT 'Id del cambio (DefinicionMigracion.Id)',
                `numero_esquema` int NOT NULL COMMENT 'Esquema al que lleva el cambio',
                `descripcion` varchar(255) DEFAULT NULL,
                `version_app` varchar(20) DEFAULT NULL COMMENT 'Version del programa que lo aplico',
                `fecha` datetime NOT NULL DEFAULT CURRENT_TIMESTAMP COMMENT 'Cuando se aplico',
                PRIMARY KEY (`id`),
                UNIQUE KEY `uq_sistema_migraciones_migracion` (`migracion`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
    End Sub

    Private Function Recortar(texto As String, largo As Integer) As String
        If texto Is Nothing Then Return ""
        Return If(texto.Length > largo, texto.Substring(0, largo), texto)
    End Function

End Module
