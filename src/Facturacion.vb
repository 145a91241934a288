Imports MySql.Data.MySqlClient

''' <summary>
''' Las reglas con las que se cobra la cuota mensual, compartidas por el alta de
''' clientes y por la generación de cargos.
''' </summary>
Public Module Facturacion

    ''' <summary>
    ''' Día de corte: a partir del día siguiente la instalación se considera
    ''' pasada del corte.
    ''' </summary>
    Public Const DiaQuePasaAlSiguienteMes As Integer = 25

    ''' <summary>
    ''' Expresión SQL que deja fuera a los clientes con una instalación aún sin
    ''' hacer: no se les cobra nada hasta que se les instale.
    ''' </summary>
    Public Const SinInstalacionPendiente As String =
        "NOT EXISTS (" & vbLf &
        "             SELECT 1 FROM reporte r" & vbLf &
        "             JOIN reporte_tipo rt ON rt.id = r.tipo_id" & vbLf &
        "             WHERE r.cliente_id = c.id" & vbLf &
        "               AND rt.clave = 'INSTALACION'" & vbLf &
        "               AND r.status <> 2)"

    ''' <summary>
    ''' El primer cargo de quien se instaló en esta fecha (ver
    ''' <see cref="SeInstaloPasadoElCorte"/> para los que se instalaron pasado
    ''' el corte).
    ''' </summary>
    Public Function PrimerCargoDe(fechaInstalacion As DateTime) As DateTime
        ' With charge day 5 and installation on the 27th: the 5th of the next month, then one more
        ' month because 27 > 25.
        Dim cargo As DateTime = CargoQueLeTocaria(fechaInstalacion)
        ' Si se instaló pasado el corte, el cargo se corre al mes siguiente.
        If SeInstaloPasadoElCorte(fechaInstalacion) Then cargo = cargo.AddMonths(1)
        Return cargo
    End Function

    ''' <summary>
    ''' El día de cargo configurado (entre 1 y 28) en el mes de la instalación, o
    ''' en el siguiente si ese día ya pasó.
    ''' </summary>
    Private Function CargoQueLeTocaria(fechaInstalacion As DateTime) As DateTime
        ' Clamped so the day exists in every month: 31 becomes 28, and 0 becomes 1.
        Dim dia As Integer = Math.Min(Math.Max(MikrotikConfiguracion.DiaCargo, 1), 28)
        Dim cargo As DateTime = New DateTime(fechaInstalacion.Year, fechaInstalacion.Month, 1).AddDays(dia - 1)
        ' Installed on the 10th with charge day 5: the 5th of that month, then the 5th of the next
        ' because 10 > 5.
        If fechaInstalacion.Day > dia Then cargo = cargo.AddMonths(1)
        Return cargo
    End Function

    ''' <summary>
    ''' ¿La instalación cayó después del día de corte?
    ''' </summary>
    Public Function SeInstaloPasadoElCorte(fechaInstalacion As DateTime) As Boolean
        ' The 25th itself is still inside the cut; from the 26th on it is past.
        Return fechaInstalacion.Day > DiaQuePasaAlSiguienteMes
    End Function

    ''' <summary>
    ''' Deja en <c>pagos</c> el primer cargo de un cliente recién dado de alta.
    ''' Devuelve la fecha del cargo, o Nothing si no hay nada que cargarle aquí
    ''' (cuota en cero o instalación pasada del corte).
    ''' </summary>
    Public Function GenerarPrimerCargo(conn As MySqlConnection, transaccion As MySqlTransaction,
        clienteId As Integer, fechaInstalacion As DateTime, cuota As Decimal) As DateTime?
        ' A zero or negative fee generates no charge.
        If cuota <= 0 Then Return Nothing

        ' A quien se instaló pasado el corte no se le genera aquí el cargo.
        If SeInstaloPasadoElCorte(fechaInstalacion) Then Return Nothing

        ' Past-the-cut dates already returned above, so this is just CargoQueLeTocaria.
        Dim fechaCargo As DateTime = PrimerCargoDe(fechaInstalacion)
        ' Idempotente: si ya está el cargo de ese mes (un reintento, por ejemplo),
        ' no se vuelve a meter.
        Dim yaExiste As Integer = Datos.EscalarEntero(conn, transaccion,
            "SELECT COUNT(*) FROM pagos WHERE cliente_id = @cliente AND fecha_cargo = @fecha",
            Datos.Parametros("@cliente", clienteId, "@fecha", fechaCargo),
            0)
        ' Returns the date in both cases, so the caller cannot tell a new charge from an existing
        ' one.
        If yaExiste > 0 Then Return fechaCargo

        ' Runs inside the caller's transaction. A rollback there removes this charge too.
        Datos.Ejecutar(conn, transaccion,
            "INSERT INTO pagos (cliente_id, fecha_cargo, cantidad) VALUES (@cliente, @fecha, @cuota)",
            Datos.Parametros("@cliente", clienteId, "@fecha", fechaCargo, "@cuota", cuota))
        Return fechaCargo
    End Function

End Module
