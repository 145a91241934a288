Imports System.IO
Imports System.Drawing.Printing
Imports MySql.Data.MySqlClient

Public Class reiPag

    ''' <summary>
    ''' Connection string read once when the form is created; every query method opens its own
    ''' short-lived connection with it and disposes it through Using.
    ''' </summary>
    Private cadenaConexion As String = variables.CadenaConexion()
    ''' <summary>
    ''' Holds the selected receipt's fields as display-ready text. Button1_Click overwrites the same
    ''' keys on each click, and PrintDocument1_PrintPage reads them by key, so a key must be filled
    ''' before the preview renders or the indexer throws KeyNotFoundException.
    ''' </summary>
    Private datosRecibo As New Dictionary(Of String, String)
    ''' <summary>
    ''' Same role as datosRecibo, but for the selected movement. It is filled by Button2_Click and
    ''' read by PrintDocument2_PrintPage.
    ''' </summary>
    Private datosMovimiento As New Dictionary(Of String, String)
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach the PrintPage handlers. Each document draws
    ''' one page, because HasMorePages is never set.
    ''' </summary>
    Private WithEvents PrintDocument1 As New System.Drawing.Printing.PrintDocument
    Private WithEvents PrintDocument2 As New System.Drawing.Printing.PrintDocument
    ''' <summary>
    ''' Showing this preview raises PrintDocument1.PrintPage to render the page, and printing from
    ''' the preview raises it again. The handler must therefore rebuild the whole page from
    ''' datosRecibo on every call.
    ''' </summary>
    Private PrintPreviewDialog1 As New PrintPreviewDialog With {.Document = PrintDocument1}
    Private PrintPreviewDialog2 As New PrintPreviewDialog With {.Document = PrintDocument2}

    Private Sub reiPag_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The form is attached to the MDI parent before loading. All three loaders then filter by
        ' the same variables.idcliente.
        Me.MdiParent = My.Forms.MDIParent1
        DateTimePicker1.Value = DateTime.Now
        CargarDatosCliente()
        CargarRecibos()
        CargarMovimientos()
    End Sub

    Private Sub CargarDatosCliente()
        Using conn As New MySqlConnection(cadenaConexion)
            conn.Open()
            Dim cmd As New MySqlCommand("SELECT * FROM vista_clientes WHERE clave = @clave", conn)
            ' Parameter binding passes the client key as a value rather than splicing it into the
            ' SQL text.
            cmd.Parameters.AddWithValue("@clave", variables.idcliente)
            Using reader = cmd.ExecuteReader()
                If reader.Read() Then
                    TextBox1.Text = reader("Clave").ToString()
                    TextBox2.Text = reader("Comunidad").ToString()
                    TextBox3.Text = reader("Nombre").ToString()
                    TextBox4.Text = reader("Direccion").ToString()
                    TextBox5.Text = reader("Telefono").ToString()
                    TextBox6.Text = reader("Celular").ToString()
                    TextBox7.Text = reader("Cantidad").ToString()
                Else
                    ' When no row matches, the text boxes keep their designer contents, and both
                    ' print handlers copy whatever those boxes hold.
                    MessageBox.Show(Me, "Cliente no encontrado.")
                End If
            End Using
        End Using
    End Sub

    Private Sub CargarRecibos()
        Dim dt As New DataTable()
        Using conn As New MySqlConnection(cadenaConexion)
            conn.Open()
            ' Only paid receipts (non-null fecha_pago) are listed, newest id first. The selected
            ' column names must match the Cells names read in Button1_Click.
            Dim cmd As New MySqlCommand("SELECT id, total_a_pagar, MES_QUE_CUBRE, fecha_pago, forma_pago FROM vista_recibos WHERE cliente_id = @id and fecha_pago is not null ORDER BY id DESC", conn)
            cmd.Parameters.AddWithValue("@id", variables.idcliente)
            Dim adapter As New MySqlDataAdapter(cmd)
            ' Fill runs on the already open connection. The filled DataTable is disconnected, so
            ' binding it after the Using block closes the connection is fine.
            adapter.Fill(dt)
        End Using
        DataGridView1.DataSource = dt
    End Sub

    Private Sub CargarMovimientos()
        Dim dt As New DataTable()
        Using conn As New MySqlConnection(cadenaConexion)
            conn.Open()
            ' Unlike receipts, every movement of the client is listed, ordered by fecha, latest
            ' first.
            Dim cmd As New MySqlCommand("SELECT id, concepto, descripcion, cantidad, fecha FROM vista_entradassalidas WHERE cliente_id = @id ORDER BY fecha DESC", conn)
            cmd.Parameters.AddWithValue("@id", variables.idcliente)
            Dim adapter As New MySqlDataAdapter(cmd)
            adapter.Fill(dt)
        End Using
        DataGridView2.DataSource = dt
    End Sub

    ''' <summary>
    ''' Returns the holidays of year anio that fall on or after fechaImpresion, oldest first, as
    ''' ready-to-draw lines. If none qualify, it returns an empty list and the callers skip the
    ''' holiday section.
    ''' </summary>
    Private Function ObtenerDiasFestivosVigentes(anio As Integer, fechaImpresion As Date) As List(Of String)
        Dim lista As New List(Of String)
        Using conn As New MySqlConnection(cadenaConexion)
            conn.Open()
            Dim cmd As New MySqlCommand("SELECT fecha, descripcion FROM dias_festivos WHERE YEAR(fecha) = @anio AND fecha >= @fecha ORDER BY fecha", conn)
            cmd.Parameters.AddWithValue("@anio", anio)
            ' Only the date part is passed, so a holiday on the print day itself still satisfies
            ' fecha >= @fecha.
            cmd.Parameters.AddWithValue("@fecha", fechaImpresion.Date)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim fecha = reader.GetDateTime("fecha")
                    ' Each line is the Spanish (Mexico) weekday name, a two-digit day, "de", the
                    ' month name, then ": " and the description.
                    lista.Add(fecha.ToString("dddd dd 'de' MMMM", New System.Globalization.CultureInfo("es-MX")) & ": " & reader("descripcion").ToString())
                End While
            End Using
        End Using
        Return lista
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If DataGridView1.CurrentRow Is Nothing Then
            MessageBox.Show(Me, "Selecciona un recibo.")
            Exit Sub
        End If
        ' The row must contain id, MES_QUE_CUBRE, fecha_pago, forma_pago and total_a_pagar
        ' columns, which the CargarRecibos query supplies.
        datosRecibo("folio") = DataGridView1.CurrentRow.Cells("id").Value.ToString()
        datosRecibo("mes") = DataGridView1.CurrentRow.Cells("MES_QUE_CUBRE").Value.ToString()
        ' fecha_pago is never null here because the query excludes such rows. The date is stored
        ' as yyyy-MM-dd text so PrintPage can parse it back with CDate and reformat it as
        ' dd/MM/yyyy.
        datosRecibo("fecha_pago") = CDate(DataGridView1.CurrentRow.Cells("fecha_pago").Value).ToString("yyyy-MM-dd")
        datosRecibo("forma_pago") = DataGridView1.CurrentRow.Cells("forma_pago").Value.ToString()
        ' Formats the amount with at least one integer digit and two decimals; for example, 1250.5
        ' becomes "$ 1250.50".
        datosRecibo("total") = Format(CDec(DataGridView1.CurrentRow.Cells("total_a_pagar").Value), "$ ###0.00")
        ' Client details come from the text boxes filled at load, not from a fresh query.
        datosRecibo("cliente") = TextBox3.Text
        datosRecibo("direccion") = TextBox4.Text
        datosRecibo("comunidad") = TextBox2.Text
        datosRecibo("telefono") = TextBox5.Text
        datosRecibo("celular") = TextBox6.Text
        datosRecibo("clave_cliente") = TextBox1.Text

        ' The dictionary must be complete before this call, because the preview immediately raises
        ' PrintPage.
        PrintPreviewDialog1.ShowDialog()
    End Sub

    Private Sub PrintDocument1_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim g = e.Graphics
        ' y is the vertical cursor for the page. Each printed row adds a fixed step to it, and x
        ' positions 180 and 400 form two columns.
        Dim y = 50
        Dim fontNormal = New Font("Arial", 10)
        Dim fontBold = New Font("Arial", 10, FontStyle.Bold)
        Dim fontTitulo = New Font("Arial", 14, FontStyle.Bold)

        ' Logo
        If File.Exists("C:\sistema\logo.png") Then
            Using logo = Image.FromFile("C:\sistema\logo.png")
                g.DrawImage(logo, 50, y, 100, 100)
            End Using
        End If
        g.DrawString("REIMPRESIÓN", fontTitulo, Brushes.Black, 600, y)

        ' The logo spans y 50 to 150, so this step to 160 starts the text just below it.
        y += 110
        g.DrawString("Folio: " & datosRecibo("folio"), fontBold, Brushes.Black, 180, y)
        g.DrawString("Fecha de Pago: " & CDate(datosRecibo("fecha_pago")).ToString("dd/MM/yyyy"), fontNormal, Brushes.Black, 400, y)

        y += 20
        g.DrawString("Clave Cliente: " & datosRecibo("clave_cliente"), fontNormal, Brushes.Black, 180, y)
        g.DrawString("Teléfono: " & datosRecibo("telefono"), fontNormal, Brushes.Black, 400, y)

        y += 20
        g.DrawString("Nombre: " & datosRecibo("cliente"), fontNormal, Brushes.Black, 180, y)
        y += 20
        g.DrawString("Celular: " & datosRecibo("celular"), fontNormal, Brushes.Black, 400, y)

        y += 20
        g.DrawString("Dirección: " & datosRecibo("direccion"), fontNormal, Brushes.Black, 180, y)

        y += 20
        g.DrawString("Comunidad: " & datosRecibo("comunidad"), fontNormal, Brushes.Black, 180, y)

        y += 30
        g.DrawLine(Pens.Black, 50, y, 750, y)

        y += 20
        g.DrawString("Mes que cubre: ", fontBold, Brushes.Black, 180, y)
        g.DrawString(datosRecibo("mes"), fontTitulo, Brushes.Black, 330, y)

        y += 40
        g.DrawString("Forma de pago: " & datosRecibo("forma_pago"), fontNormal, Brushes.Black, 180, y)
        g.DrawString("Total: " & datosRecibo("total"), fontTitulo, Brushes.Black, 500, y)

        y += 30
        g.DrawString("Corte a partir del 3 de cada mes", fontNormal, Brushes.Black, 180, y)

        ' Sección de días festivos vigentes
        y += 40
        ' The year comes from the payment date, while the cutoff is the current date. When the
        ' payment year is earlier than the current year, every holiday of that year precedes
        ' today, so the list is empty and the section is left out.
        Dim anio = CDate(datosRecibo("fecha_pago")).Year
        Dim festivos = ObtenerDiasFestivosVigentes(anio, Date.Now)
        If festivos.Count > 0 Then
            g.DrawString("Días no laborables restantes de " & anio, fontBold, Brushes.Black, 50, y)
            y += 20
            For Each linea In festivos
                g.DrawString(linea, fontNormal, Brushes.Black, 50, y)
                y += 20
            Next
        End If
        ' The fonts are created and disposed inside each PrintPage call because the handler runs
        ' once per preview render and once per print.
        fontNormal.Dispose()
        fontBold.Dispose()
        fontTitulo.Dispose()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If DataGridView2.CurrentRow Is Nothing Then
            MessageBox.Show(Me, "Selecciona un movimiento.")
            Exit Sub
        End If
        ' CDec and CDate below require non-null cantidad and fecha in the selected row.
        datosMovimiento("folio") = DataGridView2.CurrentRow.Cells("id").Value.ToString()
        datosMovimiento("concepto") = DataGridView2.CurrentRow.Cells("concepto").Value.ToString()
        datosMovimiento("descripcion") = DataGridView2.CurrentRow.Cells("descripcion").Value.ToString()
        datosMovimiento("cantidad") = Format(CDec(DataGridView2.CurrentRow.Cells("cantidad").Value), "$ ###0.00")
        ' Stored in yyyy-MM-dd form for the same round trip through CDate as the receipt date.
        datosMovimiento("fecha") = CDate(DataGridView2.CurrentRow.Cells("fecha").Value).ToString("yyyy-MM-dd")
        datosMovimiento("cliente") = TextBox3.Text
        datosMovimiento("direccion") = TextBox4.Text
        datosMovimiento("comunidad") = TextBox2.Text
        datosMovimiento("telefono") = TextBox5.Text
        datosMovimiento("celular") = TextBox6.Text
        datosMovimiento("clave_cliente") = TextBox1.Text

        PrintPreviewDialog2.ShowDialog()
    End Sub

    Private Sub PrintDocument2_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PrintDocument2.PrintPage
        Dim g = e.Graphics
        Dim fontNormal = New Font("Arial", 10)
        Dim fontBold = New Font("Arial", 10, FontStyle.Bold)
        Dim fontTitulo = New Font("Arial", 14, FontStyle.Bold)
        Dim y = 50

        ' Logo
        If File.Exists("C:\sistema\logo.png") Then
            Using logo = Image.FromFile("C:\sistema\logo.png")
                g.DrawImage(logo, 50, y, 100, 100)
            End Using
        End If

        ' Here y becomes 60, so the header rows sit beside the logo (x 50 to 150) instead of below
        ' it. The text at x 180 clears the logo's right edge.
        y += 10
        g.DrawString("Folio: " & datosMovimiento("folio"), fontBold, Brushes.Black, 180, y)
        g.DrawString("Fecha: " & CDate(datosMovimiento("fecha")).ToString("dd/MM/yyyy"), fontNormal, Brushes.Black, 400, y)

        y += 20
        g.DrawString("Clave Cliente: " & datosMovimiento("clave_cliente"), fontNormal, Brushes.Black, 180, y)
        g.DrawString("Teléfono: " & datosMovimiento("telefono"), fontNormal, Brushes.Black, 400, y)

        y += 20
        g.DrawString("Nombre: " & datosMovimiento("cliente"), fontNormal, Brushes.Black, 180, y)
        y += 20
        g.DrawString("Celular: " & datosMovimiento("celular"), fontNormal, Brushes.Black, 400, y)
        y += 20
        g.DrawString("Dirección: " & datosMovimiento("direccion"), fontNormal, Brushes.Black, 180, y)

        y += 20
        g.DrawString("Comunidad: " & datosMovimiento("comunidad"), fontNormal, Brushes.Black, 180, y)

        y += 30
        g.DrawLine(Pens.Black, 50, y, 750, y)

        y += 20
        g.DrawString("Concepto: ", fontBold, Brushes.Black, 180, y)
        ' The concept value is drawn at x 300, next to its bold label, in the larger title font.
        g.DrawString(datosMovimiento("concepto"), fontTitulo, Brushes.Black, 300, y)

        y += 40
        g.DrawString("Descripción: ", fontBold, Brushes.Black, 180, y)
        g.DrawString(datosMovimiento("descripcion"), fontNormal, Brushes.Black, 300, y)

        y += 30
        g.DrawString("Monto: " & datosMovimiento("cantidad"), fontTitulo, Brushes.Black, 500, y)

        y += 30
        ' On this page the reprint marker is red and sits below the amount, whereas the receipt
        ' page puts it in the top-right corner.
        g.DrawString("REIMPRESIÓN", fontBold, Brushes.Red, 180, y)

        ' Sección de días festivos vigentes
        y += 40
        ' The holiday year is taken from the movement date, while the cutoff is the moment of
        ' printing, so the list appears only when the movement falls in the current year.
        Dim anio = CDate(datosMovimiento("fecha")).Year
        Dim fechaImpresion = Date.Now
        Dim festivos = ObtenerDiasFestivosVigentes(anio, fechaImpresion)
        If festivos.Count > 0 Then
            g.DrawString("Días no laborables restantes de " & anio, fontBold, Brushes.Black, 50, y)
            y += 20
            For Each linea In festivos
                g.DrawString(linea, fontNormal, Brushes.Black, 50, y)
                y += 20
            Next
        End If
        fontNormal.Dispose()
        fontBold.Dispose()
        fontTitulo.Dispose()
    End Sub

End Class
