' Tracks payment extensions per client in the prorroga_pago table. Asegurar creates the table,
' Otorgar grants days after checking what the current billing period still allows, Cancelar
' retires a row and Vigentes lists the active ones. The SQL fragments and VenceSql let other
' queries filter or show clients by whether they have an active extension. Periods are keyed by
' CorteAdeudo.FechaCargoDelMes and the cap comes from MikrotikConfiguracion, so DiasDisponibles,
' Otorgar and the insert all use the same period and limit.
Option Strict On
Option Explicit On

Imports MySql.Data.MySqlClient

Public Module Prorrogas

    ''' <summary>
    ''' Reloads the configuration on every call. Math.Max keeps the cap at 1 or more, so a
    ''' configured 0 or a negative value still allows one day.
    ''' </summary>
    Public Function DiasMaximos() As Integer
        MikrotikConfiguracion.Cargar(False)
        Return Math.Max(1, MikrotikConfiguracion.DiasMaximosProrroga)
    End Function

    ' Requiere el alias c del cliente y el parámetro @hoy.
    Public Const ConProrrogaVigente As String =
        "EXISTS (SELECT 1 FROM prorroga_pago pr
                  WHERE pr.cliente_id = c.id AND pr.cancelada = 0 AND pr.vence >= @hoy)"

    ' La negación de ConProrrogaVigente.
    Public Const SinProrrogaVigente As String =
        "NOT EXISTS (SELECT 1 FROM prorroga_pago pr
                  WHERE pr.cliente_id = c.id AND pr.cancelada = 0 AND pr.vence >= @hoy)"

    ' El vencimiento de la última prórroga vigente de un cliente que tiene
    ' cargos vencidos.
    Public Function VenceSql(tabla As String, Optional columna As String = "id") As String
        ' Unlike the constants, this compares against the server's CURDATE() rather than a @hoy
        ' parameter. It yields NULL unless the client has an active, uncancelled extension and
        ' also appears in vista_cargo_vencido. tabla and columna are concatenated verbatim, so
        ' they must name an alias and column of the outer query.
        Return "(SELECT MAX(pr.vence) FROM prorroga_pago pr " &
               " WHERE pr.cliente_id = " & tabla & "." & columna &
               " AND pr.cancelada = 0" &
               "    AND pr.vence >= CURDATE()" &
               "    AND EXISTS (SELECT 1 FROM vista_cargo_vencido cv" &
               "                 WHERE cv.cliente_id = " & tabla & "." & columna & "))"
    End Function

    ''' <summary>
    ''' CREATE TABLE IF NOT EXISTS makes repeated calls harmless, and the whole step is skipped when
    ''' SoloConsulta is set. idx_prorroga_vigencia follows the cliente_id, cancelada, vence filter
    ''' used by the vigency queries.
    ''' </summary>
    Public Sub Asegurar(conn As MySqlConnection)
        If SoloConsulta Then Return
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `prorroga_pago` (
                `id` int NOT NULL AUTO_INCREMENT,
                `cliente_id` int NOT NULL,
                `periodo` date NOT NULL COMMENT 'Cargo del periodo al que se le dio la prórroga',
                `dias` int NOT NULL,
                `fecha_otorga` datetime NOT NULL,
                `vence` date NOT NULL COMMENT 'Último día en que no se le corta',
                `motivo` varchar(255) DEFAULT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `cancelada` tinyint(1) NOT NULL DEFAULT '0',
                `fecha_cancela` datetime DEFAULT NULL,
                `usuario_cancela` varchar(60) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_prorroga_vigencia` (`cliente_id`, `cancelada`, `vence`),
                KEY `idx_prorroga_periodo` (`periodo`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
    End Sub

    Public Function DiasDisponibles(conn As MySqlConnection, clienteId As Integer, Optional hoy As Date? = Nothing) As Integer
        Dim fecha As Date = If(hoy, Date.Today).Date
        ' Sums every row of the period, cancelled ones included, so cancelling an extension does
        ' not give its days back. Example: with a cap of 5, rows of 2 and 4 days make 6 used, and
        ' Math.Max returns 0 rather than -1.
        Dim usados As Integer = EscalarEntero(conn,
            "SELECT COALESCE(SUM(dias), 0) FROM prorroga_pago
              WHERE cliente_id = @id AND periodo = @periodo",
            Parametros("@id", clienteId, "@periodo", CorteAdeudo.FechaCargoDelMes(fecha)), 0)
        Return Math.Max(0, DiasMaximos() - usados)
    End Function

    Public Function VigenteHasta(conn As MySqlConnection, clienteId As Integer, Optional hoy As Date? = Nothing) As Date?
        Dim fecha As Date = If(hoy, Date.Today).Date
        Dim valor As Object = Escalar(conn,
            "SELECT MAX(vence) FROM prorroga_pago
              WHERE cliente_id = @id AND cancelada = 0 AND vence >= @hoy",
            Parametros("@id", clienteId, "@hoy", fecha))
        ' Returns the latest end date among active extensions, or Nothing when Escalar yields
        ' Nothing.
        If valor Is Nothing Then Return Nothing
        Return Convert.ToDateTime(valor).Date
    End Function

    Public Function Otorgar(conn As MySqlConnection, clienteId As Integer, dias As Integer,
                            motivo As String, Optional hoy As Date? = Nothing) As Date
        ExigirBaseDeOperacion()

        Dim fecha As Date = If(hoy, Date.Today).Date

        ' The checks run in this order: the argument, then an exhausted cap, then a request above
        ' the remainder, so the message names the limit that applies.
        If dias < 1 Then Throw New ArgumentException("La prórroga tiene que ser de al menos un día.")

        Dim disponibles As Integer = DiasDisponibles(conn, clienteId, fecha)
        If disponibles <= 0 Then
            Throw New InvalidOperationException(
                $"Este cliente ya agotó los {DiasMaximos()} día(s) de prórroga de este periodo.")
        End If
        If dias > disponibles Then
            Throw New InvalidOperationException(
                $"Sólo le quedan {disponibles} día(s) de prórroga en este periodo " &
                $"(el tope son {DiasMaximos()}).")
        End If

        ' An extension counts from the later of today and this month's cut date, and it stacks
        ' after an active extension that ends later. Example: with the cut on the 10th, today the
        ' 5th, no active extension and 3 days, it ends on the 13th; with an active extension
        ' ending on the 15th, it ends on the 18th.
        Dim corte As Date = CorteAdeudo.FechaCorteDelMes(fecha)
        Dim baseFecha As Date = If(fecha > corte, fecha, corte)
        Dim vigente As Date? = VigenteHasta(conn, clienteId, fecha)
        Dim aPartir As Date = If(vigente.HasValue AndAlso vigente.Value > baseFecha,
                                 vigente.Value, baseFecha)
        Dim vence As Date = aPartir.AddDays(dias)

        ' The stored period is the same one DiasDisponibles sums, so this row counts against the
        ' next grant. motivo is trimmed and cut to the column's 255 characters.
        Datos.Ejecutar(conn, "INSERT INTO prorroga_pago (cliente_id, periodo, dias, fecha_otorga, vence, motivo, usuario)
             VALUES (@cliente, @periodo, @dias, @ahora, @vence, @motivo, @usuario)",
            Parametros("@cliente", clienteId, "@periodo", CorteAdeudo.FechaCargoDelMes(fecha),
                       "@dias", dias, "@ahora", DateTime.Now, "@vence", vence,
                       "@motivo", Recortar(motivo, 255), "@usuario", NombreUsuarioActual))
        Return vence
    End Function

    Public Sub Cancelar(conn As MySqlConnection, id As Integer)
        ExigirBaseDeOperacion()
        ' The cancelada = 0 guard keeps the first cancellation's date and user if this is called
        ' twice. An unknown id matches no row.
        Datos.Ejecutar(conn, "UPDATE prorroga_pago
                SET cancelada = 1, fecha_cancela = @ahora, usuario_cancela = @usuario
              WHERE id = @id AND cancelada = 0",
            Parametros("@ahora", DateTime.Now, "@usuario", NombreUsuarioActual, "@id", id))
    End Sub

    Public Function Vigentes(conn As MySqlConnection, Optional hoy As Date? = Nothing) As DataTable
        Dim fecha As Date = If(hoy, Date.Today).Date
        ' le_quedan is 0 on an extension's last day, because vence itself is still covered.
        Return Datos.Consultar(conn, "SELECT pr.id, pr.cliente_id, c.nombre AS cliente,
                    COALESCE(com.descripcion,'') AS comunidad,
                    pr.dias, pr.fecha_otorga, pr.vence,
                    DATEDIFF(pr.vence, @hoy) AS le_quedan,
                    COALESCE(pr.motivo,'') AS motivo, COALESCE(pr.usuario,'') AS usuario
               FROM prorroga_pago pr
               INNER JOIN cliente c ON c.id = pr.cliente_id
               LEFT JOIN comunidad com ON com.id = c.id_comunidad
              WHERE pr.cancelada = 0 AND pr.vence >= @hoy
              ORDER BY pr.vence, c.nombre",
            Parametros("@hoy", fecha))
    End Function

    Private Function Recortar(texto As String, largo As Integer) As String
        ' Null or empty input gives an empty string. Otherwise whitespace is trimmed before
        ' cutting, so only visible text counts toward largo.
        If String.IsNullOrEmpty(texto) Then Return ""
        Dim t As String = texto.Trim()
        Return If(t.Length <= largo, t, t.Substring(0, largo))
    End Function

End Module
