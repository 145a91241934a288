Imports MySql.Data.MySqlClient

Public Class MDIParent1

    Private Sub ShowNewForm(ByVal sender As Object, ByVal e As EventArgs) Handles NewToolStripMenuItem.Click, NewToolStripButton.Click
        'Look For Already Opened Instance Of Principal
        For Each f As Form In Me.MdiChildren
            ' Only one Principal is kept. An open one is brought forward and the method returns
            ' before a second is created, so it is not realigned.
            If TypeOf (f) Is Principal Then
                f.BringToFront()
                Exit Sub
            End If
        Next
        Dim openForm As New Principal
        openForm.MdiParent = Me
        openForm.Show()
        ' Alinea al área útil para que la franja inferior quede visible
        Sesion.AjustarAlAreaMdi(openForm, Me)
    End Sub

    'Exit the MDI app by closing the main window
    Private Sub ExitToolsStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    'use a dialog form as the About Box
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AboutToolStripMenuItem.Click
        My.Forms.AboutBox1.Show()
    End Sub


    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
        ' Same permission key and form as the Pagos row in Reportes.
        Sesion.AbrirFormularioConPermiso("repCorte", New EntregaEfectivo(), Me)
    End Sub

    Private Sub PagosToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles PagosToolStripMenuItem1.Click
        Sesion.AbrirFormularioConPermiso("repCorte", New EntregaEfectivo(), Me)
    End Sub


    Private Sub PendientesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PendientesToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("RepQuejas", New RepQuejas(), Me)
    End Sub


    Private Sub ToolStripButton2_Click(sender As Object, e As EventArgs) Handles ToolStripButton2.Click
        Sesion.AbrirFormularioConPermiso("RepQuejas", New RepQuejas(), Me)
    End Sub


    Private Sub GenerarCuentasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GenerarCuentasToolStripMenuItem.Click
        modelo.GenerarCuentas()
    End Sub

    Private Sub AltaClientesInternetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AltaClientesInternetToolStripMenuItem.Click

    End Sub

    ''' <summary>
    ''' Runs synchronously up to the final Await, so every dialog before it opens while the window
    ''' is still loading. Only the router retry hands control back to the message loop.
    ''' </summary>
    Private Async Sub MDIParent1_Load(sender As Object, e As EventArgs) Handles Me.Load
        MarcarBaseEnUso()

        ' Los apartados de consola se construyen antes incluso de revisar la
        ' base: así la barra queda completa aunque el esquema aún esté
        ' atrasado.
        AgregarMenuDeLaEmpresa()
        AgregarMenuDeCuentas()
        AgregarMenuMoverPago()
        AgregarMenuDelContrato()
        AgregarMenuDelResumen()
        AgregarMenuDeConciliacion()
        AgregarMenuDeAlta()
        AgregarMenuDeRevisionClientes()
        AgregarMenuDeMonitoreo()
        AgregarBotonMonitoreo()
        AgregarMenuDeCajaGeneral()
        AgregarMenuDeActualizacion()
        ' Primero inserta cada apartado en su sitio; después se acomoda y se
        ' esconde lo que este perfil no debe ver.
        AgregarMenuCaja()
        MenuPorPermisos.Aplicar(Me)
        ' Después de crear los menús, para que cubra también los agregados.
        TemaVisual.Enganchar(Me)

        ' Bases de consulta (histórica): lo que sigue escribe en la base, así
        ' que no se corre.
        If variables.SoloConsulta Then Exit Sub

        RevisarEsquemaDeLaBase()
        RevisarEstructuraCompleta()
        BitacoraCosto.AvisarCambiosPendientes(Me)
        ' Trabajo del mes: se corre solo y sin preguntar.
        RevisarCargoDelPeriodo()
        ' Fija la base de consumo de quien aún no la tiene; sólo avisa en la
        ' barra de estado.
        FijarBasesDeConsumo()
        RevisarCorteDelPeriodo()
        ' Sin esto, el corte sólo corría si alguien entraba.
        ArmarVigilanteDelCorte()

        ' Abre el Monitoreo en vivo al entrar. Corre antes de vaciar la cola
        ' del router: primero se ve el estado general, luego las pendientes.
        AbrirMonitoreoAlEntrar()

        ' Y por último vacía la cola del router: se vuelven a mandar las
        ' pendientes guardadas.
        Await ReintentarPendientesDelRouter()
    End Sub

    ''' <summary>
    ''' Entrar a un sistema cuya base fue quedándose atrás es lo normal. Se
    ''' revisa, se dice en claro qué falta y se ofrece actualizarla.
    ''' </summary>
    Private Sub RevisarEsquemaDeLaBase()
        Try
            Dim migracionesPendientes As List(Of DefinicionMigracion)
            Dim esquemaEnBase As Integer
            Using cnx = Datos.AbrirConexion()
                esquemaEnBase = MigracionesBD.EsquemaActual(cnx)
                migracionesPendientes = MigracionesBD.Pendientes(cnx)
            End Using

            ' With zero pending migrations no dialog appears. Load then runs the structure check
            ' on its own.
            If migracionesPendientes.Count = 0 Then Exit Sub

            Dim listaCambios As String = String.Join(
                Environment.NewLine,
                migracionesPendientes.Select(Function(m) $"  · Esquema {m.NumeroEsquema} ({m.VersionApp}): {m.Descripcion}"))

            Dim respuesta As DialogResult = MessageBox.Show(Me,
                $"Esta base de datos va en el esquema {esquemaEnBase} y el programa necesita el {ModVersionApp.EsquemaRequerido}." &
                Environment.NewLine & Environment.NewLine &
                $"Falta(n) {migracionesPendientes.Count} cambio(s) de estructura:" & Environment.NewLine & listaCambios &
                Environment.NewLine & Environment.NewLine &
                "Mientras no se apliquen, las pantallas que dependan de ellos pueden fallar." & Environment.NewLine &
                "¿Aplicarlos ahora? (si prefieres respaldar primero, contesta No: el aviso vuelve a salir al entrar)",
                "La base de datos está atrasada",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning)

            ' Any answer but Yes leaves the schema as it is. Nothing here records the refusal, so
            ' the notice comes back on the next start.
            If respuesta <> DialogResult.Yes Then Exit Sub

            Dim aplicados As Integer
            ' The Finally restores the cursor even when a migration throws. That exception then
            ' reaches the outer Catch, which only warns and lets work go on.
            Me.Cursor = Cursors.WaitCursor
            Try
                Using cnx = Datos.AbrirConexion()
                    aplicados = MigracionesBD.AplicarPendientes(cnx, Nothing)
                End Using
            Finally
                Me.Cursor = Cursors.Default
            End Try

            MessageBox.Show(Me,
                $"Base actualizada: {aplicados} cambio(s) aplicado(s). Ahora va en el esquema {ModVersionApp.EsquemaRequerido}." &
                Environment.NewLine & Environment.NewLine &
                "Queda registrado en la tabla sistema_migraciones con la fecha y la versión que los aplicó.",
                "Base de datos al día",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

            ' Cerrada la brecha de migraciones, revisa el resto de la estructura.
            RevisarEstructuraCompleta()
        Catch ex As Exception
            MessageBox.Show(Me,
                "No se pudo revisar o actualizar la estructura de la base: " & ex.Message & Environment.NewLine &
                Environment.NewLine &
                "Se puede seguir trabajando, pero avisa a soporte: alguna pantalla puede fallar.",
                "Estructura de la base",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Revisa que la base tenga la estructura mínima del sistema y, si algo
    ''' falta, ofrece crearlo. Nada se borra: sólo se agrega lo que no está.
    ''' </summary>
    Private Sub RevisarEstructuraCompleta()
        Try
            Dim faltantes As List(Of FaltanteEstructura)
            Using cnx = Datos.AbrirConexion()
                faltantes = EstructuraBD.Revisar(cnx)
            End Using

            If faltantes.Count = 0 Then Exit Sub

            ' At most 12 items are listed. With 15 missing, 12 lines appear, followed by "… y 3
            ' más."
            Dim listaCambios As String = String.Join(
                Environment.NewLine,
                faltantes.Take(12).Select(Function(f) "  · " & f.Descripcion))
            If faltantes.Count > 12 Then listaCambios &= Environment.NewLine & $"  · … y {faltantes.Count - 12} más."

            Dim respuesta As DialogResult = MessageBox.Show(Me,
                $"A esta base le faltan {faltantes.Count} pieza(s) de la estructura del sistema:" & Environment.NewLine &
                Environment.NewLine & listaCambios & Environment.NewLine & Environment.NewLine &
                "Se pueden agregar ahora. SÓLO SE AGREGA lo que falta: no se borra ninguna tabla, no se cambia " &
                "ninguna columna existente y no se toca ningún dato." & Environment.NewLine & Environment.NewLine &
                "¿Estandarizar la base ahora?",
                "Estructura incompleta",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning)

            If respuesta <> DialogResult.Yes Then Exit Sub

            Dim agregados As Integer
            ' Passed to Estandarizar and read afterwards. Nothing and an empty list are both
            ' treated as no failures.
            Dim noAplicadas As List(Of String) = Nothing
            Me.Cursor = Cursors.WaitCursor
            Try
                Using cnx = Datos.AbrirConexion()
                    agregados = EstructuraBD.Estandarizar(cnx, noAplicadas)
                End Using
            Finally
                Me.Cursor = Cursors.Default
            End Try

            ' Lo que no se pudo aplicar se reporta aparte, no como «agregado».
            Dim detalleNo As String = ""
            If noAplicadas IsNot Nothing AndAlso noAplicadas.Count > 0 Then
                ' The header shows the full total, but only the first 8 are listed. With 10
                ' failures it reads "No se pudieron aplicar 10:" followed by 8 lines.
                detalleNo = Environment.NewLine & Environment.NewLine &
                    $"No se pudieron aplicar {noAplicadas.Count}:" & Environment.NewLine &
                    String.Join(Environment.NewLine, noAplicadas.Take(8).Select(Function(t) "  · " & t))
            End If

            MessageBox.Show(Me,
                $"Estructura estandarizada: {agregados} pieza(s) agregada(s)." & detalleNo,
                "Estructura de la base",
                MessageBoxButtons.OK,
                If(noAplicadas IsNot Nothing AndAlso noAplicadas.Count > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        Catch ex As Exception
            MessageBox.Show(Me,
                "No se pudo revisar la estructura de la base: " & ex.Message,
                "Estructura de la base",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Abre el Monitoreo en vivo al entrar, si el perfil tiene permiso.
    ''' </summary>
    Private Sub AbrirMonitoreoAlEntrar()
        Try
            ' Uses the same permission key as the menu row and the toolbar button, so the window
            ' opens at start only for profiles that could open it by hand.
            If Sesion.PuedeAbrir("monitoreoRed") Then AbrirMonitoreoRed()
        Catch
            ' Que el monitoreo no abra no debe dejar a nadie fuera del sistema.
        End Try
    End Sub

    ''' <summary>
    ''' Vacía la cola del router que se quedó guardada sin conexión. Corre en
    ''' segundo plano para no frenar la entrada.
    ''' </summary>
    Private Async Function ReintentarPendientesDelRouter() As Threading.Tasks.Task
        Try
            ' The count and the processing run on the thread pool, and each Await resumes on the
            ' UI thread, so the MessageBox below opens there. An empty queue ends here without
            ' processing.
            If Await Task.Run(Function() MikrotikReintentos.Contar()) = 0 Then Exit Function

            Dim resultado As ResultadoReintento = Await Task.Run(Function() MikrotikReintentos.Procesar())

            ' A blank message means there is nothing to report, and no dialog appears.
            If String.IsNullOrWhiteSpace(resultado.Mensaje) Then Exit Function

            Dim texto As String = resultado.Mensaje
            ' For example, a result with Fallidos = 2 gets the extra line pointing to Red ›
            ' Pendientes del router and uses the warning icon.
            If resultado.Fallidos > 0 Then
                texto &= Environment.NewLine & Environment.NewLine &
                         "Lo que sigue pendiente se ve en Red › Pendientes del router, y se vuelve a intentar al iniciar."
            End If

            MessageBox.Show(Me, texto, "Pendientes del router",
                            MessageBoxButtons.OK,
                            If(resultado.Fallidos > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        Catch
            ' Que el router esté apagado no debe impedir el acceso.
        End Try
    End Function

    ''' <summary>
    ''' Pone la versión y la base en uso en el título, y marca bien la base de
    ''' solo consulta para que nadie crea que está operando.
    ''' </summary>
    Private Sub MarcarBaseEnUso()
        ' La versión y la base en uso, en el título.
        Me.Text = $"Wisp {ModVersionApp.VersionApp}  —  {variables.DescripcionBase}"

        ' In read-only mode the status label keeps this warning. Load exits before any step that
        ' writes to the status bar, and the timer is never armed.
        If Not variables.SoloConsulta Then Exit Sub

        StatusStrip.BackColor = Color.FromArgb(255, 205, 210)
        ToolStripStatusLabel.ForeColor = Color.FromArgb(150, 20, 20)
        ToolStripStatusLabel.Text = "BASE HISTÓRICA — SOLO CONSULTA. No se puede cobrar ni modificar."

        MessageBox.Show(Me,
            "Entraste a la base HISTÓRICA." & Environment.NewLine & Environment.NewLine &
            "Puedes consultar clientes, pagos y reportes, pero el sistema no te dejará cobrar ni guardar cambios." & Environment.NewLine & Environment.NewLine &
            "Para operar, cierra sesión y elige la base de operación.",
            "Solo consulta",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Con el sistema encendido todo el día, cada media hora se vuelven a
    ''' revisar el cargo, las bases de consumo y el corte.
    ''' </summary>
    Private Sub ArmarVigilanteDelCorte()
        ' 1800000 ms is 30 minutes. This is the Windows Forms timer, so Tick runs on the UI thread
        ' and any dialog the three checks raise opens there. The timer is only armed past the
        ' read-only exit in Load.
        Dim vigilante As New Timer() With {.Interval = 1800000}
        AddHandler vigilante.Tick, Sub(a, b)
                                       RevisarCargoDelPeriodo()
                                       FijarBasesDeConsumo()
                                       RevisarCorteDelPeriodo()
                                   End Sub
        vigilante.Start()
    End Sub

    ''' <summary>
    ''' El cargo del periodo sale solo al entrar, sin preguntar, si está activo
    ''' el cargo automático.
    ''' </summary>
    Private Sub RevisarCargoDelPeriodo()
        Try
            MikrotikConfiguracion.Cargar(True)
            If Not MikrotikConfiguracion.CargoAutomaticoActivo Then Exit Sub
            ' Guarded here too, independently of the read-only exit in Load.
            If variables.SoloConsulta Then Exit Sub

            Dim resultado As ResultadoCargos = GenerarCargos()

            ' In Visual Basic a Nothing string compares equal to "", so a null Falla is read as no
            ' failure.
            If resultado.Falla <> "" Then
                MostrarEnEstado("No se pudo generar el cargo del mes: " & resultado.Falla)
                Exit Sub
            End If

            ' When Corrio is False, no dialog appears and no capture starts, which keeps the
            ' half-hourly ticks quiet.
            If Not resultado.Corrio Then Exit Sub

            MessageBox.Show(Me,
                resultado.Mensaje & Environment.NewLine & Environment.NewLine &
                "Se generó solo al entrar. El consumo del mes se está capturando en segundo plano y los contadores del router se ponen en cero al terminar.",
                "Cargo del mes",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

            ' Starts only after the dialog above is closed, because MessageBox.Show blocks until
            ' then. The capture and the counter reset do not begin while the notice is on screen.
            CapturarConsumoEnSegundoPlano(resultado.FechaCargo)
        Catch ex As Exception
            MostrarEnEstado("No se pudo revisar el cargo del mes: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Captura el consumo del mes y reinicia los contadores sin frenar la
    ''' pantalla; al terminar, deja el resultado en la barra de estado.
    ''' </summary>
    Private Sub CapturarConsumoEnSegundoPlano(fechaCargo As Date)
        ' Nothing awaits this thread-pool task, and any exception from the capture is swallowed. A
        ' failure therefore leaves the status bar unchanged.
        Task.Run(Sub()
                     Dim resumen As ResumenConsumo = Nothing
                     Try
                         resumen = ConsumoMensual.CapturarYReiniciar(fechaCargo)
                     Catch
                     End Try
                     If resumen IsNot Nothing Then
                         Try
                             ' The label belongs to the UI thread, so the text is sent through
                             ' BeginInvoke. The handle and disposal checks skip it when the window
                             ' is already gone, and the Try covers a close between the check and
                             ' the call.
                             If Me.IsHandleCreated AndAlso Not Me.IsDisposed Then
                                 Me.BeginInvoke(Sub() MostrarEnEstado(resumen.Mensaje))
                             End If
                         Catch
                         End Try
                     End If
                 End Sub)
    End Sub

    ''' <summary>
    ''' Fija la base de consumo de los clientes que aún no la tienen en este
    ''' periodo. Corre sin preguntar y sólo avisa en la barra de estado.
    ''' </summary>
    Private Sub FijarBasesDeConsumo()
        Try
            Using cnx = Datos.AbrirConexion()
                Dim tomadas As Integer = ConsumoMensual.FijarBasesPendientes(cnx)
                If tomadas > 0 Then
                    MostrarEnEstado($"Consumo: {tomadas} cliente(s) empiezan a contar desde cero este periodo.")
                End If
            End Using
        Catch
            ' Silencioso a propósito: corre cada media hora y no debe molestar.
        End Try
    End Sub

    ''' <summary>Pone un texto en la barra de estado, sin gritar por mensaje.</summary>
    Private Sub MostrarEnEstado(texto As String)
        Try
            ToolStripStatusLabel.Text = texto
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' El corte de los clientes adeudados corre apenas abre el sistema, sin que
    ''' nadie tenga que acordarse. Si no tocaba, sale de inmediato.
    ''' </summary>
    Private Sub RevisarCorteDelPeriodo()
        Try
            MikrotikConfiguracion.Cargar(True)

            Dim resumen As ResumenCorte = CorteAutomatico.CorrerSiToca()
            ' Nothing means no cut was due. The write-offs are still checked on that path, and
            ' again after a cut, so both branches end in RevisarBajasPorAdeudo.
            If resumen Is Nothing Then
                ' No hubo corte: sólo se revisan las bajas.
                RevisarBajasPorAdeudo()
                Exit Sub
            End If

            ' El aviso sólo le sale a quien tiene permiso de ver el corte.
            If Sesion.PuedeAbrir("corteMensual") Then
                MessageBox.Show(Me,
                    CorteAutomatico.ParteDelCorte(resumen),
                    "Corte por adeudo",
                    MessageBoxButtons.OK,
                    If(resumen.Fallidos > 0 OrElse Not resumen.LlegoAlRouter,
                       MessageBoxIcon.Warning, MessageBoxIcon.Information))
            End If

            ' Después del corte, las bajas por adeudo.
            RevisarBajasPorAdeudo()
        Catch
            ' Que el router esté apagado o lento no debe impedir el acceso al
            ' sistema: el corte se vuelve a probar en la siguiente revisión.
        End Try
    End Sub

    ''' <summary>
    ''' Las bajas por adeudo corren en fondo y sin preguntar; el informe sólo
    ''' le sale a quien tiene permiso del baúl.
    ''' </summary>
    Private Sub RevisarBajasPorAdeudo()
        Try
            Dim resumen As ResumenBaja = BajaAutomatica.CorrerSiToca()
            If resumen Is Nothing Then Exit Sub
            ' As with the cut, the permission decides only who sees the report.
            If Not Sesion.PuedeAbrir("baul") Then Exit Sub
            Dim informe As String = BajaAutomatica.Informe(resumen)
            If informe = "" Then Exit Sub
            MessageBox.Show(Me, informe, "Bajas por adeudo", MessageBoxButtons.OK,
                            If(resumen.Fallidos > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        Catch
        End Try
    End Sub

    Private Sub BaulToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BaulToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("baul", New baul(), Me)
    End Sub

    Private Sub PlanesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PlanesToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("planes", New planes(), Me)
    End Sub

    ''' <summary>
    ''' Renglón en Red para la revisión de equipos apagados de los clientes.
    ''' </summary>
    Private Sub AgregarMenuDeRevisionClientes()
        Try
            ' The Tag repeats the permission key that the click handler checks. MudarPorEtiqueta
            ' also locates rows by this Tag, so a renamed key must change in both places.
            Dim renglon As New ToolStripMenuItem("Equipos apagados (revisión de clientes)") With {.Tag = "equiposApagados"}
            AddHandler renglon.Click, Sub(a, b) AbrirRevisionDeClientes()
            RedToolStripMenuItem.DropDownItems.Add(renglon)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' El botón para buscar actualizaciones está en Ayuda y todos pueden usarlo.
    ''' </summary>
    Private Sub AgregarMenuDeActualizacion()
        Try
            Dim renglon As New ToolStripMenuItem("Buscar actualización…")
            AddHandler renglon.Click, Sub(a, b) ActualizadorApp.BuscarADemanda(Me)
            ' Index 0 puts it above the Help separator. It has no Tag, so BuscarPorEtiqueta never
            ' matches it.
            HelpMenu.DropDownItems.Insert(0, renglon)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Renglón en Red para el Monitoreo en vivo. Se muestra por permisos, no
    ''' por perfil.
    ''' </summary>
    Private Sub AgregarMenuDeMonitoreo()
        Try
            Dim renglon As New ToolStripMenuItem("Monitoreo en vivo (en línea e incidencias)") With {.Tag = "monitoreoRed"}
            AddHandler renglon.Click, Sub(a, b) AbrirMonitoreoRed()
            RedToolStripMenuItem.DropDownItems.Add(renglon)
        Catch
        End Try
    End Sub

    ''' <summary>Abre el Monitoreo en vivo.</summary>
    Private Sub AbrirMonitoreoRed()
        Sesion.AbrirFormularioConPermiso("monitoreoRed", New MonitoreoRed(), Me)
    End Sub

    ''' <summary>
    ''' El monitoreo también tiene un botón a la vista en la barra, no sólo un
    ''' renglón en Red. Se muestra igual, por permisos.
    ''' </summary>
    Private Sub AgregarBotonMonitoreo()
        Try
            Dim boton As New ToolStripButton("Monitoreo") With {
                .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText,
                .Image = IconoMonitoreo(),
                .ToolTipText = "Monitoreo de red en vivo (en línea, incidencias y consumo)",
                .Tag = "monitoreoRed"}
            AddHandler boton.Click, Sub(a, b) AbrirMonitoreoRed()
            ' The separator is added together with the button and has no Tag of its own.
            ToolStrip.Items.Add(New ToolStripSeparator())
            ToolStrip.Items.Add(boton)
        Catch
        End Try
    End Sub

    Private Function IconoMonitoreo() As Bitmap
        ' 20 × 20 to match the toolbar's ImageScalingSize. Each call draws a new bitmap, which the
        ' button keeps.
        Dim ico As New Bitmap(20, 20)
        Using g As Graphics = Graphics.FromImage(ico)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            Using az As New SolidBrush(Color.FromArgb(31, 58, 95))
                For i As Integer = 0 To 2
                    ' Radii of 5, 10 and 15 px around the point (10,16). Each arc starts at 200°
                    ' and sweeps 40°, measured clockwise from the x-axis as GDI+ does.
                    Dim r As Integer = 5 + i * 5
                    Using pz As New Pen(az, 2)
                        g.DrawArc(pz, 10 - r, 16 - r, r * 2, r * 2, 200, 40)
                    End Using
                Next
                ' The 4 px dot drawn at (8,14) is centred on (10,16), the same centre as the arcs.
                g.FillEllipse(az, 8, 14, 4, 4)
            End Using
        End Using
        Return ico
    End Function

    ''' <summary>
    ''' Alta de cliente con su contrato, justo antes de Clientes en General.
    ''' </summary>
    Private Sub AgregarMenuDeAlta()
        Try
            Dim renglon As New ToolStripMenuItem("Alta de cliente y contrato") With {.Tag = "altaContrato"}
            AddHandler renglon.Click, Sub(a, b) AbrirAltaConContrato()
            Dim pos As Integer = FileMenu.DropDownItems.IndexOf(AltaClientesInternetToolStripMenuItem)
            If pos < 0 Then
                FileMenu.DropDownItems.Add(renglon)
            Else
                FileMenu.DropDownItems.Insert(pos, renglon)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Movimientos de caja. Va antes de Salir.
    ''' </summary>
    Private Sub AgregarMenuDeCajaGeneral()
        Try
            Dim renglon As New ToolStripMenuItem("Movimientos de caja (capturar, corregir y cancelar)") With {.Tag = "cajaGeneral"}
            AddHandler renglon.Click, Sub(a, b) AbrirCajaGeneral()
            Dim pos As Integer = FileMenu.DropDownItems.IndexOf(ExitToolStripMenuItem)
            If pos < 0 Then
                FileMenu.DropDownItems.Add(renglon)
            Else
                FileMenu.DropDownItems.Insert(pos, renglon)
            End If
        Catch
        End Try
    End Sub

    Private Sub AbrirCajaGeneral()
        Sesion.AbrirFormularioConPermiso("cajaGeneral", New CajaGeneral(), Me)
    End Sub

    ''' <summary>
    ''' Caja tiene su propio menú, antes de Red: reúne los pagos, los
    ''' movimientos de caja, la corrección de la forma de pago y los renglones
    ''' relacionados que estaban repartidos en otros menús.
    ''' </summary>
    Private Sub AgregarMenuCaja()
        Try
            Dim caja As New ToolStripMenuItem("Ca&ja")
            ' Inserted at Red's index, so the bar reads General, Reportes, Caja, Red, Ayuda.
            ' Without Red it is appended last.
            Dim pos As Integer = MenuStrip.Items.IndexOf(RedToolStripMenuItem)
            If pos < 0 Then
                MenuStrip.Items.Add(caja)
            Else
                MenuStrip.Items.Insert(pos, caja)
            End If

            ' The order of these calls is the order of the rows in Caja.
            Mudar(caja, PagosToolStripMenuItem1)
            MudarPorEtiqueta(caja, "cajaGeneral")

            ' Corregir la forma de un pago, como pantalla aparte a la vista.
            Dim corregirForma As New ToolStripMenuItem("Corregir la forma de un pago") With {.Tag = "pagoClientes"}
            ' Gated by the "pagoClientes" key, the same one set in its Tag.
            AddHandler corregirForma.Click, Sub(a, b) Sesion.AbrirFormularioConPermiso("pagoClientes", New correccionFormaPantalla(), Me)
            caja.DropDownItems.Add(corregirForma)
            MudarPorEtiqueta(caja, "moverPago")

            ' Separates the payment rows from the report rows moved in below it.
            caja.DropDownItems.Add(New ToolStripSeparator())
            MudarPorEtiqueta(caja, "conciliacionBancaria")
            MudarPorEtiqueta(caja, "resumenMensual")
            MudarPorEtiqueta(caja, "cuentasPago")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Quita el renglón del menú donde está y lo agrega al menú destino.
    ''' </summary>
    Private Sub Mudar(destino As ToolStripMenuItem, renglon As ToolStripMenuItem)
        ' A tag that matched nothing arrives here as Nothing and is skipped. Caja then simply
        ' lacks that row instead of failing.
        If renglon Is Nothing Then Exit Sub
        ' Rows sitting directly on the MenuStrip have no menu-item owner, so only drop-down rows
        ' are detached here before being added.
        Dim padre As ToolStripMenuItem = TryCast(renglon.OwnerItem, ToolStripMenuItem)
        If padre IsNot Nothing Then padre.DropDownItems.Remove(renglon)
        destino.DropDownItems.Add(renglon)
    End Sub

    Private Sub MudarPorEtiqueta(destino As ToolStripMenuItem, etiqueta As String)
        ' Searches only the menu bar, not the toolbar. The Monitoreo button, which shares the
        ' "monitoreoRed" tag, is never matched.
        Mudar(destino, BuscarPorEtiqueta(MenuStrip.Items, etiqueta))
    End Sub

    ''' <summary>
    ''' Depth-first, and the first item whose Tag matches (ignoring case) wins, so a second row with
    ''' the same tag is never found. Separators and buttons are neither matched nor searched inside.
    ''' </summary>
    Private Function BuscarPorEtiqueta(items As ToolStripItemCollection, etiqueta As String) As ToolStripMenuItem
        For Each x As ToolStripItem In items
            Dim mi As ToolStripMenuItem = TryCast(x, ToolStripMenuItem)
            If mi Is Nothing Then Continue For
            If mi.Tag IsNot Nothing AndAlso String.Equals(Convert.ToString(mi.Tag), etiqueta, StringComparison.OrdinalIgnoreCase) Then
                Return mi
            End If
            Dim hallazgo As ToolStripMenuItem = BuscarPorEtiqueta(mi.DropDownItems, etiqueta)
            If hallazgo IsNot Nothing Then Return hallazgo
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Conciliar el banco contra los pagos del sistema. Va en Reportes.
    ''' </summary>
    Private Sub AgregarMenuDeConciliacion()
        Try
            Dim renglon As New ToolStripMenuItem("Conciliación bancaria") With {.Tag = "conciliacionBancaria"}
            AddHandler renglon.Click, Sub(a, b) AbrirConciliacionBancaria()
            ' Index 1 lands just under the monthly summary only because AgregarMenuDelResumen ran
            ' first and took index 0. Swapping the two calls changes the order; both rows are
            ' later moved into Caja anyway.
            ReportesToolStripMenuItem.DropDownItems.Insert(1, renglon)
        Catch
        End Try
    End Sub

    ''' <summary>El resumen de movimientos arriba de todo en Reportes.</summary>
    Private Sub AgregarMenuDelResumen()
        Try
            Dim renglon As New ToolStripMenuItem("Resumen mensual (cobros y gastos)") With {.Tag = "resumenMensual"}
            AddHandler renglon.Click, Sub(a, b) AbrirResumenMensual()
            ReportesToolStripMenuItem.DropDownItems.Insert(0, renglon)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Los datos de la empresa. El renglón queda antes de Salir, a la vista.
    ''' </summary>
    Private Sub AgregarMenuDeLaEmpresa()
        Try
            Dim renglon As New ToolStripMenuItem("Datos de la empresa") With {.Tag = "empresaConfig"}
            AddHandler renglon.Click, Sub(a, b) AbrirDatosDeLaEmpresa()
            ' Each of these rows is inserted at Salir's current index, so it lands just above
            ' Salir and the calls keep their order: Empresa, Cuentas, Mover pago, Contrato, Caja
            ' general, then Salir. If Salir is not found, the row goes to the end.
            Dim pos As Integer = FileMenu.DropDownItems.IndexOf(ExitToolStripMenuItem)
            If pos < 0 Then
                FileMenu.DropDownItems.Add(renglon)
            Else
                FileMenu.DropDownItems.Insert(pos, renglon)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' El texto del contrato, para que el dueño lo ajuste. Queda a la vista,
    ''' antes de Salir.
    ''' </summary>
    Private Sub AgregarMenuDelContrato()
        Try
            Dim renglon As New ToolStripMenuItem("Texto del contrato") With {.Tag = "contratoPlantilla"}
            AddHandler renglon.Click, Sub(a, b) AbrirTextoDelContrato()
            Dim pos As Integer = FileMenu.DropDownItems.IndexOf(ExitToolStripMenuItem)
            If pos < 0 Then
                FileMenu.DropDownItems.Add(renglon)
            Else
                FileMenu.DropDownItems.Insert(pos, renglon)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opened as a modal dialog and disposed by Using, not as an MDI child, so the permission check
    ''' is done here instead of through AbrirFormularioConPermiso. Alta con contrato, mover pago,
    ''' cuentas, empresa, corte mensual and router configuration follow the same pattern.
    ''' </summary>
    Private Sub AbrirTextoDelContrato()
        If Not Sesion.PuedeAbrir("contratoPlantilla") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: " & "contratoPlantilla")
            Exit Sub
        End If
        Using frm As New contratoPlantilla()
            TemaVisual.MostrarDialogo(frm, Me)
        End Using
    End Sub

    Private Sub AbrirRevisionDeClientes()
        Sesion.AbrirFormularioConPermiso("equiposApagados", New equiposApagados(), Me)
    End Sub

    Private Sub AbrirAltaConContrato()
        If Not Sesion.PuedeAbrir("altaContrato") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: " & "altaContrato")
            Exit Sub
        End If
        Using frm As New altaContrato()
            TemaVisual.MostrarDialogo(frm, Me)
        End Using
    End Sub

    Private Sub AbrirConciliacionBancaria()
        Sesion.AbrirFormularioConPermiso("conciliacionBancaria", New conciliacionBancaria(), Me)
    End Sub

    Private Sub AbrirResumenMensual()
        Sesion.AbrirFormularioConPermiso("resumenMensual", New resumenMensual(), Me)
    End Sub

    ''' <summary>
    ''' Las cuentas para pagos. Queda a la vista, como los demás movimientos de
    ''' caja, antes de Salir.
    ''' </summary>
    Private Sub AgregarMenuDeCuentas()
        Try
            Dim renglon As New ToolStripMenuItem("Cuentas para pagos") With {.Tag = "cuentasPago"}
            AddHandler renglon.Click, Sub(a, b) AbrirCuentasParaPagos()
            Dim pos As Integer = FileMenu.DropDownItems.IndexOf(ExitToolStripMenuItem)
            If pos < 0 Then
                FileMenu.DropDownItems.Add(renglon)
            Else
                FileMenu.DropDownItems.Insert(pos, renglon)
            End If
        Catch
        End Try
    End Sub

    Private Sub AgregarMenuMoverPago()
        Try
            Dim renglon As New ToolStripMenuItem("Mover un pago al cliente correcto") With {.Tag = "moverPago"}
            AddHandler renglon.Click, Sub(a, b) AbrirMoverPago()
            Dim pos As Integer = FileMenu.DropDownItems.IndexOf(ExitToolStripMenuItem)
            If pos < 0 Then
                FileMenu.DropDownItems.Add(renglon)
            Else
                FileMenu.DropDownItems.Insert(pos, renglon)
            End If
        Catch
        End Try
    End Sub

    Private Sub AbrirMoverPago()
        If Not Sesion.PuedeAbrir("moverPago") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: " & "moverPago")
            Exit Sub
        End If
        Using frm As New MoverPago()
            TemaVisual.MostrarDialogo(frm, Me)
        End Using
    End Sub

    Private Sub AbrirCuentasParaPagos()
        If Not Sesion.PuedeAbrir("cuentasPago") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: " & "cuentasPago")
            Exit Sub
        End If
        Using frm As New cuentasPago()
            TemaVisual.MostrarDialogo(frm, Me)
        End Using
    End Sub

    Private Sub AbrirDatosDeLaEmpresa()
        If Not Sesion.PuedeAbrir("empresaConfig") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: " & "empresaConfig")
            Exit Sub
        End If
        Using frm As New empresaConfig()
            TemaVisual.MostrarDialogo(frm, Me)
        End Using
    End Sub

    Private Sub TiposReporteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TiposReporteToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("tiposReporte", New tiposReporte(), Me)
    End Sub

    Private Sub MapaRedToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MapaRedToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("mapaRed", New mapaRed(), Me)
    End Sub

    Private Sub EquiposRedToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EquiposRedToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("equipos", New equipos(), Me)
    End Sub

    Private Sub VelocidadesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles VelocidadesToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("mikrotikVelocidades", New mikrotikVelocidades(), Me)
    End Sub

    Private Sub CorteMensualToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CorteMensualToolStripMenuItem.Click
        If Not Sesion.PuedeAbrir("corteMensual") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: " & "corteMensual")
            Exit Sub
        End If
        Using frm As New corteMensual()
            TemaVisual.MostrarDialogo(frm, Me)
        End Using
    End Sub

    Private Sub ProrrogasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ProrrogasToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("prorrogaPago", New prorrogaPago(), Me)
    End Sub


    Private Sub ReportePagosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReportePagosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repPagMes", New repPagMes(), Me)
    End Sub

    Private Sub ConsultaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConsultaToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("ConsultaInventario", New ConsultaInventario(), Me)
    End Sub

    Private Sub ToolStripButton3_Click_1(sender As Object, e As EventArgs) Handles ToolStripButton3.Click
        Sesion.AbrirFormularioConPermiso("ConsultaInventario", New ConsultaInventario(), Me)
    End Sub

    Private Sub MDIParent1_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Closing the main window ends the whole application, including any other open top-level
        ' forms.
        Application.Exit()
    End Sub

    Private Sub MantenimientoBDToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MantenimientoBDToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("mantenimientoBD", New mantenimientoBD(), Me)
    End Sub

    Private Sub ReportePagosConsolidadosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReportePagosConsolidadosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("reportePagosConsolidado", New reportePagosConsolidado(), Me)
    End Sub


    Private Sub ReporteClientesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteClientesToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repCli", New repCli(), Me)
    End Sub

    Private Sub ReporteDiagnosticosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteDiagnosticosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repDiagnosticos", New repDiagnosticos(), Me)
    End Sub


    Private Sub ReporteEquiposToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReporteEquiposToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("repEquipos", New repEquipos(), Me)
    End Sub


    Private Sub ClientesAltaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClientesAltaToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("altaClientes", New altaClientes(), Me)
    End Sub

    Private Sub ClientesModificaciónToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClientesModificaciónToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("modClientes", New modClientes(), Me)
        ' Cleared only after the call returns, so anything reading it during that call still sees
        ' the earlier value.
        variables.idcliente = ""
    End Sub

    Private Sub GestionPermisosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GestionPermisosToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("permisos", New permisos(), Me)
    End Sub


    Private Sub AltaUsuariosToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles AltaUsuariosToolStripMenuItem1.Click
        Sesion.AbrirFormularioConPermiso("altaUsuarios", New altaUsuarios(), Me)
    End Sub

    Private Sub AltaRutasComunidadesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AltaRutasComunidadesToolStripMenuItem.Click
        ' Las rutas por comunidad se retiraron: los sectores ahora salen del
        ' inventario de equipos, en Red › Equipos.
        MessageBox.Show(Me,
            "Las rutas de comunidad se retiraron: los sectores ahora salen del inventario de equipos, que es el que la revisión de la mañana mantiene al día." & Environment.NewLine & Environment.NewLine &
            "Se abre Red › Equipos de la red, que es donde se dan de alta y se corrigen.",
            "Rutas de comunidades",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
        ' After the notice, the equipment inventory opens under its own "equipos" permission.
        Sesion.AbrirFormularioConPermiso("equipos", New equipos(), Me)
    End Sub


    Private Sub AltaComunidadesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AltaComunidadesToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("altaComunidades", New altaComunidades(), Me)
    End Sub


    Private Sub PruebasConexiónToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PruebasConexiónToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("pruAnt", New pruAnt(), Me)
    End Sub

    Private Sub ReportePagosSimpleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReportePagosSimpleToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("reportePagosSimple", New reportePagosSimple(), Me)
    End Sub

    Private Sub MikrotikOperacionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MikrotikOperacionToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("mikrotikPanel", New mikrotikPanel(), Me)
    End Sub

    Private Sub MikrotikPendientesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MikrotikPendientesToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("mikrotikPendientes", New mikrotikPendientes(), Me)
    End Sub

    Private Sub ApiConfigToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ApiConfigToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("apiConfig", New apiConfig(), Me)
    End Sub

    Private Sub MikrotikDiagnosticoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MikrotikDiagnosticoToolStripMenuItem.Click
        Sesion.AbrirFormularioConPermiso("mikrotikDiagnostico", New mikrotikDiagnostico(), Me)
    End Sub

    Private Sub MikrotikConfiguracionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MikrotikConfiguracionToolStripMenuItem.Click
        If Not Sesion.PuedeAbrir("mikrotikConfig") Then
            MessageBox.Show(Me, "No tienes permisos para acceder a: " & "mikrotikConfig")
            Exit Sub
        End If
        Using frm As New mikrotikConfig()
            TemaVisual.MostrarDialogo(frm, Me)
        End Using
    End Sub

End Class
