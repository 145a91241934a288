' A Windows Forms dialog that signs up a new subscriber. It builds its own controls in code and
' fills the community, customer type and package lists from MySQL when it loads. On save it
' validates the form, asks for confirmation, and writes the customer, fiscal data, contract and
' pending installation report inside one transaction. Only after the commit does it optionally
' record the installation payment and open the contract print preview, each with its own error
' message, so a failure there leaves the committed sign-up in place. The clienteNuevo field
' carries the new customer id from InsertarCliente to the payment, reference and printing steps.
Imports MySql.Data.MySqlClient

Public Class altaContrato

    ' Id del cliente recien dado de alta, para poder jalarle el cobro de la
    ' instalacion despues.
    Private clienteNuevo As Integer = 0

    ''' <summary>
    ''' The constructor only creates and places the controls; the catalog data and the default
    ''' installation cost are loaded later by the Load handler.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    ''' <summary>
    ''' Lays out the controls top to bottom with a running y coordinate. Most rows add 30 pixels and
    ''' section ends add 40, and Titulo returns the y below its heading, so a new row needs its own
    ''' y increment or later rows will overlap it.
    ''' </summary>
    Private Sub ConstruirInterfaz()
        Text = "Alta de cliente y contrato"
        ClientSize = New Size(940, 660)
        StartPosition = FormStartPosition.CenterParent
        AutoScroll = True

        Dim y As Integer = 14

        ' ======================== SUSCRIPTOR =========================
        y = Titulo("1. Datos del suscriptor", y)
        txtNombre = Campo("Nombre o razón social:", y, 420)
        y += 30
        txtDireccion = Campo("Domicilio:", y, 420)
        y += 30
        txtTelefono = Campo("Teléfono fijo:", y, 160)
        ' Shares the row with the landline field. CampoDerecha puts its label at x 400 and its box
        ' at x 490, to the right of the 160-pixel phone box, which ends at x 350.
        txtCelular = CampoDerecha("Móvil:", y, 160)
        y += 30
        txtCorreo = Campo("Correo:", y, 300)
        y += 30

        Etiqueta("Comunidad:", y)
        cboComunidad = Combo(190, y, 220)
        y += 30

        Etiqueta("Tipo de cliente:", y)
        cboTipoCliente = Combo(190, y, 220)
        y += 30

        ' El paquete manda: de el salen la cuota y las velocidades.
        Etiqueta("Paquete contratado:", y)
        cboPlan = Combo(190, y, 260)
        ' Every selection change refreshes the grey package summary label to the right of the
        ' combo.
        AddHandler cboPlan.SelectedIndexChanged, Sub() MostrarPlan()
        lblPlan = New Label() With {.Location = New Point(460, y + 3), .Size = New Size(300, 20),
                                    .ForeColor = Color.DimGray}
        Controls.Add(lblPlan)
        y += 40

        ' ======================== FISCALES ===========================
        y = Titulo("2. Datos fiscales (los que pide el contrato)", y)

        Etiqueta("Tipo de persona:", y)
        cboTipoPersona = Combo(190, y, 160)
        ' These are fixed items, not a catalog. AjustarRepresentante compares the selected text
        ' with "MORAL", and Guardar stores that text, so renaming these strings changes both
        ' behavior and saved data.
        cboTipoPersona.Items.AddRange(New Object() {"FISICA", "MORAL"})
        cboTipoPersona.SelectedIndex = 0
        AddHandler cboTipoPersona.SelectedIndexChanged, Sub() AjustarRepresentante()
        y += 30

        txtRfc = Campo("RFC:", y, 200)
        y += 30

        txtRepresentante = Campo("Representante legal:", y, 300)
        Controls.Add(New Label() With {.Text = "Sólo si es persona moral.",
                                       .Location = New Point(500, y + 3),
                                       .Size = New Size(200, 20),
                                       .ForeColor = Color.DimGray})
        y += 40

        ' ======================== CONTRATO ===========================
        y = Titulo("3. Términos del contrato", y)

        txtFolioCrt = Campo("Folio CRT:", y, 180)
        Etiqueta("Fecha de firma:", y, 500, 132)
        ' The picker is raised 3 pixels like the text boxes so it lines up with its label. On save
        ' its date, without the time, becomes the contract signing date and also the customer's
        ' fecha_alta and ult_pago.
        dtpFirma = New DateTimePicker() With {.Location = New Point(640, y - 3),
                                              .Size = New Size(140, 24),
                                              .Format = DateTimePickerFormat.Short}
        Controls.Add(dtpFirma)
        y += 30

        ' Read with Integer.TryParse on save, so blank or non-numeric text is silently saved as 0
        ' months.
        txtPlazo = Campo("Plazo forzoso (meses):", y, 80)
        Controls.Add(New Label() With {.Text = "0 = indefinido, sin penalidad.",
                                       .Location = New Point(280, y + 3),
                                       .Size = New Size(220, 20),
                                       .ForeColor = Color.DimGray})
        y += 30

        chkReconexion = New CheckBox() With {.Text = "Aplica tarifa por reconexión:",
                                             .Location = New Point(20, y),
                                             .Size = New Size(200, 22)}
        ' The lambda runs only when the box is toggled, so it can refer to txtReconexion even
        ' though that text box is created a few lines below.
        AddHandler chkReconexion.CheckedChanged, Sub() txtReconexion.Enabled = chkReconexion.Checked
        Controls.Add(chkReconexion)
        txtReconexion = New TextBox() With {.Location = New Point(230, y - 2),
                                            .Size = New Size(90, 24),
                                            .Text = "0", .Enabled = False}
        Controls.Add(txtReconexion)
        y += 30

        Etiqueta("Equipo entregado:", y)
        cboModalidad = Combo(190, y, 170)
        ' AjustarModalidad compares the selected text with "COMPRAVENTA" to enable the amount box,
        ' and Guardar saves the text itself as ModalidadEquipo.
        cboModalidad.Items.AddRange(New Object() {"COMODATO", "COMPRAVENTA"})
        cboModalidad.SelectedIndex = 0
        AddHandler cboModalidad.SelectedIndexChanged, Sub() AjustarModalidad()
        txtMontoEquipo = New TextBox() With {.Location = New Point(380, y - 3),
                                             .Size = New Size(100, 24),
                                             .Text = "0", .Enabled = False}
        Controls.Add(txtMontoEquipo)
        Controls.Add(New Label() With {.Text = "Importe si es compraventa.",
                                       .Location = New Point(490, y),
                                       .Size = New Size(220, 20),
                                       .ForeColor = Color.DimGray})
        y += 30

        Etiqueta("Método de pago:", y)
        cboMetodoPago = Combo(190, y, 220)
        ' The first payment method starts selected, and Guardar stores the item's text rather than
        ' its index.
        cboMetodoPago.Items.AddRange(Contratos.MetodosDePago())
        cboMetodoPago.SelectedIndex = 0
        y += 30

        ' El costo de instalacion sale de Datos de la empresa; aqui se replica
        ' y se puede ajustar para este contrato sin tocar el valor de fabrica.
        txtInstalacion = Campo("Costo de instalación:", y, 110)
        Controls.Add(New Label() With {.Text = "Sale de Datos de la empresa; se puede ajustar en este contrato.",
                                       .Location = New Point(310, y + 3),
                                       .Size = New Size(400, 20),
                                       .ForeColor = Color.DimGray})
        y += 40

        ' ======================= DOCUMENTOS ==========================
        y = Titulo("4. Documentos recibidos", y)
        chkContrato = Casilla("Contrato firmado", 20, y)
        chkIdentificacion = Casilla("Identificación", 220, y)
        chkComprobante = Casilla("Comprobante de domicilio", 400, y)
        y += 40

        ' ======================== AL GUARDAR =========================
        y = Titulo("5. Al guardar", y)
        ' This box and the payment box below start checked, unlike the three document boxes, which
        ' start cleared.
        chkImprimir = Casilla("Imprimir el contrato con los datos del cliente", 20, y, True)
        y += 26
        chkCobrar = Casilla("Registrar el cobro de la instalación", 20, y, True)
        y += 26
        Controls.Add(New Label() With {.Text = "Siempre: se le abre su reporte de instalación y queda como " &
                                               "PENDIENTE DE INSTALACIÓN. La IP y la MAC se capturan el día que se " &
                                               "instale, al cerrar ese reporte.",
                                       .Location = New Point(40, y),
                                       .Size = New Size(700, 34),
                                       .ForeColor = Color.DimGray})
        y += 44

        ' Avisar writes to this label, in green for success and in red for errors.
        lblEstado = New Label() With {.Location = New Point(20, y), .Size = New Size(700, 36)}
        Controls.Add(lblEstado)

        Dim btnGuardar = New Button() With {.Text = "Dar de alta",
                                            .Location = New Point(740, y),
                                            .Size = New Size(120, 34)}
        AddHandler btnGuardar.Click, Sub() Guardar()
        Controls.Add(btnGuardar)
        ' Pressing Enter anywhere on the form runs Guardar through this button.
        AcceptButton = btnGuardar
    End Sub

    ''' <summary>
    ''' Draws a bold heading at x 16 and returns the y for the first row under it, 28 pixels lower.
    ''' </summary>
    Private Function Titulo(texto As String, y As Integer) As Integer
        Controls.Add(New Label() With {.Text = texto,
                                       .Location = New Point(16, y),
                                       .Size = New Size(600, 22),
                                       .Font = New Font(Font, FontStyle.Bold)})
        Return y + 28
    End Function

    Private Sub Etiqueta(texto As String, y As Integer, Optional x As Integer = 20, Optional ancho As Integer = 170)
        Controls.Add(New Label() With {.Text = texto, .Location = New Point(x, y), .Size = New Size(ancho, 20)})
    End Sub

    ''' <summary>
    ''' Places the label at x 20 and the text box at x 190, 3 pixels higher so its text lines up
    ''' with the label. It returns the box so the caller can keep it in a field.
    ''' </summary>
    Private Function Campo(titulo As String, y As Integer, ancho As Integer) As TextBox
        Etiqueta(titulo, y)
        Dim t As New TextBox() With {.Location = New Point(190, y - 3), .Size = New Size(ancho, 24)}
        Controls.Add(t)
        Return t
    End Function

    Private Function CampoDerecha(titulo As String, y As Integer, ancho As Integer) As TextBox
        Etiqueta(titulo, y, 400, 82)
        Dim t As New TextBox() With {.Location = New Point(490, y - 3), .Size = New Size(ancho, 24)}
        Controls.Add(t)
        Return t
    End Function

    ''' <summary>
    ''' The DropDownList style stops free typing, so the selection is always an item from the bound
    ''' table or the fixed list.
    ''' </summary>
    Private Function Combo(x As Integer, y As Integer, ancho As Integer) As ComboBox
        Dim cb As New ComboBox() With {.Location = New Point(x, y - 3), .Size = New Size(ancho, 24),
                                       .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(cb)
        Return cb
    End Function

    ''' <summary>
    ''' The width grows with the text at 8 pixels per character, with 180 as the minimum.
    ''' "Identificación" has 14 characters, which gives 112, so it stays at 180. The 46-character
    ''' print option gets 368.
    ''' </summary>
    Private Function Casilla(texto As String, x As Integer, y As Integer, Optional marcada As Boolean = False) As CheckBox
        Dim chk As New CheckBox() With {.Text = texto, .Location = New Point(x, y),
                                        .Size = New Size(Math.Max(180, texto.Length * 8), 22),
                                        .Checked = marcada}
        Controls.Add(chk)
        Return chk
    End Function

    ''' <summary>
    ''' One connection serves all catalog reads and the company defaults, and Contratos.Asegurar and
    ''' ReporteTipos.Asegurar are called on it before any query. If anything fails, the message goes
    ''' to the status label and the dependent-field setup below is skipped.
    ''' </summary>
    Private Sub altaContrato_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Using conn As MySqlConnection = Datos.AbrirConexion()
                Contratos.Asegurar(conn)
                ReporteTipos.Asegurar(conn, False)

                ' Only communities whose estatus is 1 or NULL are listed, because IFNULL counts a
                ' missing status as 1.
                cboComunidad.DataSource = Datos.Consultar(conn,
                    "SELECT id, descripcion FROM comunidad WHERE IFNULL(estatus,1) = 1 ORDER BY descripcion", Nothing)
                cboComunidad.DisplayMember = "descripcion"
                cboComunidad.ValueMember = "id"

                cboTipoCliente.DataSource = Datos.Consultar(conn,
                    "SELECT id, descripcion FROM tiposcliente ORDER BY id", Nothing)
                cboTipoCliente.DisplayMember = "descripcion"
                cboTipoCliente.ValueMember = "id"

                ' The combo shows the etiqueta column, but PlanElegido reads nombre, tarifa and
                ' both speed columns from the same row, so the table from ParaCombo must carry all
                ' of them.
                cboPlan.DataSource = CatalogoPlanes.ParaCombo(conn, True, 0)
                cboPlan.DisplayMember = "etiqueta"
                cboPlan.ValueMember = "id"

                txtInstalacion.Text = DatosEmpresa.Obtener(conn).CostoInstalacion.ToString("0.##")
            End Using
            ' These run after the catalogs are bound so the representative box, the equipment
            ' amount and the package summary match the starting selections.
            AjustarRepresentante()
            AjustarModalidad()
            MostrarPlan()
        Catch ex As Exception
            Avisar("No se pudieron cargar los catálogos: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Enables the legal representative box only for MORAL and clears it otherwise, so switching
    ''' back to FISICA discards what was typed for a company.
    ''' </summary>
    Private Sub AjustarRepresentante()
        Dim moral As Boolean = (Convert.ToString(cboTipoPersona.SelectedItem) = "MORAL")
        txtRepresentante.Enabled = moral
        If Not moral Then txtRepresentante.Text = ""
    End Sub

    Private Sub AjustarModalidad()
        ' Outside COMPRAVENTA the equipment amount is disabled and reset to "0", so a loan of
        ' equipment is saved with a zero amount.
        Dim venta As Boolean = (Convert.ToString(cboModalidad.SelectedItem) = "COMPRAVENTA")
        txtMontoEquipo.Enabled = venta
        If Not venta Then txtMontoEquipo.Text = "0"
    End Sub

    Private Sub MostrarPlan()
        Dim plan As PlanServicio = PlanElegido()
        If plan Is Nothing Then
            lblPlan.Text = "Elige el paquete contratado."
        Else
            ' The tariff uses the current culture's currency with two decimals. For example, a
            ' tarifa of 399 with speeds "20M" and "5M" reads "$399.00 al mes — 20M de bajada / 5M
            ' de subida" in a culture that uses $.
            lblPlan.Text = String.Format("{0:C2} al mes — {1} de bajada / {2} de subida",
                                         plan.Tarifa, plan.Bajada, plan.Subida)
        End If
    End Sub

    ' El paquete elegido, o Nothing si es el item vacio (sin plan).
    Private Function PlanElegido() As PlanServicio
        ' When the combo is bound to a DataTable, SelectedItem is a DataRowView. TryCast returns
        ' Nothing when there is no selection, and a row whose id is 0 also counts as no package.
        Dim fila As DataRowView = TryCast(cboPlan.SelectedItem, DataRowView)
        If fila Is Nothing OrElse Convert.ToInt32(fila.Row("id")) = 0 Then Return Nothing
        ' Copies the row into a PlanServicio so the validation, the contract, the customer insert
        ' and the report text all use the same values.
        Return New PlanServicio() With {
            .Id = Convert.ToInt32(fila.Row("id")),
            .Nombre = Convert.ToString(fila.Row("nombre")),
            .Tarifa = Convert.ToDecimal(fila.Row("tarifa")),
            .Subida = Convert.ToString(fila.Row("velocidad_subida")),
            .Bajada = Convert.ToString(fila.Row("velocidad_bajada"))}
    End Function

    ''' <summary>
    ''' Returns the selected id, or 0 when nothing is selected, when the value is DBNull, or when it
    ''' does not parse as an integer. For example, an empty community list saves id_comunidad as 0.
    ''' </summary>
    Private Function ValorEntero(combo As ComboBox) As Integer
        If combo.SelectedValue Is Nothing OrElse combo.SelectedValue Is DBNull.Value Then Return 0
        Dim id As Integer
        If Integer.TryParse(Convert.ToString(combo.SelectedValue), id) Then Return id
        Return 0
    End Function

    Private Sub Guardar()
        ' This check comes before any validation or dialog, and a True result from
        ' Sesion.BloqueadoPorSoloConsulta ends the save without a status message from this form.
        If Sesion.BloqueadoPorSoloConsulta(Me, "dar de alta clientes") Then Exit Sub

        If txtNombre.Text.Trim() = "" Then
            Avisar("Captura el nombre o la razón social del suscriptor.", True)
            txtNombre.Focus()
            Exit Sub
        End If

        ' El paquete manda: de el salen la cuota y la velocidad que se le va a
        ' poner en el router al instalarlo.
        Dim plan As PlanServicio = PlanElegido()
        If plan Is Nothing Then
            Avisar("Elige el paquete contratado: de ahí sale la cuota que se le va a cobrar " &
                   "y la velocidad que se le pondrá en el router al instalarlo.", True)
            cboPlan.Focus()
            Exit Sub
        End If

        ' The parse follows the current culture. Blank text, "abc" and a negative value such as
        ' -50 are all rejected. A cost of 0 passes and later skips the payment step.
        Dim costoInstalacion As Decimal
        If Not Decimal.TryParse(txtInstalacion.Text.Trim(), costoInstalacion) OrElse
           costoInstalacion < 0 Then
            Avisar("El costo de instalación debe ser un número válido.", True)
            txtInstalacion.Focus()
            Exit Sub
        End If

        ' These three values are not validated, so a failed parse leaves 0; for example, a plazo
        ' of "doce" is saved as 0 months. The reconnection amount is parsed even when its checkbox
        ' is off, and the flag is saved separately as AplicaReconexion.
        Dim plazo As Integer
        Integer.TryParse(txtPlazo.Text.Trim(), plazo)
        Dim reconexion As Decimal
        Decimal.TryParse(txtReconexion.Text.Trim(), reconexion)
        Dim montoEquipo As Decimal
        Decimal.TryParse(txtMontoEquipo.Text.Trim(), montoEquipo)

        ' Any answer other than Yes, including closing the box, stops the save before any database
        ' work.
        If MessageBox.Show(Me, String.Format("Se va a dar de alta a {0} con el paquete {1} ({2:C2} al mes).",
                                             txtNombre.Text.Trim(), plan.Nombre, plan.Tarifa) &
                           vbCrLf & vbCrLf &
                           "Queda como PENDIENTE DE INSTALACIÓN con su reporte abierto: todavía no se le cobra " &
                           "mensualidad. La IP y la MAC se capturan el día que se instale." &
                           vbCrLf & vbCrLf & "¿Continuar?",
                           "Alta de cliente", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If

        ' Built before the transaction so the same object can be saved and then passed to
        ' ImprimirContrato. ClienteId is set only after the customer row exists.
        Dim contrato As New Contrato() With {
            .FolioCrt = txtFolioCrt.Text,
            .FechaFirma = dtpFirma.Value.Date,
            .PlazoForzosoMeses = plazo,
            .AplicaReconexion = chkReconexion.Checked,
            .TarifaReconexion = reconexion,
            .ModalidadEquipo = Convert.ToString(cboModalidad.SelectedItem),
            .MontoEquipo = montoEquipo,
            .MetodoPago = Convert.ToString(cboMetodoPago.SelectedItem),
            .CostoInstalacion = costoInstalacion,
            .PlanId = plan.Id,
            .Tarifa = plan.Tarifa}

        Try
            Using conn As MySqlConnection = Datos.AbrirConexion()
                Dim reporte As Integer = 0
                Using tx As MySqlTransaction = conn.BeginTransaction()
                    Try
                        ' The customer insert, the fiscal data, the contract and the report are
                        ' written on the same connection inside one transaction, and committed
                        ' together once all of them have succeeded.
                        clienteNuevo = InsertarCliente(conn, tx, plan)
                        contrato.ClienteId = clienteNuevo

                        Contratos.GuardarDatosFiscales(conn, clienteNuevo,
                                                       Convert.ToString(cboTipoPersona.SelectedItem),
                                                       txtRfc.Text, txtRepresentante.Text)
                        Contratos.Guardar(conn, contrato)
                        reporte = ReporteTipos.AbrirInstalacionPendiente(conn, clienteNuevo,
                                                                         DetalleDelReporte(plan))
                        tx.Commit()
                    Catch
                        ' The rollback is followed by a rethrow, so the outer handler shows the
                        ' error and the form stays open with its data for another try, because
                        ' DialogResult and Close are never reached.
                        tx.Rollback()
                        Throw
                    End Try
                End Using
                ' This runs after the commit, and RegistrarCobro catches its own errors, so a
                ' failed or cancelled payment does not undo the sign-up. A cost of 0 skips it
                ' entirely.
                If chkCobrar.Checked AndAlso costoInstalacion > 0 Then
                    RegistrarCobro(conn, costoInstalacion)
                End If

                ' For example, customer 125 with report 40 and a 500 installation cost gives "Alta
                ' hecha: cliente 125, reporte de instalación 40. Cobro de instalación registrado:
                ' $500.00."
                Avisar(String.Format("Alta hecha: cliente {0}, reporte de instalación {1}.",
                                     clienteNuevo, reporte) &
                       If(chkCobrar.Checked AndAlso costoInstalacion > 0,
                          String.Format(" Cobro de instalación registrado: {0:C2}.", costoInstalacion), ""), False)
            End Using

            ' Printing runs after the connection is closed. ImprimirContrato reports its own
            ' errors, so a printing problem still leads to the confirmation message and closes the
            ' form.
            If chkImprimir.Checked Then ImprimirContrato(contrato)

            MessageBox.Show(Me, String.Format("{0} quedó dado de alta como pendiente de instalación.",
                                              txtNombre.Text.Trim()) & vbCrLf & vbCrLf &
                            "Cuando se instale, ciérralo desde el reporte o desde la lista de clientes: " &
                            "ahí se le capturan la IP y la MAC de los leases del router y pasa a cliente activo.",
                            "Alta de cliente", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' When the form was opened with ShowDialog, the OK result lets the caller tell a
            ' completed sign-up from a cancelled one.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            Avisar("No se pudo dar de alta: " & ex.Message, True)
        End Try
    End Sub

    Private Function InsertarCliente(conn As MySqlConnection, tx As MySqlTransaction,
                                     plan As PlanServicio) As Integer
        Return NumeracionClientes.InsertarCliente(conn, tx,
            "nombre, direccion, telefono, celular, email, id_comunidad, id_tiposcliente,
             contrato, documentos, comprobante, fecha_alta, ult_pago, estatus,
             cantidad, plan_id, velocidad_subida, velocidad_bajada",
            "@nombre, @direccion, @telefono, @celular, @email, @comunidad, @tipo,
             @contrato, @documentos, @comprobante, @alta, @alta, 2,
             @cantidad, @plan, @subida, @bajada",
            Datos.Parametros(
                "@nombre", txtNombre.Text.Trim(), "@direccion", txtDireccion.Text.Trim(),
                "@telefono", txtTelefono.Text.Trim(), "@celular", txtCelular.Text.Trim(),
                "@email", txtCorreo.Text.Trim(), "@comunidad", ValorEntero(cboComunidad), "@tipo", ValorEntero(cboTipoCliente),
                "@contrato", If(chkContrato.Checked, 1, 0),
                "@documentos", If(chkIdentificacion.Checked, 1, 0),
                "@comprobante", If(chkComprobante.Checked, 1, 0),
                "@alta", dtpFirma.Value.Date, "@cantidad", plan.Tarifa,
                "@plan", plan.Id, "@subida", plan.Subida, "@bajada", plan.Bajada))
    End Function

    ' El detalle que le queda a la instalacion con lo que ya se tiene capturado.
    Private Function DetalleDelReporte(plan As PlanServicio) As String
        ' The address, mobile and CRT folio lines are added only when they are not blank. The
        ' final Trim removes the line break left by the last AppendLine, so with none of them
        ' filled the text is just the two fixed lines.
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("Instalación pendiente: cliente recién contratado.")
        sb.AppendLine(String.Format("Paquete: {0} — {1:C2} al mes ({2}/{3})",
                                    plan.Nombre, plan.Tarifa, plan.Bajada, plan.Subida))
        If txtDireccion.Text.Trim() <> "" Then sb.AppendLine(String.Format("Domicilio: {0}", txtDireccion.Text.Trim()))
        If txtCelular.Text.Trim() <> "" Then sb.AppendLine(String.Format("Celular: {0}", txtCelular.Text.Trim()))
        If txtFolioCrt.Text.Trim() <> "" Then sb.AppendLine(String.Format("Folio CRT: {0}", txtFolioCrt.Text.Trim()))
        Return sb.ToString().Trim()
    End Function

    ' La forma en que se paga, la misma pregunta que en un cobro normal: en
    ' efectivo o transferencia.
    Private Function PreguntarFormaDePago() As Integer
        Try
            ' Lists only payment forms whose upper-cased description contains EFECTIVO, TRANSFER,
            ' DEPOSITO or OXXO. If none match, 0 is returned without opening the dialog.
            Dim formas As DataTable = Datos.Consultar(
                "SELECT id, descripcion FROM formapagos
                  WHERE UPPER(descripcion) LIKE '%EFECTIVO%'
                     OR UPPER(descripcion) LIKE '%TRANSFER%'
                     OR UPPER(descripcion) LIKE '%DEPOSITO%'
                     OR UPPER(descripcion) LIKE '%OXXO%'
                  ORDER BY descripcion", Nothing)
            If formas.Rows.Count = 0 Then Return 0

            ' A throwaway modal dialog that Using disposes once the choice has been read. Only the
            ' Continuar button sets OK, so closing the window returns 0.
            Using dlg As New Form() With {.Text = "Cobro de la instalacion", .StartPosition = FormStartPosition.CenterParent,
                                           .FormBorderStyle = FormBorderStyle.FixedDialog,
                                           .MinimizeBox = False, .MaximizeBox = False,
                                           .ClientSize = New Size(420, 150)}
                dlg.Controls.Add(New Label() With {.Text = "Con que pago la instalacion:",
                                                   .Location = New Point(16, 18), .Size = New Size(260, 20)})
                Dim cbo As New ComboBox() With {.Location = New Point(16, 44), .Size = New Size(388, 24),
                                                .DropDownStyle = ComboBoxStyle.DropDownList,
                                                .DisplayMember = "descripcion", .ValueMember = "id",
                                                .DataSource = formas}
                dlg.Controls.Add(cbo)
                dlg.Controls.Add(New Label() With {
                    .Text = "Si no fue en efectivo se te va a pedir el comprobante, igual que en un cobro.",
                    .Location = New Point(16, 76), .Size = New Size(388, 32), .ForeColor = Color.DimGray})
                Dim btn As New Button() With {.Text = "Continuar", .Location = New Point(304, 110),
                                              .Size = New Size(100, 28), .DialogResult = DialogResult.OK}
                dlg.Controls.Add(btn)
                dlg.AcceptButton = btn
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return 0
                ' Because ValueMember is set to "id", SelectedValue is the formapagos id of the
                ' chosen row.
                Return Convert.ToInt32(cbo.SelectedValue)
            End Using
        Catch
            ' Any error, such as a failed query, also returns 0 rather than stopping the payment.
            Return 0
        End Try
    End Function

    ' El ingreso por la instalacion. Va como ingreso normal y se le puede
    ' adjuntar su referencia con comprobante.
    Private Sub RegistrarCobro(conn As MySqlConnection, importe As Decimal)
        Try
            ' ReferenciaPago.RequiereReferencia decides from the payment form whether the
            ' reference dialog opens. If the user cancels that dialog, referencia stays Nothing
            ' and the income is still recorded without a reference.
            Dim formaPago As Integer = PreguntarFormaDePago()
            Dim referencia As ReferenciaDePago = Nothing
            If ReferenciaPago.RequiereReferencia(formaPago) Then
                Using dlg As New referenciaPagoDialogo(clienteNuevo, txtNombre.Text.Trim(),
                                                      ReferenciaPago.DescripcionForma(formaPago),
                                                      importe, formaPago)
                    If dlg.ShowDialog(Me) = DialogResult.OK Then referencia = dlg.Referencia
                End Using
            End If

            ' Finds the income concept by its trimmed, upper-cased description, and returns 0 when
            ' it does not exist.
            Dim conceptoIngreso As Integer = Datos.EscalarEntero(conn,
                "SELECT id FROM gastos_concepto WHERE UPPER(TRIM(descripcion)) = 'INGRESO CONTRATO' LIMIT 1", Nothing, 0)

            ' Records the customer's contact data as typed, the community's display text rather
            ' than its id, the fixed description PAGO INSTALACION, and the current date and time
            ' rather than the signing date. CObj makes the If operator return Object, so a missing
            ' concept is sent as Nothing; without it the Integer branch would turn Nothing into 0.
            Datos.Ejecutar(conn,
                "INSERT INTO entradassalidas
                    (cliente_id, nombre, direccion, telefono, celular, comunidad, descripcion,
                     cantidad, fecha, concepto_id)
                 VALUES (@cliente, @nombre, @direccion, @telefono, @celular, @comunidad,
                         'PAGO INSTALACION', @cantidad, @fecha, @concepto)",
                Datos.Parametros(
                    "@cliente", clienteNuevo, "@nombre", txtNombre.Text.Trim(),
                    "@direccion", txtDireccion.Text.Trim(), "@telefono", txtTelefono.Text.Trim(),
                    "@celular", txtCelular.Text.Trim(), "@comunidad", cboComunidad.Text,
                    "@cantidad", importe, "@fecha", DateTime.Now,
                    "@concepto", If(conceptoIngreso > 0, CObj(conceptoIngreso), Nothing)))

            ' La referencia va ligada al movimiento recien insertado, con su
            ' comprobante subido.
            If Not referencia Is Nothing Then
                ' In MySQL, LAST_INSERT_ID is kept per connection, so reading it on the same conn
                ' right after the insert returns this movement's id, and the reference is linked
                ' to that id.
                Dim idMov As Integer = Datos.EscalarEntero(conn, "SELECT LAST_INSERT_ID()", Nothing, 0)
                Dim idRef As Integer = ReferenciaPago.Guardar(conn, Nothing, 0, clienteNuevo,
                                                              formaPago, referencia, idMov)
                ' The receipt file is uploaded only when the reference was saved with a positive
                ' id and has a file path.
                If idRef > 0 AndAlso referencia.RutaComprobante <> "" Then
                    ComprobantePago.Subir(idRef, referencia.RutaComprobante)
                End If
            End If
        Catch ex As Exception
            ' The sign-up is already committed at this point, so the warning tells the user to
            ' enter the payment by hand instead of repeating the sign-up.
            MessageBox.Show(Me, "El cliente quedó dado de alta, pero el cobro de la instalación no se registró: " &
                            ex.Message & vbCrLf & vbCrLf & "Captúralo desde Agregar Ingresos/Egresos.",
                            "Cobro de instalación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a print preview for the new customer and the contract just saved. Using disposes the
    ''' printer object even if the preview throws, and any error becomes a warning instead of
    ''' reaching the handler in Guardar.
    ''' </summary>
    Private Sub ImprimirContrato(contrato As Contrato)
        Try
            Using impresor As New ImpresionContrato(clienteNuevo, contrato)
                impresor.MostrarVistaPrevia(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "El cliente quedó dado de alta, pero el contrato no se pudo imprimir: " & ex.Message &
                            vbCrLf & vbCrLf & "Puedes imprimirlo después desde su ficha.",
                            "Contrato", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.Text = texto
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
    End Sub

End Class
