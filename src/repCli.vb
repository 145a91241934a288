' Shows a client report inside the MDI parent, filtered by status and community, and lets the user
' print it, export it to Excel or open a client for editing. On load, the community list is
' filled, and then CargarDatos queries vista_clientes into the shared datos table, which is bound
' to the grid. Printing and export both read whichever table was loaded last, so they follow the
' current filters. Printing needs BeginPrint to reset filaActual before the framework calls
' PrintPage once per page.
Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing
Imports ClosedXML.Excel
Imports System.IO

Public Class repCli
    Private cadenaConexion As String = variables.CadenaConexion()
    Private datos As New DataTable()
    Private paginaActual As Integer
    ''' <summary>
    ''' Index of the next data row to print. It persists between PrintPage calls, so each page
    ''' resumes where the previous one stopped.
    ''' </summary>
    Private filaActual As Integer

    Private Sub repCli_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1
        Me.WindowState = FormWindowState.Maximized

        ComboBox1.Items.Add("Activos")
        ComboBox1.Items.Add("Inactivos")
        ' Setting this fires ComboBox1_SelectedIndexChanged while ComboBox2 still has index -1, so
        ' its guard skips the query at this point.
        ComboBox1.SelectedIndex = 0

        ComboBox2.Items.Clear()
        ComboBox2.Items.Add("Todas las comunidades")
        CargarComunidades()
        ComboBox2.SelectedIndex = 0

        CargarDatos()
    End Sub

    Private Sub CargarComunidades()
        Try
            Using conexion As New MySqlConnection(cadenaConexion)
                conexion.Open()
                ' IFNULL counts communities with a null estatus as active.
                Dim query As String = "SELECT descripcion FROM comunidad WHERE IFNULL(estatus, 1) = 1 ORDER BY descripcion"
                Dim comando As New MySqlCommand(query, conexion)
                Dim reader As MySqlDataReader = comando.ExecuteReader()
                While reader.Read()
                    ComboBox2.Items.Add(reader.GetString(0))
                End While
            End Using
        Catch ex As Exception
            ' If loading fails, only the "Todas las comunidades" entry remains, and the report
            ' runs unfiltered by community.
            MessageBox.Show(Me, "Error al cargar comunidades: " & ex.Message)
        End Try
    End Sub

    Private Sub CargarDatos()
        Try
            ' Una tabla nueva cada vez: la rejilla de Mono no vuelve a pintar la misma tabla vaciada y rellenada.
            datos = New DataTable()
            Using conexion As New MySqlConnection(cadenaConexion)
                conexion.Open()

                ' Only "Activos" maps to 1; the other entry maps to 0.
                Dim estatus As Integer = If(ComboBox1.SelectedItem.ToString() = "Activos", 1, 0)
                Dim comunidad As String = ComboBox2.SelectedItem.ToString()

                Dim query As String = "SELECT Clave, Nombre, Direccion, Telefono, Celular, Cantidad, Ult_pago, Comunidad, Tipo_cliente, Fecha_Alta, ip, estatus FROM vista_clientes WHERE estatus = @estatus"

                ' The placeholder text means no community filter, so the clause is added only when
                ' a real community is chosen.
                If comunidad <> "Todas las comunidades" Then
                    query &= " AND Comunidad = @comunidad"
                End If

                Using comando As New MySqlCommand(query, conexion)
                    comando.Parameters.AddWithValue("@estatus", estatus)
                    ' Uses the same test as the query text, so @comunidad is supplied exactly when
                    ' the clause references it.
                    If comunidad <> "Todas las comunidades" Then
                        comando.Parameters.AddWithValue("@comunidad", comunidad)
                    End If

                    Using adaptador As New MySqlDataAdapter(comando)
                        adaptador.Fill(datos)
                    End Using
                End Using
            End Using

            DataGridView1.DataSource = datos
            ' Binding a new table regenerates the grid columns, so widths and visibility must be
            ' applied again after each load.
            ConfigurarColumnas()
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar datos: " & ex.Message)
        End Try
    End Sub

    Private Sub ConfigurarColumnas()
        If DataGridView1.Columns.Count > 0 Then
            For Each col As DataGridViewColumn In DataGridView1.Columns
                Select Case col.Name
                    Case "Clave" : col.Width = 60
                    Case "Nombre" : col.Width = 180
                    Case "Direccion" : col.Width = 220
                    Case "Telefono", "Celular" : col.Width = 90
                    Case "Cantidad" : col.Width = 70
                    Case "Ult_pago", "Fecha_Alta" : col.Width = 100
                    Case "Comunidad", "Tipo_cliente" : col.Width = 120
                    Case "ip" : col.Width = 120
                    ' Hidden because every row shares the status chosen in ComboBox1.
                    Case "estatus" : col.Visible = False
                End Select
            Next
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        PrintPreviewDialog1.Document = PrintDocument1
        PrintPreviewDialog1.ShowDialog()
    End Sub

    Private Sub PrintDocument1_BeginPrint(sender As Object, e As PrintEventArgs) Handles PrintDocument1.BeginPrint
        paginaActual = 1
        ' Resetting here lets a second run, such as printing after the preview has rendered, start
        ' again from the first row.
        filaActual = 0
    End Sub

    Private Sub PrintDocument1_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Using fuente As New Font("Arial", 9), fuenteTitulo As New Font("Arial", 12, FontStyle.Bold)
        Dim posY As Integer = 60
        Dim margenX As Integer = 50
        Dim alturaFila As Integer = 20

        e.Graphics.DrawString("Reporte de Clientes", fuenteTitulo, Brushes.Black, margenX, posY)
        posY += 40

        ' Prints a subset of the columns, paired by index with anchos. With margenX 50, Clave
        ' starts at x 50, Nombre at 100 and Telefono at 280.
        Dim columnas As String() = {"Clave", "Nombre", "Telefono", "Celular", "Comunidad", "Tipo_cliente", "ip"}
        Dim anchos As Integer() = {50, 180, 90, 90, 120, 120, 100}

        Dim x As Integer = margenX
        For i As Integer = 0 To columnas.Length - 1
            e.Graphics.DrawString(columnas(i), fuente, Brushes.Black, x, posY)
            x += anchos(i)
        Next

        posY += alturaFila

        ' Every page repeats the title and header, so the first data row sits at posY 120, after
        ' 60 + 40 + 20. With an empty table only the header prints.
        While filaActual < datos.Rows.Count
            x = margenX
            For i As Integer = 0 To columnas.Length - 1
                Dim texto As String = datos.Rows(filaActual)(columnas(i)).ToString()
                e.Graphics.DrawString(texto, fuente, Brushes.Black, x, posY)
                x += anchos(i)
            Next
            posY += alturaFila
            filaActual += 1

            ' Checked after drawing a row: if the next row would cross the bottom margin, the page
            ' ends, and HasMorePages makes the framework call PrintPage again with filaActual
            ' kept.
            If posY + alturaFila > e.MarginBounds.Bottom Then
                e.HasMorePages = True
                Return
            End If
        End While

        ' Reached only once every row has been drawn, which ends the print job.
        e.HasMorePages = False
        End Using
    End Sub

    ''' <summary>
    ''' Requiring the other combo to have a selection avoids reading SelectedItem while it is still
    ''' Nothing during form load.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        If ComboBox2.SelectedIndex <> -1 Then
            CargarDatos()
        End If
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox2.SelectedIndexChanged
        If ComboBox1.SelectedIndex <> -1 Then
            CargarDatos()
        End If
    End Sub
    Private Sub DataGridView1_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellDoubleClick
        Try
            ' Clicks on the header row arrive with RowIndex -1.
            If e.RowIndex < 0 Then Return
            If DataGridView1.Rows(e.RowIndex).Cells("Clave").Value Is Nothing Then Return
            ' The key is stored in idcliente before modClientes is created and shown.
            idcliente = Convert.ToInt32(DataGridView1.Rows(e.RowIndex).Cells("Clave").Value)
            Dim FRM As New modClientes
            FRM.MdiParent = MDIParent1
            FRM.Show()
            FRM.BringToFront()
        Catch ex As Exception
            MessageBox.Show(Me, "Error al abrir el formulario de modificación: " & ex.Message)
        End Try
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            ' Exports the table currently bound to the grid, so the active filters apply.
            If datos.Rows.Count = 0 Then
                MessageBox.Show(Me, "No hay datos para exportar.")
                Return
            End If

            Dim workbook As New XLWorkbook()
            Dim worksheet As IXLWorksheet = workbook.Worksheets.Add("Clientes")

            Dim columnas As String() = {"Clave", "Nombre", "Direccion", "Telefono", "Celular", "Cantidad", "Ult_pago", "Comunidad", "Tipo_cliente", "Fecha_Alta", "ip"}

            For i As Integer = 0 To columnas.Length - 1
                worksheet.Cell(1, i + 1).Value = columnas(i)
            Next

            For fila As Integer = 0 To datos.Rows.Count - 1
                For col As Integer = 0 To columnas.Length - 1
                    ' Sheet row fila + 2 skips the header in row 1. FromObject passes each cell's
                    ' value through rather than its text.
                    worksheet.Cell(fila + 2, col + 1).Value = XLCellValue.FromObject(datos.Rows(fila)(columnas(col)))
                Next
            Next

            ' A relative name, so the file goes to the current working directory. The
            ' seconds-level timestamp gives each export made in a different second its own file.
            Dim path As String = $"Clientes_{DateTime.Now:yyyyMMdd_HHmmss}.xlsx"
            workbook.SaveAs(path)

            ' Hands the saved file to Explorer, which opens it with the associated application.
            Process.Start("explorer.exe", path)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al exportar a Excel: " & ex.Message)
        End Try
    End Sub

End Class
