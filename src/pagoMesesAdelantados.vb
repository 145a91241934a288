' Records an advance payment of one or more months for the client in `idcliente` and prints a
' receipt for it. On load, the form fills the client data and the payment methods. Each change of
' the month selector runs `ActualizarPreview`, which rebuilds the shared lists of charge dates,
' per-month amounts and the total. `btnRegistrar_Click` writes those lists to `pagos` in one
' transaction. It then has `PrepararRecibo` fill `datosRecibo` and `diasFestivos`, which
' `PrintDocument1_PrintPage` draws in a print preview, so registration depends on a computed
' preview and printing depends on a filled receipt.
Imports System.Globalization
Imports System.Drawing.Printing
Imports MySql.Data.MySqlClient
Imports SistemaAdministrativo.variables

Public Class pagoMesesAdelantados

    ''' <summary>
    ''' Read once when the form is created and reused by every method that opens its own connection.
    ''' </summary>
    Private cadenaConexionBD As String = CadenaConexion()

    ' Estado de la cubierta (válido una vez calculado en el Dialog)
    Private cuotaMensual As Decimal = 0
    ''' <summary>
    ''' Holds charge dates (the `fecha_cargo` values), not the covered months, which are one month
    ''' later. Each index matches the same index in `cantidadesPorMes`.
    ''' </summary>
    Private mesesCubiertos As New List(Of Date)
    Private cantidadesPorMes As New List(Of Decimal)
    ''' <summary>
    ''' Sum of `cantidadesPorMes`, reset and rebuilt by each preview and used by the confirmation,
    ''' the grid total and the receipt.
    ''' </summary>
    Private totalCobrado As Decimal = 0

    ' Datos para el recibo
    Private datosRecibo As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holiday lines already formatted for printing, filled by `PrepararRecibo`.
    ''' </summary>
    Private diasFestivos As New List(Of String)

    Private WithEvents PrintDocument1 As New PrintDocument

    ''' <summary>
    ''' Position-aligned with the combo texts added on load, so reordering either one changes how
    ''' many months are charged.
    ''' </summary>
    Private ReadOnly OpcionesMeses() As Integer = {1, 2, 3, 6, 12}

    Private Sub pagoMesesAdelantados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1
        ' Payments are always dated today; nothing on the form lets the date be changed.
        lblFecha.Text = $"Fecha de pago: {Date.Today:dd/MM/yyyy} (hoy)"
        lblFecha.ForeColor = Color.DimGray

        CargarDatosCliente()
        CargarFormasPago()

        cboMeses.Items.Clear()
        ' The discounts in these texts are labels only; the amount actually charged comes from the
        ' `descuento_adelantado` setting read by `MesesQueSeCobran`.
        cboMeses.Items.AddRange({"1 mes", "2 meses", "3 meses", "6 meses (1/2 mes de descuento)", "12 meses (1 mes de descuento)"})
        ' Setting the index raises `SelectedIndexChanged`, so the first preview is computed here.
        ' This step must follow `CargarDatosCliente`, because the preview needs `cuotaMensual`.
        cboMeses.SelectedIndex = 0
    End Sub

    Private Sub CargarDatosCliente()
        Using conn As New MySqlConnection(cadenaConexionBD)
            conn.Open()
            Dim cmd As New MySqlCommand("SELECT * FROM vista_clientes WHERE clave = @clave", conn)
            cmd.Parameters.AddWithValue("@clave", idcliente)
            Using reader As MySqlDataReader = cmd.ExecuteReader()
                If reader.Read() Then
                    txtClave.Text = reader("Clave").ToString()
                    txtNombre.Text = reader("Nombre").ToString()
                    txtComunidad.Text = reader("Comunidad").ToString()
                    cuotaMensual = Convert.ToDecimal(reader("Cantidad"))
                    ' A client with a zero fee is charged a monthly fee of 300.
                    If cuotaMensual = 0 Then cuotaMensual = 300
                    txtCuota.Text = Format(cuotaMensual, "$ ###0.00")
                Else
                    MessageBox.Show(Me, "Cliente no encontrado.")
                    ' Closing here does not stop the Load handler, which still goes on to fill
                    ' payment methods and the month combo.
                    Me.Close()
                End If
            End Using
        End Using
    End Sub

    Private Sub CargarFormasPago()
        Dim tabla As New DataTable()
        Using conn As New MySqlConnection(cadenaConexionBD)
            conn.Open()
            Dim cmd As New MySqlCommand("SELECT id, descripcion FROM formapagos ORDER BY id", conn)
            Dim dataAdapter As New MySqlDataAdapter(cmd)
            dataAdapter.Fill(tabla)
        End Using
        ' Binding happens after the connection is closed, since the filled `DataTable` no longer
        ' needs it; `SelectedValue` then yields the `id` used when saving.
        cboFormaPago.DataSource = tabla
        cboFormaPago.DisplayMember = "descripcion"
        cboFormaPago.ValueMember = "id"
    End Sub

    Private Sub cboMeses_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboMeses.SelectedIndexChanged
        ActualizarPreview()
    End Sub


    ' Mapeo de opción del combo al número de meses SELECCIONADOS inmediatamente antes del cálculo (Dialog) 
    Private Function NumMesesSeleccionado() As Integer
        Dim idx As Integer = cboMeses.SelectedIndex
        ' When nothing is selected (index -1) or the index is out of range, one month is assumed.
        If idx < 0 OrElse idx >= OpcionesMeses.Length Then Return 1
        Return OpcionesMeses(idx)
    End Function

    ' Primer cargo no pagado del cliente, de manera normal siempre será el próximo mes, primer día
    Private Function ObtenerFechaCargoInicial(conn As MySqlConnection) As Date
        ' If the client has unpaid charges, the advance starts at the earliest one, so pending
        ' months are covered before new ones.
        Using cmd As New MySqlCommand("SELECT MIN(fecha_cargo) FROM pagos WHERE cliente_id = @id AND fecha_pago IS NULL", conn)
            cmd.Parameters.AddWithValue("@id", idcliente)
            Dim resultado = cmd.ExecuteScalar()
            If resultado IsNot Nothing AndAlso Not resultado Is DBNull.Value Then Return Convert.ToDateTime(resultado)
        End Using
        ' With no pending charges, the next charge is the latest existing charge plus one month.
        ' For example, a latest charge on the 4th of month M gives the 4th of month M+1.
        Using cmd As New MySqlCommand("SELECT MAX(fecha_cargo) FROM pagos WHERE cliente_id = @id", conn)
            cmd.Parameters.AddWithValue("@id", idcliente)
            Dim resultado = cmd.ExecuteScalar()
            If resultado IsNot Nothing AndAlso Not resultado Is DBNull.Value Then Return Convert.ToDateTime(resultado).AddMonths(1)
        End Using
        Dim hoy = Date.Today
        ' A client with no charges at all starts on day 4 of the current month.
        Return New Date(hoy.Year, hoy.Month, 4)
    End Function

    ''' <summary>
    ''' Returns how many monthly fees are billed for `numMeses` months. With the setting
    ''' "6:5.5,12:11", 6 months return 5.5, 12 return 11, and 3 months match no pair and return 3.
    ''' </summary>
    Private Function MesesQueSeCobran(numMeses As Integer) As Decimal
        ' Consulta la configuración de descuento para el número de meses seleccionado, si no hay configuración, acepta el número de meses tal cual
        ' ejempo de la configuración en BD:CLAVE: descuento_adelantado, VALOR: 6:5.5,12:11
        Try

            Using conn As New MySqlConnection(cadenaConexionBD)
                conn.Open()
                Using cmd As New MySqlCommand("SELECT valor FROM configuracion WHERE clave = 'descuento_adelantado'", conn)
                    ' `TryCast` gives `Nothing` when there is no row or the value is not a string,
                    ' which falls through to charging every month.
                    Dim valor = TryCast(cmd.ExecuteScalar(), String)
                    If String.IsNullOrWhiteSpace(valor) Then Return CDec(numMeses)
                    For Each par In valor.Split(","c)
                        Dim partes = par.Split(":"c)
                        Dim mesesConDescuento As Integer
                        Dim mesesQueCobran As Decimal
                        ' Malformed pairs are skipped, and the first pair whose month count equals
                        ' `numMeses` wins; the billed count is parsed with the invariant culture,
                        ' so a dot is the decimal separator.
                        If partes.Length = 2 AndAlso
                           Integer.TryParse(partes(0).Trim(), mesesConDescuento) AndAlso
                           Decimal.TryParse(partes(1).Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, mesesQueCobran) AndAlso
                           mesesConDescuento = numMeses Then
                            Return mesesQueCobran
                        End If
                    Next
                End Using
            End Using
        Catch
        End Try
        ' Any error reading the setting is swallowed, and no discount is applied.
        Return CDec(numMeses)
    End Function

    ' Estado del dialog: cada vez que se ejecuta ActualizarPreview, se borran los valores globales de cálculo anterior
    ' y se reemplazan con las nuevas para enlistar los meses a pagar, y posteriormente el número de meses a cobrar
    ' Estas variables globales se usan para el rregistro de los pagos, recibo y mensajes al usuario
    Private Sub ActualizarPreview()
        Try
            Dim numMeses As Integer = NumMesesSeleccionado()
            ' Clearing before the database lookups means a lookup failure leaves the lists empty,
            ' which `btnRegistrar_Click` reports as no months calculated.
            mesesCubiertos.Clear()
            cantidadesPorMes.Clear()


            ' Determinar meses cubiertos y el que llevará la totalidad del descuento 
            Dim fechaInicial As Date
            Using conn As New MySqlConnection(cadenaConexionBD)
                conn.Open()
                fechaInicial = ObtenerFechaCargoInicial(conn)
            End Using

            Dim mesesQueCobran As Decimal = MesesQueSeCobran(numMeses)
            ' With a fee of 300, 6 months billed as 5.5 give a discount of 0.5 × 300 = 150, and 12
            ' months billed as 11 give 300.
            Dim descuento As Decimal = (numMeses - mesesQueCobran) * cuotaMensual
            If descuento < 0 Then descuento = 0
            ' The clamp keeps the last month from going negative. A setting of 12:10 would give
            ' 600, but it is capped to 300, so at most one month's fee is discounted.
            If descuento > cuotaMensual Then descuento = cuotaMensual

            ' Llena la grilla que enlista los meses a pagar
            Dim dt As New DataTable()
            dt.Columns.Add("Mes que cubre")
            dt.Columns.Add("Cantidad")
            Dim cul As New CultureInfo("es-MX")
            ' Reset here because the total accumulates across the loop below.
            totalCobrado = 0
            For i As Integer = 0 To numMeses - 1


                Dim fechaCargo As Date = fechaInicial.AddMonths(i)
                ' Used only for display: a charge dated in one month is shown as covering the
                ' following month.
                Dim mesCubierto As Date = fechaCargo.AddMonths(1)

                ' Almacena fecha (primer día de cada mes) que será cargo_fecha de pagos y cantidad
                Dim cantidadMes As Decimal = cuotaMensual
                ' The whole discount falls on the last month. With 6 months at 300 and a discount
                ' of 150, five rows show 300 and the last shows 150, for a total of 1650.
                If i = numMeses - 1 Then cantidadMes -= descuento
                mesesCubiertos.Add(fechaCargo)
                cantidadesPorMes.Add(cantidadMes)
                totalCobrado += cantidadMes

                ' Muestra label de meses a cubrir
                Dim row As DataRow = dt.NewRow()
                row("Mes que cubre") = mesCubierto.ToString("MMMM yyyy", cul)
                row("Cantidad") = Format(cantidadMes, "$ ###0.00")
                dt.Rows.Add(row)
            Next

            ' Replaces the previous grid contents on every recalculation.
            dgvPreview.DataSource = dt
            txtTotal.Text = Format(totalCobrado, "$ ###0.00")

        Catch ex As Exception
            MessageBox.Show(Me, "Error al calcular el total: " & ex.Message)
        End Try
    End Sub

    Private Sub btnRegistrar_Click(sender As Object, e As EventArgs) Handles btnRegistrar.Click
        ' Guards against registering when no preview has been computed or the preview failed.
        If mesesCubiertos.Count = 0 Then
            MessageBox.Show(Me, "No hay meses calculados.")
            Exit Sub
        End If

        If cboFormaPago.SelectedValue Is Nothing Then
            MessageBox.Show(Me, "Selecciona una forma de pago.")
            Exit Sub
        End If

        If MsgBox("¿Confirmas el cobro de " & mesesCubiertos.Count & " mes(es) por un total de " & Format(totalCobrado, "$ ###0.00") & "?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        ' Dates are passed as yyyy-MM-dd strings; this same string is later parsed back for the
        ' receipt.
        Dim fechaHoy = Date.Today.ToString("yyyy-MM-dd")
        Dim formaPagoId As Integer = Convert.ToInt32(cboFormaPago.SelectedValue)

        ' Guarda o actualiza pago. Si proviene del auto-insert (fecha_pago IS NULL) entonces UPDATE, si no INSERT
        Dim idC As Integer = Convert.ToInt32(variables.idcliente)
        Try
            Using conn As New MySqlConnection(cadenaConexionBD)
                conn.Open()
                ' All month rows and the client update are committed together. Any failure rolls
                ' back and rethrows to the outer `Catch`, which reports that nothing was applied.
                Using trans As MySqlTransaction = conn.BeginTransaction()
                    Try
                        For i As Integer = 0 To mesesCubiertos.Count - 1
                            Dim fechaCargoStr As String = mesesCubiertos(i).ToString("yyyy-MM-dd")
                            Dim cantidadMes As Decimal = cantidadesPorMes(i)

                            ' Verificar si ya existe registro de pago con ese cargo
                            Dim existingId As Integer = 0
                            ' Rows are matched only by client and charge date, not by
                            ' `fecha_pago`, so an existing row is overwritten with today's payment
                            ' whether or not it was already paid.
                            Using chk As New MySqlCommand("SELECT id FROM pagos WHERE cliente_id = @c AND fecha_cargo = @f", conn, trans)
                                chk.Parameters.AddWithValue("@c", idC)
                                chk.Parameters.AddWithValue("@f", fechaCargoStr)
                                Dim res = chk.ExecuteScalar()
                                ' `ExecuteScalar` returns `Nothing` when no row matches, leaving
                                ' `existingId` at 0, which selects the insert branch.
                                If res IsNot Nothing Then existingId = Convert.ToInt32(res)
                            End Using

                            If existingId = 0 Then
                                ' Insertar nuevo registro
                                Using ins As New MySqlCommand("INSERT INTO pagos (cliente_id, fecha_cargo, cantidad, fecha_pago, forma_pago, impreso) " &
                                                              "VALUES (@c, @f, @cant, @fp, @forma, '1')", conn, trans)
                                    ins.Parameters.AddWithValue("@c", idC)
                                    ins.Parameters.AddWithValue("@f", fechaCargoStr)
                                    ins.Parameters.AddWithValue("@cant", cantidadMes)
                                    ins.Parameters.AddWithValue("@fp", fechaHoy)
                                    ins.Parameters.AddWithValue("@forma", formaPagoId)
                                    ins.ExecuteNonQuery()
                                End Using
                            Else
                                ' Actualizar el registro existente
                                Using upd As New MySqlCommand("UPDATE pagos SET cantidad = @cant, fecha_pago = @fp, forma_pago = @forma, impreso = '1' WHERE id = @id", conn, trans)
                                    upd.Parameters.AddWithValue("@cant", cantidadMes)
                                    upd.Parameters.AddWithValue("@fp", fechaHoy)
                                    upd.Parameters.AddWithValue("@forma", formaPagoId)
                                    upd.Parameters.AddWithValue("@id", existingId)
                                    upd.ExecuteNonQuery()
                                End Using
                            End If
                        Next

                        ' Actualizar ult_pago del cliente
                        Using updCliente As New MySqlCommand("UPDATE cliente SET ult_pago = @fp WHERE id = @id", conn, trans)
                            updCliente.Parameters.AddWithValue("@fp", fechaHoy)
                            updCliente.Parameters.AddWithValue("@id", idC)
                            updCliente.ExecuteNonQuery()
                        End Using

                        trans.Commit()
                    Catch
                        trans.Rollback() : Throw
                    End Try
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "Error al registrar el pago, no se aplicó ningún cambio: " & ex.Message)
            Exit Sub
        End Try

        ' The payment is already committed at this point, so failures while preparing or printing
        ' the receipt do not undo it.
        PrepararRecibo(fechaHoy, formaPagoId)
        ' The dictionary stays empty only when `PrepararRecibo` threw before filling it, and its
        ' own error message has already been shown.
        If datosRecibo.Count = 0 Then
            MessageBox.Show(Me, "Pago registrado, pero no se pudo preparar el recibo para impresión.")
            Me.Close()
            Exit Sub
        End If

        ' The preview dialog renders the page by raising `PrintPage` on `PrintDocument1`.
        PrintPreviewDialog1.Document = PrintDocument1
        PrintPreviewDialog1.WindowState = FormWindowState.Maximized
        PrintPreviewDialog1.ShowDialog()
        Me.Close()
    End Sub

    Private Sub PrepararRecibo(fechaPago As String, formaPagoId As Integer)
        Try
            Using conn As New MySqlConnection(cadenaConexionBD)
                conn.Open()
                ' This sets the session's locale for MySQL date names; the receipt's own date
                ' texts are formatted in .NET with the es-MX culture.
                Call New MySqlCommand("SET lc_time_names = 'es_MX'", conn).ExecuteNonQuery()

                ' Obtener nombre de la forma de pago utilizada
                Dim cmdFP As New MySqlCommand("SELECT descripcion FROM formapagos WHERE id = @id", conn)
                cmdFP.Parameters.AddWithValue("@id", formaPagoId)
                ' `Convert.ToString` turns a missing description into an empty string rather than
                ' failing.
                Dim nombreFP As String = Convert.ToString(cmdFP.ExecuteScalar())

                Dim cul As New CultureInfo("es-MX")
                ' Each date is shifted one month forward to show covered months, matching the
                ' preview grid.
                Dim mesPrimero As Date = mesesCubiertos(0).AddMonths(1)
                Dim mesUltimo As Date = mesesCubiertos(mesesCubiertos.Count - 1).AddMonths(1)
                datosRecibo("folio") = mesesCubiertos.Count.ToString() & " mes(es)"
                ' A single month prints as one "month year" text; several print as "first a last".
                datosRecibo("mes") = If(mesesCubiertos.Count = 1, mesPrimero.ToString("MMMM yyyy", cul), mesPrimero.ToString("MMMM yyyy", cul) & " a " & mesUltimo.ToString("MMMM yyyy", cul))

                datosRecibo("fecha_pago") = fechaPago
                datosRecibo("forma_pago") = nombreFP
                datosRecibo("total") = Format(totalCobrado, "$ ###0.00")
                datosRecibo("cliente") = txtNombre.Text
                datosRecibo("comunidad") = txtComunidad.Text
                datosRecibo("clave_cliente") = txtClave.Text

                ' Holidays are limited to the payment year and start from the current date.
                diasFestivos = ObtenerDiasFestivosVigentes(conn, Convert.ToDateTime(fechaPago).Year, Date.Now)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "Error al preparar el recibo: " & ex.Message)
        End Try
    End Sub

    ' días festivos desde fecha impresión hasta fin de año
    Private Function ObtenerDiasFestivosVigentes(conn As MySqlConnection, anio As Integer, fechaImpresion As Date) As List(Of String)
        Dim lista As New List(Of String)
        ' Both filters apply: the date must be in the given year and not before the print date, so
        ' a payment made late in the year may list no holidays.
        Dim cmd As New MySqlCommand("SELECT fecha, descripcion FROM dias_festivos WHERE YEAR(fecha) = @anio AND fecha >= @fecha ORDER BY fecha", conn)
        cmd.Parameters.AddWithValue("@anio", anio)
        cmd.Parameters.AddWithValue("@fecha", fechaImpresion.Date)
        Using reader = cmd.ExecuteReader()
            While reader.Read()
                Dim fecha As Date = reader.GetDateTime("fecha")
                ' Each line reads as weekday, day, "de", month in Spanish, followed by the
                ' holiday's description.
                lista.Add(fecha.ToString("dddd dd 'de' MMMM", New CultureInfo("es-MX")) & ": " & reader("descripcion").ToString())
            End While
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Draws a single page top-down, advancing `y` after each line; `HasMorePages` is never set, so
    ''' only one page is produced.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim g As Graphics = e.Graphics
        Dim y As Integer = 50

        Dim fuenteNormal As New Font("Arial", 10)
        Dim fuenteNegrita As New Font("Arial", 10, FontStyle.Bold)
        Dim fuenteMes As New Font("Arial", 14, FontStyle.Bold)

        ' The logo is optional, but its space is always reserved because `y` advances by 110
        ' either way.
        If IO.File.Exists("C:\sistema\logo.png") Then
            Using logo As Image = Image.FromFile("C:\sistema\logo.png")
                g.DrawImage(logo, 50, y, 100, 100)
            End Using
        End If
        y += 110

        g.DrawString("Recibo (pago adelantado): " & datosRecibo("folio"), fuenteNegrita, Brushes.Black, 180, y)
        ' `CDate` parses the yyyy-MM-dd string stored by `PrepararRecibo` so it can be shown as
        ' dd/MM/yyyy.
        g.DrawString("Fecha de Pago: " & CDate(datosRecibo("fecha_pago")).ToString("dd/MM/yyyy"), fuenteNormal, Brushes.Black, 480, y)

        y += 20
        g.DrawString("Clave Cliente: " & datosRecibo("clave_cliente"), fuenteNormal, Brushes.Black, 180, y)
        y += 20
        g.DrawString("Nombre: " & datosRecibo("cliente"), fuenteNormal, Brushes.Black, 180, y)
        y += 20
        g.DrawString("Comunidad: " & datosRecibo("comunidad"), fuenteNormal, Brushes.Black, 180, y)
        y += 30

        g.DrawLine(Pens.Black, 50, y, 750, y)
        y += 20

        ' Monto grande con mes(es)
        g.DrawString("Meses que cubre: ", fuenteNegrita, Brushes.Black, 180, y)
        g.DrawString(datosRecibo("mes"), fuenteMes, Brushes.Black, 330, y)
        y += 40

        ' Monto grande
        g.DrawString("Forma de pago: " & datosRecibo("forma_pago"), fuenteNormal, Brushes.Black, 180, y)
        g.DrawString("Total: " & datosRecibo("total"), fuenteMes, Brushes.Black, 500, y)
        y += 40

        ' Días festivos restantes
        If diasFestivos.Count > 0 Then
            ' The year printed comes from the payment date, the same year used to select the
            ' holidays.
            g.DrawString("Días no laborables restantes de " & CDate(datosRecibo("fecha_pago")).Year, fuenteNegrita, Brushes.Black, 50, y)
            y += 20
            For Each dia In diasFestivos
                g.DrawString(dia, fuenteNormal, Brushes.Black, 50, y)
                y += 20
            Next
        End If

        ' The fonts are created on each page render and disposed at the end so their GDI handles
        ' are released.
        fuenteNormal.Dispose()
        fuenteNegrita.Dispose()
        fuenteMes.Dispose()
    End Sub

End Class
