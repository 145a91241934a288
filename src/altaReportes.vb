' Registers a new report for the client whose id is held in the shared idcliente. On load, the
' form adds a report-type selector built in code, then fetches the client's id and name, closing
' itself if no row is found. Saving needs a session that is not read-only, non-blank detail text,
' a chosen type and a Yes confirmation. It then inserts into reporte with
' ReporteTipos.StatusActivo, closes the form and shows Principal again, which the form also does
' whenever it raises Leave.
Imports MySql.Data.MySqlClient

Public Class altaReportes

    ' Selector del tipo de reporte; se crea en tiempo de ejecución, no en el Designer.
    Private cboTipo As ComboBox

    Private Sub reportes_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        Principal.MdiParent = MDIParent1
        Principal.Show()
    End Sub

    Private Sub reportes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MdiParent = MDIParent1

        ' Runs before the client lookup, so the selector and the shifted layout exist even when
        ' the form then closes because the client is missing.
        ConstruirTipo()

        Try
            Dim seleccionado = Datos.Consultar("SELECT id, nombre FROM cliente WHERE id = @cliente",
                                               Datos.Parametros("@cliente", idcliente))

            If seleccionado.Rows.Count = 0 Then
                MessageBox.Show(Me, "No se encontró el cliente seleccionado.", "Alta de reporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Close()
                Return
            End If

            TextBox1.Text = Convert.ToString(seleccionado.Rows(0)("id"))
            TextBox2.Text = Convert.ToString(seleccionado.Rows(0)("nombre"))
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo cargar el cliente: " & ex.Message, "Alta de reporte", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Agrega el selector de tipo de reporte y corre el resto de controles hacia
    ' abajo para hacerle espacio. La lista se llena de la base.
    Private Sub ConstruirTipo()
        ' The new Tipo row occupies roughly y 73 to 97, so the controls below move down 32 pixels
        ' and the client area grows by the same 32 to keep them visible.
        Label2.Top += 32
        RichTextBox1.Top += 32
        Button1.Top += 32
        ClientSize = New Size(ClientSize.Width, ClientSize.Height + 32)

        Controls.Add(New Label() With {.Text = "Tipo:", .Location = New Point(12, 76), .Size = New Size(54, 18)})

        cboTipo = New ComboBox() With {.Location = New Point(72, 73), .Size = New Size(266, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(cboTipo)

        Try
            Using conn = Datos.AbrirConexion()
                cboTipo.DataSource = ReporteTipos.ParaCombo(conn, 0, False)
            End Using
            cboTipo.DisplayMember = "descripcion"
            cboTipo.ValueMember = "id"
            ' With an empty list nothing is selected, so TipoElegido returns 0 and saving stays
            ' blocked; a failed load leaves the combo in that same state.
            If cboTipo.Items.Count > 0 Then cboTipo.SelectedIndex = 0
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los tipos de reporte: " & ex.Message, "Alta de reporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Sesion.BloqueadoPorSoloConsulta(Me, "abrir reportes") Then Return

        If String.IsNullOrWhiteSpace(RichTextBox1.Text) Then
            MessageBox.Show(Me, "Captura el detalle del reporte.", "Alta de reporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim tipo = TipoElegido()
        If tipo = 0 Then
            MessageBox.Show(Me, "Elige el tipo de reporte: de eso depende cómo se atiende y cómo se cierra.", "Alta de reporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If MsgBox("Seguro Ingresar Registro", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return

        Try
            Datos.Ejecutar(
                "INSERT INTO reporte (cliente_id, tipo_id, detalles, status) VALUES (@cliente, @tipo, @detalles, @status)",
                Datos.Parametros(
                    "@cliente", idcliente,
                    "@tipo", tipo,
                    "@detalles", RichTextBox1.Text,
                    "@status", ReporteTipos.StatusActivo))

            MsgBox("Actualizado")
            Close()
            Principal.MdiParent = MDIParent1
            Principal.Show()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo registrar el reporte: " & ex.Message, "Alta de reporte", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Id del tipo elegido en el combo; 0 si no hay elección.
    Private Function TipoElegido() As Integer
        ' The selected value is turned into text and parsed, so an id of 5 gives 5. Any value that
        ' does not parse also yields 0, the same result as having no selection.
        If cboTipo Is Nothing OrElse cboTipo.SelectedValue Is Nothing Then Return 0

        Dim id As Integer
        If Integer.TryParse(Convert.ToString(cboTipo.SelectedValue), id) Then Return id
        Return 0
    End Function

End Class
