''' <summary>
''' Windows form for adding, editing and activating or deactivating records in the MySQL `comunidad`
''' table, listed in a grid with the number of clients in each whose status is not 0. Selecting a
''' grid row loads it into the text box and checkbox and sets idEditando and estatusOriginal, which
''' the modify and status buttons then read; Limpiar puts both back to new-entry values. Each write
''' checks the read-only session block first, opens its own connection, and on success clears the
''' form and reloads the grid. Deactivation, by unchecking in Modificar or by the status button, is
''' refused while ContarClientesVinculados finds clients still operating.
''' </summary>
Public Class altaComunidades

    ''' <summary>
    ''' Read once when the form is built; every operation below opens and disposes its own
    ''' connection from it.
    ''' </summary>
    Private ReadOnly cadenaConexion As String = variables.CadenaConexion()

    ' id del registro que se está editando. 0 = alta nueva.
    Private idEditando As Integer = 0
    ' estatus original al cargar, para detectar cuándo lo cambian.
    Private estatusOriginal As Integer = 1
    ' True while the grid is being rebound, so the automatic selection does not load a row.
    Private cargandoGrid As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub altaComunidades_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Fills the grid when the form first loads, so it starts in new-entry mode with no row
        ' loaded.
        CargarComunidades()
    End Sub

    Private Sub CargarComunidades()
        ' Set before rebinding so SelectionChanged ignores the selection the grid makes on its own
        ' when DataSource changes; it is cleared at the end even after a caught error.
        cargandoGrid = True
        Try
            Dim dt As New DataTable()
            Using con As New MySql.Data.MySqlClient.MySqlConnection(cadenaConexion)
                con.Open()
                ' Clients with a NULL status count as operating, and only status 0 is left out. A
                ' NULL community status is shown as 'Sí'. Seleccionar compares against the exact
                ' text 'Sí', so both literals must stay the same.
                Dim sql As String = "SELECT com.id, com.descripcion," & vbLf &
                                    "                            (SELECT COUNT(*) FROM cliente c" & vbLf &
                                    "                              WHERE c.id_comunidad = com.id AND IFNULL(c.estatus,1) <> 0) AS clientes," & vbLf &
                                    "                            IF(IFNULL(com.estatus, 1) = 1, 'Sí', 'No') AS estatus" & vbLf &
                                    "                       FROM comunidad com" & vbLf &
                                    "                      ORDER BY com.descripcion"
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, con)
                    dt.Load(cmd.ExecuteReader())
                End Using
            End Using
            dgvComunidades.DataSource = dt

            ' Grid columns are generated from the DataTable, so these names must match the SQL
            ' aliases; the Contains checks skip setup if a column is missing.
            If dgvComunidades.Columns.Contains("id") Then dgvComunidades.Columns("id").Visible = False
            If dgvComunidades.Columns.Contains("descripcion") Then dgvComunidades.Columns("descripcion").HeaderText = "Comunidad"
            If dgvComunidades.Columns.Contains("clientes") Then
                dgvComunidades.Columns("clientes").HeaderText = "Clientes"
                dgvComunidades.Columns("clientes").FillWeight = 45
            End If
            If dgvComunidades.Columns.Contains("estatus") Then
                dgvComunidades.Columns("estatus").HeaderText = "Activa"
                dgvComunidades.Columns("estatus").FillWeight = 45
            End If
            ' No row is left current, so a click on any row, the first too, loads it.
            dgvComunidades.CurrentCell = Nothing
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar comunidades: " & ex.Message, "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Reached both after success and after a caught error, so selection handling is never left
        ' switched off.
        cargandoGrid = False
    End Sub

    Private Sub btnGuardar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The read-only check runs before validation, so a blocked user gets no validation
        ' messages.
        If Sesion.BloqueadoPorSoloConsulta(Me, "guardar comunidades") Then Exit Sub
        Dim descripcion As String = txtDescripcion.Text.Trim()
        ' Text made only of spaces becomes empty after Trim and is rejected here.
        If descripcion = "" Then
            MessageBox.Show(Me, "Capture la descripcion.", "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            Using con As New MySql.Data.MySqlClient.MySqlConnection(cadenaConexion)
                con.Open()
                Dim sql As String = "INSERT INTO comunidad (descripcion, estatus) VALUES (@descripcion, @estatus)"
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@descripcion", descripcion)
                    ' The checkbox maps to 1 for active and 0 for inactive, the same values the
                    ' status toggle writes.
                    cmd.Parameters.AddWithValue("@estatus", If(chkActivo.Checked, 1, 0))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' Clearing before the reload puts the form back in new-entry mode, and the reload
            ' shows the new row with its client count.
            Limpiar()
            CargarComunidades()
            MessageBox.Show(Me, "Comunidad registrada correctamente.", "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al guardar: " & ex.Message, "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnModificar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "modificar comunidades") Then Exit Sub
        ' 0 means no row is loaded, so the click does nothing and shows no message.
        If idEditando <= 0 Then Exit Sub
        Dim descripcion As String = txtDescripcion.Text.Trim()
        If descripcion = "" Then
            MessageBox.Show(Me, "Capture la descripcion.", "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            Using con As New MySql.Data.MySqlClient.MySqlConnection(cadenaConexion)
                con.Open()

                ' Si la están inactivando, validar que no tenga clientes operando.
                If estatusOriginal = 1 AndAlso Not chkActivo.Checked Then
                    ' Only checked when an active community is being switched off; reactivation or
                    ' an unchanged status skips the count. It reuses the open connection.
                    Dim nClientes As Integer = ContarClientesVinculados(con, idEditando)
                    If nClientes > 0 Then
                        MessageBox.Show("No se puede inactivar esta comunidad porque tiene " & nClientes & " cliente(s) operando." & vbCrLf & vbCrLf &
                                        "Dales de baja primero (o pásalos a otra comunidad).",
                                        "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        ' Leaving here disposes the connection without updating, and the form
                        ' keeps the user's edits.
                        Exit Sub
                    End If
                End If

                Dim sql As String = "UPDATE comunidad SET descripcion = @descripcion, estatus = @estatus WHERE id = @id"
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@descripcion", descripcion)
                    cmd.Parameters.AddWithValue("@estatus", If(chkActivo.Checked, 1, 0))
                    cmd.Parameters.AddWithValue("@id", idEditando)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Limpiar()
            CargarComunidades()
            MessageBox.Show(Me, "Comunidad actualizada correctamente.", "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al modificar: " & ex.Message, "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub dgvComunidades_CellDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        ' Clicks on the header row give index -1 and are ignored.
        If e.RowIndex >= 0 Then Seleccionar(dgvComunidades.Rows(e.RowIndex))
    End Sub

    Private Sub dgvComunidades_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' A single click that changes the current row also loads it, except during a reload.
        If Not cargandoGrid AndAlso dgvComunidades.CurrentRow IsNot Nothing Then Seleccionar(dgvComunidades.CurrentRow)
    End Sub

    Private Sub Seleccionar(ByVal fila As DataGridViewRow)
        ' Guards against rows without an id value, such as the new-row placeholder.
        If fila Is Nothing OrElse fila.Cells("id").Value Is Nothing Then Exit Sub
        idEditando = Convert.ToInt32(fila.Cells("id").Value)
        txtDescripcion.Text = Convert.ToString(fila.Cells("descripcion").Value)
        ' The status is read back from the display text, so any value other than 'Sí' is treated
        ' as inactive (0).
        estatusOriginal = If(Convert.ToString(fila.Cells("estatus").Value) = "Sí", 1, 0)
        chkActivo.Checked = (estatusOriginal = 1)

        ' Saving is disabled so a loaded record is changed through Modificar or the status button
        ' instead of being inserted again.
        btnGuardar.Enabled = False
        btnModificar.Enabled = True
        btnEstatus.Enabled = True
        ' Text and color show which way the toggle will go: red to inactivate an active row, green
        ' to reactivate an inactive one.
        btnEstatus.Text = If(estatusOriginal = 1, "Inactivar comunidad", "Reactivar comunidad")
        btnEstatus.ForeColor = If(estatusOriginal = 1, System.Drawing.Color.Firebrick, System.Drawing.Color.DarkGreen)
    End Sub

    ' Inactiva o reactiva la comunidad seleccionada (borrado lógico).
    Private Sub btnEstatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "cambiar comunidades") Then Exit Sub
        If idEditando <= 0 Then Exit Sub
        ' The toggle is based on the status at load time, not on the checkbox. A row loaded as
        ' 'Sí' gives 1, so the new status is 0.
        Dim nuevoEstatus As Integer = If(estatusOriginal = 1, 0, 1)
        ' Used only in messages; this button saves the status alone and drops any unsaved text
        ' edits.
        Dim descripcion As String = txtDescripcion.Text.Trim()

        Try
            Using con As New MySql.Data.MySqlClient.MySqlConnection(cadenaConexion)
                con.Open()

                ' Si se va a inactivar, validar clientes operando (movidos/activos).
                If nuevoEstatus = 0 Then
                    ' The client check runs before the confirmation, so the user is never asked to
                    ' confirm a change that would be refused.
                    Dim nClientes As Integer = ContarClientesVinculados(con, idEditando)
                    If nClientes > 0 Then
                        MessageBox.Show("'" & descripcion & "' tiene " & nClientes & " cliente(s) operando." & vbCrLf & vbCrLf &
                                        "Dales de baja primero (o pásalos a otra comunidad) y vuelve a intentarlo.",
                                        "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If

                    ' The default button is No (Button2), so pressing Enter cancels the
                    ' inactivation.
                    Dim resp = MessageBox.Show(Me,
                        "Se va a inactivar '" & descripcion & "'." & vbCrLf & vbCrLf &
                        "Deja de ofrecerse al dar de alta clientes y sale de la revisión diaria de la red. " &
                        "Su historial no se toca y se puede reactivar cuando quieras. ¿Continuar?",
                        "Confirmar baja de comunidad", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
                    If resp <> System.Windows.Forms.DialogResult.Yes Then Exit Sub
                End If

                ' Only estatus changes here; reactivation runs this update directly, with no check
                ' and no confirmation.
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand("UPDATE comunidad SET estatus = @estatus WHERE id = @id", con)
                    cmd.Parameters.AddWithValue("@estatus", nuevoEstatus)
                    cmd.Parameters.AddWithValue("@id", idEditando)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Limpiar()
            CargarComunidades()
            ' The message follows the value just written: 0 reports inactive, 1 reports active
            ' again.
            MessageBox.Show(If(nuevoEstatus = 0, "'" & descripcion & "' quedó inactiva.", "'" & descripcion & "' quedó activa otra vez."),
                            "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cambiar el estatus: " & ex.Message, "Comunidades", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Cuenta los clientes que siguen operando en una comunidad (no dados de baja).
    Private Function ContarClientesVinculados(ByVal con As MySql.Data.MySqlClient.MySqlConnection, ByVal idComunidad As Integer) As Integer
        ' The client filter matches the count in the grid query: statuses 1, NULL and 0 give a
        ' count of 2.
        Dim n As Integer
        Dim sql As String = "SELECT COUNT(*) FROM cliente WHERE id_comunidad = @id_comunidad AND IFNULL(estatus,1) <> 0"
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, con)
            cmd.Parameters.AddWithValue("@id_comunidad", idComunidad)
            ' COUNT(*) comes back as a 64-bit integer and is narrowed with Convert.ToInt32.
            n = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        Return n
    End Function

    Private Sub btnLimpiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Limpiar()
    End Sub

    ''' <summary>
    ''' Restores the same values the fields start with, so Guardar inserts a new active community.
    ''' </summary>
    Private Sub Limpiar()
        idEditando = 0
        estatusOriginal = 1
        txtDescripcion.Text = ""
        chkActivo.Checked = True
        btnGuardar.Enabled = True
        btnModificar.Enabled = False
        btnEstatus.Enabled = False
        btnEstatus.Text = "Inactivar comunidad"
        btnEstatus.ForeColor = System.Drawing.SystemColors.ControlText
        ' Focus returns to the description so the next entry can be typed at once.
        txtDescripcion.Focus()
    End Sub

End Class
