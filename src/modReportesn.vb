''' <summary>
''' Seguimiento y cierre de un reporte de Soluciones (tabla reportesn). Lo abren RepQuejasn
''' (cerrar = 0) y repQueClienten (cerrar = 1) con variables.idquejasn.
''' </summary>
Public Class modReportesn

    ' Status con el que se cargó el reporte y su respuesta, para saber qué cambió al guardar.
    Private statusOriginal As Integer = 0
    Private respuestaOriginal As String = ""

    Private Sub modReportesn_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        Regresar()
    End Sub

    ''' <summary>
    ''' cerrar says who opened this form: 0 returns to the report list (RepQuejasn), anything else
    ''' to the main screen.
    ''' </summary>
    Private Sub Regresar()
        If cerrar = 0 Then
            RepQuejasn.Show()
        Else
            ' Hija de MDIParent1 antes de mostrarse: en Mono, hacerla hija en su Load ya mostrada falla.
            Principal.MdiParent = MDIParent1
            Principal.Show()
        End If
    End Sub

    Private Sub modReportesn_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1

        Try
            Dim reporte As DataTable = Datos.Consultar(
                "SELECT reportesn.idreporte, clientesn.nombre, clientesn.telefono, clientesn.celular, clientesn.ciudad,
                        reportesn.fecha_alta, reportesn.fecha_termino, reportesn.detalle, reportesn.respuesta,
                        reportesn.status
                 FROM reportesn
                 INNER JOIN clientesn ON clientesn.idcliente = reportesn.idcliente
                 WHERE reportesn.idreporte = @reporte",
                Datos.Parametros("@reporte", idquejasn))

            If reporte.Rows.Count = 0 Then
                MessageBox.Show(Me, "No se encontró el reporte " & Convert.ToString(idquejasn) & ".", "Reporte",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Close()
                Return
            End If

            Dim fila As DataRow = reporte.Rows(0)
            TextBox1.Text = Texto(fila, "idreporte")
            TextBox2.Text = Texto(fila, "nombre")
            TextBox3.Text = Texto(fila, "telefono")
            TextBox4.Text = Texto(fila, "ciudad")
            TextBox5.Text = Texto(fila, "celular")
            TextBox6.Text = Texto(fila, "fecha_alta")
            TextBox7.Text = Texto(fila, "fecha_termino")
            RichTextBox1.Text = Texto(fila, "detalle")
            respuestaOriginal = Texto(fila, "respuesta")
            RichTextBox2.Text = respuestaOriginal

            ' Status codes are the combo indexes: 0 Activo, 1 En proceso, 2 Terminado.
            Dim status As Integer
            If Integer.TryParse(Texto(fila, "status"), status) AndAlso status >= 0 AndAlso status < ComboBox1.Items.Count Then
                ComboBox1.SelectedIndex = status
                statusOriginal = status
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo cargar el reporte: " & ex.Message, "Reporte",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function Texto(fila As DataRow, columna As String) As String
        If fila.IsNull(columna) Then Return ""
        Return Convert.ToString(fila(columna))
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Sesion.BloqueadoPorSoloConsulta(Me, "actualizar reportes") Then Return

        Dim respuesta As String = RichTextBox2.Text.Trim()
        Dim status As Integer = ComboBox1.SelectedIndex
        If status < 0 Then
            MessageBox.Show(Me, "Elige el status del reporte.", "Reporte", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Quien le escribe algo a un reporte activo y no le cambió el status lo deja en proceso.
        If status = statusOriginal AndAlso status = 0 AndAlso respuesta <> "" AndAlso respuesta <> respuestaOriginal.Trim() Then
            status = 1
        End If

        ' Closing needs the response: it is the only record of what was done.
        If status = 2 AndAlso respuesta = "" Then
            MessageBox.Show(Me, "Para cerrar el reporte hay que escribir qué se hizo.", "Cierre del reporte",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            RichTextBox2.Focus()
            Return
        End If

        If MsgBox("Se va a guardar y el reporte queda: " & ComboBox1.Items(status).ToString(),
                  MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Return

        Try
            ' The end date is set when the report is closed and cleared if it is reopened.
            Datos.Ejecutar("UPDATE reportesn SET detalle = @detalle, respuesta = @respuesta, status = @status,
                                   fecha_termino = IF(@status = 2, COALESCE(fecha_termino, NOW()), NULL)
                             WHERE idreporte = @id",
                           Datos.Parametros("@detalle", RichTextBox1.Text, "@respuesta", respuesta,
                                            "@status", status, "@id", TextBox1.Text))

            MsgBox("Actualizado")
            Me.Close()
            Regresar()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo actualizar el reporte: " & ex.Message, "Reporte",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
