Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing

Public Class repPagMes
    ''' <summary>
    ''' Holds the result of the last Filtrar run; the grid, the totals, the cancel refresh and the
    ''' print handler all read this same table, so printing always reflects the current filter.
    ''' </summary>
    Dim tabla As New DataTable
    ''' <summary>
    ''' WithEvents lets pd_PrintPage receive the PrintPage event, which the print system raises once
    ''' per page until HasMorePages is left False.
    ''' </summary>
    Dim WithEvents pd As New PrintDocument
    ''' <summary>
    ''' Index of the next row to print; it survives between PrintPage calls so each page resumes
    ''' where the previous one stopped.
    ''' </summary>
    Dim filaActual As Integer = 0
    ''' <summary>
    ''' Running sum of the printed amounts, carried across pages and drawn only after the last row.
    ''' </summary>
    Dim totalImpreso As Decimal = 0

    ' ===============================
    ' FORMULARIO CARGAR
    ' ===============================
    Private Sub repPagMes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The loaders set SelectedIndex, which fires ComboBox_SelectedIndexChanged; Filtrar
            ' returns early until all four combos have a selection, and this explicit call then
            ' runs the query with the defaults.
            Me.MdiParent = MDIParent1
            CargarAños()
            CargarMeses()
            CargarComunidades()
            CargarEstatus()
            Filtrar()
        Catch ex As Exception
            MessageBox.Show(Me, "Error durante la carga del formulario: " & ex.Message, "Error")
        End Try
    End Sub

    ' =============================================
    ' CARGAR COMBOBOX
    ' =============================================

    Private Sub CargarAños()
        ComboBox1.Items.Clear()
        ' Fills the current year and the nine before it, newest first, so years N through N-9 are
        ' offered.
        Dim anioActual As Integer = Date.Now.Year

        For i As Integer = 0 To 9
            ComboBox1.Items.Add((anioActual - i).ToString)
        Next

        ' Items are strings, so the selection must be made by the year's text rather than the
        ' integer.
        ComboBox1.SelectedItem = anioActual.ToString
    End Sub

    Private Sub CargarMeses()
        ComboBox2.Items.Clear()
        ComboBox2.Items.AddRange({"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio",
                              "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"})
        ' Index 0 to 11 maps to January to December; Filtrar adds 1 back to get the month number.
        ComboBox2.SelectedIndex = Date.Now.Month - 1
    End Sub

    Private Sub CargarComunidades()
        Try
            ComboBox3.Items.Clear()
            ' "Todas" sits at index 0 and is compared literally in Filtrar to mean no community
            ' filter.
            ComboBox3.Items.Add("Todas")

            ' Only active communities are listed, with a null estatus counted as active; rows with
            ' a null description are skipped.
            For Each row As DataRow In Datos.Consultar("SELECT descripcion FROM comunidad WHERE IFNULL(estatus, 1) = 1 ORDER BY descripcion", Nothing).Rows
                If Not row.IsNull(0) Then
                    ComboBox3.Items.Add(Convert.ToString(row(0)))
                End If
            Next

            ' Always true because "Todas" was added first, so the default is all communities.
            If ComboBox3.Items.Count > 0 Then
                ComboBox3.SelectedIndex = 0
            End If

        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar comunidades: " & ex.Message)
        End Try
    End Sub

    Private Sub CargarEstatus()
        ComboBox4.Items.Clear()
        ' These three texts are compared literally in Filtrar, so renaming one here requires
        ' changing it there.
        ComboBox4.Items.Add("Todos")
        ComboBox4.Items.Add("Pagados")
        ComboBox4.Items.Add("No pagados")
        ComboBox4.SelectedIndex = 0
    End Sub

    ' =============================================
    ' EVENTO COMBOBOX
    ' =============================================

    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged, ComboBox2.SelectedIndexChanged, ComboBox3.SelectedIndexChanged, ComboBox4.SelectedIndexChanged
        ' One handler for all four combos; any change, including those made while loading, reruns
        ' the query.
        Filtrar()
    End Sub

    ' =============================================
    ' FILTRAR REPORTE
    ' =============================================

    Private Sub Filtrar()
        ' Skips filtering while any combo is still unfilled, as happens during form load.
        If ComboBox1.SelectedIndex = -1 Or ComboBox2.SelectedIndex = -1 Or ComboBox3.SelectedIndex = -1 Or ComboBox4.SelectedIndex = -1 Then Exit Sub
        If ComboBox3.SelectedItem Is Nothing OrElse ComboBox4.SelectedItem Is Nothing Then Exit Sub

        ' Year items are strings, so CInt parses the selected text.
        Dim anio As Integer = CInt(ComboBox1.SelectedItem)
        Dim mes As Integer = ComboBox2.SelectedIndex + 1
        Dim comunidad As String = ComboBox3.SelectedItem.ToString
        Dim estatus As String = ComboBox4.SelectedItem.ToString

        ' Calcular el mes anterior y día 4
        Dim mesAnterior As DateTime = New DateTime(anio, mes, 1).AddMonths(-1)
        ' Charges are matched on the exact date of day 4 of the previous month; for example, March
        ' of year N gives 4 February of N, and January of N gives 4 December of N-1 because
        ' AddMonths rolls the year back.
        Dim fechaFiltro As New DateTime(mesAnterior.Year, mesAnterior.Month, 4)

        ' Construir consulta base desde vista_recibos (ya incluye filtro de estatus del cliente)
        Dim consulta As String = "SELECT vr.id AS NoRecibo, vr.nombre, vr.cantidad, vr.descripcion, vr.fecha_cargo, vr.fecha_pago " & _
                                "FROM vista_recibos vr " & _
                                "INNER JOIN cliente c ON c.id = vr.cliente_id " & _
                                "WHERE vr.fecha_cargo = @fecha AND c.estatus = 1"

        ' Agregar filtro de comunidad solo si no es "Todas"
        If comunidad <> "Todas" Then
            ' The community name is matched against the descripcion column of the view; the value
            ' is bound as a parameter further down.
            consulta &= " AND vr.descripcion = @comunidad"
        End If

        ' Agregar filtro por estatus de pago
        If estatus = "Pagados" Then
            consulta &= " AND vr.fecha_pago IS NOT NULL"
        ElseIf estatus = "No pagados" Then
            consulta &= " AND vr.fecha_pago IS NULL"
        End If

        ' Sorting by community and then by name sets the row order used by both the grid and the
        ' printed report.
        consulta &= " ORDER BY vr.descripcion, vr.nombre"

        Try
            ' Crear diccionario de parámetros
            Dim parametros As Dictionary(Of String, Object) = Datos.Parametros("@fecha", fechaFiltro)
            If comunidad <> "Todas" Then
                ' The parameter is added under the same condition that added @comunidad to the
                ' SQL, which keeps placeholders and values in step.
                parametros("@comunidad") = comunidad
            End If

            ' Ejecutar consulta con parámetros
            tabla = Datos.Consultar(consulta, parametros)
            ' Replacing tabla and rebinding the grid makes the totals and any later printing use
            ' this result.
            DataGridView1.DataSource = tabla
            CalcularTotales()
        Catch ex As Exception
            MessageBox.Show(Me, "Error al filtrar: " & ex.Message, "Error")
        End Try
    End Sub

    Private Sub CalcularTotales()
        ' The count goes in TextBox1, and TextBox2 gets the sum of cantidad formatted as currency
        ' in the current culture.
        TextBox1.Text = tabla.Rows.Count.ToString

        Dim total As Decimal = 0
        For Each row As DataRow In tabla.Rows
            total += Convert.ToDecimal(row("cantidad"))
        Next
        TextBox2.Text = total.ToString("C2")
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If tabla Is Nothing OrElse tabla.Rows.Count = 0 Then
            MessageBox.Show(Me, "No hay datos para imprimir.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Resetear variables de impresión
        filaActual = 0
        totalImpreso = 0

        ' Mostrar vista preliminar
        Using ppd As New PrintPreviewDialog
        ppd.Document = pd
        ' Landscape is set before ShowDialog because the preview renders the pages by calling
        ' pd_PrintPage.
        pd.DefaultPageSettings.Landscape = True
        ppd.ShowDialog()
        End Using
    End Sub

    ' =============================================
    ' CANCELAR RECIBO
    ' =============================================

    Private Sub ButtonCancelar_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If DataGridView1.SelectedRows.Count = 0 Then
            MessageBox.Show(Me, "Selecciona un recibo para cancelar.", "Aviso")
            Exit Sub
        End If

        ' The receipt number comes from the NoRecibo alias of the first selected row and is used
        ' as the id in pagos.
        Dim idRecibo As Integer = Convert.ToInt32(DataGridView1.SelectedRows(0).Cells("NoRecibo").Value)

        If MessageBox.Show(Me, "¿Seguro que deseas cancelar el recibo No. " & idRecibo & "?",
                          "Confirmar", MessageBoxButtons.YesNo) = DialogResult.Yes Then
            Try
                Using cnn As New MySql.Data.MySqlClient.MySqlConnection(variables.CadenaConexion())
                    cnn.Open()
                    ' Cancelling clears the payment fields instead of deleting the row, so after
                    ' refiltering the receipt shows as unpaid.
                    Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("UPDATE pagos SET fecha_pago = NULL, forma_pago = NULL, impreso = NULL WHERE id = @id", cnn)
                    cmd.Parameters.AddWithValue("@id", idRecibo)
                    cmd.ExecuteNonQuery()
                End Using
                MessageBox.Show(Me, "Recibo cancelado correctamente.", "Éxito")
                ' Refiltering refreshes the grid and the totals so they show the cancelled
                ' receipt.
                Filtrar()
            Catch ex As Exception
                MessageBox.Show(Me, "Error al cancelar: " & ex.Message, "Error")
            End Try
        End If
    End Sub

    ' =============================================
    ' IMPRESIÓN CON PAGINACIÓN
    ' =============================================

    Private Sub pd_PrintPage(sender As Object, e As PrintPageEventArgs) Handles pd.PrintPage
        Using fuente As New Font("Arial", 10)

        ' y starts below the title and the filter summary line, both of which are drawn relative
        ' to it.
        Dim y As Integer = 100
        Dim x As Integer = 50
        Dim espacioLinea As Integer = 25

        ' Anchos de columna
        Dim anchos() As Integer = {80, 200, 100, 100, 120, 120} ' Recibo, Cliente, Cantidad, Comunidad, F.Cargo, F.Pago

        ' Título del reporte
        Using fuenteTitulo As New Font("Arial", 14, FontStyle.Bold)
            ' The title and filter header are drawn on every page, and the header text comes from
            ' the combos' current text.
            e.Graphics.DrawString("Reporte de Pagos por Comunidad", fuenteTitulo, Brushes.Black, x + 200, 40)
        End Using

        ' Encabezado de información de reporte
        e.Graphics.DrawString("Comunidad: " & ComboBox3.Text, fuente, Brushes.Black, x, y - 40)
        e.Graphics.DrawString("Mes/Año: " & ComboBox2.Text & " " & ComboBox1.Text, fuente, Brushes.Black, x + 300, y - 40)
        e.Graphics.DrawString("Estatus: " & ComboBox4.Text, fuente, Brushes.Black, x + 550, y - 40)

        ' Encabezado de columnas
        Dim encabezados() As String = {"Recibo", "Cliente", "Cantidad", "Comunidad", "F. Cargo", "F. Pago"}
        ' Each header is drawn at x, and x then advances by that column's width, giving column
        ' starts at 50, 130, 330, 430, 530 and 650.
        For i As Integer = 0 To encabezados.Length - 1
            e.Graphics.DrawString(encabezados(i), fuente, Brushes.Black, x, y)
            x += anchos(i)
        Next

        y += espacioLinea
        ' x is reset to the left margin so row cells are placed by offsets from it.
        x = 50

        ' Continuar por las filas
        While filaActual < tabla.Rows.Count
            Dim row As DataRow = tabla.Rows(filaActual)

            e.Graphics.DrawString(row("NoRecibo").ToString(), fuente, Brushes.Black, x, y)
            e.Graphics.DrawString(row("nombre").ToString(), fuente, Brushes.Black, x + anchos(0), y)
            e.Graphics.DrawString(Convert.ToDecimal(row("cantidad")).ToString("C2"), fuente, Brushes.Black, x + anchos(0) + anchos(1), y)
            e.Graphics.DrawString(row("descripcion").ToString(), fuente, Brushes.Black, x + anchos(0) + anchos(1) + anchos(2), y)
            e.Graphics.DrawString(Convert.ToDateTime(row("fecha_cargo")).ToString("dd/MM/yyyy"), fuente, Brushes.Black, x + anchos(0) + anchos(1) + anchos(2) + anchos(3), y)

            If IsDBNull(row("fecha_pago")) Then
                ' The last column's x is 50 + 720 - 120 = 650, the same as the sum of the first
                ' five widths plus the margin.
                e.Graphics.DrawString("-", fuente, Brushes.Black, x + anchos.Sum - anchos(5), y)
            Else
                e.Graphics.DrawString(Convert.ToDateTime(row("fecha_pago")).ToString("dd/MM/yyyy"), fuente, Brushes.Black, x + anchos.Sum - anchos(5), y)
            End If

            ' The total accumulates across pages, so the figure printed at the end covers every
            ' row.
            totalImpreso += Convert.ToDecimal(row("cantidad"))

            y += espacioLinea
            filaActual += 1

            ' Saltar a siguiente página si llegamos al final
            If y > e.MarginBounds.Bottom - 50 Then
                ' filaActual has already advanced, so the next PrintPage call resumes at the
                ' following row and redraws the headers first.
                e.HasMorePages = True
                Exit Sub
            End If
        End While

        ' Total al final
        y += 20
        ' Only the page that finishes the rows reaches this point, so the total and count appear
        ' once, on the last page.
        Using fuenteTotal As New Font("Arial", 10, FontStyle.Bold)
            e.Graphics.DrawString("Total: " & totalImpreso.ToString("C2"), fuenteTotal, Brushes.Black, 50, y)
        End Using
        e.Graphics.DrawString("Registros: " & tabla.Rows.Count.ToString(), fuente, Brushes.Black, 300, y)

        ' Reiniciar para próxima impresión
        filaActual = 0
        totalImpreso = 0

        e.HasMorePages = False
        End Using
    End Sub

End Class
