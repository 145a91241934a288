''' <summary>
''' Alta de un reporte para un cliente de Soluciones (tabla reportesn). Lo abre repQueClienten
''' con variables.idclienten.
''' </summary>
Public Class altaReportesn

    ''' <summary>
    ''' Leaving the form brings the main screen back, made a child of MDIParent1 before it is shown,
    ''' the same as after a successful save.
    ''' </summary>
    Private Sub altaReportesn_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        Principal.MdiParent = MDIParent1
        Principal.Show()
    End Sub

    Private Sub altaReportesn_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MdiParent = MDIParent1

        Try
            ' The client is looked up by idclienten with a parameter, and the first matching row
            ' fills TextBox1 and TextBox2.
            Dim seleccionado = Datos.Consultar("SELECT idcliente, nombre FROM clientesn WHERE idcliente = @cliente",
                                               Datos.Parametros("@cliente", idclienten))

            ' An id with no client row closes the form at once, so no report can be written for
            ' it.
            If seleccionado.Rows.Count = 0 Then
                MessageBox.Show(Me, "No se encontró el cliente seleccionado.", "Alta de reporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Close()
                Return
            End If

            TextBox1.Text = Convert.ToString(seleccionado.Rows(0)("idcliente"))
            TextBox2.Text = Convert.ToString(seleccionado.Rows(0)("nombre"))
        Catch ex As Exception
            ' A load error is only shown, and the form stays open with whatever the boxes held.
            MessageBox.Show(Me, "No se pudo cargar el cliente: " & ex.Message, "Alta de reporte", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' When Sesion.BloqueadoPorSoloConsulta returns True, the click ends here, before the
        ' detail check or the confirmation.
        If Sesion.BloqueadoPorSoloConsulta(Me, "abrir reportes") Then Return

        If String.IsNullOrWhiteSpace(RichTextBox1.Text) Then
            MessageBox.Show(Me, "Captura el detalle del reporte.", "Alta de reporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The insert uses idclienten, not the text shown in TextBox1.
        If MsgBox("Seguro Ingresar Registro", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return

        Try
            ' New reports are stored with status 0, the «Activos» of RepQuejasn.
            Datos.Ejecutar(
                "INSERT INTO reportesn (idcliente, detalle, status, fecha_alta) VALUES (@cliente, @detalle, @status, NOW())",
                Datos.Parametros(
                    "@cliente", idclienten,
                    "@detalle", RichTextBox1.Text,
                    "@status", 0))

            ' The form closes only after the insert succeeds; on an error it stays open and the
            ' typed detail is kept.
            MsgBox("Actualizado")
            Close()
            ' Hija de MDIParent1 antes de mostrarse: en Mono, hacerla hija en su Load ya mostrada falla.
            Principal.MdiParent = MDIParent1
            Principal.Show()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo registrar el reporte: " & ex.Message, "Alta de reporte", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
