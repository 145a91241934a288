' Runs the cash closing ("corte de caja") window, with two tabs: one to make a new closing and one
' to browse earlier closings. On load, CargarPendiente asks CorteEntrega for the undelivered
' summary and fills the count and the pending grid, and CargarCortes fills the history grid. While
' the user types amounts, MostrarDiferencia compares delivered plus kept against the DEBE HABER
' and enables the button. btnCorte_Click sends the closing to CorteEntrega.Hacer, then reloads
' both tabs, selects the new closing and opens its print preview through ImprimirCorte. The shared
' field resumen holds the last summary read, and both the difference and the closing are measured
' against it.
Option Strict On
Option Explicit On

Imports MySql.Data.MySqlClient

Public Class EntregaEfectivo

    ' Corte de caja: el arqueo da cuánto se entrega y cuánto se queda en caja
    ' para el fondo; así el sistema sabe qué efectivo hay y quién lo entregó.

    Private resumen As CorteEntrega.Resumen

    ''' <summary>
    ''' Only builds the controls. Database reads wait for the Load event, so a failed query never
    ''' stops the form from being created.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    ''' <summary>
    ''' The tab order matters: "Hacer el corte" is index 0 and "Cortes anteriores" is index 1, and
    ''' btnCorte_Click switches to index 1 after a closing. The status label sits under the tabs and
    ''' is shared by both pages for messages.
    ''' </summary>
    Private Sub ConstruirInterfaz()
        Text = "Entrega de efectivo (corte de caja)"
        ClientSize = New Size(1100, 700)
        MinimumSize = New Size(800, 560)

        pestanas = New TabControl With {
            .Location = New Point(8, 8),
            .Size = New Size(1084, 652),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(pestanas)

        pestanas.TabPages.Add(ConstruirPestanaCorte())
        pestanas.TabPages.Add(ConstruirPestanaCortes())

        lblEstado = New Label With {
            .Location = New Point(8, 664),
            .Size = New Size(1084, 30),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblEstado)

        AddHandler Load, AddressOf EntregaEfectivo_Load
    End Sub

#Region "Pestaña: hacer el corte"

    ''' <summary>
    ''' Lays out three areas: the count on the left, where each line's amount is a label returned by
    ''' Linea; the delivery inputs on the right; and the pending grid below from row 262. Text boxes
    ''' for delivered and kept amounts recalculate the difference on every change.
    ''' </summary>
    Private Function ConstruirPestanaCorte() As TabPage
        Dim pagina = Sesion.NuevaPestana(pestanas, "Hacer el corte")

        lblDesde = New Label With {
            .Location = New Point(14, 10),
            .Size = New Size(1040, 22),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pagina.Controls.Add(lblDesde)

        ' El arqueo, a la izquierda.
        Dim y = 40
        ' Passing Nothing as the type gives a plain label. The previous float is not a pending
        ' movement, so there are no rows to filter for it.
        lblFondo = Linea(pagina, "Quedó en caja la vez pasada", y, Nothing)
        y += 28
        ' The type strings "Cobro", "Ingreso" and "Gasto" are used as literal RowFilter values on
        ' the tipo column. They must match the values that column holds in the summary detail, or
        ' clicking the link shows an empty grid.
        lblCobros = Linea(pagina, "Cobros en efectivo", y, "Cobro")
        y += 28
        lblIngresos = Linea(pagina, "Otros ingresos de caja", y, "Ingreso")
        y += 28
        lblGastos = Linea(pagina, "Gastos", y, "Gasto")
        y += 32

        pagina.Controls.Add(New Label With {
            .Text = "DEBE HABER",
            .Location = New Point(14, y + 4),
            .Size = New Size(250, 26),
            .Font = New Font("Segoe UI", 12, FontStyle.Bold)
        })
        lblDebe = New Label With {
            .Location = New Point(270, y),
            .Size = New Size(170, 32),
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = TemaVisual.Primario
        }
        pagina.Controls.Add(lblDebe)

        ' La entrega, a la derecha: quién entrega, cuánto y qué se queda.
        Dim x = 480
        pagina.Controls.Add(New Label With {.Text = "Entrega:",
            .Location = New Point(x, 44), .Size = New Size(130, 20)})
        ' The combo accepts free text, so a name not yet in the list can still be typed. The list
        ' is refilled from CorteEntrega.QuienesEntregan on every reload.
        cboEntrega = New ComboBox With {.Location = New Point(x + 136, 40),
            .Size = New Size(260, 24), .AutoCompleteMode = AutoCompleteMode.SuggestAppend,
            .AutoCompleteSource = AutoCompleteSource.ListItems}
        pagina.Controls.Add(cboEntrega)

        pagina.Controls.Add(New Label With {.Text = "Entregó $:",
            .Location = New Point(x, 78), .Size = New Size(130, 20)})
        txtEntregado = New TextBox With {.Location = New Point(x + 136, 74),
            .Size = New Size(140, 24), .TextAlign = HorizontalAlignment.Right}
        AddHandler txtEntregado.TextChanged, AddressOf CambioEntregado
        pagina.Controls.Add(txtEntregado)

        pagina.Controls.Add(New Label With {.Text = "Se queda en caja $:",
            .Location = New Point(x, 112), .Size = New Size(130, 20)})
        txtQueda = New TextBox With {.Location = New Point(x + 136, 108),
            .Size = New Size(140, 24), .Text = "0", .TextAlign = HorizontalAlignment.Right}
        AddHandler txtQueda.TextChanged, AddressOf CambioQueda
        pagina.Controls.Add(txtQueda)
        pagina.Controls.Add(New Label With {.Text = "cambio que no se entrega",
            .Location = New Point(x + 284, 112), .Size = New Size(180, 20),
            .ForeColor = Color.DimGray})

        pagina.Controls.Add(New Label With {.Text = "Nota:",
            .Location = New Point(x, 146), .Size = New Size(130, 20)})
        txtNota = New TextBox With {.Location = New Point(x + 136, 142),
            .Size = New Size(420, 24), .MaxLength = 255,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        pagina.Controls.Add(txtNota)

        lblDiferencia = New Label With {.Location = New Point(x + 136, 176),
            .Size = New Size(420, 24), .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        pagina.Controls.Add(lblDiferencia)

        btnCorte = New Button With {.Location = New Point(x + 136, 206),
            .Size = New Size(300, 36), .Text = "Hacer el corte"}
        AddHandler btnCorte.Click, AddressOf btnCorte_Click
        pagina.Controls.Add(btnCorte)

        ' Detalle de lo pendiente.
        Dim tabla = 262
        pagina.Controls.Add(New Label With {
            .Text = "Lo que forma el DEBE HABER (sin entregar), lo más reciente arriba:",
            .Location = New Point(14, tabla), .Size = New Size(600, 20)})
        Dim btnVerTodo = New Button With {.Text = "Ver todo",
            .Location = New Point(620, tabla - 4), .Size = New Size(90, 26)}
        ' Passing Nothing clears the filter, undoing any filter set by clicking one of the count
        ' links.
        AddHandler btnVerTodo.Click, Sub() FiltrarPendiente(Nothing)
        pagina.Controls.Add(btnVerTodo)

        ' Called before dgvPendiente is created. This works only because the grid is passed as a
        ' function that is evaluated when the button is clicked.
        AgregarBotonesDeSalida(pagina, tabla - 4, Function() dgvPendiente,
            Function() "Efectivo sin entregar")

        dgvPendiente = NuevaRejilla(New Point(14, tabla + 26),
            New Size(1040, pagina.Height - tabla - 40))
        pagina.Controls.Add(dgvPendiente)

        Return pagina
    End Function

    ' Renglón del arqueo con su cantidad a la derecha. Si tiene tipo, la
    ' descripción filtra las filas pendientes de ese tipo.
    Private Function Linea(pagina As TabPage, texto As String, y As Integer,
                           tipo As String) As Label
        ' Returns the amount label, not the description, because the caller only needs to write
        ' figures into it later. The description is kept alive only by being added to the page.
        Dim lbl As Control
        If tipo Is Nothing Then
            lbl = New Label With {.Text = texto}
        Else
            Dim enlace = New LinkLabel With {.Text = texto}
            AddHandler enlace.LinkClicked, Sub() FiltrarPendiente(tipo)
            lbl = enlace
        End If
        lbl.Location = New Point(14, y + 2)
        lbl.Size = New Size(250, 22)
        pagina.Controls.Add(lbl)

        Dim cantidad = New Label With {.Location = New Point(270, y), .Size = New Size(170, 24),
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 10, FontStyle.Regular)}
        pagina.Controls.Add(cantidad)
        Return cantidad
    End Function

    ''' <summary>
    ''' Filters the pending grid's bound table view, with an empty filter meaning all rows.
    ''' Refiltering makes the grid show a different set of rows, so the red colouring of negatives
    ''' is applied again afterwards.
    ''' </summary>
    Private Sub FiltrarPendiente(tipo As String)
        Dim tabla = TryCast(dgvPendiente.DataSource, DataTable)
        If tabla Is Nothing Then Return
        tabla.DefaultView.RowFilter = If(tipo Is Nothing, "", String.Format("tipo = '{0}'", tipo))
        PintarSignos(dgvPendiente)
    End Sub

    ''' <summary>
    ''' Reads the summary and the list of people who deliver on one connection, then updates every
    ''' label and the grid. Any failure leaves the previous figures on screen and shows only a
    ''' status message.
    ''' </summary>
    Private Sub CargarPendiente()
        Try
            Using conn = Datos.AbrirConexion()
                resumen = CorteEntrega.Pendiente(conn, Nothing)
                Dim entregan = CorteEntrega.QuienesEntregan(conn)
                ' Keeps whatever name the user had typed. Clearing and refilling the item list
                ' could otherwise replace it during a reload after a closing or a conflict.
                Dim escrito = cboEntrega.Text
                cboEntrega.Items.Clear()
                cboEntrega.Items.AddRange(entregan)
                cboEntrega.Text = escrito
            End Using

            ' The header tells the user where the count starts: either from the last closing (id,
            ' time and who made it) or from everything undelivered. The time shown is when the
            ' data was read, not the time of any movement.
            If resumen.UltimoCorteFecha.HasValue Then
                lblDesde.Text = String.Format(
                    "Desde el corte {0} del {1:dd/MM/yyyy HH:mm} ({2}). Datos al {3:dd/MM/yyyy HH:mm}.",
                    resumen.UltimoCorteId, resumen.UltimoCorteFecha.Value,
                    resumen.UltimoCortePor, Date.Now)
            Else
                lblDesde.Text = String.Format(
                    "No hay cortes anteriores: cuenta todo lo que no se ha entregado. Datos al {0:dd/MM/yyyy HH:mm}.", Date.Now)
            End If

            lblFondo.Text = resumen.FondoAnterior.ToString("C2")
            lblCobros.Text = String.Format("{0:C2}  ({1})", resumen.Cobros, resumen.CobrosCuantos)
            lblIngresos.Text = String.Format("{0:C2}  ({1})", resumen.Ingresos, resumen.IngresosCuantos)
            lblGastos.Text = String.Format("{0:C2}  ({1})", resumen.Gastos, resumen.GastosCuantos)
            ' Total expenses are shown in red only when the sum is negative. This matches the
            ' per-row rule in PintarSignos.
            lblGastos.ForeColor = If(resumen.Gastos < 0, Color.Firebrick, TemaVisual.TextoPrincipal)
            lblDebe.Text = resumen.DebeHaber.ToString("C2")

            dgvPendiente.DataSource = resumen.Detalle
            FormatearDetalle(dgvPendiente)
            ' Recomputes the difference so that an amount typed before a reload is checked against
            ' the new DEBE HABER.
            MostrarDiferencia()
        Catch ex As Exception
            MostrarEstado("No se pudo calcular lo pendiente: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for text that cannot be parsed or for a negative number. The "$" sign and
    ''' commas are stripped first, so "$1,250.50" becomes 1250.50, and "-5" is rejected. An empty
    ''' box counts as a valid zero, so a blank "Se queda" means nothing is kept.
    ''' </summary>
    Private Function Importe(caja As TextBox, ByRef valor As Decimal) As Boolean
        Dim texto = caja.Text.Trim().Replace("$", "").Replace(",", "")
        If texto = "" Then
            valor = 0
            Return True
        End If
        ' The invariant culture fixes the dot as the decimal separator, whatever the regional
        ' settings of the machine are.
        Return Decimal.TryParse(texto, Globalization.NumberStyles.Number,
                                Globalization.CultureInfo.InvariantCulture, valor) AndAlso valor >= 0
    End Function

    ' Lo que se quedó más lo que se entrega, contra el DEBE HABER.
    Private Sub MostrarDiferencia()
        ' Example: DEBE HABER 1,500, delivered 1,200, kept 200 gives −100, shown as "Faltan
        ' $100.00" in red. Delivered 1,400 and kept 100 give 0, shown as "Cuadra.".
        If resumen Is Nothing Then Return
        Dim entregado As Decimal, queda As Decimal
        ' If either box is invalid, the button is disabled and the function stops before any
        ' arithmetic, so a closing cannot be started from bad input.
        If Not Importe(txtEntregado, entregado) OrElse Not Importe(txtQueda, queda) Then
            lblDiferencia.Text = "Escribe el importe con números."
            lblDiferencia.ForeColor = Color.Firebrick
            btnCorte.Enabled = False
            Return
        End If

        Dim diferencia = entregado + queda - resumen.DebeHaber
        ' With no delivered amount the difference is hidden even if "Se queda" has a value. The
        ' button stays disabled until a delivered amount is typed, even zero.
        If txtEntregado.Text.Trim() = "" Then
            lblDiferencia.Text = ""
        ElseIf diferencia = 0 Then
            lblDiferencia.Text = "Cuadra."
            lblDiferencia.ForeColor = Color.DarkGreen
        ElseIf diferencia < 0 Then
            lblDiferencia.Text = String.Format("Faltan {0:C2}", -diferencia)
            lblDiferencia.ForeColor = Color.Firebrick
        Else
            lblDiferencia.Text = String.Format("Sobran {0:C2}", diferencia)
            lblDiferencia.ForeColor = Color.DarkOrange
        End If
        btnCorte.Enabled = txtEntregado.Text.Trim() <> ""
        btnCorte.Text = If(btnCorte.Enabled,
            String.Format("Hacer el corte · entregan {0:C2}", entregado), "Hacer el corte")
    End Sub

    ''' <summary>
    ''' The closing is refused in read-only sessions, when no summary has loaded yet, or when either
    ''' amount is invalid. Invalid amounts stop silently here because MostrarDiferencia has already
    ''' shown why.
    ''' </summary>
    Private Sub btnCorte_Click(sender As Object, e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "hacer el corte de caja") Then Return
        If resumen Is Nothing Then Return
        Dim entregado As Decimal, queda As Decimal
        If Not Importe(txtEntregado, entregado) OrElse Not Importe(txtQueda, queda) Then Return

        Dim entregan = cboEntrega.Text.Trim()
        ' A name is required because the closing is recorded under the person who delivers the
        ' money.
        If entregan = "" Then
            MostrarEstado("Escribe quién entrega el dinero: el corte queda a su nombre.", True)
            cboEntrega.Focus()
            Return
        End If

        ' Cuadró; no molesta con la nota. Si no, debe escribirse por qué.
        Dim diferencia = entregado + queda - resumen.DebeHaber
        ' The note needs at least five non-blank characters, but only when the closing does not
        ' balance. For example, a shortage of 50 with a blank note is stopped, and the message
        ' repeats the amount.
        If diferencia <> 0 AndAlso txtNota.Text.Trim().Length < 5 Then
            Dim texto = If(diferencia < 0,
                String.Format("Faltan {0:C2}", -diferencia),
                String.Format("Sobran {0:C2}", diferencia))
            MostrarEstado(texto & ": escribe en la nota por qué, para que el corte lo explique.", True)
            txtNota.Focus()
            Return
        End If

        Try
            ' Se manda el DEBE HABER que se vio; si para entonces cambió,
            ' el corte no se hace y se recuenta.
            Dim id = CorteEntrega.Hacer(entregan, entregado, queda, txtNota.Text, resumen.DebeHaber)
            ' Clearing the boxes fires their change handlers, which disables the button again
            ' before the reload.
            txtEntregado.Clear()
            txtNota.Clear()
            txtQueda.Text = "0"
            ' The order matters: the pending tab is recounted from the new closing, and
            ' CargarCortes(id) makes the new closing the current row before the tab switch. The
            ' preview then reads that same closing by id.
            CargarPendiente()
            CargarCortes(id)
            pestanas.SelectedIndex = 1
            MostrarEstado(String.Format("Corte {0} hecho: entregó {1:C2}",
                id, entregado) &
                If(diferencia = 0, ", cuadra.",
                If(diferencia < 0, String.Format(", faltan {0:C2}.", -diferencia),
                   String.Format(", sobran {0:C2}.", diferencia))) &
                " Se avisa por Telegram.", False)
            ImprimirCorte(id, True)
        Catch ex As CorteEntrega.CambioMientrasContaban
            MostrarEstado(ex.Message, True)
            CargarPendiente()
        Catch ex As Exception
            MostrarEstado("No se pudo hacer el corte: " & ex.Message, True)
        End Try
    End Sub

#End Region

#Region "Pestaña: cortes anteriores"

    ''' <summary>
    ''' The top half lists the closings and the bottom half lists the rows of the selected one.
    ''' Every selection change reloads the bottom grid.
    ''' </summary>
    Private Function ConstruirPestanaCortes() As TabPage
        Dim pagina = Sesion.NuevaPestana(pestanas, "Cortes anteriores")

        pagina.Controls.Add(New Label With {
            .Text = "Cada corte, del más reciente al más antiguo. Señala uno para ver sus renglones.",
            .Location = New Point(14, 12), .Size = New Size(560, 20), .ForeColor = Color.DimGray})

        Dim btnImprimir = New Button With {.Text = "Imprimir el corte",
            .Location = New Point(600, 6), .Size = New Size(150, 28),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' Places the print button to the left of the Excel button, with an 8-pixel gap. For a page
        ' 1,000 pixels wide it lands at 738, next to Excel at 896. The initial Location of 600 is
        ' overwritten here.
        btnImprimir.Left = pagina.Width - 14 - 150 - 8 - 90
        AddHandler btnImprimir.Click, Sub()
                                          Dim id = CorteSenalado()
                                          ' CorteSenalado returns 0 when nothing usable is
                                          ' selected, so the click is ignored in that case.
                                          If id > 0 Then ImprimirCorte(id, True)
                                      End Sub
        pagina.Controls.Add(btnImprimir)

        Dim btnExcel = New Button With {.Text = "Excel", .Size = New Size(90, 28),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        btnExcel.Location = New Point(pagina.Width - 14 - 90, 6)
        AddHandler btnExcel.Click, Sub() ExportarRejilla.ACsv(Me, dgvCortes,
            "Cortes de caja", "Todos los cortes")
        pagina.Controls.Add(btnExcel)

        ' Integer division splits the usable height between the two grids. For a height of 620,
        ' each grid area is 280 pixels.
        Dim mitad = (pagina.Height - 60) \ 2
        dgvCortes = NuevaRejilla(New Point(14, 40), New Size(1040, mitad - 10))
        dgvCortes.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        AddHandler dgvCortes.SelectionChanged, Sub() CargarDetalleCorte()
        pagina.Controls.Add(dgvCortes)

        Dim y = 40 + mitad
        pagina.Controls.Add(New Label With {
            .Text = "Renglones del corte señalado:", .Location = New Point(14, y + 4),
            .Size = New Size(400, 20)})
        ' The title is evaluated at click time, so it always names the closing that is currently
        ' selected.
        AgregarBotonesDeSalida(pagina, y, Function() dgvDetalleCorte, Function() "Corte " & CorteSenalado())
        dgvDetalleCorte = NuevaRejilla(New Point(14, y + 30),
            New Size(1040, pagina.Height - y - 44))
        pagina.Controls.Add(dgvDetalleCorte)

        Return pagina
    End Function

    ''' <summary>
    ''' When senalar is a closing id, that row is made current after the reload so its detail is
    ''' shown. CargarDetalleCorte is called at the end so the lower grid matches the current row
    ''' after the reload.
    ''' </summary>
    Private Sub CargarCortes(Optional senalar As Integer = 0)
        Try
            Using conn = Datos.AbrirConexion()
                dgvCortes.DataSource = CorteEntrega.Historial(conn)
            End Using
            With dgvCortes
                Rotulos(dgvCortes, ("corte", "Corte"), ("fecha", "Fecha"),
                    ("entrega", "Entregó"), ("recibio", "Recibió"),
                    ("fondo_anterior", "Quedaba"), ("cobros_efectivo", "Cobros efvo."),
                    ("ingresos", "Otros ingresos"), ("gastos", "Gastos"),
                    ("debe_haber", "Debe haber"), ("entregado", "Entregado"),
                    ("queda_en_caja", "Se queda"), ("diferencia", "Diferencia"),
                    ("nota", "Nota"))
                ' The flag column is only used by CargarDetalleCorte and ImprimirCorte, so it is
                ' hidden but not removed.
                If .Columns.Contains("es_arranque") Then .Columns("es_arranque").Visible = False
                If .Columns.Contains("fecha") Then .Columns("fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
                For Each col In {"fondo_anterior", "cobros_efectivo", "ingresos", "gastos",
                                 "debe_haber", "entregado", "queda_en_caja", "diferencia"}
                    If .Columns.Contains(col) Then
                        .Columns(col).DefaultCellStyle.Format = "C2"
                        .Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    End If
                Next
                ' Only negative differences (shortages) turn red; surpluses keep the default
                ' colour.
                For Each fila As DataGridViewRow In .Rows
                    Dim v = fila.Cells("diferencia").Value
                    If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CDec(v) < 0 Then
                        fila.Cells("diferencia").Style.ForeColor = Color.Firebrick
                    End If
                Next
                If senalar > 0 Then
                    For Each fila As DataGridViewRow In .Rows
                        If CInt(fila.Cells("corte").Value) = senalar Then
                            ' Setting CurrentCell on the visible "fecha" column moves the current
                            ' row, which fires SelectionChanged. A hidden column such as
                            ' es_arranque could not be made current.
                            .CurrentCell = fila.Cells("fecha")
                            Exit For
                        End If
                    Next
                End If
            End With
            CargarDetalleCorte()
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los cortes: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 as "no closing" when there is no current row or its id is null. Callers use 0 to
    ''' skip printing and to empty the detail grid.
    ''' </summary>
    Private Function CorteSenalado() As Integer
        If dgvCortes.CurrentRow Is Nothing Then Return 0
        Dim v = dgvCortes.CurrentRow.Cells("corte").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Return CInt(v)
    End Function

    Private Sub CargarDetalleCorte()
        Dim id = CorteSenalado()
        If id = 0 Then
            dgvDetalleCorte.DataSource = Nothing
            Return
        End If
        Try
            Using conn = Datos.AbrirConexion()
                ' Closings flagged es_arranque get an empty detail grid instead of a query.
                Dim esArranque = CBool(dgvCortes.CurrentRow.Cells("es_arranque").Value)
                dgvDetalleCorte.DataSource = If(esArranque, Nothing,
                    CorteEntrega.Detalle(conn, Nothing, id))
            End Using
            If dgvDetalleCorte.DataSource IsNot Nothing Then FormatearDetalle(dgvDetalleCorte)
        Catch ex As Exception
            MostrarEstado("No se pudo cargar el corte: " & ex.Message, True)
        End Try
    End Sub

#End Region

#Region "Detalle y elementos comunes"

    ''' <summary>
    ''' Grids are read-only and select one whole row at a time, so CurrentRow always names a single
    ''' closing or movement.
    ''' </summary>
    Private Function NuevaRejilla(ubicacion As Point, tamano As Size) As DataGridView
        Return New DataGridView With {.Location = ubicacion, .Size = tamano,
            .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    End Function

    ''' <summary>
    ''' Shared by the pending grid and the closing detail grid, which use the same column names.
    ''' Column headers, date format and currency format are applied only to columns that are
    ''' present.
    ''' </summary>
    Private Sub FormatearDetalle(rejilla As DataGridView)
        Rotulos(rejilla, ("fecha", "Fecha"), ("tipo", "Tipo"), ("folio", "Folio"),
            ("de_quien", "De quién"), ("concepto", "Concepto"), ("importe", "Importe"))
        With rejilla
            If .Columns.Contains("fecha") Then .Columns("fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
            If .Columns.Contains("importe") Then
                .Columns("importe").DefaultCellStyle.Format = "C2"
                .Columns("importe").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        End With
        PintarSignos(rejilla)
    End Sub

    ' Los gastos van en rojo.
    Private Sub PintarSignos(rejilla As DataGridView)
        ' Cell styles belong to the current grid rows. This must run after each rebind or
        ' refilter, which is why FiltrarPendiente and FormatearDetalle both call it.
        If Not rejilla.Columns.Contains("importe") Then Return
        For Each fila As DataGridViewRow In rejilla.Rows
            Dim valor = fila.Cells("importe").Value
            If valor IsNot Nothing AndAlso Not IsDBNull(valor) AndAlso CDec(valor) < 0 Then
                fila.Cells("importe").Style.ForeColor = Color.Firebrick
            End If
        Next
    End Sub

    ''' <summary>
    ''' Columns that are not present are skipped silently, so the same label list can be used for
    ''' grids that have fewer columns.
    ''' </summary>
    Private Sub Rotulos(rejilla As DataGridView, ParamArray pares() As (columna As String, titulo As String))
        For Each p In pares
            If rejilla.Columns.Contains(p.columna) Then rejilla.Columns(p.columna).HeaderText = p.titulo
        Next
    End Sub

    ''' <summary>
    ''' The grid and the title are passed as functions so they are resolved at click time. The grids
    ''' are created after this call, and the history title depends on the selection at that moment.
    ''' </summary>
    Private Sub AgregarBotonesDeSalida(pagina As TabPage, y As Integer,
        rejilla As Func(Of DataGridView), titulo As Func(Of String))
        Dim btnPrt = New Button With {.Text = "Imprimir", .Size = New Size(90, 26),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        btnPrt.Location = New Point(pagina.Width - 14 - 90 - 8 - 90, y)
        ' On the pending page the subtitle is the "since" line; on the history page it is the
        ' date of the selected closing.
        AddHandler btnPrt.Click, Sub() ExportarRejilla.Imprimir(Me, rejilla(), titulo(), Subtitulo(pagina))
        pagina.Controls.Add(btnPrt)

        Dim btnExcel = New Button With {.Text = "Excel", .Size = New Size(90, 26),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        btnExcel.Location = New Point(pagina.Width - 14 - 90, y)
        AddHandler btnExcel.Click, Sub() ExportarRejilla.ACsv(Me, rejilla(), titulo(), Subtitulo(pagina))
        pagina.Controls.Add(btnExcel)
    End Sub

    ''' <summary>
    ''' The pending page is recognised as the parent of lblDesde. On the history page, the result is
    ''' empty when no closing with a date is selected.
    ''' </summary>
    Private Function Subtitulo(pagina As TabPage) As String
        If pagina Is lblDesde.Parent Then Return lblDesde.Text
        If dgvCortes.CurrentRow Is Nothing Then Return ""
        Dim v = dgvCortes.CurrentRow.Cells("fecha").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return String.Format("Corte del {0:dd/MM/yyyy HH:mm}", CDate(v))
    End Function

    ' El papel del corte. Sale a vista previa; al hacerse el corte aparece
    ' solo, y ahí se imprime o se guarda, y quien entregó firma.
    Private Sub ImprimirCorte(id As Integer, vistaPrevia As Boolean)
        Try
            Dim r As DataRow
            Dim detalle As DataTable
            Using conn = Datos.AbrirConexion()
                Dim t = Datos.Consultar(conn, "SELECT * FROM caja_entrega WHERE id = @id",
                    Datos.Parametros("@id", id))
                If t.Rows.Count = 0 Then Exit Sub
                r = t.Rows(0)
                detalle = If(CBool(r("es_arranque")), New DataTable(), CorteEntrega.Detalle(conn, Nothing, id))
            End Using

            ' Treats a null amount as zero so that a missing value prints as $0.00 instead of
            ' failing.
            Dim monto = Function(c As String) As Decimal
                            Return If(IsDBNull(r(c)), 0D, CDec(r(c)))
                        End Function
            Dim lineas As New List(Of (texto As String, importe As String, negrita As Boolean))
            lineas.Add((String.Format("Entregó: {0}    Recibió: {1}",
                CStr(r("entrega")), CStr(r("usuario"))), "", False))
            lineas.Add(("", "", False))
            lineas.Add(("Quedó en caja la vez pasada", monto("fondo_anterior").ToString("C2"), False))
            lineas.Add((String.Format("Cobros en efectivo ({0})", r("cobros_cuantos")),
                        monto("cobros_efectivo").ToString("C2"), False))
            lineas.Add((String.Format("Otros ingresos de caja ({0})", r("ingresos_cuantos")),
                        monto("ingresos").ToString("C2"), False))
            lineas.Add((String.Format("Gastos ({0})", r("gastos_cuantos")),
                        monto("gastos").ToString("C2"), False))
            lineas.Add(("DEBE HABER", monto("debe_haber").ToString("C2"), True))
            lineas.Add(("Entregado", monto("entregado").ToString("C2"), True))
            lineas.Add(("Se queda en caja", monto("queda_en_caja").ToString("C2"), False))
            Dim diferencia = monto("diferencia")
            ' The label follows the sign of the stored difference: zero prints "cuadra", a
            ' negative prints "FALTANTE", and a positive prints "SOBRANTE".
            lineas.Add((If(diferencia = 0, "Diferencia: cuadra",
                If(diferencia < 0, "FALTANTE", "SOBRANTE")),
                diferencia.ToString("C2"), True))
            If CStr(r("nota")) <> "" Then lineas.Add(("Nota: " & CStr(r("nota")), "", False))
            lineas.Add(("", "", False))

            For Each d As DataRow In detalle.Rows
                ' Fixed-width fields line up the detail rows in columns. "De quién" is cut to 30
                ' characters and the concept to 26, and the amount goes in the separate right-hand
                ' column.
                lineas.Add((String.Format("{0:dd/MM HH:mm}  {1,-8} {2,-6} {3,-30} {4}",
                    CDate(d("fecha")), d("tipo"), d("folio"),
                    Recorta(CStr(d("de_quien")), 30), Recorta(CStr(d("concepto")), 26)),
                    CDec(d("importe")).ToString("C2"), False))
            Next

            lineas.Add(("", "", False))
            lineas.Add(("Firma de quien entrega: ______________________      " &
                        "Firma de quien recibe: ______________________", "", False))

            ExportarRejilla.ImprimirLineas(Me, String.Format("Wisp — Corte de caja {0}", id),
                String.Format("{0:dd/MM/yyyy HH:mm}", CDate(r("fecha"))), lineas, vistaPrevia)
        Catch ex As Exception
            MostrarEstado("No se pudo imprimir el corte: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Cuts to at most n characters without adding an ellipsis. With n = 30, a 35-character name
    ''' keeps only its first 30.
    ''' </summary>
    Private Function Recorta(t As String, n As Integer) As String
        Return If(t.Length <= n, t, t.Substring(0, n))
    End Function

    ''' <summary>
    ''' Errors are shown in red and confirmations in green on the shared status line.
    ''' </summary>
    Private Sub MostrarEstado(mensaje As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

#End Region

#Region "Eventos"

    ''' <summary>
    ''' Attaches the form to the main MDI window before loading, then fills both tabs.
    ''' </summary>
    Private Sub EntregaEfectivo_Load(sender As Object, e As EventArgs)
        MdiParent = MDIParent1
        CargarPendiente()
        CargarCortes()
    End Sub

    ''' <summary>
    ''' Both amount boxes recalculate on every keystroke, so the balance message and the button
    ''' state follow what is typed.
    ''' </summary>
    Private Sub CambioEntregado(sender As Object, e As EventArgs)
        MostrarDiferencia()
    End Sub

    Private Sub CambioQueda(sender As Object, e As EventArgs)
        MostrarDiferencia()
    End Sub

#End Region

End Class
