' Records corrections to cash-cut movements in caja_correccion and lists the ones not yet
' notified. Registrar builds the Telegram message at the moment of the correction with
' AvisoTelegram.DeMovimientoDeCaja and inserts it with avisado = 0, using the caller's connection
' and transaction, so the row is committed or rolled back together with the correction itself.
' PorAvisar reads back every row still at avisado = 0, including that stored message.
Imports MySql.Data.MySqlClient

Public Module CajaCorreccion

    ''' <summary>
    ''' Registrar treats only AccionCancelado as a cancellation, so any other accion,
    ''' AccionCorregido included, gets the "corrected" header in the message.
    ''' </summary>
    Public Const AccionCorregido As String = "CORREGIDO"
    Public Const AccionCancelado As String = "CANCELADO"

    ''' <summary>
    ''' Every row Registrar writes is stored with this estado.
    ''' </summary>
    Public Const EstadoAplicado As String = "APLICADO"

    ''' <summary>
    ''' Guarda la corrección dentro de la transacción del corte, ya con
    ''' su mensaje de aviso armado.
    ''' </summary>
    Public Sub Registrar(conn As MySqlConnection, tx As MySqlTransaction,
                         movimientoId As Integer, clienteId As Object, nombre As String, concepto As String,
                         accion As String, importeAntes As Decimal, importeDespues As Decimal,
                         fechaMovimiento As Object, motivo As String)

        ' El mensaje se arma en este momento, con quién y a qué hora lo
        ' hizo; la fila queda con avisado en 0.
        Dim aviso = AvisoTelegram.DeMovimientoDeCaja(movimientoId, concepto, nombre, importeAntes, importeDespues,
                                    accion = AccionCancelado, motivo,
                                    Sesion.NombreUsuarioActual, Date.Now)
        ' The message is stored whole and built from the uncut nombre and concepto. Only the
        ' nombre, concepto and motivo columns are cut, to 120, 120 and 255 characters.
        Datos.Ejecutar(conn, tx,
                 "INSERT INTO caja_correccion
                (fecha, usuario, movimiento_id, cliente_id, nombre, concepto, accion,
                 importe_antes, importe_despues, fecha_movimiento, motivo, estado,
                 avisado, fecha_resolucion, mensaje)
             VALUES (@fecha, @usuario, @mov, @cli, @nom, @con, @acc,
                     @antes, @despues, @fmov, @mot, @est, 0, NOW(), @msg)",
                 Parametros("@fecha", Date.Now, "@usuario", Sesion.NombreUsuarioActual,
                            "@mov", movimientoId, "@cli", clienteId, "@nom", Recortar(nombre, 120),
                            "@con", Recortar(concepto, 120), "@acc", accion,
                            "@antes", importeAntes, "@despues", importeDespues,
                            "@fmov", fechaMovimiento, "@mot", Recortar(motivo, 255),
                            "@est", EstadoAplicado, "@msg", aviso))
    End Sub

    ''' <summary>
    ''' Todas las correcciones que no se han avisado.
    ''' </summary>
    Public Function PorAvisar(conn As MySqlConnection) As DataTable
        ' A row stays in this result until its avisado stops being 0. Sorting by fecha returns the
        ' rows in the order they were registered.
        Return Datos.Consultar(conn,
                         "SELECT id, fecha, usuario, movimiento_id, cliente_id, nombre, concepto, accion,
                    importe_antes, importe_despues, fecha_movimiento, motivo, mensaje
               FROM caja_correccion WHERE avisado = 0 ORDER BY fecha", Nothing)
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, and longer text keeps its first tope characters. For
    ''' example, a 130-character name with tope 120 keeps characters 0 to 119.
    ''' </summary>
    Private Function Recortar(texto As String, tope As Integer) As String
        If texto Is Nothing Then Return ""
        Return If(texto.Length <= tope, texto, texto.Substring(0, tope))
    End Function

End Module
