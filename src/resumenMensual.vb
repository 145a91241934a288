Imports MySql.Data.MySqlClient

''' <summary>
''' Resumen mensual: cobros contra gastos, mes por mes, del año
''' elegido. Las mensualidades salen de lo registrado en pagos; los
''' otros ingresos y los egresos, de los movimientos de la caja
''' (entradassalidas) según su signo. Se muestran aparte y todas
''' entran en el neto.
'''
''' El desglose de abajo muestra los movimientos de la caja del mes
''' seleccionado agrupados por concepto.
''' </summary>
Public Class resumenMensual

    Private ReadOnly Meses() As String =
        {"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio",
         "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"}

    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Me.Text = "Resumen mensual de cobros y gastos"
        Me.ClientSize = New Size(1000, 620)
        Me.StartPosition = FormStartPosition.CenterParent

        lblEncabezado = New Label With {
            .Location = New Point(16, 14), .Size = New Size(700, 22),
            .Font = New Font(Me.Font, FontStyle.Bold)}
        Me.Controls.Add(lblEncabezado)

        Me.Controls.Add(New Label With {.Text = "Año:", .Location = New Point(760, 16), .Size = New Size(40, 20)})
        cboAnio = New ComboBox With {.Location = New Point(802, 13), .Size = New Size(100, 24),
                                     .DropDownStyle = ComboBoxStyle.DropDownList}
        AddHandler cboAnio.SelectedIndexChanged, Sub(s, e) CargarMeses()
        Me.Controls.Add(cboAnio)

        Me.Controls.Add(New Label With {
            .Text = "Las mensualidades y los movimientos van separados a propósito: un mes bueno por instalaciones no es lo mismo que un mes bueno de cobranza.",
            .Location = New Point(16, 38), .Size = New Size(960, 20), .ForeColor = Color.DimGray})

        dgvMeses = Rejilla(16, 64, 968, 300)
        AddHandler dgvMeses.SelectionChanged, Sub(s, e) CargarConceptos()
        Me.Controls.Add(dgvMeses)

        lblDetalle = New Label With {
            .Location = New Point(16, 374), .Size = New Size(968, 20),
            .Font = New Font(Me.Font, FontStyle.Bold)}
        Me.Controls.Add(lblDetalle)

        dgvConceptos = Rejilla(16, 398, 968, 196)
        Me.Controls.Add(dgvConceptos)
    End Sub

    Private Function Rejilla(x As Integer, y As Integer,
            ancho As Integer, alto As Integer) As DataGridView
        Return New DataGridView With {
            .Location = New Point(x, y),
            .Size = New Size(ancho, alto),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    End Function

    Private Sub resumenMensual_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                ' Los años posibles salen de los propios movimientos, para
                ' que no haya años vacíos en la lista.
                Dim anios As DataTable = Datos.Consultar(conexion,
                    "SELECT anio FROM (
                        SELECT DISTINCT YEAR(fecha_pago) AS anio FROM pagos WHERE fecha_pago IS NOT NULL
                        UNION SELECT DISTINCT YEAR(fecha) FROM entradassalidas WHERE fecha IS NOT NULL
                     ) a WHERE anio IS NOT NULL ORDER BY anio DESC", Nothing)
                ' Years are stored as Integer items; AnioElegido converts the selected item back.
                For Each fila As DataRow In anios.Rows
                    cboAnio.Items.Add(Convert.ToInt32(fila("anio")))
                Next
            End Using
            ' Setting the index raises SelectedIndexChanged, which loads the months; ORDER BY DESC
            ' puts the newest year first. With no years nothing is selected, and the header and
            ' grids stay empty.
            If cboAnio.Items.Count > 0 Then cboAnio.SelectedIndex = 0

        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo preparar el resumen: " & ex.Message,
                            "Resumen mensual", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function AnioElegido() As Integer
        ' With no year selected this falls back to the current year, as in the "sin movimientos"
        ' header.
        If cboAnio.SelectedItem Is Nothing Then Return Date.Today.Year
        Return Convert.ToInt32(cboAnio.SelectedItem)
    End Function

    ''' <summary>Llena la tabla de meses del año elegido: cuántos
    ''' recibos de mensualidad, cuánto se cobró en mensualidades, otros
    ''' ingresos (movimientos positivos de la caja), egresos y neto.
    ''' El mes más reciente arriba.</summary>
    Private Sub CargarMeses()
        Try
            Dim anio As Integer = AnioElegido()
            ' In the query below, UNION ALL keeps a payments row and a cash row even when they are
            ' equal, and the outer GROUP BY merges each month's rows. For example, 10 receipts
            ' totalling 5000 plus cash movements of +800 and -1200 give Recibos 10, Mensualidades
            ' 5000, Otros 800, Egresos 1200, Neto 4600. Egresos is positive because outflows are
            ' negated. Recibos counts every payment row, even one with a null amount, which adds
            ' 0. Months with no rows in either table don't appear.
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                ' Por mes: las mensualidades por su cantidad registrada
                ' en pagos, y los otros ingresos y los egresos por el
                ' signo de los movimientos de la caja; todo entra en el
                ' neto.
                Dim dt As DataTable = Datos.Consultar(conexion,
                    "SELECT m.mes AS MesNum,
                            SUM(m.recibos)   AS Recibos,
                            SUM(m.cobrado)   AS Mensualidades,
                            SUM(m.ingresos)  AS Otros_ingresos,
                            SUM(m.egresos)   AS Egresos,
                            SUM(m.cobrado) + SUM(m.ingresos) - SUM(m.egresos) AS Neto
                       FROM (
                            SELECT MONTH(fecha_pago) AS mes, COUNT(*) AS recibos,
                                   COALESCE(SUM(cantidad),0) AS cobrado, 0 AS ingresos, 0 AS egresos
                              FROM pagos
                             WHERE fecha_pago IS NOT NULL AND YEAR(fecha_pago) = @anio
                             GROUP BY MONTH(fecha_pago)
                            UNION ALL
                            SELECT MONTH(fecha) AS mes, 0 AS recibos, 0 AS cobrado,
                                   COALESCE(SUM(CASE WHEN cantidad > 0 THEN cantidad ELSE 0 END),0) AS ingresos,
                                   COALESCE(SUM(CASE WHEN cantidad < 0 THEN -cantidad ELSE 0 END),0) AS egresos
                              FROM entradassalidas
                             WHERE fecha IS NOT NULL AND YEAR(fecha) = @anio
                             GROUP BY MONTH(fecha)
                       ) m
                      GROUP BY m.mes
                      ORDER BY m.mes DESC",
                    Datos.Parametros("@anio", anio))
                ' El nombre del mes como primera columna visible; el
                ' número queda oculto como referencia del desglose.
                dt.Columns.Add("Mes", GetType(String))
                For Each fila As DataRow In dt.Rows
                    fila("Mes") = NombreDelMes(Convert.ToInt32(fila("MesNum")))
                Next
                dt.Columns("Mes").SetOrdinal(0)
                dgvMeses.DataSource = dt
            End Using
            ' Formatting comes after binding because the grid's columns only exist once DataSource
            ' is set.
            DarFormato(dgvMeses, "Mensualidades", "Otros_ingresos", "Egresos", "Neto")
            ' Only the grid column is hidden; MesSeleccionado reads MesNum from the bound DataRow,
            ' so the breakdown still works.
            If dgvMeses.Columns.Contains("MesNum") Then dgvMeses.Columns("MesNum").Visible = False
            If dgvMeses.Columns.Contains("Otros_ingresos") Then dgvMeses.Columns("Otros_ingresos").HeaderText = "Otros ingresos"
            MostrarTotales()
            CargarConceptos()

        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los meses: " & ex.Message,
                            "Resumen mensual", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Suma los meses del año al encabezado, para ver los
    ''' totales del año sin tener que hacer la suma.</summary>
    Private Sub MostrarTotales()
        Dim tabla As DataTable = TryCast(dgvMeses.DataSource, DataTable)
        If tabla Is Nothing OrElse tabla.Rows.Count = 0 Then
            lblEncabezado.Text = String.Format("{0}: sin movimientos.", AnioElegido())
            Exit Sub
        End If

        ' Every sum column is non-null because both branches coalesce, so Convert.ToDecimal never
        ' sees DBNull here. Neto is recomputed from the three totals and equals the sum of the
        ' monthly Neto.
        Dim mensualidades As Decimal = tabla.Rows.Cast(Of DataRow)().Sum(Function(f) Convert.ToDecimal(f("Mensualidades")))
        Dim otros As Decimal = tabla.Rows.Cast(Of DataRow)().Sum(Function(f) Convert.ToDecimal(f("Otros_ingresos")))
        Dim egresos As Decimal = tabla.Rows.Cast(Of DataRow)().Sum(Function(f) Convert.ToDecimal(f("Egresos")))
        ' Header totals round to whole currency units (C0) in the current culture, while the grid
        ' shows two decimals (C2).
        lblEncabezado.Text = String.Format("{0}  ·  Mensualidades {1:C0}  ·  Otros ingresos {2:C0}  ·  ",
                                           AnioElegido(), mensualidades, otros) _
            & String.Format("Egresos {0:C0}  ·  Neto {1:C0}", egresos, mensualidades + otros - egresos)
    End Sub

    ''' <summary>El desglose del mes seleccionado: los movimientos de la
    ''' caja agrupados por concepto, ordenados por importe de menor a
    ''' mayor. Monto con signo: los negativos son las salidas.</summary>
    Private Sub CargarConceptos()
        Try
            Dim mes As Integer = MesSeleccionado()
            ' With no month selected, for example a year without rows, the breakdown is cleared.
            If mes <= 0 Then
                dgvConceptos.DataSource = Nothing
                lblDetalle.Text = "Selecciona un mes para ver su desglose."
                Exit Sub
            End If

            Using conexion As MySqlConnection = Datos.AbrirConexion()
                ' Only cash movements are broken down; pagos isn't included, so the total here
                ' need not match the month's Mensualidades. The LEFT JOIN keeps movements with a
                ' missing or unknown concepto_id, all grouped under "(sin concepto)" because g.id
                ' is NULL for them. Ascending order lists the largest outflows first.
                dgvConceptos.DataSource = Datos.Consultar(conexion,
                    "SELECT COALESCE(g.descripcion, '(sin concepto)') AS Concepto,
                            COUNT(*) AS Movimientos,
                            SUM(e.cantidad) AS Importe
                       FROM entradassalidas e
                       LEFT JOIN gastos_concepto g ON g.id = e.concepto_id
                      WHERE YEAR(e.fecha) = @anio AND MONTH(e.fecha) = @mes
                      GROUP BY g.id, g.descripcion
                      ORDER BY SUM(e.cantidad)",
                    Datos.Parametros("@anio", AnioElegido(), "@mes", mes))
            End Using
            DarFormato(dgvConceptos, "Importe")
            lblDetalle.Text = String.Format("Movimientos de {0} por concepto (los negativos son salidas):", NombreDelMes(mes))

        Catch ex As Exception
            ' Errors go to the label rather than a message box, so a failing query doesn't open a
            ' dialog on every selection change.
            lblDetalle.Text = "No se pudo cargar el desglose: " & ex.Message
        End Try
    End Sub

    Private Function MesSeleccionado() As Integer
        If dgvMeses.CurrentRow Is Nothing OrElse dgvMeses.SelectedRows.Count = 0 Then Return 0
        Dim vista As DataRowView = TryCast(dgvMeses.CurrentRow.DataBoundItem, DataRowView)
        If vista Is Nothing OrElse Not vista.Row.Table.Columns.Contains("MesNum") Then Return 0
        Return Convert.ToInt32(vista.Row("MesNum"))
    End Function

    ''' <summary>Da formato de moneda a las columnas de importes y las
    ''' alinea a la derecha.</summary>
    Private Sub DarFormato(rejilla As DataGridView, ParamArray columnas() As String)
        For Each nombre As String In columnas
            If rejilla.Columns.Contains(nombre) Then
                rejilla.Columns(nombre).DefaultCellStyle.Format = "C2"
                rejilla.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
    End Sub

    Private Function NombreDelMes(mes As Integer) As String
        ' MONTH() returns 1 to 12 for any non-null date, so "(?)" only appears for an out-of-range
        ' MesNum.
        If mes < 1 OrElse mes > 12 Then Return "(?)"
        Return Meses(mes - 1)
    End Function

End Class
