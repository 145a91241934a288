' Registers a new internet customer in three stages: it validates the form, inserts the customer
' row with estatus 2 (pending), and then either provisions the customer on the router or opens an
' installation report. Load builds the "Servicio y equipo" column at runtime, then fills the
' community, type, plan and brand combos. The fields for plan, brand, model, IP, MAC and router
' option only exist after that step, so every other method depends on Load having run first. Price
' and speed are taken from the DataRowView of the selected plan. A successful router provisioning
' is the only path that sets estatus to 1.
Imports System.Text
Imports MySql.Data.MySqlClient

Public Class altaClientes
    ''' <summary>
    ''' These controls are created in code by ConstruirColumnaServicio, not by the designer, so they
    ''' stay Nothing until the form's Load handler has run.
    ''' </summary>
    Private cboPlan As ComboBox
    Private lblDetallePlan As Label
    Private cboMarca As ComboBox
    Private cboModelo As ComboBox
    Private txtIp As TextBox
    Private txtMac As TextBox
    Private chkRouter As CheckBox
    Private lblAvisoRouter As Label

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        ' The session check runs before any validation, so a read-only user is stopped even when
        ' the form is filled in correctly.
        If Sesion.BloqueadoPorSoloConsulta(Me, "dar de alta clientes") Then Return
        alta()
    End Sub

    Private Sub alta()
        ' Each check shows a warning and returns before the confirmation dialog, so nothing is
        ' written to the database until every field passes.
        If String.IsNullOrWhiteSpace(TextBox1.Text) Then
            MessageBox.Show(Me, "Captura el nombre del cliente.", "Alta de clientes", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim plan As PlanServicio = PlanSeleccionado()
        If plan Is Nothing Then
            MessageBox.Show(Me, "Elige el paquete de internet que contrató: de ahí salen su costo mensual y su velocidad.", "Alta de clientes", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim ip As String = txtIp.Text.Trim()
        ' NormalizarMac returns an empty string for input it cannot normalize, so the next check
        ' compares it against the raw text. A blank box is allowed, but text that normalizes to
        ' empty is rejected.
        Dim mac As String = MikrotikServicio.NormalizarMac(txtMac.Text)

        If txtMac.Text.Trim() <> "" AndAlso mac = "" Then
            MessageBox.Show(Me, $"'{txtMac.Text.Trim()}' no es una MAC válida. Usa el formato AA:BB:CC:DD:EE:FF.", "Alta de clientes", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The IP is optional. It is validated only when the user typed one.
        If ip <> "" AndAlso Not MikrotikServicio.EsIPValida(ip) Then
            MessageBox.Show(Me, $"'{ip}' no es una dirección IP válida.", "Alta de clientes", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The checkbox is already disabled without IP and MAC, but this repeats the condition so
        ' the router path also requires both values here.
        Dim darDeAltaEnRouter As Boolean = chkRouter.Checked AndAlso ip <> "" AndAlso mac <> ""

        ' The community name shown to the user comes from the combo's display text, while the
        ' insert below stores its id from SelectedValue.
        Dim comunidad As String = ComboBox1.Text.Trim()
        Dim confirmacion As New StringBuilder()
        confirmacion.AppendLine($"Cliente: {TextBox1.Text.Trim()}")
        confirmacion.AppendLine($"Comunidad: {comunidad}")
        confirmacion.AppendLine($"Paquete: {plan.Nombre} — {plan.Tarifa:C2} al mes")
        confirmacion.AppendLine($"Velocidad: {plan.Bajada} de bajada / {plan.Subida} de subida")
        If darDeAltaEnRouter Then
            confirmacion.AppendLine()
            confirmacion.AppendLine($"Además se dará de alta en el router {MikrotikConfiguracion.Host}:")
            confirmacion.AppendLine($"  Lease fijo {ip} para la MAC {mac}")
        Else
            confirmacion.AppendLine()
            confirmacion.AppendLine("Queda como PENDIENTE DE INSTALACIÓN, con su reporte abierto.")
            confirmacion.AppendLine("No se le genera cargo ni entra al corte hasta que se instale.")
        End If

        ' Answering No returns before any write, so cancelling leaves no trace in the database or
        ' on the router.
        If MessageBox.Show(Me, confirmacion.ToString() & vbCrLf & "¿Seguro que deseas ingresar el registro?", "Alta de clientes", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Return

        Dim clienteId As Integer
        ' The hotspot account is computed before the insert so the stored usuario_mk matches the
        ' account that DarDeAltaEnRouter later logs for the same MAC.
        Dim usuarioMk As String = CuentaDelRouter(mac)

        Try
            ' The same date fills both fecha_alta and ult_pago, so a new customer starts with
            ' their last payment date equal to their sign-up date.
            Dim fechaAlta As Date = DateTimePicker1.Value.Date
            Using cn As MySqlConnection = Datos.AbrirConexion()
                ' The value 2 is written as a literal in the values list, so every new customer is
                ' created as pending. The monthly amount and both speeds are copied from the plan
                ' at this moment. Blank IP, MAC and account are sent as Nothing rather than as
                ' empty strings.
                clienteId = NumeracionClientes.InsertarCliente(cn, Nothing,
                    "nombre, direccion, telefono, celular, id_comunidad, id_tiposcliente, email,
                     observaciones, fecha_alta, ult_pago, contrato, documentos, comprobante, estatus,
                     plan_id, cantidad, velocidad_subida, velocidad_bajada, ip, mac, usuario_mk",
                    "@nombre, @direccion, @telefono, @celular, @id_comunidad, @id_tiposcliente, @email,
                     @observaciones, @fecha_alta, @ult_pago, @contrato, @documentos, @comprobante, 2,
                     @plan, @cantidad, @subida, @bajada, @ip, @mac, @usuario_mk",
                    Datos.Parametros("@nombre", TextBox1.Text.Trim(),
                                     "@direccion", TextBox2.Text.Trim(),
                                     "@telefono", TextBox3.Text.Trim(),
                                     "@celular", TextBox4.Text.Trim(),
                                     "@id_comunidad", ComboBox1.SelectedValue,
                                     "@id_tiposcliente", ComboBox2.SelectedValue,
                                     "@email", TextBox6.Text.Trim(),
                                     "@observaciones", RichTextBox1.Text.Trim(),
                                     "@fecha_alta", fechaAlta,
                                     "@ult_pago", fechaAlta,
                                     "@contrato", If(CheckBox1.Checked, 1, 0),
                                     "@documentos", If(CheckBox2.Checked, 1, 0),
                                     "@comprobante", If(CheckBox3.Checked, 1, 0),
                                     "@plan", plan.Id,
                                     "@cantidad", plan.Tarifa,
                                     "@subida", plan.Subida,
                                     "@bajada", plan.Bajada,
                                     "@ip", If(ip = "", Nothing, ip),
                                     "@mac", If(mac = "", Nothing, mac),
                                     "@usuario_mk", If(usuarioMk = "", Nothing, usuarioMk)))

                ' Inventory is recorded whenever an IP was given, even without a MAC or router
                ' option. Marca and modelo arrive as 0 when nothing is selected. The inner Catch
                ' keeps an inventory failure from reaching the outer "Error al insertar" handler,
                ' because the customer row already exists.
                If ip <> "" Then
                    Try
                        CatalogoEquipos.GuardarEquipoDeCliente(cn, clienteId,
                                                               Convert.ToInt32(ComboBox1.SelectedValue),
                                                               TextBox1.Text.Trim(),
                                                               ip, mac, ValorEntero(cboMarca), ValorEntero(cboModelo))
                    Catch ex As Exception
                        ' El cliente ya está dado de alta; el inventario se captura aparte.
                        MessageBox.Show(Me, "El cliente quedó dado de alta, pero su equipo no se pudo registrar en el inventario: " & ex.Message & vbCrLf & vbCrLf &
                                        "Captúralo desde Red › Equipos de la red.",
                                        "Inventario de equipos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Try
                End If
            End Using

        Catch ex As Exception
            ' Any failure while connecting or inserting ends the method here. No router step and
            ' no pending report happen, and the form stays open with its data.
            MsgBox("Error al insertar: " & ex.Message)
            Return
        End Try

        ' Router provisioning runs only after the database connection is closed, so the customer
        ' id is committed before the router is touched.
        Dim altaEnElRouter As Boolean = False
        If darDeAltaEnRouter Then
            ' The router comment is the community plus the name. Trim removes the leading space
            ' when there is no community, so "" and "Juan" give "Juan".
            altaEnElRouter = Me.DarDeAltaEnRouter(clienteId,
                                               $"{comunidad} {TextBox1.Text.Trim()}".Trim(),
                                               ip, mac, plan)
        End If

        ' Only a confirmed router provisioning activates the customer. A refused or unreachable
        ' router falls into the pending report, and darDeAltaEnRouter tells that report an attempt
        ' was made.
        If altaEnElRouter Then
            ActivarCliente(clienteId)
        Else
            AbrirPendienteDeInstalacion(clienteId, TextBox1.Text.Trim(), comunidad, plan, ip, mac, darDeAltaEnRouter)
        End If

        ' The form closes in both branches, even when the activation or the report failed, because
        ' those failures were already reported in their own message boxes.
        Me.Close()
        Principal.MdiParent = MDIParent1
        Principal.Show()
    End Sub

    ' El cliente ya quedó configurado en el router: deja de estar en la bandeja de
    ' pendientes y entra a la facturación normal.
    Private Sub ActivarCliente(ByVal clienteId As Integer)
        ' If this update fails, the customer stays at estatus 2 and has no open report either,
        ' which is what the warning tells the user.
        Try
            Datos.Ejecutar("UPDATE cliente SET estatus = 1 WHERE id = @id",
                           Datos.Parametros("@id", clienteId))
        Catch ex As Exception
            MessageBox.Show(Me, "El cliente quedó dado de alta en el router, pero no se pudo marcar como activo en el sistema: " & ex.Message & vbCrLf & vbCrLf &
                            "Va a seguir apareciendo como pendiente de instalación hasta que se corrija.",
                            "Alta de clientes", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Paquete dado de alta sin equipo todavía (sin activar): se le queda un reporte
    ' abierto de tipo "Instalación" que lo deja en la bandeja de pendientes.
    Private Sub AbrirPendienteDeInstalacion(ByVal clienteId As Integer,
                                            ByVal nombre As String,
                                            ByVal comunidad As String,
                                            ByVal plan As PlanServicio,
                                            ByVal ip As String,
                                            ByVal mac As String,
                                            ByVal seIntentoElRouter As Boolean)
        ' The note uses the form's current date and contact fields, so it must be built before the
        ' form closes.
        Dim nota As New StringBuilder()
        nota.AppendLine($"Contrató el {DateTimePicker1.Value.Date:dd/MM/yyyy} el paquete {plan.Nombre} " &
                        $"({plan.Tarifa:C2} al mes, {plan.Bajada}/{plan.Subida}).")
        nota.AppendLine($"Domicilio: {TextBox2.Text.Trim()}")
        nota.AppendLine($"Teléfono: {TextBox3.Text.Trim()}  Celular: {TextBox4.Text.Trim()}")
        nota.AppendLine()
        ' The wording depends on whether the router refused an attempted provisioning or the
        ' equipment simply has not been installed yet.
        If seIntentoElRouter Then
            nota.AppendLine($"El equipo se capturó ({ip} / {mac}) pero el router no aceptó el alta.")
            nota.AppendLine("Falta dejarle el lease fijo, la cola con su velocidad y su cuenta.")
        Else
            nota.AppendLine("Falta instalarle el equipo. Al cerrar este reporte se le toman la IP y la MAC")
            nota.AppendLine("de los leases del router y se le deja configurado el servicio.")
        End If

        Dim folio As Integer
        Try
            Using cn As MySqlConnection = Datos.AbrirConexion()
                ' AbrirInstalacionPendiente returns the folio that the final message shows to the
                ' user.
                folio = ReporteTipos.AbrirInstalacionPendiente(cn, clienteId, nota.ToString().Trim())
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "El cliente quedó dado de alta como pendiente de instalación, pero no se pudo abrir su reporte: " & ex.Message & vbCrLf & vbCrLf &
                            "Ábrelo a mano desde la ficha del cliente para que no se pierda el pendiente.",
                            "Instalación pendiente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Returning here skips the success message, so the user sees only the warning to open
            ' the report by hand.
            Return
        End Try

        MessageBox.Show(Me, "Registro insertado correctamente." & vbCrLf & vbCrLf &
                        $"{nombre} queda como PENDIENTE DE INSTALACIÓN, con el reporte folio {folio} abierto." & vbCrLf & vbCrLf &
                        "No se le genera cargo ni entra al corte mientras esté así. Cuando el técnico instale, cierra ese reporte desde Reportes › Pendientes: ahí se eligen su IP y su MAC de los leases del router y el sistema le crea la cola y su cuenta.",
                        "Instalación pendiente", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ' Crea lease fijo + cola simple en el RouterOS del cliente recién capturado.
    Private Function DarDeAltaEnRouter(ByVal clienteId As Integer,
                                       ByVal comentario As String,
                                       ByVal ip As String,
                                       ByVal mac As String,
                                       ByVal plan As PlanServicio) As Boolean
        ' The wait cursor is restored in Finally, which also covers the early Return False when
        ' the connection fails.
        Cursor = Cursors.WaitCursor

        Dim resultado As ResultadoMikrotik
        Try
            ' Using disposes the service on every path, including the early return after a failed
            ' connection.
            Using mk As New MikrotikServicio()
                Dim resConexion As ResultadoMikrotik = mk.Conectar()
                If Not resConexion.Exito Then
                    MessageBox.Show(Me, "El cliente quedó guardado en el sistema, pero no se pudo entrar al router:" & vbCrLf & vbCrLf & resConexion.Mensaje,
                                    "Alta en el router", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
                ' The plan's upload and download speeds are passed as text exactly as stored in
                ' the plan row.
                resultado = mk.AltaCliente(comentario, ip, mac, plan.Subida, plan.Bajada, "", "")
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "El cliente quedó guardado en el sistema, pero el alta en el router falló: " & ex.Message,
                            "Alta en el router", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        Finally
            Cursor = Cursors.Default
        End Try

        ' The log entry is written for both accepted and refused provisionings. Any logging error
        ' is swallowed, so logging never changes the returned result. It is reached only when the
        ' connection succeeded and no exception was thrown.
        Try
            Using cn = Datos.AbrirConexion()
                MikrotikEsquema.Registrar(cn, clienteId, "ALTA",
                                          CuentaDelRouter(mac), comentario, resultado)
            End Using
        Catch
        End Try

        If resultado.Exito Then
            MessageBox.Show(Me, "Registro insertado correctamente." & vbCrLf & vbCrLf & resultado.Mensaje,
                            "Alta de clientes", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show(Me, "El cliente quedó guardado en el sistema, pero el router no aceptó el alta:" & vbCrLf & vbCrLf & resultado.Mensaje,
                            "Alta en el router", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        ' The returned value decides whether alta activates the customer or opens a pending
        ' report.
        Return resultado.Exito
    End Function

    ''' <summary>
    ''' Returns the MAC only in hotspot mode with MAC-named users. For example, if a MAC normalizes
    ''' to its colon form in that mode, that same string is returned. In any other mode, or when the
    ''' MAC is empty, it returns "", which alta stores as NULL.
    ''' </summary>
    Private Function CuentaDelRouter(ByVal macNormalizada As String) As String
        If macNormalizada = "" Then Return ""
        If MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot AndAlso
           MikrotikConfiguracion.UsuarioHotspotEsMac Then
            Return macNormalizada
        End If
        Return ""
    End Function

    Private Sub Formulario_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1
        Me.AutoScroll = True

        ' The router configuration must be loaded before the form is used, because the
        ' confirmation text and CuentaDelRouter read its host, mode and hotspot setting.
        MikrotikConfiguracion.Cargar(False)

        ' The column must exist before CargarPlanes runs, because that method binds data into
        ' cboPlan and cboMarca.
        ConstruirColumnaServicio()

        ' Only active communities are listed. A NULL estatus is treated as active through IFNULL.
        CargarCombo("SELECT id, descripcion FROM comunidad WHERE IFNULL(estatus, 1) = 1 ORDER BY descripcion", ComboBox1)
        CargarCombo("SELECT id, descripcion FROM tiposcliente", ComboBox2)
        CargarPlanes()
    End Sub

    ' La columna "Servicio y equipo" concentra todo lo que no tiene que ver con la
    ' cobranza: el paquete, el equipo y si se da de alta en el router. Se agrega a la
    ' derecha del formulario del Alta de clientes, así el resto de los campos no se mueve.
    Private Sub ConstruirColumnaServicio()
        ' The new column starts 12 px past the current client width, and the form grows by the 215
        ' px box plus a 12 px margin. For example, a width of 600 puts the column at 612 and makes
        ' the new width 839.
        Dim xColumna As Integer = ClientSize.Width + 12
        ClientSize = New Size(xColumna + 215 + 12, ClientSize.Height)

        Dim caja As New GroupBox() With {
            .Text = "Servicio y equipo",
            .Location = New Point(xColumna, 12),
            .Size = New Size(215, 470)
        }
        Me.Controls.Add(caja)

        caja.Controls.Add(New Label() With {
            .Text = "Paquete de internet:",
            .Location = New Point(14, 26),
            .Size = New Size(185, 18)
        })
        cboPlan = New ComboBox() With {
            .Location = New Point(14, 46),
            .Size = New Size(185, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' This handler also fires when CargarPlanes assigns the DataSource, so the detail label
        ' follows the first plan automatically.
        AddHandler cboPlan.SelectedIndexChanged, Sub() MostrarPlan()
        caja.Controls.Add(cboPlan)

        lblDetallePlan = New Label() With {
            .Location = New Point(14, 76),
            .Size = New Size(185, 40),
            .ForeColor = Color.DimGray
        }
        caja.Controls.Add(lblDetallePlan)

        caja.Controls.Add(New Label() With {
            .Text = "Marca del equipo:",
            .Location = New Point(14, 124),
            .Size = New Size(185, 18)
        })
        cboMarca = New ComboBox() With {
            .Location = New Point(14, 144),
            .Size = New Size(185, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' Changing the brand reloads the models with 0 as the current model, so any previous model
        ' choice is discarded.
        AddHandler cboMarca.SelectedIndexChanged, Sub() CargarModelos(0)
        caja.Controls.Add(cboMarca)

        caja.Controls.Add(New Label() With {
            .Text = "Modelo:",
            .Location = New Point(14, 176),
            .Size = New Size(185, 18)
        })
        cboModelo = New ComboBox() With {
            .Location = New Point(14, 196),
            .Size = New Size(185, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        caja.Controls.Add(cboModelo)

        caja.Controls.Add(New Label() With {
            .Text = "IP del cliente:",
            .Location = New Point(14, 228),
            .Size = New Size(185, 18)
        })
        txtIp = New TextBox() With {
            .Location = New Point(14, 248),
            .Size = New Size(140, 24)
        }
        AddHandler txtIp.TextChanged, Sub() ActualizarAltaEnRouter()
        caja.Controls.Add(txtIp)

        caja.Controls.Add(New Label() With {
            .Text = "MAC del equipo:",
            .Location = New Point(14, 280),
            .Size = New Size(185, 18)
        })
        txtMac = New TextBox() With {
            .Location = New Point(14, 300),
            .Size = New Size(185, 24)
        }
        AddHandler txtMac.TextChanged, Sub() ActualizarAltaEnRouter()
        caja.Controls.Add(txtMac)

        ' The checkbox starts disabled and unchecked. Only ActualizarAltaEnRouter enables it, once
        ' both IP and MAC have text.
        chkRouter = New CheckBox() With {
            .Text = "Darlo de alta en el router al guardar",
            .Location = New Point(14, 334),
            .Size = New Size(185, 38),
            .Checked = False,
            .Enabled = False
        }
        caja.Controls.Add(chkRouter)

        lblAvisoRouter = New Label() With {
            .Location = New Point(14, 370),
            .Size = New Size(185, 96),
            .ForeColor = Color.DimGray
        }
        caja.Controls.Add(lblAvisoRouter)

        ' This initial call sets the explanatory text before the user types anything.
        ActualizarAltaEnRouter()
    End Sub

    Private Sub ActualizarAltaEnRouter()
        ' The guard stops the method from touching the checkbox or label before
        ' ConstruirColumnaServicio has created them.
        If chkRouter Is Nothing OrElse lblAvisoRouter Is Nothing Then Return

        ' Only non-blank text is checked here. Format validation of the IP and MAC is left to alta
        ' when saving.
        Dim tieneRed As Boolean = txtIp.Text.Trim() <> "" AndAlso txtMac.Text.Trim() <> ""
        chkRouter.Enabled = tieneRed
        ' Clearing the IP or MAC unchecks the option, so a stale check cannot survive after the
        ' network data is removed.
        If Not tieneRed Then chkRouter.Checked = False

        If tieneRed Then
            lblAvisoRouter.Text =
                "Se le crea el lease fijo con su MAC, la cola con la velocidad del paquete " &
                "y su cuenta en el hotspot." & vbCrLf & vbCrLf &
                "La marca, el modelo y la MAC quedan en el inventario de equipos."
        Else
            lblAvisoRouter.Text =
                "Sin IP y MAC no hay nada que crear en el router todavía, y es lo normal al contratar." & vbCrLf & vbCrLf &
                "El cliente queda PENDIENTE DE INSTALACIÓN con su reporte abierto: no se le " &
                "cobra hasta que se instale."
        End If
    End Sub

    Private Sub CargarModelos(ByVal modeloActual As Integer)
        Try
            Dim idMarca As Integer = ValorEntero(cboMarca)
            ' With no brand selected, the model list is emptied and disabled. DataSource is
            ' cleared first because WinForms does not allow Items.Clear on a data-bound combo.
            If idMarca = 0 Then
                cboModelo.DataSource = Nothing
                cboModelo.Items.Clear()
                cboModelo.Enabled = False
                Return
            End If

            Using cn As MySqlConnection = Datos.AbrirConexion()
                ' modeloActual is passed to the catalog as well as preselected below, so the list
                ' can include that model.
                cboModelo.DataSource = CatalogoEquipos.ModelosParaCombo(cn, idMarca, modeloActual)
            End Using
            cboModelo.DisplayMember = "etiqueta"
            cboModelo.ValueMember = "id"
            cboModelo.Enabled = True
            ' Selecting 0 leaves no model chosen unless the catalog list contains an entry with id
            ' 0.
            cboModelo.SelectedValue = modeloActual
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los modelos: " & ex.Message,
                            "Alta de clientes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function ValorEntero(ByVal combo As ComboBox) As Integer
        ' A missing selection, DBNull or a non-integer value all give 0, which callers treat as
        ' "none".
        If combo.SelectedValue Is Nothing OrElse combo.SelectedValue Is DBNull.Value Then Return 0
        Dim valor As Integer
        If Integer.TryParse(Convert.ToString(combo.SelectedValue), valor) Then Return valor
        Return 0
    End Function

    ' Trae los paquetes de internet con su costo mensual y su velocidad, y las marcas
    ' de equipo del inventario.
    Private Sub CargarPlanes()
        Try
            Using cn As MySqlConnection = Datos.AbrirConexion()
                Try
                    ' Schema preparation errors are ignored, so a failure here does not stop the
                    ' plans and brands from loading.
                    MikrotikEsquema.Asegurar(cn, False)
                Catch
                End Try
                cboPlan.DataSource = CatalogoPlanes.ParaCombo(cn, False, 0)
                cboMarca.DataSource = CatalogoEquipos.MarcasParaCombo(cn, 0)
            End Using
            cboPlan.DisplayMember = "etiqueta"
            cboPlan.ValueMember = "id"
            ' The first plan is preselected, so alta sees a plan whenever at least one exists.
            If cboPlan.Items.Count > 0 Then cboPlan.SelectedIndex = 0
            cboMarca.DisplayMember = "nombre"
            cboMarca.ValueMember = "id"
            cboMarca.SelectedValue = 0
            ' The models are reloaded explicitly after the brand is reset, so the model combo is
            ' consistent even if no selection change event fired.
            CargarModelos(0)
            MostrarPlan()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los paquetes de internet: " & ex.Message & vbCrLf & vbCrLf &
                            "Revísalos en Archivo › Planes de servicio.", "Alta de clientes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarPlan()
        Dim plan As PlanServicio = PlanSeleccionado()
        If plan Is Nothing Then
            lblDetallePlan.Text = "Sin paquetes dados de alta. Captúralos en Archivo › Planes de servicio."
        Else
            lblDetallePlan.Text = $"Costo mensual: {plan.Tarifa:C2}" & vbCrLf &
                                  $"Velocidad: {plan.Bajada} bajada / {plan.Subida} subida"
        End If
    End Sub

    Private Function PlanSeleccionado() As PlanServicio
        ' Without a DataRowView (an empty or unbound combo), this returns Nothing. MostrarPlan and
        ' alta treat that as "no plans".
        Dim fila As DataRowView = TryCast(cboPlan.SelectedItem, DataRowView)
        If fila Is Nothing Then Return Nothing
        Return New PlanServicio() With {
            .Id = Convert.ToInt32(fila.Row("id")),
            .Nombre = Convert.ToString(fila.Row("nombre")),
            .Tarifa = Convert.ToDecimal(fila.Row("tarifa")),
            .Subida = Convert.ToString(fila.Row("velocidad_subida")),
            .Bajada = Convert.ToString(fila.Row("velocidad_bajada"))
        }
    End Function

    ' Carga los catálogos sin romper el form si la base tarda o devuelve error.
    Private Sub CargarCombo(query As String, combo As ComboBox)
        Try
            ' A failed query is caught below, so the form still opens with that combo empty.
            combo.DataSource = Datos.Consultar(query, Nothing)
            combo.DisplayMember = "descripcion"
            combo.ValueMember = "id"
            ' The first row is preselected, so SelectedValue already has an id if the user never
            ' opens the combo.
            If combo.Items.Count > 0 Then combo.SelectedIndex = 0
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar datos en " & combo.Name & ": " & ex.Message)
        End Try
    End Sub
End Class
