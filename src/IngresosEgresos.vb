' Records one income or expense movement for the client whose key is in variables.idcliente, then
' previews a printed receipt for it. On load, the form fills the client text boxes from
' vista_clientes and binds the concept list from gastos_concepto. Button1 checks the amount and
' the concept and takes the sign from the concept's tipo. In one transaction it inserts into
' entradassalidas and sets cliente.ult_pago, then reloads the inserted row into ultimoMovimiento.
' PrintPage draws only from that table, so the preview is meaningful only after a successful save;
' closing the preview closes this form and shows Principal.
Imports System.Data
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient

Public Class IngresosEgresos
    ''' <summary>
    ''' Holds the joined row of the last saved movement. It is Nothing until Button1 saves one, and
    ''' PrintPage draws nothing while it is Nothing or empty.
    ''' </summary>
    Private ultimoMovimiento As DataTable
    Private Sub IngresosEgresos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DateTimePicker1.Value = DateTime.Now
        Me.MdiParent = MDIParent1

        Try
            Using cn = Datos.AbrirConexion()
                Dim dt = Datos.Consultar(cn, "SELECT * FROM vista_clientes WHERE clave = @clave",
                                     Datos.Parametros("@clave", variables.idcliente))
                ' If no client row matches, the text boxes are left as they are, and Button1 still
                ' inserts whatever text they hold, because it reads the client data from these
                ' boxes and not from the database.
                If dt.Rows.Count > 0 Then
                    Dim row = dt.Rows(0)
                    TextBox1.Text = row("clave").ToString()
                    TextBox2.Text = row("nombre").ToString()
                    TextBox3.Text = row("direccion").ToString()
                    TextBox4.Text = row("telefono").ToString()
                    TextBox5.Text = row("celular").ToString()
                    TextBox6.Text = row("comunidad").ToString()
                End If

                ' Comboconcepto
                ComboBox1.DataSource = Datos.Consultar(cn, "SELECT id, descripcion FROM gastos_concepto", Nothing)
                ' With ValueMember set to id, SelectedValue yields the concept id that Button1
                ' parses as an integer.
                ComboBox1.DisplayMember = "descripcion"
                ComboBox1.ValueMember = "id"
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar datos: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The read-only session check runs before the confirmation, so a blocked user is never
        ' asked to confirm.
        If Sesion.BloqueadoPorSoloConsulta(Me, "registrar ingresos o egresos") Then Return
        If MessageBox.Show(Me, "¿Seguro que deseas ingresar el registro?", "Confirmar",
                       MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        Dim cantidad As Decimal
        ' Empty text, non-numeric text, "0" and negative values all stop here. The KeyPress filter
        ' does not catch pasted text or repeated dots, so this parse is the real check.
        If Not Decimal.TryParse(TextBox7.Text, cantidad) OrElse cantidad <= 0 Then
            MessageBox.Show(Me, "La cantidad debe ser mayor a cero y válida.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        If ComboBox1.SelectedValue Is Nothing Then
            MessageBox.Show(Me, "Selecciona un concepto válido.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Dim conceptoId As Integer
        If Not Integer.TryParse(ComboBox1.SelectedValue?.ToString(), conceptoId) Then
            MessageBox.Show(Me, "Concepto inválido.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Try
            Using cn = Datos.AbrirConexion()
                ' Convert.ToString turns both a missing row (Nothing) and DBNull into an empty
                ' string, and the check below catches that.
                Dim tipo As String = Convert.ToString(Datos.Escalar(cn, "SELECT tipo FROM gastos_concepto WHERE id = @id",
                                                        Datos.Parametros("@id", conceptoId)))
                If tipo = "" Then
                    MessageBox.Show(Me, "No se encontró el tipo del concepto.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' Si es egreso (tipo distinto de 1), restamos
                If tipo <> "1" Then
                    cantidad = cantidad * -1D
                End If

                ' The insert and the ult_pago update commit together. On any failure both are
                ' rolled back and the exception is rethrown to the outer Catch, which leaves the
                ' form open and ultimoMovimiento unchanged.
                Using tran = cn.BeginTransaction()
                    Try
                        Using cmdInsert As New MySqlCommand("INSERT INTO entradassalidas
                                (cliente_id, nombre, direccion, telefono, comunidad, celular, concepto_id, cantidad, descripcion)
                             VALUES (@cliente_id, @nombre, @direccion, @telefono, @comunidad, @celular, @concepto_id, @cantidad, @descripcion)", cn, tran)
                            With cmdInsert.Parameters
                                ' cliente_id is sent as the text that load copied from the clave
                                ' column.
                                .AddWithValue("@cliente_id", TextBox1.Text)
                                .AddWithValue("@nombre", TextBox2.Text)
                                .AddWithValue("@direccion", TextBox3.Text)
                                .AddWithValue("@telefono", TextBox4.Text)
                                .AddWithValue("@comunidad", TextBox6.Text)
                                .AddWithValue("@celular", TextBox5.Text)
                                .AddWithValue("@concepto_id", conceptoId)
                                .AddWithValue("@cantidad", cantidad)
                                .AddWithValue("@descripcion", RichTextBox1.Text)
                                cmdInsert.ExecuteNonQuery()
                            End With
                        End Using

                        Using cmdUpdate As New MySqlCommand("UPDATE cliente SET ult_pago = @fecha WHERE id = @id", cn, tran)
                            ' .Date drops the time part. The picker is set to now on load, so
                            ' ult_pago defaults to today and is updated for both incomes and
                            ' expenses.
                            cmdUpdate.Parameters.AddWithValue("@fecha", DateTimePicker1.Value.Date)
                            cmdUpdate.Parameters.AddWithValue("@id", TextBox1.Text)
                            cmdUpdate.ExecuteNonQuery()
                        End Using

                        tran.Commit()
                    Catch
                        tran.Rollback()
                        Throw
                    End Try
                End Using

                MessageBox.Show(Me, "Registro insertado correctamente.", "Éxito", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' This runs after the commit on the same connection. It takes the entradassalidas
                ' row inserted by this connection, and that row is the only data PrintPage draws.
                ultimoMovimiento = Datos.Consultar(cn, "SELECT e.*, g.descripcion AS concepto
                     FROM entradassalidas e
                     INNER JOIN gastos_concepto g ON e.concepto_id = g.id
                     WHERE e.id = LAST_INSERT_ID()", Nothing)
            End Using


            PrintPreviewDialog1.Document = PrintDocument1
            Dim result As DialogResult = PrintPreviewDialog1.ShowDialog()
            ' Both OK and Cancel close this form and show Principal. Any other result leaves the
            ' form open.
            If result = DialogResult.OK OrElse result = DialogResult.Cancel Then
                Me.Close()
                Principal.MdiParent = MDIParent1
                Principal.Show()
            End If

        Catch ex As Exception
            MessageBox.Show(Me, "Error al insertar el registro: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub TextBox7_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox7.KeyPress
        ' Control keys such as Backspace, digits and "." pass; every other key is discarded before
        ' it reaches the box.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) AndAlso e.KeyChar <> "."c Then
            e.Handled = True
        End If
    End Sub

    Private Sub PrintDocument1_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PrintDocument1.PrintPage
        If ultimoMovimiento Is Nothing OrElse ultimoMovimiento.Rows.Count = 0 Then Return
        Dim row As DataRow = ultimoMovimiento.Rows(0)

        Dim gfx As Graphics = e.Graphics
        Dim fuente As New Font("Arial", 10)
        ' yPos is the vertical drawing cursor in page units, and each line moves it down by a
        ' fixed step.
        Dim yPos As Integer = 40

        Dim title As String = "IMPRESIÓN DE MOVIMIENTO"
        Dim fuenteTitulo As New Font("Arial", 12, FontStyle.Bold)
        Dim anchoTitulo As Single = gfx.MeasureString(title, fuenteTitulo).Width
        ' Centers the title. For example, a page width of 850 and a title width of 250 give x =
        ' 300.
        gfx.DrawString(title, fuenteTitulo, Brushes.Black, (e.PageBounds.Width - anchoTitulo) / 2, yPos)
        fuenteTitulo.Dispose()
        yPos += 40

        gfx.DrawString("Fecha de impresión: " & DateTime.Now.ToString("dd/MM/yyyy"), fuente, Brushes.Black, 50, yPos)
        yPos += 30

        gfx.DrawString("Cliente: " & row("nombre").ToString(), fuente, Brushes.Black, 50, yPos)
        yPos += 25
        gfx.DrawString("Dirección: " & row("direccion").ToString(), fuente, Brushes.Black, 50, yPos)
        yPos += 25
        gfx.DrawString("Comunidad: " & row("comunidad").ToString(), fuente, Brushes.Black, 50, yPos)
        yPos += 25
        gfx.DrawString("Teléfono: " & row("telefono").ToString(), fuente, Brushes.Black, 50, yPos)
        yPos += 25

        yPos += 20
        gfx.DrawString("Concepto: " & row("concepto").ToString(), fuente, Brushes.Black, 50, yPos)
        yPos += 25

        gfx.DrawString("Descripción:", fuente, Brushes.Black, 50, yPos)
        yPos += 20
        gfx.DrawString(row("descripcion").ToString(), fuente, Brushes.Black, 70, yPos)
        yPos += 40

        Using fuenteCantidad As New Font("Arial", 11, FontStyle.Bold)
            ' Math.Abs prints expenses, which are stored negative, as positive amounts. For
            ' example, -150 prints as "150.00", with N2 adding the culture's group separators.
            gfx.DrawString("Cantidad: $" & Math.Abs(CDec(row("cantidad"))).ToString("N2"), fuenteCantidad, Brushes.Black, 50, yPos)
        End Using
        yPos += 40
        Dim dtFestivos As DataTable
        Try
            ' Cargar días festivos futuros
            dtFestivos = Datos.Consultar(
            "SELECT descripcion, fecha FROM dias_festivos WHERE fecha >= CURDATE() ORDER BY fecha ASC", Nothing)

            If dtFestivos.Rows.Count > 0 Then
                gfx.DrawString("Próximos días festivos:", fuente, Brushes.Black, 50, yPos)
                yPos += 25

                ' Each future holiday takes one 20-unit line on this same page, since HasMorePages
                ' is never set.
                For Each festivoRow As DataRow In dtFestivos.Rows
                    gfx.DrawString("- " & festivoRow("descripcion").ToString() & " (" & CDate(festivoRow("fecha")).ToString("dd/MM/yyyy") & ")",
                       fuente, Brushes.Black, 70, yPos)
                    yPos += 20
                Next
            End If

        Catch ex As Exception
            ' A query error is drawn in red on the page instead of showing a dialog, so the rest
            ' of the receipt still renders.
            gfx.DrawString("Error al cargar días festivos: " & ex.Message, fuente, Brushes.Red, 50, yPos)
        End Try
        ' The title font and the amount font are released earlier, so this releases the last font
        ' created in this handler.
        fuente.Dispose()

    End Sub


End Class
