''' <summary>
''' Guarda quién entró al programa y cuándo, en la tabla log_login, junto
''' con desde qué versión del programa entró, qué esquema se encontró y
''' contra qué base estaba conectado.
'''
''' Esto no bloquea ni condiciona nada: el dueño sólo ve la información para
''' enterarse. Como prevención, la rutina que registra el login agrega las
''' columnas que le faltan a log_login antes de insertar.
''' </summary>
Public Module BitacoraAcceso

    ''' <summary>
    ''' Set only after every missing column has been added. If an ALTER throws, the flag stays False
    ''' and the next call checks again. It is per process, so each run checks once.
    ''' </summary>
    Private _verificado As Boolean = False

    ''' <summary>
    ''' Las columnas que esta versión quiere en log_login y que el esquema de
    ''' base estándar todavía no trae.
    ''' </summary>
    Private ReadOnly Columnas() As (Nombre As String, Definicion As String) = {
        ("version_app", "varchar(20) DEFAULT NULL COMMENT 'Version del programa con que se entro'"),
        ("esquema_bd", "int DEFAULT NULL COMMENT 'Esquema que traia la base en ese momento'"),
        ("esquema_requerido", "int DEFAULT NULL COMMENT 'Esquema que pedia el programa'"),
        ("base_datos", "varchar(120) DEFAULT NULL COMMENT 'Servidor y base contra los que se entro'")}

    ''' <summary>
    ''' Se asegura de que log_login tenga las columnas de bitácora. Si alguna
    ''' le falta, la agrega; sólo se hace una vez por corrida.
    ''' </summary>
    Public Sub Asegurar(conn As MySql.Data.MySqlClient.MySqlConnection)
        ' In read-only mode the table is never altered, and the flag stays False.
        If variables.SoloConsulta Then Return
        If _verificado Then Return

        For Each c In Columnas
            If Not MigracionesBD.ExisteColumna(conn, "log_login", c.Nombre) Then
                Datos.Ejecutar(conn, String.Format("ALTER TABLE `log_login` ADD COLUMN `{0}` {1}", c.Nombre, c.Definicion), Nothing)
            End If
        Next

        _verificado = True
    End Sub

    ''' <summary>
    ''' Anota, con su propia conexión, que se acaba de entrar (o intentar
    ''' entrar). Nunca lanza error: si el registro no se puede hacer, el
    ''' programa sigue.
    ''' </summary>
    ''' <param name="usuarioNombre">Usuario con el que se probó.</param>
    ''' <param name="exito">Si entró o no.</param>
    ''' <param name="motivo">Sólo cuando falla: qué pasó.</param>
    Public Sub Registrar(usuarioNombre As String, exito As Boolean, motivo As String)
        If variables.SoloConsulta Then Return

        Try
            Using conn = Datos.AbrirConexion()
                ' Must run before the INSERT, which names the four added columns and would fail on
                ' a log_login that lacks them.
                Asegurar(conn)

                Dim identidad As Object = Nothing
                ' A failed schema lookup still lets the login be logged. esquema_bd is stored as
                ' NULL and Consultar shows it as '?'.
                Try
                    identidad = MigracionesBD.EsquemaActual(conn)
                Catch
                End Try

                Datos.Ejecutar(conn,
                      "INSERT INTO log_login
                         (usuario_nombre, ip_origen, dispositivo, exito, motivo_fallo,
                          version_app, esquema_bd, esquema_requerido, base_datos)
                     VALUES (@usuario, @ip, @dispositivo, @exito, @motivo,
                             @version, @esquema, @requerido, @base)",
                      Datos.Parametros(
                          "@usuario", usuarioNombre,
                          "@ip", DireccionLocal(),
                          "@dispositivo", Equipo(),
                          "@exito", If(exito, 1, 0),
                          "@motivo", Recortar(motivo, 255),
                          "@version", ModVersionApp.VersionApp,
                          "@esquema", identidad,
                          "@requerido", ModVersionApp.EsquemaRequerido,
                          "@base", Recortar($"{variables.server}/{variables.bd}", 120)))
            End Using
        Catch
            ' El registro no puede tirar el login ni nada del programa.
        End Try
    End Sub

    ''' <summary>
    ''' Lee la bitácora para verla desde la ventana del dueño.
    ''' </summary>
    Public Function Consultar(desde As Date, hasta As Date,
                              usuario As String, soloFallidos As Boolean) As DataTable
        Using conn = Datos.AbrirConexion()
            Asegurar(conn)
            Dim colVersion = ColumnaLog(conn, "version_app")
            Dim colEsquema = ColumnaLog(conn, "esquema_bd")
            Dim colRequerido = ColumnaLog(conn, "esquema_requerido")
            Dim colBase = ColumnaLog(conn, "base_datos")
            ' Calls Asegurar first, because the SELECT reads the added columns too.
            Return Datos.Consultar(conn,
                      $"SELECT l.fecha, l.usuario_nombre AS usuario,
                        IF(l.exito = 1, 'Entró', 'FALLÓ') AS resultado,
                        COALESCE(l.motivo_fallo,'') AS motivo,
                        COALESCE({colVersion},'') AS version_app,
                        CONCAT(COALESCE({colEsquema}, '?'), ' / ', COALESCE({colRequerido}, '?')) AS esquema,
                        COALESCE({colBase},'') AS base_datos,
                        l.ip_origen, l.dispositivo
                   FROM log_login l
                  WHERE l.fecha >= @desde AND l.fecha < @hasta
                    AND (@usuario = '' OR l.usuario_nombre LIKE @like)
                    AND (@soloFallidos = 0 OR l.exito = 0)
                  ORDER BY l.fecha DESC",
                      Datos.Parametros(
                          "@desde", desde.Date,
                          "@hasta", hasta.Date.AddDays(1),
                          "@usuario", usuario.Trim(),
                          "@like", "%" & usuario.Trim() & "%",
                          "@soloFallidos", If(soloFallidos, 1, 0)))
        End Using
    End Function

    Private Function ColumnaLog(conn As MySql.Data.MySqlClient.MySqlConnection, nombre As String) As String
        If MigracionesBD.ExisteColumna(conn, "log_login", nombre) Then Return "l." & nombre
        Return "NULL"
    End Function

    ''' <summary>
    ''' Tries three sources in order: the local address routed toward the data server, then the
    ''' first IPv4 of the host name, then "desconocida". Only IPv4 addresses are returned.
    ''' </summary>
    Private Function DireccionLocal() As String
        ' Truco: un socket UDP "conectado" hacia el servidor de datos expone
        ' cuál es la interfaz local que se usaría; no se manda nada.
        Try
            Using s As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork,
                                                     System.Net.Sockets.SocketType.Dgram,
                                                     System.Net.Sockets.ProtocolType.Udp)
                s.Connect(variables.server, 9)
                Dim punto = TryCast(s.LocalEndPoint, System.Net.IPEndPoint)
                If punto IsNot Nothing Then Return punto.Address.ToString()
            End Using
        Catch
        End Try

        Try
            For Each ip As System.Net.IPAddress In System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName())
                If ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then Return ip.ToString()
            Next
        Catch
        End Try

        Return "desconocida"
    End Function

    Private Function Equipo() As String
        Try
            ' Trimmed to 255 characters because machine name, user and OS version have no fixed
            ' length.
            Return Recortar($"{System.Environment.MachineName} ({System.Environment.UserName}) · Windows {System.Environment.OSVersion.Version}", 255)
        Catch
            Return "desconocido"
        End Try
    End Function

    ''' <summary>
    ''' Null or empty gives "". Spaces are trimmed before measuring, so a 130-character string with
    ''' spaces at its ends is trimmed first and then cut to its first 120 characters.
    ''' </summary>
    Private Function Recortar(texto As String, largo As Integer) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        Dim limpio = texto.Trim()
        If limpio.Length <= largo Then Return limpio
        Return limpio.Substring(0, largo)
    End Function

End Module
