Imports System.Reflection

''' <summary>
''' Login, connection and new database, start-up work of the main window, menus by permission and
''' profile, mantenimientoBD, permisos and altaUsuarios, apiConfig, modelo.GenerarCuentas, empresaConfig
''' and contratoPlantilla,
''' and the rules they rest on: refused logins logged, a schema step applied only once,
''' a dropped column put back, a new user granted the screens of the catalogue.
''' </summary>
Public Class InicioTests

    ' ------------------------------------------------------------------ ayudas

    ''' <summary>Drops the shared main window so the next login shows a new one and its Load runs.</summary>
    Private Shared Sub SoltarPrincipal()
        ' Its child windows are closed first, as a user would: the monitor stops its timer then.
        For Each principal In Application.OpenForms.OfType(Of MDIParent1)().ToList()
            ' Each open main window is handled, not only the default instance, so no window left
            ' over from an earlier login keeps its children running into the next test.
            For Each hijo In principal.MdiChildren
                hijo.Close()
            Next
        Next
        ' Clearing the My.Forms default instance makes the next use of MDIParent1 build a new
        ' window. A login then runs its Load again instead of reusing a window that has already
        ' done its start-up work.
        SistemaAdministrativo.My.MyProject.Forms.MDIParent1 = Nothing
    End Sub

    ''' <summary>Logs in through the login screen; returns the main window it opened, or Nothing.</summary>
    Private Shared Function Entrar(usuario As String, clave As String) As MDIParent1
        ' Dropping the previous main window first means the lookup in OpenForms at the end can
        ' only find a window that this login opened. It finds nothing when the login was refused.
        SoltarPrincipal()
        Using login As New PLoginForm1()
            ' Show comes before the click because PerformClick only clicks a button that can take
            ' focus, and a form that was never shown cannot give it.
            login.Show()
            login.usuario.Text = usuario
            login.contraseña.Text = clave
            ' The OK handler runs to its end before PerformClick returns. Any message box it shows
            ' has to be answered by an Avisos that the calling test created, or the call never
            ' returns.
            login.OK.PerformClick()
        End Using
        ' Nothing here means the login was refused. The window that SoltarPrincipal dropped is no
        ' longer among the open forms, so it cannot be mistaken for a new one.
        Return Application.OpenForms.OfType(Of MDIParent1)().FirstOrDefault()
    End Function

    ''' <summary>The button with that text, anywhere inside the control.</summary>
    Private Shared Function Boton(contenedor As Control, texto As String) As Button
        ' Unlike Entorno.Boton, the text must match exactly. The search is depth-first, so a
        ' matching button inside an earlier container wins over a later sibling.
        For Each c As Control In contenedor.Controls
            If TypeOf c Is Button AndAlso c.Text = texto Then Return DirectCast(c, Button)
            Dim hallado = Boton(c, texto)
            If hallado IsNot Nothing Then Return hallado
        Next
        Return Nothing
    End Function

    ''' <summary>Pumps the message loop until the condition holds or the seconds run out.</summary>
    Private Shared Function Esperar(condicion As Func(Of Boolean), segundos As Integer) As Boolean
        Dim limite = DateTime.Now.AddSeconds(segundos)
        ' The condition is checked before the limit. If it already holds, the result is True at
        ' once, even with zero seconds.
        Do Until condicion()
            If DateTime.Now > limite Then Return False
            ' The test thread is the UI thread. Work the program leaves for it, such as timer
            ' ticks and posted calls, only runs while messages are pumped here.
            Application.DoEvents()
            ' 50 ms between checks keeps the loop from spinning. A 20-second wait makes roughly
            ' 400 checks.
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    Private Shared Function Numero(sql As String, ParamArray parametros() As Object) As Integer
        ' The ParamArray is passed on as the same array, so the name/value pairs reach
        ' Entorno.Valor unchanged. When the query returns no row, Valor gives Nothing and
        ' Convert.ToInt32 turns it into 0.
        Return Convert.ToInt32(Entorno.Valor(sql, parametros))
    End Function

    ''' <summary>
    ''' cantidad is an Object so that Nothing can be stored as NULL, a client with no monthly fee.
    ''' tipo defaults to 1, and a client of tipo 2 gets no charge in the GenerarCuentas test.
    ''' </summary>
    Private Shared Function NuevoCliente(nombre As String, cantidad As Object, Optional tipo As Integer = 1,
                                         Optional usuarioMk As String = Nothing) As Integer
        Datos.Ejecutar("INSERT INTO cliente (nombre, estatus, cantidad, id_tiposcliente, usuario_mk, fecha_alta)
                        VALUES (@nombre, 1, @cantidad, @tipo, @mk, CURDATE())",
                       Datos.Parametros("@nombre", nombre, "@cantidad", If(cantidad, DBNull.Value), "@tipo", tipo,
                                        "@mk", If(usuarioMk, DBNull.Value)))
        ' MAX(id) is the new row only because each test adds its clients one at a time, and
        ' nothing else writes to cliente meanwhile.
        Return Numero("SELECT MAX(id) FROM cliente")
    End Function

    ''' <summary>
    ''' The hash comes from variables.CifrarSHA256, which is what
    ''' AltaDeColaboradorYGestionDeSusPermisos compares against. That lets a user made here log in
    ''' through the real login screen.
    ''' </summary>
    Private Shared Sub NuevoUsuario(usuario As String, clave As String, perfil As String)
        Datos.Ejecutar("INSERT INTO usuarios (nombre, usuario, password_hash, perfil) VALUES (@n, @u, @h, @p)",
                       Datos.Parametros("@n", usuario, "@u", usuario, "@h", variables.CifrarSHA256(clave), "@p", perfil))
    End Sub

    ' ------------------------------------------------------------- entrada

    <Fact>
    Public Sub EntraComoAdminEnUnaBaseNueva()
        Entorno.BaseNueva()
        Try
            ' Yes accepts every question the start-up asks. SoltarPrincipal runs inside the block
            ' so that the login meets no leftover main window.
            Using avisos As New Avisos(DialogResult.Yes), login As New PLoginForm1()
                SoltarPrincipal()
                login.Show()
                login.usuario.Text = "admin"
                login.contraseña.Text = "admin"
                login.OK.PerformClick()
                Assert.True(SistemaAdministrativo.My.MyProject.Forms.MDIParent1.Visible, avisos.Todo)
                ' The window title must begin with "Wisp ", the program version and a space.
                Assert.StartsWith("Wisp " & ModVersionApp.VersionApp & " ", SistemaAdministrativo.My.MyProject.Forms.MDIParent1.Text)
                Assert.False(login.Visible)
                Assert.Equal(1, Sesion.UsuarioActualID)
                ' Exactly one successful attempt is logged for admin. A second row would mean the
                ' login was recorded twice.
                Assert.Equal(1, Numero("SELECT COUNT(*) FROM log_login WHERE exito = 1 AND usuario_nombre = 'admin'"))
            End Using
        Finally
            ' The Finally block drops the main window even when an assert fails, so the next test
            ' does not inherit it.
            SoltarPrincipal()
        End Try
    End Sub

    ''' <summary>
    ''' A refused login must leave the login screen up and open no main window. It must set no
    ''' current user and log one failed row per attempt, including an attempt with empty fields.
    ''' </summary>
    <Fact>
    Public Sub RechazaClaveErroneaYCamposVaciosYLosAnota()
        Entorno.BaseNueva()
        SoltarPrincipal()
        ' Starting from 0 instead of the 1 that BaseNueva sets means the assert further down can
        ' only pass if the refused logins never set a user.
        Sesion.UsuarioActualID = 0
        Using avisos As New Avisos(), login As New PLoginForm1()
            login.Show()
            login.usuario.Text = "admin"
            login.contraseña.Text = "otra"
            login.OK.PerformClick()
            login.usuario.Text = ""
            login.contraseña.Text = ""
            ' Empty user and password take the same refusal path and are logged with an empty user
            ' name.
            login.OK.PerformClick()

            Assert.True(login.Visible)
            Assert.False(Application.OpenForms.OfType(Of MDIParent1)().Any())
            Assert.Equal(0, Sesion.UsuarioActualID)
            ' Both attempts show the same message, so neither one reveals whether the user name
            ' exists.
            Assert.Equal(2, avisos.Textos.Where(Function(t) t.Contains("Usuario o contraseña incorrectos")).Count())
            ' ORDER BY id returns the attempts in the order they were made: the wrong password
            ' first, then the empty fields.
            Dim intentos = Datos.Consultar("SELECT usuario_nombre, exito, motivo_fallo FROM log_login ORDER BY id")
            Assert.Equal(2, intentos.Rows.Count)
            Assert.Equal("admin", intentos.Rows(0)("usuario_nombre"))
            Assert.Equal("", intentos.Rows(1)("usuario_nombre"))
            For Each fila As DataRow In intentos.Rows
                Assert.Equal(0, Convert.ToInt32(fila("exito")))
                Assert.Equal("Usuario o contraseña incorrectos", fila("motivo_fallo"))
            Next
        End Using
    End Sub

    ' --------------------------------------------- conexión y base nueva

    <Fact>
    Public Sub ConfiguraLaConexionCreaLaBaseYEntraComoAdmin()
        ' BaseNueva runs for the session and the settings it leaves. The database is then dropped,
        ' so the connection screen meets a server without it.
        Dim nombre = Entorno.BaseNueva()
        Datos.Ejecutar("DROP DATABASE `" & nombre & "`")
        Try
            ' Yes accepts the offer to create the missing database, which is what the "no existe
            ' la base" notice leads to.
            Using avisos As New Avisos(DialogResult.Yes)
                Using cfg As New conexionConfig()
                    cfg.Show()
                    Campo(Of TextBox)(cfg, "txtServidor").Text = Entorno.Servidor
                    Campo(Of TextBox)(cfg, "txtPuerto").Text = Entorno.Puerto
                    Campo(Of TextBox)(cfg, "txtUsuario").Text = Entorno.Usuario
                    Campo(Of TextBox)(cfg, "txtClave").Text = Entorno.Clave
                    Campo(Of TextBox)(cfg, "txtBase").Text = nombre
                    Campo(Of Button)(cfg, "btnGuardar").PerformClick()
                    ' The screen closes with OK only after the database exists and the program has
                    ' been switched to it.
                    Assert.Equal(DialogResult.OK, cfg.DialogResult)
                End Using
                Assert.Contains("no existe la base", avisos.Todo)
                Assert.Equal(nombre, variables.bd)
                ' The new database is seeded with exactly one admin user, who can then log in.
                Assert.Equal(1, Numero("SELECT COUNT(*) FROM usuarios WHERE usuario = 'admin'"))

                Dim principal = Entrar("admin", "admin")
                Assert.NotNull(principal)
                Assert.Equal(1, Sesion.UsuarioActualID)
                Assert.Equal(1, Numero("SELECT COUNT(*) FROM log_login WHERE exito = 1"))
            End Using
        Finally
            SoltarPrincipal()
        End Try
    End Sub

    ' ------------------------------------------------------ arranque

    <Fact>
    Public Sub AlEntrarLaVentanaPrincipalHaceElTrabajoDeArranque()
        Entorno.BaseNueva()
        ' ON DUPLICATE KEY makes the insert work whether or not the schema already seeded this
        ' key.
        Datos.Ejecutar("INSERT INTO configuracion (clave, valor, fecha) VALUES ('cargo_automatico', 'si', NOW())
                        ON DUPLICATE KEY UPDATE valor = 'si'")
        ' The MikroTik user name is also the name used for the queued retry, so the retry finds
        ' this client.
        Dim cliente = NuevoCliente("Cliente de arranque", 350D, usuarioMk:="arranque-inicio")
        MikrotikReintentos.EncolarSeguro(cliente, MikrotikReintentos.Activacion, "arranque-inicio", "Cliente de arranque", "router caído")
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                Dim principal = Entrar("admin", "admin")
                Assert.NotNull(principal)
                ' El paso de esquema, ofrecido y aplicado.
                Assert.Equal(55, Numero("SELECT MAX(numero_esquema) FROM sistema_migraciones"))
                ' El cargo del mes, sin que nadie lo pida.
                Assert.Equal(350D, Convert.ToDecimal(Entorno.Valor("SELECT cantidad FROM pagos WHERE cliente_id = @c AND fecha_cargo = @f",
                                                                  "@c", cliente, "@f", CorteAdeudo.FechaCargoDelMes(Date.Today))))
                Assert.Contains("Cargo del mes", avisos.Todo)
                ' El monitoreo abierto.
                Assert.Contains(principal.MdiChildren, Function(f) TypeOf f Is MonitoreoRed)
                ' La cola del router, vuelta a intentar contra el router.
                Assert.True(Esperar(Function() Numero("SELECT COUNT(*) FROM mikrotik_bitacora WHERE cliente_id = @c AND operacion = 'REINTENTO_ACTIVACION'", "@c", cliente) > 0, 20),
                            avisos.Todo)
            End Using
        Finally
            SoltarPrincipal()
        End Try
    End Sub

    ''' <summary>
    ''' The write-offs run at login whoever logs in; only the report needs the baul permission.
    ''' </summary>
    <Fact>
    Public Sub LaBajaPorAdeudoCorreAunqueQuienEntraNoTengaElBaul()
        Entorno.BaseNueva()
        NuevoUsuario("cobrador", "cobra", "COLABORADOR")
        ' The client owes three periods. With the three-month threshold set below, that is enough
        ' for a write-off.
        Dim cliente = NuevoCliente("Debe tres periodos", 300D)
        ' The charges fall on the first of each of the three previous months. AddMonths crosses
        ' the year, so in February they are January, December and November.
        Dim inicioDeMes = New Date(Date.Today.Year, Date.Today.Month, 1)
        For i = 1 To 3
            Datos.Ejecutar("INSERT INTO pagos (cliente_id, fecha_cargo, cantidad) VALUES (@c, @f, 300)",
                           Datos.Parametros("@c", cliente, "@f", inicioDeMes.AddMonths(-i)))
        Next
        MikrotikConfiguracion.BajaAutomaticaActiva = True
        MikrotikConfiguracion.MesesParaBajaAutomatica = 3
        MikrotikConfiguracion.Guardar()
        Try
            ' No declines every question, so the write-off cannot depend on the user agreeing to
            ' anything.
            Using avisos As New Avisos(DialogResult.No)
                Assert.NotNull(Entrar("cobrador", "cobra"))
                ' Status 0 shows the client was written off during the COLABORADOR login.
                Assert.Equal(0, Numero("SELECT estatus FROM cliente WHERE id = @c", "@c", cliente))
                Assert.DoesNotContain(avisos.Textos, Function(t) t.StartsWith("Bajas por adeudo"))
            End Using
        Finally
            ' The automatic write-off is turned off and saved again, so later logins in other
            ' tests do not write off their clients.
            MikrotikConfiguracion.BajaAutomaticaActiva = False
            MikrotikConfiguracion.Guardar()
            SoltarPrincipal()
        End Try
    End Sub

    ''' <summary>
    ''' The cost-change notice covers only changes made since the user's previous login, so a single
    ''' change is announced exactly once.
    ''' </summary>
    <Fact>
    Public Sub LosCambiosDeCostoSeAvisanUnaSolaVezDesdeElAccesoAnterior()
        Entorno.BaseNueva()
        Dim cliente = NuevoCliente("Cliente de costo", 350D)
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                Assert.NotNull(Entrar("admin", "admin"))
                ' Otro usuario cambia una cuota después de ese acceso.
                Datos.Ejecutar("UPDATE log_login SET fecha = fecha - INTERVAL 2 MINUTE")
                Datos.Ejecutar("INSERT INTO bitacora_costo (fecha, usuario, cliente_id, cliente_nombre, costo_anterior, costo_nuevo, motivo)
                                VALUES (NOW() - INTERVAL 1 MINUTE, 'cobrador', @c, 'Cliente de costo', 350, 400, 'cambio de paquete')",
                               Datos.Parametros("@c", cliente))
                ' Clearing the texts means the count below only sees the second login's messages.
                avisos.Textos.Clear()
                Assert.NotNull(Entrar("admin", "admin"))
                Assert.Single(avisos.Textos.Where(Function(t) t.StartsWith("Cambios de costo mensual") AndAlso t.Contains("Cliente de costo")))
                avisos.Textos.Clear()
                ' This third login's previous access is the second login, which is later than the
                ' change, so nothing should be announced.
                Assert.NotNull(Entrar("admin", "admin"))
                Assert.DoesNotContain(avisos.Textos, Function(t) t.StartsWith("Cambios de costo mensual"))
            End Using
        Finally
            SoltarPrincipal()
        End Try
    End Sub

    ' -------------------------------------------- menús por permiso y perfil

    <Fact>
    Public Sub MenusSegunPermisoYPerfil()
        Entorno.BaseNueva()
        ' Un colaborador con todas las pantallas del catálogo.
        NuevoUsuario("cobrador", "cobra", "COLABORADOR")
        ' Every catalogue screen is registered first so that the cross join below has a row for
        ' each one.
        For Each f In CatalogoFormularios.Formularios
            Datos.Ejecutar("INSERT INTO formularios (nombre_formulario, descripcion) VALUES (@n, @d)",
                           Datos.Parametros("@n", f.Nombre, "@d", f.Descripcion))
        Next
        ' The cross join of users and screens, filtered to cobrador, grants that user one
        ' permission per screen.
        Datos.Ejecutar("INSERT INTO permisos (usuario_id, formulario_id, puede_abrir)
                        SELECT u.id, f.id, 1 FROM usuarios u, formularios f
                         WHERE u.usuario = 'cobrador'")
        Try
            Using avisos As New Avisos(DialogResult.No)
                Dim principal = Entrar("cobrador", "cobra")
                Assert.NotNull(principal)
                Assert.Equal("COLABORADOR", Sesion.PerfilActual)
                ' Lo del día a día, a la vista.
                Assert.True(principal.ClientesAltaToolStripMenuItem.Available)
                ' Vedado al perfil aunque tenga el permiso.
                Assert.False(principal.GestionPermisosToolStripMenuItem.Available, "permisos")
                Assert.False(principal.ReportePagosToolStripMenuItem.Available, "repPagMes")
            End Using
        Finally
            SoltarPrincipal()
        End Try
    End Sub

    <Fact>
    Public Sub UnUsuarioNuevoRecibeTodasLasPantallasDelCatalogo()
        Entorno.BaseNueva()
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                Dim principal = Entrar("admin", "admin")
                ' altaUsuarios is opened on its own and no profile is chosen. The assert that
                ' follows shows the default it saves.
                Using alta As New altaUsuarios()
                    alta.Show()
                    alta.txtNombre.Text = "Jefa de oficina"
                    alta.txtUsuario.Text = "jefa"
                    alta.txtContraseña.Text = "clave jefa"
                    alta.Button1.PerformClick()
                End Using
                Assert.Equal("ADMIN", Entorno.Valor("SELECT perfil FROM usuarios WHERE usuario = 'jefa'"))

                principal = Entrar("jefa", "clave jefa")
                Assert.NotNull(principal)
                Dim ocultos As New List(Of String)
                Dim revisar As Action(Of ToolStripItemCollection) = Nothing
                ' revisar is declared as Nothing first so that the lambda can call itself for
                ' submenus.
                revisar = Sub(items)
                              For Each item As ToolStripItem In items
                                  If TypeOf item Is ToolStripSeparator Then Continue For
                                  Dim clave = TryCast(item.Tag, String)
                                  ' An entry counts as hidden when it is not Available, or when
                                  ' its Tag names a screen that Sesion.PuedeAbrir refuses. Entries
                                  ' without a Tag are only checked for Available.
                                  If Not item.Available OrElse (Not String.IsNullOrEmpty(clave) AndAlso Not Sesion.PuedeAbrir(clave)) Then
                                      ocultos.Add(item.Name & " " & item.Text)
                                  End If
                                  Dim menu = TryCast(item, ToolStripMenuItem)
                                  If menu IsNot Nothing Then revisar(menu.DropDownItems)
                              Next
                          End Sub
                revisar(principal.MenuStrip.Items)
                revisar(principal.ToolStrip.Items)
                Assert.Empty(ocultos)
            End Using
        Finally
            SoltarPrincipal()
        End Try
    End Sub

    ' ------------------------------------------------ mantenimiento de BD

    <Fact>
    Public Sub MantenimientoAplicaElEsquemaPendienteYReponeUnaColumna()
        Entorno.BaseNueva()
        ' Dropping a column that the schema defines gives the maintenance screen something to
        ' report missing and to put back.
        Datos.Ejecutar("ALTER TABLE cliente DROP COLUMN rfc")
        Using avisos As New Avisos(DialogResult.Yes), mant As New mantenimientoBD()
            mant.Show()
            Assert.Contains(mant.lstMigraciones.Items.Cast(Of String)(), Function(t) t.StartsWith("Esquema 55"))
            Assert.Contains("A cliente le falta la columna rfc", mant.lstFaltantes.Items.Cast(Of String)())

            ' Applying the pending step must record schema 55 exactly once, create the inventory
            ' view and then disable the button, since nothing is left to apply.
            mant.btnAplicarMigraciones.PerformClick()
            Assert.Equal(1, Numero("SELECT COUNT(*) FROM sistema_migraciones WHERE numero_esquema = 55"))
            Assert.Equal(1, Numero("SELECT COUNT(*) FROM information_schema.VIEWS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'vista_inventario'"))
            Assert.False(mant.btnAplicarMigraciones.Enabled)

            mant.btnEstandarizar.PerformClick()
            Assert.Equal(1, Numero("SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'cliente' AND COLUMN_NAME = 'rfc'"))
            ' txtResultado is the failure message, so a column that could not be restored shows
            ' the screen's own report.
            Assert.False(mant.btnEstandarizar.Enabled, mant.txtResultado.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ElPasoDeEsquemaSeAplicaUnaSolaVez()
        Entorno.BaseNueva()
        Using cnx = Datos.AbrirConexion()
            ' A fresh database is at schema 0 with exactly one pending step.
            Assert.Equal(0, MigracionesBD.EsquemaActual(cnx))
            Assert.Single(MigracionesBD.Pendientes(cnx))
            Assert.Equal(1, MigracionesBD.AplicarPendientes(cnx, Nothing))
            ' A second call applies nothing. A step already recorded in sistema_migraciones is
            ' never run again.
            Assert.Equal(0, MigracionesBD.AplicarPendientes(cnx, Nothing))
            Assert.Empty(MigracionesBD.Pendientes(cnx))
            Assert.Equal(ModVersionApp.EsquemaRequerido, MigracionesBD.EsquemaActual(cnx))
        End Using
        Assert.Equal(1, Numero("SELECT COUNT(*) FROM sistema_migraciones"))
        ' The applied step also records the application version that ran it.
        Assert.Equal(ModVersionApp.VersionApp, Entorno.Valor("SELECT version_app FROM sistema_migraciones"))
    End Sub

    ' ------------------------------------------------ usuarios y permisos

    <Fact>
    Public Sub AltaDeColaboradorYGestionDeSusPermisos()
        Entorno.BaseNueva()
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                Dim principal = Entrar("admin", "admin")
                ' The menu opens altaUsuarios as a child of the main window. Single also checks
                ' that exactly one copy opened.
                principal.AltaUsuariosToolStripMenuItem1.PerformClick()
                Dim alta = principal.MdiChildren.OfType(Of altaUsuarios)().Single()
                alta.txtNombre.Text = "Cobradora"
                alta.txtUsuario.Text = "cobra1"
                alta.txtContraseña.Text = "secreta"
                ' Index 1 of the profile list saves as COLABORADOR, as the assert on the stored
                ' profile shows.
                Campo(Of ComboBox)(alta, "cmbPerfil").SelectedIndex = 1
                alta.Button1.PerformClick()

                Dim id = Numero("SELECT id FROM usuarios WHERE usuario = 'cobra1'")
                Assert.Equal("COLABORADOR", Entorno.Valor("SELECT perfil FROM usuarios WHERE id = @id", "@id", id))
                Assert.Equal(variables.CifrarSHA256("secreta"), Entorno.Valor("SELECT password_hash FROM usuarios WHERE id = @id", "@id", id))
                Dim tiene = Function(clave As String) Numero("SELECT COUNT(*) FROM permisos p JOIN formularios f ON f.id = p.formulario_id
                                                               WHERE p.usuario_id = @id AND f.nombre_formulario = @f", "@id", id, "@f", clave)
                ' A new COLABORADOR gets the everyday screen pruAnt but not the permissions
                ' screen.
                Assert.Equal(1, tiene("pruAnt"))
                Assert.Equal(0, tiene("permisos"))

                principal.GestionPermisosToolStripMenuItem.PerformClick()
                Dim pantalla = principal.MdiChildren.OfType(Of permisos)().Single()
                ' Choosing the user in the combo reloads the grid with that user's permissions.
                pantalla.ComboBox1.SelectedValue = id
                Dim renglon = pantalla.DataGridView1.Rows.Cast(Of DataGridViewRow)().
                    Single(Function(r) CStr(r.Cells(1).Value) = "pruAnt")
                Assert.True(CBool(renglon.Cells("chkPermiso").Value))
                ' Unticking the box removes the permission at once, with no save button. The other
                ' screens, such as repCli, keep theirs.
                renglon.Cells("chkPermiso").Value = False
                Assert.Equal(0, tiene("pruAnt"))
                Assert.Equal(1, tiene("repCli"))
            End Using
        Finally
            SoltarPrincipal()
        End Try
    End Sub

    ''' <summary>Las casillas muestran los permisos guardados; cada clic quita o da uno, uno tras otro.</summary>
    <Fact>
    Public Sub LasCasillasDePermisosSeVenYSeQuitanUnaTrasOtra()
        Entorno.BaseNueva()
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                Dim principal = Entrar("admin", "admin")
                principal.GestionPermisosToolStripMenuItem.PerformClick()
                Dim rejilla = principal.MdiChildren.OfType(Of permisos)().Single().DataGridView1
                ' The screen ids are read before any click, so the checks follow those two screens
                ' and not two grid positions.
                Dim pantallas = {rejilla.Rows(0).Cells("id").Value, rejilla.Rows(1).Cells("id").Value}
                Dim tiene = Function(fila As Integer) Numero("SELECT COUNT(*) FROM permisos WHERE usuario_id = 1 AND formulario_id = @f", "@f", pantallas(fila))
                ' FormattedValue is what the checkbox shows, which may differ from a Value not yet
                ' committed.
                Dim marcada = Function(fila As Integer) rejilla.Rows(fila).Cells("chkPermiso").FormattedValue
                ' Un clic del ratón sobre la casilla, y los mensajes que deja pendientes.
                Dim clic = Sub(fila As Integer)
                               ' The click lands in the middle of the checkbox cell, where the
                               ' grid would treat a real click as hitting the box.
                               Dim r = rejilla.GetCellDisplayRectangle(rejilla.Columns("chkPermiso").Index, fila, False)
                               Dim raton As New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
                               ' The protected mouse handlers are invoked through reflection in
                               ' the order a real click raises them.
                               For Each evento In {"OnMouseDown", "OnMouseUp", "OnMouseClick"}
                                   GetType(DataGridView).GetMethod(evento, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(rejilla, {raton})
                               Next
                               ' Pumping messages lets any work the grid posted finish before the
                               ' database is checked.
                               Application.DoEvents()
                           End Sub
                ' admin starts with every screen granted. The clicks remove the first, remove the
                ' second, then give the first back: (0,1), (0,0), (1,0).
                Assert.Equal(True, marcada(0))
                clic(0)
                Assert.Equal({0, 1}, {tiene(0), tiene(1)})
                clic(1)
                Assert.Equal({0, 0}, {tiene(0), tiene(1)})
                clic(0)
                Assert.Equal({1, 0}, {tiene(0), tiene(1)})
                Assert.Equal({True, False}, {marcada(0), marcada(1)})
                Assert.DoesNotContain("Error al", avisos.Todo)
            End Using
        Finally
            SoltarPrincipal()
        End Try
    End Sub

    ' ------------------------------------------------------------- API

    <Fact>
    Public Sub LlavesDeLaApiYSuBitacora()
        Entorno.BaseNueva()
        Dim token As String = Nothing
        Using avisos As New Avisos(DialogResult.Yes), api As New apiConfig()
            api.Show()
            ' La llave en claro sale una sola vez, en su propia ventana.
            Dim vigia As New Timer() With {.Interval = 100}
            AddHandler vigia.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                           If f.Text = "Llave generada" Then
                                               token = f.Controls.OfType(Of TextBox)().Single().Text
                                               f.Close()
                                           End If
                                       Next
                                   End Sub
            vigia.Start()
            Campo(Of TextBox)(api, "txtNombre").Text = "servidor de la caja"
            Campo(Of Button)(api, "btnGenerar").PerformClick()
            vigia.Stop()

            ' A 64-character key is expected.
            Assert.Equal(64, token.Length)
            ' Only the key's hash is stored, so the row is found by hashing the plain key. It must
            ' not be revoked yet.
            Dim id = Numero("SELECT id FROM api_token WHERE nombre = 'servidor de la caja' AND token_hash = @h AND revocado IS NULL",
                            "@h", variables.CifrarSHA256(token))
            Dim llaves = Campo(Of DataGridView)(api, "dgvTokens")
            Assert.Equal("Vigente", llaves.Rows(0).Cells("Estado").Value)

            ' The log row is written straight to the table. The screen must show it under the
            ' key's name by joining on token_id.
            Datos.Ejecutar("INSERT INTO api_bitacora (fecha, token_id, endpoint, cliente_id, http_codigo, resultado)
                            VALUES (NOW(), @t, 'pagos/registrar', 7, 200, 'ok')", Datos.Parametros("@t", id))
            ' Switching to the log tab is what loads that grid, so it is read only after the
            ' switch.
            Campo(Of TabControl)(api, "pestanas").SelectedIndex = 1
            Dim bitacora = Campo(Of DataGridView)(api, "dgvBitacora")
            Assert.Equal(1, bitacora.Rows.Count)
            Assert.Equal("servidor de la caja", bitacora.Rows(0).Cells("Llave").Value)

            Campo(Of TabControl)(api, "pestanas").SelectedIndex = 0
            ' Setting the current cell selects the key that the revoke button acts on.
            llaves.CurrentCell = llaves.Rows(0).Cells("Nombre")
            Campo(Of Button)(api, "btnRevocar").PerformClick()
            Assert.Equal(1, Numero("SELECT COUNT(*) FROM api_token WHERE id = @id AND revocado IS NOT NULL", "@id", id))
            Assert.Equal("Revocado", llaves.Rows(0).Cells("Estado").Value)
        End Using
    End Sub

    ' --------------------------------------------------- generar cuentas

    <Fact>
    Public Sub GenerarCuentasCargaElMesUnaSolaVez()
        Entorno.BaseNueva()
        ' The inactive plan is cheaper but is ignored. A client without a fee gets the cheapest
        ' active tariff, 250.
        Datos.Ejecutar("INSERT INTO plan_servicio (nombre, tarifa, velocidad_subida, velocidad_bajada, activo)
                        VALUES ('Básico', 250, '1M', '5M', 1), ('Retirado', 99, '1M', '2M', 0)")
        Dim conCuota = NuevoCliente("Con cuota", 300D)
        Dim sinCuota = NuevoCliente("Sin cuota", Nothing)
        ' A client of tipo 2 gets no charge.
        Dim tronkal = NuevoCliente("Enlace troncal", 500D, tipo:=2)
        Dim cargo = CorteAdeudo.FechaCargoDelMes(Date.Today)
        ' The main window is created with New and never shown; the menu entry's click handler runs
        ' without it.
        Using avisos As New Avisos(), principal As New MDIParent1()
            principal.GenerarCuentasToolStripMenuItem.PerformClick()
            ' Two payments are created: one for the client with a fee and one for the client
            ' without. The tipo 2 client is skipped.
            Assert.Contains("Pagos creados: 2", avisos.Todo)
            Assert.Equal(300D, Convert.ToDecimal(Entorno.Valor("SELECT cantidad FROM pagos WHERE cliente_id = @c AND fecha_cargo = @f", "@c", conCuota, "@f", cargo)))
            ' Sin cuota: la tarifa activa más barata, también en su expediente.
            Assert.Equal(250D, Convert.ToDecimal(Entorno.Valor("SELECT cantidad FROM pagos WHERE cliente_id = @c AND fecha_cargo = @f", "@c", sinCuota, "@f", cargo)))
            Assert.Equal(250D, Convert.ToDecimal(Entorno.Valor("SELECT cantidad FROM cliente WHERE id = @c", "@c", sinCuota)))
            Assert.Equal(0, Numero("SELECT COUNT(*) FROM pagos WHERE cliente_id = @c", "@c", tronkal))

            avisos.Textos.Clear()
            ' A second run finds every client already charged for the month, and the total stays
            ' at two payments.
            principal.GenerarCuentasToolStripMenuItem.PerformClick()
            Assert.Contains("No hay cuentas nuevas", avisos.Todo)
            Assert.Equal(2, Numero("SELECT COUNT(*) FROM pagos"))
        End Using
    End Sub

    ' ---------------------------------------- empresa y texto del contrato

    <Fact>
    Public Sub DatosDeLaEmpresaYTextoDelContrato()
        Entorno.BaseNueva()
        Using avisos As New Avisos(DialogResult.Yes)
            Using empresa As New empresaConfig()
                empresa.Show()
                ' A new database starts with 20 as the day the period begins.
                Assert.Equal("20", Campo(Of TextBox)(empresa, "txtDiaPeriodo").Text)
                Campo(Of TextBox)(empresa, "txtNombre").Text = "Red Patito"
                ' The RFC is entered with spaces and in lower case. The saved value is trimmed and
                ' upper-cased.
                Campo(Of TextBox)(empresa, "txtRfc").Text = " gota800101ab1 "
                Campo(Of TextBox)(empresa, "txtInstalacion").Text = "1500"
                ' Day 31 is refused, and the whole save with it: the company name is not stored.
                Campo(Of TextBox)(empresa, "txtDiaPeriodo").Text = "31"
                DirectCast(empresa.AcceptButton, Button).PerformClick()
                Assert.NotEqual("Red Patito", Convert.ToString(Entorno.Valor("SELECT nombre FROM empresa WHERE id = 1")))

                Campo(Of TextBox)(empresa, "txtDiaPeriodo").Text = "15"
                DirectCast(empresa.AcceptButton, Button).PerformClick()
                Dim fila = Datos.Consultar("SELECT nombre, rfc, costo_instalacion, dia_inicio_periodo FROM empresa WHERE id = 1").Rows(0)
                Assert.Equal("Red Patito", fila("nombre"))
                Assert.Equal("GOTA800101AB1", fila("rfc"))
                Assert.Equal(1500D, Convert.ToDecimal(fila("costo_instalacion")))
                Assert.Equal(15, Convert.ToInt32(fila("dia_inicio_periodo")))
                ' The saved day is what PerfilesUsuario reads back as the configured period start.
                Assert.Equal(15, PerfilesUsuario.DiaInicioPeriodoConfigurado())
            End Using

            Using contrato As New contratoPlantilla()
                contrato.Show()
                Dim caja = Campo(Of TextBox)(contrato, "cajaTexto")
                ' The box is empty while no template is stored.
                Assert.Equal("", caja.Text)
                ' The program's stock contract text is loaded. Saving it makes it the current
                ' template under NombreSemilla.
                Boton(contrato, "Traer el contrato de siempre").PerformClick()
                Campo(Of Button)(contrato, "botonGuardar").PerformClick()
                Assert.Equal(PlantillaContrato.NombreSemilla, Entorno.Valor("SELECT nombre FROM contrato_plantilla WHERE vigente = 1"))

                ' The owner's name in the stock text is replaced with the {PROPIETARIO}
                ' placeholder.
                caja.Text = caja.Text.Replace("ANA PATRICIA GÓMEZ TORRES", "{PROPIETARIO}")
                Campo(Of Button)(contrato, "botonGuardar").PerformClick()
                ' Saving again adds a new row instead of overwriting, and only one template stays
                ' current.
                Assert.Equal(2, Numero("SELECT COUNT(*) FROM contrato_plantilla"))
                Assert.Equal(1, Numero("SELECT COUNT(*) FROM contrato_plantilla WHERE vigente = 1"))
                Using cnx = Datos.AbrirConexion()
                    ' The current text is the edited one, with the placeholders left as typed.
                    Assert.Contains("que celebran {PROPIETARIO} y {CLIENTE}", Contratos.TextoVigente(cnx))
                End Using
            End Using
        End Using
    End Sub
End Class
