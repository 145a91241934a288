Imports MySql.Data.MySqlClient

''' <summary>
''' La bitácora de las bajas, para no olvidarse de NADA.
'''
''' Cada baja queda registrada aquí junto con lo que deja por hacer
''' ("recoger la antena", por ejemplo). Desde el historial esos
''' pendientes se marcan como hechos.
'''
''' Es una tabla aparte de <c>cliente_archivo</c>: ese es el baúl de los
''' clientes dados de baja, y un pendiente no es un documento sino un
''' estado que se resuelve.
''' </summary>
Public Module BajaBitacora

    ''' <summary>
    ''' This text is saved in the pendiente column, so whatever it says has to fit the 120
    ''' characters that Recortar keeps.
    ''' </summary>
    Public Const RecogerAntena As String = "Recoger antena"

    ''' <summary>
    ''' Once the table has been created in this process, later calls skip the CREATE. Pass forzar to
    ''' run it again.
    ''' </summary>
    Private _verificado As Boolean = False

    Public Sub Asegurar(conn As MySqlConnection, Optional forzar As Boolean = False)
        ' When SoloConsulta is set, the table is never created here, so every query below depends
        ' on it already existing.
        If SoloConsulta Then Exit Sub
        If _verificado AndAlso Not forzar Then Exit Sub
        Datos.Ejecutar(conn,
            "
            CREATE TABLE IF NOT EXISTS `baja_bitacora` (
                `id` int NOT NULL AUTO_INCREMENT,
                `cliente_id_original` int DEFAULT NULL COMMENT 'El id que tenia; puede haberse reciclado',
                `archivo_id` int DEFAULT NULL COMMENT 'cliente_archivo.id, el folio del baul',
                `nombre` varchar(80) DEFAULT NULL,
                `comunidad` varchar(60) DEFAULT NULL,
                `ip` varchar(20) DEFAULT NULL,
                `mac` varchar(20) DEFAULT NULL,
                `fecha` datetime NOT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `automatica` tinyint(1) NOT NULL DEFAULT '0',
                `motivo` varchar(255) DEFAULT NULL,
                `periodos` int DEFAULT NULL,
                `adeudo` decimal(10,2) DEFAULT NULL,
                `pendiente` varchar(120) DEFAULT NULL COMMENT 'Que queda por hacer: recoger antena, etc.',
                `pendiente_resuelto` datetime DEFAULT NULL,
                `resuelto_por` varchar(60) DEFAULT NULL,
                `nota` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_baja_pendiente` (`pendiente_resuelto`, `fecha`),
                KEY `idx_baja_cliente` (`cliente_id_original`),
                KEY `idx_baja_archivo` (`archivo_id`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        ' This is set only after the CREATE succeeds. If the CREATE throws, the next call tries
        ' again.
        _verificado = True
    End Sub

    ''' <summary>Registra una baja en la bitácora. Devuelve el id.</summary>
    Public Function Registrar(conn As MySqlConnection,
                              clienteId As Integer, archivoId As Integer,
                              nombre As String, comunidad As String,
                              ip As String, mac As String,
                              motivo As String, periodos As Integer,
                              adeudo As Decimal, pendiente As String,
                              automatica As Boolean) As Integer
        Asegurar(conn)

        Datos.Ejecutar(conn,
            "INSERT INTO baja_bitacora
                (cliente_id_original, archivo_id, nombre, comunidad, ip, mac, fecha, usuario,
                 automatica, motivo, periodos, adeudo, pendiente)
             VALUES (@cliente, @archivo, @nombre, @comunidad, @ip, @mac, @ahora, @usuario,
                     @auto, @motivo, @periodos, @adeudo, @pendiente)",
            Parametros(New Object() {
                "@cliente", clienteId, "@archivo", If(archivoId > 0, CObj(archivoId), DBNull.Value),
                "@nombre", nombre, "@comunidad", comunidad, "@ip", ip, "@mac", mac,
                "@ahora", Date.Now, "@usuario", If(automatica, "(automática)", NombreUsuarioActual),
                "@auto", If(automatica, 1, 0), "@motivo", Recortar(motivo, 255),
                "@periodos", periodos, "@adeudo", adeudo,
                "@pendiente", Recortar(pendiente, 120)}))

        ' LAST_INSERT_ID is tracked per connection, so this must run on the same conn as the
        ' INSERT. The 0 is the fallback handed to EscalarEntero.
        Return EscalarEntero(conn, "SELECT LAST_INSERT_ID()", Nothing, 0)
    End Function

    ''' <summary>
    ''' Siembra las bajas ANTERIORES a que existiera esta bitácora, a
    ''' partir de las que ya están en el baúl. Solo se hace si la
    ''' bitácora está vacía. Así la primera vez que se abra hay
    ''' historial y no una pantalla en blanco.
    ''' </summary>
    Public Sub SembrarDeArchivoHistorico(conn As MySqlConnection)
        ' This forces the CREATE even if the flag is set, so the COUNT below never runs against a
        ' missing table.
        Asegurar(conn, True)
        ' Seeding only happens while the table is empty. If Registrar has already added even one
        ' row, old archive entries are never copied.
        If EscalarEntero(conn, "SELECT COUNT(*) FROM baja_bitacora", Nothing, 0) > 0 Then Exit Sub

        ' Every archive row is copied without a pendiente and with periodos left NULL. An empty or
        ' NULL usuario_baja becomes '(antes)'.
        Datos.Ejecutar(conn,
            "
            INSERT INTO baja_bitacora
                (cliente_id_original, archivo_id, nombre, comunidad, ip, mac, fecha, usuario,
                 automatica, motivo, adeudo)
            SELECT a.cliente_id_original, a.id, a.nombre, a.comunidad, a.ip, a.mac,
                   a.fecha_baja, COALESCE(NULLIF(a.usuario_baja, ''), '(antes)'),
                   0, COALESCE(a.motivo, 'Baja anterior a la bitacora'), a.adeudo_final
              FROM cliente_archivo a", Nothing)
    End Sub

    ''' <summary>
    ''' Deja PENDIENTE una tarea para un folio del baúl. Si el folio aún
    ''' no tiene fila en la bitácora, la crea con los datos del baúl; si
    ''' ya la tiene, pone el pendiente y lo vuelve a abrir.
    ''' </summary>
    Public Sub PonerPendiente(archivoId As Integer, pendiente As String)
        ' Each call opens and closes its own connection, so this can run outside any transaction
        ' the caller holds.
        Using conn As MySqlConnection = AbrirConexion()
            Asegurar(conn)

            ' Este folio no tiene fila todavía (su baja no pasó por
            ' Registrar, por ejemplo una de antes de que existiera esta
            ' bitácora): hay que crearla. Se llena con lo que da el baúl.
            If EscalarEntero(conn, "SELECT COUNT(*) FROM baja_bitacora WHERE archivo_id = @folio",
                             Parametros(New Object() {"@folio", archivoId}), 0) = 0 Then
                ' If the folio does not exist in cliente_archivo, the SELECT returns nothing and
                ' no row is created, without raising an error.
                Datos.Ejecutar(conn,
                    "
                    INSERT INTO baja_bitacora
                        (cliente_id_original, archivo_id, nombre, comunidad, ip, mac, fecha,
                         usuario, automatica, motivo, adeudo, pendiente)
                    SELECT a.cliente_id_original, a.id, a.nombre, a.comunidad, a.ip, a.mac,
                           a.fecha_baja, COALESCE(NULLIF(a.usuario_baja,''), '(antes)'), 0,
                           COALESCE(a.motivo, 'Baja anterior a la bitacora'), a.adeudo_final, @pendiente
                      FROM cliente_archivo a WHERE a.id = @folio",
                    Parametros(New Object() {"@folio", archivoId, "@pendiente", Recortar(pendiente, 120)}))
                ' The new row already has its pendiente and is unresolved, so the UPDATE below is
                ' not needed.
                Exit Sub
            End If

            ' Ya existe: este paso vuelve a quedar pendiente (si antes se
            ' había marcado como hecho, aquí se reabre).
            Datos.Ejecutar(conn,
                "UPDATE baja_bitacora
                        SET pendiente = NULLIF(@pendiente, ''),
                            pendiente_resuelto = NULL, resuelto_por = NULL
                      WHERE archivo_id = @folio",
                Parametros(New Object() {"@folio", archivoId, "@pendiente", Recortar(pendiente, 120)}))
        End Using
    End Sub

    ''' <summary>
    ''' Marca hecho el pendiente de un folio, SI lo tiene. Si no tiene
    ''' nada pendiente, no hace nada.
    ''' </summary>
    Public Sub ResolverPorFolio(archivoId As Integer, nota As String)
        Using conn As MySqlConnection = AbrirConexion()
            Asegurar(conn)
            ' Only pendiente_resuelto is checked, so rows with an empty or NULL pendiente are also
            ' stamped. Rows that were already resolved keep their first date, user and note.
            Datos.Ejecutar(conn,
                "UPDATE baja_bitacora
                    SET pendiente_resuelto = @ahora, resuelto_por = @usuario, nota = @nota
                  WHERE archivo_id = @folio AND pendiente_resuelto IS NULL",
                Parametros(New Object() {
                    "@ahora", Date.Now, "@usuario", NombreUsuarioActual,
                    "@nota", Recortar(nota, 255), "@folio", archivoId}))
        End Using
    End Sub

    ''' <summary>
    ''' El estado del pendiente de un folio, en una línea: pendiente, o
    ''' hecho con su fecha y quién lo hizo. Devuelve "" si no hay nada.
    ''' </summary>
    Public Function EstadoDelFolio(archivoId As Integer) As String
        ' Any error, including a failed connection, returns "", the same as a folio with nothing
        ' pending.
        Try
            Using conn As MySqlConnection = AbrirConexion()
                Asegurar(conn)
                Dim t As DataTable = Datos.Consultar(conn,
                    "SELECT COALESCE(pendiente,'') AS pendiente, pendiente_resuelto,
                            COALESCE(resuelto_por,'') AS quien
                       FROM baja_bitacora WHERE archivo_id = @folio LIMIT 1",
                    Parametros(New Object() {"@folio", archivoId}))
                If t.Rows.Count = 0 Then Return ""
                Dim r As DataRow = t.Rows(0)
                Dim pend As String = Convert.ToString(r("pendiente"))
                ' An empty pendiente means no task at all, even if the resolved columns have
                ' values.
                If pend = "" Then Return ""
                If r.IsNull("pendiente_resuelto") Then Return "PENDIENTE: " & pend
                ' This gives "Recoger antena: hecho el dd/MM/yyyy por <user>". The " por" part is
                ' left out when resuelto_por is empty.
                Return String.Format("{0}: hecho el {1:dd/MM/yyyy}",
                                     pend, Convert.ToDateTime(r("pendiente_resuelto"))) &
                       If(Convert.ToString(r("quien")) = "", "",
                          String.Format(" por {0}", r("quien")))
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Qué pendientes quedan: cada baja con lo que dejó sin hacer y los
    ''' días que lleva esperando, de la más vieja a la más nueva.
    ''' </summary>
    Public Function Pendientes() As DataTable
        Using conn As MySqlConnection = AbrirConexion()
            Asegurar(conn)
            ' DATEDIFF counts calendar days up to the server's NOW(), not elapsed hours. The
            ' oldest baja comes first.
            Return Datos.Consultar(conn,
                "SELECT id, fecha, nombre, comunidad, ip, mac, pendiente, motivo,
                        periodos, adeudo,
                        DATEDIFF(NOW(), fecha) AS dias
                   FROM baja_bitacora
                  WHERE pendiente IS NOT NULL AND pendiente <> ''
                    AND pendiente_resuelto IS NULL
                  ORDER BY fecha", Nothing)
        End Using
    End Function

    Public Function CuantosPendientes() As Integer
        Try
            Using conn As MySqlConnection = AbrirConexion()
                Asegurar(conn)
                ' This uses the same filter as Pendientes, so the count matches the number of rows
                ' that list shows.
                Return EscalarEntero(conn,
                    "SELECT COUNT(*) FROM baja_bitacora
                      WHERE pendiente IS NOT NULL AND pendiente <> '' AND pendiente_resuelto IS NULL",
                    Nothing, 0)
            End Using
        Catch
            ' On any error the count is 0, so a database failure looks the same as having nothing
            ' pending.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' El historial completo: cada baja y, cuando la hubo, si quedó algo
    ''' pendiente y si ya se resolvió.
    ''' </summary>
    Public Function HistorialDeBajas(Optional soloPendientes As Boolean = False) As DataTable
        Using conn As MySqlConnection = AbrirConexion()
            Asegurar(conn)
            ' With soloPendientes, "pendiente <> ''" also drops rows where pendiente is NULL,
            ' because a comparison with NULL is never true.
            Return Datos.Consultar(conn,
                "SELECT id, fecha, nombre, comunidad, ip, mac,
                        IF(automatica = 1, 'automática', 'a mano') AS como,
                        motivo, periodos, adeudo,
                        COALESCE(pendiente, '') AS pendiente,
                        IF(pendiente IS NULL OR pendiente = '', '',
                           IF(pendiente_resuelto IS NULL, 'PENDIENTE',
                              CONCAT('hecho ', DATE_FORMAT(pendiente_resuelto, '%d/%m/%Y')))) AS estado,
                        COALESCE(resuelto_por, '') AS resuelto_por,
                        COALESCE(nota, '') AS nota
                   FROM baja_bitacora" &
                If(soloPendientes, " WHERE pendiente_resuelto IS NULL AND pendiente <> ''", "") &
                " ORDER BY fecha DESC", Nothing)
        End Using
    End Function

    Public Sub Resolver(id As Integer, nota As String)
        Using conn As MySqlConnection = AbrirConexion()
            Asegurar(conn)
            ' This matches by the bitácora id, not by the folio. A row that is already resolved
            ' keeps its first resolution.
            Datos.Ejecutar(conn,
                "UPDATE baja_bitacora
                    SET pendiente_resuelto = @ahora, resuelto_por = @usuario, nota = @nota
                  WHERE id = @id AND pendiente_resuelto IS NULL",
                Parametros(New Object() {
                    "@ahora", Date.Now, "@usuario", NombreUsuarioActual,
                    "@nota", Recortar(nota, 255), "@id", id}))
        End Using
    End Sub

    ''' <summary>
    ''' This returns "" for null or empty text and never trims spaces. EquipoBitacora's Recortar
    ''' behaves differently and returns Nothing.
    ''' </summary>
    Private Function Recortar(texto As String, largo As Integer) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        If texto.Length <= largo Then Return texto
        Return texto.Substring(0, largo)
    End Function

End Module
