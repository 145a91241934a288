Imports System.Reflection
Imports System.Threading

''' <summary>
''' pruAnt (leases y usuarios de hotspot deshabilitados), mikrotikPanel (alta, corte, activación,
''' velocidad, revisión, listados, prueba), mikrotikPendientes (reintentar y descartar), corteMensual
''' (corte del periodo a mano), prorrogaPago con prorrogaDialogo y mikrotikConfig (probar y guardar);
''' y las reglas del corte y la baja automáticos que
''' MDIParent1 corre al entrar (CorteAutomatico, BajaAutomatica).
''' El router es el sustituto de stubs/ (compartido): cada prueba usa MACs, IPs de 127.0.0.0/8 y
''' nombres propios, y los quita al terminar.
''' </summary>
Public Class RouterTests
    Implements IDisposable

    ' ---------------------------------------------------------------- ayudas

    Private Shared ReadOnly Azar As New Random()
    ''' <summary>
    ''' Six-digit number, from 100000 to 999998, added to client names and router comments so that
    ''' the rows this test instance writes can be told apart from other rows on the shared router
    ''' and database.
    ''' </summary>
    Private ReadOnly marca As String = Azar.Next(100000, 999999).ToString()
    ''' <summary>
    ''' Every MAC that NuevaMac hands out. Dispose uses each one to remove the hotspot user, hotspot
    ''' host and DHCP lease with that MAC.
    ''' </summary>
    Private ReadOnly macs As New List(Of String)
    ''' <summary>
    ''' Every address that NuevaIp hands out. Dispose removes the simple queue whose target is that
    ''' address with a /32 suffix.
    ''' </summary>
    Private ReadOnly ips As New List(Of String)

    ''' <summary>Los ajustes del router que estas pruebas tocan; se devuelven al terminar.</summary>
    Private Shared ReadOnly Ajustes As String() = {
        "Host", "Puerto", "Usuario", "Clave", "Modo", "PerfilActivo", "ListaBloqueo", "ServidorDhcp",
        "SubidaPorDefecto", "BajadaPorDefecto", "VelocidadPorCola", "UsuarioHotspotEsMac", "TiempoEsperaSegundos",
        "DiaCorte", "DiaCargo", "CorteAutomaticoActivo", "HoraCorte", "PeriodosVencidosParaCortar",
        "BajaAutomaticaActiva", "MesesParaBajaAutomatica", "ReactivarAlPagar", "DiasMaximosProrroga"}
    ''' <summary>
    ''' Values of the Ajustes properties, read once in the constructor and written back in Dispose.
    ''' </summary>
    Private ReadOnly antes As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Reads each setting named in Ajustes as a shared property through reflection, so GetValue
    ''' receives Nothing for the instance. A name in Ajustes with no matching property would make
    ''' GetProperty return Nothing and fail here.
    ''' </summary>
    Public Sub New()
        For Each n In Ajustes
            antes(n) = GetType(MikrotikConfiguracion).GetProperty(n).GetValue(Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Router cleanup comes first and is wrapped in a bare Catch, so a router that does not answer
    ''' never stops the settings from being restored below.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Host and port are forced back before connecting, because a test may have left
            ' another port in place, such as the one from PuertoCerrado.
            MikrotikConfiguracion.Host = "127.0.0.1"
            MikrotikConfiguracion.Puerto = 2222
            Using s As New MikrotikServicio()
                If s.Conectar().Exito Then
                    For Each m In macs
                        ' Hotspot users are removed by name equal to the MAC, because Preparar
                        ' sets UsuarioHotspotEsMac and the tests create users that way.
                        s.Ejecutar($"/ip hotspot user remove [find name=""{m}""]")
                        s.Ejecutar($"/ip hotspot host remove [find mac-address=""{m}""]")
                        s.Ejecutar($"/ip dhcp-server lease remove [find mac-address=""{m}""]")
                    Next
                    For Each i In ips
                        ' Queues are matched on the same "ip/32" target form that the panel test
                        ' uses to read them.
                        s.Ejecutar($"/queue simple remove [find target=""{i}/32""]")
                    Next
                End If
            End Using
        Catch
        End Try
        ' Only the in-memory shared properties are set back; Guardar is not called here.
        For Each n In Ajustes
            GetType(MikrotikConfiguracion).GetProperty(n).SetValue(Nothing, antes(n))
        Next
    End Sub

    ''' <summary>
    ''' Base nueva y el router en modo hotspot, usuario = MAC, velocidad por
    ''' cola, cargo el día 4.
    ''' </summary>
    Private Shared Sub Preparar()
        ' Every test starts from this base, so counts over whole tables, such as the CORTE_PERIODO
        ' count in the automatic-cut test, see only that test's rows.
        Entorno.BaseNueva()
        MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot
        MikrotikConfiguracion.UsuarioHotspotEsMac = True
        MikrotikConfiguracion.VelocidadPorCola = True
        MikrotikConfiguracion.PerfilActivo = "default"
        MikrotikConfiguracion.ListaBloqueo = "cortados"
        MikrotikConfiguracion.ServidorDhcp = ""
        MikrotikConfiguracion.SubidaPorDefecto = "1M"
        MikrotikConfiguracion.BajadaPorDefecto = "5M"
        MikrotikConfiguracion.TiempoEsperaSegundos = 5
        ' ConfiguracionDelRouterPruebaYGuarda relies on this value: it expects "3" in the
        ' configuracion table until a valid day is saved.
        MikrotikConfiguracion.DiaCorte = 3
        MikrotikConfiguracion.DiaCargo = 4
        MikrotikConfiguracion.HoraCorte = 0
        ' With one overdue period as the threshold, clients made with two unpaid months qualify
        ' for a cut and clients made with zero do not.
        MikrotikConfiguracion.PeriodosVencidosParaCortar = 1
        MikrotikConfiguracion.CorteAutomaticoActivo = True
        ' Switched off so that BajaAutomaticaSoloAlLlegarAlTope can first check that nothing
        ' happens while the feature is off.
        MikrotikConfiguracion.BajaAutomaticaActiva = False
        MikrotikConfiguracion.MesesParaBajaAutomatica = 3
        MikrotikConfiguracion.ReactivarAlPagar = True
        ' The prórroga test grants 3 days, which stays inside this limit; the configuration test
        ' later saves 7.
        MikrotikConfiguracion.DiasMaximosProrroga = 5
        ' Stores the settings, so forms that read saved configuration, and the later database
        ' checks, start from these values.
        MikrotikConfiguracion.Guardar()
    End Sub

    ''' <summary>
    ''' Builds six octets from a fixed "02:57:" prefix plus four random bytes in upper-case hex. For
    ''' example, the bytes 0A FF 00 1C give "02:57:0A:FF:00:1C". A first octet of 02 sets the
    ''' locally administered bit. Each MAC is recorded for cleanup.
    ''' </summary>
    Private Function NuevaMac() As String
        Dim b(3) As Byte
        Azar.NextBytes(b)
        Dim mac = "02:57:" & String.Join(":", b.Select(Function(x) x.ToString("X2")))
        macs.Add(mac)
        Return mac
    End Function

    Private Function NuevaIp() As String
        Dim ip = $"127.77.{Azar.Next(1, 255)}.{Azar.Next(1, 255)}"
        ips.Add(ip)
        Return ip
    End Function

    ''' <summary>Cliente activo con <paramref name="sinPagar"/> mensualidades vencidas (meses anteriores).</summary>
    Private Shared Function Cliente(nombre As String, sinPagar As Integer, Optional ip As String = Nothing,
                                    Optional mac As String = Nothing) As Integer
        ' Inserts an active client (estatus 1) with a 300 fee, signed up a year ago. ip and mac
        ' may be Nothing.
        Dim id As Integer
        Using cn = Datos.AbrirConexion()
            Datos.Ejecutar(cn, "INSERT INTO cliente (nombre, estatus, fecha_alta, cantidad, ip, mac) VALUES (@n, 1, @alta, 300, @ip, @mac)",
                           Datos.Parametros("@n", nombre, "@alta", Date.Today.AddYears(-1), "@ip", ip, "@mac", mac))
            ' The insert and LAST_INSERT_ID run on the same connection, because MySQL keeps that
            ' id per connection.
            id = Datos.EscalarEntero(cn, "SELECT LAST_INSERT_ID()", Nothing, 0)
            ' Writes one charge on the first day of each of the sinPagar months before this one,
            ' and no payment. For example, on 15 March with sinPagar = 2 the charges are 1
            ' February and 1 January. With zero, no pagos row is written.
            Dim inicioDeMes = New Date(Date.Today.Year, Date.Today.Month, 1)
            For i = 1 To sinPagar
                Datos.Ejecutar(cn, "INSERT INTO pagos (cliente_id, fecha_cargo, cantidad) VALUES (@c, @f, 300)",
                               Datos.Parametros("@c", id, "@f", inicioDeMes.AddMonths(-i)))
            Next
        End Using
        Return id
    End Function

    ''' <summary>Un comando al router por el canal del programa, leído con su MikrotikParser.</summary>
    Private Shared Function Router(comando As String) As DataTable
        ' Opens a new connection for each command and fails the test on a failed connect, or on
        ' output that starts with "ERROR:", putting the command in the message. Setup and checks
        ' go through the same channel that the program uses.
        Using s As New MikrotikServicio()
            Dim c = s.Conectar()
            Assert.True(c.Exito, c.Mensaje)
            Dim salida = s.Ejecutar(comando)
            Assert.False(salida.StartsWith("ERROR:"), comando & " -> " & salida)
            Return MikrotikParser.ParsearTerse(salida)
        End Using
    End Function

    Private Shared Function UsuarioHotspot(nombre As String) As DataRow
        ' Returns Nothing when no user has that name, otherwise the first row.
        Dim t = Router($"/ip hotspot user print terse without-paging where name=""{nombre}""")
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0))
    End Function

    ''' <summary>
    ''' Fails if the user does not exist. Returns True only when the parsed output has a "banderas"
    ''' column that contains X, the flag RouterOS prints for a disabled entry.
    ''' </summary>
    Private Shared Function Cortado(nombre As String) As Boolean
        Dim fila = UsuarioHotspot(nombre)
        Assert.NotNull(fila)
        Return fila.Table.Columns.Contains("banderas") AndAlso Convert.ToString(fila("banderas")).Contains("X")
    End Function

    ''' <summary>
    ''' A missing button and a disabled button both fail the test, instead of a click that silently
    ''' does nothing.
    ''' </summary>
    Private Shared Sub Pulsar(raiz As Control, texto As String)
        Dim b = Boton(raiz, texto)
        Assert.True(b IsNot Nothing, "No hay botón " & texto)
        Assert.True(b.Enabled, "Botón apagado: " & texto)
        ' In WinForms, PerformClick raises Click only when the control can be selected, so a
        ' button on a window that is not shown needs the protected OnClick.
        If b.CanSelect Then
            b.PerformClick()
        Else
            ' prorrogaPago se cuelga sola de MDIParent1 (que aquí no se muestra): el clic va directo.
            GetType(Button).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(b, {EventArgs.Empty})
        End If
        ' Lets queued window messages run before the caller reads the form.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Compares the values as strings, so an Integer id matches whatever numeric type the column
    ''' holds. Expects rows bound to DataRowView. The current cell is the first visible one, because
    ''' WinForms rejects a hidden cell as CurrentCell. Fails the test if no row matches.
    ''' </summary>
    Private Shared Sub Seleccionar(rejilla As DataGridView, columna As String, valor As Object)
        For Each r As DataGridViewRow In rejilla.Rows
            If Convert.ToString(CType(r.DataBoundItem, DataRowView).Row(columna)) = Convert.ToString(valor) Then
                rejilla.CurrentCell = r.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                Return
            End If
        Next
        Assert.True(False, $"No está {columna} = {valor} en la rejilla")
    End Sub

    ''' <summary>
    ''' Handles a grid bound to a DataView, copying the rows under its current filter and sort, or
    ''' to a DataTable directly. Any other source fails the cast.
    ''' </summary>
    Private Shared Function Tabla(rejilla As DataGridView) As DataTable
        Dim fuente = rejilla.DataSource
        If TypeOf fuente Is DataView Then Return CType(fuente, DataView).ToTable()
        Return CType(fuente, DataTable)
    End Function

    ''' <summary>Lo que MDIParent1.RevisarCorteDelPeriodo hace al entrar.</summary>
    Private Shared Function CorteAlEntrar() As ResumenCorte
        ' Reloads the settings first, so values stored with Guardar in the test are the ones
        ' CorrerSiToca reads.
        MikrotikConfiguracion.Cargar(True)
        Return CorteAutomatico.CorrerSiToca()
    End Function

    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port. Once the listener stops, nothing listens
    ''' there, so a connection to that port is refused.
    ''' </summary>
    Private Shared Function PuertoCerrado() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ' ---------------------------------------------------------------- trabajos

    ''' <summary>Pruebas Conexión lee los leases y los usuarios de hotspot deshabilitados.</summary>
    <Fact>
    Public Sub PruebasConexionMuestraLeasesYCortados()
        Preparar()
        ' The lease MAC is never made a hotspot user, and the second MAC exists only as a disabled
        ' user. This lets each list be checked for what it must and must not show.
        Dim macLease = NuevaMac(), ipLease = NuevaIp(), macCortado = NuevaMac()
        Router($"/ip dhcp-server lease add address={ipLease} mac-address={macLease} comment=""Lease {marca} (Wisp 8)""")
        Router($"/ip hotspot user add name=""{macCortado}"" comment=""Cliente cortado {marca} (Wisp 7)"" disabled=yes")

        Using avisos As New Avisos(), f As New pruAnt()
            f.Show()
            ' Button10 fills DataGridView3 with leases, and TextBox1 must show how many rows it
            ' holds.
            f.Button10.PerformClick()
            Application.DoEvents()
            Dim leases = Tabla(f.DataGridView3)
            Dim lease = leases.Rows.Cast(Of DataRow)().SingleOrDefault(Function(r) Convert.ToString(r("IP")) = ipLease)
            ' The messages collected by avisos become the failure message, so any error text the
            ' form raised shows when the row is missing.
            Assert.True(lease IsNot Nothing, avisos.Todo)
            Assert.Equal(macLease, Convert.ToString(lease("MAC")))
            ' Sin host-name, la columna Host muestra el comentario del lease.
            Assert.Equal($"Lease {marca} (Wisp 8)", Convert.ToString(lease("Host")))
            Assert.Equal(leases.Rows.Count.ToString(), f.TextBox1.Text)

            ' Button1 fills DataGridView4 with disabled hotspot users, and TextBox2 must show
            ' their count.
            f.Button1.PerformClick()
            Application.DoEvents()
            Dim cortados = Tabla(f.DataGridView4)
            Dim usuario = cortados.Rows.Cast(Of DataRow)().SingleOrDefault(Function(r) Convert.ToString(r("Usuario")) = macCortado)
            Assert.True(usuario IsNot Nothing, avisos.Todo)
            ' El comentario (nombre del cliente) es lo único que dice de quién es la MAC.
            Assert.Equal($"Cliente cortado {marca} (Wisp 7)", Convert.ToString(usuario("Comentario")))
            ' A lease alone does not make a MAC appear among the disabled users.
            Assert.DoesNotContain(cortados.Rows.Cast(Of DataRow)(), Function(r) Convert.ToString(r("Usuario")) = macLease)
            Assert.Equal(cortados.Rows.Count.ToString(), f.TextBox2.Text)
        End Using
    End Sub

    ''' <summary>El panel del router da de alta, corta, lista, activa, revisa y cambia la velocidad.</summary>
    <Fact>
    Public Sub PanelDelRouterAltaCorteYActivacion()
        Preparar()
        Dim nombre = "Panel " & marca, ip = NuevaIp(), mac = NuevaMac()
        ' A client with its own IP and MAC and no unpaid months, so only the panel's buttons
        ' change its state.
        Dim id = Cliente(nombre, 0, ip, mac)

        Using avisos As New Avisos(DialogResult.Yes), f As New mikrotikPanel()
            ' The search text is set before Show, so the list loaded when the form opens holds
            ' just this client, as the single-row check expects.
            Campo(Of TextBox)(f, "txtBuscar").Text = nombre
            f.Show()
            Application.DoEvents()
            Dim estado = Campo(Of Label)(f, "lblEstado")
            Dim rejilla = Campo(Of DataGridView)(f, "dgvClientes")
            Assert.Equal(1, rejilla.Rows.Count)

            Pulsar(f, "Probar")
            Assert.Contains("Conectado a 127.0.0.1:2222", estado.Text)

            ' The alta must create a lease with the client's IP, a queue whose max-limit is
            ' "upload/download" from the defaults (1M/5M), and an enabled hotspot user named by
            ' MAC whose comment holds the client name.
            Pulsar(f, "Dar de alta en router")
            Assert.Contains("dado de alta", estado.Text)
            Dim lease = Router($"/ip dhcp-server lease print terse without-paging where mac-address={mac}")
            Assert.Equal(ip, Convert.ToString(lease.Rows(0)("address")))
            Dim cola = Router($"/queue simple print terse without-paging where target=""{ip}/32""")
            Assert.Equal("1M/5M", Convert.ToString(cola.Rows(0)("max-limit")))
            Assert.Contains(nombre, Convert.ToString(UsuarioHotspot(mac)("comment")))
            Assert.False(Cortado(mac))

            Pulsar(f, "Cortar")
            Assert.True(Cortado(mac), estado.Text)
            ' After this listing the grid holds router rows with a "name" column instead of
            ' clients.
            Pulsar(f, "Ver cortados en router")
            Assert.Contains(Tabla(rejilla).Rows.Cast(Of DataRow)(), Function(r) Convert.ToString(r("name")) = mac)

            ' Buscar puts the client list back in the grid so that Activar works on the client
            ' again.
            Pulsar(f, "Buscar")
            Pulsar(f, "Activar")
            Assert.False(Cortado(mac), estado.Text)

            Pulsar(f, "Revisar")
            Assert.Contains("completa", estado.Text)
            Assert.Contains(mac, Campo(Of TextBox)(f, "txtSalida").Text)

            ' The new limits must reach the queue on the router and the client's velocidad_bajada
            ' column.
            Campo(Of TextBox)(f, "txtSubida").Text = "2M"
            Campo(Of TextBox)(f, "txtBajada").Text = "8M"
            Pulsar(f, "Cambiar velocidad")
            cola = Router($"/queue simple print terse without-paging where target=""{ip}/32""")
            Assert.Equal("2M/8M", Convert.ToString(cola.Rows(0)("max-limit")))
            Assert.Equal("8M", Convert.ToString(Entorno.Valor("SELECT velocidad_bajada FROM cliente WHERE id = @id", "@id", id)))

            ' Only successful entries for this client, in the order written. The array must match
            ' exactly, so Probar, the listing and Buscar must leave no successful entry for this
            ' client.
            Dim bitacora = Datos.Consultar("SELECT operacion FROM mikrotik_bitacora WHERE cliente_id = @id AND exito = 1 ORDER BY id",
                                           Datos.Parametros("@id", id)).Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r("operacion"))).ToArray()
            Assert.Equal({"ALTA", "CORTE", "ACTIVACION", "REVISION", "VELOCIDAD"}, bitacora)
        End Using
    End Sub

    ''' <summary>Pendientes del router descarta uno y reintenta el otro en el router.</summary>
    <Fact>
    Public Sub PendientesDelRouterDescartaYReintenta()
        Preparar()
        Dim macA = NuevaMac(), macB = NuevaMac()
        ' Both users start enabled on the router, so a cut is visible only for the client whose
        ' pending operation is applied.
        Router($"/ip hotspot user add name=""{macA}""")
        Router($"/ip hotspot user add name=""{macB}""")
        Dim a = Cliente("Pendiente A " & marca, 2, mac:=macA)
        Dim b = Cliente("Pendiente B " & marca, 2, mac:=macB)
        ' Queues a cut for each client directly, as the program does when the router did not
        ' answer, so the form has two pending rows to show.
        MikrotikReintentos.EncolarSeguro(a, MikrotikReintentos.Corte, macA, "Pendiente A " & marca, "El router no respondía.")
        MikrotikReintentos.EncolarSeguro(b, MikrotikReintentos.Corte, macB, "Pendiente B " & marca, "El router no respondía.")

        Using avisos As New Avisos(DialogResult.Yes), f As New mikrotikPendientes()
            f.Show()
            Application.DoEvents()
            Dim rejilla = Campo(Of DataGridView)(f, "dgv")
            Assert.Equal(2, rejilla.Rows.Count)

            ' B is discarded first. Reintentar must then apply only A, leave B's user enabled and
            ' empty the grid.
            Seleccionar(rejilla, "ClienteId", b)
            Pulsar(f, "Descartar el seleccionado")
            Assert.Equal("CANCELADO", Entorno.Valor("SELECT estado FROM mikrotik_pendiente WHERE cliente_id = @c", "@c", b))
            Assert.Equal("Pendiente descartado.", Campo(Of Label)(f, "lblEstado").Text)

            Pulsar(f, "Reintentar ahora")
            Assert.Equal("RESUELTO", Entorno.Valor("SELECT estado FROM mikrotik_pendiente WHERE cliente_id = @c", "@c", a))
            Assert.Equal("Operaciones pendientes del router: 1 aplicada(s).", Campo(Of Label)(f, "lblEstado").Text)
            Assert.True(Cortado(macA), Campo(Of Label)(f, "lblEstado").Text)
            Assert.False(Cortado(macB))
            Assert.Equal(0, rejilla.Rows.Count)
            ' Exactly one successful REINTENTO_CORTE entry must exist for A after the retry.
            Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM mikrotik_bitacora WHERE cliente_id = @c AND operacion = 'REINTENTO_CORTE' AND exito = 1", "@c", a)))
        End Using
    End Sub

    ''' <summary>Corte del periodo por adeudo corta a los morosos marcados, no al que trae prórroga.</summary>
    <Fact>
    Public Sub CorteDelPeriodoCortaALosMorosos()
        Preparar()
        Dim macA = NuevaMac(), macP = NuevaMac()
        Router($"/ip hotspot user add name=""{macA}""")
        Router($"/ip hotspot user add name=""{macP}""")
        ' Two clients owe two months. The third owes nothing and must never be listed.
        Dim a = Cliente("Moroso " & marca, 2, mac:=macA)
        Dim p = Cliente("Prorrogado " & marca, 2, mac:=macP)
        Cliente("Al corriente " & marca, 0, mac:=NuevaMac())
        ' The prórroga covers this month's charge period and expires in two days, which must keep
        ' that client off the list.
        Datos.Ejecutar("INSERT INTO prorroga_pago (cliente_id, periodo, dias, fecha_otorga, vence, motivo) VALUES (@c, @p, 3, NOW(), @v, 'Paga el viernes')",
                       Datos.Parametros("@c", p, "@p", CorteAdeudo.FechaCargoDelMes(Date.Today), "@v", Date.Today.AddDays(2)))

        Using avisos As New Avisos(DialogResult.Yes), f As New corteMensual()
            f.Show()
            Application.DoEvents()
            Dim lista = Tabla(Campo(Of DataGridView)(f, "dgvMorosos"))
            ' Exactly one id, A. The "Meses" column must show the two unpaid months that Cliente
            ' wrote.
            Assert.Equal({a}, lista.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToInt32(r("id"))).ToArray())
            Assert.Equal(2, Convert.ToInt32(lista.Rows(0)("Meses")))

            Pulsar(f, "Cortar a los marcados")
            Assert.Contains("1 cortado(s), 0 con error", Campo(Of Label)(f, "lblEstado").Text)
            Assert.True(Cortado(macA))
            Assert.False(Cortado(macP))
            ' The manual cut must log exactly one successful CORTE_PERIODO entry for A.
            Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM mikrotik_bitacora WHERE cliente_id = @c AND operacion = 'CORTE_PERIODO' AND exito = 1", "@c", a)))
        End Using
    End Sub

    ''' <summary>Prórrogas de pago otorga (con su diálogo), reactiva en el router y cancela.</summary>
    <Fact>
    Public Sub ProrrogaOtorgaReactivaYCancela()
        Preparar()
        Dim mac = NuevaMac(), nombre = "Prorroga " & marca
        ' The user starts disabled. The test then expects granting the prórroga to enable it
        ' again.
        Router($"/ip hotspot user add name=""{mac}"" disabled=yes")
        Dim id = Cliente(nombre, 1, mac:=mac)

        Using avisos As New Avisos(DialogResult.Yes), f As New prorrogaPago()
            f.Show()
            Application.DoEvents()
            Seleccionar(Campo(Of DataGridView)(f, "dgvClientes"), "id", id)

            Dim motivoVacio As String = Nothing
            Dim hecho As Boolean
            ' The rule matches the prorrogaDialogo window opened by "Otorgar prórroga" and drives
            ' it. hecho proves the handler ran.
            Using dialogo As New Ventanas(New Ventanas.Regla(Function(v) TypeOf v Is prorrogaDialogo,
                    Sub(d)
                        hecho = True
                        ' Sin motivo no se otorga nada.
                        CType(Boton(d, "Otorgar"), Button).PerformClick()
                        motivoVacio = Campo(Of Label)(d, "lblEstado").Text
                        Campo(Of NumericUpDown)(d, "nudDias").Value = 3
                        Campo(Of TextBox)(d, "txtMotivo").Text = "Cobra el viernes"
                        CType(Boton(d, "Otorgar"), Button).PerformClick()
                    End Sub))
                Pulsar(f, "Otorgar prórroga")
                Assert.True(hecho, avisos.Todo & Campo(Of Label)(f, "lblEstado").Text)
                Assert.Empty(dialogo.Fallas)
            End Using
            Assert.Contains("Escribe el motivo", motivoVacio)

            ' The expected expiry is the later of today and this month's cut date, plus the 3 days
            ' granted. For example, if FechaCorteDelMes gives the 3rd, on the 10th it is the 13th
            ' and on the 1st it is the 6th.
            Dim hoy = Date.Today, corte = CorteAdeudo.FechaCorteDelMes(hoy)
            Dim vence = If(hoy > corte, hoy, corte).AddDays(3)
            Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM prorroga_pago WHERE cliente_id = @c", "@c", id)))
            ' Exactly one prórroga row must exist, with 3 days, the reason typed, and that
            ' computed expiry.
            Assert.Equal(vence, Convert.ToDateTime(Entorno.Valor("SELECT vence FROM prorroga_pago WHERE cliente_id = @c AND dias = 3 AND motivo = 'Cobra el viernes'", "@c", id)))
            Assert.False(Cortado(mac), avisos.Todo)
            Assert.Contains(vence.ToString("dd/MM/yyyy"), Campo(Of Label)(f, "lblEstado").Text)

            Dim pestanas = Campo(Of TabControl)(f, "pestanas")
            ' The second tab holds the active prórrogas. DoEvents lets the tab change load them
            ' before the row is selected.
            pestanas.SelectedIndex = 1
            Application.DoEvents()
            Dim vigentes = Campo(Of DataGridView)(f, "dgvVigentes")
            Seleccionar(vigentes, "cliente_id", id)
            Pulsar(f, "Cancelar la prórroga marcada")
            ' Cancelling marks the row with cancelada = 1, and the active list must then be empty.
            Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT cancelada FROM prorroga_pago WHERE cliente_id = @c", "@c", id)))
            Assert.Equal(0, vigentes.Rows.Count)
        End Using
    End Sub

    ''' <summary>Configuración del router prueba la conexión y guarda; rechaza un día de corte imposible.</summary>
    <Fact>
    Public Sub ConfiguracionDelRouterPruebaYGuarda()
        Preparar()
        Using avisos As New Avisos(DialogResult.OK), f As New mikrotikConfig()
            f.Show()
            Application.DoEvents()
            Dim estado = Campo(Of Label)(f, "lblEstado")
            ' Los botones de abajo caen dentro de la ventana: se pueden pulsar.
            Assert.All({"Probar conexión", "Guardar", "Cerrar"}, Sub(t) Assert.True(f.ClientRectangle.Contains(Boton(f, t).Bounds), t))
            Assert.Equal("2222", Campo(Of TextBox)(f, "txtPuerto").Text)

            Pulsar(f, "Probar conexión")
            Assert.Contains("Conectado a 127.0.0.1:2222", estado.Text)
            Assert.Contains("Router-Clientes", avisos.Todo)

            ' 31 is outside the allowed 1..28 range. The save must be refused and the stored value
            ' must stay "3" from Preparar.
            Campo(Of TextBox)(f, "txtDiaCorte").Text = "31"
            Pulsar(f, "Guardar")
            Assert.Contains("entre 1 y 28", estado.Text)
            Assert.Equal("3", Entorno.Valor("SELECT valor FROM configuracion WHERE clave = 'dia_corte'"))

            ' With a valid day, the day, the maximum prórroga days and the block list must all
            ' reach the configuracion table.
            Campo(Of TextBox)(f, "txtDiaCorte").Text = "12"
            Campo(Of TextBox)(f, "txtDiasProrroga").Text = "7"
            Campo(Of TextBox)(f, "txtListaBloqueo").Text = "morosos-" & marca
            Pulsar(f, "Guardar")
            Assert.Contains("guardada", estado.Text)
            Assert.Equal("12", Entorno.Valor("SELECT valor FROM configuracion WHERE clave = 'dia_corte'"))
            Assert.Equal("7", Entorno.Valor("SELECT valor FROM configuracion WHERE clave = 'dias_maximos_prorroga'"))
            Assert.Equal("morosos-" & marca, Entorno.Valor("SELECT valor FROM configuracion WHERE clave = 'lista_bloqueo'"))
        End Using
        ' After a reload, both MikrotikConfiguracion and Prorrogas.DiasMaximos must return the
        ' saved values.
        MikrotikConfiguracion.Cargar(True)
        Assert.Equal(12, MikrotikConfiguracion.DiaCorte)
        Assert.Equal(7, Prorrogas.DiasMaximos())

        ' Una estación sin su archivo toma la configuración de la base, no la pisa con la suya.
        MikrotikConfiguracion.DiaCorte = 3
        IO.File.Delete(MikrotikConfiguracion.RutaArchivo())
        MikrotikConfiguracion.Cargar(True)
        Assert.Equal(12, MikrotikConfiguracion.DiaCorte)
        Assert.Equal("12", Entorno.Valor("SELECT valor FROM configuracion WHERE clave = 'dia_corte'"))
    End Sub

    ' ---------------------------------------------------------------- reglas

    ''' <summary>
    ''' Corte automático al entrar: nada antes del día de corte; con el router caído nadie se corta y
    ''' queda en la cola de pendientes; con el router arriba corta al moroso y deja en paz al que trae
    ''' prórroga; y no corre dos veces en el mismo periodo.
    ''' </summary>
    <Fact>
    Public Sub CorteAutomaticoRespetaDiaProrrogaYPeriodo()
        Preparar()
        Dim hoy = Date.Today
        Dim macA = NuevaMac(), macP = NuevaMac()
        Router($"/ip hotspot user add name=""{macA}""")
        Router($"/ip hotspot user add name=""{macP}""")
        Dim a = Cliente("Auto moroso " & marca, 2, mac:=macA)
        Dim p = Cliente("Auto prorroga " & marca, 2, mac:=macP)
        ' The prórroga expires today, and the test expects it to still cover the client through
        ' today.
        Datos.Ejecutar("INSERT INTO prorroga_pago (cliente_id, periodo, dias, fecha_otorga, vence) VALUES (@c, @p, 2, NOW(), @v)",
                       Datos.Parametros("@c", p, "@p", CorteAdeudo.FechaCargoDelMes(hoy), "@v", hoy))

        ' Un día de corte que ya llegó (hábil, sin recorrerse al lunes).
        Dim diaCorte = 0
        ' Walks back from today to the latest weekday of this month. For example, Sunday the 9th
        ' gives Friday the 7th, Wednesday the 10th gives 10, and Sunday the 2nd after a Saturday
        ' 1st gives none. A weekday keeps the cut date equal to diaCorte.
        For d = hoy.Day To 1 Step -1
            Dim f = New Date(hoy.Year, hoy.Month, d)
            If f.DayOfWeek <> DayOfWeek.Saturday AndAlso f.DayOfWeek <> DayOfWeek.Sunday Then diaCorte = d : Exit For
        Next
        If diaCorte = 0 Then Return ' Sábado o domingo al principio del mes: ningún día de corte ha llegado.

        ' Mañana es el día de corte: todavía no toca.
        If hoy.Day < Date.DaysInMonth(hoy.Year, hoy.Month) Then
            MikrotikConfiguracion.DiaCorte = hoy.Day + 1
            MikrotikConfiguracion.Guardar()
            ' A cut day that has not come yet must produce no run at all and leave the user
            ' enabled.
            Assert.Null(CorteAlEntrar())
            Assert.False(Cortado(macA))
        End If

        ' Ya tocaba, pero el router no contesta.
        MikrotikConfiguracion.DiaCorte = diaCorte
        ' A port with no listener makes the run fail to reach the router.
        MikrotikConfiguracion.Puerto = PuertoCerrado()
        MikrotikConfiguracion.Guardar()
        Dim caido = CorteAlEntrar()
        ' The real port is restored and saved right away, so the following runs reach the router.
        MikrotikConfiguracion.Puerto = 2222
        MikrotikConfiguracion.Guardar()
        Assert.NotNull(caido)
        Assert.False(caido.LlegoAlRouter)
        ' Only the client without a prórroga is attempted. The failed cut must be queued as a
        ' PENDIENTE CORTE, and no pending row may exist for the prórroga client.
        Assert.Equal(1, caido.Intentados)
        Assert.Equal("PENDIENTE", Entorno.Valor("SELECT estado FROM mikrotik_pendiente WHERE cliente_id = @c AND operacion = 'CORTE'", "@c", a))
        Assert.Null(Entorno.Valor("SELECT estado FROM mikrotik_pendiente WHERE cliente_id = @c", "@c", p))
        Assert.False(Cortado(macA))

        ' Con el router arriba: corta al moroso, no al de la prórroga (vence hoy: todavía lo cubre).
        Dim resumen = CorteAlEntrar()
        Assert.NotNull(resumen)
        Assert.True(resumen.LlegoAlRouter, resumen.Mensaje)
        Assert.Equal(1, resumen.Cortados)
        Assert.Equal(1, resumen.Prorrogados)
        Assert.True(Cortado(macA))
        Assert.False(Cortado(macP))
        Assert.Equal("RESUELTO", Entorno.Valor("SELECT estado FROM mikrotik_pendiente WHERE cliente_id = @c AND operacion = 'CORTE'", "@c", a))
        Assert.Contains("1 de 1 cliente(s) cortado(s)", CorteAutomatico.ParteDelCorte(resumen))

        ' El mismo periodo no se corta dos veces.
        Assert.Null(CorteAlEntrar())
        Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM mikrotik_bitacora WHERE operacion = 'CORTE_PERIODO'")))
    End Sub

    ''' <summary>
    ''' Baja automática al entrar: apagada no hace nada; encendida manda al baúl sólo a quien llegó
    ''' al número de periodos sin pagar, como baja automática con la antena por recoger.
    ''' </summary>
    <Fact>
    Public Sub BajaAutomaticaSoloAlLlegarAlTope()
        Preparar()
        ' One client owes three months and one owes two, matching the threshold of 3 set below.
        Dim tres = Cliente("Debe tres " & marca, 3)
        Dim dos = Cliente("Debe dos " & marca, 2)

        MikrotikConfiguracion.Cargar(True)
        ' With the feature off, as Preparar left it, no run takes place.
        Assert.Null(BajaAutomatica.CorrerSiToca())

        MikrotikConfiguracion.BajaAutomaticaActiva = True
        MikrotikConfiguracion.MesesParaBajaAutomatica = 3
        ' Settings are saved and reloaded so the run reads the stored values.
        MikrotikConfiguracion.Guardar()
        MikrotikConfiguracion.Cargar(True)
        Dim resumen = BajaAutomatica.CorrerSiToca()
        Assert.NotNull(resumen)
        Assert.Equal(0, resumen.Fallidos)
        Assert.Contains("Debe tres " & marca, BajaAutomatica.Informe(resumen))
        ' Only the client with three unpaid months leaves the active state (estatus 0). The one
        ' with two keeps estatus 1.
        Assert.Equal(0, Convert.ToInt32(Entorno.Valor("SELECT estatus FROM cliente WHERE id = @id", "@id", tres)))
        Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT estatus FROM cliente WHERE id = @id", "@id", dos)))
        ' Exactly one baja_bitacora row must exist for the archived client, marked automatic, with
        ' 3 periods and the antenna pickup as the pending task. The other client gets no row.
        Dim baja = Datos.Consultar("SELECT automatica, periodos, pendiente FROM baja_bitacora WHERE cliente_id_original = @id",
                                   Datos.Parametros("@id", tres))
        Assert.Equal(1, baja.Rows.Count)
        Assert.Equal(1, Convert.ToInt32(baja.Rows(0)("automatica")))
        Assert.Equal(3, Convert.ToInt32(baja.Rows(0)("periodos")))
        Assert.Equal(BajaBitacora.RecogerAntena, Convert.ToString(baja.Rows(0)("pendiente")))
        Assert.Equal(0, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM baja_bitacora WHERE cliente_id_original = @id", "@id", dos)))

        ' Ya archivado, la siguiente revisión no encuentra a nadie.
        Assert.Null(BajaAutomatica.CorrerSiToca())
    End Sub

End Class
