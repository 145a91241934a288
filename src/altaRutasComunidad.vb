' Windows Forms screen that lists, adds and edits the routes of a community, stored in the MySQL
' table rutasComunidad. On load the active communities fill the combo box, and each selection
' change reloads the grid with that community's routes sorted by orden. Adding inserts a row for
' the selected community. Double-clicking a grid row switches the form into edit mode: idEditando
' holds that row's id, and the add button and combo box stay disabled until an update succeeds.
' Both paths check the three text boxes and the IP the same way and reload the grid afterwards.
Imports MySql.Data.MySqlClient
Imports System.Text.RegularExpressions

Public Class altaRutasComunidad
    Private cadenaConexion As String = variables.CadenaConexion()
    ''' <summary>
    ''' -1 means no row is being edited; any other value is the id of the row loaded by a
    ''' double-click.
    ''' </summary>
    Private idEditando As Integer = -1

    Private Sub altaRutasComunidad_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CargarComunidades()
        ' The handler is attached only after CargarComunidades has bound the combo, so the binding
        ' steps inside it do not trigger route loads.
        AddHandler ComboBox1.SelectedIndexChanged, AddressOf ComboBox1_SelectedIndexChanged
        ' Runs the handler once by hand so the grid shows the first community's routes; with an
        ' empty list nothing is loaded.
        ComboBox1_SelectedIndexChanged(ComboBox1, EventArgs.Empty)
    End Sub

    Private Sub CargarComunidades()
        Try
            Using conn As New MySqlConnection(cadenaConexion)
                conn.Open()
                Dim dt As New DataTable()
                ' IFNULL counts a NULL estatus as active, so only rows whose estatus is set to
                ' something other than 1 are left out.
                Using cmd As New MySqlCommand("SELECT id, descripcion FROM comunidad WHERE IFNULL(estatus, 1) = 1 ORDER BY descripcion", conn)
                    dt.Load(cmd.ExecuteReader())
                End Using
                Me.ComboBox1.DataSource = dt
                Me.ComboBox1.DisplayMember = "descripcion"
                Me.ComboBox1.ValueMember = "id"
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar comunidades: " & ex.Message)
        End Try
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' SelectedValue is Nothing when the list is empty or failed to load, so no query runs
        ' then.
        If ComboBox1.SelectedValue IsNot Nothing Then
            Dim idComunidad As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
            CargarRutasDeComunidad(idComunidad)
        End If
    End Sub

    Private Sub CargarRutasDeComunidad(idComunidad As Integer)
        Try
            Using conn As New MySqlConnection(cadenaConexion)
                conn.Open()
                Dim dt As New DataTable()
                Dim query As String = "SELECT id, descripcion, orden, ip FROM rutasComunidad WHERE id_comunidad = @id ORDER BY orden"
                Using cmd As New MySqlCommand(query, conn)
                    cmd.Parameters.AddWithValue("@id", idComunidad)
                    dt.Load(cmd.ExecuteReader())
                End Using
                ' Setting a new DataSource rebuilds the columns, so id must be hidden again after
                ' every reload; it stays in the grid because the double-click handler reads it.
                Me.DataGridView1.DataSource = dt
                If Me.DataGridView1.Columns.Contains("id") Then
                    Me.DataGridView1.Columns("id").Visible = False
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar rutas: " & ex.Message)
        End Try
    End Sub

    Private Function IpValida(ip As String) As Boolean
        Dim regex As New Regex("^192\.168\.(1[3-9]|2[0-9]|3[0-9]|4[01])\.(25[0-5]|2[0-4]\d|[01]?\d{1,2})$")
        Return regex.IsMatch(ip)
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If ComboBox1.SelectedValue Is Nothing Then
            MessageBox.Show(Me, "Seleccione una comunidad.")
            Return
        End If

        Dim idComunidad As Integer = Convert.ToInt32(ComboBox1.SelectedValue)
        Dim descripcion As String = TextBox1.Text.Trim()
        ' orden is kept and sent as text; nothing here checks that it is a number.
        Dim orden As String = TextBox2.Text.Trim()
        Dim ip As String = TextBox3.Text.Trim()

        If String.IsNullOrWhiteSpace(descripcion) OrElse String.IsNullOrWhiteSpace(orden) OrElse String.IsNullOrWhiteSpace(ip) Then
            MessageBox.Show(Me, "Complete todos los campos.")
            Return
        End If

        If Not IpValida(ip) Then
            MessageBox.Show(Me, "La IP no es válida. Debe estar en el rango 192.168.13.x a 192.168.41.x")
            Return
        End If

        Dim confirm = MessageBox.Show(Me, "¿Está seguro de dar de alta esta ruta?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If confirm = DialogResult.Yes Then
            Try
                Using conn As New MySqlConnection(cadenaConexion)
                    conn.Open()
                    Dim query As String = "INSERT INTO rutasComunidad (id_comunidad, descripcion, orden, ip) VALUES (@idc, @desc, @ord, @ip)"
                    Using cmd As New MySqlCommand(query, conn)
                        cmd.Parameters.AddWithValue("@idc", idComunidad)
                        cmd.Parameters.AddWithValue("@desc", descripcion)
                        cmd.Parameters.AddWithValue("@ord", orden)
                        cmd.Parameters.AddWithValue("@ip", ip)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                ' The reload uses the community id read before the insert.
                CargarRutasDeComunidad(idComunidad)
                LimpiarCampos()
                MessageBox.Show(Me, "Ruta registrada correctamente.")
            Catch ex As Exception
                MessageBox.Show(Me, "Error al insertar: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub DataGridView1_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellDoubleClick
        If e.RowIndex >= 0 Then
            Dim row As DataGridViewRow = Me.DataGridView1.Rows(e.RowIndex)
            ' Skips the grid's placeholder row for new entries, which has no data behind it.
            If row.IsNewRow Then Return
            idEditando = Convert.ToInt32(row.Cells("id").Value)
            Me.TextBox1.Text = row.Cells("descripcion").Value.ToString()
            Me.TextBox2.Text = row.Cells("orden").Value.ToString()
            Me.TextBox3.Text = row.Cells("ip").Value.ToString()
            Me.Button1.Enabled = False
            ' Locking the combo keeps the reload after the update on the same community the edited
            ' row came from.
            Me.ComboBox1.Enabled = False
            Me.ButtonActualizar.Enabled = True
        End If
    End Sub

    Private Sub ButtonActualizar_Click(sender As Object, e As EventArgs) Handles ButtonActualizar.Click
        ' Ignores clicks when no row has been loaded for editing.
        If idEditando = -1 Then Return

        Dim descripcion As String = Me.TextBox1.Text.Trim()
        Dim orden As String = Me.TextBox2.Text.Trim()
        Dim ip As String = Me.TextBox3.Text.Trim()

        If String.IsNullOrWhiteSpace(descripcion) OrElse String.IsNullOrWhiteSpace(orden) OrElse String.IsNullOrWhiteSpace(ip) Then
            MessageBox.Show(Me, "Complete todos los campos.")
            Return
        End If

        If Not IpValida(ip) Then
            MessageBox.Show(Me, "La IP no es válida.")
            Return
        End If

        Try
            Using conn As New MySqlConnection(cadenaConexion)
                conn.Open()
                ' Only the text fields change; id_comunidad stays as it was, so a route cannot be
                ' moved to another community here.
                Dim query As String = "UPDATE rutasComunidad SET descripcion = @desc, orden = @ord, ip = @ip WHERE id = @id"
                Using cmd As New MySqlCommand(query, conn)
                    cmd.Parameters.AddWithValue("@desc", descripcion)
                    cmd.Parameters.AddWithValue("@ord", orden)
                    cmd.Parameters.AddWithValue("@ip", ip)
                    cmd.Parameters.AddWithValue("@id", idEditando)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            CargarRutasDeComunidad(Convert.ToInt32(ComboBox1.SelectedValue))
            LimpiarCampos()
            ' Add mode is restored only after success. If the update fails, the form stays in edit
            ' mode with idEditando kept, so the user can try again.
            Me.Button1.Enabled = True
            Me.ComboBox1.Enabled = True
            Me.ButtonActualizar.Enabled = False
            idEditando = -1
            MessageBox.Show(Me, "Ruta actualizada.")
        Catch ex As Exception
            MessageBox.Show(Me, "Error al actualizar: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clears only the text boxes; callers reset idEditando and the button states themselves.
    ''' </summary>
    Private Sub LimpiarCampos()
        Me.TextBox1.Text = ""
        Me.TextBox2.Text = ""
        Me.TextBox3.Text = ""
    End Sub
End Class
