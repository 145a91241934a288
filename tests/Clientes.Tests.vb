Imports System.Reflection
Imports System.Threading

''' <summary>
''' Principal (lista, filtros, búsqueda, equipos de la comunidad), altaContrato con su impresión,
''' altaClientes con alta en el router, modClientes (edición, cambio de red, baúl) y baul (archivar,
''' consultar, reintegrar, antena).
''' </summary>
Public Class ClientesTests

    ' ---------------------------------------------------------------- ayudas

    ''' <summary>
    ''' Un clic en el botón aunque su ventana sea hija de un MDIParent1 oculto (PerformClick no hace
    ''' nada si el botón no se ve).
    ''' </summary>
    Private Shared Sub Clic(b As Button)
        GetType(Button).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(b, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Cierra la lista de clientes que la pantalla vuelve a mostrar al terminar (su instancia por
    ''' omisión), dejándola pintarse antes para que Mono no despache después mensajes a una ventana
    ''' ya desechada.
    ''' </summary>
    Private Shared Sub CerrarLaLista()
        Application.DoEvents()
        SistemaAdministrativo.My.MyProject.Forms.Principal.Close()
        Application.DoEvents()
    End Sub

    Private Shared Function Columna(rejilla As DataGridView, nombre As String) As List(Of String)
        Return rejilla.Rows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToString(r.Cells(nombre).Value)).ToList()
    End Function

    ''' <summary>
    ''' Atiende las ventanas modales que no son MessageBox (diálogos propios, InputBox, vista previa)
    ''' mientras vive: a cada ventana visible le aplica una sola vez la acción que le toque.
    ''' </summary>
    Private Class Ventanas
        Implements IDisposable
        Private ReadOnly _accion As Func(Of Form, Boolean)
        Private ReadOnly _vistas As New HashSet(Of Form)
        Private ReadOnly _desde As New Dictionary(Of Form, DateTime)
        Private ReadOnly _hilo As Thread
        Private _fin As Boolean
        ''' <summary>Las que nadie atendió en 10 s: se cerraron para no colgar la prueba.</summary>
        Public ReadOnly Cerradas As New List(Of String)

        Public Sub New(accion As Func(Of Form, Boolean))
            _accion = accion
            _hilo = New Thread(AddressOf Vigilar) With {.IsBackground = True}
            _hilo.Start()
        End Sub

        Private Sub Vigilar()
            Do Until _fin
                Thread.Sleep(60)
                Dim abiertas As List(Of Form)
                Try
                    abiertas = Application.OpenForms.Cast(Of Form).ToList()
                Catch
                    Continue Do
                End Try
                For Each f As Form In abiertas
                    Try
                        If f.IsDisposed OrElse Not f.IsHandleCreated Then Continue For
                        ' Un mensaje vacío despierta el ciclo modal de Mono, que si no se queda
                        ' esperando eventos aunque su ventana ya se haya cerrado.
                        f.BeginInvoke(New Action(Sub()
                                                 End Sub))
                        If f.GetType().Name = "MessageBoxForm" OrElse _vistas.Contains(f) Then Continue For
                        Dim hecho As Boolean
                        f.Invoke(Sub()
                                     If Not f.Visible OrElse Not f.Modal Then Return
                                     If Not _desde.ContainsKey(f) Then _desde(f) = DateTime.Now
                                     hecho = _accion(f)
                                     If Not hecho AndAlso DateTime.Now - _desde(f) > TimeSpan.FromSeconds(10) Then
                                         Cerradas.Add(f.GetType().Name & ": " & f.Text)
                                         f.DialogResult = DialogResult.Cancel
                                         f.Close()
                                         hecho = True
                                     End If
                                 End Sub)
                        If hecho Then _vistas.Add(f)
                    Catch
                        ' Una ventana que se cierra mientras se mira.
                    End Try
                Next
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _fin = True
        End Sub
    End Class

    ' ---------------------------------------------------------------- Principal

    <Fact>
    Public Sub PrincipalListaFiltraBuscaYMuestraLosEquiposDeLaComunidad()
        Entorno.BaseNueva()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim sur = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Sur', 1)")
        Insertar("INSERT INTO cliente (id, nombre, telefono, id_comunidad, id_tiposcliente, estatus, cantidad, ip, fecha_alta, ult_pago) VALUES (1, 'Ana Gonzalez', '555-0101', @c, 1, 1, 300, '127.31.0.10', '2023-01-10', '2023-01-10')", "@c", norte)
        Insertar("INSERT INTO cliente (id, nombre, telefono, id_comunidad, id_tiposcliente, estatus, cantidad, ip, fecha_alta, ult_pago) VALUES (2, 'Beto Ruiz', '555-0202', @c, 1, 1, 350, '127.32.0.20', '2023-01-10', '2023-01-10')", "@c", sur)
        Insertar("INSERT INTO cliente (id, nombre, id_comunidad, id_tiposcliente, estatus, cantidad, ip) VALUES (3, 'Torre Norte', @c, 2, 1, 0, '127.31.0.2')", "@c", norte)
        Insertar("INSERT INTO cliente (id, nombre, id_comunidad, id_tiposcliente, estatus, cantidad) VALUES (4, 'Carla Baja', @c, 1, 0, 300)", "@c", norte)
        ' Ana debe dos cargos viejos.
        Insertar("INSERT INTO pagos (cliente_id, fecha_cargo, cantidad) VALUES (1, '2024-01-04', 300), (1, '2024-02-04', 300)")
        ' Equipos de Norte: uno activo, uno apagado y el CPE de un cliente (no se muestran los dos últimos).
        Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden, activo) VALUES " &
                 "(@n, 'emisor_oficina', 'Sectorial Norte', '127.31.0.1', 1, 1), " &
                 "(@n, 'otro', 'Viejo apagado', '127.31.0.3', 2, 0), " &
                 "(@n, 'cpe_cliente', 'Antena de Ana', '127.31.0.10', 3, 1), " &
                 "(@s, 'emisor_oficina', 'Sectorial Sur', '127.32.0.1', 1, 1)", "@n", norte, "@s", sur)

        Using avisos As New Avisos(DialogResult.OK), p As New Principal()
            p.Show()
            Application.DoEvents()
            ' «Los que pagan»: sin el tronkal ni la baja.
            Assert.True(Columna(p.DataGridView1, "Nombre").SequenceEqual({"Ana Gonzalez", "Beto Ruiz"}), String.Join(",", Columna(p.DataGridView1, "Nombre")) & vbLf & avisos.Todo)
            Assert.Equal("2", p.TextBox2.Text)
            Dim filaAna = p.DataGridView1.Rows.Cast(Of DataGridViewRow)().First(Function(r) Convert.ToString(r.Cells("Nombre").Value) = "Ana Gonzalez")
            Assert.Equal("Debe 2 meses", Convert.ToString(filaAna.Cells("Situacion").Value))

            ' Filtro «Tronkales» y «Dados de baja».
            Hallar(Of RadioButton)(p, Function(r) r.Text = "Tronkales").Checked = True
            Assert.Equal({"Torre Norte"}, Columna(p.DataGridView1, "Nombre").ToArray())
            Hallar(Of RadioButton)(p, Function(r) r.Text = "Dados de baja").Checked = True
            Assert.Equal({"Carla Baja"}, Columna(p.DataGridView1, "Nombre").ToArray())
            Hallar(Of RadioButton)(p, Function(r) r.Text = "Los que pagan").Checked = True

            ' Comunidad elegida en el combo: sus clientes y los equipos activos de la comunidad.
            p.ComboBox1.SelectedIndex = p.ComboBox1.FindStringExact("Sur")
            Assert.Equal({"Beto Ruiz"}, Columna(p.DataGridView1, "Nombre").ToArray())
            Assert.Equal({"Sectorial Sur"}, Columna(p.DataGridView4, "descripcion").ToArray())

            ' Búsqueda por teléfono de 4+ caracteres: global, y el combo sigue a la comunidad del cliente.
            p.RadioButton3.Checked = True
            p.TextBox1.Text = "0101"
            Assert.Equal({"Ana Gonzalez"}, Columna(p.DataGridView1, "Nombre").ToArray())
            Assert.Equal("Norte", p.ComboBox1.Text)
            Assert.Equal({"Sectorial Norte"}, Columna(p.DataGridView4, "descripcion").ToArray())

            ' Al borrar el texto vuelve la lista completa.
            p.TextBox1.Text = ""
            Assert.Equal("2", p.TextBox2.Text)
            Assert.Equal(0, p.DataGridView4.Rows.Count)
            Assert.True(avisos.Textos.Count = 0, avisos.Todo)
        End Using
    End Sub

    ' ---------------------------------------------------------------- altaContrato

    <Fact>
    Public Sub AltaDeContratoGuardaClienteContratoReporteCobroEImprime()
        Entorno.BaseNueva()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim plan = Insertar("INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada, activo) VALUES ('Hogar 10', 350, '2M', '10M', 1)")

        Dim paginasPrevia As Integer = -1, paginasAlImprimir As Integer = -1
        Dim atender = Function(f As Form) As Boolean
                          If f.Text = "Cobro de la instalacion" Then
                              Dim cbo = Hallar(Of ComboBox)(f, Function(c) True)
                              cbo.SelectedValue = 1   ' EFECTIVO
                              Boton(f, "Continuar").PerformClick()
                              Return True
                          End If
                          Dim previa = TryCast(f, PrintPreviewDialog)
                          If previa Is Nothing Then Return False
                          ' Las hojas que armó la vista previa.
                          Dim hojas = CType(GetType(PrintPreviewControl).GetField("page_infos", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(previa.PrintPreviewControl), Printing.PreviewPageInfo())
                          If hojas Is Nothing Then Return False
                          paginasPrevia = hojas.Length
                          ' Su botón Imprimir corre el mismo documento otra vez.
                          Dim otraVez As New Printing.PreviewPrintController()
                          previa.Document.PrintController = otraVez
                          previa.Document.Print()
                          paginasAlImprimir = otraVez.GetPreviewPageInfo().Length
                          previa.Close()
                          Return True
                      End Function

        Using avisos As New Avisos(DialogResult.Yes), dialogos As New Ventanas(atender), f As New altaContrato()
            f.Show()
            Application.DoEvents()
            ' La plantilla vigente del contrato (su tabla la crea la pantalla al abrir).
            Insertar("INSERT INTO contrato_plantilla (nombre, texto, vigente, actualizado) VALUES ('Prueba', @t, 1, NOW())",
                     "@t", "PRIMERA. {CLIENTE} contrata el paquete {PLAN} a {VELOCIDAD} por {MENSUALIDAD}." & vbCrLf &
                           "SEGUNDA. La instalación cuesta {INSTALACION} y se firma el {FECHA_FIRMA}.")
            Campo(Of TextBox)(f, "txtNombre").Text = "Dora Pérez"
            Campo(Of TextBox)(f, "txtDireccion").Text = "Calle 5 #12"
            Campo(Of TextBox)(f, "txtCelular").Text = "5550303"
            Campo(Of ComboBox)(f, "cboComunidad").SelectedValue = norte
            Campo(Of ComboBox)(f, "cboTipoCliente").SelectedValue = 1
            Campo(Of ComboBox)(f, "cboPlan").SelectedValue = plan
            Campo(Of TextBox)(f, "txtRfc").Text = "pedo800101ab1"
            Campo(Of TextBox)(f, "txtFolioCrt").Text = "CRT-77"
            Campo(Of TextBox)(f, "txtPlazo").Text = "12"
            Campo(Of TextBox)(f, "txtInstalacion").Text = "950"
            ' Si el contrato no se puede guardar, el cliente tampoco queda; el segundo intento no lo duplica.
            Campo(Of TextBox)(f, "txtFolioCrt").Text = New String("X"c, 41)
            Boton(f, "Dar de alta").PerformClick()
            Assert.Equal(0L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM cliente WHERE nombre = 'Dora Pérez'")))
            Campo(Of TextBox)(f, "txtFolioCrt").Text = "CRT-77"
            Boton(f, "Dar de alta").PerformClick()

            Dim lbl = Campo(Of Label)(f, "lblEstado").Text
            Dim id = Convert.ToInt32(Entorno.Valor("SELECT id FROM cliente WHERE nombre = 'Dora Pérez'"))
            Assert.True(id > 0, lbl & vbLf & avisos.Todo)
            Assert.Equal("2|350.00|2M|10M|PEDO800101AB1|FISICA",
                         Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', estatus, cantidad, velocidad_subida, velocidad_bajada, rfc, tipo_persona) FROM cliente WHERE id = @id", "@id", id)))
            Assert.Equal("CRT-77|12|950.00|350.00|" & plan,
                         Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', folio_crt, plazo_forzoso_meses, costo_instalacion, tarifa, plan_id) FROM contrato WHERE cliente_id = @id", "@id", id)))
            ' Reporte de instalación abierto, del tipo instalación.
            Assert.Equal(1L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM reporte r JOIN reporte_tipo t ON t.id = r.tipo_id WHERE r.cliente_id = @id AND r.status = 0 AND t.clave = @clave",
                                                            "@id", id, "@clave", ReporteTipos.ClaveInstalacion)))
            ' Cobro de la instalación con el concepto de ingreso por contrato.
            Assert.Equal("PAGO INSTALACION|950.00|1",
                         Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', descripcion, cantidad, concepto_id) FROM entradassalidas WHERE cliente_id = @id", "@id", id)))
            ' La vista previa: carátula y cláusulas; al imprimir desde ella salen las mismas hojas.
            Assert.Equal(2, paginasPrevia)
            Assert.Equal(paginasPrevia, paginasAlImprimir)
            Assert.Contains("quedó dado de alta como pendiente de instalación", avisos.Todo)
            Assert.Empty(dialogos.Cerradas)
        End Using
    End Sub

    ' ---------------------------------------------------------------- altaClientes

    ''' <summary>Lo que el router (el sustituto de stubs/) contesta a una instrucción.</summary>
    Private Shared Function Router(instruccion As String) As String
        Using mk As New MikrotikServicio()
            Assert.True(mk.Conectar().Exito)
            Return mk.Ejecutar(instruccion).Trim()
        End Using
    End Function

    ''' <summary>Quita del router lo que una corrida anterior pudo dejar con esa IP y esa MAC.</summary>
    Private Shared Sub LimpiarRouter(ip As String, mac As String)
        Router($"/ip dhcp-server lease remove [find mac-address=""{mac}""]")
        Router($"/ip dhcp-server lease remove [find address=""{ip}""]")
        Router($"/queue simple remove [find target=""{ip}/32""]")
        Router($"/ip hotspot user remove [find name=""{mac}""]")
    End Sub

    <Fact>
    Public Sub AltaDeClienteLoDaDeAltaEnElRouterYLoActiva()
        Entorno.BaseNueva()
        Const ip = "127.77.8.10", mac = "02:C1:1E:08:00:10"
        LimpiarRouter(ip, mac)
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim plan = Insertar("INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada, activo) VALUES ('Hogar 10', 350, '2M', '10M', 1)")

        Using avisos As New Avisos(DialogResult.Yes), f As New altaClientes()
            f.Show()
            Application.DoEvents()
            f.TextBox1.Text = "Eva Luna"
            f.TextBox2.Text = "Calle 8"
            f.ComboBox1.SelectedValue = norte
            f.ComboBox2.SelectedValue = 1
            Campo(Of ComboBox)(f, "cboPlan").SelectedValue = plan
            Campo(Of TextBox)(f, "txtIp").Text = ip
            ' Una MAC que no se puede leer se rechaza antes de guardar nada.
            Campo(Of TextBox)(f, "txtMac").Text = "02:C1:1E"
            Campo(Of CheckBox)(f, "chkRouter").Checked = True
            Clic(f.Button1)
            Assert.Contains("no es una MAC válida", avisos.Todo)
            Assert.Equal(0L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM cliente")))

            Campo(Of TextBox)(f, "txtMac").Text = mac.ToLower().Replace(":", "-")
            Campo(Of CheckBox)(f, "chkRouter").Checked = True
            Clic(f.Button1)
        End Using
        CerrarLaLista()

        ' Activo, con su plan, su equipo y su cuenta (la MAC, en hotspot).
        Assert.Equal("1|350.00|2M|10M|" & ip & "|" & mac & "|" & mac,
                     Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', estatus, cantidad, velocidad_subida, velocidad_bajada, ip, mac, usuario_mk) FROM cliente WHERE nombre = 'Eva Luna'")))
        Assert.Equal(1L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM mikrotik_bitacora WHERE operacion = 'ALTA' AND exito = 1 AND identificador = @mac", "@mac", mac)))
        Assert.Equal(1L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM comunidad_dispositivo WHERE ip = @ip AND mac = @mac AND cliente_id = 1", "@ip", ip, "@mac", mac)))
        ' En el router: lease fijo de esa MAC con su IP, cola con la velocidad del plan y usuario de hotspot.
        Try
            Assert.Equal("1", Router($":put [:len [/ip dhcp-server lease find mac-address=""{mac}"" address=""{ip}"" comment=""Norte Eva Luna""]]"))
            Assert.Equal("2M/10M", Router($":put [/queue simple get [find target=""{ip}/32""] max-limit]"))
            Assert.Equal("1", Router($":put [:len [/ip hotspot user find name=""{mac}""]]"))
        Finally
            LimpiarRouter(ip, mac)
        End Try
    End Sub

    ' ---------------------------------------------------------------- modClientes

    ''' <summary>Cliente 1 activo en Norte con el plan dado, su IP y su MAC, y el paquete siguiente.</summary>
    Private Shared Function ClienteConPlan(ip As String, mac As String) As (Norte As Integer, Plan10 As Integer, Plan20 As Integer)
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim p10 = Insertar("INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada, activo) VALUES ('Hogar 10', 350, '2M', '10M', 1)")
        Dim p20 = Insertar("INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada, activo) VALUES ('Hogar 20', 450, '4M', '20M', 1)")
        Insertar("INSERT INTO cliente (id, nombre, telefono, id_comunidad, id_tiposcliente, estatus, cantidad, plan_id, velocidad_subida, velocidad_bajada, ip, mac, usuario_mk, fecha_alta, ult_pago) " &
                 "VALUES (1, 'Fer Soto', '555-0909', @c, 1, 1, 350, @p, '2M', '10M', @ip, @mac, @mac, '2024-01-10', '2024-03-04')",
                 "@c", norte, "@p", p10, "@ip", ip, "@mac", mac)
        Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, mac, orden, activo, cliente_id) VALUES (@c, 'cpe_cliente', 'CPE Fer Soto', @ip, @mac, 1, 1, 1)",
                 "@c", norte, "@ip", ip, "@mac", mac)
        ' En el router: su lease fijo, su cola y su usuario de hotspot.
        LimpiarRouter(ip, mac)
        Router($"/ip dhcp-server lease add address=""{ip}"" mac-address=""{mac}"" comment=""Norte Fer Soto""")
        Router($"/queue simple add name=""Norte Fer Soto"" target=""{ip}"" max-limit=2M/10M")
        Router($"/ip hotspot user add name=""{mac}"" comment=""Norte Fer Soto""")
        Return (norte, p10, p20)
    End Function

    Private Shared Function AbrirFicha(idCliente As Integer) As modClientes
        variables.idcliente = idCliente.ToString()
        Dim f As New modClientes()
        f.Show()
        Application.DoEvents()
        Clic(Boton(f, "Habilitar edición"))
        Return f
    End Function

    <Fact>
    Public Sub FichaDelClienteGuardaEdicionCambioDePaqueteYEquipos()
        Entorno.BaseNueva()
        Const ip = "127.77.9.10", mac = "02:C1:1E:09:00:10"
        Dim cat = ClienteConPlan(ip, mac)
        ' Su comunidad ya no está activa: la ficha la conserva.
        Datos.Ejecutar("UPDATE comunidad SET estatus = 0 WHERE id = @c", Datos.Parametros("@c", cat.Norte))
        Insertar("INSERT INTO pagos (cliente_id, fecha_cargo, cantidad, fecha_pago, forma_pago) VALUES (1, '2024-02-04', 350, '2024-02-05', 1)")
        Insertar("INSERT INTO pagos (cliente_id, fecha_cargo, cantidad) VALUES (1, '2024-03-04', 350)")

        Dim atender = Function(f As Form) As Boolean
                          Select Case f.Text
                              Case "Cambio de paquete"
                                  Hallar(Of ComboBox)(f, Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = "El cliente contrató más velocidad"
                                  Boton(f, "Guardar el cambio").PerformClick()
                                  Return True
                              Case "Equipos del cliente"
                                  ' Agregar abre su propio diálogo; al volver, Cerrar.
                                  f.BeginInvoke(New Action(Sub()
                                                               Boton(f, "Agregar").PerformClick()
                                                               Boton(f, "Cerrar").PerformClick()
                                                           End Sub))
                                  Return True
                              Case "Agregar equipo"
                                  Dim cajas = f.Controls.OfType(Of TextBox)().OrderBy(Function(t) t.Top).ToList()
                                  cajas(0).Text = "Router casa"
                                  cajas(1).Text = "127.77.9.11"
                                  Boton(f, "Aceptar").PerformClick()
                                  Return True
                          End Select
                          Return False
                      End Function

        Try
            Using avisos As New Avisos(DialogResult.Yes), dialogos As New Ventanas(atender), f = AbrirFicha(1)
                Assert.Equal("Fer Soto", f.TextBox2.Text)
                Assert.Equal("350", Campo(Of TextBox)(f, "txtCosto").Text)
                ' Equipos del cliente: se le agrega el router de su casa detrás de la antena.
                Clic(Boton(f, "Equipos del cliente"))
                Assert.Equal("2 equipos instalados.", Campo(Of Label)(f, "lblOtrosEquipos").Text)

                f.TextBox2.Text = "Fernanda Soto"
                f.TextBox4.Text = "555-1010"
                Campo(Of ComboBox)(f, "cboPlan").SelectedValue = cat.Plan20
                Assert.Equal("450", Campo(Of TextBox)(f, "txtCosto").Text)
                Clic(f.Button1)
                Assert.Empty(dialogos.Cerradas)
                Assert.Contains("Cliente actualizado correctamente", avisos.Todo)
                Assert.Contains("1 recibo(s) sin pagar quedaron", avisos.Todo)
            End Using
            CerrarLaLista()

            Assert.Equal("Fernanda Soto|555-1010|" & cat.Plan20 & "|450.00|4M|20M|" & cat.Norte,
                         Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', nombre, telefono, plan_id, cantidad, velocidad_subida, velocidad_bajada, id_comunidad) FROM cliente WHERE id = 1")))
            ' El recibo sin pagar pasa a la cuota nueva; el pagado no se toca.
            Assert.Equal("350.00|450.00", Convert.ToString(Entorno.Valor("SELECT GROUP_CONCAT(cantidad ORDER BY fecha_cargo SEPARATOR '|') FROM pagos WHERE cliente_id = 1")))
            Assert.Equal("350.00|450.00|El cliente contrató más velocidad",
                         Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', costo_anterior, costo_nuevo, motivo) FROM bitacora_costo WHERE cliente_id = 1")))
            Assert.Equal("Hogar 10|Hogar 20|1",
                         Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', plan_anterior, plan_nuevo, aplicado_router) FROM bitacora_plan WHERE cliente_id = 1")))
            Assert.Equal("CPE Fer Soto|Router casa", Convert.ToString(Entorno.Valor("SELECT GROUP_CONCAT(nombre ORDER BY orden SEPARATOR '|') FROM comunidad_dispositivo WHERE cliente_id = 1")))
            ' La cola del cliente en el router ya va a la velocidad del paquete nuevo.
            Assert.Equal("4M/20M", Router($":put [/queue simple get [find target=""{ip}/32""] max-limit]"))
        Finally
            LimpiarRouter(ip, mac)
        End Try
    End Sub

    ''' <summary>Contesta un InputBox de ese título con el texto dado.</summary>
    Private Shared Function ContestarInputBox(f As Form, titulo As String, texto As String) As Boolean
        If f.Text <> titulo OrElse f.GetType() IsNot GetType(Form) Then Return False
        Hallar(Of TextBox)(f, Function(t) True).Text = texto
        f.DialogResult = DialogResult.OK
        Return True
    End Function

    <Fact>
    Public Sub CambioDeIpYMacSeMueveEnElRouterYDespuesSeEnviaAlBaul()
        Entorno.BaseNueva()
        Const ip = "127.77.10.10", mac = "02:C1:1E:0A:00:10"
        Const ipNueva = "127.77.10.20", macNueva = "02:C1:1E:0A:00:20"
        ClienteConPlan(ip, mac)
        LimpiarRouter(ipNueva, macNueva)
        Insertar("INSERT INTO pagos (cliente_id, fecha_cargo, cantidad, fecha_pago, forma_pago) VALUES (1, '2024-02-04', 350, '2024-02-05', 1), (1, '2024-03-04', 350, NULL, NULL)")

        Dim atender = Function(f As Form) As Boolean
                          Return ContestarInputBox(f, "Cambio de datos de red", "Se le cambió la antena por una nueva") OrElse
                                 ContestarInputBox(f, "Enviar al baúl", "Se cambió de proveedor")
                      End Function
        Try
            Using avisos As New Avisos(DialogResult.Yes), dialogos As New Ventanas(atender)
                Using f = AbrirFicha(1)
                    f.TextBox7.Text = ipNueva
                    Campo(Of TextBox)(f, "txtMac").Text = macNueva
                    Clic(f.Button1)
                End Using
                CerrarLaLista()
                Assert.Contains("quedó movido en el router", avisos.Todo)

                ' La bitácora de red guarda lo de antes, lo nuevo, el motivo y que sí se aplicó.
                Assert.Equal($"{ip}|{ipNueva}|{mac}|{macNueva}|Se le cambió la antena por una nueva|1",
                             Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', ip_anterior, ip_nueva, mac_anterior, mac_nueva, motivo, aplicado_router) FROM bitacora_red WHERE cliente_id = 1")))
                Assert.Equal($"{ipNueva}|{macNueva}|{macNueva}", Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', ip, mac, usuario_mk) FROM cliente WHERE id = 1")))
                ' En el router: nada cuelga ya de la IP y la MAC viejas; lease, cola y cuenta van con las nuevas.
                Assert.Equal("0|0|0", Router($":put ([:len [/ip dhcp-server lease find mac-address=""{mac}""]] . ""|"" . [:len [/queue simple find target=""{ip}/32""]] . ""|"" . [:len [/ip hotspot user find name=""{mac}""]])"))
                Assert.Equal("1|1|1", Router($":put ([:len [/ip dhcp-server lease find mac-address=""{macNueva}"" address=""{ipNueva}""]] . ""|"" . [:len [/queue simple find target=""{ipNueva}/32""]] . ""|"" . [:len [/ip hotspot user find name=""{macNueva}""]])"))

                ' Enviar al baúl desde la ficha: queda en baja con su historial en el baúl y fuera del router.
                Using f = AbrirFicha(1)
                    Clic(Boton(f, "Enviar al baúl"))
                End Using
                Assert.Empty(dialogos.Cerradas)
            End Using
            Assert.Equal(0, Convert.ToInt32(Entorno.Valor("SELECT estatus FROM cliente WHERE id = 1")))
            Assert.Equal("1|Fer Soto|Se cambió de proveedor|2|1|350.00",
                         Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', cliente_id_original, nombre, motivo, cargos_totales, cargos_pagados, adeudo_final) FROM cliente_archivo")))
            Assert.Equal(0L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM pagos WHERE cliente_id = 1")))
            Assert.Equal(2L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM pagos_archivo WHERE cliente_id = 1")))
            Assert.Equal("0|0|0", Router($":put ([:len [/ip dhcp-server lease find mac-address=""{macNueva}""]] . ""|"" . [:len [/queue simple find target=""{ipNueva}/32""]] . ""|"" . [:len [/ip hotspot user find name=""{macNueva}""]])"))
        Finally
            LimpiarRouter(ip, mac)
            LimpiarRouter(ipNueva, macNueva)
        End Try
    End Sub

    ' ---------------------------------------------------------------- baul

    <Fact>
    Public Sub BaulArchivaConsultaRecogeLaAntenaYReintegra()
        Entorno.BaseNueva()
        Const ip = "127.77.14.10", mac = "02:C1:1E:0E:00:10"
        Dim cat = ClienteConPlan(ip, mac)
        Insertar("INSERT INTO pagos (cliente_id, fecha_cargo, cantidad, fecha_pago, forma_pago) VALUES (1, '2024-02-04', 350, '2024-02-05', 1), (1, '2024-03-04', 350, NULL, NULL)")
        Insertar("INSERT INTO reporte (cliente_id, detalles, status) VALUES (1, 'Se va: no le llega la señal', 0)")
        Insertar("INSERT INTO cliente (id, nombre, id_comunidad, id_tiposcliente, estatus, cantidad) VALUES (2, 'Hugo Paz', @c, 1, 1, 300)", "@c", cat.Norte)

        Dim fichaDelReintegro As String = Nothing
        Dim atender = Function(f As Form) As Boolean
                          If ContestarInputBox(f, "Antena recogida", "La trajo su hijo, en buen estado") Then Return True
                          If f.Text <> "Reintegrar del baúl" Then Return False
                          fichaDelReintegro = Campo(Of Label)(f, "lblFicha").Text
                          Dim reintegrar = Campo(Of Button)(f, "btnReintegrar")
                          ' La comunidad y el tipo se preseleccionan con lo que guardó el baúl.
                          If Not reintegrar.Enabled Then Return False
                          reintegrar.PerformClick()
                          Return True
                      End Function

        Try
            Using avisos As New Avisos(DialogResult.Yes), dialogos As New Ventanas(atender), b As New baul()
                b.Show()
                Application.DoEvents()
                Dim estado = Campo(Of Label)(b, "lblEstado")
                ' Dar de baja: se marca al cliente, se escribe el motivo y se archiva (borrando su registro).
                Dim candidatos = Campo(Of DataGridView)(b, "dgvCandidatos")
                Dim fila = candidatos.Rows.Cast(Of DataGridViewRow)().First(Function(r) Convert.ToString(r.Cells("Cliente").Value) = "Fer Soto")
                fila.Cells("Archivar").Value = True
                Campo(Of TextBox)(b, "txtMotivo").Text = "Se mudó de la comunidad"
                Clic(Campo(Of Button)(b, "btnArchivar"))
                Assert.True(estado.Text.StartsWith("1 cliente(s) archivados"), estado.Text & vbLf & avisos.Todo)
                Assert.Equal({"Hugo Paz"}, Columna(candidatos, "Cliente").ToArray())
                Assert.Equal(0L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM cliente WHERE id = 1")))
                Assert.Equal("2|1|Se mudó de la comunidad|" & mac,
                             Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', (SELECT COUNT(*) FROM pagos_archivo), (SELECT COUNT(*) FROM reporte_archivo), motivo, mac) FROM cliente_archivo")))
                Assert.Equal("0|0|0", Router($":put ([:len [/ip dhcp-server lease find mac-address=""{mac}""]] . ""|"" . [:len [/queue simple find target=""{ip}/32""]] . ""|"" . [:len [/ip hotspot user find name=""{mac}""]])"))

                ' Consultar archivados: por nombre, con su cobranza y sus reportes.
                Campo(Of TextBox)(b, "txtBuscarArchivo").Text = "Soto"
                Clic(Boton(b, "Buscar"))
                Dim archivo = Campo(Of DataGridView)(b, "dgvArchivo")
                Assert.Equal({"Fer Soto"}, Columna(archivo, "nombre").ToArray())
                archivo.CurrentCell = archivo.Rows(0).Cells("nombre")
                Assert.Equal(2, Campo(Of DataGridView)(b, "dgvPagosArchivo").Rows.Count)
                Assert.Equal({"SIN ATENDER"}, Columna(Campo(Of DataGridView)(b, "dgvReportesArchivo"), "estado").ToArray())

                ' La antena: primero queda pendiente de recoger, luego se recoge.
                Dim pendiente = Campo(Of Label)(b, "lblPendienteBaja")
                Clic(Boton(b, "Falta recoger antena"))
                Assert.Equal("PENDIENTE: Recoger antena", pendiente.Text)
                Clic(Boton(b, "Ya recogí la antena"))
                Assert.StartsWith("Recoger antena: hecho el", pendiente.Text)
                Assert.Equal("La trajo su hijo, en buen estado", Convert.ToString(Entorno.Valor("SELECT nota FROM baja_bitacora")))
                Assert.Equal(1L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM equipo_bitacora WHERE mac = @mac AND movimiento = 'RETIRADO'", "@mac", mac)))

                ' Reintegrar: vuelve como cliente nuevo (el número libre más bajo), pendiente de instalar.
                Clic(Campo(Of Button)(b, "btnReintegrar"))
                Assert.Contains("antes era el cliente 1", fichaDelReintegro)
                Assert.Equal("Fer Soto|2|" & cat.Norte & "|1|0",
                             Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', nombre, estatus, id_comunidad, id_tiposcliente, (SELECT COUNT(*) FROM pagos WHERE cliente_id = 1)) FROM cliente WHERE id = 1")))
                Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT cliente_id_nuevo FROM cliente_archivo")))
                Assert.Equal(1L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM reporte r JOIN reporte_tipo t ON t.id = r.tipo_id WHERE r.cliente_id = 1 AND r.status = 0 AND t.clave = @clave", "@clave", ReporteTipos.ClaveInstalacion)))
                Assert.Contains("quedó reintegrado como cliente 1", avisos.Todo)

                ' Un folio ya reintegrado no se reintegra dos veces.
                archivo.CurrentCell = archivo.Rows(0).Cells("nombre")
                Clic(Campo(Of Button)(b, "btnReintegrar"))
                Assert.Contains("ya se había reintegrado como cliente 1", estado.Text)
                Assert.Equal(1L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM cliente WHERE nombre = 'Fer Soto'")))
                Assert.Empty(dialogos.Cerradas)
            End Using
        Finally
            LimpiarRouter(ip, mac)
        End Try
    End Sub

    ' ---------------------------------------------------------------- reglas

    <Fact>
    Public Sub AltaDeClienteSinEquipoOSinRouterQuedaPendienteDeInstalarConSuReporte()
        Entorno.BaseNueva()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim plan = Insertar("INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada, activo) VALUES ('Hogar 10', 350, '2M', '10M', 1)")
        Dim alta = Sub(nombre As String, ip As String, mac As String)
                       Using f As New altaClientes()
                           f.Show()
                           Application.DoEvents()
                           f.TextBox1.Text = nombre
                           f.ComboBox1.SelectedValue = norte
                           Campo(Of ComboBox)(f, "cboPlan").SelectedValue = plan
                           Campo(Of TextBox)(f, "txtIp").Text = ip
                           Campo(Of TextBox)(f, "txtMac").Text = mac
                           If ip <> "" Then Campo(Of CheckBox)(f, "chkRouter").Checked = True
                           Clic(f.Button1)
                       End Using
                       CerrarLaLista()
                   End Sub
        Dim reporte = Function(nombre As String) Convert.ToString(Entorno.Valor(
            "SELECT CONCAT_WS('|', c.estatus, t.clave, r.status, r.detalles) FROM cliente c JOIN reporte r ON r.cliente_id = c.id JOIN reporte_tipo t ON t.id = r.tipo_id WHERE c.nombre = @n", "@n", nombre))

        Using avisos As New Avisos(DialogResult.Yes)
            ' Sin IP ni MAC: nada que crear en el router todavía.
            alta("Ivan Ríos", "", "")
            Assert.StartsWith("2|INSTALACION|0|", reporte("Ivan Ríos"))
            Assert.Contains("Falta instalarle el equipo", reporte("Ivan Ríos"))

            ' Con IP y MAC pero el router no contesta: queda guardado, pendiente y con la nota de lo que faltó.
            MikrotikConfiguracion.Puerto = 1
            alta("Julia Mar", "127.77.15.10", "02:C1:1E:0F:00:10")
            Assert.Contains("no se pudo entrar al router", avisos.Todo)
            Assert.StartsWith("2|INSTALACION|0|", reporte("Julia Mar"))
            Assert.Contains("el router no aceptó el alta", reporte("Julia Mar"))
            Assert.Equal(0L, Convert.ToInt64(Entorno.Valor("SELECT COUNT(*) FROM cliente WHERE estatus = 1")))
        End Using
    End Sub

    <Fact>
    Public Sub CambioDeCuotaSinCambioDePaquetePideMotivoYNoActivaAlPendiente()
        Entorno.BaseNueva()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim p10 = Insertar("INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada, activo) VALUES ('Hogar 10', 350, '2M', '10M', 1)")
        Dim p20 = Insertar("INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada, activo) VALUES ('Hogar 20', 450, '4M', '20M', 1)")
        ' Pendiente de instalar, con la cuota de antes de que el paquete subiera a 350.
        Insertar("INSERT INTO cliente (id, nombre, id_comunidad, id_tiposcliente, estatus, cantidad, plan_id, velocidad_subida, velocidad_bajada, fecha_alta, ult_pago) " &
                 "VALUES (1, 'Karla Cruz', @c, 1, 2, 300, @p, '2M', '10M', '2024-01-10', '2024-01-10')", "@c", norte, "@p", p10)

        Dim motivo As String = ""
        Dim atender = Function(f As Form) ContestarInputBox(f, "Cambio de cuota mensual", motivo)
        Using avisos As New Avisos(DialogResult.Yes), dialogos As New Ventanas(atender)
            Dim guardar = Sub()
                              Using f = AbrirFicha(1)
                                  ' Se vuelve a elegir su mismo paquete: la cuota pasa a la tarifa vigente.
                                  Dim cbo = Campo(Of ComboBox)(f, "cboPlan")
                                  cbo.SelectedValue = p20
                                  cbo.SelectedValue = p10
                                  Assert.Equal("350", Campo(Of TextBox)(f, "txtCosto").Text)
                                  Clic(f.Button1)
                              End Using
                              CerrarLaLista()
                          End Sub
            ' Sin motivo no se guarda nada.
            guardar()
            Assert.Contains("Sin motivo no se guarda el cambio de cuota", avisos.Todo)
            Assert.Equal("300.00|2", Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', cantidad, estatus) FROM cliente WHERE id = 1")))

            motivo = "Se actualizó la tarifa del paquete"
            guardar()
            Assert.Empty(dialogos.Cerradas)
        End Using
        ' La cuota nueva queda con su motivo en la bitácora de costos; sigue pendiente de instalar.
        Assert.Equal("350.00|2|" & p10, Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', cantidad, estatus, plan_id) FROM cliente WHERE id = 1")))
        Assert.Equal("300.00|350.00|Se actualizó la tarifa del paquete",
                     Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', costo_anterior, costo_nuevo, motivo) FROM bitacora_costo WHERE cliente_id = 1")))
        ' Queda como ajuste del mismo paquete, no como cambio de paquete.
        Assert.Equal($"{p10}|{p10}|300.00|350.00", Convert.ToString(Entorno.Valor("SELECT CONCAT_WS('|', plan_antes, plan_despues, cuota_antes, cuota_despues) FROM plan_ajuste WHERE cliente_id = 1")))
    End Sub

End Class

''' <summary>
''' altaClientes en la ventana principal, como la usa el programa: en un proceso propio, porque las pruebas de
''' arriba abren pantallas fuera de ella y Mono les deja ventanas ya desechadas que luego se repintan.
''' </summary>
Public Class VueltaALaListaTests

    ''' <summary>
    ''' Desde el menú: Clientes Alta guarda y la lista de clientes vuelve dentro de la ventana principal;
    ''' el puntero pasa sobre ella y el menú sigue abriendo pantallas (en Mono, sin ventana desechada).
    ''' </summary>
    <Fact>
    Public Sub AltaDeClienteVuelveALaListaYElMenuSigueAndando()
        Entorno.BaseNueva()
        Entorno.PermisosDelLogin()
        ' Como en el programa, que termina: un error en un mensaje de ventana sale de DoEvents y tumba la prueba.
        Dim terminar As ThreadExceptionEventHandler = Sub(o, e) Throw New InvalidOperationException("Error en un mensaje de ventana", e.Exception)
        AddHandler Application.ThreadException, terminar
        Dim mdi = SistemaAdministrativo.My.MyProject.Forms.MDIParent1
        Try
            Using New Avisos(DialogResult.Yes)
                mdi.Show()
                Application.DoEvents()
                mdi.ClientesAltaToolStripMenuItem.PerformClick()
                Dim alta = mdi.MdiChildren.OfType(Of altaClientes)().Single()
                alta.TextBox1.Text = "Ana Paz"
                alta.Button1.PerformClick()
                Dim lista = mdi.MdiChildren.OfType(Of Principal)().Single()
                Dim punto = lista.PointToScreen(New Point(40, 40))
                ' El menú cierra la lista y abre la otra pantalla; el puntero sigue pasando por ahí.
                mdi.PlanesToolStripMenuItem.PerformClick()
                For i = 1 To 20
                    Cursor.Position = punto + New Size(i * 10, i * 5)
                    Application.DoEvents()
                    Thread.Sleep(20)
                Next
                Assert.Contains(mdi.MdiChildren, Function(f) TypeOf f Is planes AndAlso f.Visible)
            End Using
        Finally
            RemoveHandler Application.ThreadException, terminar
        End Try
    End Sub

End Class
