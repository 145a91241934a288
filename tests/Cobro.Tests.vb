Imports System.Drawing.Printing
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Cobro from the client screen: pagoClientes (receipts in order, payment reference with
''' the receipt read and uploaded, reactivation, receipt print, Descuento por falla, Ajustar el
''' paquete), IngresosEgresos, ordenes, reiPag, pagoMesesAdelantados,
''' Prórroga and Caja sin cliente from Principal, CierreInstalacion and Ping.
''' </summary>
Public Class CobroTests

    ''' <summary>
    ''' Two overdue 350 receipts are charged by transfer in one click. The receipt image is read for
    ''' folio and amount and uploaded to a rack bound to this test's database, the receipt is
    ''' printed, and the hotspot user cut at the start must come back enabled.
    ''' </summary>
    <Fact>
    Public Sub CobraDosMesesPorTransferenciaConComprobanteLeidoYReactiva()
        Dim base = BaseNueva()
        Sesion.UsuarioWeb = "admin"
        Sesion.ClaveWeb = "admin"
        Dim cuenta = "cobro46"
        ' HotspotCortado leaves the router with a disabled user cobro46, so the last Cortado check
        ' proves the charge reactivated the account rather than finding it already enabled.
        HotspotCortado(cuenta)
        Dim id = NuevoCliente("Cliente Cobro 46", 350D, "10.46.0.10", cuenta)
        Dim cargo = CorteAdeudo.FechaCargoDelMes(Date.Today)
        ' Both receipts fall before this month's charge date, two months and one month back, so
        ' viejo holds the lower id and the earlier month; together they owe 350 + 350 = 700.
        Dim viejo = NuevoCargo(id, cargo.AddMonths(-2), 350D)
        Dim nuevo = NuevoCargo(id, cargo.AddMonths(-1), 350D)
        ' Three lines are drawn into a temporary PNG; the amount line gives the reader 800, stored
        ' later as importe_deposito while importe stays at the 700 owed.
        Dim comprobante = ImagenDeComprobante("BBVA", "Folio: RT46123456", "Importe: $800.00")
        ' Set by the preview rule to the number of receipt pages drawn with ink; stays 0 if no
        ' preview ever opens.
        Dim paginas As Integer = 0

        ' While this block lives, ConfigLocal points at a rack serving this test's database,
        ' message boxes are answered with Yes, and Ventanas answers the other modal windows with
        ' the rules registered below, before the screen opens any of them.
        Using rack As New RackPropio(base), avisos As New Avisos(DialogResult.Yes), ventanas As New Ventanas()
            ' The cashier picks the receipt image; the reader fills the folio and the amount.
            ventanas.Cuando(Of referenciaPagoDialogo)(
                Sub(dlg)
                    Dim folio = Campo(Of TextBox)(dlg, "txtFolio")
                    ' Buscar is queued on the dialog's thread instead of invoked, so this rule
                    ' thread can go straight to polling the folio while the click opens the file
                    ' dialog that the next rule answers.
                    dlg.BeginInvoke(New Action(Sub() Boton(dlg, "Buscar…").PerformClick()))
                    ' Polls for up to 30 seconds; on timeout the failure text carries lblAviso, so
                    ' a reader error shows up instead of only an empty folio.
                    Esperar(Function() EnUI(dlg, Function() folio.Text) <> "", 30,
                            Function() "el lector no llenó el folio: " & EnUI(dlg, Function() Campo(Of Label)(dlg, "lblAviso").Text))
                    EnUI(dlg, Sub() Boton(dlg, "Aceptar").PerformClick())
                End Sub)
            ' The file dialog is matched by its form's type name and its owner, because it does
            ' not appear among the open forms as an OpenFileDialog.
            ventanas.Cuando(Function(f) EsDialogoDeArchivo(Of OpenFileDialog)(f), Sub(f) ElegirArchivo(f, comprobante))
            ' Imprimir closes the preview itself, which lets the screen's modal call return and
            ' the charge finish.
            ventanas.Cuando(Of PrintPreviewDialog)(Sub(vista) paginas = Imprimir(vista))

            Dim pago = Abrir(New pagoClientes(), id)
            Try
                Dim filas = pago.DataGridView1.Rows
                ' One row per unpaid receipt, older month first, which is why index 1 below is the
                ' newer one.
                Assert.Equal(2, filas.Count)
                For Each fila As DataGridViewRow In filas
                    ' Every row gets the form, because each receipt is charged with the form in
                    ' its own cell, as CobraCadaMesConLaFormaElegidaEnSuRenglon shows.
                    fila.Cells("forma_pago").Value = "TRANSFERENCIA"
                Next
                filas(1).Cells("pagar").Value = True
                Application.DoEvents()
                pago.Button1.PerformClick()
            Finally
                ' Closed in Finally so a failed assertion does not leave the screen inside
                ' MDIParent1 for the next test.
                pago.Close()
            End Try
            ' Empty only when no rule failed, no unexpected modal window appeared, and no window
            ' message raised anything other than ObjectDisposedException since this Ventanas was
            ' built.
            Assert.True(ventanas.Todo = "", ventanas.Todo)

            ' Both receipts, set to TRANSFERENCIA above, must be paid today and stored with
            ' forma_pago 2.
            Assert.Equal(2, CInt(Entorno.Valor("SELECT COUNT(*) FROM pagos WHERE cliente_id = @c AND fecha_pago = CURDATE() AND forma_pago = 2", "@c", id)))
            Dim refs = Datos.Consultar("SELECT pago_id, folio, importe, importe_deposito, comprobante FROM pago_referencia WHERE cliente_id = @c ORDER BY pago_id",
                                       Datos.Parametros("@c", id))
            ' One reference row per paid receipt, in pago_id order: viejo first, then nuevo.
            Assert.Equal({viejo, nuevo}, refs.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("pago_id"))))
            Assert.Equal("RT46123456", CStr(refs.Rows(0)("folio")))
            ' importe is the 700 of both receipts together, while importe_deposito is the 800 read
            ' from the image, so the two columns can differ.
            Assert.Equal(700D, CDec(refs.Rows(0)("importe")))
            Assert.Equal(800D, CDec(refs.Rows(0)("importe_deposito")))
            ' The image went up to the rack once, against the first reference.
            Dim archivo = Convert.ToString(refs.Rows(0)("comprobante"))
            Assert.True(archivo <> "" AndAlso File.Exists(Path.Combine(rack.Carpeta, archivo)), avisos.Todo)
            Assert.True(paginas >= 1, "el recibo no se dibujó")
            Assert.Contains("Servicio reactivado", avisos.Todo)
        End Using
        ' The image is deleted only after the screen and the rack are gone; a failed assertion
        ' above leaves it in the temp folder.
        File.Delete(comprobante)
        ' Checked after the block: the router no longer lists cobro46 among the cut users.
        Assert.False(Cortado(cuenta))
    End Sub

    ''' <summary>
    ''' The grid's order rule: ticking a later month alone is refused if the click comes before the
    ''' screen settles, the mark then spreads back to the older month, and unticking the older month
    ''' clears the newer one.
    ''' </summary>
    <Fact>
    Public Sub NoSeCobraUnMesPosteriorAntesQueElAnterior()
        BaseNueva()
        Dim id = NuevoCliente("Cliente Orden 46", 300D)
        Dim cargo = CorteAdeudo.FechaCargoDelMes(Date.Today)
        NuevoCargo(id, cargo.AddMonths(-2), 300D)
        NuevoCargo(id, cargo.AddMonths(-1), 300D)
        Using avisos As New Avisos(DialogResult.Yes), ventanas As New Ventanas()
            Dim pago = Abrir(New pagoClientes(), id)
            Try
                Dim filas = pago.DataGridView1.Rows
                ' Only the newer month, charged before the screen carries the mark to the older one.
                filas(1).Cells("pagar").Value = True
                ' Pressed without DoEvents, so when Button1 checks the order the grid still has
                ' only the newer month ticked.
                pago.Button1.PerformClick()
                Assert.Contains("del más antiguo al más nuevo", avisos.Todo)
                ' Counts paid rows for every client, not just this one: the refusal must leave the
                ' whole table untouched.
                Assert.Equal(0, CInt(Entorno.Valor("SELECT COUNT(*) FROM pagos WHERE fecha_pago IS NOT NULL")))
                ' Once the click settles, the older month is marked with it.
                Application.DoEvents()
                Assert.True(CBool(filas(0).Cells("pagar").Value))
                ' Unmarking the older month unmarks the newer one.
                filas(0).Cells("pagar").Value = False
                Application.DoEvents()
                Assert.False(CBool(filas(1).Cells("pagar").Value))
            Finally
                pago.Close()
            End Try
            Assert.True(ventanas.Todo = "", ventanas.Todo)
        End Using
    End Sub

    ''' <summary>
    ''' The form picked in a row's own cell is the one its receipt is charged with: the older month,
    ''' proposed in BAJA, goes in EFECTIVO.
    ''' </summary>
    <Fact>
    Public Sub CobraCadaMesConLaFormaElegidaEnSuRenglon()
        BaseNueva()
        Dim id = NuevoCliente("Cliente Forma 46", 300D)
        Dim cargo = CorteAdeudo.FechaCargoDelMes(Date.Today)
        Dim viejo = NuevoCargo(id, cargo.AddMonths(-2), 300D)
        Dim nuevo = NuevoCargo(id, cargo.AddMonths(-1), 300D)
        Using avisos As New Avisos(DialogResult.Yes), ventanas As New Ventanas()
            ventanas.Cuando(Of PrintPreviewDialog)(Sub(vista) Imprimir(vista))
            Dim pago = Abrir(New pagoClientes(), id)
            Try
                Dim rejilla = pago.DataGridView1
                ' FormattedValue is what the cashier sees; the older month is proposed as BAJA
                ' before any edit.
                Assert.Equal("BAJA", rejilla.Rows(0).Cells("forma_pago").FormattedValue)
                rejilla.CurrentCell = rejilla.Rows(0).Cells("forma_pago")
                ' BeginEdit(True) makes the cell's ComboBox the EditingControl, so setting
                ' SelectedItem acts like the cashier's own pick in that cell.
                rejilla.BeginEdit(True)
                CType(rejilla.EditingControl, ComboBox).SelectedItem = "EFECTIVO"
                rejilla.Rows(1).Cells("pagar").Value = True
                Application.DoEvents()
                pago.Button1.PerformClick()
            Finally
                pago.Close()
            End Try
            Assert.True(ventanas.Todo = "", ventanas.Todo)
        End Using
        ' Both receipts are expected with forma_pago 1: the older one through the edited cell, the
        ' newer one through whatever its own row holds.
        Assert.Equal({1, 1}, {CInt(Entorno.Valor("SELECT forma_pago FROM pagos WHERE id = @id", "@id", viejo)),
                              CInt(Entorno.Valor("SELECT forma_pago FROM pagos WHERE id = @id", "@id", nuevo))})
    End Sub

    ''' <summary>
    ''' Each of four invalid day counts must bring a message and leave the dialog open with nothing
    ''' stored; six days then lower the 300 receipt to 240, both in the view and on the reloaded
    ''' screen.
    ''' </summary>
    <Fact>
    Public Sub DescuentoPorFallaRechazaDiasFueraDeRangoYBajaElTotal()
        BaseNueva()
        Dim id = NuevoCliente("Cliente Descuento 46", 300D)
        Dim recibo = NuevoCargo(id, CorteAdeudo.FechaCargoDelMes(Date.Today).AddMonths(-1), 300D)
        Using avisos As New Avisos(DialogResult.OK), ventanas As New Ventanas()
            ventanas.Cuando(Of descuentoPago)(
                Sub(dlg)
                    Dim dias = Campo(Of TextBox)(dlg, "txtDias")
                    ' Empty, below the range, above it, and not a number; every press must be
                    ' refused.
                    For Each valor As String In {"", "0", "31", "tres"}
                        EnUI(dlg, Sub()
                                      dias.Text = valor
                                      Campo(Of Button)(dlg, "btnAceptar").PerformClick()
                                  End Sub)
                    Next
                    ' Read while the dialog is still open, so no refused attempt can have written
                    ' a discount.
                    Assert.Equal(0D, CDec(Entorno.Valor("SELECT descuento_monto FROM pagos WHERE id = @id", "@id", recibo)))
                    ' Still shown: a refusal keeps the dialog on screen for another try.
                    Assert.True(EnUI(dlg, Function() dlg.Visible))
                    EnUI(dlg, Sub()
                                  dias.Text = "6"
                                  Campo(Of Button)(dlg, "btnAceptar").PerformClick()
                              End Sub)
                End Sub)
            Dim pago = Abrir(New pagoClientes(), id)
            Try
                ' The discount applies to the receipt under the current cell, here the only row.
                pago.DataGridView1.CurrentCell = pago.DataGridView1.Rows(0).Cells("MES_QUE_CUBRE")
                Boton(pago, "Descuento por falla...").PerformClick()
                Assert.True(ventanas.Todo = "", ventanas.Todo)
                ' Exactly one message per invalid value, so the valid 6 produced none; Avisos(OK)
                ' dismisses each one.
                Assert.Equal(4, avisos.Textos.Count)
                Assert.All(avisos.Textos, Sub(t) Assert.Contains("un número del 1 al 30", t))
                Dim fila = Datos.Consultar("SELECT descuento_monto, descuento_dias, total_a_pagar FROM vista_recibos WHERE id = @id",
                                           Datos.Parametros("@id", recibo)).Rows(0)
                ' The expected 60 equals 300 × 6 / 30, and 300 − 60 = 240 is what the view leaves
                ' to pay.
                Assert.Equal(60D, CDec(fila("descuento_monto")))
                Assert.Equal(6, CInt(fila("descuento_dias")))
                Assert.Equal(240D, CDec(fila("total_a_pagar")))
                ' The screen reloads and charges the discounted amount.
                Assert.Equal(240D, CDec(pago.DataGridView1.Rows(0).Cells("total_a_pagar").Value))
            Finally
                pago.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Moving a client from the 300 plan to the 400 plan rewrites the client, raises its pending
    ''' receipt, records one applied adjustment, and sets the router queue to the new speeds, which
    ''' the screen then reports as matching.
    ''' </summary>
    <Fact>
    Public Sub AjustaElPaqueteConSusRecibosYElRouter()
        BaseNueva()
        Dim ip = "10.46.1.20"
        ' Removing any queue for this IP first means the 3M/20M read at the end can only come from
        ' the adjustment.
        SinColaEnRouter(ip)
        Datos.Ejecutar("INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada) VALUES
                        ('Básico 46', 300, '2M', '10M'), ('Plus 46', 400, '3M', '20M')")
        Dim basico = CInt(Entorno.Valor("SELECT id FROM plan_servicio WHERE nombre = 'Básico 46'"))
        Dim plus = CInt(Entorno.Valor("SELECT id FROM plan_servicio WHERE nombre = 'Plus 46'"))
        Dim id = NuevoCliente("Cliente Paquete 46", 300D, ip)
        ' The client starts on the basic plan with that plan's speeds, so the only change under
        ' test is the move to Plus.
        Datos.Ejecutar("UPDATE cliente SET plan_id = @p, velocidad_subida = '2M', velocidad_bajada = '10M' WHERE id = @id",
                       Datos.Parametros("@p", basico, "@id", id))
        ' One pending receipt at the old 300, which the adjustment must raise to 400.
        Dim recibo = NuevoCargo(id, CorteAdeudo.FechaCargoDelMes(Date.Today).AddMonths(-1), 300D)
        Using avisos As New Avisos(DialogResult.OK), ventanas As New Ventanas()
            ventanas.Cuando(Of ajustePlanDialogo)(
                Sub(dlg) EnUI(dlg, Sub()
                                       ' All three steps run in one Invoke on the dialog's UI
                                       ' thread: new plan by id, a reason, then the confirm
                                       ' button.
                                       Campo(Of ComboBox)(dlg, "cboPlan").SelectedValue = plus
                                       Campo(Of ComboBox)(dlg, "cboMotivo").Text = "El cliente contrató más velocidad"
                                       Campo(Of Button)(dlg, "btnHacerlo").PerformClick()
                                   End Sub))
            Dim pago = Abrir(New pagoClientes(), id)
            Try
                Boton(pago, "Ajustar el paquete...").PerformClick()
                Assert.True(ventanas.Todo = "", ventanas.Todo)
                Assert.Contains("Paquete ajustado", avisos.Todo)
                ' The grid was reloaded after the dialog and now shows the receipt at the new
                ' price.
                Assert.Equal(400D, CDec(pago.DataGridView1.Rows(0).Cells("cantidad").Value))
                ' Read again from the router, whose queue now says "3M/20M" (upload/download): no warning.
                Dim lblPlan = Campo(Of Label)(pago, "lblPlan")
                ' The router is read again in the background; the label is polled for up to 20
                ' seconds until its router part appears, and it must then say the speeds match.
                Esperar(Function() lblPlan.Text.Contains("el router le da"), 20, Function() lblPlan.Text)
                Assert.Contains("coinciden", lblPlan.Text)
            Finally
                pago.Close()
            End Try
        End Using
        Dim cliente = Datos.Consultar("SELECT plan_id, cantidad, velocidad_subida, velocidad_bajada FROM cliente WHERE id = @id",
                                      Datos.Parametros("@id", id)).Rows(0)
        Assert.Equal(plus, CInt(cliente("plan_id")))
        Assert.Equal(400D, CDec(cliente("cantidad")))
        Assert.Equal("20M", CStr(cliente("velocidad_bajada")))
        ' The pending receipt, inserted at 300, now carries 400.
        Assert.Equal(400D, CDec(Entorno.Valor("SELECT cantidad FROM pagos WHERE id = @id", "@id", recibo)))
        Dim ajuste = Datos.Consultar("SELECT plan_antes, plan_despues, estado, cargos_tocados, es_bajada FROM plan_ajuste WHERE cliente_id = @id",
                                     Datos.Parametros("@id", id))
        ' Exactly one adjustment row, so the dialog's confirm did not record it twice.
        Assert.Equal(1, ajuste.Rows.Count)
        Assert.Equal({basico, plus}, {CInt(ajuste.Rows(0)("plan_antes")), CInt(ajuste.Rows(0)("plan_despues"))})
        Assert.Equal("APLICADO", CStr(ajuste.Rows(0)("estado")))
        ' One charge touched, the receipt above; es_bajada must be 0 because 300 → 400 raises the
        ' plan.
        Assert.Equal(1, CInt(ajuste.Rows(0)("cargos_tocados")))
        Assert.Equal(0, CInt(ajuste.Rows(0)("es_bajada")))
        ' Read straight from the router: the queue for the IP now says 3M/20M for upload/download.
        Using mk As New MikrotikServicio()
            Assert.True(mk.Conectar().Exito)
            Assert.Equal("3M/20M", mk.ObtenerColasPorIp()(ip))
        End Using
    End Sub

    ''' <summary>
    ''' An expense typed for a client is stored as a negative movement with the client's name and
    ''' community, its receipt is printed, ult_pago moves to today, and the screen hands control
    ''' back to the client list.
    ''' </summary>
    <Fact>
    Public Sub RegistraUnEgresoDelClienteConSuRecibo()
        BaseNueva()
        Dim id = NuevoCliente("Cliente Egreso 47", 300D)
        Dim paginas As Integer = 0
        Using avisos As New Avisos(DialogResult.Yes), ventanas As New Ventanas()
            ventanas.Cuando(Of PrintPreviewDialog)(Sub(vista) paginas = Imprimir(vista))
            Dim pantalla = Abrir(New IngresosEgresos(), id)
            Try
                pantalla.ComboBox1.SelectedValue = 2 ' GASTO GENERAL (egreso)
                ' Typed as 150; the stored amount below is −150 because the concept chosen is an
                ' expense.
                pantalla.TextBox7.Text = "150"
                pantalla.RichTextBox1.Text = "Devolución de anticipo"
                pantalla.Button1.PerformClick()
                ' After Button1 the screen closes itself and Principal must be visible again.
                DeVueltaALaLista()
            Finally
                pantalla.Close()
                ' Closes the list the screen brought back even when an assertion failed, so the
                ' next test starts without it.
                CerrarPrincipal()
            End Try
            Assert.True(ventanas.Todo = "", ventanas.Todo)
            Assert.Contains("Registro insertado correctamente", avisos.Todo)
        End Using
        ' Nothing as the parameter set, since this query takes no parameters; the whole table must
        ' hold one row.
        Dim mov = Datos.Consultar("SELECT cliente_id, nombre, comunidad, concepto_id, cantidad, descripcion FROM entradassalidas", Nothing)
        Assert.Equal(1, mov.Rows.Count)
        Assert.Equal(id, CInt(mov.Rows(0)("cliente_id")))
        Assert.Equal("Cliente Egreso 47", CStr(mov.Rows(0)("nombre")))
        ' The community is the name NuevoCliente gives every client, Cobro.
        Assert.Equal("Cobro", CStr(mov.Rows(0)("comunidad")))
        Assert.Equal(-150D, CDec(mov.Rows(0)("cantidad")))
        Assert.Equal("Devolución de anticipo", CStr(mov.Rows(0)("descripcion")))
        ' Registering a client movement also sets the client's last-payment date to today.
        Assert.Equal(Date.Today, CDate(Entorno.Valor("SELECT ult_pago FROM cliente WHERE id = @id", "@id", id)))
        Assert.True(paginas >= 1, "el recibo no se dibujó")
    End Sub

    ''' <summary>
    ''' A repair order for a client is saved with its description and type, and with one link row
    ''' for each checked supply, tool and flow, while no inventory row is written.
    ''' </summary>
    <Fact>
    Public Sub GeneraUnaOrdenDeTrabajoConSusInsumos()
        BaseNueva()
        Dim id = NuevoCliente("Cliente Orden 48", 300D)
        ' The checked lists below are filled from these catalogs; the counts at the end expect two
        ' supplies, one tool and one flow.
        Datos.Ejecutar("INSERT INTO tipos_orden (descripcion) VALUES ('Instalación'), ('Reparación')")
        Datos.Ejecutar("INSERT INTO insumos (descripcion) VALUES ('Cable'), ('Conector')")
        Datos.Ejecutar("INSERT INTO herramientas (descripcion) VALUES ('Pinzas')")
        Datos.Ejecutar("INSERT INTO flujos (Descripcion) VALUES ('Alinear antena')")
        Dim reparacion = CInt(Entorno.Valor("SELECT id FROM tipos_orden WHERE descripcion = 'Reparación'"))
        Using avisos As New Avisos(DialogResult.Yes), ventanas As New Ventanas()
            Dim pantalla = Abrir(New ordenes(), id)
            Try
                ' The client's name is already filled in from variables.idcliente when the screen
                ' opens.
                Assert.Equal("Cliente Orden 48", pantalla.TextBox2.Text)
                pantalla.ComboBox1.SelectedValue = reparacion
                pantalla.RichTextBox1.Text = "Cambiar conector de la antena"
                ' Two items in the first list and one each in the third and fourth;
                ' CheckedListBox2 is left untouched.
                pantalla.CheckedListBox1.SetItemChecked(0, True)
                pantalla.CheckedListBox1.SetItemChecked(1, True)
                pantalla.CheckedListBox3.SetItemChecked(0, True)
                pantalla.CheckedListBox4.SetItemChecked(0, True)
                pantalla.Button1.PerformClick()
                DeVueltaALaLista()
            Finally
                pantalla.Close()
                CerrarPrincipal()
            End Try
            Assert.True(ventanas.Todo = "", ventanas.Todo)
            Assert.Contains("creada", avisos.Todo)
        End Using
        Dim orden = Datos.Consultar("SELECT id, cliente_id, nombre, descripcion, tipos_orden_id FROM ordenes", Nothing)
        Assert.Equal(1, orden.Rows.Count)
        Dim idOrden = CInt(orden.Rows(0)("id"))
        Assert.Equal(id, CInt(orden.Rows(0)("cliente_id")))
        Assert.Equal(reparacion, CInt(orden.Rows(0)("tipos_orden_id")))
        Assert.Equal("Cambiar conector de la antena", CStr(orden.Rows(0)("descripcion")))
        Assert.Equal(2, CInt(Entorno.Valor("SELECT COUNT(*) FROM ordenes_insumos WHERE ordenes_id = @o", "@o", idOrden)))
        Assert.Equal(1, CInt(Entorno.Valor("SELECT COUNT(*) FROM ordenes_herramientas WHERE ordenes_id = @o", "@o", idOrden)))
        Assert.Equal(1, CInt(Entorno.Valor("SELECT COUNT(*) FROM ordenes_flujos WHERE ordenes_id = @o", "@o", idOrden)))
        ' Creating the order must not write any inventory rows.
        Assert.Equal(0, CInt(Entorno.Valor("SELECT COUNT(*) FROM ordenes_inventario")))
    End Sub

    ''' <summary>
    ''' The reprint screen offers only the paid receipt and the client's movement, and each of its
    ''' two buttons opens a preview that draws at least one page, without showing any message box.
    ''' </summary>
    <Fact>
    Public Sub ReimprimeUnPagoYUnMovimientoDelCliente()
        BaseNueva()
        Dim id = NuevoCliente("Cliente Estado 50", 300D)
        Dim cargo = CorteAdeudo.FechaCargoDelMes(Date.Today)
        Dim pagado = NuevoCargo(id, cargo.AddMonths(-1), 300D)
        ' Marks the older receipt as paid today with form 1; the current month's receipt stays
        ' unpaid and must not be offered.
        Datos.Ejecutar("UPDATE pagos SET fecha_pago = CURDATE(), forma_pago = 1 WHERE id = @id", Datos.Parametros("@id", pagado))
        NuevoCargo(id, cargo, 300D)
        ' One client movement of 500 with concept 1, which the second grid must show as INGRESO
        ' CONTRATO.
        Datos.Ejecutar("INSERT INTO entradassalidas (cliente_id, nombre, concepto_id, cantidad, descripcion) VALUES (@c, 'x', 1, 500, 'Instalación')",
                       Datos.Parametros("@c", id))
        Dim impresos As New List(Of Integer)
        Using avisos As New Avisos(DialogResult.OK), ventanas As New Ventanas()
            ' Each preview adds its inked page count, so two entries mean two previews were
            ' opened.
            ventanas.Cuando(Of PrintPreviewDialog)(Sub(vista) impresos.Add(Imprimir(vista)))
            Dim pantalla = Abrir(New reiPag(), id)
            Try
                ' Only the paid receipt is offered for reprint.
                Assert.Equal(1, pantalla.DataGridView1.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
                Assert.Equal(pagado, CInt(pantalla.DataGridView1.Rows(0).Cells("id").Value))
                Assert.Equal("EFECTIVO", CStr(pantalla.DataGridView1.Rows(0).Cells("forma_pago").Value))
                pantalla.DataGridView1.CurrentCell = pantalla.DataGridView1.Rows(0).Cells("id")
                ' Button1 reprints the receipt under the first grid's current cell; Button2 below
                ' does the same for the second grid's movement.
                pantalla.Button1.PerformClick()
                Assert.Equal(1, pantalla.DataGridView2.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
                Assert.Equal("INGRESO CONTRATO", CStr(pantalla.DataGridView2.Rows(0).Cells("concepto").Value))
                pantalla.DataGridView2.CurrentCell = pantalla.DataGridView2.Rows(0).Cells("id")
                pantalla.Button2.PerformClick()
            Finally
                pantalla.Close()
            End Try
            Assert.True(ventanas.Todo = "", ventanas.Todo)
            ' No message box at all may appear during the reprints.
            Assert.Equal("", avisos.Todo)
        End Using
        Assert.Equal(2, impresos.Count)
        Assert.All(impresos, Sub(n) Assert.True(n >= 1))
    End Sub

    ''' <summary>
    ''' Paying six months ahead, starting with this month's existing charge, writes six consecutive
    ''' charges paid today, with the last one at half price, and prints the receipt.
    ''' </summary>
    <Fact>
    Public Sub PagaSeisMesesAdelantadosConMedioMesDeDescuento()
        BaseNueva()
        Dim id = NuevoCliente("Cliente Adelantado 51", 300D)
        ' This month's charge is already out: the six months start there and it is not repeated.
        Dim primero = CorteAdeudo.FechaCargoDelMes(Date.Today)
        NuevoCargo(id, primero, 300D)
        Dim paginas As Integer = 0
        Using avisos As New Avisos(DialogResult.Yes), ventanas As New Ventanas()
            ventanas.Cuando(Of PrintPreviewDialog)(Sub(vista) paginas = Imprimir(vista))
            Dim pantalla = Abrir(New pagoMesesAdelantados(), id)
            Try
                pantalla.cboMeses.SelectedIndex = 3 ' 6 meses
                Assert.Equal(6, pantalla.dgvPreview.Rows.Count)
                ' 1650 = 5 × 300 + 150: the sixth month costs half, as the stored amounts below
                ' confirm; the text is compared in the screen's own format.
                Assert.Equal(Format(1650D, "$ ###0.00"), pantalla.txtTotal.Text)
                pantalla.cboFormaPago.SelectedValue = 1
                pantalla.btnRegistrar.PerformClick()
            Finally
                pantalla.Close()
            End Try
            Assert.True(ventanas.Todo = "", ventanas.Todo)
        End Using
        Dim pagos = Datos.Consultar("SELECT fecha_cargo, cantidad, fecha_pago, forma_pago FROM pagos WHERE cliente_id = @c ORDER BY fecha_cargo",
                                    Datos.Parametros("@c", id))
        ' Six consecutive charge dates starting at this month's, which shows the existing charge
        ' was reused rather than inserted again.
        Assert.Equal(Enumerable.Range(0, 6).Select(Function(i) primero.AddMonths(i)),
                     pagos.Rows.Cast(Of DataRow)().Select(Function(r) CDate(r("fecha_cargo"))))
        ' The half-month discount falls on the last month only.
        Assert.Equal({300D, 300D, 300D, 300D, 300D, 150D}, pagos.Rows.Cast(Of DataRow)().Select(Function(r) CDec(r("cantidad"))))
        Assert.All(pagos.Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal(Date.Today, CDate(r("fecha_pago"))))
        Assert.True(paginas >= 1, "el recibo no se dibujó")
    End Sub

    ''' <summary>
    ''' From the client list, a three-day extension is recorded and lifts the router cut; then the
    ''' cash button replaces the list with a screen that registers a movement without a client.
    ''' </summary>
    <Fact>
    Public Sub DesdePrincipalDaProrrogaYRegistraCajaSinCliente()
        BaseNueva()
        Dim cuenta = "cobro53"
        HotspotCortado(cuenta)
        Dim id = NuevoCliente("Cliente Prorroga 53", 300D, "10.53.0.10", cuenta)
        NuevoCargo(id, CorteAdeudo.FechaCargoDelMes(Date.Today).AddMonths(-1), 300D)
        Using avisos As New Avisos(DialogResult.Yes), ventanas As New Ventanas()
            ventanas.Cuando(Of prorrogaDialogo)(
                Sub(dlg) EnUI(dlg, Sub()
                                       Campo(Of NumericUpDown)(dlg, "nudDias").Value = 3
                                       Campo(Of TextBox)(dlg, "txtMotivo").Text = "Paga el viernes con su quincena"
                                       Campo(Of Button)(dlg, "btnAceptar").PerformClick()
                                   End Sub))
            Dim principal = AbrirPrincipal()
            Senalar(principal, id)
            Boton(principal, "Prórroga…").PerformClick()
            Assert.True(ventanas.Todo = "", ventanas.Todo)
            ' Protection starts at today or this month's cut date, whichever is later; if the cut
            ' is the 10th and today is the 5th, three days reach the 13th.
            Dim desde = {Date.Today, CorteAdeudo.FechaCorteDelMes(Date.Today)}.Max()
            Assert.Contains($"queda protegido del corte hasta el {desde.AddDays(3):dd/MM/yyyy}", avisos.Todo)
            Dim prorroga = Datos.Consultar("SELECT dias, vence, motivo FROM prorroga_pago WHERE cliente_id = @c", Datos.Parametros("@c", id))
            Assert.Equal(1, prorroga.Rows.Count)
            Assert.Equal(3, CInt(prorroga.Rows(0)("dias")))
            Assert.Equal(desde.AddDays(3), CDate(prorroga.Rows(0)("vence")))
            ' Granting the extension must also lift the cut HotspotCortado put on the router.
            Assert.False(Cortado(cuenta))

            ' Caja (sin cliente): replaces the client list with the cash screen.
            Boton(principal, "Caja (sin cliente)").PerformClick()
            ' Lets the list close and the cash screen load before MdiChildren is read.
            Application.DoEvents()
            ' Single fails unless exactly one cash screen is among MDIParent1's children.
            Dim caja = SistemaAdministrativo.My.MyProject.Forms.MDIParent1.MdiChildren.OfType(Of CajaGeneral)().Single()
            Try
                ' The client list must be closed or hidden once the cash screen shows.
                Assert.True(principal.IsDisposed OrElse Not principal.Visible)
                Campo(Of ComboBox)(caja, "cboConcepto").SelectedValue = 1 ' INGRESO CONTRATO
                Campo(Of TextBox)(caja, "txtBeneficiario").Text = "Vecino de la comunidad"
                Campo(Of TextBox)(caja, "txtCantidad").Text = "80"
                Campo(Of Button)(caja, "btnRegistrar").PerformClick()
                ' The day's grid now shows the one movement just registered.
                Assert.Equal(1, Campo(Of DataGridView)(caja, "dgvHoy").Rows.Count)
            Finally
                caja.Close()
            End Try
        End Using
        Dim mov = Datos.Consultar("SELECT cliente_id, beneficiario, cantidad, concepto_id FROM entradassalidas", Nothing)
        Assert.Equal(1, mov.Rows.Count)
        ' Registered without a client: cliente_id is NULL and the person's name goes into
        ' beneficiario instead.
        Assert.True(IsDBNull(mov.Rows(0)("cliente_id")))
        Assert.Equal("Vecino de la comunidad", CStr(mov.Rows(0)("beneficiario")))
        Assert.Equal(80D, CDec(mov.Rows(0)("cantidad")))
    End Sub

    ''' <summary>
    ''' Closing an installation picks the equipment from the router's leases in the community's
    ''' range, and the client then becomes active with that IP, MAC, plan and fee, its report is
    ''' closed with a follow-up, and the router gets a queue with the plan's speeds.
    ''' </summary>
    <Fact>
    Public Sub CierraLaInstalacionConElEquipoDelRouter()
        BaseNueva()
        Dim ip = "172.16.54.20", mac = "00:54:00:00:00:20"
        Using mk As New MikrotikServicio()
            Assert.True(mk.Conectar().Exito)
            ' Clears any earlier lease, hotspot user and queue for this MAC and IP, then adds one
            ' bound dynamic lease, the only equipment the closing screen should list.
            mk.Ejecutar($"/ip dhcp-server lease remove [find mac-address=""{mac}""]")
            mk.Ejecutar($"/ip hotspot user remove [find name=""{mac}""]")
            mk.Ejecutar($"/queue simple remove [find target=""{ip}/32""]")
            mk.Ejecutar($"/ip dhcp-server lease add address={ip} mac-address={mac} server=dhcp-clientes dynamic=yes status=bound host-name=LiteBeam-cobro54")
        End Using
        Datos.Ejecutar("INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada) VALUES ('Hogar 54', 350, '2M', '15M')")
        Dim plan = CInt(Entorno.Valor("SELECT id FROM plan_servicio WHERE nombre = 'Hogar 54'"))
        ' A pending client, estatus 2, with no fee yet; closing must take the fee from the plan.
        Dim id = NuevoCliente("Cliente Instalacion 54", 0D, estatus:=2)
        ' Maps the client's community to the 172.16.54 prefix, so the screen reads leases in that
        ' range.
        Datos.Ejecutar("INSERT INTO comunidad_red (comunidad_id, prefijo) SELECT id_comunidad, '172.16.54' FROM cliente WHERE id = @id",
                       Datos.Parametros("@id", id))
        Using avisos As New Avisos(DialogResult.Yes), ventanas As New Ventanas()
            ventanas.Cuando(Of CierreInstalacion)(
                Sub(dlg)
                    ' The screen shows itself while it still reads the router's leases.
                    Dim estado = Campo(Of Label)(dlg, "lblEstadoLeases")
                    ' Waits up to 15 seconds until the status label no longer starts with
                    ' Consultando.
                    Esperar(Function() Not EnUI(dlg, Function() estado.Text).StartsWith("Consultando"), 15, Function() "no leyó los leases")
                    EnUI(dlg, Sub()
                                  Dim leases = Campo(Of DataGridView)(dlg, "dgvLeases")
                                  ' The label text is the failure message, explaining an empty or
                                  ' crowded list.
                                  Assert.True(leases.Rows.Count = 1, estado.Text)
                                  leases.Rows(0).Selected = True
                                  leases.CurrentCell = leases.Rows(0).Cells(0)
                                  Campo(Of ComboBox)(dlg, "cboPlan").SelectedValue = plan
                                  Campo(Of TextBox)(dlg, "txtNota").Text = "Instaló Pedro, antena en el techo"
                                  Campo(Of Button)(dlg, "btnCerrar").PerformClick()
                              End Sub)
                End Sub)
            Dim principal = AbrirPrincipal()
            Try
                Senalar(principal, id)
                Boton(principal, "Cerrar instalación del cliente").PerformClick()
                ' The message boxes are added to the failure text, since a screen error shows up
                ' there.
                Assert.True(ventanas.Todo = "", ventanas.Todo & avisos.Todo)
                Assert.Contains("Instalación cerrada", avisos.Todo)
            Finally
                principal.Close()
            End Try
        End Using
        Dim cliente = Datos.Consultar("SELECT estatus, ip, mac, plan_id, cantidad FROM cliente WHERE id = @id", Datos.Parametros("@id", id)).Rows(0)
        ' estatus moves from 2 to 1, and the lease's IP and MAC are copied to the client.
        Assert.Equal(1, CInt(cliente("estatus")))
        Assert.Equal(ip, CStr(cliente("ip")))
        Assert.Equal(mac, CStr(cliente("mac")))
        Assert.Equal(plan, CInt(cliente("plan_id")))
        Assert.Equal(350D, CDec(cliente("cantidad")))
        Dim reporte = Datos.Consultar("SELECT id, status, respuesta FROM reporte WHERE cliente_id = @id", Datos.Parametros("@id", id))
        Assert.Equal(1, reporte.Rows.Count)
        ' The report ends at status 2, with exactly one follow-up row recording that change.
        Assert.Equal(2, CInt(reporte.Rows(0)("status")))
        Assert.Equal(1, CInt(Entorno.Valor("SELECT COUNT(*) FROM reporte_seguimiento WHERE reporte_id = @r AND status_nuevo = 2", "@r", reporte.Rows(0)("id"))))
        ' The first charge is only checked when today is not past the cut; otherwise this test
        ' sets no expectation for it.
        If Not Facturacion.SeInstaloPasadoElCorte(Date.Today) Then
            Assert.Equal(Facturacion.PrimerCargoDe(Date.Today), CDate(Entorno.Valor("SELECT fecha_cargo FROM pagos WHERE cliente_id = @id", "@id", id)))
        End If
        Using mk As New MikrotikServicio()
            Assert.True(mk.Conectar().Exito)
            ' After closing, the lease appears in the listing called with False, and its MAC is
            ' absent from the one called with True.
            Assert.Contains(mk.ListarLeases(False, "172.16.54"), Function(l) l.Ip = ip AndAlso l.Mac = mac)
            Assert.DoesNotContain(mk.ListarLeases(True, "172.16.54"), Function(l) l.Mac = mac)
            ' The new queue carries the plan's 2M/15M.
            Assert.Equal("2M/15M", mk.ObtenerColasPorIp()(ip))
        End Using
    End Sub

    ''' <summary>
    ''' The ping button refuses an address carrying extra characters before anything runs, and
    ''' starts a real ping process for a valid address without any failure message.
    ''' </summary>
    <Fact>
    Public Sub ElPingDePrincipalSoloSaleAUnaIpValida()
        BaseNueva()
        ' An address with a command separator appended; the screen must refuse it with a message.
        Dim malo = NuevoCliente("Cliente Ping Malo 55", 300D, "127.0.0.1;reboot")
        Dim bueno = NuevoCliente("Cliente Ping 55", 300D, "127.0.0.55")
        Using avisos As New Avisos(DialogResult.OK), ventanas As New Ventanas()
            Dim principal = AbrirPrincipal()
            Try
                Senalar(principal, malo)
                principal.Button8.PerformClick()
                Assert.Contains("caracteres no válidos", avisos.Todo)
                Senalar(principal, bueno)
                principal.Button8.PerformClick()
                ' Polls /proc for up to 3 seconds for a ping process aimed at the good address.
                Esperar(Function() PingA("127.0.0.55"), 3, Function() "no salió el ping: " & avisos.Todo)
                Assert.DoesNotContain("hacer ping", avisos.Todo)
                Assert.True(ventanas.Todo = "", ventanas.Todo)
            Finally
                principal.Close()
            End Try
        End Using
    End Sub

#Region "Ayudas"

    ''' <summary>
    ''' The thread that shows the forms; Esperar pumps messages only when it runs on it, so waits on
    ''' rule threads never touch the message loop.
    ''' </summary>
    Private Shared _hiloDePantallas As Thread
    ''' <summary>
    ''' Makes sure the ThreadException handler is added once per process, although VentanaPrincipal
    ''' runs before every screen.
    ''' </summary>
    Private Shared _conManejador As Boolean
    ''' <summary>
    ''' Shared by all tests and locked because the handler adds to it while Ventanas threads read
    ''' it; each Ventanas reports only the entries added after its own start index.
    ''' </summary>
    Private Shared ReadOnly _errores As New List(Of Exception)

    ''' <summary>A new database, with the main window on screen before any client exists.</summary>
    Private Shared Function BaseNueva() As String
        ' The database name is returned for RackPropio, which needs it to serve the same rows the
        ' test reads.
        Dim base = Entorno.BaseNueva()
        VentanaPrincipal()
        Return base
    End Function

    ''' <summary>
    ''' The admin's permissions and the main window, as the login leaves them. Mono neither loads
    ''' nor shows an MDI child whose parent is hidden.
    ''' </summary>
    Private Shared Sub VentanaPrincipal()
        ' Recorded on every call, so it follows whichever thread the current test runs on.
        _hiloDePantallas = Thread.CurrentThread
        If Not _conManejador Then
            ' Without a handler, Mono ends the application (MDIParent1 included) on any exception
            ' in a window message, e.g. a mouse move that reaches a form already disposed. They
            ' are kept instead, and Ventanas reports those of the program.
            _conManejador = True
            AddHandler Application.ThreadException, Sub(o, e)
                                                        SyncLock _errores
                                                            _errores.Add(e.Exception)
                                                        End SyncLock
                                                    End Sub
        End If
        Entorno.PermisosDelLogin()
        Dim mdi = SistemaAdministrativo.My.MyProject.Forms.MDIParent1
        ' Shown only once; Avisos(Yes) answers any message box that loading the window raises.
        If Not mdi.Visible Then
            Using New Avisos(DialogResult.Yes)
                mdi.Show()
                Application.DoEvents()
            End Using
        End If
        ' Whatever an earlier test or the start left open (the live monitor's timer among them) goes.
        For Each hijo In mdi.MdiChildren.ToList()
            Try
                hijo.Close()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>Opens a client screen as Principal's buttons do (variables.idcliente, then into MDIParent1).</summary>
    Private Shared Function Abrir(Of T As Form)(formulario As T, idCliente As Integer) As T
        VentanaPrincipal()
        ' Set before opening, because the screen takes its client from this shared variable, just
        ' as when opened from Principal.
        variables.idcliente = idCliente
        ' Opened through the permission check with MDIParent1 as parent; the assertion below names
        ' the form if it stayed hidden.
        Sesion.AbrirFormularioConPermiso(formulario.Name, formulario, SistemaAdministrativo.My.MyProject.Forms.MDIParent1)
        Application.DoEvents()
        Assert.True(formulario.Visible, "no se abrió " & formulario.Name)
        Return formulario
    End Function

    ''' <summary>Consulta clientes from the main window's toolbar.</summary>
    Private Shared Function AbrirPrincipal() As Principal
        VentanaPrincipal()
        Dim mdi = SistemaAdministrativo.My.MyProject.Forms.MDIParent1
        mdi.NewToolStripButton.PerformClick()
        Application.DoEvents()
        ' Single fails unless exactly one client list is open.
        Return mdi.MdiChildren.OfType(Of Principal)().Single()
    End Function

    ''' <summary>Selects the client's row in Principal's list.</summary>
    Private Shared Sub Senalar(principal As Principal, idCliente As Integer)
        Dim rejilla = principal.DataGridView1
        ' Single matches on the first cell holding the client id and fails on zero or several
        ' matching rows.
        Dim fila = rejilla.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells(0).Value) = idCliente)
        ' CurrentCell goes to the first visible cell, because a DataGridView refuses a hidden cell
        ' as current.
        rejilla.CurrentCell = fila.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
        fila.Selected = True
        Application.DoEvents()
    End Sub

    ''' <summary>IngresosEgresos and ordenes close and bring the client list back when they finish.</summary>
    Private Shared Sub DeVueltaALaLista()
        Application.DoEvents()
        Dim hijos = SistemaAdministrativo.My.MyProject.Forms.MDIParent1.MdiChildren
        ' Contains fails unless a visible Principal is among the MDI children after the screen
        ' closed.
        Assert.Contains(hijos, Function(f) TypeOf f Is Principal AndAlso f.Visible)
    End Sub

    ''' <summary>Closes the client list that those screens brought back.</summary>
    Private Shared Sub CerrarPrincipal()
        Application.DoEvents()
        ' ToList before closing, since closing a form changes Application.OpenForms.
        For Each f In Application.OpenForms.OfType(Of Principal)().ToList()
            f.Close()
        Next
    End Sub

    Private Shared Function NuevoCliente(nombre As String, cuota As Decimal, Optional ip As String = Nothing,
                                         Optional usuarioMk As String = Nothing, Optional estatus As Integer = 1) As Integer
        ' The community is created on the first call only, and every client goes into it.
        If Entorno.Valor("SELECT id FROM comunidad WHERE descripcion = 'Cobro'") Is Nothing Then
            Datos.Ejecutar("INSERT INTO comunidad (descripcion) VALUES ('Cobro')")
        End If
        Datos.Ejecutar("INSERT INTO cliente (nombre, direccion, telefono, celular, id_comunidad, id_tiposcliente, fecha_alta,
                               estatus, cantidad, ip, usuario_mk)
                        VALUES (@n, 'Calle 1', '5550001', '5550002', (SELECT id FROM comunidad WHERE descripcion = 'Cobro'), 1,
                                CURDATE(), @e, @q, @ip, @mk)",
                       Datos.Parametros("@n", nombre, "@e", estatus, "@q", cuota, "@ip", ip, "@mk", usuarioMk))
        ' MAX(id) picks the newest client with that name when a name repeats.
        Return CInt(Entorno.Valor("SELECT MAX(id) FROM cliente WHERE nombre = @n", "@n", nombre))
    End Function

    Private Shared Function NuevoCargo(cliente As Integer, fecha As Date, cantidad As Decimal) As Integer
        Datos.Ejecutar("INSERT INTO pagos (cliente_id, fecha_cargo, cantidad) VALUES (@c, @f, @q)",
                       Datos.Parametros("@c", cliente, "@f", fecha, "@q", cantidad))
        ' The charge just inserted holds the client's highest id, which the tests use to find it
        ' again.
        Return CInt(Entorno.Valor("SELECT MAX(id) FROM pagos WHERE cliente_id = @c", "@c", cliente))
    End Function

    ''' <summary>A cut hotspot user with that name on the router stand-in.</summary>
    Private Shared Sub HotspotCortado(nombre As String)
        ' Switches MikrotikConfiguracion to Hotspot mode for the rest of the process; nothing here
        ' switches it back.
        MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot
        Using mk As New MikrotikServicio()
            Assert.True(mk.Conectar().Exito)
            ' Removing first lets the add succeed even when an earlier run left the user behind,
            ' so every run starts from one disabled user.
            mk.Ejecutar($"/ip hotspot user remove [find name=""{nombre}""]")
            mk.Ejecutar($"/ip hotspot user add name=""{nombre}"" disabled=yes")
        End Using
        Assert.True(Cortado(nombre))
    End Sub

    ''' <summary>Whether the router lists that hotspot user among the cut ones.</summary>
    Private Shared Function Cortado(nombre As String) As Boolean
        Using mk As New MikrotikServicio()
            Assert.True(mk.Conectar().Exito)
            ' A user counts as cut only if its name matches exactly in the name column of
            ' ListarCortados.
            Return mk.ListarCortados().Rows.Cast(Of DataRow)().Any(Function(r) Convert.ToString(r("name")) = nombre)
        End Using
    End Function

    Private Shared Sub SinColaEnRouter(ip As String)
        Using mk As New MikrotikServicio()
            Assert.True(mk.Conectar().Exito)
            ' Removes any simple queue whose target is this IP as a single /32 address.
            mk.Ejecutar($"/queue simple remove [find target=""{ip}/32""]")
        End Using
    End Sub

    ''' <summary>Whether a ping to that address is running (what the cmd.exe stand-in starts).</summary>
    Private Shared Function PingA(ip As String) As Boolean
        ' Each /proc entry may be a process or something else; entries without a readable cmdline,
        ' or processes that end while read, throw and are skipped.
        For Each carpeta As String In Directory.GetDirectories("/proc")
            Try
                Dim linea = File.ReadAllText(Path.Combine(carpeta, "cmdline")).Replace(ChrW(0), " "c)
                If linea.StartsWith("ping ") AndAlso linea.Contains(" " & ip) Then Return True
            Catch
            End Try
        Next
        Return False
    End Function

    ''' <summary>A receipt image with big printed lines, for the reader (tesseract).</summary>
    Private Shared Function ImagenDeComprobante(ParamArray lineas() As String) As String
        ' A GUID in the file name keeps repeated or parallel runs from sharing one image.
        Dim ruta = Path.Combine(Path.GetTempPath(), $"cobro-comprobante-{Guid.NewGuid():N}.png")
        ' Height grows 80 pixels per line plus 120 of margin, so three lines give a 1000 × 360
        ' image.
        Using bmp As New Bitmap(1000, 120 + 80 * lineas.Length), g = Graphics.FromImage(bmp), letra As New Font(FontFamily.GenericSansSerif, 32)
            g.Clear(Color.White)
            For i = 0 To lineas.Length - 1
                ' Line i starts at y = 60 + 80·i, which leaves room between the 32-point lines.
                g.DrawString(lineas(i), letra, Brushes.Black, 40, 60 + 80 * i)
            Next
            bmp.Save(ruta, Imaging.ImageFormat.Png)
        End Using
        Return ruta
    End Function

    ''' <summary>
    ''' Prints the preview's document the way the preview draws it, page by page onto bitmaps
    ''' (Mono's PrintDocument.Print refuses to start without an installed printer), closes the
    ''' preview and returns how many pages came out with something drawn.
    ''' </summary>
    Private Shared Function Imprimir(vista As PrintPreviewDialog) As Integer
        ' Everything runs on the preview's UI thread, since the document's handlers and the
        ' preview belong to it.
        Return EnUI(vista, Function()
                               Try
                                   Dim documento = vista.Document
                                   Dim dibujadas = 0
                                   Dim hoja As PrintPageEventArgs
                                   ' Begin, each page, then end, in the same order a real print
                                   ' job raises them.
                                   Hacer(documento, "OnBeginPrint", New PrintEventArgs())
                                   Do
                                       ' 850 × 1100 is Letter size in hundredths of an inch, the
                                       ' unit PrintPageEventArgs uses; the margin rectangle leaves
                                       ' 50 on each side.
                                       Using papel As New Bitmap(850, 1100), g = Graphics.FromImage(papel)
                                           g.Clear(Color.White)
                                           hoja = New PrintPageEventArgs(g, New Rectangle(50, 50, 750, 1000), New Rectangle(0, 0, 850, 1100), New PageSettings())
                                           Hacer(documento, "OnPrintPage", hoja)
                                           ' Only pages where something other than white was drawn
                                           ' are counted.
                                           If ConTinta(papel) Then dibujadas += 1
                                       End Using
                                   Loop While hoja.HasMorePages AndAlso dibujadas < 20
                                   Hacer(documento, "OnEndPrint", New PrintEventArgs())
                                   Return dibujadas
                               Finally
                                   ' Closing in Finally lets the screen's modal preview call
                                   ' return even when a page handler throws.
                                   vista.Close()
                               End Try
                           End Function)
    End Function

    Private Shared Function ConTinta(papel As Bitmap) As Boolean
        ' Locked as 32-bit ARGB so that each pixel is one Integer, comparable with
        ' Color.White.ToArgb().
        Dim datos = papel.LockBits(New Rectangle(0, 0, papel.Width, papel.Height), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
        Try
            ' One Integer per pixel, 935,000 for a Letter page; a 32-bit row is exactly 4·width
            ' bytes, so a single Copy reads the whole image.
            Dim pixeles(papel.Width * papel.Height - 1) As Integer
            Runtime.InteropServices.Marshal.Copy(datos.Scan0, pixeles, 0, pixeles.Length)
            Return pixeles.Any(Function(p) p <> Color.White.ToArgb())
        Finally
            papel.UnlockBits(datos)
        End Try
    End Function

    ''' <summary>Mono's file dialogs are a form (CommonDialog's DialogForm) owned by the dialog.</summary>
    Private Shared Function EsDialogoDeArchivo(Of T)(f As Form) As Boolean
        ' Matches on the type name and on the dialog kept in the form's owner field, so a rule can
        ' ask for an OpenFileDialog in particular.
        Return f.GetType().Name = "DialogForm" AndAlso TypeOf Campo(Of Object)(f, "owner") Is T
    End Function

    ''' <summary>Types the path in Mono's file dialog and presses Open.</summary>
    Private Shared Sub ElegirArchivo(f As Form, ruta As String)
        EnUI(f, Sub()
                    Dim dialogo = Campo(Of FileDialog)(f, "owner")
                    ' The path goes into the name box, then the open button's handler runs as if
                    ' it had been clicked.
                    Campo(Of ComboBox)(dialogo, "fileNameComboBox").Text = ruta
                    Hacer(dialogo, "OnClickOpenSaveButton", Nothing, EventArgs.Empty)
                End Sub)
    End Sub

    Private Shared Function Boton(contenedor As Control, texto As String) As Button
        ' First throws if no button has exactly this text, so captions must be copied as written,
        ' with '...' or '…' as each screen shows them.
        Return Todos(Of Button)(contenedor).First(Function(b) b.Text = texto)
    End Function

    ''' <summary>
    ''' Depth first: each control comes before its own children, so Boton finds the outermost match
    ''' first.
    ''' </summary>
    Private Shared Function Todos(Of T As Control)(contenedor As Control) As IEnumerable(Of T)
        Dim lista As New List(Of T)
        For Each c As Control In contenedor.Controls
            If TypeOf c Is T Then lista.Add(CType(c, T))
            lista.AddRange(Todos(Of T)(c))
        Next
        Return lista
    End Function

    Private Shared Sub EnUI(c As Control, accion As Action)
        ' Invoke runs the action on the control's UI thread and blocks until it finishes; rule
        ' threads use it to touch windows safely from outside.
        c.Invoke(accion)
    End Sub

    Private Shared Function EnUI(Of T)(c As Control, funcion As Func(Of T)) As T
        ' Invoke returns Object, so the result is cast back to the function's type.
        Return CType(c.Invoke(funcion), T)
    End Function

    Private Shared Sub Esperar(condicion As Func(Of Boolean), segundos As Integer, falla As Func(Of String))
        ' The deadline is fixed once, and the condition is checked before each sleep, so a
        ' condition already true returns at once.
        Dim limite = DateTime.Now.AddSeconds(segundos)
        Do Until condicion()
            If DateTime.Now > limite Then Throw New TimeoutException(falla())
            Thread.Sleep(100)
            ' Pumps messages only on the forms' thread; on a rule thread, pumping would run
            ' another thread's queue.
            If Thread.CurrentThread Is _hiloDePantallas Then Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Like Avisos, for the other windows a screen opens modally (its dialogs, the print preview,
    ''' the file dialog): each new window that a rule matches gets that rule's action, run on a
    ''' thread of its own (EnUI reaches the window). A failing action is kept in Todo and its window
    ''' closed.
    ''' </summary>
    Private NotInheritable Class Ventanas
        Implements IDisposable
        ''' <summary>
        ''' Rules in registration order; the first rule whose predicate accepts a window gives its
        ''' action.
        ''' </summary>
        Private ReadOnly _reglas As New List(Of KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form)))
        ''' <summary>
        ''' Windows already handed an action, so each window gets one action only; used only by the
        ''' watcher thread.
        ''' </summary>
        Private ReadOnly _vistas As New HashSet(Of Form)
        Private ReadOnly _fallas As New List(Of String)
        Private ReadOnly _hilo As Thread
        Private ReadOnly _desde As Integer
        Private _fin As Boolean

        Public Sub New()
            SyncLock _errores
                _desde = _errores.Count
            End SyncLock
            ' Background, so a watcher left running cannot keep the test process alive.
            _hilo = New Thread(AddressOf Vigilar) With {.IsBackground = True}
            _hilo.Start()
        End Sub

        Public Sub Cuando(Of T As Form)(accion As Action(Of T))
            ' Wraps the typed action in a type test and a cast, so both overloads share one rule
            ' list.
            Cuando(Function(f) TypeOf f Is T, Sub(f) accion(CType(f, T)))
        End Sub

        Public Sub Cuando(regla As Func(Of Form, Boolean), accion As Action(Of Form))
            SyncLock _reglas
                _reglas.Add(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(regla, accion))
            End SyncLock
        End Sub

        ''' <summary>The failed actions, and the exceptions the screens raised meanwhile in their
        ''' messages (but Mono's messages to windows already disposed).</summary>
        Public ReadOnly Property Todo As String
            Get
                Dim lista As New List(Of String)
                SyncLock _fallas
                    lista.AddRange(_fallas)
                End SyncLock
                SyncLock _errores
                    ' ObjectDisposedException entries are left out, since messages reaching
                    ' already disposed windows raise them without a program fault.
                    lista.AddRange(_errores.Skip(_desde).Where(Function(e) Not TypeOf e Is ObjectDisposedException).Select(Function(e) e.ToString()))
                End SyncLock
                ' Failed actions come first, then screen exceptions, one per line; empty means
                ' neither happened.
                Return String.Join(vbLf, lista)
            End Get
        End Property

        Private Sub Vigilar()
            Do Until _fin
                ' Polls every 50 ms; a copy of OpenForms is taken because the collection changes
                ' while windows open and close.
                Thread.Sleep(50)
                Dim abiertas As List(Of Form)
                Try
                    abiertas = Application.OpenForms.Cast(Of Form).ToList()
                Catch
                    ' Reading OpenForms while it changes can throw; the pass is skipped and tried
                    ' again.
                    Continue Do
                End Try
                For Each f In abiertas
                    ' Message boxes are skipped here and left to Avisos; disposed or handle-less
                    ' windows are skipped until they can be invoked.
                    If _vistas.Contains(f) OrElse f.IsDisposed OrElse Not f.IsHandleCreated OrElse f.GetType().Name = "MessageBoxForm" Then Continue For
                    Dim accion As Action(Of Form) = Nothing
                    Try
                        accion = CType(f.Invoke(New Func(Of Action(Of Form))(
                            Function()
                                ' Invisible windows return Nothing and are not added to _vistas,
                                ' so they are checked again once shown.
                                If Not f.Visible Then Return Nothing
                                SyncLock _reglas
                                    ' Predicates run on the window's own thread, so they can read
                                    ' its controls.
                                    Return _reglas.Where(Function(r) r.Key(f)).Select(Function(r) r.Value).FirstOrDefault()
                                End SyncLock
                            End Function)), Action(Of Form))
                    Catch
                        ' A window closing while it is looked at.
                    End Try
                    If accion Is Nothing Then
                        ' A modal window no rule expects (e.g. the receipt preview after a charge
                        ' that should have been refused) is noted and closed, not left hanging.
                        Dim inesperada = False
                        Try
                            inesperada = CBool(f.Invoke(New Func(Of Boolean)(Function() f.Visible AndAlso f.Modal)))
                        Catch
                        End Try
                        ' A non-modal window with no rule, such as an MDI child, is left alone.
                        If Not inesperada Then Continue For
                        accion = Sub(v) Throw New InvalidOperationException("ventana inesperada: " & v.Text)
                    End If
                    ' Added before the thread starts so the next pass does not dispatch the same
                    ' window again.
                    _vistas.Add(f)
                    ' Each action gets its own thread, because it may wait for the window, as
                    ' Esperar does, while the UI thread sits inside the modal call.
                    Dim hilo As New Thread(Sub() Actuar(f, accion)) With {.IsBackground = True}
                    hilo.Start()
                Next
            Loop
        End Sub

        Private Sub Actuar(f As Form, accion As Action(Of Form))
            Try
                accion(f)
            Catch ex As Exception
                SyncLock _fallas
                    _fallas.Add(f.GetType().Name & ": " & ex.ToString())
                End SyncLock
                Try
                    ' Closing lets the screen's modal call return; a window already closed makes
                    ' Invoke throw, which is ignored.
                    f.Invoke(New Action(AddressOf f.Close))
                Catch
                End Try
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stops the watcher after its current pass; action threads already started keep
            ' running in the background.
            _fin = True
        End Sub
    End Class

    ''' <summary>
    ''' A rack server stand-in (stubs/rack.py) of its own, on free ports and on this test's
    ''' database, so the uploaded receipt lands in the rows the test reads (the shared one serves
    ''' the database it was started with). ConfigLocal points at it while alive.
    ''' </summary>
    Private NotInheritable Class RackPropio
        Implements IDisposable
        ''' <summary>
        ''' One folder per instance for uploaded files, deleted on Dispose, so File.Exists checks
        ''' only this test's upload.
        ''' </summary>
        Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), $"cobro-rack-{Guid.NewGuid():N}")
        Private ReadOnly _proceso As Process
        Private ReadOnly _puerto As Integer
        Private ReadOnly _puertoLector As Integer

        Public Sub New(base As String)
            ConfigLocal.Cargar()
            ' The current ports are saved first so that Dispose can put them back.
            _puerto = ConfigLocal.Puerto
            _puertoLector = ConfigLocal.PuertoLector
            Dim puerto = PuertoLibre(), puertoLector = PuertoLibre()
            ' Output and errors are redirected and read asynchronously, so the child never blocks
            ' on a full pipe.
            Dim inicio As New ProcessStartInfo("/usr/bin/python3", """" & BuscarStub("rack.py") & """") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            inicio.EnvironmentVariables("RACK_ESCUCHA") = "127.0.0.1"
            inicio.EnvironmentVariables("RACK_PUERTO") = puerto.ToString()
            inicio.EnvironmentVariables("LECTOR_PUERTO") = puertoLector.ToString()
            inicio.EnvironmentVariables("RACK_CARPETA") = Carpeta
            ' The server is given this test's database and connection data, so uploads land in the
            ' rows the test reads.
            inicio.EnvironmentVariables("WISP_BD") = base
            ' Tesseract's OpenMP threads make one reading take tens of seconds on a busy machine.
            inicio.EnvironmentVariables("OMP_THREAD_LIMIT") = "1"
            inicio.EnvironmentVariables("WISP_BD_HOST") = Entorno.Servidor
            inicio.EnvironmentVariables("WISP_BD_PUERTO") = Entorno.Puerto
            inicio.EnvironmentVariables("WISP_BD_USUARIO") = Entorno.Usuario
            inicio.EnvironmentVariables("WISP_BD_CLAVE") = Entorno.Clave
            _proceso = Process.Start(inicio)
            _proceso.BeginOutputReadLine()
            _proceso.BeginErrorReadLine()
            ' Waits up to 10 seconds for the reader's health URL; ConfigLocal changes only after
            ' it answers, so a failed start leaves the old ports.
            Esperar(Function() Contesta($"http://127.0.0.1:{puertoLector}/salud"), 10, Function() "el rack propio no arrancó")
            ConfigLocal.Puerto = puerto
            ConfigLocal.PuertoLector = puertoLector
        End Sub

        Private Shared Function Contesta(url As String) As Boolean
            Try
                Dim pet = CType(WebRequest.Create(url), HttpWebRequest)
                pet.Proxy = Nothing
                pet.Timeout = 1000
                Using r = pet.GetResponse()
                End Using
                ' Any answer counts, and any exception, an HTTP error status included, means not
                ' yet.
                Return True
            Catch
                Return False
            End Try
        End Function

        Private Shared Function PuertoLibre() As Integer
            ' Port 0 asks the system for any free loopback port, which is read and released at
            ' once.
            Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
            l.Start()
            Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
            Return p
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The ports are restored before the kill, so ConfigLocal is back even if stopping the
            ' process fails.
            ConfigLocal.Puerto = _puerto
            ConfigLocal.PuertoLector = _puertoLector
            Try
                _proceso.Kill()
                _proceso.WaitForExit(3000)
                ' Kill, wait and delete share one Try, so a failure stops the remaining steps
                ' silently.
                Directory.Delete(Carpeta, True)
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>stubs/&lt;archivo&gt;, looked for upwards from the test assembly.</summary>
    Private Shared Function BuscarStub(archivo As String) As String
        ' Starts at the test assembly's folder and climbs one parent at a time until stubs/archivo
        ' exists.
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do While dir IsNot Nothing
            Dim ruta = Path.Combine(dir.FullName, "stubs", archivo)
            If File.Exists(ruta) Then Return ruta
            dir = dir.Parent
        Loop
        ' Reached only when no folder up to the root holds the file.
        Throw New FileNotFoundException("stubs/" & archivo)
    End Function

#End Region

End Class
