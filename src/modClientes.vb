' Shows one customer record from the cliente table as a card that opens read-only, lets a user
' with permission unlock it for editing, and saves the edits with a single UPDATE. Load builds the
' mode bar and the right-hand "Administración" group at runtime, fills the catalogs, then loads
' the record named in variables.idcliente or waits for an id typed into TextBox1. CargarCliente
' stores the current plan, fee, speeds, IP, MAC, status and start date in the *Original fields.
' Button1_Click compares against them to decide which confirmations, logs and router steps follow
' the save. The cargando flag stops the plan combo from overwriting the fee while combos are
' filled by code.
Imports MySql.Data.MySqlClient

Public Class modClientes
    ''' <summary>
    ''' Created read-only in ConstruirCampoCosto and left out of AplicarModoLectura. The fee
    ''' therefore changes only when a record is loaded or when a plan is picked, which writes that
    ''' plan's tariff here.
    ''' </summary>
    Private txtCosto As TextBox

    'Costo mensual tal como estaba en la base al cargar la ficha.
    Private costoOriginal As Decimal = 0D

    ''' <summary>
    ''' Changing cboMarca reloads cboModelo through CargarModelos(0). cboModelo is empty and
    ''' disabled whenever no brand is selected.
    ''' </summary>
    Private cboMarca, cboModelo As ComboBox
    Private txtMac As TextBox

    'Paquete de internet (plan_id)
    Private cboPlan As ComboBox
    Private lblVelocidadPlan As Label
    ''' <summary>
    ''' Zero means the customer had no package. Button1_Click compares the selected plan's Id with
    ''' this to set cambiaPlan.
    ''' </summary>
    Private planOriginal As Integer = 0
    ''' <summary>
    ''' Speeds stored on the record itself. They are shown when "no package" is selected, passed to
    ''' the plan-change dialog and logs, and used as the fallback when the new plan has no speeds.
    ''' </summary>
    Private subidaOriginal As String = "", bajadaOriginal As String = ""

    'True mientras se llenan los combos y la cuota, para que el calculador no reaccione
    Private cargando As Boolean = False

    'Corrección de la fecha de alta
    Private chkCorregirAlta As CheckBox
    ''' <summary>
    ''' Nothing when fecha_alta is null in the database. FechaAltaAGuardar then sends DBNull, so an
    ''' untouched empty date stays empty.
    ''' </summary>
    Private fechaAltaOriginal As Date? = Nothing

    'Datos de servicio actuales, antes de editar, para saber qué mover en el router
    'cuando se le cambie la IP o la MAC.
    Private ipOriginal As String = ""
    ''' <summary>
    ''' Holds 0 for a removed customer, 1 for active and 2 for pending installation. A null estatus
    ''' loads as 1. EstatusAGuardar and ConfirmoLaBaja both read it.
    ''' </summary>
    Private estatusOriginal As Integer = 1
    ''' <summary>
    ''' Kept in the form returned by MikrotikServicio.NormalizarMac, so the comparison in
    ''' Button1_Click is not triggered by a different way of typing the same MAC.
    ''' </summary>
    Private macOriginal As String = ""

    'Las fichas abren en modo de sólo lectura; el botón «Habilitar edición» permite capturar.
    Private modoLectura As Boolean = True
    ''' <summary>
    ''' btnEditar and btnCobrar are built in ConstruirBarraDeModo, and btnEquipos in
    ''' ConstruirCampoCosto.
    ''' </summary>
    Private btnEditar, btnCobrar, btnEquipos As Button
    Private lblOtrosEquipos, lblModo As Label

    ''' <summary>
    ''' AplicarModoLectura checks this for Nothing before enabling or disabling it.
    ''' </summary>
    Private btnBaul As Button
    Private btnMapa As Button

    Private ligaMapa As String = ""
    Private ReadOnly tipMapa As New ToolTip()

    ''' <summary>
    ''' The order matters. ConstruirBarraDeModo measures the client width before ConstruirCampoCosto
    ''' widens the form. CargarPlanes needs the cboPlan and cboMarca combos that ConstruirCampoCosto
    ''' creates. AplicarModoLectura must run last because it touches all of those runtime controls.
    ''' </summary>
    Private Sub Clientes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Shown with ShowDialog, the card stays a separate window. Otherwise it becomes a child of
        ' MDIParent1.
        If Not Me.Modal Then Me.MdiParent = MDIParent1
        AutoScroll = True
        ConstruirBarraDeModo()
        ConstruirCampoCosto()
        Try
            ' Only active communities are listed, and a null estatus counts as active.
            ' CargarCliente adds back an inactive community that the loaded customer still belongs
            ' to.
            ComboBox1.DataSource = Datos.Consultar("SELECT id, descripcion FROM comunidad WHERE IFNULL(estatus, 1) = 1 ORDER BY descripcion", Nothing)
            ComboBox1.DisplayMember = "descripcion"
            ComboBox1.ValueMember = "id"

            ComboBox2.DataSource = Datos.Consultar("SELECT id, descripcion FROM tiposcliente", Nothing)
            ComboBox2.DisplayMember = "descripcion"
            ComboBox2.ValueMember = "id"
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los catálogos: " & ex.Message, "Modificar cliente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Fills the plan and brand combos even before a customer is loaded, so a blank card still
        ' has its catalogs.
        CargarPlanes(0)

        ' With no id in the shared variable, the id box is unlocked. Pressing Enter or leaving the
        ' box loads the record through the TextBox1 handlers.
        If String.IsNullOrWhiteSpace(variables.idcliente) Then
            TextBox1.Enabled = True
            TextBox1.Focus()
        Else
            CargarCliente(variables.idcliente)
        End If
        AplicarModoLectura()
        ' Only a modal card is resized and centred. An MDI child keeps the position its parent
        ' gives it.
        If Me.Modal Then CentrarComoVentanaPropia()
    End Sub

    ''' <summary>
    ''' Centra la ficha en el área de trabajo de la pantalla y la acota para que no salga de ella.
    ''' </summary>
    Private Sub CentrarComoVentanaPropia()
        ' Leaves a 20-pixel margin on each side. For a 1366×728 working area and a 1400×800 form,
        ' the size becomes 1326×688 and the location (20, 20), because (1366−1326)\2 = 20 and
        ' (728−688)\2 = 20.
        Dim area = Screen.FromControl(Me).WorkingArea
        Me.Size = New Size(Math.Min(Me.Width, area.Width - 40), Math.Min(Me.Height, area.Height - 40))
        Me.Location = New Point(area.Left + (area.Width - Me.Width) \ 2, area.Top + (area.Height - Me.Height) \ 2)
    End Sub

    ''' <summary>
    ''' Construye los controles del modo de sólo lectura: el botón que abre la edición, el de cobro
    ''' y la etiqueta que indica el modo, en la parte superior de la ficha.
    ''' </summary>
    Private Sub ConstruirBarraDeModo()
        ' Positions depend on the client width at this moment, before ConstruirCampoCosto adds the
        ' administration group on the right.
        Dim bordeDerecho As Integer = Me.ClientSize.Width - 12

        Dim nPegadoABotones As Integer = TextBox1.Right + 16
        ' 466 is exactly the strip the three controls need: 180 for the label, 8 of gap, 120 for
        ' the cobro button, 8 of gap and 150 for the edit button.
        Dim anchoReservado As Integer = 466
        ' Anchors the strip to the right edge unless that would overlap the id box. With width 800
        ' and TextBox1.Right 200, the right edge is 788 and 788−466 = 322, which beats 216. The
        ' label takes 322–502, the cobro button 510–630 and the edit button 638–788.
        Dim xDer As Integer = Math.Max(nPegadoABotones, bordeDerecho - anchoReservado)

        ' Sits after the label (180), a gap (8), the cobro button (120) and another gap (8), so
        ' its right edge lands at bordeDerecho.
        btnEditar = New Button() With {.Text = "Habilitar edición", .Size = New Size(150, 30), .Location = New Point(xDer + 180 + 8 + 120 + 8, 8)}
        ' The lambda drops the sender and event arguments. HabilitarEdicion does its own
        ' permission check.
        AddHandler btnEditar.Click, Sub() HabilitarEdicion()
        Me.Controls.Add(btnEditar) : btnEditar.BringToFront()

        btnCobrar = New Button() With {.Text = "Ir a cobro…", .Size = New Size(120, 30), .Location = New Point(xDer + 180 + 8, 8)}
        AddHandler btnCobrar.Click, Sub() IrACobro()
        Me.Controls.Add(btnCobrar) : btnCobrar.BringToFront()

        lblModo = New Label() With {.Size = New Size(180, 20), .Location = New Point(xDer, 14), .TextAlign = ContentAlignment.MiddleRight, .ForeColor = Color.DimGray}
        Me.Controls.Add(lblModo) : lblModo.BringToFront()
    End Sub

    ''' <summary>
    ''' Sale de la ficha y abre el cobro con el cliente ya seleccionado.
    ''' </summary>
    Private Sub IrACobro()
        ' A customer must already be loaded. An empty box, text or a value of zero or less stops
        ' here with a message.
        Dim idCliente As Integer
        If Not Integer.TryParse(TextBox1.Text.Trim(), idCliente) OrElse idCliente <= 0 Then
            MessageBox.Show(Me, "Primero carga el cliente al que le vas a cobrar.", "Ir a cobro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        'con la edición habilitada, los cambios sin guardar se pierden: antes de salir hay que decirlo
        If Not modoLectura AndAlso
           MessageBox.Show(Me, "Esta ficha tiene la edición habilitada y hay cambios que no se han guardado." & vbCrLf & vbCrLf &
                           "Al pasar a cobro se cierra sin guardarlos. ¿Continuar?", "Ir a cobro",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            ' In edit mode, No, the default button, keeps the card open.
            Return
        End If

        ' Written to the same shared value that Clientes_Load reads to choose which record to
        ' open.
        variables.idcliente = idCliente.ToString()
        If Me.Modal Then
            ' OK tells the code that called ShowDialog that the card was left to go to payment.
            Me.DialogResult = DialogResult.OK
            Me.Close()
            ' The payment form is opened through Sesion's permission check with MDIParent1 as
            ' parent, after this card has closed.
            Sesion.AbrirFormularioConPermiso("pagoClientes", New pagoClientes(), MDIParent1)
        Else
            Me.Close()
            Sesion.AbrirFormularioConPermiso("pagoClientes", New pagoClientes(), MDIParent1)
        End If
    End Sub

    Private Sub HabilitarEdicion()
        ' The check runs before modoLectura changes, so a refused user keeps the read-only card.
        If Sesion.BloqueadoPorSoloConsulta(Me, "modificar clientes") Then Return
        modoLectura = False
        AplicarModoLectura()
        ' Puts the cursor on the name box, the first editable field.
        TextBox2.Focus()
    End Sub

    ''' <summary>
    ''' Reparte el estado de edición entre todos los controles: prendidos al capturar y apagados
    ''' mientras se está en modo de lectura.
    ''' </summary>
    Private Sub AplicarModoLectura()
        ' Every control below follows this one value. Text boxes go read-only with the Control
        ' background, and combos, checkboxes and buttons are disabled.
        Dim editable As Boolean = Not modoLectura
        Dim sombra As Color = If(editable, SystemColors.Window, SystemColors.Control)

        ' txtCosto is not in this list, so the fee box stays read-only in both modes.
        For Each caja As TextBox In {TextBox2, TextBox3, TextBox4, TextBox5, TextBox6, TextBox7, txtMac}
            caja.ReadOnly = modoLectura
            caja.BackColor = sombra
        Next
        RichTextBox1.ReadOnly = modoLectura
        RichTextBox1.BackColor = sombra

        ComboBox1.Enabled = editable
        ComboBox2.Enabled = editable
        cboPlan.Enabled = editable
        cboMarca.Enabled = editable
        ' The model combo only becomes editable when a brand has loaded its model list.
        ' CargarModelos clears DataSource when no brand is chosen.
        cboModelo.Enabled = editable AndAlso cboModelo.DataSource IsNot Nothing
        CheckBox1.Enabled = editable
        CheckBox2.Enabled = editable
        CheckBox3.Enabled = editable
        CheckBox4.Enabled = editable
        DateTimePicker2.Enabled = editable
        chkCorregirAlta.Enabled = editable
        ' The start-date picker also needs the correction checkbox ticked, the same rule the
        ' checkbox's CheckedChanged handler applies.
        DateTimePicker1.Enabled = editable AndAlso chkCorregirAlta.Checked
        Button1.Enabled = editable
        ' btnBaul is created in ConstruirCampoCosto, so Nothing would only happen before that
        ' runs.
        If btnBaul IsNot Nothing Then btnBaul.Enabled = editable

        ' The unlock button disappears once editing is on. Nothing in this form sets modoLectura
        ' back to True.
        btnEditar.Visible = modoLectura
        lblModo.Text = If(modoLectura, "Ficha en sólo lectura.", "Edición habilitada.")
        lblModo.ForeColor = If(modoLectura, Color.DimGray, Color.SeaGreen)
    End Sub

    ''' <summary>
    ''' Llena el combo de paquetes (activos más el que ya tenga el cliente) y el de marcas.
    ''' </summary>
    Private Sub CargarPlanes(planActual As Integer)
        ' Saves the caller's flag and restores it in Finally. When CargarCliente calls this with
        ' cargando already True, the flag stays True for the rest of the record load instead of
        ' being cleared here.
        Dim concargando As Boolean = cargando
        cargando = True
        Try
            Using cx = Datos.AbrirConexion()
                Try
                    ' Schema errors are swallowed so the plan and brand catalogs still load.
                    MikrotikEsquema.Asegurar(cx, False)
                Catch
                End Try
                ' The current plan id is passed so the customer's own plan can appear even when it
                ' is no longer active.
                cboPlan.DataSource = CatalogoPlanes.ParaCombo(cx, True, planActual)
                cboMarca.DataSource = CatalogoEquipos.MarcasParaCombo(cx, 0)
            End Using
            cboPlan.DisplayMember = "etiqueta"
            cboPlan.ValueMember = "id"
            ' Selects the customer's plan. cargando is still True at this point, so the index
            ' change only refreshes the speed label and does not touch txtCosto.
            cboPlan.SelectedValue = planActual
            cboMarca.DisplayMember = "nombre"
            cboMarca.ValueMember = "id"
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los paquetes de internet: " & ex.Message, "Modificar cliente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cargando = concargando
        End Try
        ' Runs after cargando is restored. It reads the final selection, including the "no
        ' package" case with Id 0.
        MostrarVelocidadDelPlan()
    End Sub

    ''' <summary>
    ''' Al cambiar el paquete se sugiere su cuota.
    ''' </summary>
    Private Sub cboPlan_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' The speed label always follows the selection, but the fee is replaced only when the user
        ' picks a plan. Loading a record therefore keeps the stored cantidad even if the catalog
        ' tariff has since changed.
        MostrarVelocidadDelPlan()
        If Not cargando Then
            Dim plan = PlanSeleccionado()
            ' Picking "no package" (Id 0) leaves the current fee. The "0.##" format drops trailing
            ' zeros: a tariff of 350.50 shows as 350.5 and 300 as 300.
            If plan IsNot Nothing AndAlso plan.Id <> 0 Then txtCosto.Text = plan.Tarifa.ToString("0.##")
        End If
    End Sub

    ''' <summary>
    ''' Muestra la velocidad del paquete elegido; «Sin paquete» conserva la que ya tenía capturada.
    ''' </summary>
    Private Sub MostrarVelocidadDelPlan()
        Dim plan = PlanSeleccionado()
        ' With no row selected or the Id 0 row, the label shows the record's own speeds, or says
        ' none are captured when both are empty.
        If plan Is Nothing OrElse plan.Id = 0 Then
            lblVelocidadPlan.Text = If(subidaOriginal = "" AndAlso bajadaOriginal = "",
                                       "Sin velocidad capturada.",
                                       $"Velocidad actual: {bajadaOriginal} bajada / {subidaOriginal} subida")
        Else
            lblVelocidadPlan.Text = $"Velocidad: {plan.Bajada} bajada / {plan.Subida} subida"
        End If
    End Sub

    ''' <summary>
    ''' Loads the models of the brand selected in cboMarca and selects modeloActual. Brand 0 leaves
    ''' an empty, disabled combo.
    ''' </summary>
    Private Sub CargarModelos(modeloActual As Integer)
        ' Uses the same save-and-restore of cargando as CargarPlanes, so a call during a record
        ' load does not end the loading state early.
        Dim concargando As Boolean = cargando
        cargando = True
        Try
            Dim idMarca As Integer = ValorEntero(cboMarca)
            If idMarca = 0 Then
                ' The binding is removed first because WinForms does not allow Items.Clear on a
                ' data-bound ComboBox.
                cboModelo.DataSource = Nothing
                cboModelo.Items.Clear()
                cboModelo.Enabled = False
            Else
                Using cx = Datos.AbrirConexion()
                    cboModelo.DataSource = CatalogoEquipos.ModelosParaCombo(cx, idMarca, modeloActual)
                End Using
                cboModelo.DisplayMember = "etiqueta"
                cboModelo.ValueMember = "id"
                ' Follows the current mode, matching the rule in AplicarModoLectura.
                cboModelo.Enabled = Not modoLectura
                cboModelo.SelectedValue = modeloActual
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los modelos: " & ex.Message, "Modificar cliente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cargando = concargando
        End Try
    End Sub

    ''' <summary>
    ''' Reads a combo's selected id as an integer. It gives 0 when nothing is selected, when the
    ''' value is DBNull, or when the text is not a number: "7" gives 7, DBNull gives 0.
    ''' </summary>
    Private Function ValorEntero(combo As ComboBox) As Integer
        If combo.SelectedValue Is Nothing OrElse combo.SelectedValue Is DBNull.Value Then Return 0
        Dim v As Integer
        Return If(Integer.TryParse(Convert.ToString(combo.SelectedValue), v), v, 0)
    End Function

    ''' <summary>
    ''' Llena el equipo que da el servicio con lo que hay en el inventario. La IP y la MAC sólo
    ''' entran a los cuadros si están vacías: no se pisa lo que ya está capturado en la ficha.
    ''' </summary>
    Private Sub CargarEquipo(idCliente As Integer)
        ' Errors are reported and the card stays as it was. CargarCliente's own Try is not reached
        ' because this Try catches first.
        Try
            Dim idMarca As Integer = 0, idModelo As Integer = 0
            Using cx = Datos.AbrirConexion()
                ' The current IP text is passed along with the customer id.
                Dim equipos = CatalogoEquipos.EquiposDeCliente(cx, idCliente, TextBox7.Text.Trim())
                'equipo que da el servicio: el que se anotó dando el servicio y, a falta de él, el primero que haya
                Dim principal = equipos.FirstOrDefault(Function(a) a.DaElServicio)
                ' Fallback when no item is marked as giving the service. An empty list leaves
                ' brand and model at 0.
                If principal Is Nothing Then principal = equipos.FirstOrDefault()
                If principal IsNot Nothing Then
                    idModelo = principal.ModeloId
                    ' When the equipment row has no brand id, the brand is looked up from the
                    ' model.
                    idMarca = If(principal.MarcaId > 0, principal.MarcaId, CatalogoEquipos.MarcaDelModelo(cx, idModelo))
                    ' Only empty boxes are filled, so a value from the record or the equipment
                    ' dialog is kept.
                    If TextBox7.Text.Trim() = "" Then TextBox7.Text = principal.Ip
                    If txtMac.Text.Trim() = "" Then txtMac.Text = principal.Mac
                End If
                ' Counts every piece of equipment, not just the one giving the service.
                MostrarOtrosEquipos(equipos.Count)
            End Using
            ' Setting the brand fires cboMarca's handler, which reloads models with 0. The next
            ' line reloads them again so the equipment's model ends up selected.
            cboMarca.SelectedValue = idMarca
            CargarModelos(idModelo)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo cargar el equipo del cliente: " & ex.Message, "Modificar cliente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Indica cuántos equipos tiene el cliente, para no olvidarse de los demás al editar.
    ''' </summary>
    Private Sub MostrarOtrosEquipos(cuantos As Integer)
        ' The label is created in ConstruirCampoCosto. Before that there is nothing to update.
        If lblOtrosEquipos Is Nothing Then Return
        Select Case cuantos
            Case 0 : lblOtrosEquipos.Text = "Sin equipos capturados."
            Case 1 : lblOtrosEquipos.Text = "Un solo equipo instalado."
            Case Else : lblOtrosEquipos.Text = $"{cuantos} equipos instalados."
        End Select
    End Sub

    ''' <summary>
    ''' Abre el diálogo de equipos del cliente. La IP y la MAC de servicio que resulten se
    ''' pasan de una vez a los cuadros de la ficha.
    ''' </summary>
    Private Sub btnEquipos_Click(sender As Object, e As EventArgs)
        Dim idCliente As Integer
        If Not Integer.TryParse(TextBox1.Text.Trim(), idCliente) OrElse idCliente <= 0 Then
            MessageBox.Show(Me, "Primero carga el cliente cuyos equipos quieres ver.", "Equipos del cliente", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim idComunidad As Integer = 0
        ' A community that cannot be parsed leaves idComunidad at 0, and the dialog still opens.
        Integer.TryParse(Convert.ToString(ComboBox1.SelectedValue), idComunidad)

        Using dlg As New EquiposCliente(idCliente, TextBox2.Text.Trim(), idComunidad, TextBox7.Text.Trim(), txtMac.Text.Trim())
            ' The dialog follows the card's mode, so a read-only card opens a read-only equipment
            ' list.
            dlg.SoloLectura = modoLectura
            dlg.ShowDialog(Me)
            ' An empty result from the dialog leaves the box as it was.
            If dlg.IpDeServicioResultante <> "" Then TextBox7.Text = dlg.IpDeServicioResultante
            If dlg.MacDeServicioResultante <> "" Then txtMac.Text = dlg.MacDeServicioResultante
        End Using
        ' Reloads the equipment so brand, model and the count reflect the dialog's changes. The IP
        ' and MAC just written are not blank, so CargarEquipo keeps them.
        CargarEquipo(idCliente)
    End Sub

    ''' <summary>
    ''' El plan elegido, con su tarifa y velocidad, o Nothing si no hay elemento seleccionado.
    ''' </summary>
    Private Function PlanSeleccionado() As PlanServicio
        ' Builds a PlanServicio from the selected row's id, nombre, tarifa and speed columns. It
        ' returns Nothing when there is no selection or the item is not a DataRowView.
        Dim fila = TryCast(cboPlan.SelectedItem, DataRowView)
        If fila Is Nothing Then Return Nothing
        Return New PlanServicio() With {
            .Id = Convert.ToInt32(fila.Row("id")),
            .Nombre = Convert.ToString(fila.Row("nombre")),
            .Tarifa = Convert.ToDecimal(fila.Row("tarifa")),
            .Subida = Convert.ToString(fila.Row("velocidad_subida")),
            .Bajada = Convert.ToString(fila.Row("velocidad_bajada"))}
    End Function

    ''' <summary>
    ''' Crea el GroupBox de cobro y configuración a la derecha del formulario existente
    ''' y ajusta el tamaño del Form automáticamente.
    ''' </summary>
    Private Sub ConstruirCampoCosto()
        ' 12 pixels to the right of the current content. For a client width of 700, the group
        ' starts at x 712 and the form grows to 712 + 215 + 12 = 939.
        Dim frmWidth As Integer = Me.ClientSize.Width + 12
        Me.ClientSize = New Size(frmWidth + 215 + 12, Me.ClientSize.Height)

        Dim grp As New GroupBox() With {.Text = "Administración", .Location = New Point(frmWidth, 12), .Size = New Size(215, 496)}
        Me.Controls.Add(grp)

        grp.Controls.Add(New Label() With {.Text = "Paquete de internet:", .Location = New Point(14, 24), .Size = New Size(185, 18)})
        cboPlan = New ComboBox() With {.Location = New Point(14, 44), .Size = New Size(185, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        AddHandler cboPlan.SelectedIndexChanged, AddressOf cboPlan_SelectedIndexChanged
        grp.Controls.Add(cboPlan)
        lblVelocidadPlan = New Label() With {.Location = New Point(14, 72), .Size = New Size(185, 18), .ForeColor = Color.DimGray}
        grp.Controls.Add(lblVelocidadPlan)
        grp.Controls.Add(New Label() With {.Text = "Costo mensual:", .Location = New Point(14, 100), .Size = New Size(110, 20)})

        ' Read-only and out of the tab order, so the fee can only come from a record load or a
        ' plan pick.
        txtCosto = New TextBox() With {
            .Location = New Point(14, 122), .Size = New Size(110, 24),
            .ReadOnly = True, .TabStop = False, .BackColor = SystemColors.Control
        }
        grp.Controls.Add(txtCosto)
        grp.Controls.Add(New Label() With {.Text = "Del paquete.", .Location = New Point(130, 126), .Size = New Size(78, 18), .ForeColor = Color.DimGray})

        grp.Controls.Add(New Label() With {.Text = "Equipo que da el servicio", .Location = New Point(14, 152), .Size = New Size(185, 18), .Font = New Font(Font, FontStyle.Bold)})
        grp.Controls.Add(New Label() With {.Text = "Marca:", .Location = New Point(14, 174), .Size = New Size(185, 18)})
        cboMarca = New ComboBox() With {.Location = New Point(14, 194), .Size = New Size(185, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Any brand change, by the user or by code, reloads models with no preselection.
        AddHandler cboMarca.SelectedIndexChanged, Sub() CargarModelos(0)
        grp.Controls.Add(cboMarca)
        grp.Controls.Add(New Label() With {.Text = "Modelo:", .Location = New Point(14, 222), .Size = New Size(185, 18)})
        cboModelo = New ComboBox() With {.Location = New Point(14, 242), .Size = New Size(185, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        grp.Controls.Add(cboModelo)
        grp.Controls.Add(New Label() With {.Text = "MAC:", .Location = New Point(14, 270), .Size = New Size(185, 18)})
        txtMac = New TextBox() With {.Location = New Point(14, 290), .Size = New Size(185, 24)}
        grp.Controls.Add(txtMac)
        lblOtrosEquipos = New Label() With {.Location = New Point(14, 320), .Size = New Size(185, 18), .ForeColor = Color.DimGray}
        grp.Controls.Add(lblOtrosEquipos)

        btnEquipos = New Button() With {.Text = "Equipos del cliente…", .Location = New Point(14, 340), .Size = New Size(185, 28)}
        AddHandler btnEquipos.Click, AddressOf btnEquipos_Click
        grp.Controls.Add(btnEquipos)

        'corregir la fecha de alta: sólo con esta casilla se habilita su selector
        chkCorregirAlta = New CheckBox() With {.Text = "Corregir fecha de alta", .Location = New Point(14, 380), .Size = New Size(185, 22)}
        ' Ticking the box enables the date picker directly. Whether the date is saved is decided
        ' separately in FechaAltaAGuardar.
        AddHandler chkCorregirAlta.CheckedChanged, Sub() DateTimePicker1.Enabled = chkCorregirAlta.Checked
        grp.Controls.Add(chkCorregirAlta)

        grp.Controls.Add(New Label() With {.Text = "La baja permanente mueve al cliente y todo su historial al baúl.", .Location = New Point(14, 410), .Size = New Size(185, 36), .ForeColor = Color.DimGray})
        btnBaul = New Button() With {.Text = "Enviar al baúl…", .Location = New Point(14, 452), .Size = New Size(185, 30), .ForeColor = Color.Firebrick}
        AddHandler btnBaul.Click, AddressOf btnBaul_Click
        grp.Controls.Add(btnBaul)

        ' The picker starts disabled until the correction checkbox is ticked.
        Me.DateTimePicker1.Enabled = False
    End Sub

    ''' <summary>
    ''' Da de baja el cliente, archivando también su historial.
    ''' </summary>
    Private Sub btnBaul_Click(sender As Object, e As EventArgs)
        ' The permission check comes before any prompt.
        If Sesion.BloqueadoPorSoloConsulta(Me, "dar de baja a un cliente") Then Return
        Dim idCliente As Integer
        If Not Integer.TryParse(TextBox1.Text.Trim(), idCliente) OrElse idCliente <= 0 Then
            MessageBox.Show(Me, "Primero carga el cliente que vas a dar de baja.", "Enviar al baúl", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim nombre As String = TextBox2.Text.Trim()
        ' VB's InputBox returns an empty string when cancelled, so Cancel and a blank reason both
        ' end at the next check.
        Dim motivo As String = InputBox($"Motivo de la baja de {nombre}:", "Enviar al baúl").Trim()
        If motivo = "" Then
            MessageBox.Show(Me, "Sin motivo no se archiva: ese texto es lo que después explica la baja.", "Enviar al baúl", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' No, the default button, cancels without touching the database.
        If MessageBox.Show(Me, $"Se va a archivar a {nombre} (id {idCliente})." & vbCrLf & vbCrLf &
                           "El cliente queda en estatus de baja y su historial —pagos, quejas, movimientos y órdenes— se mueve al baúl." & vbCrLf & vbCrLf &
                           "Esta acción no se puede deshacer desde el sistema. ¿Continuar?",
                           "Confirmar baja permanente", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Try
            Using cx = Datos.AbrirConexion()
                ' Archivar's returned text is shown to the user as is.
                Dim resultado As String = ArchivoClientes.Archivar(cx, idCliente, motivo, False)
                MessageBox.Show(Me, resultado, "Cliente archivado", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Using
            ' The card closes only after archiving succeeds. An exception keeps it open with the
            ' error.
            Me.Close()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo archivar: " & ex.Message, "Enviar al baúl", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Arma el estatus con el que se guarda la ficha: sin la palomita de «Activo» queda en baja (0);
    ''' con ella, un cliente pendiente de instalar (2) se queda así y los demás quedan activos (1).
    ''' </summary>
    Private Function EstatusAGuardar() As Integer
        ' Unticked gives 0. Ticked with an original status of 2 keeps 2. Ticked with any other
        ' original status gives 1, so a removed customer (0) who is ticked again is saved as
        ' active.
        If Not CheckBox4.Checked Then
            Return 0
        ElseIf estatusOriginal = 2 Then
            'pendiente de instalar: se queda en 2
            Return 2
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Pide confirmación antes de guardar una baja, para que nadie la dé por accidente. Sólo
    ''' cuando la estaban dando: una ficha que ya estaba dada de baja no se detiene con esto.
    ''' </summary>
    Private Function ConfirmoLaBaja() As Boolean
        ' Asks only when the box is unticked on a customer who was not already removed. The No
        ' default button makes Enter cancel the save.
        If CheckBox4.Checked OrElse estatusOriginal = 0 Then Return True
        Return MessageBox.Show(Me, $"Al quitar la palomita de Activo, {TextBox2.Text.Trim()} queda DADO DE BAJA." & vbCrLf & vbCrLf &
                               "Deja de aparecer en la lista de clientes, en el buscador, en el cobro y en sus reportes. Para volver a verlo hay que escoger «Dados de baja» en el recuadro Mostrar de la lista y volver a marcarlo como activo desde aquí." & vbCrLf & vbCrLf &
                               "Esto NO lo manda al baúl ni le quita el servicio en el router: sólo lo esconde. ¿Es lo que quieres?",
                               "Dar de baja al cliente", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' La fecha de alta se toca sólo si se tildó su corrección; si no, se manda lo que ya tenía.
    ''' </summary>
    Private Function FechaAltaAGuardar() As Object
        ' Only the date part of the picker is saved, so the time of day is dropped.
        If chkCorregirAlta.Checked Then Return DateTimePicker1.Value.Date
        If fechaAltaOriginal.HasValue Then Return fechaAltaOriginal.Value
        ' With no correction and no stored date, the column is written as DBNull and stays empty.
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' The id arrives as text and is passed as a parameter to the query.
    ''' </summary>
    Private Sub CargarCliente(idCliente As String)
        Try
            Dim dt As DataTable = Datos.Consultar("SELECT * FROM cliente WHERE id = @id",
                Datos.Parametros("@id", idCliente))
            ' When no record matches, only a message is shown and the card keeps whatever it had.
            If dt.Rows.Count = 0 Then
                MsgBox("No se encontró cliente con ID: " & idCliente)
                Return
            End If

            ' Raised before the combos are filled, so selecting the stored plan does not replace
            ' the stored fee. The Finally block clears it.
            cargando = True
            Dim row As DataRow = dt.Rows(0)
            TextBox1.Text = row("id").ToString()
            TextBox2.Text = row("nombre").ToString()
            TextBox3.Text = row("direccion").ToString()
            TextBox4.Text = row("telefono").ToString()
            TextBox5.Text = row("celular").ToString()
            TextBox6.Text = row("email").ToString()
            RichTextBox1.Text = row("observaciones").ToString()
            If row.IsNull("fecha_alta") Then
                fechaAltaOriginal = Nothing
            Else
                fechaAltaOriginal = Convert.ToDateTime(row("fecha_alta"))
                ' The picker is only set when a date exists. Otherwise it keeps its previous
                ' value, which is not saved unless the correction box is ticked.
                DateTimePicker1.Value = fechaAltaOriginal.Value
            End If
            chkCorregirAlta.Checked = False
            DateTimePicker1.Enabled = False
            ' ult_pago is converted without a null check.
            DateTimePicker2.Value = Convert.ToDateTime(row("ult_pago"))

            ' When the community is not among the active ones, no item matches and SelectedValue
            ' stays Nothing, which the next check detects.
            ComboBox1.SelectedValue = row("id_comunidad")
            'una comunidad inactiva no viene en el combo: se agrega para conservarla
            Dim comunidades As DataTable = TryCast(ComboBox1.DataSource, DataTable)
            If ComboBox1.SelectedValue Is Nothing AndAlso Not row.IsNull("id_comunidad") AndAlso comunidades IsNot Nothing Then
                Dim com As DataTable = Datos.Consultar("SELECT id, descripcion FROM comunidad WHERE id = @id",
                    Datos.Parametros("@id", row("id_comunidad")))
                If com.Rows.Count > 0 Then
                    ' The row is added to the table the combo is bound to, so the inactive
                    ' community can be shown and selected.
                    comunidades.ImportRow(com.Rows(0))
                    ComboBox1.SelectedValue = row("id_comunidad")
                End If
            End If
            ComboBox2.SelectedValue = row("id_tiposcliente")

            CheckBox1.Checked = Convert.ToBoolean(row("contrato"))
            CheckBox2.Checked = Convert.ToBoolean(row("documentos"))
            CheckBox3.Checked = Convert.ToBoolean(row("comprobante"))
            ' A null estatus counts as active (1).
            estatusOriginal = If(row.IsNull("estatus"), 1, Convert.ToInt32(row("estatus")))
            CheckBox4.Checked = (estatusOriginal <> 0)
            ' The label shows a pending installation, which EstatusAGuardar keeps as 2 while the
            ' box stays ticked.
            CheckBox4.Text = If(estatusOriginal = 2, "Activo (pendiente de instalar)", "Activo")

            'la IP de servicio, si la tabla la trae
            If dt.Columns.Contains("ip") Then TextBox7.Text = row("ip").ToString()

            'los datos de servicio con los que está actualmente el cliente, para el cambio
            'de velocidad o de IP en el router
            ipOriginal = TextBox7.Text.Trim()
            ' A null cantidad loads as 0 and becomes the baseline for fee-change detection.
            costoOriginal = If(row.IsNull("cantidad"), 0D, Convert.ToDecimal(row("cantidad")))
            txtCosto.Text = costoOriginal.ToString("0.##")
            ' Texto returns an empty string when the column is missing or null.
            subidaOriginal = Texto(dt, row, "velocidad_subida")
            bajadaOriginal = Texto(dt, row, "velocidad_bajada")
            planOriginal = 0
            If dt.Columns.Contains("plan_id") AndAlso Not row.IsNull("plan_id") Then planOriginal = Convert.ToInt32(row("plan_id"))
            ' Runs after the speeds are stored, because the label for "no package" shows
            ' subidaOriginal and bajadaOriginal.
            CargarPlanes(planOriginal)
            txtMac.Text = Texto(dt, row, "mac")
            ' The record's MAC is already in the box, so inventory only fills it when it is blank.
            ' ipOriginal was taken from the record before this call, but macOriginal is taken
            ' after it and so includes an inventory MAC.
            CargarEquipo(Convert.ToInt32(row("id")))
            macOriginal = MikrotikServicio.NormalizarMac(txtMac.Text)
            ' Locks the id once loaded. The LostFocus handler only reloads while the box is
            ' enabled.
            TextBox1.Enabled = False

            ' Reapplies the current mode to controls the load has filled and enabled, such as
            ' cboModelo.
            AplicarModoLectura()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo cargar el cliente: " & ex.Message, "Modificar cliente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Cleared unconditionally, even when the load stopped part way.
            cargando = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads a column that may not exist in the table, giving "" for a missing column or a null
    ''' value and trimmed text otherwise.
    ''' </summary>
    Private Function Texto(tabla As DataTable, fila As DataRow, columna As String) As String
        If Not tabla.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return ""
        Return Convert.ToString(fila(columna)).Trim()
    End Function

    ''' <summary>
    ''' Enter loads whatever id is typed. This handler does not check whether the box is enabled.
    ''' </summary>
    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            CargarCliente(TextBox1.Text.Trim())
        End If
    End Sub

    ''' <summary>
    ''' Leaving the box loads the typed id, but only while it is still unlocked and not blank.
    ''' </summary>
    Private Sub TextBox1_LostFocus(sender As Object, e As EventArgs) Handles TextBox1.LostFocus
        If TextBox1.Enabled AndAlso Not String.IsNullOrWhiteSpace(TextBox1.Text) Then
            CargarCliente(TextBox1.Text.Trim())
        End If
    End Sub

    ''' <summary>
    ''' Checks run in this order: permission, a general yes/no, a numeric id, a valid fee, removal
    ''' confirmation, the plan dialog, fee reason, network reason and MAC format. Any refusal
    ''' returns before the UPDATE, so nothing is written.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Sesion.BloqueadoPorSoloConsulta(Me, "modificar clientes") Then Return
        If MsgBox("¿Seguro que deseas actualizar?", vbYesNo) <> vbYes Then Return

        Dim idCliente As Integer
        If Not Integer.TryParse(TextBox1.Text.Trim(), idCliente) Then
            MessageBox.Show(Me, "Primero carga un cliente válido.", "Modificar cliente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim costo As Decimal
        ' The fee comes from the read-only box and must parse as a non-negative decimal.
        If Not Decimal.TryParse(txtCosto.Text.Trim(), costo) OrElse costo < 0 Then
            MessageBox.Show(Me, "El costo mensual debe ser un número válido.", "Modificar cliente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        'antes de empezar: una baja pide confirmación y el cambio de paquete pide su motivo
        If Not ConfirmoLaBaja() Then Return

        Dim planNuevo = PlanSeleccionado()
        ' True only for a real plan other than the original. With planOriginal 3, picking 5 gives
        ' True, picking 3 gives False, and picking "no package" (0) gives False.
        Dim cambiaPlan As Boolean = planNuevo IsNot Nothing AndAlso planNuevo.Id <> planOriginal AndAlso planNuevo.Id > 0
        Dim motivoPlan As String = ""
        Dim aplicarVelocidad As Boolean = False
        If cambiaPlan Then
            ' The dialog gets the old plan and speeds, the new plan, the IP and the status to be
            ' saved. Its reason and its AplicarEnRouter choice are read only after OK.
            Using dlgPlan As New cambioPlan(TextBox2.Text.Trim(), PlanOriginalCompleto(),
                                            $"{bajadaOriginal}/{subidaOriginal}", planNuevo,
                                            TextBox7.Text.Trim(), EstatusAGuardar())
                If dlgPlan.ShowDialog(Me) <> DialogResult.OK Then Return
                motivoPlan = dlgPlan.Motivo
                aplicarVelocidad = dlgPlan.AplicarEnRouter
            End Using
        End If

        'un cambio de cuota sin cambio de paquete pide confirmación y motivo
        If costo <> costoOriginal AndAlso Not cambiaPlan Then
            ' Reached when the fee moved without a plan change. For example, plan 3 was stored at
            ' 300 and its catalog tariff is now 350; switching away and back to plan 3 puts 350 in
            ' the box while cambiaPlan stays False.
            If MessageBox.Show($"La cuota de {TextBox2.Text.Trim()} va a quedar en la de su paquete:" & vbCrLf & vbCrLf &
                               $"   {costoOriginal:C2}  ->  {costo:C2}" & vbCrLf & vbCrLf &
                               "Pasa cuando se le cambió la tarifa al paquete en Archivo › Planes de servicio." & vbCrLf & vbCrLf &
                               "El cambio queda registrado con tu usuario y se le avisa al dueño. ¿Continuar?",
                               "Confirmar cambio de cuota", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            ' The fee reason is kept in motivoPlan, which later feeds the receipt update and the
            ' fee log.
            motivoPlan = InputBox("Motivo del cambio de cuota:", "Cambio de cuota mensual", "Se actualizó la tarifa del paquete en el catálogo").Trim()
            If motivoPlan = "" Then
                MessageBox.Show(Me, "Sin motivo no se guarda el cambio de cuota: ese texto es lo que después lo explica.", "Falta el motivo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        End If

        Dim ipNueva As String = TextBox7.Text.Trim()
        Dim macNueva As String = MikrotikServicio.NormalizarMac(txtMac.Text)
        ' Both sides are normalized, so only a real change in IP or MAC counts.
        Dim cambiaRed As Boolean = ipNueva <> ipOriginal OrElse macNueva <> macOriginal
        Dim motivoRed As String = ""
        ' Confirmation and a reason are asked only when there was an IP before. With an empty
        ' original IP, the new values are saved without a network log or router step.
        If cambiaRed AndAlso ipOriginal <> "" Then
            Dim pregunta As New System.Text.StringBuilder()
            pregunta.AppendLine($"Se le van a cambiar los datos de red a {TextBox2.Text.Trim()}:")
            pregunta.AppendLine()
            ' Only the lines that actually changed appear in the question.
            If ipNueva <> ipOriginal Then pregunta.AppendLine($"   IP:   {ipOriginal}  ->  {ipNueva}")
            If macNueva <> macOriginal Then pregunta.AppendLine($"   MAC:  {If(macOriginal = "", "(sin capturar)", macOriginal)}  ->  {If(macNueva = "", "(sin capturar)", macNueva)}")
            pregunta.AppendLine()
            pregunta.AppendLine("En el router se quitara lo que colgaba de los datos anteriores y se le dejara el lease, la cola y la cuenta con los nuevos. Queda registrado con tu usuario.")
            pregunta.AppendLine()
            pregunta.Append("¿Continuar?")
            If MessageBox.Show(Me, pregunta.ToString(), "Cambio de datos de red", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            ' Pre-filled with a default reason. Clearing it or pressing Cancel gives "" and stops
            ' the save.
            motivoRed = InputBox($"Motivo del cambio de IP o MAC de {TextBox2.Text.Trim()}:", "Cambio de datos de red", "Se le cambió el equipo").Trim()
            If motivoRed = "" Then
                MessageBox.Show(Me, "Sin motivo no se guarda el cambio: la IP y la MAC son con lo que se le corta y se le reactiva el servicio, y ese texto es lo que después explica por qué dejaron de ser las de antes.", "Falta el motivo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        End If

        'la velocidad sale del paquete; sin paquete se conserva la que traía
        Dim subidaNueva As String = If(planNuevo Is Nothing OrElse planNuevo.Id = 0, "", planNuevo.Subida)
        ' "" when there is no plan. The UPDATE's IF(@bajada = '', ...) then keeps the stored speed
        ' instead of blanking it.
        Dim bajadaNueva As String = If(planNuevo Is Nothing OrElse planNuevo.Id = 0, "", planNuevo.Bajada)

        Dim macNormalizada As String = MikrotikServicio.NormalizarMac(txtMac.Text)
        ' Text was typed but NormalizarMac gives "", so the MAC is rejected before anything is
        ' saved. An empty box is allowed and saves no MAC.
        If txtMac.Text.Trim() <> "" AndAlso macNormalizada = "" Then
            MessageBox.Show(Me, $"'{txtMac.Text.Trim()}' no es una MAC válida. Usa el formato AA:BB:CC:DD:EE:FF.",
                            "Modificar cliente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        'en modo hotspot con usuario por MAC, la cuenta del cliente es su MAC
        Dim cuentaNueva As String = ""
        ' The hotspot account name becomes the MAC only in hotspot mode with MAC-based users.
        ' Otherwise cuentaNueva is "" and the SQL IF keeps usuario_mk.
        If macNormalizada <> "" AndAlso MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot AndAlso
           MikrotikConfiguracion.UsuarioHotspotEsMac Then
            cuentaNueva = macNormalizada
        End If

        Try
            ' Every field is written in one statement. The speeds and usuario_mk are kept when
            ' their parameter is "", and @plan and @mac get Nothing when there is no plan or no
            ' MAC.
            Datos.Ejecutar("UPDATE cliente SET
                    nombre = @nombre, direccion = @direccion, telefono = @telefono, celular = @celular,
                    id_comunidad = @id_comunidad, id_tiposcliente = @id_tiposcliente,
                    contrato = @contrato, documentos = @documentos, comprobante = @comprobante,
                    fecha_alta = @fecha_alta, ult_pago = @ult_pago, email = @email,
                    observaciones = @observaciones, estatus = @estatus, ip = @ip,
                    cantidad = @cantidad, plan_id = @plan,
                    velocidad_subida = IF(@subida = '', velocidad_subida, @subida),
                    velocidad_bajada = IF(@bajada = '', velocidad_bajada, @bajada),
                    mac = @mac,
                    usuario_mk = IF(@cuenta = '', usuario_mk, @cuenta)
                 WHERE id = @id",
                Datos.Parametros(
                    "@cantidad", costo, "@plan", If(planNuevo IsNot Nothing AndAlso planNuevo.Id > 0, CType(planNuevo.Id, Object), Nothing),
                    "@subida", subidaNueva, "@bajada", bajadaNueva, "@mac", If(macNormalizada = "", CType(Nothing, Object), macNormalizada), "@cuenta", cuentaNueva,
                    "@nombre", TextBox2.Text.Trim(), "@direccion", TextBox3.Text.Trim(),
                    "@telefono", TextBox4.Text.Trim(), "@celular", TextBox5.Text.Trim(),
                    "@id_comunidad", ComboBox1.SelectedValue, "@id_tiposcliente", ComboBox2.SelectedValue,
                    "@contrato", If(CheckBox1.Checked, 1, 0), "@documentos", If(CheckBox2.Checked, 1, 0), "@comprobante", If(CheckBox3.Checked, 1, 0),
                    "@fecha_alta", FechaAltaAGuardar(),
                    "@ult_pago", DateTimePicker2.Value.Date,
                    "@email", TextBox6.Text.Trim(), "@observaciones", RichTextBox1.Text.Trim(),
                    "@estatus", EstatusAGuardar(), "@ip", TextBox7.Text.Trim(), "@id", idCliente))

            'si cambió el paquete o el costo, los recibos sin pagar pasan a la cuota nueva;
            'lo ya pagado queda con su historial intacto
            If cambiaPlan OrElse costo <> costoOriginal Then
                ' Inner Try: the customer row is already saved, so a failure here only warns that
                ' unpaid receipts still carry the old fee.
                Try
                    Using cx = Datos.AbrirConexion()
                        ' Receives the old and new plan, speeds and fee, with the original speeds
                        ' used when the new plan has none. The count it returns drives the message
                        ' below.
                        Dim afectados As Integer = AjustePlan.RegistrarDesdeLaFicha(
                            cx, idCliente, TextBox2.Text.Trim(), PlanOriginalCompleto(),
                            bajadaOriginal, subidaOriginal, costoOriginal,
                            planNuevo, costo,
                            If(bajadaNueva = "", bajadaOriginal, bajadaNueva),
                            If(subidaNueva = "", subidaOriginal, subidaNueva),
                            motivoPlan)
                        ' Zero affected receipts shows no message.
                        If afectados > 0 Then
                            MessageBox.Show(Me, afectados.ToString() & " recibo(s) sin pagar quedaron en " & costo.ToString("C2") & "." & vbCrLf & vbCrLf &
                                            "Lo ya cobrado no se toca: ese dinero entró y se contó en el corte de su día.",
                                            "Recibos al día", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    End Using
                Catch ex As Exception
                    MessageBox.Show(Me, "El cliente se guardó, pero NO se pudieron poner sus recibos sin pagar en la cuota nueva: " & ex.Message & vbCrLf & vbCrLf &
                                    "Revísalo antes de cobrarle: se le va a cobrar la cuota anterior.",
                                    "Recibos sin actualizar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If

            'el cambio de costo queda en la bitácora de costos
            If costo <> costoOriginal Then
                ' This log call has no Try of its own. An error jumps to the outer Catch after the
                ' UPDATE has been committed, and the inventory, plan and network steps below are
                ' skipped.
                Using cx = Datos.AbrirConexion()
                    BitacoraCosto.Registrar(cx, idCliente, TextBox2.Text.Trim(), costoOriginal, costo, motivoPlan)
                End Using
                ' The baseline moves to the saved fee.
                costoOriginal = costo
            End If

            'el equipo de la ficha queda registrado en el inventario; si falla, el cliente ya quedó guardado
            Try
                ' Inventory errors only warn. The community id is converted with Convert.ToInt32
                ' from the combo's selected value.
                Using cx = Datos.AbrirConexion()
                    CatalogoEquipos.GuardarEquipoDeCliente(cx, idCliente, Convert.ToInt32(ComboBox1.SelectedValue),
                        TextBox2.Text.Trim(), TextBox7.Text.Trim(), macNormalizada, ValorEntero(cboMarca), ValorEntero(cboModelo))
                End Using
            Catch exEq As Exception
                MessageBox.Show(Me, "El cliente se guardó, pero su equipo no se pudo registrar en el inventario: " & exEq.Message,
                                "Inventario de equipos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try

            ' After this message, the plan change is logged and applied in RegistrarCambioDePlan,
            ' and the IP/MAC change goes through MoverEnElRouter when cambiaRed held and an
            ' original IP existed.
            MsgBox("Cliente actualizado correctamente.")

            'el cambio de paquete queda registrado con su motivo y, si se pidió, se aplica en el router
            If cambiaPlan Then RegistrarCambioDePlan(idCliente, planNuevo, motivoPlan, aplicarVelocidad)

            'cambio de datos de red: se registra en la bitácora y se aplica en el router
            If cambiaRed AndAlso ipOriginal <> "" Then MoverEnElRouter(idCliente, ipNueva, macNueva, motivoRed, planNuevo)

            ' Modal is read before Close, when it still reflects how the card was opened.
            Dim fuiModal As Boolean = Me.Modal
            If fuiModal Then Me.DialogResult = DialogResult.OK

            Me.Close()
            'si no se abrió como diálogo, reaparece el menú principal
            If Not fuiModal Then
                ' Only a non-modal card brings the main menu back as an MDI child.
                Principal.MdiParent = MDIParent1
                Principal.Show()
            End If
        Catch ex As Exception
            ' An error raised after the UPDATE also lands here, and the card stays open.
            MsgBox("Error al actualizar: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Registra el cambio de IP o MAC en la bitácora de red y lo aplica en el router: saca lo
    ''' que colgaba de los datos anteriores y deja los nuevos con su cola y su velocidad.
    ''' </summary>
    Private Sub MoverEnElRouter(idCliente As Integer, ipNueva As String, macNueva As String, motivoRed As String, plan As PlanServicio)
        ' Stays 0 if the network log insert fails. Anotar ignores folio 0, so later results are
        ' simply not recorded.
        Dim folio As Integer = 0
        Try
            Using cx = Datos.AbrirConexion()
                folio = BitacoraRed.Registrar(cx, idCliente, TextBox2.Text.Trim(), ipOriginal, ipNueva, macOriginal, macNueva, motivoRed)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "El cambio se guardó, pero no se pudo registrar en la bitácora: " & ex.Message,
                            "Bitácora de red", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' The router account is the community text plus the customer name, trimmed. With an empty
        ' community the leading space is dropped.
        Dim nuevaCuenta As String = $"{ComboBox1.Text.Trim()} {TextBox2.Text.Trim()}".Trim()
        ' With no plan, the default speeds from MikrotikConfiguration apply rather than the
        ' record's own speeds.
        Dim subida As String = If(plan Is Nothing OrElse plan.Id = 0, MikrotikConfiguracion.SubidaPorDefecto, plan.Subida)
        Dim bajada As String = If(plan Is Nothing OrElse plan.Id = 0, MikrotikConfiguracion.BajadaPorDefecto, plan.Bajada)

        ' Finally restores the cursor, including on the early Return after a failed connection.
        Cursor = Cursors.WaitCursor
        Dim resultado As ResultadoMikrotik
        Try
            Using mk As New MikrotikServicio()
                Dim conexion = mk.Conectar()
                ' A failed connection is written to the log entry, and the method returns without
                ' touching the router.
                If Not conexion.Exito Then
                    Anotar(folio, False, conexion.Mensaje)
                    MessageBox.Show(Me, "Los datos quedaron guardados, pero no se pudo entrar al router:" & vbCrLf & vbCrLf & conexion.Mensaje & vbCrLf & vbCrLf &
                                    "Mientras no se aplique, el cliente sigue con la cuenta y la cola de sus datos ANTERIORES. El pendiente queda anotado en la bitácora de red.",
                                    "Cambio de datos de red", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                ' Removes what hung from the old IP and MAC and sets up the new ones with the
                ' given speeds, all under the new account name.
                resultado = BitacoraRed.AplicarEnRouter(mk, nuevaCuenta, ipOriginal, ipNueva, macOriginal, macNueva, subida, bajada)
            End Using
        Catch ex As Exception
            Anotar(folio, False, ex.Message)
            MessageBox.Show(Me, "Los datos quedaron guardados, pero el cambio en el router falló: " & ex.Message,
                            "Cambio de datos de red", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            Cursor = Cursors.Default
        End Try

        ' Reached only when AplicarEnRouter returned. The two failure paths above return first, so
        ' resultado is always set here.
        Anotar(folio, resultado.Exito, resultado.Mensaje)
        'y queda en la bitácora propia del router
        Try
            Using cx = Datos.AbrirConexion()
                ' Errors writing the router's own log are ignored, so they never hide the result
                ' message.
                MikrotikEsquema.Registrar(cx, idCliente, "CAMBIO_RED", macNueva, nuevaCuenta, resultado)
            End Using
        Catch
        End Try

        MessageBox.Show(Me, resultado.Mensaje, "Cambio de datos de red", MessageBoxButtons.OK,
                        If(resultado.Exito, MessageBoxIcon.Information, MessageBoxIcon.Warning))
    End Sub

    ''' <summary>
    ''' Writes the router outcome onto network log entry folio. It does nothing when folio is not
    ''' positive and swallows database errors.
    ''' </summary>
    Private Sub Anotar(folio As Integer, aplicado As Boolean, mensaje As String)
        If folio <= 0 Then Return
        Try
            Using cx = Datos.AbrirConexion()
                BitacoraRed.AnotarResultado(cx, folio, aplicado, mensaje)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Plan original completo, para el registro del cambio; Nothing si el cliente no tenía
    ''' paquete o no se pudo leer.
    ''' </summary>
    Private Function PlanOriginalCompleto() As PlanServicio
        ' Reads the plan from the catalog on every call. Button1_Click and RegistrarCambioDePlan
        ' call it separately, and any error gives Nothing.
        If planOriginal = 0 Then Return Nothing
        Try
            Using cx = Datos.AbrirConexion()
                Return CatalogoPlanes.Obtener(cx, planOriginal)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Anota el cambio de paquete con su motivo en la bitácora de paquetes y, si se pidió,
    ''' aplica la velocidad en el router.
    ''' </summary>
    Private Sub RegistrarCambioDePlan(idCliente As Integer, plan As PlanServicio, motivo As String, aplicar As Boolean)
        ' Stays 0 if logging fails. The entry starts as pending when the router change was
        ' requested, and as not attempted otherwise.
        Dim folio As Integer = 0
        Try
            Using cx = Datos.AbrirConexion()
                folio = BitacoraPlan.Registrar(cx, idCliente, TextBox2.Text.Trim(),
                    PlanOriginalCompleto(), $"{bajadaOriginal}/{subidaOriginal}", plan, motivo,
                    If(aplicar, BitacoraPlan.EstadoPendiente, BitacoraPlan.EstadoNoIntentado))
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "El cambio de paquete se guardó, pero no se pudo registrar en la bitácora: " & ex.Message,
                            "Bitácora de paquetes", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' Without AplicarEnRouter the plan is saved but the router is not touched, and the user is
        ' warned the old speed still applies.
        If Not aplicar Then
            MessageBox.Show(Me, $"Quedó contratado el paquete {plan.Nombre} ({plan.Bajada} de bajada / {plan.Subida} de subida)." & vbCrLf & vbCrLf &
                            "La velocidad NO se aplicó en el router: el cliente sigue navegando a la anterior. El pendiente queda anotado en la bitácora de paquetes.",
                            "Cambio de paquete", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        AplicarVelocidadEnRouter(idCliente, plan, folio)
    End Sub

    ''' <summary>
    ''' Manda la velocidad nueva al router y anota el resultado en la bitácora de paquetes.
    ''' </summary>
    Private Sub AplicarVelocidadEnRouter(idCliente As Integer, plan As PlanServicio, folio As Integer)
        ' The IP and name are read from the boxes, which by now hold the saved values.
        Dim ipCorte As String = TextBox7.Text.Trim()
        Dim nombre As String = TextBox2.Text.Trim()
        ' Same account format as in MoverEnElRouter: community text, a space, the name, trimmed.
        Dim cuenta As String = $"{ComboBox1.Text.Trim()} {nombre}".Trim()

        Cursor = Cursors.WaitCursor
        Dim resultado As ResultadoMikrotik
        Try
            Using mk As New MikrotikServicio()
                Dim conexion = mk.Conectar()
                ' A failed connection leaves the log entry as pending, with the connection
                ' message.
                If Not conexion.Exito Then
                    AnotarRouter(folio, BitacoraPlan.EstadoPendiente, conexion.Mensaje)
                    MessageBox.Show(Me, "El paquete quedó guardado, pero no se pudo entrar al router:" & vbCrLf & vbCrLf & conexion.Mensaje & vbCrLf & vbCrLf &
                                    "El cambio queda como PENDIENTE de aplicar. Termínalo desde Red › Panel del router cuando vuelva la conexión.",
                                    "Velocidad en el router", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                resultado = mk.CambiarVelocidad(cuenta, ipCorte, plan.Subida, plan.Bajada, True)
            End Using
        Catch ex As Exception
            AnotarRouter(folio, BitacoraPlan.EstadoPendiente, ex.Message)
            MessageBox.Show(Me, "El paquete quedó guardado, pero el cambio de velocidad en el router falló: " & ex.Message & vbCrLf & vbCrLf &
                            "El cambio queda como PENDIENTE de aplicar.",
                            "Velocidad en el router", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            Cursor = Cursors.Default
        End Try

        ' Success marks the entry as applied. A failure reported by the router keeps it pending.
        AnotarRouter(folio, If(resultado.Exito, BitacoraPlan.EstadoAplicado, BitacoraPlan.EstadoPendiente), resultado.Mensaje)
        'y queda grabada en la bitácora propia del router
        Try
            Using cx = Datos.AbrirConexion()
                MikrotikEsquema.Registrar(cx, idCliente, "VELOCIDAD", cuenta, $"{plan.Nombre}: {plan.Bajada}/{plan.Subida}", resultado)
            End Using
        Catch
        End Try
        ' A failed result gets the pending notice added to the router's message.
        MessageBox.Show(Me, If(resultado.Exito, resultado.Mensaje, resultado.Mensaje & vbCrLf & vbCrLf & "El cambio queda como PENDIENTE de aplicar."),
                        "Velocidad en el router", MessageBoxButtons.OK,
                        If(resultado.Exito, MessageBoxIcon.Information, MessageBoxIcon.Warning))
    End Sub

    ''' <summary>
    ''' Writes the router state and message onto plan log entry folio. It skips folio 0 or below and
    ''' ignores database errors.
    ''' </summary>
    Private Sub AnotarRouter(folio As Integer, estado As Integer, mensaje As String)
        If folio <= 0 Then Return
        Try
            Using cx = Datos.AbrirConexion()
                BitacoraPlan.AnotarResultadoRouter(cx, folio, estado, mensaje)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' When the MDI child loses focus, the main menu is shown again. A modal card skips this.
    ''' </summary>
    Private Sub Clientes_Leave(sender As Object, e As EventArgs) Handles MyBase.Leave
        If Not Me.Modal Then
            Principal.MdiParent = MDIParent1
            Principal.Show()
        End If
    End Sub

End Class
