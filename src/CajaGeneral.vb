' Runs a two-tab cash window over the entradassalidas table. The first tab records money movements
' with no client. The second lists every movement of a chosen year and month, with or without a
' client, and lets the user correct one or set it to zero. The sign of an amount comes from its
' concept's tipo: 1 keeps the typed amount and any other value negates it, so the user always
' types a positive number. Load fills the concepts, the years and both grids, and each successful
' insert, correction or cancellation reloads both grids. Corrections and cancellations update the
' row and call CajaCorreccion.Registrar inside one transaction, match the row on both id and
' client, and append a timestamped note to the description instead of deleting anything.
Imports MySql.Data.MySqlClient

''' <summary>
''' The whole form is built in code by ConstruirInterfaz. The two tabs share the concept list, the
''' status label and the reload methods.
''' </summary>
Public Class CajaGeneral

    ' Caja efectivo: los movimientos de dinero que no son de un cliente (un
    ' ingreso que no es de nadie; un gasto de la operación). Aquí se registran,
    ' se corrigen y se anulan. Sin el concepto y a nombre de quién, el
    ' movimiento no se entiende.
    Private cargandoEdicion As Boolean

    ''' <summary>
    ''' Value of gastos_concepto.tipo that marks an income concept. Every other value counts as an
    ''' expense and is stored negative, including the 0 that CargarConceptos substitutes for NULL.
    ''' </summary>
    Private Const TipoIngreso As Integer = 1

    Public Sub New()
        ' All controls exist once the constructor returns. No query runs until the Load handler
        ' below.
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Text = "Caja: ingresos y egresos sin cliente"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(980, 660)
        MinimumSize = New Size(880, 600)

        pestanas = New TabControl() With {
            .Location = New Point(12, 12),
            .Size = New Size(956, 598),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom _
                      Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(pestanas)
        pestanas.TabPages.Add(ConstruirPestanaRegistro())
        pestanas.TabPages.Add(ConstruirPestanaMovimientos())

        lblEstado = New Label() With {
            .Location = New Point(12, 618),
            .Size = New Size(956, 30),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left _
                      Or AnchorStyles.Right
        }
        Controls.Add(lblEstado)

        ' Concepts load first so the editor combo can already be positioned by concepto_id when a
        ' row gets selected. Selecting the current year inside CargarAnios fires CargarMovimientos
        ' through the year combo's handler, so the last call here loads the list a second time.
        AddHandler Load, Sub()
                             MdiParent = MDIParent1
                             CargarConceptos()
                             CargarAnios()
                             CargarMovimientosDeHoy()
                             CargarMovimientos()
                         End Sub
    End Sub

    Private Function ConstruirPestanaRegistro() As TabPage
        Dim pestana = Sesion.NuevaPestana(pestanas, "Registrar movimiento")

        pestana.Controls.Add(New Label() With {
            .Text = "Movimientos de dinero que no son de un cliente: gastos de la operación y dinero" _
                    & " recibido por otra cosa." & vbCrLf _
                    & "Entran al corte de caja del día y al resumen mensual, igual que los cobros.",
            .Location = New Point(14, 12),
            .Size = New Size(900, 34),
            .ForeColor = Color.DimGray
        })

        ' This date is captured once, when the tab is built. The insert stamps DateTime.Now at the
        ' moment of saving.
        pestana.Controls.Add(New Label() With {
            .Text = $"Fecha: {Date.Today:dd/MM/yyyy} (hoy)",
            .Location = New Point(14, 52),
            .Size = New Size(260, 20),
            .ForeColor = Color.DimGray
        })

        pestana.Controls.Add(New Label() With {
            .Text = "Concepto:",
            .Location = New Point(14, 84),
            .Size = New Size(110, 20)
        })
        cboConcepto = New ComboBox() With {
            .Location = New Point(130, 80),
            .Size = New Size(300, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' MostrarTipo takes no parameters, and VB's relaxed delegates let it handle the event. It
        ' also runs when the data source is first bound, because binding selects the first
        ' concept.
        AddHandler cboConcepto.SelectedIndexChanged, AddressOf MostrarTipo
        pestana.Controls.Add(cboConcepto)
        lblTipo = New Label() With {
            .Location = New Point(444, 84),
            .Size = New Size(460, 20),
            .ForeColor = Color.DimGray
        }
        pestana.Controls.Add(lblTipo)

        pestana.Controls.Add(New Label() With {
            .Text = "A nombre de:",
            .Location = New Point(14, 118),
            .Size = New Size(110, 20)
        })
        ' The 80-character limit is shared with the editor's name box.
        txtBeneficiario = New TextBox() With {
            .Location = New Point(130, 114),
            .Size = New Size(300, 24),
            .MaxLength = 80
        }
        pestana.Controls.Add(txtBeneficiario)
        pestana.Controls.Add(New Label() With {
            .Text = "Quién recibe el dinero o de quién viene. Es lo único que identifica el movimiento.",
            .Location = New Point(444, 118),
            .Size = New Size(460, 20),
            .ForeColor = Color.DimGray
        })

        pestana.Controls.Add(New Label() With {
            .Text = "Cantidad:",
            .Location = New Point(14, 152),
            .Size = New Size(110, 20)
        })
        ' There is no input filter here. btnRegistrar_Click parses the text with Decimal.TryParse
        ' under the current culture and rejects anything not greater than zero.
        txtCantidad = New TextBox() With {
            .Location = New Point(130, 148),
            .Size = New Size(140, 24)
        }
        pestana.Controls.Add(txtCantidad)
        pestana.Controls.Add(New Label() With {
            .Text = "Siempre en positivo: el egreso se guarda en negativo solo, según el concepto.",
            .Location = New Point(284, 152),
            .Size = New Size(620, 20),
            .ForeColor = Color.DimGray
        })

        pestana.Controls.Add(New Label() With {
            .Text = "Descripción:",
            .Location = New Point(14, 186),
            .Size = New Size(110, 20)
        })
        txtDescripcion = New TextBox() With {
            .Location = New Point(130, 182),
            .Size = New Size(774, 70),
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pestana.Controls.Add(txtDescripcion)

        btnRegistrar = New Button() With {
            .Text = "Registrar movimiento",
            .Location = New Point(130, 262),
            .Size = New Size(220, 32)
        }
        AddHandler btnRegistrar.Click, AddressOf btnRegistrar_Click
        pestana.Controls.Add(btnRegistrar)

        pestana.Controls.Add(New Label() With {
            .Text = "Movimientos de hoy sin cliente:",
            .Location = New Point(14, 306),
            .Size = New Size(300, 20)
        })
        ' This grid is read-only and is refilled by CargarMovimientosDeHoy after every insert,
        ' correction or cancellation.
        dgvHoy = New DataGridView() With {
            .Location = New Point(14, 328),
            .Size = New Size(890, 200),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom _
                      Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pestana.Controls.Add(dgvHoy)

        Return pestana
    End Function

    Private Function ConstruirPestanaMovimientos() As TabPage
        Dim pestana = Sesion.NuevaPestana(pestanas, "Corregir movimientos")

        pestana.Controls.Add(New Label() With {
            .Text = "TODOS los movimientos de caja del periodo: los de la operación y los que se" _
                    & " capturaron desde la ficha de un cliente." & vbCrLf _
                    & "Aquí se corrigen y se cancelan. La columna Cliente dice de quién es cada uno;" _
                    & " en blanco, no es de nadie.",
            .Location = New Point(14, 10),
            .Size = New Size(900, 34),
            .ForeColor = Color.DimGray
        })

        pestana.Controls.Add(New Label() With {
            .Text = "Año:",
            .Location = New Point(14, 54),
            .Size = New Size(34, 20)
        })
        cboAnio = New ComboBox() With {
            .Location = New Point(52, 50),
            .Size = New Size(90, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' Any change of year reloads the list with the current month and search text.
        AddHandler cboAnio.SelectedIndexChanged, AddressOf CargarMovimientos
        pestana.Controls.Add(cboAnio)

        pestana.Controls.Add(New Label() With {
            .Text = "Mes:",
            .Location = New Point(154, 54),
            .Size = New Size(34, 20)
        })
        cboMes = New ComboBox() With {
            .Location = New Point(192, 50),
            .Size = New Size(130, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        cboMes.Items.Add("Todo el año")
        For mes As Integer = 1 To 12
            cboMes.Items.Add(NombreDelMes(mes))
        Next
        ' Abre en el mes de hoy.
        cboMes.SelectedIndex = Date.Today.Month
        ' The handler is attached only after the initial month is set, so building the tab does
        ' not trigger a reload.
        AddHandler cboMes.SelectedIndexChanged, AddressOf CargarMovimientos
        pestana.Controls.Add(cboMes)

        pestana.Controls.Add(New Label() With {
            .Text = "Buscar:",
            .Location = New Point(336, 54),
            .Size = New Size(50, 20)
        })
        txtBuscar = New TextBox() With {
            .Location = New Point(388, 50),
            .Size = New Size(220, 24)
        }
        ' Enter in the search box runs the same reload as the Buscar button.
        AddHandler txtBuscar.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then CargarMovimientos()
                                      End Sub
        pestana.Controls.Add(txtBuscar)
        Dim btnBuscar = New Button() With {
            .Text = "Buscar",
            .Location = New Point(616, 48),
            .Size = New Size(100, 28)
        }
        AddHandler btnBuscar.Click, AddressOf CargarMovimientos
        pestana.Controls.Add(btnBuscar)

        ' With single selection, CurrentRow is the one movement that the editor and both action
        ' buttons work on.
        dgvMovimientos = New DataGridView() With {
            .Location = New Point(14, 84),
            .Size = New Size(890, 240),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom _
                      Or AnchorStyles.Left Or AnchorStyles.Right
        }
        ' Each selection change refills the editor below from the new current row.
        AddHandler dgvMovimientos.SelectionChanged, AddressOf dgvMovimientos_SelectionChanged
        pestana.Controls.Add(dgvMovimientos)

        lblTotales = New Label() With {
            .Location = New Point(14, 330),
            .Size = New Size(890, 20),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left _
                      Or AnchorStyles.Right
        }
        pestana.Controls.Add(lblTotales)

        Dim grupoEdicion = New GroupBox() With {
            .Text = "Corregir el movimiento seleccionado",
            .Location = New Point(14, 354),
            .Size = New Size(890, 190),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left _
                      Or AnchorStyles.Right
        }
        pestana.Controls.Add(grupoEdicion)

        grupoEdicion.Controls.Add(New Label() With {
            .Text = "Fecha:",
            .Location = New Point(14, 30),
            .Size = New Size(100, 20)
        })
        ' Only the date is displayed, but the whole Value is written back on save. The time loaded
        ' from the row therefore stays with it unless the user changes it.
        dtpFechaEdicion = New DateTimePicker() With {
            .Location = New Point(120, 26),
            .Size = New Size(140, 24),
            .Format = DateTimePickerFormat.Short
        }
        grupoEdicion.Controls.Add(dtpFechaEdicion)

        grupoEdicion.Controls.Add(New Label() With {
            .Text = "Concepto:",
            .Location = New Point(284, 30),
            .Size = New Size(70, 20)
        })
        ' This combo is bound to its own copy of the concept table (see CargarConceptos), so
        ' choosing here does not move the registration combo.
        cboConceptoEdicion = New ComboBox() With {
            .Location = New Point(358, 26),
            .Size = New Size(280, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        grupoEdicion.Controls.Add(cboConceptoEdicion)

        grupoEdicion.Controls.Add(New Label() With {
            .Text = "Cantidad:",
            .Location = New Point(660, 30),
            .Size = New Size(64, 20)
        })
        ' Shows the absolute amount. btnGuardar_Click re-derives the sign from the concept chosen
        ' here.
        txtCantidadEdicion = New TextBox() With {
            .Location = New Point(728, 26),
            .Size = New Size(120, 24)
        }
        grupoEdicion.Controls.Add(txtCantidadEdicion)

        ' The caption reads "Cliente:" for rows linked to a client (see MostrarDeQuien).
        lblDeQuienEdicion = New Label() With {
            .Text = "A nombre de:",
            .Location = New Point(14, 64),
            .Size = New Size(100, 20)
        }
        grupoEdicion.Controls.Add(lblDeQuienEdicion)
        ' Becomes read-only for client rows, whose owner is never rewritten from this form.
        txtBeneficiarioEdicion = New TextBox() With {
            .Location = New Point(120, 60),
            .Size = New Size(280, 24),
            .MaxLength = 80
        }
        grupoEdicion.Controls.Add(txtBeneficiarioEdicion)
        lblDeQuienAviso = New Label() With {
            .Location = New Point(410, 64),
            .Size = New Size(438, 20),
            .ForeColor = Color.DimGray,
            .Visible = False
        }
        grupoEdicion.Controls.Add(lblDeQuienAviso)

        grupoEdicion.Controls.Add(New Label() With {
            .Text = "Descripción:",
            .Location = New Point(14, 96),
            .Size = New Size(100, 20)
        })
        txtDescripcionEdicion = New TextBox() With {
            .Location = New Point(120, 92),
            .Size = New Size(728, 50),
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        grupoEdicion.Controls.Add(txtDescripcionEdicion)

        btnGuardar = New Button() With {
            .Text = "Guardar cambios",
            .Location = New Point(120, 150),
            .Size = New Size(180, 30),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        AddHandler btnGuardar.Click, AddressOf btnGuardar_Click
        grupoEdicion.Controls.Add(btnGuardar)
        ' Sets the amount to zero and keeps the row, leaving a note in its description.
        btnCancelarMovimiento = New Button() With {
            .Text = "Cancelar movimiento (dejarlo en cero)",
            .Location = New Point(312, 150),
            .Size = New Size(260, 30),
            .ForeColor = Color.Firebrick,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        AddHandler btnCancelarMovimiento.Click, AddressOf btnCancelarMovimiento_Click
        grupoEdicion.Controls.Add(btnCancelarMovimiento)

        Return pestana
    End Function

    Private Sub CargarConceptos()
        Try
            ' A NULL tipo comes back as 0, so such concepts read as expenses. Sorting by tipo
            ' first keeps concepts of the same kind together.
            Dim conceptos = Datos.Consultar("SELECT id, descripcion, COALESCE(tipo, 0) AS tipo" &
                " FROM gastos_concepto ORDER BY tipo, descripcion", Nothing)
            cboConcepto.DisplayMember = "descripcion"
            cboConcepto.ValueMember = "id"
            ' Binding the DataSource selects the first concept and raises SelectedIndexChanged.
            cboConcepto.DataSource = conceptos
            cboConceptoEdicion.DisplayMember = "descripcion"
            cboConceptoEdicion.ValueMember = "id"
            ' Two combos bound to the same DataTable share one CurrencyManager in the form's
            ' BindingContext, so picking a concept in one would move the other. The copy keeps
            ' them independent.
            cboConceptoEdicion.DataSource = conceptos.Copy()
            ' Called explicitly so the hint label matches the first concept even if binding raised
            ' no selection event.
            MostrarTipo()
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los conceptos: " & ex.Message, True)
        End Try
    End Sub

    Private Sub CargarAnios()
        Try
            ' Only years that have movements are offered, newest first.
            Dim anios = Datos.Consultar("SELECT DISTINCT YEAR(fecha) AS anio FROM entradassalidas
                  WHERE fecha IS NOT NULL ORDER BY anio DESC", Nothing)
            cboAnio.Items.Clear()
            For Each fila As DataRow In anios.Rows
                cboAnio.Items.Add(Convert.ToInt32(fila("anio")))
            Next
            ' Adds the current year at the top when it has no movement yet, so it can still be
            ' selected and new entries appear.
            If Not cboAnio.Items.Contains(Date.Today.Year) Then
                cboAnio.Items.Insert(0, Date.Today.Year)
            End If
            cboAnio.SelectedItem = Date.Today.Year
            ' Falls back to the first year when the current year could not be selected.
            If cboAnio.SelectedIndex < 0 AndAlso cboAnio.Items.Count > 0 Then
                cboAnio.SelectedIndex = 0
            End If
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los años: " & ex.Message, True)
        End Try
    End Sub

    Private Sub CargarMovimientosDeHoy()
        Try
            ' Lists only non-client movements from today. The name prefers beneficiario over
            ' nombre, and newest inserts come first by id.
            dgvHoy.DataSource = Datos.Consultar(
                "SELECT e.fecha AS hora, COALESCE(g.descripcion, '(sin concepto)') AS concepto,
                        COALESCE(e.beneficiario, e.nombre, '') AS a_nombre_de,
                        e.cantidad, COALESCE(e.descripcion, '') AS descripcion
                   FROM entradassalidas e
                   LEFT JOIN gastos_concepto g ON g.id = e.concepto_id
                  WHERE e.cliente_id IS NULL AND DATE(e.fecha) = @hoy
                  ORDER BY e.id DESC", Datos.Parametros("@hoy", Date.Today))
            ' Only the time is shown, since every row here is from today.
            DarFormato(dgvHoy, "hora", "HH:mm")
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los movimientos de hoy: " & ex.Message, True)
        End Try
    End Sub

    Private Sub CargarMovimientos()
        ' Returns without querying while no year is selected, which can happen while CargarAnios
        ' clears and refills the combo.
        If cboAnio Is Nothing OrElse cboAnio.SelectedItem Is Nothing Then Return
        Try
            Dim anio As Integer = Convert.ToInt32(cboAnio.SelectedItem)
            Dim mes As Integer = cboMes.SelectedIndex
            Dim filtro As String = txtBuscar.Text.Trim()
            ' Unlike the today grid, this query includes client movements. de_quien prefers the
            ' client's name, then beneficiario, then nombre, and cliente is blank when there is
            ' none. An empty @filtro switches the search off. Otherwise a row matches when the
            ' text appears inside any name or description, or equals the client id exactly. For
            ' example, "12" finds client 12 and any text containing 12.
            Dim movimientos = Datos.Consultar(
                "SELECT e.id, e.fecha,
                        COALESCE(CAST(e.cliente_id AS CHAR), '') AS cliente,
                        COALESCE(c.nombre, e.beneficiario, e.nombre, '') AS de_quien,
                        COALESCE(g.descripcion, '(sin concepto)') AS concepto,
                        e.cantidad, COALESCE(e.descripcion, '') AS descripcion,
                        e.concepto_id, e.cliente_id
                   FROM entradassalidas e
                   LEFT JOIN gastos_concepto g ON g.id = e.concepto_id
                   LEFT JOIN cliente c ON c.id = e.cliente_id
                  WHERE YEAR(e.fecha) = @anio
                    AND (@mes = 0 OR MONTH(e.fecha) = @mes)
                    AND (@filtro = '' OR e.beneficiario LIKE @like OR e.nombre LIKE @like
                         OR c.nombre LIKE @like OR e.descripcion LIKE @like
                         OR g.descripcion LIKE @like OR CAST(e.cliente_id AS CHAR) = @filtro)
                  ORDER BY e.fecha DESC, e.id DESC",
                Datos.Parametros("@anio", anio, "@mes", mes,
                                 "@filtro", filtro, "@like", "%" & filtro & "%"))
            dgvMovimientos.DataSource = movimientos
            ' id, concepto_id and cliente_id are hidden but stay in the bound rows, because the
            ' editor and both updates read them from there.
            If dgvMovimientos.Columns.Contains("id") Then dgvMovimientos.Columns("id").Visible = False
            If dgvMovimientos.Columns.Contains("concepto_id") Then dgvMovimientos.Columns("concepto_id").Visible = False
            If dgvMovimientos.Columns.Contains("cliente_id") Then dgvMovimientos.Columns("cliente_id").Visible = False
            Rotular(dgvMovimientos, "fecha", "Fecha")
            Rotular(dgvMovimientos, "cliente", "Cliente")
            Rotular(dgvMovimientos, "de_quien", "De quién")
            Rotular(dgvMovimientos, "concepto", "Concepto")
            Rotular(dgvMovimientos, "cantidad", "Cantidad")
            Rotular(dgvMovimientos, "descripcion", "Descripción")
            ' Gives the short client-id column a fixed narrow width instead of letting Fill widen
            ' it.
            If dgvMovimientos.Columns.Contains("cliente") Then
                dgvMovimientos.Columns("cliente").AutoSizeMode =
                    DataGridViewAutoSizeColumnMode.None
                dgvMovimientos.Columns("cliente").Width = 64
            End If
            DarFormato(dgvMovimientos, "fecha", "dd/MM/yyyy HH:mm")

            ' Non-negative amounts count as entradas and negative ones as salidas, by absolute
            ' value. For rows of 500, -200 and a cancelled 0, the label reads 3 movements,
            ' entradas 500, salidas 200, neto 300.
            Dim entradas As Decimal = 0
            Dim salidas As Decimal = 0
            For Each fila As DataRow In movimientos.Rows
                If Not fila.IsNull("cantidad") Then
                    Dim c As Decimal = Convert.ToDecimal(fila("cantidad"))
                    If c >= 0 Then
                        entradas += c
                    Else
                        salidas += -c
                    End If
                End If
            Next
            ' C2 formats with the current culture's currency symbol and separators.
            lblTotales.Text = $"{movimientos.Rows.Count} movimiento(s): entradas {entradas:C2}," _
                & $" salidas {salidas:C2}, neto {entradas - salidas:C2}."
            ' Refills the editor from the row left current after every reload (or clears it when
            ' there is none), so nothing from a previous row stays in it.
            dgvMovimientos_SelectionChanged(dgvMovimientos, EventArgs.Empty)
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los movimientos: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Skips columns the result does not have instead of throwing.
    ''' </summary>
    Private Sub Rotular(rejilla As DataGridView, columna As String, encabezado As String)
        If rejilla.Columns.Contains(columna) Then
            rejilla.Columns(columna).HeaderText = encabezado
        End If
    End Sub

    ''' <summary>
    ''' Both grids use this. Each has a cantidad column, which gets currency format and right
    ''' alignment.
    ''' </summary>
    Private Sub DarFormato(rejilla As DataGridView, columnaFecha As String, formato As String)
        If rejilla.Columns.Contains(columnaFecha) Then
            rejilla.Columns(columnaFecha).DefaultCellStyle.Format = formato
        End If
        If rejilla.Columns.Contains("cantidad") Then
            rejilla.Columns("cantidad").DefaultCellStyle.Format = "C2"
            rejilla.Columns("cantidad").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
    End Sub

    Private Sub MostrarTipo()
        ' Reads the selected row's tipo. With nothing selected, it clears the hint.
        Dim seleccion = TryCast(cboConcepto.SelectedItem, DataRowView)
        If seleccion Is Nothing Then
            lblTipo.Text = ""
            Return
        End If
        If EsIngreso(seleccion.Row) Then
            lblTipo.Text = "Es un INGRESO: suma al corte del día."
            lblTipo.ForeColor = Color.DarkGreen
        Else
            lblTipo.Text = "Es un EGRESO: se guarda en negativo y resta del corte del día."
            lblTipo.ForeColor = Color.Firebrick
        End If
    End Sub

    ''' <summary>
    ''' A NULL or any value other than TipoIngreso means expense.
    ''' </summary>
    Private Function EsIngreso(fila As DataRow) As Boolean
        Return Not fila.IsNull("tipo") AndAlso
            Convert.ToInt32(fila("tipo")) = TipoIngreso
    End Function

    Private Sub btnRegistrar_Click(sender As Object, e As EventArgs)
        ' The read-only session check runs before any validation or prompt.
        If Sesion.BloqueadoPorSoloConsulta(Me, "registrar movimientos de caja") Then Return

        Dim concepto = TryCast(cboConcepto.SelectedItem, DataRowView)
        If concepto Is Nothing Then
            MostrarEstado("Elige el concepto del movimiento.", True)
            Return
        End If
        ' A name is required because nothing else identifies a movement without a client. The same
        ' text goes into both nombre and beneficiario.
        Dim nombre = txtBeneficiario.Text.Trim()
        If nombre = "" Then
            MostrarEstado("Captura a nombre de quién va: sin eso, el movimiento queda " _
                & "sin nadie que lo identifique.", True)
            txtBeneficiario.Focus()
            Return
        End If
        Dim cantidad As Decimal
        ' Rejects text that is not a number, zero and negative values. The sign is applied later
        ' from the concept.
        If Not Decimal.TryParse(txtCantidad.Text.Trim(), cantidad) OrElse cantidad <= 0 Then
            MostrarEstado("La cantidad debe ser un número mayor a cero.", True)
            txtCantidad.Focus()
            Return
        End If

        Dim ingreso As Boolean = EsIngreso(concepto.Row)
        Dim nombreConcepto As String = Convert.ToString(concepto.Row("descripcion"))
        ' Shows the kind of movement derived from the concept, so the user sees whether the amount
        ' will add or subtract before confirming.
        Dim confirmar = MessageBox.Show(Me,
            $"{If(ingreso, "INGRESO", "EGRESO")} de {cantidad:C2} por {nombreConcepto}." & vbCrLf _
            & $"A nombre de: {nombre}" & vbCrLf & vbCrLf _
            & $"Queda con fecha de hoy ({Date.Today:dd/MM/yyyy}) y entra al corte de caja de hoy. ¿Continuar?",
            "Caja: movimiento sin cliente", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If confirmar <> DialogResult.Yes Then Return

        ' For example, 150 typed with an expense concept is stored as -150.
        Dim monto As Decimal = If(ingreso, cantidad, -cantidad)
        Try
            ' cliente_id is always NULL here, which is what places the row in the today grid.
            Datos.Ejecutar(
                "INSERT INTO entradassalidas
                    (cliente_id, nombre, beneficiario, concepto_id, cantidad, descripcion, fecha)
                 VALUES (NULL, @nombre, @beneficiario, @concepto, @cantidad, @descripcion, @fecha)",
                Datos.Parametros(
                    "@nombre", nombre,
                    "@beneficiario", nombre,
                    "@concepto", Convert.ToInt32(concepto.Row("id")),
                    "@cantidad", monto, "@descripcion", txtDescripcion.Text.Trim(),
                    "@fecha", DateTime.Now))
            ' The fields are cleared only after a successful insert, so a failed one keeps the
            ' typed data for another try. The concept selection is kept.
            txtBeneficiario.Clear()
            txtCantidad.Clear()
            txtDescripcion.Clear()
            txtBeneficiario.Focus()
            ' Reloads both grids so the new row appears in the today list and in the totals.
            CargarMovimientosDeHoy()
            CargarMovimientos()
            MostrarEstado($"Registrado: {If(ingreso, "ingreso", "egreso")} de {cantidad:C2} " _
                & $"por {nombreConcepto}.", False)
        Catch ex As Exception
            MostrarEstado("No se pudo registrar el movimiento: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the editor from the current row, or clears it when there is none. CargarMovimientos
    ''' also calls it directly after every reload.
    ''' </summary>
    Private Sub dgvMovimientos_SelectionChanged(sender As Object, e As EventArgs)
        Dim fila = FilaSeleccionada()
        If fila Is Nothing Then
            LimpiarEdicion()
            Return
        End If
        ' Raised while the fields are being filled. btnGuardar_Click returns early while it is
        ' set, and the Finally block lowers it even if a conversion throws.
        cargandoEdicion = True
        Try
            ' A NULL fecha or concepto_id leaves the picker or combo at its previous value.
            If Not fila.IsNull("fecha") Then
                dtpFechaEdicion.Value = Convert.ToDateTime(fila("fecha"))
            End If
            If Not fila.IsNull("concepto_id") Then
                cboConceptoEdicion.SelectedValue = Convert.ToInt32(fila("concepto_id"))
            End If
            ' For client rows this is the client's name from the join. It is only displayed,
            ' because the client update never writes beneficiario.
            txtBeneficiarioEdicion.Text = Convert.ToString(fila("de_quien"))
            txtDescripcionEdicion.Text = Convert.ToString(fila("descripcion"))
            MostrarDeQuien(fila)
            Dim monto As Decimal = If(fila.IsNull("cantidad"), 0D, Convert.ToDecimal(fila("cantidad")))
            ' The amount is shown unsigned: -150 appears as "150.00".
            txtCantidadEdicion.Text = Math.Abs(monto).ToString("0.00")
        Finally
            cargandoEdicion = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns the DataRow behind the current grid row, or Nothing when there is no current row, it
    ''' is not bound to a DataRowView, or its id is NULL.
    ''' </summary>
    Private Function FilaSeleccionada() As DataRow
        If dgvMovimientos.CurrentRow Is Nothing Then Return Nothing
        Dim fila = TryCast(dgvMovimientos.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing OrElse fila.Row.IsNull("id") Then Return Nothing
        Return fila.Row
    End Function

    ' De quién es un movimiento de cliente no se cambia desde aquí.
    Private Sub MostrarDeQuien(fila As DataRow)
        ' A row counts as a client movement whenever cliente_id is not NULL.
        Dim ligado As Boolean = Not fila.IsNull("cliente_id")
        txtBeneficiarioEdicion.ReadOnly = ligado
        txtBeneficiarioEdicion.BackColor = If(ligado, SystemColors.Control, SystemColors.Window)
        lblDeQuienEdicion.Text = If(ligado, "Cliente:", "A nombre de:")
        lblDeQuienAviso.Visible = ligado
        If ligado Then
            lblDeQuienAviso.Text = $"Movimiento del cliente {Convert.ToInt32(fila("cliente_id"))}:" _
                & " de quién es no se cambia aquí."
        End If
    End Sub

    ''' <summary>
    ''' Returns the reason, or "" to tell the caller to stop. InputBox gives "" on Cancel, so
    ''' cancelling ends silently, while a reason that is too short also shows a message.
    ''' </summary>
    Private Function PedirMotivo(titulo As String, sugerencia As String) As String
        Dim motivo As String = InputBox("¿Por qué? Esto se guarda y se avisa junto con el cambio." & vbCrLf & vbCrLf _
                                        & "Ejemplo: " & sugerencia, titulo).Trim()
        ' The length is measured after Trim. "error" (5 characters) passes, and "mal" (3) is
        ' rejected.
        If motivo.Length < 5 Then
            If motivo <> "" Then MostrarEstado("El motivo está muy corto: escribe qué pasó. No se hizo nada.", True)
            Return ""
        End If
        Return motivo
    End Function

    Private Function ClienteDe(fila As DataRow) As Object
        If fila.IsNull("cliente_id") Then Return Nothing
        Return Convert.ToInt32(fila("cliente_id"))
    End Function

    ''' <summary>
    ''' Builds the text inserted after the movement number in the confirmation messages. It is empty
    ''' for non-client rows.
    ''' </summary>
    Private Function DeQuienDice(fila As DataRow) As String
        If fila.IsNull("cliente_id") Then Return ""
        Return $" del cliente {Convert.ToInt32(fila("cliente_id"))} ({Convert.ToString(fila("de_quien"))})"
    End Function

    ''' <summary>
    ''' Resets only the text fields and the name labels to the non-client state. The date picker and
    ''' the concept combo keep their last values.
    ''' </summary>
    Private Sub LimpiarEdicion()
        cargandoEdicion = True
        Try
            txtBeneficiarioEdicion.Clear()
            txtCantidadEdicion.Clear()
            txtDescripcionEdicion.Clear()
            txtBeneficiarioEdicion.ReadOnly = False
            txtBeneficiarioEdicion.BackColor = SystemColors.Window
            lblDeQuienEdicion.Text = "A nombre de:"
            lblDeQuienAviso.Visible = False
        Finally
            cargandoEdicion = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same validation as registration on the editor fields, then confirms, asks for a
    ''' reason and updates the row in a transaction.
    ''' </summary>
    Private Sub btnGuardar_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "corregir movimientos de caja") Then Return
        ' Ignores the click while the editor is being filled from a row.
        If cargandoEdicion Then Return
        Dim fila = FilaSeleccionada()
        If fila Is Nothing Then
            MostrarEstado("Selecciona en la lista el movimiento que vas a corregir.", True)
            Return
        End If
        Dim concepto = TryCast(cboConceptoEdicion.SelectedItem, DataRowView)
        If concepto Is Nothing Then
            MostrarEstado("Elige el concepto del movimiento.", True)
            Return
        End If

        ' Client rows skip the name check because their update does not write the name.
        Dim esDeCliente As Boolean = Not fila.IsNull("cliente_id")
        Dim nombre As String = txtBeneficiarioEdicion.Text.Trim()
        If Not esDeCliente AndAlso nombre = "" Then
            MostrarEstado("Captura a nombre de quién va el movimiento.", True)
            txtBeneficiarioEdicion.Focus()
            Return
        End If
        Dim cantidad As Decimal
        If Not Decimal.TryParse(txtCantidadEdicion.Text.Trim(), cantidad) OrElse cantidad <= 0 Then
            MostrarEstado("La cantidad debe ser un número mayor a cero.", True)
            txtCantidadEdicion.Focus()
            Return
        End If

        Dim idMovimiento As Integer = Convert.ToInt32(fila("id"))
        ' antes is taken from the loaded list, not re-read from the database. The WHERE on id and
        ' client is the only check that the row still matches.
        Dim antes As Decimal = If(fila.IsNull("cantidad"), 0D, Convert.ToDecimal(fila("cantidad")))
        Dim conceptoActual As String = Convert.ToString(fila("concepto"))
        Dim conceptoNuevo As String = Convert.ToString(concepto.Row("descripcion"))
        ' The sign follows the new concept. Switching a 200 income to an expense concept stores
        ' -200.
        Dim montoNuevo As Decimal = If(EsIngreso(concepto.Row), cantidad, -cantidad)

        ' Button2 makes No the default, so pressing Enter does not apply the change.
        Dim confirmar = MessageBox.Show(Me,
            $"Se va a corregir el movimiento {idMovimiento}{DeQuienDice(fila)}:" & vbCrLf _
            & $"  {conceptoActual} {antes:C2}" & vbCrLf _
            & $"  {conceptoNuevo} {montoNuevo:C2}" & vbCrLf & vbCrLf _
            & "Cambia el corte de caja de su día y el resumen del mes. ¿Continuar?",
            "Corregir movimiento", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation,
            MessageBoxDefaultButton.Button2)
        If confirmar <> DialogResult.Yes Then Return

        ' The reason is asked for only after confirmation, and an empty result cancels with
        ' nothing written.
        Dim motivo As String = PedirMotivo("Corregir el movimiento " & CStr(idMovimiento),
                                           "se capturó con el concepto equivocado")
        If motivo = "" Then Return

        ' Client rows use the statement that leaves beneficiario and nombre alone. Both statements
        ' filter by id and by client.
        Try
            ' El WHERE lleva cliente_id <=> @cliente: si el movimiento ya no es
            ' de quien estaba en la lista, no se toca.
            Dim sql As String = If(esDeCliente,
                "UPDATE entradassalidas
                    SET fecha = @fecha, concepto_id = @concepto, cantidad = @cantidad,
                        descripcion = @descripcion
                  WHERE id = @id AND cliente_id <=> @cliente",
                "UPDATE entradassalidas
                    SET fecha = @fecha, concepto_id = @concepto, cantidad = @cantidad,
                        beneficiario = @beneficiario, nombre = @beneficiario, descripcion = @descripcion
                  WHERE id = @id AND cliente_id <=> @cliente")
            Dim actualizados As Integer
            ' The update and its correction record commit together or not at all.
            Using conexion = Datos.AbrirConexion()
                Using tran = conexion.BeginTransaction()
                    Try
                        ' The note is appended to the editor's description text, which already
                        ' holds any earlier notes loaded from the row.
                        actualizados = Datos.Ejecutar(conexion, tran, sql,
                            Datos.Parametros(
                                "@fecha", dtpFechaEdicion.Value,
                                "@concepto", Convert.ToInt32(concepto.Row("id")),
                                "@cantidad", montoNuevo, "@beneficiario", nombre,
                                "@descripcion", ConHuella(txtDescripcionEdicion.Text,
                                    $"corregido: {conceptoActual} {antes:C2} → {conceptoNuevo} {montoNuevo:C2}"),
                                "@id", idMovimiento, "@cliente", ClienteDe(fila)))
                        ' Nothing is recorded when the WHERE matched no row.
                        If actualizados > 0 Then
                            CajaCorreccion.Registrar(conexion, tran, idMovimiento, ClienteDe(fila),
                                Convert.ToString(fila("de_quien")), conceptoNuevo, "CORREGIDO",
                                antes, montoNuevo, dtpFechaEdicion.Value, motivo)
                        End If
                        tran.Commit()
                    Catch
                        ' A failed rollback is swallowed so that the original exception is the one
                        ' rethrown to the outer Catch.
                        Try : tran.Rollback() : Catch : End Try
                        Throw
                    End Try
                End Using
            End Using
            ' The reload runs after commit and refills the editor through SelectionChanged.
            CargarMovimientos()
            CargarMovimientosDeHoy()
            ' Zero rows means the id no longer exists or its client changed since the list was
            ' loaded.
            If actualizados = 0 Then
                MostrarEstado($"El movimiento {idMovimiento} ya no es el que estaba en la lista:" _
                    & " no se corrigió nada. Vuelve a buscarlo.", True)
            Else
                MostrarEstado($"Movimiento {idMovimiento} corregido. Se avisa por Telegram con el detalle.", False)
            End If
        Catch ex As Exception
            MostrarEstado("No se pudo corregir: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike correction, this does not read the editor. It works from the selected row's loaded
    ''' values.
    ''' </summary>
    Private Sub btnCancelarMovimiento_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "cancelar movimientos de caja") Then Return
        Dim fila = FilaSeleccionada()
        If fila Is Nothing Then
            MostrarEstado("Selecciona en la lista el movimiento que vas a cancelar.", True)
            Return
        End If
        Dim idMovimiento As Integer = Convert.ToInt32(fila("id"))
        Dim antes As Decimal = If(fila.IsNull("cantidad"), 0D, Convert.ToDecimal(fila("cantidad")))
        ' A row already at zero is refused before any prompt.
        If antes = 0 Then
            MostrarEstado($"El movimiento {idMovimiento} ya está en cero.", True)
            Return
        End If

        Dim confirmar = MessageBox.Show(Me,
            $"Se va a cancelar el movimiento {idMovimiento}{DeQuienDice(fila)} de {antes:C2} (" &
            $"{Convert.ToString(fila("concepto"))})." & vbCrLf & vbCrLf &
            "El renglón NO se borra: queda en cero y con la nota de quién lo canceló y cuándo," &
            " y deja de contar en el corte de su día y en el resumen del mes." & vbCrLf & vbCrLf &
            "Se te va a pedir el motivo, y se avisa por Telegram: esto cambia el efectivo que se entrega" &
            " al cerrar la caja. ¿Continuar?",
            "Cancelar movimiento", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation,
            MessageBoxDefaultButton.Button2)
        If confirmar <> DialogResult.Yes Then Return

        Dim motivo As String = PedirMotivo("Cancelar el movimiento " & CStr(idMovimiento),
                                           "se dio de alta para cuadrar la caja y el error ya se corrigió")
        If motivo = "" Then Return
        Try
            Dim actualizados As Integer
            Using conexion = Datos.AbrirConexion()
                Using tran = conexion.BeginTransaction()
                    Try
                        ' The note is appended to the row's stored description, not the editor
                        ' text, so unsaved edits in the editor are discarded.
                        actualizados = Datos.Ejecutar(conexion, tran,
                            "UPDATE entradassalidas SET cantidad = 0, descripcion = @descripcion
                              WHERE id = @id AND cliente_id <=> @cliente",
                            Datos.Parametros(
                                "@descripcion", ConHuella(Convert.ToString(fila("descripcion")),
                                    $"CANCELADO: era {antes:C2}"),
                                "@id", idMovimiento, "@cliente", ClienteDe(fila)))
                        If actualizados > 0 Then
                            ' Records the old amount against 0 with the row's own date. A NULL
                            ' date is passed as Nothing.
                            CajaCorreccion.Registrar(conexion, tran, idMovimiento, ClienteDe(fila),
                                Convert.ToString(fila("de_quien")), Convert.ToString(fila("concepto")),
                                "CANCELADO", antes, 0D, If(fila.IsNull("fecha"), Nothing, fila("fecha")), motivo)
                        End If
                        tran.Commit()
                    Catch
                        Try : tran.Rollback() : Catch : End Try
                        Throw
                    End Try
                End Using
            End Using
            ' Both grids reload so the zeroed row is reflected in the totals and the today list.
            CargarMovimientos()
            CargarMovimientosDeHoy()
            ' Zero rows means the row no longer matches the id and client it was loaded with.
            If actualizados = 0 Then
                MostrarEstado($"El movimiento {idMovimiento} ya no es el que estaba en la lista:" _
                    & " no se canceló nada. Vuelve a buscarlo.", True)
            Else
                MostrarEstado($"Movimiento {idMovimiento} cancelado: queda en cero. Se avisa por" _
                    & " Telegram con el detalle.", False)
            End If
        Catch ex As Exception
            MostrarEstado("No se pudo cancelar: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the description with a timestamped note naming the current user. An empty or
    ''' whitespace-only description becomes just the note, for example "[dd/MM/yyyy HH:mm user:
    ''' CANCELADO: era $150.00]". Otherwise the note goes on a new line after the existing text,
    ''' with trailing spaces trimmed.
    ''' </summary>
    Private Function ConHuella(descripcion As String, cambio As String) As String
        Dim actual As String = (If(descripcion, "")).TrimEnd()
        Dim huella As String =
            $"[{DateTime.Now:dd/MM/yyyy HH:mm} {Sesion.NombreUsuarioActual}: {cambio}]"
        If actual = "" Then Return huella
        Return actual & vbCrLf & huella
    End Function

    Private Function NombreDelMes(mes As Integer) As String
        ' Uses the current culture's month name and capitalizes its first letter, since some
        ' cultures return lowercase names. It falls back to the number when the culture has no
        ' name for that month.
        Dim nombre As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(mes)
        If nombre = "" Then Return mes.ToString()
        Return Char.ToUpper(nombre(0)) & nombre.Substring(1)
    End Function

    ''' <summary>
    ''' Every message from the form goes through this one label: red for errors and green for
    ''' successes.
    ''' </summary>
    Private Sub MostrarEstado(mensaje As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

End Class
