' Loads a customer's contact details and the lists of choices for a work order, then saves the
' order with its checked items in one MySQL transaction. On load, a single connection reads the
' customer row selected by variables.idcliente and fills the text boxes. Enlazar then binds the
' order-type combo and four checked lists, so each list item is a DataRowView with id and
' descripcion. On saving, the header insert yields LastInsertedId, which InsertarSeleccionados
' uses as the foreign key for each checked row across four link tables. Any failure rolls back all
' of these rows.
Imports MySql.Data.MySqlClient

Public Class ordenes

    Private Sub ordenes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1
        Try
            Using conexion = Datos.AbrirConexion()
                Dim datosCliente = Datos.Consultar(conexion,
                    "SELECT id, nombre, direccion, telefono, celular FROM cliente WHERE id = @cliente",
                    Datos.Parametros("@cliente", variables.idcliente))

                ' If the id matches no row, the form warns and closes before any list is bound.
                If datosCliente.Rows.Count = 0 Then
                    MessageBox.Show(Me, "No se encontró el cliente seleccionado.", "Orden de trabajo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Me.Close()
                    Exit Sub
                End If

                Dim registro = datosCliente.Rows(0)
                TextBox1.Text = Convert.ToString(registro("id"))
                TextBox2.Text = Convert.ToString(registro("nombre"))
                RichTextBox2.Text = Convert.ToString(registro("direccion"))
                TextBox4.Text = Convert.ToString(registro("telefono"))
                TextBox5.Text = Convert.ToString(registro("celular"))

                ' Every query here must return columns named id and descripcion, because Enlazar
                ' hard-codes both names; the flujos query aliases Descripcion for that reason.
                Enlazar(ComboBox1, Datos.Consultar(conexion,
                    "SELECT id, descripcion FROM tipos_orden ORDER BY descripcion", Nothing))

                Enlazar(CheckedListBox1, Datos.Consultar(conexion,
                    "SELECT id, descripcion FROM insumos ORDER BY descripcion", Nothing))

                Enlazar(CheckedListBox2, Datos.Consultar(conexion,
                    "SELECT id, descripcion FROM inventarios ORDER BY descripcion", Nothing))

                Enlazar(CheckedListBox3, Datos.Consultar(conexion,
                    "SELECT id, descripcion FROM herramientas ORDER BY descripcion", Nothing))

                Enlazar(CheckedListBox4, Datos.Consultar(conexion,
                    "SELECT id, Descripcion AS descripcion FROM flujos ORDER BY Descripcion", Nothing))
            End Using
        Catch ex As Exception
            ' An error here only shows a message, and the form stays open with whatever controls
            ' were filled before the error.
            MessageBox.Show(Me, "No se pudo preparar la orden: " & ex.Message, "Orden de trabajo", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Binding a DataTable makes each list item a DataRowView, which InsertarSeleccionados relies
    ''' on to read the id.
    ''' </summary>
    Private Sub Enlazar(control As ListControl, tabla As DataTable)
        control.DataSource = tabla
        control.DisplayMember = "descripcion"
        control.ValueMember = "id"
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ' Read-only sessions stop here, before the confirmation prompt and before any connection
        ' is opened.
        If Sesion.BloqueadoPorSoloConsulta(Me, "generar órdenes") Then
            Exit Sub
        End If

        Dim resp As Integer
        resp = MsgBox("Seguro Ingresar Registro", vbYesNo)

        If resp = vbYes Then
            Try
                Using conexion = Datos.AbrirConexion()
                    Using transaccion = conexion.BeginTransaction()
                        Try
                            Dim idOrden As Long

                            Using comando As New MySqlCommand(
                                "INSERT INTO ordenes (cliente_id, nombre, direccion, telefono, celular, descripcion, tipos_orden_id)
                             VALUES (@cliente, @nombre, @direccion, @telefono, @celular, @descripcion, @tipo)", conexion, transaccion)
                                ' The values are read back from the controls filled at load, so
                                ' any edits to the contact fields are stored on the order, while
                                ' the customer record itself is left unchanged.
                                comando.Parameters.AddWithValue("@cliente", TextBox1.Text)
                                comando.Parameters.AddWithValue("@nombre", TextBox2.Text)
                                comando.Parameters.AddWithValue("@direccion", RichTextBox2.Text)
                                comando.Parameters.AddWithValue("@telefono", TextBox4.Text)
                                comando.Parameters.AddWithValue("@celular", TextBox5.Text)
                                comando.Parameters.AddWithValue("@descripcion", RichTextBox1.Text)
                                comando.Parameters.AddWithValue("@tipo", ComboBox1.SelectedValue)
                                comando.ExecuteNonQuery()
                                ' LastInsertedId is the key generated for this header row. It must
                                ' be read before the detail inserts, because each of them
                                ' references it.
                                idOrden = comando.LastInsertedId
                            End Using

                            ' Each call returns how many rows it inserted, and the counts appear
                            ' in the summary; for example, three checked supplies and no tools
                            ' show as 3 and 0.
                            Dim insumos = InsertarSeleccionados(conexion, transaccion, CheckedListBox1, "ordenes_insumos", "insumos_id", idOrden)
                            Dim materiales = InsertarSeleccionados(conexion, transaccion, CheckedListBox2, "ordenes_inventario", "inventario_id", idOrden)
                            Dim herramientas = InsertarSeleccionados(conexion, transaccion, CheckedListBox3, "ordenes_herramientas", "herramientas_id", idOrden)
                            Dim procesos = InsertarSeleccionados(conexion, transaccion, CheckedListBox4, "ordenes_flujos", "flujos_id", idOrden)

                            transaccion.Commit()

                            MessageBox.Show(String.Format("Orden {0} creada.", idOrden) & vbCrLf &
                                            String.Format("Insumos: {0} · Materiales: {1} · Herramientas: {2} · Procesos: {3}",
                                                          insumos, materiales, herramientas, procesos),
                                            "Orden de trabajo", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Catch
                            ' Rolling back undoes the header and any detail rows already written.
                            ' Rethrowing hands the error to the outer handler, so Me.Close is
                            ' skipped.
                            transaccion.Rollback()
                            Throw
                        End Try
                    End Using
                End Using
                ' This line is reached only after a commit, so the form returns to Principal only
                ' when the order is saved.
                Me.Close()
                Principal.MdiParent = MDIParent1
                Principal.Show()
            Catch ex As Exception
                MessageBox.Show(Me, "No se pudo registrar la orden: " & ex.Message, "Orden de trabajo", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Function InsertarSeleccionados(conexion As MySqlConnection, transaccion As MySqlTransaction,
                                           lista As CheckedListBox, tabla As String, columna As String, idOrden As Long) As Integer
        Dim insertados As Integer = 0

        ' The loop walks items by index because GetItemChecked takes an index. Unchecked entries
        ' and entries that are not a DataRowView are skipped and not counted.
        For indice = 0 To lista.Items.Count - 1
            If Not lista.GetItemChecked(indice) Then Continue For

            Dim detalle = TryCast(lista.Items(indice), DataRowView)
            If detalle Is Nothing Then Continue For

            ' The table and column names are interpolated because parameters cannot name
            ' identifiers, and every shown caller passes fixed literals for them; the ids
            ' themselves go through parameters.
            Using comando As New MySqlCommand(
                $"INSERT INTO {tabla} (ordenes_id, {columna}) VALUES (@orden, @detalle)", conexion, transaccion)
                comando.Parameters.AddWithValue("@orden", idOrden)
                comando.Parameters.AddWithValue("@detalle", detalle("id"))
                comando.ExecuteNonQuery()
            End Using

            ' The count rises only after ExecuteNonQuery returns. An exception propagates to the
            ' rollback in Button1_Click without returning a count.
            insertados += 1
        Next

        Return insertados
    End Function

End Class
