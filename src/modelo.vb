Imports MySql.Data.MySqlClient
Imports System.DateTime

Module modelo

    ''' <summary>
    ''' Read once, when the module is first used.
    ''' </summary>
    Private cadenaConexion As String = variables.CadenaConexion()

    ''' <summary>
    ''' Condición SQL (sobre la tabla 'cliente', alias 'c') de los clientes
    ''' que SÍ se facturan. Es la ÚNICA definición de esta categoría: se usa
    ''' tanto en la generación de cargos (aquí) como en el cuadro de clientes
    ''' (formClientes), de modo que todo concuerde por construcción.
    ''' Se deduce de la categoría, NO de la infraestructura: un cliente de
    ''' enlace (aunque lo tenga físicamente en una torre) SÍ se factura.
    ''' Hoy "Tronkal" = enlace de backbone = no se factura.
    ''' </summary>
    Public Const ClientesQueSeFacturan As String =
        "COALESCE(c.id_tiposcliente, 0) NOT IN
                 (SELECT id FROM tiposcliente WHERE UPPER(TRIM(descripcion)) = 'TRONKAL')"

    ''' <summary>
    ''' La tarifa mínima del catálogo en plan_servicio: es la que se usa de
    ''' RESPALDO cuando un cliente activo llega al cargo sin cuota (cantidad
    ''' NULL o 0). Así no se le manda un pago "en blanco" al cliente: se le
    ''' cobra la tarifa mínima del catálogo y el aviso final lo reporta.
    ''' </summary>
    Private Function TarifaMasBarata(conn As MySqlConnection) As Decimal
        Try
            Using cmd As New MySqlCommand("SELECT MIN(tarifa) FROM plan_servicio WHERE activo = 1", conn)
                Dim r = cmd.ExecuteScalar()
                ' With no active plan, MIN returns NULL and 350 is used. A minimum of 0 or less
                ' also gives 350, while a minimum of 299.00 gives 299.00.
                If r Is Nothing OrElse r Is DBNull.Value Then Return 350D
                Dim val As Decimal = Convert.ToDecimal(r)
                Return If(val > 0D, val, 350D)
            End Using
        Catch
            ' Any failure while reading the catalog also yields 350, so the run continues with
            ' that fallback.
            Return 350D
        End Try
    End Function

    ''' <summary>
    ''' Resultado del proceso de generación de cargos mensuales.
    ''' </summary>
    Public Class ResultadoCargos
        ''' <summary>
        ''' True only after the transaction commits.
        ''' </summary>
        Public Property Corrio As Boolean
        Public Property PagosCreados As Integer
        Public Property CuotasPuestas As Integer
        Public Property CuotaDeRespaldo As Decimal
        Public Property FechaCargo As Date
        Public Property Mensaje As String = ""
        Public Property Falla As String = ""
    End Class

    ''' <summary>
    ''' Genera los CARGOS (pagos con fecha_cargo = primer día del mes) para todos
    ''' los clientes activos a los que le toca este mes y aún no se les ha creado.
    ''' Idempotente: un cliente que ya tiene su pago de ese cargo "se brinca",
    ''' así que ejecutarlo varios días da el mismo resultado que una sola vez.
    ''' A quien le toca cargo pero no tenía cuota (cantidad NULL o 0) se le
    ''' asigna la tarifa mínima de referencia y se deja en su expediente
    ''' (y se reporta para revisión).
    ''' </summary>
    Public Function GenerarCargos() As ResultadoCargos
        Dim res As New ResultadoCargos
        Try
            ' El cargo es siempre el primer día del mes actual de la computadora.
            Dim FechaCargo As Date = CorteAdeudo.FechaCargoDelMes(Today)

            Dim dtClientes As New DataTable
            Using conn As New MySqlConnection(cadenaConexion)
                conn.Open()
                ' Tarifa mínima de referencia: el piso del que no se escapa ningún
                ' cliente activo. Se calcula UNA vez por corrida.
                Dim RefBarata As Decimal = TarifaMasBarata(conn)

                ' The fee updates and payment inserts share this transaction, so a failure on any
                ' customer leaves no payment and no changed fee for anyone that month.
                Using trans As MySqlTransaction = conn.BeginTransaction()
                    Try
                        ' Activos a los que les toca este cargo: ni instalación en
                        ' curso, ni ya tienen su pago de ESTE cargo.
                        Dim qry As String = "
                            SELECT c.id, c.cantidad
                            FROM cliente c
                            WHERE c.estatus = 1
                              AND " & ClientesQueSeFacturan & "
                              AND NOT EXISTS (
             SELECT 1 FROM reporte r
             JOIN reporte_tipo rt ON rt.id = r.tipo_id
             WHERE r.cliente_id = c.id
               AND rt.clave = 'INSTALACION'
               AND r.status <> 2)
                              AND NOT EXISTS (
                                  SELECT 1 FROM pagos p
                                  WHERE p.cliente_id = c.id AND p.fecha_cargo = @fecha
                              )"
                        Using cmd As New MySqlCommand(qry, conn, trans)
                            ' Payments already made on this exact first-of-month date exclude a
                            ' customer. That is what makes repeated runs in the same month create
                            ' nothing new.
                            cmd.Parameters.AddWithValue("@fecha", FechaCargo)
                            Using da As New MySqlDataAdapter(cmd)
                                da.Fill(dtClientes)
                            End Using
                        End Using

                        ' Set before the empty check so the result reports the date that was
                        ' checked even when no payment is created.
                        res.FechaCargo = FechaCargo

                        ' Con 0 clientes a los que les toque este cargo, NO es un
                        ' error: ya se generaron para todos. Solo no hay nada
                        ' que hacer por ahora.
                        If dtClientes.Rows.Count = 0 Then
                            ' Nothing was written yet, so rolling back only closes the
                            ' transaction. Corrio stays False, which the caller treats as "nothing
                            ' to do".
                            trans.Rollback()
                            res.Mensaje = "No hay cuentas nuevas por generar para esta fecha: ya se generaron para todos los clientes activos."
                            Return res
                        End If

                        Dim Puestas As Integer = 0
                        Dim Pagos As Integer = 0

                        ' Por cada cliente se confirma su cuota y se le crea el
                        ' pago del cargo.
                        For Each r As DataRow In dtClientes.Rows
                            Dim ClienteId As Integer = Convert.ToInt32(r("id"))

                            ' NULL and 0 are both treated as "no fee" and go to the fallback
                            ' branch.
                            Dim Cuota As Decimal = If(r.IsNull("cantidad"), 0D, Convert.ToDecimal(r("cantidad")))

                            ' Cliente activo sin cuota confirmada: NO se salta. Se le
                            ' mete la tarifa mínima de referencia a su expediente (y
                            ' se contabiliza para el aviso de revisión), y esa misma
                            ' cuota es la que se le cobra.
                            If Cuota = 0D Then
                                ' Writes the fallback fee into the customer's record. Next month
                                ' the fee is no longer zero, so this customer is charged normally
                                ' and is not counted in Puestas again.
                                Using cmdQuota As New MySqlCommand("UPDATE cliente SET cantidad = @cuota WHERE id = @id", conn, trans)
                                    cmdQuota.Parameters.AddWithValue("@cuota", RefBarata)
                                    cmdQuota.Parameters.AddWithValue("@id", ClienteId)
                                    cmdQuota.ExecuteNonQuery()
                                End Using
                                ' The payment must use the same value written to the record, so
                                ' the fee on file and the amount charged never differ.
                                Cuota = RefBarata
                                Puestas += 1
                            End If

                            ' El pago del cargo lleva la cuota confirmada del
                            ' cliente: eso es lo que se le cobra.
                            Using cmdPago As New MySqlCommand(
                                    "INSERT INTO pagos (cliente_id, fecha_cargo, cantidad) VALUES (@clienteId, @fecha, @cuota)", conn, trans)
                                cmdPago.Parameters.AddWithValue("@clienteId", ClienteId)
                                cmdPago.Parameters.AddWithValue("@fecha", FechaCargo)
                                cmdPago.Parameters.AddWithValue("@cuota", Cuota)
                                cmdPago.ExecuteNonQuery()
                            End Using
                            Pagos += 1
                        Next

                        ' Committed only after every selected customer has its payment row.
                        trans.Commit()

                        ' The message names the month after the charge date. For example, a charge
                        ' dated the 1st of March is reported under April.
                        Dim ProximoCargo As Date = FechaCargo.AddMonths(1)
                        ' Cuentas sin cuota: se respaldaron a la tarifa mínima
                        ' del catálogo y conviene revisarlas por si les toca más.
                        Dim AvisoRespaldo As String = If(Puestas = 0, "",
                            vbCrLf & vbCrLf &
                            $"OJO: {Puestas} cliente(s) estaban activos sin cuota capturada y se les puso la más " &
                            $"barata del catálogo ({RefBarata:C0}). Revísalos: puede que les toque más.")

                        res.Corrio = True
                        res.PagosCreados = Pagos
                        res.CuotasPuestas = Puestas
                        res.CuotaDeRespaldo = RefBarata
                        res.Mensaje = $"Cuentas generadas para {ProximoCargo.ToString("MMMM yyyy")}." & vbCrLf &
                                      $"Pagos creados: {Pagos}" & AvisoRespaldo
                    Catch
                        ' Rolls back, then rethrows so the outer handler records the message in
                        ' Falla. Corrio stays False and both counts stay zero.
                        trans.Rollback()
                        Throw
                    End Try
                End Using
            End Using
        Catch ex As Exception
            res.Falla = ex.Message
        End Try

        Return res
    End Function

    ''' <summary> Envoltura con diálogos para usarse desde botones manuales. </summary>
    Public Sub GenerarCuentas()
        Dim res As ResultadoCargos = GenerarCargos()

        ' Falla is checked first because Corrio is False both on failure and when there was
        ' nothing to generate.
        If res.Falla <> "" Then
            MessageBox.Show(Form.ActiveForm, "Error en el proceso: " & res.Falla, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If Not res.Corrio Then
            MessageBox.Show(Form.ActiveForm, res.Mensaje, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Las cuentas se acaban de generar: se captura la lectura de consumo
        ' y se reinicia el contador para el siguiente mes.
        Dim resumenConsumo As ResumenConsumo = ConsumoMensual.CapturarYReiniciar(res.FechaCargo)
        ' When the consumption summary is Nothing, no extra text is added to the success message.
        Dim avisoConsumo As String = If(resumenConsumo Is Nothing, "", vbCrLf & vbCrLf & resumenConsumo.Mensaje)

        MessageBox.Show(Form.ActiveForm, res.Mensaje & avisoConsumo, "Éxito", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Module
