''' <summary>
''' Builds a monthly payments report for one community and payment status, shows it in a grid,
''' prints it, and can cancel a selected receipt. Loading fills the four filter combo boxes, and any
''' later change in them reruns Filtrar. Filtrar rebuilds the query and replaces the shared
''' DataTable tabla, which the grid, the row count and the printing all read. Printing runs through
''' a PrintDocument whose PrintPage handler walks tabla from filaActual, so Button1 resets that
''' index before each preview. Cancelling a receipt updates the database directly and then refilters
''' to show the change.
''' </summary>
Public Class reportePagosSimple

    Private tabla As New DataTable
    Private WithEvents pd As New System.Drawing.Printing.PrintDocument
    ''' <summary>
    ''' Index of the next tabla row to print; it survives between PrintPage calls so each page
    ''' resumes where the previous one stopped.
    ''' </summary>
    Private filaActual As Integer = 0

    Private Sub reportePagosSimple_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.MdiParent = MDIParent1
            ' Each loader sets a selection, which raises SelectedIndexChanged and calls Filtrar;
            ' those calls exit early until all four boxes have a selection, so only the one raised
            ' by CargarEstatus and the explicit call below actually query.
            CargarAños()
            CargarMeses()
            CargarComunidades()
            CargarEstatus()
            Filtrar()
        Catch ex As Exception
            MessageBox.Show(Me, "Error durante la carga del formulario: " & ex.Message, "Error")
        End Try
    End Sub

    Private Sub CargarAños()
        ComboBox1.Items.Clear()
        Dim anioActual As Integer = DateTime.Now.Year
        ' Offers the current year and the nine before it, newest first, as strings; Filtrar
        ' converts the chosen one back with CInt.
        For i As Integer = 0 To 9
            ComboBox1.Items.Add((anioActual - i).ToString())
        Next
        ComboBox1.SelectedItem = anioActual.ToString()
    End Sub

    Private Sub CargarMeses()
        ComboBox2.Items.Clear()
        ComboBox2.Items.AddRange({"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"})
        ' Month names are in calendar order so SelectedIndex + 1 in Filtrar gives the month
        ' number.
        ComboBox2.SelectedIndex = DateTime.Now.Month - 1
    End Sub

    Private Sub CargarComunidades()
        Try
            ComboBox3.Items.Clear()
            ' "Todas" sits at index 0 and acts as the no-filter value that Filtrar checks by its
            ' text.
            ComboBox3.Items.Add("Todas")
            Dim descripcion As String

            ' Only communities whose estatus is 1 or null are listed, and rows with a null
            ' description are skipped.
            For Each fila As DataRow In Datos.Consultar("SELECT descripcion FROM comunidad WHERE IFNULL(estatus, 1) = 1 ORDER BY descripcion", Nothing).Rows
                If Not fila.IsNull(0) Then
                    descripcion = Convert.ToString(fila(0))
                    ComboBox3.Items.Add(descripcion)
                End If
            Next

            If ComboBox3.Items.Count > 0 Then ComboBox3.SelectedIndex = 0

        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar comunidades: " & ex.Message)
        End Try
    End Sub

    Private Sub CargarEstatus()
        ComboBox4.Items.Clear()
        ComboBox4.Items.Add("Todos")
        ComboBox4.Items.Add("Pagados")
        ComboBox4.Items.Add("No pagados")
        ComboBox4.SelectedIndex = 0
    End Sub

    Private Sub ComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged, ComboBox2.SelectedIndexChanged, ComboBox3.SelectedIndexChanged, ComboBox4.SelectedIndexChanged
        Filtrar()
    End Sub

    Private Sub Filtrar()
        ' Keeps the query from running while the combo boxes are still being filled during load.
        If ComboBox1.SelectedIndex = -1 Or ComboBox2.SelectedIndex = -1 Or ComboBox3.SelectedIndex = -1 Or ComboBox4.SelectedIndex = -1 Then Exit Sub
        If ComboBox3.SelectedItem Is Nothing Or ComboBox4.SelectedItem Is Nothing Then Exit Sub

        Dim anio As Integer = CInt(ComboBox1.SelectedItem)
        Dim mes As Integer = ComboBox2.SelectedIndex + 1
        Dim comunidad As String = ComboBox3.SelectedItem.ToString()
        Dim estatus As String = ComboBox4.SelectedItem.ToString()

        ' Charges are matched on the 4th of the month before the chosen one: choosing Enero steps
        ' back to Diciembre of the previous year and queries its 4th day.
        Dim fechaBase As Date = New Date(anio, mes, 1).AddMonths(-1)
        Dim fechaParametro As New Date(fechaBase.Year, fechaBase.Month, 4)

        Dim q As String
        q = "SELECT vr.id AS NoRecibo, vr.nombre, vr.cantidad, vr.descripcion, vr.fecha_cargo, vr.fecha_pago " &
            "FROM vista_recibos vr " &
            "INNER JOIN cliente c ON c.id = vr.cliente_id " &
            "WHERE vr.fecha_cargo = @fecha AND c.estatus = 1"

        ' The chosen community name is compared against vr.descripcion, the same column the grid
        ' shows as Comunidad.
        If comunidad <> "Todas" Then
            q &= " AND vr.descripcion = @comunidad"
        End If

        If estatus = "Pagados" Then
            q &= " AND vr.fecha_pago IS NOT NULL"
        ElseIf estatus = "No pagados" Then
            q &= " AND vr.fecha_pago IS NULL"
        End If

        q &= " ORDER BY vr.descripcion, vr.nombre"

        Try
            ' @comunidad is only added when the SQL above references it.
            Dim parametros = Datos.Parametros("@fecha", fechaParametro)
            If comunidad <> "Todas" Then
                parametros("@comunidad") = comunidad
            End If

            ' tabla is replaced on each filter, and the grid, totals and printing all read this
            ' new table.
            tabla = Datos.Consultar(q, parametros)
            DataGridView1.DataSource = tabla

            ConfigurarGrid()
            CalcularTotales()

        Catch ex As Exception
            MessageBox.Show(Me, "Error al filtrar: " & ex.Message, "Error")
        End Try
    End Sub

    Private Sub ConfigurarGrid()
        ' Skips formatting when the bound table has no columns.
        If DataGridView1.Columns.Count = 0 Then Exit Sub

        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DataGridView1.AllowUserToAddRows = False
        DataGridView1.ReadOnly = True
        DataGridView1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridView1.MultiSelect = False

        ' Each column is checked before renaming so a change in the query's column list doesn't
        ' throw here.
        If DataGridView1.Columns.Contains("NoRecibo") Then DataGridView1.Columns("NoRecibo").HeaderText = "No. Recibo"
        If DataGridView1.Columns.Contains("nombre") Then DataGridView1.Columns("nombre").HeaderText = "Cliente"
        If DataGridView1.Columns.Contains("cantidad") Then
            DataGridView1.Columns("cantidad").HeaderText = "Cantidad"
            DataGridView1.Columns("cantidad").DefaultCellStyle.Format = "C2"
        End If
        If DataGridView1.Columns.Contains("descripcion") Then DataGridView1.Columns("descripcion").HeaderText = "Comunidad"
        If DataGridView1.Columns.Contains("fecha_cargo") Then
            DataGridView1.Columns("fecha_cargo").HeaderText = "Fecha Cargo"
            DataGridView1.Columns("fecha_cargo").DefaultCellStyle.Format = "dd/MM/yyyy"
        End If
        If DataGridView1.Columns.Contains("fecha_pago") Then
            DataGridView1.Columns("fecha_pago").HeaderText = "Fecha Pago"
            DataGridView1.Columns("fecha_pago").DefaultCellStyle.Format = "dd/MM/yyyy"
        End If
    End Sub

    Private Sub CalcularTotales()
        ' Shows the number of rows returned; TextBox2 is cleared rather than given a sum.
        TextBox1.Text = tabla.Rows.Count.ToString()
        If TextBox2 IsNot Nothing Then TextBox2.Text = ""
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If tabla Is Nothing OrElse tabla.Rows.Count = 0 Then
            MessageBox.Show(Me, "No hay datos para imprimir.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Restarts printing at the first row before the preview asks for pages.
        Me.filaActual = 0
        Using previewDlg As New PrintPreviewDialog

        previewDlg.Document = pd
        ' Landscape is set before ShowDialog so the preview lays out pages wide enough for the
        ' column widths used in pd_PrintPage.
        pd.DefaultPageSettings.Landscape = True
        previewDlg.ShowDialog()
        End Using
    End Sub

    Private Sub ButtonCancelar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        If DataGridView1.SelectedRows.Count = 0 Then
            MessageBox.Show(Me, "Selecciona un recibo para cancelar.", "Aviso")
            Exit Sub
        End If

        ' Only one row can be selected because MultiSelect is off, and its NoRecibo value is used
        ' as the id in the pagos table.
        Dim PagoID As Integer = Convert.ToInt32(DataGridView1.SelectedRows(0).Cells("NoRecibo").Value)
        Dim confirmar = MessageBox.Show(Me, "¿Seguro que deseas cancelar el recibo No. " & PagoID & "?", "Confirmar", MessageBoxButtons.YesNo)
        If confirmar = DialogResult.Yes Then
            Try
                Using conex As New MySql.Data.MySqlClient.MySqlConnection(variables.CadenaConexion())
                    conex.Open()
                    ' Cancelling clears payment date, method and printed flag, so the receipt
                    ' falls under "No pagados" in this report's status filter.
                    Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("UPDATE pagos SET fecha_pago = NULL, forma_pago = NULL, impreso = NULL WHERE id = @id", conex)
                    cmd.Parameters.AddWithValue("@id", PagoID)
                    cmd.ExecuteNonQuery()
                End Using
                MessageBox.Show(Me, "Recibo cancelado correctamente.", "Éxito")
                ' Requeries so the grid reflects the cancelled state; under "Pagados" the row
                ' drops out of the list.
                Filtrar()
            Catch ex As Exception
                MessageBox.Show(Me, "Error al cancelar: " & ex.Message, "Error")
            End Try
        End If
    End Sub

    Private Sub pd_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles pd.PrintPage
        ' Fonts are created for each page and disposed when that page is done.
        Using fuenteDato As New Font("Arial", 10), fuenteTitulo As New Font("Arial", 14, FontStyle.Bold), fuenteEncabezado As New Font("Arial", 10, FontStyle.Bold)

        Dim margenY As Integer = 100
        Dim margenX As Integer = 50
        Dim columnaX As Integer = margenX
        Dim espacio As Integer = 25

        ' Column widths in page units; their running sums give x positions 50, 130, 390, 490, 650
        ' and 760 for the six columns.
        Dim espacios() As Integer = {80, 260, 100, 160, 110, 110}

        e.Graphics.DrawString("Reporte de Pagos por Comunidad", fuenteTitulo, Brushes.Black, margenX + 220, 40)
        e.Graphics.DrawString("Comunidad: " & ComboBox3.Text, fuenteDato, Brushes.Black, margenX, margenY - 40)
        e.Graphics.DrawString("Mes/Año: " & ComboBox2.Text & " " & ComboBox1.Text, fuenteDato, Brushes.Black, margenX + 320, margenY - 40)
        e.Graphics.DrawString("Estatus: " & ComboBox4.Text, fuenteDato, Brushes.Black, margenX + 600, margenY - 40)

        Dim encabezados() As String = {"Recibo", "Cliente", "Cantidad", "Comunidad", "F. Cargo", "F. Pago"}
        ' Headers are repeated at the top of every page because this handler draws each page from
        ' scratch.
        For i As Integer = 0 To encabezados.Length - 1
            e.Graphics.DrawString(encabezados(i), fuenteEncabezado, Brushes.Black, columnaX, margenY)
            columnaX += espacios(i)
        Next
        margenY += espacio

        columnaX = margenX
        ' Resumes from filaActual, which carries over from the previous page.
        While filaActual < tabla.Rows.Count
            Dim fila As DataRow = tabla.Rows(filaActual)
            e.Graphics.DrawString(fila("NoRecibo").ToString(), fuenteDato, Brushes.Black, columnaX, margenY)
            e.Graphics.DrawString(fila("nombre").ToString(), fuenteDato, Brushes.Black, columnaX + espacios(0), margenY)
            e.Graphics.DrawString(Convert.ToDecimal(fila("cantidad")).ToString("C2"), fuenteDato, Brushes.Black, columnaX + espacios(0) + espacios(1), margenY)
            e.Graphics.DrawString(fila("descripcion").ToString(), fuenteDato, Brushes.Black, columnaX + espacios(0) + espacios(1) + espacios(2), margenY)
            e.Graphics.DrawString(Convert.ToDateTime(fila("fecha_cargo")).ToString("dd/MM/yyyy"), fuenteDato, Brushes.Black, columnaX + espacios(0) + espacios(1) + espacios(2) + espacios(3), margenY)
            ' Unpaid receipts have no fecha_pago and are printed with a dash.
            If IsDBNull(fila("fecha_pago")) Then
                e.Graphics.DrawString("-", fuenteDato, Brushes.Black, columnaX + espacios(0) + espacios(1) + espacios(2) + espacios(3) + espacios(4), margenY)
            Else
                e.Graphics.DrawString(Convert.ToDateTime(fila("fecha_pago")).ToString("dd/MM/yyyy"), fuenteDato, Brushes.Black, columnaX + espacios(0) + espacios(1) + espacios(2) + espacios(3) + espacios(4), margenY)
            End If
            margenY += espacio
            filaActual += 1

            ' Once the next line would start within 50 units of the bottom margin, the page ends;
            ' the next call continues with the following row.
            If margenY > e.MarginBounds.Bottom - 50 Then
                e.HasMorePages = True
                Return
            End If
        End While

        margenY += 20
        e.Graphics.DrawString("Registros: " & tabla.Rows.Count.ToString(), fuenteEncabezado, Brushes.Black, margenX, margenY)

        ' Resetting here lets the same document be printed again from the preview, which reruns
        ' PrintPage from the first page.
        filaActual = 0
        e.HasMorePages = False
        End Using
    End Sub

End Class
