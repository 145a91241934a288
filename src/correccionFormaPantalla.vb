' Shows payments already collected since a chosen date, by default the last seven days, so the
' operator can open the correction of a payment's form. Cargar queries the database and stores the
' table in pagosCobrados. Filtrar narrows that same table in memory without another query. Abrir
' opens the correction dialog for the selected row and then calls Cargar again.
Imports MySql.Data.MySqlClient

' Pantalla con los pagos ya cobrados para abrir la corrección de su forma de pago.
Partial Public Class correccionFormaPantalla

    ''' <summary>
    ''' Stays Nothing until the first successful load, and Filtrar does nothing until then.
    ''' </summary>
    Private pagosCobrados As DataTable

    Public Sub New()
        Construir()
    End Sub

#Region "Diagnóstico"

    Private Sub Construir()
        Text = "Corregir la forma de un pago"
        ClientSize = New Size(1000, 560)
        MinimumSize = New Size(820, 480)

        Controls.Add(New Label With {
            .Text = "Los pagos ya cobrados. Toca el que quedó con la forma equivocada y se abre su corrección." & vbCrLf &
                    "Corregir aquí es lo que evita el movimiento de caja a mano para cuadrar el corte.",
            .Location = New Point(14, 10),
            .Size = New Size(960, 34),
            .ForeColor = Color.DimGray})

        Controls.Add(New Label With {.Text = "Cobrados desde:", .Location = New Point(14, 56), .Size = New Size(100, 20)})
        dtpDesde = New DateTimePicker With {
            .Location = New Point(120, 52),
            .Size = New Size(140, 24),
            .Format = DateTimePickerFormat.Short,
            .Value = Date.Today.AddDays(-7)}
        ' Changing the date goes back to the database. Typing in the search box only filters rows
        ' already loaded.
        AddHandler dtpDesde.ValueChanged, Sub(s, e) Cargar()
        Controls.Add(dtpDesde)

        Controls.Add(New Label With {.Text = "Buscar:", .Location = New Point(286, 56), .Size = New Size(50, 20)})
        txtBuscar = New TextBox With {.Location = New Point(338, 52), .Size = New Size(260, 24)}
        AddHandler txtBuscar.TextChanged, Sub(s, e) Filtrar()
        Controls.Add(txtBuscar)

        rejilla = New DataGridView With {
            .Location = New Point(14, 88),
            .Size = New Size(960, 420),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        AddHandler rejilla.CellDoubleClick, AddressOf Abrir
        ' Pressing Enter acts like a double click on the current row.
        AddHandler rejilla.KeyDown, Sub(s, e)
                                        If e.KeyCode = Keys.Enter Then Abrir(Nothing, Nothing)
                                    End Sub
        Controls.Add(rejilla)

        lblEstado = New Label With {
            .Location = New Point(14, 516),
            .Size = New Size(960, 30),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(lblEstado)

        ' The MDI parent is set and the first load happens in Load, not in the constructor.
        AddHandler Me.Load, Sub(s, e)
                                MdiParent = My.Forms.MDIParent1
                                Cargar()
                            End Sub
    End Sub

    Private Sub Cargar()
        Try
            Using conexion = Datos.AbrirConexion()
                ' Sets the MySQL session locale on the same connection before the query, so month
                ' or day names formatted by MySQL come out in Spanish.
                Datos.Ejecutar(conexion, "SET lc_time_names = 'es_MX'", Nothing)
                Me.pagosCobrados = CorreccionFormaPago.CobradosDeTodos(conexion, dtpDesde.Value.Date)
            End Using

            rejilla.DataSource = Me.pagosCobrados

            ' Columns are hidden or renamed only if the query returned them, so a missing column
            ' does not raise an error.
            Ocultar("cliente_id")
            Ocultar("forma_id")
            Rotular("clave", "Cliente")
            Rotular("nombre", "Nombre")
            Rotular("mes_que_cubre", "Mes que cubre")
            Rotular("fecha_pago", "Se cobró el")
            Rotular("cantidad", "Importe")
            Rotular("forma", "Quedó como")
            Rotular("respaldo", "Respaldo")

            If rejilla.Columns.Contains("fecha_pago") Then
                rejilla.Columns("fecha_pago").DefaultCellStyle.Format = "dd/MM/yyyy"
            End If
            If rejilla.Columns.Contains("cantidad") Then
                rejilla.Columns("cantidad").DefaultCellStyle.Format = "C2"
                rejilla.Columns("cantidad").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If

            ' Reapplies the current search text to the newly loaded table and refreshes the count.
            Filtrar()
        Catch ex As Exception
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "No se pudieron cargar los pagos: " & ex.Message
        End Try
    End Sub

    Private Sub Ocultar(columna As String)
        If rejilla.Columns.Contains(columna) Then rejilla.Columns(columna).Visible = False
    End Sub

    Private Sub Rotular(columna As String, encabezado As String)
        If rejilla.Columns.Contains(columna) Then rejilla.Columns(columna).HeaderText = encabezado
    End Sub

    Private Sub Filtrar()
        If Me.pagosCobrados Is Nothing Then Exit Sub

        ' Single quotes are doubled so the text can sit inside a RowFilter literal, and the LIKE
        ' parts also go through Datos.EscaparLike. The client key must match exactly as text:
        ' typing 123 finds key 123, or names and forms containing 123.
        Dim texto = txtBuscar.Text.Trim().Replace("'", "''")
        If texto = "" Then
            Me.pagosCobrados.DefaultView.RowFilter = ""
        Else
            Me.pagosCobrados.DefaultView.RowFilter =
                $"nombre LIKE '%{Datos.EscaparLike(texto)}%' OR forma LIKE '%{Datos.EscaparLike(texto)}%' OR CONVERT(clave, 'System.String') = '{texto}'"
        End If

        lblEstado.ForeColor = Color.DimGray
        lblEstado.Text = Me.pagosCobrados.DefaultView.Count.ToString() & " pago(s). Toca el que quedó mal para corregirlo."
    End Sub

    Private Sub Abrir(sender As Object, e As EventArgs)
        ' A read-only session is stopped here, before any row is read.
        If Sesion.BloqueadoPorSoloConsulta(Me, "corregir la forma de pago") Then Exit Sub
        If rejilla.CurrentRow Is Nothing Then Exit Sub

        Dim fila = TryCast(rejilla.CurrentRow.DataBoundItem, DataRowView)
        ' Rows without a client id cannot open a correction and are ignored.
        If fila Is Nothing OrElse fila.Row.IsNull("cliente_id") Then Exit Sub

        Using dialogo = New correccionFormaDialogo(Convert.ToInt32(fila.Row("cliente_id")), Convert.ToString(fila.Row("nombre")))
            dialogo.ShowDialog(Me)
        End Using

        ' The list is reloaded however the dialog was closed, so a corrected form shows up right
        ' away.
        Cargar()
    End Sub

#End Region

End Class
