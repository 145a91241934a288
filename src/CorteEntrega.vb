Option Strict On
Option Explicit On

Imports MySql.Data.MySqlClient

''' <summary>
''' El "sello" del efectivo: demuestra que lo que entró/salió en
''' efectivo en un periodo está CONTADO y ENTREGADO.
'''
''' El calendario es personal, sin fechas fijas: cada corte barre TODOS
''' los movimientos de efectivo pendientes desde el corte anterior y
''' quedan sellados con el id del corte.
''' </summary>
Public NotInheritable Class CorteEntrega

    ''' <summary>
    ''' Value of forma_pago that marks a payment as cash. Only payments with it enter a closing.
    ''' </summary>
    Public Const FormaEfectivo As Integer = 1

    ''' <summary>
    ''' Only shared members. No instances are created.
    ''' </summary>
    Private Sub New()
    End Sub

    ' ------------------------------------------------------------------
    ' Condiciones SQL (qué renglones cuentan y cuándo)
    ' ------------------------------------------------------------------

    ''' <summary>sin sellar = lo pendiente del corte que se hace;
    ''' sellado = los que ya pertenecen a ese mismo corte.</summary>
    Private Shared Function CondCobro(ByVal t As String, ByVal sellado As Boolean) As String
        ' Sealed rows are matched by closing id alone, and forma_pago is not rechecked.
        If sellado Then
            Return String.Format("{0}corte_caja_id = @corte", t)
        End If
        ' Cobro efectivo pendiente. Sin tope de fecha de CALENDARIO (el corte es
        ' personal, siempre "solo lo nuevo desde el ultimo corte"); lo impide el
        ' corte_caja_id vacio.
        Return String.Format("{0}corte_caja_id IS NULL AND {1}fecha_pago IS NOT NULL AND {2}forma_pago = {3}",
                             t, t, t, FormaEfectivo)
    End Function

    Private Shared Function CondMov(ByVal t As String, ByVal sellado As Boolean) As String
        If sellado Then
            Return String.Format("{0}corte_caja_id = @corte", t)
        End If
        ' Sin tope de fecha de CALENDARIO (el corte es personal): lo impide el
        ' corte_caja_id vacio. El "<= NOW()" solo filtra movimientos agendados
        ' para despues; un ajuste con fecha de hoy ya entra.
        Return String.Format("{0}corte_caja_id IS NULL AND {1}fecha <= NOW()", t, t)
    End Function

    ' ------------------------------------------------------------------
    ' Detalle para contar el fajo: cada cobro o movimiento del periodo.
    ' Columnas: fecha, tipo, folio, de_quien, concepto, importe (+/-)
    ' ------------------------------------------------------------------

    Public Shared Function Detalle(ByVal conn As MySqlConnection, ByVal tx As MySqlTransaction, ByVal corteId As Integer?) As DataTable
        ' With an id, this lists that closing's sealed rows. Without one, it lists what is still
        ' pending.
        Dim sellado As Boolean = corteId.HasValue
        Dim sql As String = String.Format(
            "SELECT * FROM (
                SELECT p.fecha_pago AS fecha, 'Cobro' AS tipo, CAST(p.id AS CHAR) AS folio,
                       COALESCE(c.nombre, CONCAT('Cliente ', p.cliente_id)) AS de_quien,
                       'Mensualidad en efectivo' AS concepto, CAST(COALESCE(p.cantidad, 0) AS DECIMAL(12,2)) AS importe
                  FROM pagos p LEFT JOIN cliente c ON c.id = p.cliente_id
                 WHERE {0}
                UNION ALL
                SELECT a.fecha_pago, 'Cobro', CAST(a.id AS CHAR),
                       CONCAT('Cliente ', a.cliente_id, ' (baja)'),
                       'Mensualidad en efectivo', CAST(COALESCE(a.cantidad, 0) AS DECIMAL(12,2))
                  FROM pagos_archivo a
                 WHERE {1}
                UNION ALL
                SELECT e.fecha, IF(e.cantidad < 0, 'Gasto', 'Ingreso'), CAST(e.id AS CHAR),
                       COALESCE(c.nombre, e.beneficiario, e.nombre, ''),
                       COALESCE(g.descripcion, '(sin concepto)'), CAST(e.cantidad AS DECIMAL(12,2))
                  FROM entradassalidas e
                  LEFT JOIN gastos_concepto g ON g.id = e.concepto_id
                  LEFT JOIN cliente c ON c.id = e.cliente_id
                 WHERE {2} AND e.cantidad <> 0
                UNION ALL
                SELECT x.fecha, IF(x.cantidad < 0, 'Gasto', 'Ingreso'), CAST(x.id AS CHAR),
                       COALESCE(x.beneficiario, x.nombre, ''),
                       COALESCE(g.descripcion, '(sin concepto)'), CAST(x.cantidad AS DECIMAL(12,2))
                  FROM entradassalidas_archivo x
                  LEFT JOIN gastos_concepto g ON g.id = x.concepto_id
                 WHERE {3} AND x.cantidad <> 0
              ) t
              ORDER BY fecha DESC, folio DESC",
            CondCobro("p.", sellado), CondCobro("a.", sellado), CondMov("e.", sellado), CondMov("x.", sellado))

        ' @corte is always bound. For the pending query GetValueOrDefault gives 0, which the
        ' unsealed conditions never reference.
        Return Datos.Consultar(conn, tx, sql, Datos.Parametros("@corte", corteId.GetValueOrDefault()))
    End Function

    ' ------------------------------------------------------------------
    ' Resumen del corte que se está preparando (lo no sellado)
    ' ------------------------------------------------------------------

    Public Class Resumen
        Public Property UltimoCorteId As Integer
        ''' <summary>
        ''' Nothing when no closing exists yet.
        ''' </summary>
        Public Property UltimoCorteFecha As Date?
        Public Property UltimoCortePor As String = ""
        Public Property FondoAnterior As Decimal
        Public Property Cobros As Decimal
        Public Property CobrosCuantos As Integer
        Public Property Ingresos As Decimal
        Public Property IngresosCuantos As Integer
        Public Property Gastos As Decimal
        Public Property GastosCuantos As Integer
        Public Property Detalle As DataTable

        ''' <summary>Lo que debe haber físicamente (puede ser negativo: se
        ''' pagó de la caja sin sobrar nada del periodo anterior).</summary>
        Public ReadOnly Property DebeHaber As Decimal
            Get
                ' Gastos already holds negative amounts, so adding subtracts them. Example: 200 +
                ' 1000 + 50 + (-300) = 950.
                Return FondoAnterior + Cobros + Ingresos + Gastos
            End Get
        End Property
    End Class

    Private Shared Sub Sumar(ByVal r As Resumen, ByVal tabla As DataTable)
        For Each fila As DataRow In tabla.Rows
            Dim importe As Decimal = Convert.ToDecimal(fila("importe"))
            ' Detalle only produces these three tipos. Zero amounts are excluded by the query, so
            ' every movement lands in Ingreso or Gasto.
            Select Case Convert.ToString(fila("tipo"))
                Case "Cobro"
                    r.Cobros += importe
                    r.CobrosCuantos += 1
                Case "Ingreso"
                    r.Ingresos += importe
                    r.IngresosCuantos += 1
                Case "Gasto"
                    r.Gastos += importe
                    r.GastosCuantos += 1
            End Select
        Next
    End Sub

    ''' <summary>Resumen de lo que falta contar/entregar: todo el efectivo
    ''' nuevo desde el último corte.</summary>
    Public Shared Function Pendiente(ByVal conn As MySqlConnection, Optional ByVal tx As MySqlTransaction = Nothing) As Resumen
        Dim r As New Resumen

        ' The newest row by id is taken as the last closing. Its queda_en_caja becomes this
        ' period's starting float.
        Dim ult As DataTable = Datos.Consultar(conn, tx,
            "SELECT id, fecha, COALESCE(usuario, '') AS usuario, COALESCE(queda_en_caja, 0) AS queda
               FROM caja_entrega ORDER BY id DESC LIMIT 1", Nothing)
        ' With no previous closing, UltimoCorteId stays 0, the date stays Nothing and the starting
        ' float is 0.
        If ult.Rows.Count > 0 Then
            r.UltimoCorteId = Convert.ToInt32(ult.Rows(0)("id"))
            r.UltimoCorteFecha = Convert.ToDateTime(ult.Rows(0)("fecha"))
            r.UltimoCortePor = Convert.ToString(ult.Rows(0)("usuario"))
            ' Lo que ese corte dejó en caja es el fondo de partida de este.
            r.FondoAnterior = Convert.ToDecimal(ult.Rows(0)("queda"))
        End If

        ' Sin tope de fecha (el corte es personal): lo que se acumula es, por
        ' definicion, lo que aun no se ha entregado.
        r.Detalle = Detalle(conn, tx, Nothing)
        Sumar(r, r.Detalle)
        Return r
    End Function

    ' ------------------------------------------------------------------
    ' El corte: sella el periodo
    ' ------------------------------------------------------------------

    ''' <summary>La caja se movió entre que se mostró la pantalla y que se
    ''' quiso sellar: llegó un cobro o un movimiento nuevo (o se corrigió
    ''' alguno). Nada se grabó: el corte entero es una sola transacción.</summary>
    Public Class CambioMientrasContaban
        Inherits Exception
        Public Sub New(ByVal visto As Decimal, ByVal ahora As Decimal)
            ' C2 formats with the current culture's currency settings.
            MyBase.New($"Mientras contaban, cambió lo que debe haber: en pantalla decía {visto:C2} y ahora es {ahora:C2} " &
                       "(entró o se corrigió un cobro o un gasto). No se hizo el corte; revisa la lista y vuelve a contar.")
        End Sub
    End Class

    ''' <summary>Sella el periodo. "Cuánto se entregó" y "cuánto quedó de
    ''' fondo" se teclean contados al fajo; la diferencia contra lo que
    ''' debe haber queda registrada en el corte. Devuelve el id del corte.</summary>
    Public Shared Function Hacer(ByVal entrega As String, ByVal entregado As Decimal, ByVal quedaEnCaja As Decimal, ByVal nota As String, ByVal debeHaberVisto As Decimal) As Integer
        Using conn As MySqlConnection = Datos.AbrirConexion()
            ' Si el servidor no tiene aun la tabla de avisos por Telegram
            ' (base sin actualizar), el corte va sin el aviso.
            Dim conRespaldo As Boolean = MigracionesBD.ExisteTabla(conn, "monitoreo_telegram_saliente")
            Using tx As MySqlTransaction = conn.BeginTransaction()
                Try
                    ' Exclusión: dos cajas no sellan el mismo periodo a la vez.
                    Datos.Consultar(conn, tx, "SELECT id FROM caja_entrega ORDER BY id DESC LIMIT 1 FOR UPDATE", Nothing)

                    ' Read inside the transaction and after the lock, so the starting float and
                    ' pending rows match what gets sealed.
                    Dim r As Resumen = Pendiente(conn, tx)

                    Datos.Ejecutar(conn, tx,
                        "INSERT INTO caja_entrega (fecha, usuario, entrega, fondo_anterior, entregado, queda_en_caja, nota, es_arranque)
                         VALUES (NOW(), @usuario, @entrega, @fondo, @entregado, @queda, @nota, 0)",
                        Datos.Parametros("@usuario", Sesion.NombreUsuarioActual,
                                         "@entrega", Recortar(entrega, 80),
                                         "@fondo", r.FondoAnterior,
                                         "@entregado", entregado,
                                         "@queda", quedaEnCaja,
                                         "@nota", Recortar(nota, 255)))
                    ' LAST_INSERT_ID is per connection, so it must run on this same conn. 0 is the
                    ' fallback when there is no value.
                    Dim nuevoId As Integer = Datos.EscalarEntero(conn, tx, "SELECT LAST_INSERT_ID()", Nothing, 0)

                    Dim P As Dictionary(Of String, Object) = Datos.Parametros("@corte", nuevoId)
                    ' These four updates use the same conditions as the pending detail. Movements
                    ' with cantidad 0 are sealed too, even though Detalle never lists them.
                    Datos.Ejecutar(conn, tx, "UPDATE pagos SET corte_caja_id = @corte WHERE " & CondCobro("", False), P)
                    Datos.Ejecutar(conn, tx, "UPDATE pagos_archivo SET corte_caja_id = @corte WHERE " & CondCobro("", False), P)
                    Datos.Ejecutar(conn, tx, "UPDATE entradassalidas SET corte_caja_id = @corte WHERE " & CondMov("", False), P)
                    Datos.Ejecutar(conn, tx, "UPDATE entradassalidas_archivo SET corte_caja_id = @corte WHERE " & CondMov("", False), P)

                    ' Publica los totales por columna del corte creado (para
                    ' que los reportes/historial no tengan que volver a sumar
                    ' el detalle). Se releen despues de sellar: ahora el
                    ' detalle es justo lo que se acaba de marcar.
                    Dim sellado As New Resumen With {.FondoAnterior = r.FondoAnterior}
                    ' Totals are re-read from the rows just stamped. A row that became pending
                    ' after Pendiente ran was still sealed by the updates above, so r could
                    ' undercount.
                    sellado.Detalle = Detalle(conn, tx, nuevoId)
                    Sumar(sellado, sellado.Detalle)
                    ' Si algo se movió entre que se pintó la pantalla y que se
                    ' quiso sellar, NO se sella: lo contado y el corte serían
                    ' cosas distintas. Se aborta el corte completo (nada se
                    ' grabó) y se manda a recargar y contar de nuevo.
                    If sellado.DebeHaber <> debeHaberVisto Then
                        Throw New CambioMientrasContaban(debeHaberVisto, sellado.DebeHaber)
                    End If
                    ' Positive is a surplus, negative a shortfall. Example: debe haber 1500,
                    ' entregado 1200, queda 250 gives -50.
                    Dim diferencia As Decimal = entregado + quedaEnCaja - sellado.DebeHaber

                    Datos.Ejecutar(conn, tx,
                        "UPDATE caja_entrega
                            SET cobros_efectivo = @cobros, cobros_cuantos = @nc,
                                ingresos = @ing, ingresos_cuantos = @ni,
                                gastos = @gas, gastos_cuantos = @ng,
                                debe_haber = @debe, diferencia = @dif
                          WHERE id = @id",
                        Datos.Parametros("@cobros", sellado.Cobros, "@nc", sellado.CobrosCuantos,
                                         "@ing", sellado.Ingresos, "@ni", sellado.IngresosCuantos,
                                         "@gas", sellado.Gastos, "@ng", sellado.GastosCuantos,
                                         "@debe", sellado.DebeHaber, "@dif", diferencia,
                                         "@id", nuevoId))

                    ' El aviso de Telegram se pone en cola dentro de la misma
                    ' transacción que el corte.
                    If conRespaldo Then
                        Datos.Ejecutar(conn, tx,
                            "INSERT INTO monitoreo_telegram_saliente (texto, origen, creado) VALUES (@t, 'app', NOW())",
                            Datos.Parametros("@t", AvisoTelegram.DeEntregaDeEfectivo(nuevoId, entrega, sellado.DebeHaber, entregado, quedaEnCaja, diferencia, sellado.Cobros, sellado.Ingresos, sellado.Gastos, r.FondoAnterior, Sesion.NombreUsuarioActual, Date.Now)))
                    End If

                    ' The queued notice commits with the closing, so it exists only if the closing
                    ' does.
                    tx.Commit()
                    Return nuevoId
                Catch
                    ' A rollback failure is swallowed so that Throw rethrows the original error,
                    ' including CambioMientrasContaban.
                    Try
                        tx.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' ------------------------------------------------------------------
    ' Lo ya sellado
    ' ------------------------------------------------------------------

    ' El DataTable que sale de aqui se ata tal cual a los grids; los
    ' nombres de columna son los que ve la UI.
    Public Shared Function Historial(ByVal conn As MySqlConnection) As DataTable
        ' Un COLABORADOR sólo alcanza el periodo de cobros en curso; NULL = sin tope.
        Dim desde As Object = If(Sesion.EsColaborador, CObj(PerfilesUsuario.InicioDelPeriodoActual()), Nothing)
        Return Datos.Consultar(conn,
            "SELECT id AS corte, fecha, COALESCE(entrega, '') AS entrega, usuario AS recibio,
                    fondo_anterior, cobros_efectivo, ingresos, gastos, debe_haber,
                    entregado, queda_en_caja, diferencia, COALESCE(nota, '') AS nota, es_arranque
               FROM caja_entrega WHERE @desde IS NULL OR fecha >= @desde ORDER BY id DESC",
            Datos.Parametros("@desde", desde))
    End Function

    Public Shared Function QuienesEntregan(ByVal conn As MySqlConnection) As String()
        Dim t As DataTable = Datos.Consultar(conn,
            "SELECT entrega FROM caja_entrega WHERE entrega IS NOT NULL AND entrega <> ''
              GROUP BY entrega ORDER BY MAX(id) DESC LIMIT 30", Nothing)
        ' Returns at most 30 distinct names, most recently used first.
        Return t.Rows.Cast(Of DataRow)().Select(Function(f) Convert.ToString(f("entrega"))).ToArray()
    End Function

    Private Shared Function Recortar(ByVal texto As String, ByVal largo As Integer) As String
        ' Nothing becomes empty, and trimming happens before the length cut, so the limit applies
        ' to the trimmed text.
        Dim s As String = (If(texto, "")).Trim()
        If s.Length <= largo Then Return s
        Return s.Substring(0, largo)
    End Function

End Class
