' Keeps the inventory of articles, their places and their movement log in MySQL through the Datos
' helper. Two shared key/label tables give readable names for states and movement types. Mover,
' Instalar and Alta each open one connection and one transaction, update the inventarios row, call
' Anotar on that same connection and transaction, and only then commit, so the row and its log
' entry are saved together or not at all. AgregarUbicacion and Alta read LAST_INSERT_ID on the
' connection that ran the INSERT. Reads such as Ubicaciones, RutaDe and Historial run outside any
' transaction.
Imports MySql.Data.MySqlClient

' ============================================================
'  Inventario
'  Estados, movimientos y el alta de artículos. Los
'  movimientos se registran SIEMPRE dentro de transacción,
'  junto con el UPDATE del artículo, para que jamás se
'  desincronice la ubicación actual del rastro.
' ============================================================
Public NotInheritable Class Inventario

    ''' <summary>Estados en los que puede estar un artículo, clave y etiqueta.</summary>
    Public Shared ReadOnly Estados As (Clave As String, Etiqueta As String)() = {
        ("desconocido", "Sin revisar"),
        ("nuevo", "Nuevo"),
        ("usado", "Usado"),
        ("reparado", "En reparación"),
        ("danado", "Dañado"),
        ("baja", "Dado de baja")}

    ''' <summary>Lo que se puede hacer con un artículo; cada uno cuenta una historia.</summary>
    Public Shared ReadOnly Movimientos As (Clave As String, Etiqueta As String)() = {
        ("alta", "Alta"),
        ("traslado", "Cambio de lugar"),
        ("asignacion", "Entregado a"),
        ("instalacion", "Instalado en cliente"),
        ("retiro", "Retirado de cliente"),
        ("reparacion", "A reparación"),
        ("baja", "Baja"),
        ("conteo", "Conteo físico")}

    ''' <summary>
    ''' The private constructor prevents instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Etiqueta legible de un estado; si no conoce la clave, muestra <b>Sin revisar</b>.</summary>
    Public Shared Function EtiquetaEstado(clave As String) As String
        For Each estado In Estados
            ' The scan is linear and ignores case, so "NUEVO" returns "Nuevo". A null key never
            ' matches and falls through to the default.
            If String.Equals(estado.Clave, clave, StringComparison.OrdinalIgnoreCase) Then
                Return estado.Etiqueta
            End If
        Next
        ' An unknown or null key gets the same label as "desconocido", so a bad value in the
        ' database looks like an unreviewed article.
        Return "Sin revisar"
    End Function

    ''' <summary>Etiqueta legible de un movimiento; si no conoce la clave, muestra la propia clave.</summary>
    Public Shared Function EtiquetaMovimiento(clave As String) As String
        For Each movimiento In Movimientos
            If String.Equals(movimiento.Clave, clave, StringComparison.OrdinalIgnoreCase) Then
                Return movimiento.Etiqueta
            End If
        Next
        ' The key is returned exactly as passed, with its original case, and as Nothing if it was
        ' Nothing.
        Return clave
    End Function

    ' -----------------------------------------------------------------
    '  Ubicaciones
    ' -----------------------------------------------------------------
    ''' <summary>Lista el árbol de lugares, ya ordenado por ruta.</summary>
    Public Shared Function Ubicaciones(Optional soloActivas As Boolean = True) As List(Of UbicacionInventario)
        Dim lista As New List(Of UbicacionInventario)

        ' The view supplies ruta and nivel. The optional WHERE is inserted before ORDER BY, so the
        ' clauses stay in valid SQL order.
        Dim sql = "SELECT id, padre_id, nombre, tipo, ruta, nivel FROM vista_inventario_ubicacion"
        If soloActivas Then
            sql += " WHERE activo = 1"
        End If
        ' The sort is textual on ruta, so callers get the list in path order without sorting it
        ' again.
        sql += " ORDER BY ruta"

        For Each fila As DataRow In Datos.Consultar(sql, Nothing).Rows
            lista.Add(New UbicacionInventario With {
                .Id = Convert.ToInt32(fila("id")),
                .PadreId = If(IsDBNull(fila("padre_id")), 0, Convert.ToInt32(fila("padre_id"))),
                .Nombre = Convert.ToString(fila("nombre")),
                .Tipo = Convert.ToString(fila("tipo")),
                .Ruta = Convert.ToString(fila("ruta")),
                .Nivel = Convert.ToInt32(fila("nivel"))
            })
        Next

        Return lista
    End Function

    ''' <summary>La ruta completa de un lugar.</summary>
    Public Shared Function RutaDe(ubicacionId As Integer) As String
        ' A non-positive id returns an empty string without querying the database.
        If ubicacionId <= 0 Then Return ""

        ' Convert.ToString turns both Nothing and DBNull into "", so an id that does not exist
        ' also yields an empty path.
        Return Convert.ToString(
            Datos.Escalar("SELECT ruta FROM vista_inventario_ubicacion WHERE id = @id",
                          Datos.Parametros("@id", ubicacionId)))
    End Function

    ''' <summary>Crea un lugar dentro de otro. Dos diferentes no pueden llamarse igual bajo el mismo padre.</summary>
    Public Shared Function AgregarUbicacion(padreId As Integer, nombre As String, tipo As String) As Integer
        Dim limpio = nombre.Trim()
        If limpio = "" Then
            Throw New ArgumentException("El lugar necesita un nombre.")
        End If

        ' COALESCE maps a NULL parent to 0, so with padreId 0 the name is checked against the
        ' root-level places. The name compared is the trimmed one.
        Dim repetido = Datos.EscalarEntero(
            "SELECT COUNT(*) FROM inventario_ubicacion
             WHERE nombre = @n AND COALESCE(padre_id, 0) = @p",
            Datos.Parametros("@n", limpio, "@p", padreId), 0)

        If repetido > 0 Then
            Throw New InvalidOperationException($"Ahí adentro ya hay un lugar que se llama ""{limpio}"".")
        End If

        Using cn = Datos.AbrirConexion()
            Using trans = cn.BeginTransaction()
                ' A padreId of 0 or less is stored as NULL, which creates a root place.
                Datos.Ejecutar(cn, trans, "INSERT INTO inventario_ubicacion (padre_id, nombre, tipo) VALUES (@p, @n, @t)",
                               Datos.Parametros("@p", If(padreId > 0, CObj(padreId), DBNull.Value),
                                                "@n", limpio, "@t", tipo))

                ' Read on the same connection as the insert, because LAST_INSERT_ID is per connection.
                Dim id = Datos.EscalarEntero(cn, trans, "SELECT LAST_INSERT_ID()", Nothing, 0)
                ' The commit happens after the id is read, so a failure before this point leaves
                ' nothing inserted.
                trans.Commit()
                Return id
            End Using
        End Using
    End Function

    ' -----------------------------------------------------------------
    '  Movimientos
    ' -----------------------------------------------------------------
    ''' <summary>Mueve varios artículos a un mismo lugar y deja el rastro de cada uno.</summary>
    ''' <returns>Cuántos artículos de verdad se movieron; los que ya estaban ahí se ignoran.</returns>
    Public Shared Function Mover(ids As IEnumerable(Of Integer), destinoId As Integer, nota As String) As Integer
        ' The sequence is materialized once, so it is enumerated only a single time and Count can
        ' be checked.
        Dim lista = ids.ToList()
        ' An empty list returns 0 before the destination is validated, so an empty call with
        ' destinoId 0 does not throw.
        If lista.Count = 0 Then Return 0

        If destinoId <= 0 Then
            Throw New ArgumentException("Falta el lugar a donde se mueve.")
        End If

        Dim movidos As Integer = 0

        Using cn = Datos.AbrirConexion()
            Using trans = cn.BeginTransaction()

                For Each id In lista

                    ' The current location is read inside the transaction, so the log records the
                    ' location that the UPDATE replaces.
                    Dim origen = Datos.Escalar(cn, trans,
                        "SELECT ubicacion_id FROM inventarios WHERE id = @id",
                        Datos.Parametros("@id", id))

                    ' A NULL or missing origin, such as an article installed at a client, always
                    ' counts as a move. For example, with ids {5, 7}, item 5 at place 3, item 7 at
                    ' place 9 and destination 9, only item 5 is updated and the function returns
                    ' 1.
                    If IsDBNull(origen) OrElse origen Is Nothing OrElse
                       Convert.ToInt32(origen) <> destinoId Then

                        ' Moving to a physical place also clears cliente_id and restarts
                        ' ubicado_desde, so an installed article stops belonging to its client.
                        Datos.Ejecutar(cn, trans,
                            "UPDATE inventarios SET ubicacion_id = @d, ubicado_desde = NOW(), cliente_id = NULL
                         WHERE id = @id",
                            Datos.Parametros("@d", destinoId, "@id", id))

                        ' origen is passed raw; Anotar turns both Nothing and DBNull into a NULL
                        ' origin.
                        Anotar(cn, trans, id, "traslado", origen, destinoId, Nothing, nota)
                        movidos += 1
                    End If

                Next

                ' A single commit covers every article in the list; an exception before it leaves
                ' none of the moves saved.
                trans.Commit()
            End Using
        End Using

        Return movidos
    End Function

    ''' <summary>Instala un artículo en un cliente; deja de estar en un lugar físico.</summary>
    Public Shared Sub Instalar(id As Integer, clienteId As Integer, nota As String)
        Using cn = Datos.AbrirConexion()
            Using trans = cn.BeginTransaction()

                ' The previous place is read before the UPDATE nulls it, so the log keeps where
                ' the article came from.
                Dim origen = Datos.Escalar(cn, trans,
                    "SELECT ubicacion_id FROM inventarios WHERE id = @id",
                    Datos.Parametros("@id", id))

                ' With ubicacion_id set to NULL, a later Mover to any place treats this article as
                ' not already there and moves it.
                Datos.Ejecutar(cn, trans,
                    "UPDATE inventarios SET cliente_id = @c, ubicacion_id = NULL, ubicado_desde = NOW()
                     WHERE id = @id",
                    Datos.Parametros("@c", clienteId, "@id", id))

                ' An installation has no destination place; the client takes its place in the log.
                Anotar(cn, trans, id, "instalacion", origen, Nothing, clienteId, nota)
                trans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>Inserta un renglón en la bitácora de movimientos, dentro de una transacción ya abierta.</summary>
    Public Shared Sub Anotar(cn As MySqlConnection, tx As MySqlTransaction,
                             inventarioId As Integer, tipo As String,
                             origenId As Object, destinoId As Object,
                             clienteId As Object, nota As String)

        ' Anotar never commits; the caller owns the transaction and must pass the same connection.
        ' The user name comes from Sesion at call time. Only the origin is checked for DBNull as
        ' well as Nothing, because it may come straight from a scalar query. A blank note is
        ' stored as NULL, and any other note is trimmed.
        Datos.Ejecutar(cn, tx,
            "INSERT INTO inventario_movimiento
                (inventario_id, tipo, ubicacion_origen_id, ubicacion_destino_id, cliente_id, usuario, nota)
             VALUES (@i, @t, @o, @d, @c, @u, @n)",
            Datos.Parametros(
                "@i", inventarioId,
                "@t", tipo,
                "@o", If(origenId Is Nothing OrElse IsDBNull(origenId), DBNull.Value, origenId),
                "@d", If(destinoId Is Nothing, DBNull.Value, destinoId),
                "@c", If(clienteId Is Nothing, DBNull.Value, clienteId),
                "@u", Sesion.NombreUsuarioActual,
                "@n", If(String.IsNullOrWhiteSpace(nota), CObj(DBNull.Value), nota.Trim())))
    End Sub

    ''' <summary>El rastro de un artículo, del último movimiento al primero. Es lo que cuenta el historial.</summary>
    Public Shared Function Historial(inventarioId As Integer) As DataTable
        ' LEFT JOINs keep entries whose origin, destination or client is NULL, such as an alta
        ' with no place. m.id DESC breaks ties between entries with the same fecha, so the
        ' later-inserted one is listed first.
        Return Datos.Consultar(
            "SELECT m.fecha, m.tipo, m.cantidad, m.usuario, m.nota,
                    o.ruta AS de, d.ruta AS a, c.nombre AS cliente
             FROM inventario_movimiento m
             LEFT JOIN vista_inventario_ubicacion o ON o.id = m.ubicacion_origen_id
             LEFT JOIN vista_inventario_ubicacion d ON d.id = m.ubicacion_destino_id
             LEFT JOIN cliente c ON c.id = m.cliente_id
             WHERE m.inventario_id = @id
             ORDER BY m.fecha DESC, m.id DESC",
            Datos.Parametros("@id", inventarioId))
    End Function

    ' -----------------------------------------------------------------
    '  Alta
    ' -----------------------------------------------------------------
    ''' <summary>Crea un artículo en el inventario, le asigna su código y anota su rastro de alta.</summary>
    Public Shared Function Alta(descripcion As String, familiaId As Integer, proveedorId As Integer,
                                ubicacionId As Integer, serie As String, mac As String, estado As String,
                                porCantidad As Boolean, cantidad As Decimal, costo As Object,
                                fechaCompra As Object, observaciones As String) As (Id As Integer, Codigo As String)

        ' Only the description is required. The serial number, MAC, observations, ids, cost and
        ' purchase date may all be empty.
        If String.IsNullOrWhiteSpace(descripcion) Then
            Throw New ArgumentException("El artículo necesita una descripción.")
        End If

        Using cn = Datos.AbrirConexion()
            Using trans = cn.BeginTransaction()

                ' Ids of 0 or less and blank text are stored as NULL, and a Nothing cost or
                ' purchase date also becomes NULL. When porCantidad is False, existencia is forced
                ' to 1, so cantidad 20 is ignored.
                Datos.Ejecutar(cn, trans,
                    "INSERT INTO inventarios
                        (descripcion, id_familia, id_provedor, ubicacion_id, ubicado_desde,
                         noserie, mac, estado_fisico, por_cantidad, existencia,
                         costo, fecha_compra, observaciones, fecha_ingreso, activo)
                     VALUES (@d, @f, @p, @u, NOW(), @s, @m, @e, @q, @n, @c, @fc, @o, NOW(), 1)",
                    Datos.Parametros(
                        "@d", descripcion.Trim(),
                        "@f", If(familiaId > 0, CObj(familiaId), DBNull.Value),
                        "@p", If(proveedorId > 0, CObj(proveedorId), DBNull.Value),
                        "@u", If(ubicacionId > 0, CObj(ubicacionId), DBNull.Value),
                        "@s", If(String.IsNullOrWhiteSpace(serie), CObj(DBNull.Value), serie.Trim()),
                        "@m", If(String.IsNullOrWhiteSpace(mac), CObj(DBNull.Value), mac.Trim()),
                        "@e", estado,
                        "@q", If(porCantidad, 1, 0),
                        "@n", If(porCantidad, cantidad, 1D),
                        "@c", If(costo, CObj(DBNull.Value)),
                        "@fc", If(fechaCompra, CObj(DBNull.Value)),
                        "@o", If(String.IsNullOrWhiteSpace(observaciones), CObj(DBNull.Value), observaciones.Trim())))

                ' This read must run on the same connection as the INSERT, because LAST_INSERT_ID
                ' is tracked per connection.
                Dim id = Datos.EscalarEntero(cn, trans, "SELECT LAST_INSERT_ID()", Nothing, 0)
                ' The code is derived from the new id, so it can only be written by a second
                ' UPDATE after the insert.
                Dim codigo = InventarioEsquema.CodigoDe(id)

                Datos.Ejecutar(cn, trans,
                    "UPDATE inventarios SET codigo = @c WHERE id = @id",
                    Datos.Parametros("@c", codigo, "@id", id))

                ' The alta entry has no origin, and it has a destination only when a place was
                ' given.
                Anotar(cn, trans, id, "alta", Nothing, If(ubicacionId > 0, CObj(ubicacionId), Nothing), Nothing, "Alta")
                trans.Commit()

                ' The tuple is returned after the commit, so the id and code it carries are
                ' already saved.
                Return (id, codigo)
            End Using
        End Using
    End Function

    ''' <summary>Marca que las etiquetas de estos artículos ya salieron de la impresora.</summary>
    Public Shared Sub MarcarEtiquetaImpresa(ids As IEnumerable(Of Integer))
        ' Each id is updated in its own statement with no transaction, so a failure partway leaves
        ' the earlier ids already marked.
        For Each id In ids
            Datos.Ejecutar("UPDATE inventarios SET etiqueta_impresa = NOW() WHERE id = @id",
                           Datos.Parametros("@id", id))
        Next
    End Sub

End Class
