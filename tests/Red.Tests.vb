Imports System.Reflection
Imports System.Threading

''' <summary>
''' Mapa de la red con «Revisar la red ahora» (RutinaRevision / RevisionClientes), Equipos de la red
''' (catálogo y detección desde los vecinos del router), Verificar velocidades, Diagnóstico de enlace
''' por comunidad (topología, cadena de pings, antena por SSH), Equipos apagados, Monitoreo en vivo con
''' PanelHistorial, Buscar actualización (ActualizadorApp.BuscarADemanda) y Diagnóstico del cliente.
''' Las IPs de los datos son de 127.0.0.0/8 (el router de prueba contesta el ping por ellas); las
''' del router de prueba (172.16.10.x, sus vecinos) sólo se comparan en la base, no se les manda nada.
''' </summary>
Public Class RedTests

    ' ---------------------------------------------------------------- ayudas

    Private Shared Function BaseDeCero() As String
        ' Callers throw away the returned string. The call exists so each test starts on a fresh
        ' database, and every test that seeds rows calls it before its first insert.
        Return Entorno.BaseNueva()
    End Function

    ''' <summary>Lo que hace el clic del usuario en un botón de una ventana hija del MDI, que aquí no se muestra.</summary>
    Private Shared Sub Pulsar(ventana As Form, manejador As String)
        ' GetMethod with Instance and NonPublic looks up the form's private handler by its exact
        ' name. A misspelled name makes GetMethod return Nothing, and the Invoke then fails with a
        ' NullReferenceException. The handler gets Nothing as sender and EventArgs.Empty, so it
        ' must not depend on which control raised it.
        ventana.GetType().GetMethod(manejador, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ventana, {Nothing, EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Runs a scalar query through Entorno.Valor and converts the value to Integer. Tests use it
    ''' for COUNT(*) and MAX(id) checks against the rows they seeded.
    ''' </summary>
    Private Shared Function Numero(sql As String, ParamArray parametros() As Object) As Integer
        Return Convert.ToInt32(Entorno.Valor(sql, parametros))
    End Function

    ''' <summary>
    ''' Same scalar query as Numero, but returned as text. This lets a CONCAT_WS result such as
    ''' "1|0|3|0|SI" check several columns in one assertion.
    ''' </summary>
    Private Shared Function Texto(sql As String, ParamArray parametros() As Object) As String
        Return Convert.ToString(Entorno.Valor(sql, parametros))
    End Function

    ''' <summary>
    ''' Collects one named column from every grid row, in display order. Convert.ToString turns
    ''' empty cell values into "", so a missing value compares as an empty string instead of
    ''' throwing.
    ''' </summary>
    Private Shared Function Columna(rejilla As DataGridView, nombre As String) As List(Of String)
        Return rejilla.Rows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToString(r.Cells(nombre).Value)).ToList()
    End Function

    ''' <summary>
    ''' Picks the first row whose named column equals the value. First throws
    ''' InvalidOperationException when no row matches, so a missing row fails the test right here.
    ''' </summary>
    Private Shared Sub Elegir(rejilla As DataGridView, columna As String, valor As String)
        Dim fila = rejilla.Rows.Cast(Of DataGridViewRow)().First(Function(r) Convert.ToString(r.Cells(columna).Value) = valor)
        ' The current cell is set to the first visible cell because a DataGridView rejects a
        ' hidden cell as current. Moving the current cell is what triggers the form's own
        ' selection handling; marking the row Selected alone would not.
        rejilla.CurrentCell = fila.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
        fila.Selected = True
    End Sub

    ''' <summary>
    ''' Polls the condition while pumping the message loop with DoEvents, so work that reports back
    ''' through the UI thread can complete. On timeout it returns without error, and the assertion
    ''' that follows reports the failure. With the default 30 seconds and 20 ms sleeps, the
    ''' condition is checked at most about 1500 times.
    ''' </summary>
    Private Shared Sub Esperar(condicion As Func(Of Boolean), Optional segundos As Integer = 30)
        Dim fin = Date.Now.AddSeconds(segundos)
        Do Until condicion() OrElse Date.Now > fin
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Quita del router de prueba las colas de las IPs dadas (para dejarlo como estaba).</summary>
    Private Shared Sub QuitarColas(ParamArray ips() As String)
        ' Opens its own router connection and asserts it succeeds before removing anything. Each
        ' removal matches a simple queue whose target is the IP with a /32 mask.
        Using mk As New MikrotikServicio()
            Assert.True(mk.Conectar().Exito)
            For Each ip In ips
                mk.Ejecutar($"/queue simple remove [find target=""{ip}/32""]")
            Next
        End Using
    End Sub

    ' ---------------------------------------------------------------- mapa de la red

    <Fact>
    Public Sub MapaRevisarLaRedGuardaLaRevisionYMarcaLoQueNoResponde()
        ' Norte gets three chain devices and Sur gets none. After the review, Sur is therefore
        ' reported as impossible to check, and only one block is actually reviewed.
        BaseDeCero()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Sur', 1)")
        Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden) VALUES " &
                 "(@c, 'emisor_oficina', 'Sectorial oficina', '127.0.37.2', 1), (@c, 'receptor_comunidad', 'Receptor Norte', '127.0.37.3', 2)", "@c", norte)
        Dim emisor = Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden) VALUES (@c, 'emisor_cliente', 'Emisor clientes', '127.0.37.4', 3)", "@c", norte)
        Dim ana = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip, emisor_id) VALUES ('Ana', @c, 1, '127.0.37.50', @e)", "@c", norte, "@e", emisor)
        ' Beto tiene la IP mal capturada: no se le puede hacer ping, cuenta como que no responde.
        Dim beto = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip, emisor_id) VALUES ('Beto', @c, 1, '127.0.37.500', @e)", "@c", norte, "@e", emisor)
        Dim carla = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Carla de baja', @c, 0, '127.0.37.51')", "@c", norte)

        Using avisos As New Avisos(DialogResult.OK), mapa As New mapaRed()
            mapa.Show()
            Application.DoEvents()
            Dim resumen = Campo(Of Label)(mapa, "lblResumen")
            ' Before any review, the summary counts only the two active clients. Carla has estatus
            ' 0 and is excluded, and no one is marked as not responding yet.
            Assert.Contains("2 cliente(s) · 0 sin responder", resumen.Text)

            ' The assertions right after the click assume the review has finished, and the map has
            ' been rebuilt from the saved results, by the time PerformClick returns.
            Campo(Of Button)(mapa, "btnRevisar").PerformClick()

            Dim estado = Campo(Of Label)(mapa, "lblEstado").Text
            Assert.Contains("Comunidades: 1 bloque(s) revisados, todo responde.", estado)
            Assert.Contains("Sin equipos capturados (no se pudieron revisar): Sur.", estado)
            ' El mapa se vuelve a armar con lo guardado: Beto sale sin responder.
            Assert.Contains("2 cliente(s) · 1 sin responder", resumen.Text)
            Assert.Equal("", avisos.Todo)
        End Using

        ' La corrida queda en su bitácora, con la comunidad revisada de punta a punta.
        Assert.Equal(1, Numero("SELECT COUNT(*) FROM revision_diaria"))
        ' Worked values: 1 block (Norte, since Sur has no devices), 0 blocks with a failure, and 3
        ' devices (emisor_oficina, receptor_comunidad and emisor_cliente). That gives 0 devices
        ' down and internet reported as SI.
        Assert.Equal("1|0|3|0|SI", Texto("SELECT CONCAT_WS('|', bloques, bloques_con_falla, equipos, equipos_caidos, internet) FROM revision_diaria"))
        Assert.Equal("OK", Texto("SELECT resultado FROM diagnostico_red WHERE comunidad_id = @c", "@c", norte))
        ' Exactly three detail rows under Norte's diagnosis responded, one per chain device. Ana's
        ' successful ping is therefore not counted among them.
        Assert.Equal(3, Numero("SELECT COUNT(*) FROM diagnostico_detalle d JOIN diagnostico_red r ON r.id = d.diagnostico_id WHERE r.comunidad_id = @c AND d.respondio = 1", "@c", norte))
        ' Cada cliente activo queda con su estado; el que no respondió, además, con su folio.
        Assert.Equal("1|rutina", Texto("SELECT CONCAT_WS('|', responde, origen) FROM cliente_estado_red WHERE cliente_id = @c", "@c", ana))
        ' Beto's address has an octet of 500, so it cannot be pinged. It is stored exactly like a
        ' real timeout: responde 0 with origen rutina.
        Assert.Equal("0|rutina", Texto("SELECT CONCAT_WS('|', responde, origen) FROM cliente_estado_red WHERE cliente_id = @c", "@c", beto))
        ' A client with estatus 0 gets no state row at all, rather than a negative one.
        Assert.Equal(0, Numero("SELECT COUNT(*) FROM cliente_estado_red WHERE cliente_id = @c", "@c", carla))
        ' The client that did not respond also gets a diagnostico_red row of its own, with result
        ' FALLA.
        Assert.Equal("FALLA", Texto("SELECT resultado FROM diagnostico_red WHERE cliente_id = @c", "@c", beto))
    End Sub

    ''' <summary>El equipo propio del cliente (rol cpe_cliente) sale con su cliente, no otra vez entre los de la comunidad.</summary>
    <Fact>
    Public Sub MapaNoCuentaDosVecesElEquipoDelCliente()
        ' Checks that a device with rol cpe_cliente, linked to a client through cliente_id, is
        ' counted once under that client rather than again among the community's devices.
        BaseDeCero()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim emisor = Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden) VALUES (@c, 'emisor_cliente', 'Emisor clientes', '127.0.37.4', 3)", "@c", norte)
        Dim ana = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip, emisor_id) VALUES ('Ana', @c, 1, '127.0.37.50', @e)", "@c", norte, "@e", emisor)
        ' The CPE row has the same IP as Ana and points to her through cliente_id. That link is
        ' what lets the map fold the device into the client.
        Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, cliente_id) VALUES (@c, 'cpe_cliente', 'CPE Ana', '127.0.37.50', @a)", "@c", norte, "@a", ana)

        Using avisos As New Avisos(DialogResult.OK), mapa As New mapaRed()
            mapa.Show()
            Application.DoEvents()
            ' Los dos routers y el emisor; Ana sale una vez, como cliente.
            Assert.StartsWith("3 equipo(s) de red · 1 cliente(s)", Campo(Of Label)(mapa, "lblResumen").Text)
        End Using
    End Sub

    ' ---------------------------------------------------------------- equipos de la red

    <Fact>
    Public Sub EquiposDetectarDesdeElRouterCompletaModeloMacYFirmware()
        BaseDeCero()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim marca = Insertar("INSERT INTO equipo_marca (nombre) VALUES ('Ubiquiti')")
        Dim nano = Insertar("INSERT INTO equipo_modelo (marca_id, nombre, tipo, banda) VALUES (@m, 'NanoStation M5', 'cpe', '5GHz')", "@m", marca)
        ' Los dos son vecinos que anuncia el router de prueba; el de la oficina ya trae su modelo.
        Dim oficina = Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden, marca_id, modelo_id, modelo) VALUES (@c, 'emisor_oficina', 'Oficina', '172.16.10.2', 1, @m, @mo, 'NanoStation M5')", "@c", norte, "@m", marca, "@mo", nano)
        ' Sectorial has no brand or model captured. It is the only device detection can fill in,
        ' which is why the status reports one device completed.
        Dim sectorial = Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden) VALUES (@c, 'emisor_cliente', 'Sectorial', '172.16.10.4', 2)", "@c", norte)

        Using avisos As New Avisos(DialogResult.OK), ventana As New equipos()
            ventana.Show()
            Application.DoEvents()
            Dim rejilla = Campo(Of DataGridView)(ventana, "dgvSistema")
            ' Both seeded devices are listed before detection. The count at the end proves
            ' detection adds no rows of its own.
            Assert.Equal(2, rejilla.Rows.Count)

            ' La ventana es hija del MDI (oculto en la prueba): sus botones se pulsan por su manejador.
            Pulsar(ventana, "btnDetectar_Click")

            ' The new model also appears in the grid's modelo column, so the grid is refreshed
            ' after detection and not only the database.
            Assert.StartsWith("Se completó el modelo de 1 equipo(s)", Campo(Of Label)(ventana, "lblEstado").Text)
            Assert.Contains("Rocket M5", Columna(rejilla, "modelo"))
            Assert.Equal("", avisos.Todo)
        End Using

        ' The query joins to equipo_marca, so it also proves detection set marca_id to the
        ' existing brand row. visto_router 1 records that the router announced this device.
        Assert.Equal("Rocket M5|Ubiquiti|F0:9F:C2:00:10:04|XW.v6.3.6|1",
                     Texto("SELECT CONCAT_WS('|', d.modelo, mk.nombre, d.mac, d.firmware, d.visto_router) FROM comunidad_dispositivo d JOIN equipo_marca mk ON mk.id = d.marca_id WHERE d.id = @id", "@id", sectorial))
        ' El modelo ya capturado no se toca; la MAC sí se refresca.
        Assert.Equal($"{nano}|DC:2C:6E:00:10:02", Texto("SELECT CONCAT_WS('|', modelo_id, mac) FROM comunidad_dispositivo WHERE id = @id", "@id", oficina))
        ' El vecino que no está capturado (172.16.10.3) no se da de alta.
        Assert.Equal(2, Numero("SELECT COUNT(*) FROM comunidad_dispositivo"))
    End Sub

    ''' <summary>
    ''' Checks the new-device form's validation order: address format first, then uniqueness inside
    ''' the chosen community, and only then the insert.
    ''' </summary>
    <Fact>
    Public Sub EquiposNuevaAntenaExigeIpValidaYQueNoSeRepitaEnLaComunidad()
        BaseDeCero()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden) VALUES (@c, 'emisor_oficina', 'Oficina', '127.0.38.2', 4)", "@c", norte)

        Using avisos As New Avisos(DialogResult.OK), ventana As New equipos()
            ventana.Show()
            Application.DoEvents()
            Dim estado = Campo(Of Label)(ventana, "lblEstado")
            ' btnNuevo is pressed before the fields are filled, so the form is in new-record mode
            ' when btnGuardar runs.
            Pulsar(ventana, "btnNuevo_Click")
            Campo(Of ComboBox)(ventana, "cboComunidad").SelectedValue = norte
            Campo(Of TextBox)(ventana, "txtNombre").Text = "Sectorial 2"
            Dim ip = Campo(Of TextBox)(ventana, "txtIp")

            ' A three-part address fails validation before any database lookup. The message quotes
            ' the text exactly as typed.
            ip.Text = "127.0.38"
            Pulsar(ventana, "btnGuardar_Click")
            Assert.Equal("'127.0.38' no es una dirección IP válida.", estado.Text)
            ip.Text = "127.0.38.2"
            Pulsar(ventana, "btnGuardar_Click")
            Assert.StartsWith("En esa comunidad ya hay un equipo con esa IP.", estado.Text)
            Assert.Equal(1, Numero("SELECT COUNT(*) FROM comunidad_dispositivo"))

            ' Worked ordering: Norte's only existing device has orden 4, so the saved device takes
            ' 5. It is also stored with en_trazo 1 and auditoria enlace.
            ip.Text = "127.0.38.5"
            Pulsar(ventana, "btnGuardar_Click")
            Assert.Equal("Equipo guardado.", estado.Text)
            Assert.Equal("", avisos.Todo)
        End Using
        ' Nace dentro del trazo, con el rol que propone la ficha y en el siguiente orden libre.
        Assert.Equal("emisor_cliente|Sectorial 2|5|1|enlace",
                     Texto("SELECT CONCAT_WS('|', rol, nombre, orden, en_trazo, auditoria) FROM comunidad_dispositivo WHERE ip = '127.0.38.5' AND comunidad_id = @c", "@c", norte))
    End Sub

    ' ---------------------------------------------------------------- velocidades

    <Fact>
    Public Sub VelocidadesComparaContraLasColasYAplicaLaDelSistemaAlRouter()
        ' Compares each client's stored upload/download speeds with the router's simple queue for
        ' that IP. It then pushes the stored speed to the router for one mismatched client.
        BaseDeCero()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim dora = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip, velocidad_subida, velocidad_bajada) VALUES ('Dora', @c, 1, '127.0.39.61', '5M', '10M')", "@c", norte)
        Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip, velocidad_subida, velocidad_bajada) VALUES ('Eli', @c, 1, '127.0.39.62', '3M', '6M')", "@c", norte)
        Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip, velocidad_subida, velocidad_bajada) VALUES ('Fer', @c, 1, '127.0.39.63', '4M', '8M')", "@c", norte)
        ' The three clients' queues are removed first so leftovers from an earlier failed run
        ' cannot change the counts. The Finally removes them again so the router ends as it
        ' started.
        QuitarColas("127.0.39.61", "127.0.39.62", "127.0.39.63")
        Try
            Using mk As New MikrotikServicio()
                Assert.True(mk.Conectar().Exito)
                ' Dora's queue is 2M/4M against her captured 5M/10M, which produces the single
                ' mismatch.
                mk.Ejecutar("/queue simple add name=""prueba-red-dora"" target=127.0.39.61 max-limit=2M/4M")
                ' Misma velocidad que el sistema, escrita en bits.
                mk.Ejecutar("/queue simple add name=""prueba-red-eli"" target=127.0.39.62 max-limit=3000000/6000000")
            End Using

            ' DialogResult.Yes answers the confirmation shown before the router is written. Its
            ' text is checked after the click.
            Using avisos As New Avisos(DialogResult.Yes), ventana As New mikrotikVelocidades()
                ventana.Show()
                Application.DoEvents()
                Dim resumen = Campo(Of Label)(ventana, "lblResumen")
                ' Worked counts: Dora mismatches, and Eli matches because 3000000/6000000 in bits
                ' equals 3M/6M. Fer has no queue, so the grid lists only the two problem rows.
                Assert.Equal("3 clientes · 1 no concuerdan · 1 sin cola · 0 sin velocidad capturada", resumen.Text)
                Dim rejilla = Campo(Of DataGridView)(ventana, "dgv")
                Assert.Equal({"NO CONCUERDA", "Sin cola en el router"}, Columna(rejilla, "Estado").ToArray())

                Elegir(rejilla, "Cliente", "Dora")
                Campo(Of Button)(ventana, "btnAlRouter").PerformClick()

                Assert.Contains("Se va a poner 5M/10M en la cola de Dora (127.0.39.61)", avisos.Todo)
                ' After the change, Dora's queue matches, so the mismatch count drops to 0. Fer
                ' still has no queue.
                Assert.Equal("3 clientes · 0 no concuerdan · 1 sin cola · 0 sin velocidad capturada", resumen.Text)
            End Using

            Using mk As New MikrotikServicio()
                Assert.True(mk.Conectar().Exito)
                ' Reads the queue back from the router. This proves the limit was actually
                ' written, not just that the grid was refreshed.
                Assert.Equal("5M/10M", mk.ObtenerColasPorIp()("127.0.39.61"))
            End Using
            ' Exactly one successful VELOCIDAD_AJUSTE entry is logged against Dora.
            Assert.Equal(1, Numero("SELECT COUNT(*) FROM mikrotik_bitacora WHERE operacion = 'VELOCIDAD_AJUSTE' AND cliente_id = @c AND exito = 1", "@c", dora))
        Finally
            QuitarColas("127.0.39.61", "127.0.39.62", "127.0.39.63")
        End Try
    End Sub

    ' ---------------------------------------------------------------- diagnóstico de enlace

    <Fact>
    Public Sub DiagnosticoDeEnlaceCreaLaTopologiaRecorreLaCadenaYConsultaLaAntena()
        ' Builds the standard topology from an address prefix, pings the trace in order, then
        ' queries the last antenna over SSH. Both the diagnosis and its per-device detail are
        ' saved.
        BaseDeCero()
        Dim loma = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Loma', 1)")
        ' La antena AirOS de prueba cuelga al final; el router POE está en la red pero fuera del trazo.
        Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden, en_trazo) VALUES " &
                 "(@c, 'emisor_cliente', 'LiteBeam', '127.0.0.3', 9, 1), (@c, 'otro', 'Router POE', '127.0.40.9', 5, 0)", "@c", loma)

        Using avisos As New Avisos(DialogResult.OK), ventana As New mikrotikDiagnostico()
            ventana.Show()
            Application.DoEvents()
            Dim estado = Campo(Of Label)(ventana, "lblEstado")

            Dim pestanas = Campo(Of TabControl)(ventana, "pestanas")
            ' Index 1 is the topology tab. txtPrefijo must be filled before «Crear topología
            ' estándar», which builds the device addresses from it.
            pestanas.SelectedIndex = 1
            Campo(Of TextBox)(ventana, "txtPrefijo").Text = "127.0.40"
            Boton(ventana, "Crear topología estándar").PerformClick()
            ' Worked: the prefix 127.0.40 yields four new devices, .2 through .5, and the prefix
            ' is stored in comunidad_red for Loma.
            Assert.StartsWith("Topología de Loma: 4 equipo(s) nuevo(s)", estado.Text)
            Assert.Equal("127.0.40", Texto("SELECT prefijo FROM comunidad_red WHERE comunidad_id = @c", "@c", loma))
            ' Con la ventana más grande, los botones de abajo siguen a la vista, no bajo la rejilla de clientes.
            ventana.Height += 200
            Application.DoEvents()
            ' For each bottom button, GetChildAtPoint at the button's centre must return the
            ' button itself. If another control had grown over it, that control would be returned
            ' instead and Assert.Same would fail.
            For Each b In {"Guardar equipos", "Eliminar equipo", "Guardar clientes"}.Select(Function(t) Boton(ventana, t))
                Assert.Same(b, b.Parent.GetChildAtPoint(New Point(b.Left + b.Width \ 2, b.Top + b.Height \ 2)))
            Next
            pestanas.SelectedIndex = 0

            Boton(ventana, "Diagnosticar").PerformClick()
            Dim resultado = Campo(Of DataGridView)(ventana, "dgvResultado")
            ' The trace is the four generated devices in order, followed by LiteBeam with orden 9.
            ' Router POE has en_trazo 0 and is left out.
            Assert.Equal({"127.0.40.2", "127.0.40.3", "127.0.40.4", "127.0.40.5", "127.0.0.3"}, Columna(resultado, "IP").ToArray())
            Assert.All(Columna(resultado, "Responde"), Sub(r) Assert.Equal("SÍ", r))
            ' The status label quotes the newest diagnostico_red id, which ties the message to the
            ' record just saved.
            Dim folio = Numero("SELECT MAX(id) FROM diagnostico_red")
            Assert.Equal($"Enlace correcto (folio {folio})", estado.Text)

            ' The SSH query uses the selected result row's IP, so the LiteBeam row is selected
            ' first.
            Elegir(resultado, "IP", "127.0.0.3")
            Boton(ventana, "Consultar antena por SSH").PerformClick()
            Assert.Equal("Estado de la antena 127.0.0.3 consultado.", estado.Text)
            Assert.Contains("deviceName=Cliente-LiteBeam", Campo(Of TextBox)(ventana, "txtSalida").Text)
            Assert.Equal("", avisos.Todo)
        End Using

        Assert.Equal("OK", Texto("SELECT resultado FROM diagnostico_red WHERE comunidad_id = @c", "@c", loma))
        Assert.Equal(5, Numero("SELECT COUNT(*) FROM diagnostico_detalle WHERE respondio = 1"))
        Assert.Equal(0, Numero("SELECT COUNT(*) FROM diagnostico_detalle WHERE ip = '127.0.40.9'"))
    End Sub

    ''' <summary>
    ''' La regla del punto de falla: es el primer eslabón que no contesta, y si el cliente del final
    ''' sí contesta, lo caído no se le achaca a él.
    ''' </summary>
    <Fact>
    Public Sub DiagnosticoSenalaElPrimerEslabonCaidoYNoCulpaAlClienteQueResponde()
        ' Two of the three links have unusable addresses (an octet of 300, and only three parts).
        ' Only the first link can answer.
        BaseDeCero()
        Dim loma = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Loma', 1)")
        ' Dos eslabones sin IP utilizable: no se les puede hacer ping.
        Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden) VALUES " &
                 "(@c, 'emisor_oficina', 'Oficina', '127.0.40.2', 1), (@c, 'receptor_comunidad', 'Receptor', '127.0.40.300', 2), " &
                 "(@c, 'emisor_cliente', 'Sectorial', '127.0.40', 3)", "@c", loma)
        ' Iván has no emisor_id. With the client included, his diagnosis records four detail rows:
        ' the three chain devices plus his own address.
        Dim ivan = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Iván', @c, 1, '127.0.40.50')", "@c", loma)

        Using avisos As New Avisos(DialogResult.OK), ventana As New mikrotikDiagnostico()
            ventana.Show()
            Application.DoEvents()
            Dim estado = Campo(Of Label)(ventana, "lblEstado")
            Dim resumen = Campo(Of Label)(ventana, "lblResumen")

            Boton(ventana, "Diagnosticar").PerformClick()
            ' Receptor is the first link that fails. Sectorial after it also fails, but the
            ' reported point of failure is the first one in order.
            Assert.StartsWith("Falla detectada: Receptor de la comunidad (127.0.40.300)", estado.Text)
            Assert.StartsWith("Falla en Receptor de la comunidad (127.0.40.300). El eslabón anterior (Emisor de oficina, 127.0.40.2) sí responde", resumen.Text)

            ' The second run adds the client at the end of the chain, which changes how the
            ' summary assigns blame.
            Campo(Of CheckBox)(ventana, "chkIncluirCliente").Checked = True
            Boton(ventana, "Diagnosticar").PerformClick()
            ' Skip(1) drops the Oficina row, leaving Receptor NO, Sectorial NO and the client SÍ.
            Assert.Equal({"NO", "NO", "SÍ"}, Columna(Campo(Of DataGridView)(ventana, "dgvResultado"), "Responde").Skip(1).ToArray())
            Assert.StartsWith("El cliente responde", resumen.Text)
            ' When the client answers, the summary lists every link that fails, in chain order,
            ' instead of naming only the first one.
            Assert.Contains("Lo que no contesta en esta red es: Receptor de la comunidad (127.0.40.300), Emisor de clientes (127.0.40).", resumen.Text)
            Assert.Equal("", avisos.Todo)
        End Using

        ' The first run, made without the client, is stored with cliente_id NULL and carries FALLA
        ' plus the first failing link.
        Assert.Equal("FALLA|Receptor de la comunidad (127.0.40.300)", Texto("SELECT CONCAT_WS('|', resultado, punto_falla) FROM diagnostico_red WHERE cliente_id IS NULL"))
        Assert.Equal(4, Numero("SELECT COUNT(*) FROM diagnostico_detalle d JOIN diagnostico_red r ON r.id = d.diagnostico_id WHERE r.cliente_id = @c", "@c", ivan))
    End Sub

    ' ---------------------------------------------------------------- equipos apagados

    <Fact>
    Public Sub EquiposApagadosListaLosQueNoRespondieronDelMasViejoAlMasNuevo()
        ' Lists active, non-cut clients whose latest stored state is not responding, oldest first.
        ' Choosing one shows their revision history and a 30-day tally.
        BaseDeCero()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim ana = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Ana', @c, 1, '127.0.42.10')", "@c", norte)
        Dim beto = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Beto', @c, 1, '127.0.42.11')", "@c", norte)
        Dim carla = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Carla', @c, 1, '127.0.42.12')", "@c", norte)
        Dim dani = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Dani cortado', @c, 1, '127.0.42.13')", "@c", norte)
        Dim eva = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Eva de baja', @c, 0, '127.0.42.14')", "@c", norte)
        Using cn = Datos.AbrirConexion()
            ' EstadoRedCliente.Asegurar is called on a connection of its own before
            ' cliente_estado_red and cliente_revision are seeded.
            EstadoRedCliente.Asegurar(cn)
        End Using
        Dim ahora = Date.Now
        ' La foto de la última revisión de cada cliente.
        For Each c In {New With {.Id = ana, .Responde = 0, .Fecha = ahora.AddDays(-1)}, New With {.Id = beto, .Responde = 0, .Fecha = ahora.AddHours(-2)},
                       New With {.Id = carla, .Responde = 1, .Fecha = ahora.AddHours(-1)}, New With {.Id = dani, .Responde = 0, .Fecha = ahora.AddHours(-3)},
                       New With {.Id = eva, .Responde = 0, .Fecha = ahora.AddHours(-3)}}
            ' perdida is set in SQL: 0 when the client responded, 100 otherwise.
            Insertar("INSERT INTO cliente_estado_red (cliente_id, responde, fecha, perdida, origen) VALUES (@c, @r, @f, IF(@r = 1, 0, 100), 'rutina')", "@c", c.Id, "@r", c.Responde, "@f", c.Fecha)
        Next
        ' El expediente de Ana: no respondió hace 1 y 3 días, sí hace 5; la de hace 40 días ya no cuenta.
        Insertar("INSERT INTO cliente_revision (cliente_id, fecha, responde, perdida, origen) VALUES " &
                 "(@c, @f1, 0, 100, 'rutina'), (@c, @f3, 0, 100, 'diagnostico'), (@c, @f5, 1, 0, 'rutina'), (@c, @f40, 0, 100, 'rutina')",
                 "@c", ana, "@f1", ahora.AddDays(-1), "@f3", ahora.AddDays(-3), "@f5", ahora.AddDays(-5), "@f40", ahora.AddDays(-40))
        ' Dani is marked cortado in monitoreo_servicio. That keeps him out of the list and puts
        ' him in the header's cut-off count.
        Insertar("INSERT INTO monitoreo_servicio (cliente_id, ip, estado, cortado) VALUES (@c, '127.0.42.13', 'CAIDO', 1)", "@c", dani)

        Using avisos As New Avisos(DialogResult.OK), ventana As New equiposApagados()
            ventana.Show()
            Application.DoEvents()
            Dim rejilla = Campo(Of DataGridView)(ventana, "dgvApagados")
            ' Worked order: Ana's failure is a day old and Beto's two hours old, so Ana comes
            ' first. Carla responded, Dani is cut off and Eva has estatus 0.
            Assert.Equal({"Ana", "Beto"}, Columna(rejilla, "nombre").ToArray())
            Assert.Equal("2 equipo(s) sin responder en su última revisión, del que lleva más tiempo así al que menos." &
                         "   ·   1 cortado(s) tampoco responden, y no se listan: es lo esperado.", Campo(Of Label)(ventana, "lblEncabezado").Text)

            Elegir(rejilla, "nombre", "Ana")
            Application.DoEvents()
            ' The detail label follows the row chosen in dgvApagados; DoEvents lets the selection
            ' handler run before it is read.
            Assert.Equal("Expediente de revisiones de Ana:", Campo(Of Label)(ventana, "lblDetalle").Text)
            ' El expediente abarca 60 días; la estadística, 30.
            Assert.Equal(4, Campo(Of DataGridView)(ventana, "dgvHistorial").Rows.Count)
            ' Worked tally: revisions at 1, 3 and 5 days fall inside 30 days, making 3, of which
            ' one responded. Failures fall on 2 distinct days, while the 40-day-old row appears
            ' only in the 4-row history grid.
            Assert.Equal("Últimos 30 días: 3 revisión(es), respondió en 1. No respondió en 2 día(s) distinto(s).", Campo(Of Label)(ventana, "lblEstadistica").Text)
            Assert.Equal("", avisos.Todo)
        End Using
    End Sub

    ' ---------------------------------------------------------------- monitoreo

    <Fact>
    Public Sub MonitoreoMuestraEnLineaIncidenciasYElConsumoDelElegido()
        ' Shows live status, incidents and per-client consumption from the monitoreo tables. No
        ' pings are involved; every value comes from the seeded rows.
        BaseDeCero()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim ana = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Ana', @c, 1, '127.0.43.10')", "@c", norte)
        Dim beto = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Beto', @c, 1, '127.0.43.11')", "@c", norte)
        Dim dani = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Dani', @c, 1, '127.0.43.13')", "@c", norte)
        Dim ahora = Date.Now
        Dim objAna = Insertar("INSERT INTO monitoreo_servicio (cliente_id, ip, estado, ping_ms, ultima_lectura) VALUES (@c, '127.0.43.10', 'EN_LINEA', 12, @f)", "@c", ana, "@f", ahora)
        Dim objBeto = Insertar("INSERT INTO monitoreo_servicio (cliente_id, ip, estado, caido_desde, ultima_lectura) VALUES (@c, '127.0.43.11', 'CAIDO', @d, @f)", "@c", beto, "@d", ahora.AddMinutes(-95), "@f", ahora)
        Insertar("INSERT INTO monitoreo_servicio (cliente_id, ip, estado, cortado, ultima_lectura) VALUES (@c, '127.0.43.13', 'CAIDO', 1, @f)", "@c", dani, "@f", ahora)
        ' A row with no cliente_id but with a nombre and comunidad_id is a network target, listed
        ' under its own name.
        Insertar("INSERT INTO monitoreo_servicio (nombre, comunidad_id, ip, estado, ping_ms, ultima_lectura) VALUES ('Torre Norte', @c, '127.0.43.2', 'EN_LINEA', 3, @f)", "@c", norte, "@f", ahora)
        ' Beto sigue caído; Ana parpadeó hace dos días; lo de hace 40 días queda fuera de los 7 días.
        Insertar("INSERT INTO monitoreo_incidencia (objetivo_id, ip, inicio, fin) VALUES (@o, '127.0.43.11', @i, NULL)", "@o", objBeto, "@i", ahora.AddMinutes(-95))
        Insertar("INSERT INTO monitoreo_incidencia (objetivo_id, ip, inicio, fin) VALUES (@o, '127.0.43.10', @i, @f), (@o, '127.0.43.10', @v, @vf)",
                 "@o", objAna, "@i", ahora.AddDays(-2), "@f", ahora.AddDays(-2).AddSeconds(40), "@v", ahora.AddDays(-40), "@vf", ahora.AddDays(-40).AddHours(1))
        ' Contadores de Ana: 100 MB y luego 200 MB más.
        Insertar("INSERT INTO monitoreo_consumo (cliente_id, fecha, bytes_baja, bytes_sub) VALUES (@c, @f3, 0, 0), (@c, @f2, 104857600, 10485760), (@c, @f1, 314572800, 20971520)",
                 "@c", ana, "@f3", ahora.AddHours(-3), "@f2", ahora.AddHours(-2), "@f1", ahora.AddHours(-1))

        Using avisos As New Avisos(DialogResult.OK), ventana As New MonitoreoRed()
            ventana.Show()
            Application.DoEvents()
            ' Unchecking chkCortados hides cut-off targets. Dani leaves the grid but is still
            ' counted in the header.
            Campo(Of CheckBox)(ventana, "chkCortados").Checked = False
            Dim enLinea = Campo(Of DataGridView)(ventana, "dgvEnLinea")
            ' Down targets are listed before online ones, so Beto comes first.
            Assert.Equal({"Beto", "Ana", "Torre Norte"}, Columna(enLinea, "Nombre").ToArray())
            ' 95 minutes since caido_desde formats as 1 h 35 min.
            Assert.Equal("1 h 35 min", Convert.ToString(enLinea.Rows(0).Cells("Caído").Value))
            Assert.StartsWith("2 en línea · 1 caído(s) · 1 cortado(s)   ·   última lectura hace", Campo(Of Label)(ventana, "lblEncabezado").Text)

            Dim incidencias = Campo(Of DataGridView)(ventana, "dgvIncidencias")
            ' The 40-day-old incident falls outside the window. What remains is Beto's open
            ' incident and Ana's closed one, with the open one listed first.
            Assert.Equal({"Beto", "Ana"}, Columna(incidencias, "Nombre").ToArray())
            Assert.Equal("sigue caído · 1 h 35 min", Convert.ToString(incidencias.Rows(0).Cells("Duración").Value))
            ' Ana's incident lasted 40 seconds from inicio to fin and is labelled as a flicker.
            Assert.Equal("40 s (parpadeo)", Convert.ToString(incidencias.Rows(1).Cells("Duración").Value))
            Assert.Equal("Incidencias (1 abierta(s))", Campo(Of TabPage)(ventana, "tabIncidencias").Text)

            Elegir(enLinea, "Nombre", "Ana")
            Dim tabs = Campo(Of TabControl)(ventana, "tabs")
            ' Ana is selected in the online grid before switching to tabHistorial. DoEvents lets
            ' the tab change load her consumption.
            tabs.SelectedTab = Campo(Of TabPage)(ventana, "tabHistorial")
            Application.DoEvents()
            ' Worked: the download counter goes 0, 104857600, 314572800 bytes, which is 300 MB in
            ' 1048576-byte megabytes. Upload reaches 20971520 bytes, which is 20 MB.
            Assert.StartsWith("Ana · últimas 24 horas · bajó 300 MB en total (20 MB de subida)", Campo(Of Label)(ventana, "lblResumen").Text)
            Assert.Equal("", avisos.Todo)
            ' Cerrarla detiene su reloj de 30 s.
            ventana.Close()
        End Using
    End Sub

    ' ---------------------------------------------------------------- buscar actualización

    <Fact>
    Public Sub BuscarActualizacionOfreceLaVersionPublicadaSinInstalarla()
        BaseDeCero()
        ' The installer log path comes from WISP_INSTALADOR_BITACORA, with a fixed fallback. Its
        ' current content is captured so the last assertion can show the file did not change.
        Dim bitacora = If(Environment.GetEnvironmentVariable("WISP_INSTALADOR_BITACORA"), "/tmp/wisp-instalador.log")
        Dim antes = If(IO.File.Exists(bitacora), IO.File.ReadAllText(bitacora), "")

        ' La ventana que ofrece la versión nueva se cierra sin instalar, y se guarda lo que decía.
        Dim oferta As String = Nothing
        ' The Ventanas rule matches the offer window by its title, copies its title and every
        ' control's text into oferta, and closes it with Cancel so nothing is installed.
        Using avisos As New Avisos(DialogResult.OK), duenio As New Form(),
              ventanas As New Ventanas(New Ventanas.Regla(Function(f) f.Text.StartsWith("Hay una versión nueva de"),
                  Sub(f)
                      oferta = f.Text & vbLf & String.Join(vbLf, f.Controls.Cast(Of Control).Select(Function(c) c.Text))
                      f.DialogResult = DialogResult.Cancel
                      f.Close()
                  End Sub))
            duenio.Show()
            ' The test does not rely on BuscarADemanda having finished when it returns. It waits
            ' for oferta to be filled, then up to 5 seconds for the owner's cursor to return to
            ' default.
            ActualizadorApp.BuscarADemanda(duenio)
            Esperar(Function() oferta IsNot Nothing)
            Esperar(Function() duenio.Cursor Is Cursors.Default, 5)
            Assert.NotNull(oferta)
            Assert.Contains("Wisp 16.9", oferta)
            Assert.Contains("Versión 16.9", oferta)
            Assert.Contains("Instalador publicado por el portal de prueba.", oferta)
            Assert.Equal("", avisos.Todo)

            ' Un producto que el portal no tiene: se avisa que no hay nada publicado, sin error.
            Using cn = Datos.AbrirConexion()
                ' Pointing url_actualizacion at a product the local test portal has no release for
                ' exercises the nothing-published path.
                ConfiguracionSistema.Escribir(cn, "url_actualizacion", "http://127.0.0.1:8097/api/actualizacion/otro-")
            End Using
            ActualizadorApp.BuscarADemanda(duenio)
            ' This outcome arrives as notice text collected by avisos, not through the offer
            ' window, so the wait is on avisos.Textos for up to 15 seconds.
            Esperar(Function() avisos.Textos.Count > 0, 15)
            Assert.Contains("El servidor de versiones no tiene ningún instalador publicado de Wisp.", avisos.Todo)
        End Using
        ' An unchanged installer log is the evidence that neither search started an installation.
        Assert.Equal(antes, If(IO.File.Exists(bitacora), IO.File.ReadAllText(bitacora), ""))
    End Sub

    ' ---------------------------------------------------------------- diagnóstico del cliente

    <Fact>
    Public Sub DiagnosticoDelClienteRecorreSuCadenaYLoGuardaEnSuHistorial()
        ' Runs the client's own chain diagnosis on opening, then shows the router state and the
        ' stored history. The run is saved both as a diagnosis and as the client's network state.
        BaseDeCero()
        Dim norte = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden) VALUES (@c, 'emisor_oficina', 'Oficina', '127.0.52.2', 1), " &
                 "(@c, 'emisor_cliente', 'Sectorial B', '127.0.52.6', 4)", "@c", norte)
        Dim emisor = Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden) VALUES (@c, 'emisor_cliente', 'Sectorial A', '127.0.52.5', 3)", "@c", norte)
        Dim hugo = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip, usuario_mk, emisor_id) VALUES ('Hugo', @c, 1, '127.0.52.50', 'hugo-prueba-red', @e)", "@c", norte, "@e", emisor)

        ' The form is built for Hugo's id, and the checkbox is cleared before Show. The test then
        ' only waits for lblEstado to be filled.
        Using avisos As New Avisos(DialogResult.OK), ventana As New diagnosticoCliente(hugo)
            ' El usuario puede pedir que no se abra la antena en el navegador al terminar.
            Campo(Of CheckBox)(ventana, "chkAbrirAlTerminar").Checked = False
            ventana.Show()
            Dim estado = Campo(Of Label)(ventana, "lblEstado")
            ' The status label stays empty until the diagnosis finishes, so it serves as the
            ' completion signal.
            Esperar(Function() estado.Text <> "")
            ' Sólo el emisor que le da servicio, no el otro del segmento.
            Assert.Equal({"127.0.52.2", "127.0.52.5", "127.0.52.50"}, Columna(Campo(Of DataGridView)(ventana, "dgvCadena"), "IP").ToArray())
            Assert.StartsWith("Toda la cadena responde", estado.Text)
            Assert.Contains("── Estado en el router ──", Campo(Of TextBox)(ventana, "txtDetalle").Text)
            ' The run just made is the only revision on record, so the history shows one row with
            ' 0 failures.
            Assert.StartsWith("1 revisión(es), 0 con falla (0%).", Campo(Of Label)(ventana, "lblLecturaHistorial").Text)
            Assert.Equal(1, Campo(Of DataGridView)(ventana, "dgvHistorial").Rows.Count)
            Assert.Equal("", avisos.Todo)
        End Using

        Assert.Equal($"{norte}|OK", Texto("SELECT CONCAT_WS('|', comunidad_id, resultado) FROM diagnostico_red WHERE cliente_id = @c", "@c", hugo))
        ' The state is saved with origen diagnostico, unlike rutina in the review test.
        Assert.Equal("1|diagnostico", Texto("SELECT CONCAT_WS('|', responde, origen) FROM cliente_estado_red WHERE cliente_id = @c", "@c", hugo))
    End Sub

End Class

''' <summary>
''' El diagnóstico de enlace desde el menú de la ventana principal, en un proceso propio: con ella a la vista, las
''' ventanas sueltas de RedTests reciben al cerrarse mensajes de Mono.
''' </summary>
Public Class TopologiaDesdeElMenuTests

    ''' <summary>Red › Diagnóstico de enlace from the main window's menu, on its Topología tab.</summary>
    Private Shared Function AbrirTopologia() As mikrotikDiagnostico
        ' Opening through the menu item makes the diagnosis window an MDI child of the main
        ' window. Single throws when zero or more than one such child is open.
        Dim principal = VentanaPrincipal()
        principal.MikrotikDiagnosticoToolStripMenuItem.PerformClick()
        Dim ventana = principal.MdiChildren.OfType(Of mikrotikDiagnostico)().Single()
        Campo(Of TabControl)(ventana, "pestanas").SelectedIndex = 1
        Return ventana
    End Function

    ''' <summary>
    ''' Desde el menú, Topología: el emisor que se elige en la celda del cliente se guarda, y sin emisor
    ''' la celda dice «(sin asignar)». Con la celda abierta se puede cambiar de comunidad.
    ''' </summary>
    <Fact>
    Public Sub DiagnosticoDeEnlaceGuardaDeQueEmisorCuelgaElCliente()
        ' Besides the fresh base, these tests call Entorno.PermisosDelLogin before using the main
        ' window's menu.
        Entorno.BaseNueva()
        Entorno.PermisosDelLogin()
        Dim loma = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Loma', 1)")
        Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Norte', 1)")
        Dim emisor = Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden) VALUES (@c, 'emisor_cliente', 'LiteBeam', '127.0.0.3', 9)", "@c", loma)
        Dim ana = Insertar("INSERT INTO cliente (nombre, id_comunidad, estatus, ip) VALUES ('Ana', @c, 1, '127.0.0.50')", "@c", loma)

        Using New Avisos(DialogResult.OK)
            Dim ventana = AbrirTopologia()
            Try
                Dim clientes = Campo(Of DataGridView)(ventana, "dgvClientesRed")
                ' Column index 2 holds the emisor selector for the client row, and it shows «(sin
                ' asignar)» while emisor_id is empty.
                Dim celda = clientes.Rows(0).Cells(2)
                Assert.Equal("(sin asignar)", celda.FormattedValue)
                clientes.CurrentCell = celda
                ' BeginEdit(True) opens the combo editor. Selecting index 1 picks Loma's only
                ' emisor, which the stored emisor_id confirms.
                clientes.BeginEdit(True)
                CType(clientes.EditingControl, ComboBox).SelectedIndex = 1
                Entorno.Pulsar(Boton(ventana, "Guardar clientes"))
                Assert.Equal("1 cliente(s) actualizados.", Campo(Of Label)(ventana, "lblEstado").Text)
                ' The saved emisor_id must equal the LiteBeam's id.
                Assert.Equal(emisor, CInt(Entorno.Valor("SELECT emisor_id FROM cliente WHERE id = @c", "@c", ana)))

                clientes.CurrentCell = clientes.Rows(0).Cells(2)
                clientes.BeginEdit(True)
                ' With the cell still in edit mode, switching cboComunidad to Norte reloads the
                ' grid. Norte has no clients, so the grid ends with zero rows and the switch must
                ' not throw.
                Campo(Of ComboBox)(ventana, "cboComunidad").SelectedIndex = 1
                Assert.Equal(0, clientes.Rows.Count)
            Finally
                ' The window is closed in Finally so an MDI child never stays open after a failed
                ' assertion.
                ventana.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Topología: «Qué se le revisa» muestra la etiqueta de lo que se le revisa al equipo, y lo que se
    ''' elige en su celda es lo que se guarda.
    ''' </summary>
    <Fact>
    Public Sub DiagnosticoDeEnlaceGuardaQueSeLeRevisaAlEquipo()
        Entorno.BaseNueva()
        Entorno.PermisosDelLogin()
        Dim loma = Insertar("INSERT INTO comunidad (descripcion, estatus) VALUES ('Loma', 1)")
        Dim equipo = Insertar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, orden) VALUES (@c, 'emisor_cliente', 'LiteBeam', '127.0.0.3', 9)", "@c", loma)

        Using New Avisos(DialogResult.OK)
            Dim ventana = AbrirTopologia()
            Try
                Dim equipos = Campo(Of DataGridView)(ventana, "dgvDispositivos")
                ' A device saved without an explicit auditoria displays the label for link
                ' checking.
                Assert.Equal("Enlace (responde y su latencia)", equipos.Rows(0).Cells("auditoria").FormattedValue)
                equipos.CurrentCell = equipos.Rows(0).Cells("auditoria")
                equipos.BeginEdit(True)
                ' The editor offers labels, so the item is chosen by its visible text.
                CType(equipos.EditingControl, ComboBox).SelectedItem = "No se audita"
                Entorno.Pulsar(Boton(ventana, "Guardar equipos"))
                Assert.Equal("1 equipo(s) guardados.", Campo(Of Label)(ventana, "lblEstado").Text)
                ' The label «No se audita» is stored as ninguna, and the grid maps the stored
                ' value back to the same label after saving.
                Assert.Equal("ninguna", CStr(Entorno.Valor("SELECT auditoria FROM comunidad_dispositivo WHERE id = @d", "@d", equipo)))
                Assert.Equal("No se audita", equipos.Rows(0).Cells("auditoria").FormattedValue)
            Finally
                ventana.Close()
            End Try
        End Using
    End Sub

End Class
