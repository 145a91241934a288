''' <summary>
''' Ficha de un cliente de Soluciones (tabla clientesn): nombre, teléfono, celular y ciudad.
''' Se abre desde la pestaña «Clientes Soluciones» de Principal con variables.idclienten.
''' </summary>
Public Class modClientesn

    Private Sub modClientesn_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1

        Try
            Dim dt As DataTable = Datos.Consultar(
                "SELECT idcliente, nombre, telefono, celular, ciudad FROM clientesn WHERE idcliente = @id",
                Datos.Parametros("@id", variables.idclienten))
            ' An unknown client leaves the boxes empty and the save button off.
            If dt.Rows.Count = 0 Then
                MessageBox.Show(Me, "No se encontró el cliente " & variables.idclienten & ".", "Modificar cliente",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Button1.Enabled = False
                Return
            End If

            Dim row As DataRow = dt.Rows(0)
            TextBox1.Text = row("idcliente").ToString()
            TextBox2.Text = row("nombre").ToString()
            TextBox3.Text = row("telefono").ToString()
            TextBox4.Text = row("celular").ToString()
            TextBox5.Text = row("ciudad").ToString()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo cargar el cliente: " & ex.Message, "Modificar cliente", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Button1.Enabled = False
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Sesion.BloqueadoPorSoloConsulta(Me, "modificar clientes") Then Return

        If TextBox2.Text.Trim() = "" Then
            MessageBox.Show(Me, "El nombre no puede quedar vacío.", "Modificar cliente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MsgBox("¿Seguro que deseas actualizar?", vbYesNo) <> vbYes Then Return

        Try
            Datos.Ejecutar("UPDATE clientesn SET nombre = @nombre, telefono = @telefono, celular = @celular, ciudad = @ciudad
                             WHERE idcliente = @id",
                Datos.Parametros(
                    "@nombre", TextBox2.Text.Trim(), "@telefono", TextBox3.Text.Trim(),
                    "@celular", TextBox4.Text.Trim(), "@ciudad", TextBox5.Text.Trim(),
                    "@id", TextBox1.Text.Trim()))

            MsgBox("Cliente actualizado correctamente.")
            Me.Close()
            ' Hija de MDIParent1 antes de mostrarse: en Mono, hacerla hija en su Load ya mostrada falla.
            Principal.MdiParent = MDIParent1
            Principal.Show()
        Catch ex As Exception
            MsgBox("Error al actualizar: " & ex.Message)
        End Try
    End Sub

    Private Sub modClientesn_Leave(sender As Object, e As EventArgs) Handles MyBase.Leave
        ' Como la ficha de clientes: al dejarla reaparece la pantalla principal.
        Principal.MdiParent = MDIParent1
        Principal.Show()
    End Sub

End Class
