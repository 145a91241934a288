Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Globalization
Imports System.Drawing.Printing

''' <summary>
''' Cashier form for the client in variables.idcliente. Rows of tablaRecibos go oldest first, the
''' marked rows must stay a prefix of them, and each row carries its own payment form.
''' </summary>
Public Class pagoClientes

    Private cadenaConexion As String = variables.CadenaConexion()
    Dim datosRecibo As New Dictionary(Of String, String)
    Dim diasFestivos As New List(Of String)
    Dim esReimpresion As Boolean = False

    Private WithEvents PrintDocument1 As New PrintDocument

    ' Botón "Descuento por falla de servicio"; se crea en código y se coloca
    ' sobre el formulario al cargar.
    Private WithEvents btnDescuento As New Button

    ''' <summary>
    ''' One printed row per charged receipt. ArmarRecibo fills it after the commit, and PrintPage
    ''' reads it.
    ''' </summary>
    Private Class LineaRecibo
        Public Property Folio As String
        Public Property Mes As String
        Public Property FormaPago As String
        Public Property Importe As Decimal
        Public Property DescuentoMonto As Decimal
        Public Property DescuentoDias As String
        Public Property SinCobro As Boolean
    End Class
    Private lineasRecibo As New List(Of LineaRecibo)
    ''' <summary>
    ''' Index of the next row to print. It is kept between PrintPage calls so pagination resumes
    ''' where it stopped.
    ''' </summary>
    Private lineaEnImpresion As Integer

    ' El cobro trabaja sobre una tabla en memoria que se llena con la tabla
    ' REAL vista_recibos (id y importe se leen directamente de ahí). Nunca se
    ' recostruyen folios por conteo ni importes desde otras tablas.
    Private tablaRecibos As DataTable
    ' Catálogo de formas de pago, dos copias: la que lleva la columna (fila =
    ' recibo) y la que nutre al combo de captura masiva (independientes, para que
    ' mover una fila del grid no le afecte al combo).
    Private formasParaRejilla As DataTable
    Private formasParaCombo As DataTable
    ' Forma de pago "efectiva" que se propone por defecto; se localiza por su
    ' descripción y cae a la primera del catálogo si no existiera.
    Private idFormaEfectivo As Integer
    ' Forma de regularización sin cobro ("Baja"), que equivale a no presentarse.
    Private idFormaBaja As Integer
    ' Bandera para no disparar lógica de cálculo mientras se llena el grid.
    Private cargando As Boolean = True
    ' Mientras está activa, el cambio de la columna "pagar" se marca desde
    ' PropagarSeleccion para replicar el renglón y no entra en bucle.
    Private ajustandoSeleccion As Boolean = False

    ' Diagnóstico de "ver que el cliente esté en su paquete" (módulo
    ' AjustePlan): lo que hay vs lo que se cobra vs lo que el router da.
    Private diagnostico As AjustePlan.Desajuste
    Private panelPlan As Panel
    Private lblPlan As Label
    Private btnAjustarPlan As Button
    Private btnCorregirForma As Button
    Private Sub pagoClientes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1
        DateTimePicker1.Value = DateTime.Now

        ' Botón del descuento por falla, puesto sobre el formulario a la
        ' altura de la captura masiva (hueco libre al lado del combo y el resumen).
        btnDescuento.Text = "Descuento por falla..."
        btnDescuento.Location = New Point(285, 347)
        btnDescuento.Size = New Size(210, 24)
        Me.Controls.Add(btnDescuento)

        CargarDatosCliente()
        CargarFormasPago()
        ConstruirColumnas()
        CargarRecibosPendientes()
        PrepararRevisionDePlan()
    End Sub

    Private Sub PrepararRevisionDePlan()
        ' Se corre hacia abajo el bloque de cobro para abrir un renglón nuevo
        ' donde se revisa que el cliente esté en su paquete, sin pelearse con
        ' los controles de captura de arriba.
        Button1.Location = New Point(Button1.Left, 486)

        ' The panel takes the space freed by moving Button1 down to 486, and the form grows to 548
        ' to fit the new row of buttons.
        panelPlan = New Panel With {
            .Location = New Point(12, 380), .Size = New Size(765, 96),
            .BorderStyle = BorderStyle.FixedSingle}
        lblPlan = New Label With {
            .Location = New Point(10, 8), .Size = New Size(745, 82),
            .Text = "Revisando su paquete..."}
        panelPlan.Controls.Add(lblPlan)
        Me.Controls.Add(panelPlan)

        btnAjustarPlan = New Button With {
            .Text = "Ajustar el paquete...", .Location = New Point(285, 486),
            .Size = New Size(220, 48)}
        AddHandler btnAjustarPlan.Click, AddressOf btnAjustarPlan_Click
        Me.Controls.Add(btnAjustarPlan)

        btnCorregirForma = New Button With {
            .Text = "Corregir un pago ya cobrado...", .Location = New Point(515, 486),
            .Size = New Size(262, 48)}
        AddHandler btnCorregirForma.Click, AddressOf btnCorregirForma_Click
        Me.Controls.Add(btnCorregirForma)

        Me.ClientSize = New Size(789, 548)

        RevisarPlan()
    End Sub

    Private Sub RevisarPlan()
        Dim desajusteActual As AjustePlan.Desajuste
        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                diagnostico = AjustePlan.Revisar(conexion, CInt(variables.idcliente))
            End Using
        Catch ex As Exception
            lblPlan.Text = "No se pudo revisar su paquete: " & ex.Message
            Return
        End Try
        ' This first paint has no router data. RouterLeido is still false here, so the not-read
        ' note shows until the background read repaints.
        PintarDiagnostico()

        ' Captured in a local so the background read fills the object diagnosed now, even if a
        ' later RevisarPlan replaces diagnostico.
        desajusteActual = diagnostico
        If desajusteActual IsNot Nothing AndAlso desajusteActual.Ip <> "" Then
            ' The router read runs off the UI thread, and the repaint is marshalled back with
            ' BeginInvoke. The handle and disposed checks, plus the empty Catch, cover the form
            ' closing while the read is still running.
            Task.Run(Sub()
                         AjustePlan.LeerRouter(desajusteActual)
                         Try
                             If Me.IsHandleCreated AndAlso Not Me.IsDisposed Then
                                 Me.BeginInvoke(New Action(AddressOf PintarDiagnostico))
                             End If
                         Catch
                         End Try
                     End Sub)
        End If
    End Sub

    Private Sub PintarDiagnostico()
        If diagnostico Is Nothing Then
            lblPlan.Text = "No se encontró la ficha de este cliente."
            Return
        End If

        Dim d As AjustePlan.Desajuste = diagnostico
        ' A fee of zero or less means nothing is billed. The adjust button is disabled and no
        ' mismatch is checked.
        If d.CuotaFicha <= 0 Then
            panelPlan.BackColor = SystemColors.Control
            lblPlan.ForeColor = Color.DimGray
            lblPlan.Text = "Este cliente no se factura (tronkal): no hay cuota que revisar."
            btnAjustarPlan.Enabled = False
            Return
        End If

        Dim resumen As String = If(d.Plan Is Nothing, "(sin paquete asignado)", d.Plan.Nombre) &
            "   ·   " & d.CuotaFicha.ToString("C2") & "   ·   " & d.VelocidadFicha
        If d.RouterLeido Then
            resumen &= "   ·   el router le da " & d.VelocidadRouter
        End If

        If d.Cuadra Then
            panelPlan.BackColor = Color.FromArgb(235, 247, 235)
            lblPlan.ForeColor = Color.DarkGreen
            lblPlan.Text = resumen & vbCrLf & vbCrLf &
                "Su paquete, lo que se le cobra y la velocidad que recibe coinciden." &
                If(d.RouterLeido, "", vbCrLf & "(No se pudo leer el router; lo demás sí cuadra.)")
        Else
            panelPlan.BackColor = Color.FromArgb(255, 245, 230)
            lblPlan.ForeColor = Color.Firebrick
            lblPlan.Text = resumen & vbCrLf & vbCrLf &
                "ESTE CLIENTE NO ESTÁ EN SU PAQUETE:" & vbCrLf &
                "· " & String.Join(vbCrLf & "· ", d.Avisos)
        End If
    End Sub
    Private Sub btnAjustarPlan_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "cambiar el paquete") Then Return
        If diagnostico Is Nothing Then Return
        Using dlg As New ajustePlanDialogo(diagnostico)
            dlg.ShowDialog(Me)
        End Using
        ' Both the plan check and the pending receipts are re-read after the dialog closes,
        ' whatever its result.
        RevisarPlan()
        CargarRecibosPendientes()
    End Sub
    Private Sub btnCorregirForma_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "corregir la forma de pago") Then Return
        Using dlg As New correccionFormaDialogo(CInt(variables.idcliente), TextBox2.Text.Trim())
            dlg.ShowDialog(Me)
        End Using
    End Sub
    Private Sub CargarDatosCliente()
        Using conexion As New MySqlConnection(cadenaConexion)
            conexion.Open()
            Dim query As New MySqlCommand("SELECT * FROM vista_clientes WHERE clave = @clave", conexion)
            query.Parameters.AddWithValue("@clave", variables.idcliente)
            Using reader As MySqlDataReader = query.ExecuteReader()
                If reader.Read() Then
                    TextBox1.Text = reader("Clave").ToString()
                    TextBox2.Text = reader("Nombre").ToString()
                    TextBox3.Text = reader("Direccion").ToString()
                    TextBox4.Text = reader("Telefono").ToString()
                    TextBox5.Text = reader("Celular").ToString()
                    TextBox6.Text = reader("Comunidad").ToString()
                    TextBox7.Text = reader("Cantidad").ToString()
                Else
                    MessageBox.Show(Me, "Cliente no encontrado.")
                    Me.Close()
                End If
            End Using
        End Using
    End Sub

    ' El catálogo de formas de pago trae, además de la CONTADO (efectivo, que es
    ' la default), la BAJA: una regularización sin cobro, equivalente a no
    ' presentarse a pagar. Se lee todo y se copia en las dos tablas.
    Private Sub CargarFormasPago()
        Dim formas As DataTable = Datos.Consultar("SELECT id, descripcion FROM formapagos ORDER BY id", Nothing)
        formasParaRejilla = NuevaTablaFormas()
        formasParaCombo = NuevaTablaFormas()
        For Each fila As DataRow In formas.Rows
            Dim idf As Integer = Convert.ToInt32(fila("id"))
            Dim descripcion As String = Convert.ToString(fila("descripcion"))
            formasParaRejilla.Rows.Add(idf, descripcion)
            formasParaCombo.Rows.Add(idf, descripcion)
        Next

        If formasParaRejilla.Rows.Count = 0 Then
            MessageBox.Show(Me, "No hay formas de pago capturadas en el catálogo.",
                            "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The close is queued, so Load carries on with its remaining steps before the form
            ' closes.
            Me.BeginInvoke(New MethodInvoker(Sub() Me.Close()))
            Return
        End If

        ' La de contado se localiza por su descripción; si no está (personalizado),
        ' se toma la primera del catálogo como respaldo.
        Dim idRespaldo As Integer = Convert.ToInt32(formasParaRejilla.Rows(0)("id"))
        ' Fragments must be lowercase and unaccented because they are compared with Normalizar
        ' output. "efectiv" matches both Efectivo and Efectiva.
        idFormaEfectivo = BuscarForma(idRespaldo, "efectiv")
        idFormaBaja = BuscarForma(idRespaldo, "baja")

        ComboBox1.DataSource = formasParaCombo
        ComboBox1.ValueMember = "id"
        ComboBox1.DisplayMember = "descripcion"
        ' Leaves the bulk combo empty so no form is applied to all rows until the cashier picks
        ' one. SelectionChangeCommitted fires only on a user choice, not on this assignment.
        ComboBox1.SelectedIndex = -1
    End Sub

    Private Shared Function NuevaTablaFormas() As DataTable
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("descripcion", GetType(String))
        Return tabla
    End Function

    ' Id de la primera forma cuya descripción (sin acentos ni mayúsculas)
    ' contiene el fragmento; devuelve el respaldo si no hay coincidencia.
    Private Function BuscarForma(idRespaldo As Integer, fragmento As String) As Integer
        For Each fila As DataRow In formasParaRejilla.Rows
            If Normalizar(Convert.ToString(fila("descripcion"))).Contains(fragmento) Then
                Return Convert.ToInt32(fila("id"))
            End If
        Next
        Return idRespaldo
    End Function

    ' Descripción de una forma de pago por su id (para el ticket), tomada del
    ' catálogo; cadena vacía si no quedara ya capturada.
    Private Function DescripcionForma(id As Integer) As String
        For Each fila As DataRow In formasParaRejilla.Rows
            If Convert.ToInt32(fila("id")) = id Then
                Return Convert.ToString(fila("descripcion"))
            End If
        Next
        Return ""
    End Function

    ' Una forma de pago es "sin cobro" cuando en la descripción aparece "baja"
    ' (la regularización).
    Private Function EsFormaSinCobro(id As Integer) As Boolean
        ' Decided by description, not by id, so changing a catalog description changes how totals
        ' are split. An id missing from the catalog gives an empty description and counts as cash.
        Return Normalizar(DescripcionForma(id)).Contains("baja")
    End Function

    ' Minúsculas y sin acentos, para comparar nombres de formas sin tropiezos.
    Private Shared Function Normalizar(texto As String) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        Dim sb As New StringBuilder()
        ' FormD splits an accented letter into its base letter plus a non-spacing mark. Dropping
        ' the marks turns "Tránsito" into "transito".
        For Each ch As Char In texto.Normalize(NormalizationForm.FormD)
            If CharUnicodeInfo.GetUnicodeCategory(ch) <> UnicodeCategory.NonSpacingMark Then sb.Append(ch)
        Next
        Return sb.ToString().ToLowerInvariant()
    End Function

    ' Columnas de la rejilla: una casilla para marcar, el folio que vive en la
    ' tabla de recibos y el mes al que corresponde ese folio.
    Private Sub ConstruirColumnas()
        DataGridView1.AutoGenerateColumns = False
        DataGridView1.Columns.Clear()

        Dim estiloMoneda As New DataGridViewCellStyle() With {
            .Format = "C2",
            .Alignment = DataGridViewContentAlignment.MiddleRight
        }

        Dim colPagar As New DataGridViewCheckBoxColumn With {
            .Name = "pagar", .DataPropertyName = "pagar", .HeaderText = "Pagar", .Width = 45}
        Dim colId As New DataGridViewTextBoxColumn With {
            .Name = "id", .DataPropertyName = "id", .HeaderText = "Folio", .Width = 55, .ReadOnly = True}
        Dim colMes As New DataGridViewTextBoxColumn With {
            .Name = "MES_QUE_CUBRE", .DataPropertyName = "MES_QUE_CUBRE",
            .HeaderText = "Mes que cubre", .Width = 155, .ReadOnly = True}
        ' Columnas de solo lectura, informativas: la mensualidad completa, el
        ' descuento (si lo hay) y lo que de verdad se cobra en caja (calculado en
        ' la vista_recibos, que ya considera si se aplicó descuento).
        Dim colCantidad As New DataGridViewTextBoxColumn With {
            .Name = "cantidad", .DataPropertyName = "cantidad",
            .HeaderText = "Cantidad", .Width = 85, .ReadOnly = True,
            .DefaultCellStyle = estiloMoneda}
        Dim colDescuento As New DataGridViewTextBoxColumn With {
            .Name = "descuento_monto", .DataPropertyName = "descuento_monto",
            .HeaderText = "Descuento", .Width = 85, .ReadOnly = True,
            .DefaultCellStyle = estiloMoneda}
        Dim colImporte As New DataGridViewTextBoxColumn With {
            .Name = "total_a_pagar", .DataPropertyName = "total_a_pagar",
            .HeaderText = "A pagar", .Width = 85, .ReadOnly = True,
            .DefaultCellStyle = estiloMoneda}
        ' Columna editable del cobro: la forma de pago de ESE renglón. Cada fila
        ' del grid corresponde a un recibo, así que capturarla por renglón
        ' obliga a llevar la forma correcta mes por mes. Precargada desde que se
        ' llenan los recibos (el último de contado, los anteriores en Baja) y
        ' editable en el grid.
        ' Mono's combo cell neither shows a value's DisplayMember nor turns the chosen label back
        ' into its ValueMember, so the cell holds the form's description (forma_pago, as in
        ' vista_recibos) and CellValueChanged carries the choice back to forma_pago_id.
        Dim colForma As New DataGridViewComboBoxColumn With {
            .Name = "forma_pago", .DataPropertyName = "forma_pago",
            .HeaderText = "Forma de pago",
            .Width = 215, .DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton}
        colForma.Items.AddRange(formasParaRejilla.Rows.Cast(Of DataRow)().Select(Function(f) f("descripcion")).ToArray())

        DataGridView1.Columns.Add(colPagar)
        DataGridView1.Columns.Add(colId)
        DataGridView1.Columns.Add(colMes)
        DataGridView1.Columns.Add(colCantidad)
        DataGridView1.Columns.Add(colDescuento)
        DataGridView1.Columns.Add(colImporte)
        DataGridView1.Columns.Add(colForma)
    End Sub

    ' Llena el grid con los recibos reales del cliente desde vista_recibos.
    ' No toca fecha_pago ni cambia pagado/noPagado: solo agrega la columna de
    ' selección, propone la forma de pago por defecto y muestra al cliente.
    Private Sub CargarRecibosPendientes()
        ' Binding the new table raises CellValueChanged, and while this flag is true that handler
        ' returns early. The Finally clears the flag even if the query fails.
        cargando = True
        Try
            Dim dt As New DataTable()
            Using conexion As New MySqlConnection(cadenaConexion)
                conexion.Open()

                ' Same session setting as in Button1_Click; it must run on this connection before
                ' the SELECT.
                Dim configMes As New MySqlCommand("SET lc_time_names = 'es_MX'", conexion)
                configMes.ExecuteNonQuery()

                Dim query As New MySqlCommand(
                    "SELECT id, MES_QUE_CUBRE, cantidad, descuento_monto, total_a_pagar " &
                    "FROM vista_recibos WHERE cliente_id = @id AND fecha_pago IS NULL " &
                    "ORDER BY fecha_cargo ASC", conexion)
                query.Parameters.AddWithValue("@id", variables.idcliente)

                Dim da As New MySqlDataAdapter(query)
                da.Fill(dt)
            End Using

            ' Columnas propias de la captura, pobladas en memoria antes de mostrar.
            dt.Columns.Add("pagar", GetType(Boolean))
            dt.Columns.Add("forma_pago_id", GetType(Integer))
            dt.Columns.Add("forma_pago", GetType(String))

            ' Regla del negocio: quien viene a pagar trae el dinero contado
            ' (efectivo). El adeudo más reciente se liquida de contado; los
            ' anteriores se proponen en Baja (regularización). `dt` llega ordenado
            ' del más viejo al más nuevo, así que el último renglón va de contado y
            ' el resto en Baja.
            AplicarSugerencias(dt)

            tablaRecibos = dt
            DataGridView1.DataSource = tablaRecibos

            ' The grid is still bound when this runs, and the close is deferred until the current
            ' event finishes.
            If dt.Rows.Count = 0 Then
                MessageBox.Show(Me, "No hay pagos pendientes para este cliente.", "Aviso",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.BeginInvoke(New MethodInvoker(Sub() Me.Close()))
            End If
        Finally
            cargando = False
        End Try

        ActualizarResumen()
    End Sub

    ' Propone por defecto las formas de pago: el último adeudo de contado, los
    ' anteriores en Baja. No marca "pagar" ni toca fecha_pago.
    Private Sub AplicarSugerencias(dt As DataTable)
        Dim ultimo As Integer = dt.Rows.Count - 1
        For i As Integer = 0 To ultimo
            dt.Rows(i)("pagar") = False
            ' Rows go oldest to newest, so with three pending rows the forms become Baja, Baja,
            ' efectivo. If the catalog has no "efectiv" or no "baja" entry, that form falls back
            ' to the first catalog id.
            dt.Rows(i)("forma_pago_id") = If(i = ultimo, CObj(idFormaEfectivo), CObj(idFormaBaja))
            dt.Rows(i)("forma_pago") = DescripcionForma(CInt(dt.Rows(i)("forma_pago_id")))
        Next
    End Sub
    ' Propaga la selección de la columna "pagar". Marcar un adeudo marca también
    ' todos los más antiguos; desmarcarlo apaga todo a partir de él. No cambia
    ' la forma de pago ni toca fecha_pago.
    Private Sub PropagarSeleccion(fila As Integer)
        ajustandoSeleccion = True
        Try
            ' Keeps the marked rows a prefix of the oldest-first table. Marking row 2 also marks
            ' rows 0 and 1, and clearing row 1 clears row 1 and every later row. The flag set
            ' above makes the CellValueChanged events raised by these writes skip the propagation
            ' branch.
            If tablaRecibos.Rows(fila)("pagar") Then
                For i As Integer = 0 To fila - 1
                    tablaRecibos.Rows(i)("pagar") = True
                Next
            Else
                For i As Integer = fila To tablaRecibos.Rows.Count - 1
                    tablaRecibos.Rows(i)("pagar") = False
                Next
            End If
        Finally
            ajustandoSeleccion = False
        End Try
    End Sub
    ' Hace efectivo de inmediato el clic sobre la casilla "pagar".
    Private Sub DataGridView1_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView1.CurrentCellDirtyStateChanged
        ' Without this, a checkbox cell keeps its new value pending until the cell loses focus, so
        ' CellValueChanged would not fire on the click itself.
        If DataGridView1.IsCurrentCellDirty Then
            DataGridView1.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub
    Private Sub DataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        If cargando OrElse e.RowIndex < 0 OrElse tablaRecibos Is Nothing Then Return

        If DataGridView1.Columns(e.ColumnIndex).Name = "pagar" AndAlso Not ajustandoSeleccion Then
            ' Se difiere para no propagar con un valor a medias.
            Dim filaMarcada As Integer = e.RowIndex
            ' Deferred through the message queue so the checkbox value has settled in the bound
            ' row before it is read. The row index is copied into a local so the closure uses this
            ' event's row.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 PropagarSeleccion(filaMarcada)
                                                 ActualizarResumen()
                                             End Sub))
        Else
            ' Cambió la forma de pago de un renglón: su id sigue a la descripción elegida y se
            ' refleja el resumen.
            If DataGridView1.Columns(e.ColumnIndex).Name = "forma_pago" Then
                Dim fila As DataRowView = CType(DataGridView1.Rows(e.RowIndex).DataBoundItem, DataRowView)
                fila("forma_pago_id") = formasParaRejilla.Rows.Cast(Of DataRow)().First(Function(f) f("descripcion").Equals(fila("forma_pago")))("id")
            End If
            ActualizarResumen()
        End If
    End Sub

    Private Sub DataGridView1_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridView1.DataError
        ' Evita que un valor a medias dispare la ventana de error del grid.
        e.ThrowException = False
    End Sub

    ' Resumen del cobro siguiendo las reglas del negocio. A cobrar en caja se
    ' suman los renglones con forma de pago fáctica (efectivo, concertación,
    ' transferencia, cheque); lo regularizado sin cobro ("Baja", no se presentó)
    ' va aparte y no pasa por caja.
    Private Sub ActualizarResumen()
        If tablaRecibos Is Nothing Then Exit Sub

        Dim seleccionados As Integer = 0
        Dim totalCobrar As Decimal = 0
        Dim totalSinCobro As Decimal = 0
        For Each fila As DataRow In tablaRecibos.Rows
            If CBool(fila("pagar")) Then
                seleccionados += 1
                Dim importe As Decimal = ImporteDe(fila)
                If EsFormaSinCobro(CInt(fila("forma_pago_id"))) Then
                    totalSinCobro += importe
                Else
                    totalCobrar += importe
                End If
            End If
        Next

        Dim texto As String = String.Format("Renglones marcados: {0}", seleccionados) & vbCrLf &
            String.Format("A cobrar en caja: {0:C2}", totalCobrar)
        If totalSinCobro > 0 Then
            texto &= vbCrLf & String.Format("Regularizado sin cobro: {0:C2}", totalSinCobro)
        End If
        lblResumen.Text = texto
    End Sub

    ' Importe real de una fila de vista_recibos. total_a_pagar ya refleja el
    ' descuento aplicado (lo calcula la vista); si viene vacío cuenta como cero.
    Private Shared Function ImporteDe(fila As DataRow) As Decimal
        ' DBNull counts as zero in every total.
        If IsDBNull(fila("total_a_pagar")) Then
            Return 0
        End If
        Return Convert.ToDecimal(fila("total_a_pagar"))
    End Function
    Private Sub ComboBox1_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBox1.SelectionChangeCommitted
        If tablaRecibos Is Nothing OrElse ComboBox1.SelectedValue Is Nothing Then Exit Sub

        ' Si una celda del grid estaba en edición activa, se cierra y confirma
        ' primero, para que el cambio masivo no se pierda ni reviva el valor
        ' anterior al refrescar las filas.
        DataGridView1.EndEdit()

        ' Aplica la forma elegida a todos los recibos (marcados o no): es la
        ' captura masiva por si la mayoría pagó del mismo modo. Queda como punto
        ' de partida; se afina renglón por renglón en el grid.
        Dim idForma As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
        ' Applies to every row, marked or not, and overwrites per-row choices, including the
        ' suggested Baja/efectivo split.
        For Each fila As DataRow In tablaRecibos.Rows
            fila("forma_pago_id") = idForma
            fila("forma_pago") = DescripcionForma(idForma)
        Next
        DataGridView1.Refresh()
        ActualizarResumen()
    End Sub
    ' Abre el diálogo del descuento solo cuando el recibo seleccionado es el
    ' primer pendiente del cliente. Alcanza el adeudo más antiguo porque los recibos
    ' se cobran en orden: no hay forma de saldar un mes posterior mientras uno
    ' anterior siga sin liquidarse (la validación de aquí abajo lo garantiza).
    Private Sub btnDescuento_Click(sender As Object, e As EventArgs) Handles btnDescuento.Click
        If DataGridView1.CurrentRow Is Nothing Then
            MessageBox.Show(Me, "Selecciona un recibo pendiente.")
            Exit Sub
        End If

        ' The discount applies only to row 0, the oldest pending receipt.
        If DataGridView1.CurrentRow.Index <> 0 Then
            Dim mesMasAntiguo As String = DataGridView1.Rows(0).Cells("MES_QUE_CUBRE").Value.ToString()
            MessageBox.Show(Me,
                "Este cliente tiene un adeudo más antiguo pendiente (" & mesMasAntiguo & "). " &
                "Debes liquidarlo primero.",
                "Orden de pago", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim idRecibo As Integer = CInt(DataGridView1.CurrentRow.Cells("id").Value)
        Dim mesQueCubre As String = DataGridView1.CurrentRow.Cells("MES_QUE_CUBRE").Value.ToString()
        Dim cantidad As Decimal = CDec(DataGridView1.CurrentRow.Cells("cantidad").Value)

        Using dlg As New descuentoPago(idRecibo, variables.idcliente, mesQueCubre, cantidad)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' Reloads so total_a_pagar and descuento_monto show the discount stored by the
                ' dialog.
                CargarRecibosPendientes()
            End If
        End Using
    End Sub

    ' Los comprobantes Transferencia/Cheque marcados en esta venta se suben a la
    ' caja del rack apenas quedan registrados. Un comprobante que no sube no
    ' deshace el pago: la imagen queda en esta PC, en la cola pendiente.
    Private ReadOnly comprobantesPorSubir As New Dictionary(Of Integer, String)

    Private Sub SubirComprobantes()
        Dim atasco As Integer = 0
        For Each par In comprobantesPorSubir
            If Not ComprobantePago.Subir(par.Key, par.Value) Then
                atasco += 1
            End If
        Next
        ' Cleared even for failed uploads, which are left to ComprobantePago's pending queue.
        comprobantesPorSubir.Clear()
        ' Aprovecha la subida para vaciar también lo que pudo haberse quedado de
        ' pagos anteriores.
        Try
            ' Errors from the backlog upload are ignored so they do not hide the result of this
            ' charge.
            ComprobantePago.SubirPendientes()
        Catch
        End Try
        If atasco > 0 Then
            MessageBox.Show(Me,
                "El cobro quedo registrado, pero " & atasco & " comprobante(s) no se pudieron subir " &
                "a la caja del rack." & vbCrLf & vbCrLf &
                "La imagen NO se perdio: quedo guardada en esta PC y se va a subir sola en cuanto " &
                "haya conexion. Quedan " & ComprobantePago.Pendientes() & " esperando.",
                "Comprobante", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Sesion.BloqueadoPorSoloConsulta(Me, "cobrar") Then Return

        ' Clears anything left from an earlier attempt that failed or was cancelled.
        comprobantesPorSubir.Clear()
        ' Commits any pending grid edit so the selection below reads current values.
        DataGridView1.EndEdit()

        Dim aCobrar As List(Of DataRow) = SeleccionValidada()
        If aCobrar Is Nothing Then Exit Sub

        ' Date only, with the time stripped. The picker is disabled and set to now at load.
        Dim fechaPago As DateTime = DateTimePicker1.Value.Date
        If Not ConfirmarCobro(aCobrar) Then Exit Sub
        Dim cobroRegistrado As Boolean = False

        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()

                ' Los datos que concilia el departamento (banco, referencia,
                ' foto) se capturan AQUÍ, porque el dinero se recibió aquí. Una
                ' sola captura vale para todos los renglones que vinieron por el
                ' mismo canal, así que se pregunta por cada forma que trajo la
                ' mano, una vez.
                Dim refPorForma As New Dictionary(Of Integer, ReferenciaDePago)
                ' One reference is captured per distinct payment form among the selected rows.
                ' quedo is the sum for that form, so two transfer months of 350.00 are asked once
                ' for 700.00. Cancelling returns before the transaction begins, so nothing is
                ' written.
                For Each idf As Integer In (From f In aCobrar Select CInt(f("forma_pago_id"))).Distinct()
                    If Not ReferenciaPago.RequiereReferencia(idf) Then Continue For
                    Dim quedo As Decimal = Aggregate f In aCobrar
                                           Where CInt(f("forma_pago_id")) = idf
                                           Into Sum(ImporteDe(f))
                    Using dlg As New referenciaPagoDialogo(CInt(variables.idcliente),
                                                           TextBox2.Text.Trim(),
                                                           ReferenciaPago.DescripcionForma(idf),
                                                           quedo, idf)
                        If dlg.ShowDialog(Me) <> DialogResult.OK Then
                            MessageBox.Show(Me,
                                "El cobro se canceló: un pago que no entró en efectivo no se registra sin su respaldo.",
                                "Cobro", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return
                        End If
                        refPorForma(idf) = dlg.Referencia
                    End Using
                Next

                Using tran As MySqlTransaction = conexion.BeginTransaction()
                    Try
                        For Each fila As DataRow In aCobrar
                            Dim idRecibo As Integer = CInt(fila("id"))

                            ' Cobro puntual: gana solo el primero que lo confirme y NO
                            ' se toca pagado/noPagado.
                            Using cmdPago As New MySqlCommand(
                                "UPDATE pagos SET fecha_pago=@fecha, forma_pago=@forma, impreso='1' " &
                                "WHERE id=@id AND fecha_pago IS NULL", conexion, tran)
                                cmdPago.Parameters.AddWithValue("@fecha", fechaPago)
                                cmdPago.Parameters.AddWithValue("@forma", CInt(fila("forma_pago_id")))
                                cmdPago.Parameters.AddWithValue("@id", idRecibo)
                                If cmdPago.ExecuteNonQuery() = 0 Then
                                    Throw New InvalidOperationException(
                                        "El recibo " & idRecibo & " (" & fila("MES_QUE_CUBRE").ToString() & ") ya aparece cobrado." & vbCrLf &
                                        "No se registró ninguno de los pagos. Vuelve a abrir la pantalla de cobro.")
                                End If
                            End Using

                            ' Lo que no entró en efectivo queda atado a su respaldo
                            ' (banco, referencia y foto si hay).
                            Dim idf As Integer = CInt(fila("forma_pago_id"))
                            If refPorForma.ContainsKey(idf) Then
                                Dim idDeposito As Integer = ReferenciaPago.Guardar(
                                    conexion, tran, idRecibo, CInt(variables.idcliente), idf,
                                    refPorForma(idf), 0)
                                ' Every row with the same form shares one reference, so its image
                                ' is queued only once. It is keyed by the first deposit id that
                                ' saved it, and the queue is processed only after the commit.
                                If idDeposito > 0 AndAlso refPorForma(idf).RutaComprobante <> "" AndAlso
                                   Not comprobantesPorSubir.Values.Contains(refPorForma(idf).RutaComprobante) Then
                                    comprobantesPorSubir(idDeposito) = refPorForma(idf).RutaComprobante
                                End If
                            End If
                        Next

                        ' ult_pago representa el cobro efectivo del mes, no la
                        ' salida del corte, así que solo se actualiza aquí.
                        Using cmdCliente As New MySqlCommand("UPDATE cliente SET ult_pago=@fecha WHERE id=@idcliente", conexion, tran)
                            cmdCliente.Parameters.AddWithValue("@fecha", fechaPago)
                            cmdCliente.Parameters.AddWithValue("@idcliente", variables.idcliente)
                            cmdCliente.ExecuteNonQuery()
                        End Using

                        tran.Commit()
                        cobroRegistrado = True
                    Catch
                        ' Rolls back and rethrows to the outer handler. That handler shows the
                        ' message and leaves before the uploads, the reactivation and the receipt.
                        tran.Rollback()
                        Throw
                    End Try
                End Using

                ' Recibo: folio, mes, forma de pago e importe se leen directamente
                ' de la vista (total_a_pagar ya viene calculado con el descuento).
                Datos.Ejecutar(conexion, "SET lc_time_names = 'es_MX'", Nothing)

                ' Runs after the commit, so the receipt shows the payment form as stored, not as
                ' captured in the grid.
                ArmarRecibo(conexion, aCobrar)
            End Using

            datosRecibo("cliente") = TextBox2.Text
            datosRecibo("direccion") = TextBox3.Text
            datosRecibo("comunidad") = TextBox6.Text
            datosRecibo("telefono") = TextBox4.Text
            datosRecibo("celular") = TextBox5.Text
            datosRecibo("clave_cliente") = TextBox1.Text
            ' Stored in ISO form and read back with CDate when printing.
            datosRecibo("fecha_pago") = fechaPago.ToString("yyyy-MM-dd")
            ' Holidays of the payment year from now on, to be listed on the receipt.
            diasFestivos = ObtenerDiasFestivosVigentes(fechaPago.Year, DateTime.Now)
        Catch ex As Exception
            MessageBox.Show(Me, "Error: " & ex.Message)
            If cobroRegistrado Then
                SubirComprobantes()
                ReactivarTrasPago()
            End If
            Exit Sub
        End Try

        ' Cobro registrado. Ahora se suben a la caja del rack los comprobantes
        ' de Transferencia/Cheque que se capturaron en esta venta.
        SubirComprobantes()

        ' Si estaba suspendido por no pago y ya no le queda adeudo, se vuelve a
        ' habilitar. Va después de registrar el cobro.
        ReactivarTrasPago()

        ' The payment is already committed at this point. This only skips printing when no receipt
        ' row could be re-read.
        If lineasRecibo.Count = 0 Then
            MessageBox.Show(Me, "No se pudo preparar el recibo para impresión.")
            Exit Sub
        End If

        PrintPreviewDialog1.Document = PrintDocument1
        PrintPreviewDialog1.WindowState = FormWindowState.Maximized
        PrintPreviewDialog1.ShowDialog()

        ' Al cerrar la vista previa, cierra el formulario completo.
        Me.Close()
    End Sub

    ' Devuelve la selección del cobro siempre EN ORDEN cronológico (el grid ya
    ' viene del más antiguo al más nuevo). Regla del negocio: los adeudos se
    ' cobran en orden y no se puede saltar ninguno. Si hay algo marcado no puede
    ' haber huecos: no se acepta pagar el tercero sin antes el primero y el
    ' segundo, y cada recibo lleva su forma de pago. Devuelve Nothing si no se
    ' puede cobrar.
    Private Function SeleccionValidada() As List(Of DataRow)
        If tablaRecibos Is Nothing Then Return Nothing

        ' Rows keep table order, oldest first.
        Dim aCobrar As List(Of DataRow) = tablaRecibos.Rows.Cast(Of DataRow)().
                                              Where(Function(f) CBool(f("pagar"))).ToList()

        If aCobrar.Count = 0 Then
            MessageBox.Show(Me, "Marca en la columna 'Pagar' los meses que vas a cobrar.", "Sin selección", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Nothing
        End If

        ' Together with the count above, this check makes the marked rows exactly the first N rows
        ' of the table. With rows marked T, F, T the count is 2, row 1 fails the check and nothing
        ' is charged.
        For i As Integer = 0 To aCobrar.Count - 1
            If Not CBool(tablaRecibos.Rows(i)("pagar")) Then
                MessageBox.Show(Me, "Los recibos se cobran del más antiguo al más nuevo, sin saltarse ninguno.",
                                "Orden de pago", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If
        Next

        For Each fila As DataRow In aCobrar
            ' A row without a form blocks the whole charge.
            If IsDBNull(fila("forma_pago_id")) Then
                MessageBox.Show(Me, "Falta la forma de pago de " & fila("MES_QUE_CUBRE").ToString() & ".",
                                "Forma de pago", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If
        Next

        Return aCobrar
    End Function

    ' Desglose del cobro antes de registrarlo, para revisarlo antes de confirmar
    ' y evitar errores.
    Private Function ConfirmarCobro(aCobrar As List(Of DataRow)) As Boolean
        Dim desglose As New StringBuilder()
        Dim totalCobrar As Decimal = 0
        Dim totalSinCobro As Decimal = 0

        For Each fila As DataRow In aCobrar
            Dim importe As Decimal = ImporteDe(fila)
            ' DescripcionForma returns an empty string for an id not in the catalog, so such a row
            ' shows a blank form here.
            Dim formaDesc As String = DescripcionForma(CInt(fila("forma_pago_id")))
            desglose.AppendLine(String.Format("   {0}  —  {1}  —  {2:C2}", fila("MES_QUE_CUBRE"), formaDesc, importe))
            If EsFormaSinCobro(CInt(fila("forma_pago_id"))) Then
                totalSinCobro += importe
            Else
                totalCobrar += importe
            End If
        Next

        Dim texto As String = String.Format("Se van a registrar {0} recibo(s):", aCobrar.Count) & vbCrLf & vbCrLf &
            desglose.ToString() & vbCrLf &
            String.Format("A cobrar en caja: {0:C2}", totalCobrar)
        If totalSinCobro > 0 Then
            texto &= vbCrLf & String.Format("Regularizado sin cobro: {0:C2}", totalSinCobro)
        End If
        texto &= vbCrLf & vbCrLf & "¿Registrar y generar el recibo?"

        Return MessageBox.Show(texto, "Confirmar cobro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
    End Function

    ' Arma las líneas del recibo leyendo de vista_recibos por folio real: id y
    ' mes se toman directamente de la tabla, así que el folio impreso siempre es
    ' el que se le indicó al cliente al cargar sus recibos.
    Private Sub ArmarRecibo(conexion As MySqlConnection, aCobrar As List(Of DataRow))
        lineasRecibo.Clear()
        For Each fila As DataRow In aCobrar
            Dim idRecibo As Integer = CInt(fila("id"))
            Dim leer As DataTable = Datos.Consultar(conexion, "SELECT * FROM vista_recibos WHERE id=@id",
                                                    Datos.Parametros("@id", idRecibo))
            ' A receipt no longer found in the view is left off the printed receipt.
            If leer.Rows.Count = 0 Then Continue For

            Dim vista As DataRow = leer.Rows(0)
            ' Folio, mes, forma de pago e importe salen de la vista; si el renglón
            ' va sin cobro lo dice la captura. Las líneas del descuento (monto y
            ' días) se agregan solo si el recibo trajo un descuento aplicado.
            Dim linea As New LineaRecibo() With {
                .Folio = vista("id").ToString(),
                .Mes = vista("MES_QUE_CUBRE").ToString(),
                .FormaPago = vista("forma_pago").ToString(),
                .Importe = If(IsDBNull(vista("total_a_pagar")), 0, Convert.ToDecimal(vista("total_a_pagar"))),
                .SinCobro = EsFormaSinCobro(CInt(fila("forma_pago_id")))
            }
            Dim descuentoMonto As Decimal = If(IsDBNull(vista("descuento_monto")), 0, Convert.ToDecimal(vista("descuento_monto")))
            ' Discount lines are added only when a positive discount is stored. Otherwise
            ' DescuentoMonto stays 0 and DescuentoDias stays Nothing.
            If descuentoMonto > 0 Then
                linea.DescuentoMonto = descuentoMonto
                linea.DescuentoDias = vista("descuento_dias").ToString()
            End If
            lineasRecibo.Add(linea)
        Next
    End Sub

    ' Cliente al día = al cobrar levanta el corte. Aquí queda enganchado al pago,
    ' sin que el departamento tenga que venir a cortar. Si el router no responde
    ' se avisa al cobrar; nunca sin avisar.
    Private Sub ReactivarTrasPago()
        ' Runs after the commit. Every failure is reported as a warning and never undoes the
        ' payment.
        Try
            Dim idCliente As Integer
            ' Uses the client key shown in TextBox1. A non-numeric value skips reactivation with
            ' no message.
            If Not Integer.TryParse(TextBox1.Text.Trim(), idCliente) Then Return
            Dim resRe As ResultadoMikrotik = CorteAdeudo.ReactivarSiProcede(idCliente)
            ' Nothing returns without any message.
            If resRe Is Nothing Then Return
            If resRe.Exito Then
                MessageBox.Show(resRe.Mensaje, "Servicio reactivado",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me, "El pago quedó registrado, pero no se pudo reactivar el servicio:" &
                                vbCrLf & vbCrLf & resRe.Mensaje,
                                "Reactivación pendiente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "El pago quedó registrado, pero falló la reactivación automática: " & ex.Message &
                            vbCrLf & vbCrLf & "Revísalo en Red › Pendientes del router.",
                            "Reactivación pendiente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function ObtenerDiasFestivosVigentes(anio As Integer, fechaImpresion As Date) As List(Of String)
        Dim festivos As New List(Of String)
        Using conexion As New MySqlConnection(cadenaConexion)
            conexion.Open()

            ' The year filter limits the list to the payment year, and the date filter drops
            ' holidays already past at printing time.
            Dim sql As String = "SELECT fecha, descripcion FROM dias_festivos WHERE YEAR(fecha) = @anio AND fecha >= @fecha ORDER BY fecha"
            Dim cmd As New MySqlCommand(sql, conexion)
            cmd.Parameters.AddWithValue("@anio", anio)
            cmd.Parameters.AddWithValue("@fecha", fechaImpresion.Date)

            Using reader As MySqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim fecha As Date = reader.GetDateTime("fecha")
                    ' Weekday, day and month name in Spanish, independent of the PC's culture.
                    Dim texto As String = fecha.ToString("dddd dd 'de' MMMM", New System.Globalization.CultureInfo("es-MX"))
                    Dim desc As String = reader("descripcion").ToString()
                    festivos.Add(texto & ": " & desc)
                End While
            End Using
        End Using
        Return festivos
    End Function
    Private Sub PrintDocument1_BeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument1.BeginPrint
        ' Resets the row cursor for every print job, so the preview and a later print from it both
        ' start from the first row.
        lineaEnImpresion = 0
    End Sub
    Private Sub PrintDocument1_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim g As Graphics = e.Graphics
        Dim y As Integer = 50
        Using fuente As New Font("Arial", 10),
              fuentePequena As New Font("Arial", 8),
              fuenteNegrita As New Font("Arial", 10, FontStyle.Bold),
              fuenteGrande As New Font("Arial", 14, FontStyle.Bold)

        ' Logo
        If IO.File.Exists("C:\sistema\logo.png") Then
            Using logo As Image = Image.FromFile("C:\sistema\logo.png")
                g.DrawImage(logo, 50, y, 100, 100)
            End Using
        End If

        If esReimpresion Then
            g.DrawString("REIMPRESIÓN", fuenteGrande, Brushes.Black, 600, y)
        End If

        y += 110

        ' Cuadro superior (texto a la derecha del logo)
        Dim foliosTexto As String = String.Join(", ", lineasRecibo.Select(Function(l) l.Folio))
        Dim tituloFolio As String = If(lineasRecibo.Count = 1, "Folio: ", "Folios: ")

        g.DrawString(tituloFolio & foliosTexto, fuenteNegrita, Brushes.Black, 180, y)
        g.DrawString("Fecha de Pago: " & CDate(datosRecibo("fecha_pago")).ToString("dd/MM/yyyy"), fuente, Brushes.Black, 450, y)
        y += 20

        g.DrawString("Clave Cliente: " & datosRecibo("clave_cliente"), fuente, Brushes.Black, 180, y)
        g.DrawString("Teléfono: " & datosRecibo("telefono"), fuente, Brushes.Black, 450, y)
        y += 20

        g.DrawString("Nombre: " & datosRecibo("cliente"), fuente, Brushes.Black, 180, y)
        y += 20
        ' The line advances only when a mobile number is present.
        If Not String.IsNullOrWhiteSpace(datosRecibo("celular")) Then
            g.DrawString("Celular: " & datosRecibo("celular"), fuente, Brushes.Black, 450, y)
            y += 20
        End If

        g.DrawString("Dirección: " & datosRecibo("direccion"), fuente, Brushes.Black, 180, y)
        y += 20
        g.DrawString("Comunidad: " & datosRecibo("comunidad"), fuente, Brushes.Black, 180, y)
        y += 30

        ' Línea antes de los servicios
        g.DrawLine(Pens.Black, 50, y, 750, y)
        y += 10

        ' Encabezados de columnas
        g.DrawString("Mes que cubre", fuenteNegrita, Brushes.Black, 50, y)
        g.DrawString("Forma de pago", fuenteNegrita, Brushes.Black, 240, y)
        g.DrawString("Descuento", fuenteNegrita, Brushes.Black, 470, y)
        g.DrawString("Importe", fuenteNegrita, Brushes.Black, 620, y)
        y += 22

        ' Línea debajo de los encabezados
        g.DrawLine(Pens.Black, 50, y, 750, y)
        y += 8

        Dim hayDescuento As Boolean = lineasRecibo.Any(Function(l) l.DescuentoMonto > 0)
        Dim haySinCobro As Boolean = lineasRecibo.Any(Function(l) l.SinCobro)

        ' Cuerpo. total_a_pagar ya es el importe descontado, así que el total
        ' cobrado es la suma de los renglones con cobro.
        While lineaEnImpresion < lineasRecibo.Count
            ' Si ya no cabe otro renglón, se avisa que habrá otra página.
            If y > 830 Then
                e.HasMorePages = True
                Exit Sub
            End If

            Dim linea As LineaRecibo = lineasRecibo(lineaEnImpresion)
            g.DrawString(linea.Mes, fuente, Brushes.Black, 50, y)
            g.DrawString(linea.FormaPago, fuente, Brushes.Black, 240, y)
            If linea.DescuentoMonto > 0 Then
                ' "$ ###0.00" has no thousands separator, so 1234.5 prints as "$ 1234.50".
                g.DrawString("-" & Format(linea.DescuentoMonto, "$ ###0.00"), fuente, Brushes.Black, 470, y)
            Else
                g.DrawString("—", fuente, Brushes.Black, 470, y)
            End If
            If linea.SinCobro Then
                ' Sin cobro rows print in parentheses and are left out of the total below.
                g.DrawString("(" & Format(linea.Importe, "$ ###0.00") & ")", fuente, Brushes.Black, 620, y)
            Else
                g.DrawString(Format(linea.Importe, "$ ###0.00"), fuente, Brushes.Black, 620, y)
            End If
            y += 22
            lineaEnImpresion += 1
        End While

        ' Línea antes del total, con la misma separación que la de la sección de servicios
        e.HasMorePages = False
        y += 6
        g.DrawLine(Pens.Black, 50, y, 750, y)
        y += 12

        ' Total cobrado; lo regularizado sin cobro ("Baja") no forma parte de lo
        ' que queda en caja.
        Dim totalCobrado As Decimal
        ' Only rows with cash collection count. For example, 300 efectivo plus 300 Baja gives
        ' TOTAL COBRADO 300.00.
        totalCobrado = Aggregate l In lineasRecibo Where Not l.SinCobro Into Sum(l.Importe)

        g.DrawString("TOTAL COBRADO:", fuenteNegrita, Brushes.Black, 470, y)
        g.DrawString(Format(totalCobrado, "$ ###0.00"), fuenteGrande, Brushes.Black, 620, y - 4)
        y += 32

        ' Lo regularizado sin cobro se apunta aparte.
        If haySinCobro Then
            Dim totalSinCobro As Decimal
            totalSinCobro = Aggregate l In lineasRecibo Where l.SinCobro Into Sum(l.Importe)
            g.DrawString("( ) Importe regularizado sin cobro: " &
                         Format(totalSinCobro, "$ ###0.00"), fuentePequena, Brushes.Black, 50, y)
            y += 18
        End If

        ' Descuento por falla de servicio: solo se menciona si hubo alguno, con el
        ' número de días descontados y el monto. El recibo normal no lo tiene y así
        ' queda sin adornos.
        If hayDescuento Then
            For Each linea In lineasRecibo.Where(Function(x) x.DescuentoMonto > 0)
                g.DrawString("Descuento por falla de servicio en " & linea.Mes &
                             " (" & linea.DescuentoDias & " días): -" & Format(linea.DescuentoMonto, "$ ###0.00"),
                             fuentePequena, Brushes.Black, 50, y)
                y += 16
            Next
        End If

        ' Recado
        y += 14
        g.DrawString("Corte a partir del 3 de cada mes", fuente, Brushes.Black, 180, y)
        y += 40

        ' Días no laborables restantes (desde la fecha de impresión)
        If diasFestivos.Count > 0 Then
            g.DrawString("Días no laborables restantes de " & CDate(datosRecibo("fecha_pago")).Year, fuenteNegrita, Brushes.Black, 50, y)
            y += 20
            For Each dia In diasFestivos
                g.DrawString(dia, fuente, Brushes.Black, 50, y)
                y += 20
            Next
        End If
        End Using
    End Sub
End Class
