Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Caja: Corte de caja (EntregaEfectivo from the toolbar, its Telegram notice, history, CSV, print;
''' a COLABORADOR's history only reaches the current period), CajaGeneral, correccionFormaPantalla /
''' correccionFormaDialogo, MoverPago, conciliacionBancaria, cuentasPago / cuentaPagoDialogo, AboutBox1
''' and reportePagosConsolidado.
''' </summary>
Public Class CajaTests

    ''' <summary>
    ''' Cash owed is the previous cut's remaining cash plus today's cash payment, income and
    ''' expense: 100 + 350 + 500 − 120 = 830. The transfer, the unpaid payment and tomorrow's
    ''' expense stay out. The test then hands over 800 and keeps 30, checks the stored cut and the
    ''' marks on each row, the printed paper, the history with its CSV, and the queued notice.
    ''' </summary>
    <Fact>
    Public Sub CorteDeCajaDesdeLaBarra()
        Entorno.BaseNueva()
        ' A GUID in the file name keeps repeated runs from colliding. The file is deleted in
        ' Finally.
        Dim csv = Path.Combine(Path.GetTempPath(), "caja2-cortes-" & Guid.NewGuid().ToString("N") & ".csv")
        Dim impresos As New List(Of String)
        ' The VistaPrevia rule records each print preview's document name in impresos and closes
        ' it, so printing needs no user.
        Using avisos As New Avisos(DialogResult.Yes),
              ventanas As New Ventanas(VistaPrevia(impresos), GuardarComo(csv))
            Dim principal = VentanaPrincipal()
            Dim cliente = NuevoCliente("ANA PRUEBA")
            ' El corte de arranque dejó 100 en caja.
            NuevoCorte(Date.Now.AddDays(-2), 100D, arranque:=True)
            ' forma 1 counts as cash in the amount owed; forma 2 below does not.
            Dim cobro = NuevoPago(cliente, 350D, Date.Today, 1)          ' efectivo: cuenta
            Dim transferencia = NuevoPago(cliente, 400D, Date.Today, 2)  ' transferencia: no es efectivo
            Dim sinPagar = NuevoPago(cliente, 350D, Nothing, Nothing)    ' sin cobrar: no cuenta
            Dim ingreso = NuevoMovimiento(1, 500D, Date.Now.AddHours(-1), "Juan")
            ' Expenses are stored with a negative amount, so they are added, not subtracted.
            Dim gasto = NuevoMovimiento(2, -120D, Date.Now.AddHours(-1), "Ferretería")
            ' Dated tomorrow, so it falls after the moment of the cut and is not counted.
            Dim agendado = NuevoMovimiento(2, -70D, Date.Now.AddDays(1), "Mañana")

            Sesion.Permisos("repCorte") = True
            principal.ToolStripButton1.PerformClick()
            ' Single() also asserts that exactly one cut window is open.
            Dim corte = principal.MdiChildren.OfType(Of EntregaEfectivo)().Single()
            Try
                ' Compared as a currency string because the screen shows it in the current
                ' culture.
                Assert.Equal(830D.ToString("C2"), Campo(Of Label)(corte, "lblDebe").Text)
                Campo(Of ComboBox)(corte, "cboEntrega").Text = "Pedro"
                Campo(Of TextBox)(corte, "txtEntregado").Text = "800"
                ' 800 handed over plus 30 kept equals the 830 owed, so diferencia must be 0.
                Campo(Of TextBox)(corte, "txtQueda").Text = "30"
                Campo(Of Button)(corte, "btnCorte").PerformClick()
                ' Waits, for at most 10 s, until the preview rule has recorded a document.
                Esperar(Function() impresos.Count > 0)

                ' The starting cut took id 1, so the new cut must be 2. The assert message shows
                ' lblEstado to explain a refusal.
                Dim id = CInt(Entorno.Valor("SELECT MAX(id) FROM caja_entrega"))
                Assert.True(id = 2, Campo(Of Label)(corte, "lblEstado").Text)
                Dim fila = Datos.Consultar("SELECT * FROM caja_entrega WHERE id = @id", Datos.Parametros("@id", id)).Rows(0)
                Assert.Equal("Pedro", CStr(fila("entrega")))
                Assert.Equal("admin", CStr(fila("usuario")))
                Assert.Equal(100D, CDec(fila("fondo_anterior")))
                Assert.Equal(350D, CDec(fila("cobros_efectivo")))
                Assert.Equal(500D, CDec(fila("ingresos")))
                Assert.Equal(-120D, CDec(fila("gastos")))
                Assert.Equal(830D, CDec(fila("debe_haber")))
                Assert.Equal(800D, CDec(fila("entregado")))
                Assert.Equal(30D, CDec(fila("queda_en_caja")))
                Assert.Equal(0D, CDec(fila("diferencia")))
                ' Sellados sólo los que formaban el DEBE HABER.
                Assert.Equal(id, CInt(Entorno.Valor("SELECT corte_caja_id FROM pagos WHERE id = @id", "@id", cobro)))
                ' The transfer and the unpaid payment stay unmarked because they were never part
                ' of the cash owed.
                Assert.True(IsDBNull(Entorno.Valor("SELECT corte_caja_id FROM pagos WHERE id = @id", "@id", transferencia)))
                Assert.True(IsDBNull(Entorno.Valor("SELECT corte_caja_id FROM pagos WHERE id = @id", "@id", sinPagar)))
                Assert.Equal(id, CInt(Entorno.Valor("SELECT corte_caja_id FROM entradassalidas WHERE id = @id", "@id", ingreso)))
                Assert.Equal(id, CInt(Entorno.Valor("SELECT corte_caja_id FROM entradassalidas WHERE id = @id", "@id", gasto)))
                Assert.True(IsDBNull(Entorno.Valor("SELECT corte_caja_id FROM entradassalidas WHERE id = @id", "@id", agendado)))
                ' Sale a vista previa el papel de ese corte.
                Assert.Contains("Corte de caja " & id, impresos(0))

                ' Historial: el corte nuevo arriba, y a CSV.
                Dim pestanas = Campo(Of TabControl)(corte, "pestanas")
                ' The history tab is index 1.
                pestanas.SelectedIndex = 1
                Dim cortes = Campo(Of DataGridView)(corte, "dgvCortes")
                Assert.Equal(2, cortes.Rows.Count)
                Assert.Equal(id, CInt(cortes.Rows(0).Cells("corte").Value))
                ' Takes the topmost button captioned "Excel" on the history tab.
                pestanas.TabPages(1).Controls.OfType(Of Button)().Where(Function(b) b.Text = "Excel").
                    OrderBy(Function(b) b.Top).First().PerformClick()
                Esperar(Function() File.Exists(csv))
                Dim texto = File.ReadAllText(csv)
                Assert.Contains("""Pedro""", texto)
                ' Checks that the amount owed appears in the CSV as a plain field.
                Assert.Contains(",830,", texto)

                ' El aviso queda en la cola de Telegram.
                Dim aviso = CStr(Entorno.Valor("SELECT texto FROM monitoreo_telegram_saliente WHERE avisado = 0 ORDER BY id DESC LIMIT 1"))
                ' The newest unsent row of the outgoing notice table must name this cut, the
                ' person who handed over the cash, and that it balances.
                Assert.Contains("CORTE DE CAJA #" & id, aviso)
                Assert.Contains("Entregó <b>Pedro</b>", aviso)
                Assert.Contains("Cuadra", aviso)
                Assert.Empty(ventanas.Fallas)
            Finally
                ' Closing in Finally matters because the other tests find their window with
                ' Single() on the MDI children, and a leftover window would break them.
                corte.Close()
                If File.Exists(csv) Then File.Delete(csv)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Sin quién entrega, o con faltante y sin nota, no hay corte; y si entró un cobro después de
    ''' contar, no se sella nada (ni el aviso) y la pantalla vuelve a contar.
    ''' </summary>
    <Fact>
    Public Sub ElCorteSeNiegaSinNombreSinNotaOSiCambioLaCaja()
        ' No starting cut is created, so the amount owed is just the cash payments: 200 at first.
        Entorno.BaseNueva()
        Using avisos As New Avisos(DialogResult.Yes),
              ventanas As New Ventanas(VistaPrevia(New List(Of String)))
            Dim principal = VentanaPrincipal()
            Dim cliente = NuevoCliente("BRUNO PRUEBA")
            NuevoPago(cliente, 200D, Date.Today, 1)
            Sesion.Permisos("repCorte") = True
            principal.ToolStripButton1.PerformClick()
            Dim corte = principal.MdiChildren.OfType(Of EntregaEfectivo)().Single()
            Try
                Dim estado = Campo(Of Label)(corte, "lblEstado")
                Dim boton = Campo(Of Button)(corte, "btnCorte")
                ' 150 against 200 owed leaves 50 short, which is the second refusal once a name is
                ' given.
                Campo(Of TextBox)(corte, "txtEntregado").Text = "150"
                boton.PerformClick()
                Assert.Contains("quién entrega", estado.Text)

                Campo(Of ComboBox)(corte, "cboEntrega").Text = "Pedro"
                boton.PerformClick()
                Assert.Contains("Faltan " & 50D.ToString("C2"), estado.Text)
                Assert.Contains("nota", estado.Text)

                Campo(Of TextBox)(corte, "txtNota").Text = "se pagó la luz sin recibo"
                ' Inserted directly into the database while the screen is open, so the amount the
                ' screen counted is now stale.
                NuevoPago(cliente, 300D, Date.Today, 1)
                boton.PerformClick()
                Assert.Contains("Mientras contaban", estado.Text)
                ' None of the three writes happened: no cut, no marked payment, no notice.
                Assert.Equal(0, CInt(Entorno.Valor("SELECT COUNT(*) FROM caja_entrega")))
                Assert.Equal(0, CInt(Entorno.Valor("SELECT COUNT(*) FROM pagos WHERE corte_caja_id IS NOT NULL")))
                Assert.Equal(0, CInt(Entorno.Valor("SELECT COUNT(*) FROM monitoreo_telegram_saliente")))
                ' Recounted: 200 + 300 = 500.
                Assert.Equal(500D.ToString("C2"), Campo(Of Label)(corte, "lblDebe").Text)
            Finally
                corte.Close()
            End Try
        End Using
    End Sub

    ''' <summary>Un COLABORADOR ve los cortes desde el día de inicio del periodo en curso; el ADMIN, todos.</summary>
    <Fact>
    Public Sub ElColaboradorSoloVeLosCortesDelPeriodo()
        ' Sets the period's start day to 1 and creates two cuts one second apart around the first
        ' midnight of the month. A collaborator sees only the cut inside the period; the
        ' administrator sees both, newest first.
        Entorno.BaseNueva()
        Using avisos As New Avisos(DialogResult.Yes)
            Dim principal = VentanaPrincipal()
            ' El periodo de cobros arranca el día 1 (lo ajusta el administrador en la empresa).
            Using cnn = Datos.AbrirConexion()
                DatosEmpresa.Obtener(cnn)
                Datos.Ejecutar(cnn, "UPDATE empresa SET dia_inicio_periodo = @d WHERE id = 1", Datos.Parametros("@d", 1))
            End Using
            ' Called again in Finally, together with restoring the administrator profile, so the
            ' shared Sesion state is back to what the other tests expect.
            PerfilesUsuario.OlvidarDiaInicio()
            Dim inicio = New Date(Date.Today.Year, Date.Today.Month, 1)
            ' One second before the start, so it falls in the previous period.
            Dim anterior = NuevoCorte(inicio.AddSeconds(-1), 0D)
            Dim delPeriodo = NuevoCorte(inicio, 0D)
            Sesion.Permisos("repCorte") = True
            Try
                Sesion.PerfilActual = PerfilesUsuario.Colaborador
                ' Assert.Equal on arrays also checks order.
                Assert.Equal({delPeriodo}, CortesVistos(principal))
                Sesion.PerfilActual = PerfilesUsuario.Administrador
                Assert.Equal({delPeriodo, anterior}, CortesVistos(principal))
            Finally
                ' Sesion is shared, so the profile is restored even when an assertion fails.
                Sesion.PerfilActual = PerfilesUsuario.Administrador
                PerfilesUsuario.OlvidarDiaInicio()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Records a 150 expense, corrects it to 200, then cancels it. Each change is logged in
    ''' caja_correccion with the amounts before and after. The Responder rule supplies the
    ''' cancellation reason through the input box.
    ''' </summary>
    <Fact>
    Public Sub MovimientoDeCajaSeRegistraCorrigeYCancela()
        Entorno.BaseNueva()
        Using avisos As New Avisos(DialogResult.Yes),
              ventanas As New Ventanas(Responder("se capturó mal la cantidad"))
            Dim principal = VentanaPrincipal()
            Sesion.Permisos("cajaGeneral") = True
            Renglon(principal, "cajaGeneral").PerformClick()
            Dim caja = principal.MdiChildren.OfType(Of CajaGeneral)().Single()
            Try
                ' Concept 2 is an expense, so the amount typed as 150 must be stored as -150.
                Campo(Of ComboBox)(caja, "cboConcepto").SelectedValue = 2   ' GASTO GENERAL: egreso
                Campo(Of TextBox)(caja, "txtBeneficiario").Text = "Ferretería López"
                Campo(Of TextBox)(caja, "txtCantidad").Text = "150"
                Campo(Of TextBox)(caja, "txtDescripcion").Text = "clavos"
                Campo(Of Button)(caja, "btnRegistrar").PerformClick()
                Dim mov = Datos.Consultar("SELECT * FROM entradassalidas", Nothing)
                Assert.Equal(1, mov.Rows.Count)
                Dim id = CInt(mov.Rows(0)("id"))
                Assert.Equal(-150D, CDec(mov.Rows(0)("cantidad")))
                Assert.True(IsDBNull(mov.Rows(0)("cliente_id")))
                Assert.Equal("Ferretería López", CStr(mov.Rows(0)("beneficiario")))
                ' Today's grid already shows the new movement.
                Assert.Equal(1, Campo(Of DataGridView)(caja, "dgvHoy").Rows.Count)

                Campo(Of TabControl)(caja, "pestanas").SelectedIndex = 1
                Dim rejilla = Campo(Of DataGridView)(caja, "dgvMovimientos")
                Senalar(rejilla, id, "id")
                Campo(Of TextBox)(caja, "txtCantidadEdicion").Text = "200"
                Campo(Of Button)(caja, "btnGuardar").PerformClick()
                Dim estado = Campo(Of Label)(caja, "lblEstado")
                Assert.Contains($"Movimiento {id} corregido", estado.Text)
                Assert.Equal(-200D, CDec(Entorno.Valor("SELECT cantidad FROM entradassalidas WHERE id = @id", "@id", id)))

                Senalar(rejilla, id, "id")
                Campo(Of Button)(caja, "btnCancelarMovimiento").PerformClick()
                Assert.Contains($"Movimiento {id} cancelado", estado.Text)
                Assert.Equal(0D, CDec(Entorno.Valor("SELECT cantidad FROM entradassalidas WHERE id = @id", "@id", id)))
                Assert.Contains("CANCELADO", CStr(Entorno.Valor("SELECT descripcion FROM entradassalidas WHERE id = @id", "@id", id)))

                Dim correcciones = Datos.Consultar("SELECT accion, importe_antes, importe_despues, motivo, mensaje
                                                  FROM caja_correccion WHERE movimiento_id = @id ORDER BY id",
                                               Datos.Parametros("@id", id))
                Assert.Equal(2, correcciones.Rows.Count)
                ' Bitacora formats the amounts with two decimals in the invariant culture, so the
                ' comparison does not depend on the machine's decimal separator.
                Assert.Equal({"CORREGIDO", "-150.00", "-200.00"}, Bitacora(correcciones.Rows(0)))
                Assert.Equal({"CANCELADO", "-200.00", "0.00"}, Bitacora(correcciones.Rows(1)))
                Assert.Equal("se capturó mal la cantidad", CStr(correcciones.Rows(1)("motivo")))
                Assert.Contains("MOVIMIENTO DE CAJA CANCELADO", CStr(correcciones.Rows(1)("mensaje")))
                Assert.Empty(ventanas.Fallas)
            Finally
                caja.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A 350 payment recorded as a transfer (forma 2) is corrected to forma 1. The rule fills
    ''' correccionFormaDialogo: it ticks the first row, picks the form, writes the reason and
    ''' submits. The test then checks the payment, the log row and the reloaded screen.
    ''' </summary>
    <Fact>
    Public Sub SeCorrigeLaFormaDeUnPagoCobrado()
        Entorno.BaseNueva()
        Dim motivo = "Se capturó como transferencia pero el cliente pagó en efectivo"
        Using avisos As New Avisos(DialogResult.OK),
              ventanas As New Ventanas(New Ventanas.Regla(
                  Function(f) TypeOf f Is correccionFormaDialogo,
                  Sub(f)
                      Try
                          ' Only one payment exists, so the dialog's first row is that payment.
                          Campo(Of DataGridView)(f, "rejilla").Rows(0).Cells("corregir").Value = True
                          Campo(Of ComboBox)(f, "cboForma").SelectedValue = 1
                          Campo(Of ComboBox)(f, "cboMotivo").Text = motivo
                          Campo(Of Button)(f, "btnPedir").PerformClick()
                      Finally
                          ' Si no se pudo corregir, el diálogo sigue abierto.
                          If Not f.IsDisposed Then f.Close()
                      End Try
                  End Sub))
            Dim principal = VentanaPrincipal()
            Dim cliente = NuevoCliente("BETO PRUEBA")
            Dim pago = NuevoPago(cliente, 350D, Date.Today, 2)
            Sesion.Permisos("pagoClientes") = True
            Renglon(principal, "pagoClientes").PerformClick()
            Dim pantalla = principal.MdiChildren.OfType(Of correccionFormaPantalla)().Single()
            Try
                Dim rejilla = Campo(Of DataGridView)(pantalla, "rejilla")
                Assert.Equal(1, rejilla.Rows.Count)
                ' The grid row is found by its client id.
                Senalar(rejilla, cliente, "cliente_id")
                ' Doble clic en el pago: abre su corrección.
                Hacer(rejilla, "OnCellDoubleClick", New DataGridViewCellEventArgs(rejilla.CurrentCell.ColumnIndex, 0))
                ' "Corregido (folio" in the collected notices confirms that the dialog completed
                ' the correction.
                Assert.Contains("Corregido (folio", avisos.Todo)

                Assert.Equal(1, CInt(Entorno.Valor("SELECT forma_pago FROM pagos WHERE id = @id", "@id", pago)))
                Dim registro = Datos.Consultar("SELECT * FROM forma_correccion", Nothing)
                Assert.Equal(1, registro.Rows.Count)
                ' pagos_ids is stored as text; with one payment it is just that id.
                Assert.Equal(CStr(pago), CStr(registro.Rows(0)("pagos_ids")))
                Assert.Equal(2, CInt(registro.Rows(0)("forma_antes")))
                Assert.Equal(1, CInt(registro.Rows(0)("forma_despues")))
                Assert.Equal(350D, CDec(registro.Rows(0)("importe")))
                Assert.Equal(motivo, CStr(registro.Rows(0)("motivo")))
                Assert.Contains("SUBE", CStr(registro.Rows(0)("mensaje")))
                ' La pantalla vuelve a cargar con la forma nueva.
                Assert.Equal("EFECTIVO", CStr(rejilla.Rows(0).Cells("forma").Value))
                Assert.Empty(ventanas.Fallas)
            Finally
                pantalla.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The rule for MoverPago searches the origin and destination clients by text, picks the first
    ''' match, ticks the payment, writes the reason and asks for authorization. It records how many
    ''' history rows the dialog shows afterwards.
    ''' </summary>
    <Fact>
    Public Sub SePideMoverUnPagoAlClienteCorrecto()
        Entorno.BaseNueva()
        ' -1 makes the final check fail if the rule never ran.
        Dim historial As Integer = -1
        Using avisos As New Avisos(DialogResult.OK),
              ventanas As New Ventanas(New Ventanas.Regla(
                  Function(f) TypeOf f Is MoverPago,
                  Sub(f)
                      Try
                          Campo(Of TextBox)(f, "txtOrigen").Text = "CARLA"
                          Campo(Of ListBox)(f, "lstOrigen").SelectedIndex = 0
                          Campo(Of DataGridView)(f, "dgvPagos").Rows(0).Cells("mover").Value = True
                          Campo(Of TextBox)(f, "txtDestino").Text = "DANIEL"
                          Campo(Of ListBox)(f, "lstDestino").SelectedIndex = 0
                          Campo(Of TextBox)(f, "txtMotivo").Text = "Pagó Daniel con el nombre de Carla"
                          Boton(f, "Pedir autorización").PerformClick()
                          ' Read after the request, so it counts the request just made.
                          historial = Campo(Of DataGridView)(f, "dgvHistorial").Rows.Count
                      Finally
                          f.Close()
                      End Try
                  End Sub))
            Dim principal = VentanaPrincipal()
            Dim origen = NuevoCliente("CARLA ORIGEN")
            Dim destino = NuevoCliente("DANIEL DESTINO")
            Dim pago = NuevoPago(origen, 350D, Date.Today, 1)
            Using cnn = Datos.AbrirConexion()
                ' Cada prueba estrena base: la revisión de la tabla, como al arrancar el programa.
                MovimientoPago.Asegurar(cnn, True)
            End Using
            Sesion.Permisos("moverPago") = True
            Renglon(principal, "moverPago").PerformClick()

            Dim solicitud = Datos.Consultar("SELECT * FROM pago_movimiento", Nothing)
            Assert.Equal(1, solicitud.Rows.Count)
            Assert.Equal(origen, CInt(solicitud.Rows(0)("cliente_origen")))
            Assert.Equal(destino, CInt(solicitud.Rows(0)("cliente_destino")))
            Assert.Equal(CStr(pago), CStr(solicitud.Rows(0)("pagos_ids")))
            Assert.Equal(350D, CDec(solicitud.Rows(0)("importe")))
            Assert.Equal("PENDIENTE", CStr(solicitud.Rows(0)("estado")))
            ' Sólo se pide: el pago sigue siendo del origen.
            Assert.Equal(origen, CInt(Entorno.Valor("SELECT cliente_id FROM pagos WHERE id = @id", "@id", pago)))
            ' Exactly one history row: the request just made.
            Assert.Equal(1, historial)
            Assert.Contains("Autorización pedida", avisos.Todo)
            Assert.Empty(ventanas.Fallas)
        End Using
    End Sub

    ''' <summary>
    ''' Three transfer receipts: two share a folio and one has a different folio and account. The
    ''' grid lists all three, the header counts 2 distinct movements over 3 receipts, and the third
    ''' is flagged as not ours. Conciliating the shared folio marks both of its receipts with the
    ''' user and the note, leaving one row.
    ''' </summary>
    <Fact>
    Public Sub SeConciliaUnFolioConTodosSusRecibos()
        Entorno.BaseNueva()
        Using avisos As New Avisos(DialogResult.Yes),
              ventanas As New Ventanas(Responder("visto en el estado de cuenta del 3"))
            Dim principal = VentanaPrincipal()
            Using cnn = Datos.AbrirConexion()
                ' Cada prueba estrena base: la revisión de la tabla, como al arrancar el programa.
                CuentasCasa.Asegurar(cnn, True)
            End Using
            ' Registers the house account before the references are created, so the screen can
            ' compare each receipt's account against it.
            CuentasCasa.Guardar(New CuentaCasa With {.Alias_ = "CLABE de la casa", .Banco = "BBVA", .Tipo = "CLABE",
                                                     .Numero = "012215009988776655", .FormaPagoId = 2})
            Dim cliente = NuevoCliente("ELSA PRUEBA")
            ' Receipts with the same folio are one bank movement, so conciliating it must mark
            ' both of them.
            NuevaReferencia(NuevoPago(cliente, 350D, Date.Today, 2), cliente, "SPEI-778899", "6655")
            NuevaReferencia(NuevoPago(cliente, 350D, Date.Today, 2), cliente, "SPEI-778899", "6655")
            NuevaReferencia(NuevoPago(cliente, 350D, Date.Today, 2), cliente, "SPEI-111", "1111")
            Sesion.Permisos("conciliacionBancaria") = True
            Renglon(principal, "conciliacionBancaria").PerformClick()
            Dim pantalla = principal.MdiChildren.OfType(Of conciliacionBancaria)().Single()
            Try
                Dim banco = Campo(Of DataGridView)(pantalla, "dgvBanco")
                Assert.Equal(3, banco.Rows.Count)
                ' "2 movimiento(s)" counts distinct folios; "3 recibo(s)" counts rows.
                Assert.Contains("2 movimiento(s) sin cotejar, en 3 recibo(s)", Campo(Of Label)(pantalla, "lblEncabezado").Text)
                Assert.Equal("NO ES NUESTRA", CStr(banco.Rows.Cast(Of DataGridViewRow)().
                    Single(Function(r) CStr(r.Cells("folio").Value) = "SPEI-111").Cells("cuenta_ok").Value))
                Senalar(banco, "SPEI-778899", "folio")
                Campo(Of Button)(pantalla, "btnConciliar").PerformClick()

                Dim refs = Datos.Consultar("SELECT conciliado, usuario_concilia, nota FROM pago_referencia ORDER BY id", Nothing)
                ' Ordered by id: the two receipts with the shared folio are conciliated, the third
                ' is not.
                Assert.Equal({1, 1, 0}, refs.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToInt32(r("conciliado"))).ToArray())
                Assert.Equal("admin", CStr(refs.Rows(0)("usuario_concilia")))
                Assert.Equal("visto en el estado de cuenta del 3", CStr(refs.Rows(1)("nota")))
                ' Only the receipt with the other folio remains unconciliated.
                Assert.Equal(1, banco.Rows.Count)
                Assert.Contains("2 recibo(s) marcados", avisos.Todo)
                Assert.Empty(ventanas.Fallas)
            Finally
                pantalla.Close()
            End Try
        End Using
    End Sub

    ''' <summary>Alta de una cuenta (rechaza un número sin sus cuatro últimos dígitos) y su baja.</summary>
    <Fact>
    Public Sub CuentaParaPagosSeDaDeAltaYDeBaja()
        ' Two rules work together: the list rule clicks Agregar, which opens the dialog rule, then
        ' selects the new account and clicks Dar de baja. The dialog's first save, with a 3-digit
        ' number, must be refused; the second, with the full number, is saved.
        Entorno.BaseNueva()
        Dim rechazada As Boolean
        Dim enLista As String = ""
        Dim dialogo = New Ventanas.Regla(
            Function(f) TypeOf f Is cuentaPagoDialogo,
            Sub(f)
                Try
                    Campo(Of TextBox)(f, "txtAlias").Text = "Tarjeta Banorte"
                    Campo(Of ComboBox)(f, "cboTipo").SelectedItem = "TARJETA"
                    Campo(Of TextBox)(f, "txtBanco").Text = "BANORTE"
                    Campo(Of TextBox)(f, "txtTitular").Text = "JUANA EJEMPLO"
                    Campo(Of ComboBox)(f, "cboForma").SelectedValue = 3
                    Campo(Of TextBox)(f, "txtNumero").Text = "432"
                    Boton(f, "Guardar").PerformClick()
                    ' Refused means the dialog stayed open and no row with that alias was written.
                    rechazada = f.Visible AndAlso
                        CInt(Entorno.Valor("SELECT COUNT(*) FROM cuenta_casa WHERE alias = 'Tarjeta Banorte'")) = 0
                    Campo(Of TextBox)(f, "txtNumero").Text = "5204 1650 0000 4321"
                    Boton(f, "Guardar").PerformClick()
                Finally
                    If Not f.IsDisposed Then f.Close()
                End Try
            End Sub)
        Dim lista = New Ventanas.Regla(
            Function(f) TypeOf f Is cuentasPago,
            Sub(f)
                Try
                    Dim rejilla = Campo(Of DataGridView)(f, "rejilla")
                    Boton(f, "Agregar").PerformClick()
                    Senalar(rejilla, "Tarjeta Banorte", "Alias")
                    Boton(f, "Dar de baja").PerformClick()
                    Dim r = rejilla.Rows.Cast(Of DataGridViewRow)().Single(Function(x) CStr(x.Cells("Alias").Value) = "Tarjeta Banorte")
                    ' Reads the status and the masked number shown for the account after it is
                    ' deactivated.
                    enLista = CStr(r.Cells("Estado").Value) & " " & CStr(r.Cells("Respaldo").Value)
                Finally
                    f.Close()
                End Try
            End Sub)
        ' Both rules are registered at once, since the dialog opens from inside the list window.
        Using avisos As New Avisos(DialogResult.Yes), ventanas As New Ventanas(dialogo, lista)
            Dim principal = VentanaPrincipal()
            Using cnn = Datos.AbrirConexion()
                CuentasCasa.Asegurar(cnn, True)
            End Using
            Sesion.Permisos("cuentasPago") = True
            Renglon(principal, "cuentasPago").PerformClick()

            Assert.True(rechazada, avisos.Todo)
            Assert.Contains("número completo", avisos.Todo)
            Dim cuenta = Datos.Consultar("SELECT * FROM cuenta_casa WHERE alias = 'Tarjeta Banorte'", Nothing)
            Assert.Equal(1, cuenta.Rows.Count)
            ' Only the last four digits of the full number are stored.
            Assert.Equal("4321", CStr(cuenta.Rows(0)("terminacion")))
            Assert.Equal("TARJETA", CStr(cuenta.Rows(0)("tipo")))
            Assert.Equal(3, CInt(cuenta.Rows(0)("forma_pago_id")))
            ' Deactivation keeps the row with activa = 0 instead of deleting it.
            Assert.Equal(0, Convert.ToInt32(cuenta.Rows(0)("activa")))
            Assert.Equal("DADA DE BAJA ···4321", enLista)
            Assert.Empty(ventanas.Fallas)
        End Using
    End Sub

    ''' <summary>Editar sólo las notas de una cuenta le deja su forma de pago.</summary>
    <Fact>
    Public Sub EditarLasNotasDeUnaCuentaLeDejaSuFormaDePago()
        ' The account is saved with forma 2. Editing changes only the notes, and forma_pago_id
        ' must still be 2 afterwards.
        Entorno.BaseNueva()
        Dim dialogo = New Ventanas.Regla(
            Function(f) TypeOf f Is cuentaPagoDialogo,
            Sub(f)
                Try
                    Campo(Of TextBox)(f, "txtNotas").Text = "la de las transferencias"
                    Boton(f, "Guardar").PerformClick()
                Finally
                    If Not f.IsDisposed Then f.Close()
                End Try
            End Sub)
        Dim lista = New Ventanas.Regla(
            Function(f) TypeOf f Is cuentasPago,
            Sub(f)
                Try
                    Senalar(Campo(Of DataGridView)(f, "rejilla"), "CLABE de la casa", "Alias")
                    ' Boton matches the exact text with Single(), so the ellipsis character must
                    ' match the button's caption.
                    Boton(f, "Editar…").PerformClick()
                Finally
                    f.Close()
                End Try
            End Sub)
        Using avisos As New Avisos(DialogResult.Yes), ventanas As New Ventanas(dialogo, lista)
            Dim principal = VentanaPrincipal()
            Using cnn = Datos.AbrirConexion()
                CuentasCasa.Asegurar(cnn, True)
            End Using
            CuentasCasa.Guardar(New CuentaCasa With {.Alias_ = "CLABE de la casa", .Banco = "BBVA", .Tipo = "CLABE",
                                                     .Numero = "012215009988776655", .FormaPagoId = 2})
            Sesion.Permisos("cuentasPago") = True
            Renglon(principal, "cuentasPago").PerformClick()

            Dim cuenta = Datos.Consultar("SELECT notas, forma_pago_id FROM cuenta_casa WHERE alias = 'CLABE de la casa'", Nothing)
            Assert.Equal("la de las transferencias", CStr(cuenta.Rows(0)("notas")))
            Assert.Equal(2, CInt(cuenta.Rows(0)("forma_pago_id")))
            Assert.Empty(ventanas.Fallas)
        End Using
    End Sub

    ''' <summary>
    ''' The About box is searched in Application.OpenForms, not in MdiChildren, since it opens
    ''' outside the MDI parent.
    ''' </summary>
    <Fact>
    Public Sub AcercaDeMuestraLaVersion()
        Entorno.BaseNueva()
        Using avisos As New Avisos(DialogResult.Yes)
            Dim principal = VentanaPrincipal()
            principal.AboutToolStripMenuItem.PerformClick()
            Dim acerca = Application.OpenForms.OfType(Of AboutBox1)().Single()
            Try
                Assert.Contains("Versión " & ModVersionApp.VersionApp, Campo(Of Label)(acerca, "lblVersion").Text)
            Finally
                acerca.Close()
            End Try
        End Using
    End Sub

    ''' <summary>Los totales del reporte son los de los pagos cobrados en el rango, agrupados como se pida.</summary>
    <Fact>
    Public Sub ReporteConsolidadoSumaLosPagosDelRango()
        ' The report opens with the range from the 1st of the month to today. In range: 350 + 200
        ' for the first client and 400 for the second = 950 in 3 receipts. By community: NORTE
        ' 550, SUR 400. Filtering to SUR leaves 400 in 1 receipt.
        Entorno.BaseNueva()
        Using avisos As New Avisos(DialogResult.Yes)
            Dim principal = VentanaPrincipal()
            Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('NORTE', 1)")
            Dim sur = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('SUR', 1)")
            Dim a = NuevoCliente("ANA NORTE", norte)
            Dim b = NuevoCliente("BETO SUR", sur)
            ' The first of the month is inside the range, so the 400 payment counts even though it
            ' is at the lower bound.
            Dim primero = New Date(Date.Today.Year, Date.Today.Month, 1)
            NuevoPago(a, 350D, Date.Today, 1)
            NuevoPago(a, 200D, Date.Today, 2)
            NuevoPago(b, 400D, primero, 1)
            ' Excluded: the unpaid payment has NULL fecha_pago, the 777 falls the day before the
            ' range, and the 555 falls on or after the exclusive upper bound.
            NuevoPago(b, 999D, Nothing, Nothing)            ' sin cobrar
            NuevoPago(b, 777D, primero.AddDays(-1), 1)      ' el mes pasado
            NuevoPago(b, 555D, Date.Today.AddDays(1), 1)    ' después de hoy
            Sesion.Permisos("reportePagosConsolidado") = True
            principal.ReportePagosConsolidadosToolStripMenuItem.PerformClick()
            Dim reporte = principal.MdiChildren.OfType(Of reportePagosConsolidado)().Single()
            Try
                Dim rejilla = Campo(Of DataGridView)(reporte, "dgvPagos")
                Dim totales = Campo(Of Label)(reporte, "lblTotales")
                ' SumaDe returns {total, receipts}, both as Decimal.
                Assert.Equal({950D, 3D}, SumaDe(rejilla))
                Assert.Contains("3 recibo(s) · Total " & 950D.ToString("C2"), totales.Text)

                ' Setting SelectedIndex fires the handler, so Filtrar reruns before the next line
                ' reads the grid.
                Campo(Of ComboBox)(reporte, "cboAgrupar").SelectedIndex = 2     ' Comunidad
                Dim porComunidad = rejilla.Rows.Cast(Of DataGridViewRow)().ToDictionary(
                    Function(r) CStr(r.Cells("Comunidad").Value), Function(r) CDec(r.Cells("Total").Value))
                ' NORTE is 350 + 200, both from the same client.
                Assert.Equal(550D, porComunidad("NORTE"))
                Assert.Equal(400D, porComunidad("SUR"))

                ' Setting SelectedValue to SUR's id selects that community and reruns Filtrar.
                Campo(Of ComboBox)(reporte, "cboComunidad").SelectedValue = sur
                Assert.Equal({400D, 1D}, SumaDe(rejilla))
                Assert.Contains("1 recibo(s) · Total " & 400D.ToString("C2"), totales.Text)
            Finally
                reporte.Close()
            End Try
        End Using
    End Sub

#Region "Ayudas"

    ''' <summary>The main window (shared default instance), shown as the login leaves it: its
    ''' MDI children only load while it is visible, and its Load adds the rows of the Caja menu.</summary>
    Private Shared Function VentanaPrincipal() As MDIParent1
        ' The same default instance is used in every test. Show is only called while it is hidden,
        ' so later tests reuse the window that is already open.
        Dim principal = SistemaAdministrativo.My.MyProject.Forms.MDIParent1
        If Not principal.Visible Then
            principal.Show()
            Application.DoEvents()
        End If
        Return principal
    End Function

    ''' <summary>The menu row with that permission key (Tag), wherever MDIParent1 put it.</summary>
    Private Shared Function Renglon(principal As MDIParent1, etiqueta As String) As ToolStripMenuItem
        ' Declared as Nothing first so the lambda can call itself. It searches depth-first through
        ' the drop-downs, compares the Tag ignoring case, and returns the first match.
        Dim buscar As Func(Of ToolStripItemCollection, ToolStripMenuItem) = Nothing
        buscar = Function(items)
                     For Each mi In items.OfType(Of ToolStripMenuItem)()
                         If String.Equals(Convert.ToString(mi.Tag), etiqueta, StringComparison.OrdinalIgnoreCase) Then Return mi
                         Dim hallado = buscar(mi.DropDownItems)
                         If hallado IsNot Nothing Then Return hallado
                     Next
                     Return Nothing
                 End Function
        Dim encontrado = buscar(principal.MenuStrip.Items)
        ' Fails with the missing key rather than with a null reference later.
        Assert.True(encontrado IsNot Nothing, "No hay renglón de menú " & etiqueta)
        Return encontrado
    End Function

    ''' <summary>Opens the cash cut from the toolbar and reads the history's cut numbers.</summary>
    Private Shared Function CortesVistos(principal As MDIParent1) As Integer()
        ' Opened anew on each call, so the history is loaded for whichever profile is current.
        principal.ToolStripButton1.PerformClick()
        Dim corte = principal.MdiChildren.OfType(Of EntregaEfectivo)().Single()
        Try
            Return Campo(Of DataGridView)(corte, "dgvCortes").Rows.Cast(Of DataGridViewRow)().
                Select(Function(r) CInt(r.Cells("corte").Value)).ToArray()
        Finally
            corte.Close()
        End Try
    End Function

    Private Shared Function NuevoCliente(nombre As String, Optional comunidad As Object = Nothing) As Integer
        Return Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, cantidad, fecha_alta)
                         VALUES (@n, @c, 1, 350, CURDATE())", "@n", nombre, "@c", comunidad)
    End Function

    Private Shared Function NuevoPago(cliente As Integer, cantidad As Decimal, fechaPago As Date?, forma As Integer?) As Integer
        ' fecha_cargo is always the first of the current month. A payment without fechaPago or
        ' forma passes Nothing, which the tests use as unpaid. CObj boxes the value so both
        ' branches of If are Object.
        Return Insertar("INSERT INTO pagos (cliente_id, fecha_cargo, cantidad, fecha_pago, forma_pago)
                         VALUES (@c, @cargo, @cant, @pago, @forma)",
                        "@c", cliente, "@cargo", New Date(Date.Today.Year, Date.Today.Month, 1), "@cant", cantidad,
                        "@pago", If(fechaPago.HasValue, CObj(fechaPago.Value), Nothing),
                        "@forma", If(forma.HasValue, CObj(forma.Value), Nothing))
    End Function

    Private Shared Function NuevoMovimiento(concepto As Integer, cantidad As Decimal, fecha As Date, aNombreDe As String) As Integer
        ' The client is NULL and the same name fills nombre and beneficiario. The caller gives the
        ' sign: positive for income, negative for expense.
        Return Insertar("INSERT INTO entradassalidas (cliente_id, nombre, beneficiario, concepto_id, cantidad, descripcion, fecha)
                         VALUES (NULL, @n, @n, @c, @cant, '', @f)",
                        "@n", aNombreDe, "@c", concepto, "@cant", cantidad, "@f", fecha)
    End Function

    Private Shared Function NuevoCorte(fecha As Date, quedaEnCaja As Decimal, Optional arranque As Boolean = False) As Integer
        ' queda_en_caja is what the next cut takes as its fondo_anterior; the first test checks
        ' that a starting cut with 100 gives 100.
        Return Insertar("INSERT INTO caja_entrega (fecha, usuario, entrega, fondo_anterior, entregado, queda_en_caja, es_arranque)
                         VALUES (@f, 'admin', 'Inicio', 0, 0, @q, @a)", "@f", fecha, "@q", quedaEnCaja, "@a", If(arranque, 1, 0))
    End Function

    Private Shared Function NuevaReferencia(pago As Integer, cliente As Integer, folio As String, cuenta As String) As Integer
        ' Every reference is forma 2, for 350, dated one day back and unconciliated; only the
        ' folio and the account vary.
        Return Insertar("INSERT INTO pago_referencia (pago_id, cliente_id, forma_pago, folio, fecha_operacion, cuenta_abono,
                                                      importe, capturado, usuario, conciliado)
                         VALUES (@p, @c, 2, @folio, NOW() - INTERVAL 1 DAY, @cuenta, 350, NOW(), 'admin', 0)",
                        "@p", pago, "@c", cliente, "@folio", folio, "@cuenta", cuenta)
    End Function

    Private Shared Function Bitacora(fila As DataRow) As String()
        ' Formatted as "0.00" in the invariant culture, so -150 becomes "-150.00" on any machine.
        Return {CStr(fila("accion")), CDec(fila("importe_antes")).ToString("0.00", Globalization.CultureInfo.InvariantCulture),
                CDec(fila("importe_despues")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)}
    End Function

    ''' <summary>Total and receipts summed over the report's rows.</summary>
    Private Shared Function SumaDe(rejilla As DataGridView) As Decimal()
        ' Sums over all grid rows; an empty grid gives {0, 0}.
        Dim filas = rejilla.Rows.Cast(Of DataGridViewRow)().ToList()
        Return {filas.Sum(Function(r) CDec(r.Cells("Total").Value)), filas.Sum(Function(r) CDec(r.Cells("Recibos").Value))}
    End Function

    Private Shared Function Boton(raiz As Control, texto As String) As Button
        ' Looks only at the form's direct child controls, and Single() fails if the caption is
        ' missing or appears twice.
        Return raiz.Controls.OfType(Of Button)().Single(Function(b) b.Text = texto)
    End Function

    ''' <summary>Selects (as a click would) the grid row whose column has that value.</summary>
    Private Shared Sub Senalar(rejilla As DataGridView, valor As Object, columna As String)
        ' Compares as strings, so int ids and text values both match; the first matching row wins.
        Dim fila = rejilla.Rows.Cast(Of DataGridViewRow)().First(
            Function(r) Convert.ToString(r.Cells(columna).Value) = Convert.ToString(valor))
        ' The current cell must be a visible one: the first visible cell of the row is used, since
        ' some columns are hidden.
        rejilla.CurrentCell = fila.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
        fila.Selected = True
    End Sub

    ''' <summary>Pumps messages until the condition holds or 10 s pass.</summary>
    Private Shared Sub Esperar(condicion As Func(Of Boolean))
        ' After 10 s it returns without failing; the caller's next assertion reports the timeout.
        Dim limite = Date.Now.AddSeconds(10)
        Do Until condicion() OrElse Date.Now > limite
            Application.DoEvents()
            ' Sleeps 20 ms between message pumps to avoid a tight busy loop.
            Thread.Sleep(20)
        Loop
    End Sub

    Private Shared Function VistaPrevia(documentos As List(Of String)) As Ventanas.Regla
        Return New Ventanas.Regla(
            Function(f) TypeOf f Is PrintPreviewDialog,
            Sub(f)
                ' Records the DocumentName of the preview's document, then closes the preview.
                documentos.Add(DirectCast(f, PrintPreviewDialog).Document.DocumentName)
                f.Close()
            End Sub)
    End Function

    ''' <summary>Microsoft.VisualBasic's InputBox under Mono: a plain Form with a TextBox and OK.</summary>
    Private Shared Function Responder(texto As String) As Ventanas.Regla
        ' Matches only a plain Form, not subclasses, that has a TextBox and a button captioned OK.
        ' It types the given text and sets DialogResult to OK.
        Return New Ventanas.Regla(
            Function(f) f.GetType() Is GetType(Form) AndAlso f.Controls.OfType(Of TextBox)().Any() AndAlso
                        f.Controls.OfType(Of Button)().Any(Function(b) b.Text = "OK"),
            Sub(f)
                f.Controls.OfType(Of TextBox)().First().Text = texto
                f.DialogResult = DialogResult.OK
            End Sub)
    End Function

#End Region

End Class
