Imports MySql.Data.MySqlClient

''' <summary>
''' Diálogo rápido para otorgar una prórroga: se abre con dos clics y pide lo
''' indispensable — cuántos días y por qué motivo. Aquí no se ve el problema
''' de fondo (cortar o no cortar) sino la herramienta que lo arregla.
'''
''' El motivo importa y por eso se pide: después el dueño quiere saber por qué
''' a éste sí y a los demás no, y lo deja asentado así. No se puede otorgar
''' nada sin escribir de qué se trata.
''' </summary>
Partial Public Class prorrogaDialogo

    Private ReadOnly clienteId As Integer
    Private ReadOnly nombreCliente As String

    Private disponibles As Integer = 0
    Private vigente As Date? = Nothing

    ''' <summary>
    ''' Lo que hubiera pasado con el router al prenderle de nuevo la luz, para
    ''' que el llamador lo avise. Vacío si todo salió bien o no había rutero
    ''' que tocar.
    ''' </summary>
    Public ReadOnly Property AvisoRouter As String = ""

    ''' <summary>
    ''' Hasta qué fecha quedó el cliente protegido. Lo sabe el llamador para
    ''' anotarlo en lo que guarde para volver a verlo después.
    ''' </summary>
    Public ReadOnly Property Vence As Date

    Public Sub New(clienteId As Integer, nombreCliente As String)
        Me.clienteId = clienteId
        Me.nombreCliente = nombreCliente

        ' The controls must exist first, because CargarSituacion writes to them.
        ConstruirInterfaz()
        CargarSituacion()
    End Sub

    Private Sub ConstruirInterfaz()
        Me.Text = "Prórroga de pago"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New System.Drawing.Size(520, 250)

        lblInfo = New System.Windows.Forms.Label() With {
            .Location = New System.Drawing.Point(15, 15),
            .Size = New System.Drawing.Size(490, 50),
            .Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)}
        Me.Controls.Add(lblInfo)

        Me.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Días:", .Location = New System.Drawing.Point(15, 76), .Size = New System.Drawing.Size(45, 20)})
        nudDias = New System.Windows.Forms.NumericUpDown() With {
            .Location = New System.Drawing.Point(62, 73), .Size = New System.Drawing.Size(60, 24),
            .Minimum = 1, .Maximum = 1, .Value = 1}
        AddHandler nudDias.ValueChanged, Sub()
                                             DescribirVencimiento()
                                         End Sub
        Me.Controls.Add(nudDias)

        lblQuedaria = New System.Windows.Forms.Label() With {.Location = New System.Drawing.Point(135, 76), .Size = New System.Drawing.Size(370, 20), .ForeColor = System.Drawing.Color.DarkGreen}
        Me.Controls.Add(lblQuedaria)

        Me.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Motivo:", .Location = New System.Drawing.Point(15, 110), .Size = New System.Drawing.Size(60, 20)})
        txtMotivo = New System.Windows.Forms.TextBox() With {.Location = New System.Drawing.Point(15, 132), .Size = New System.Drawing.Size(490, 24)}
        Me.Controls.Add(txtMotivo)

        Me.Controls.Add(New System.Windows.Forms.Label() With {
            .Text = "Lo que dijo el cliente: cuándo va a pagar y por qué no puede hoy.",
            .Location = New System.Drawing.Point(15, 158), .Size = New System.Drawing.Size(490, 18),
            .ForeColor = System.Drawing.Color.DimGray})

        lblEstado = New System.Windows.Forms.Label() With {.Location = New System.Drawing.Point(15, 180), .Size = New System.Drawing.Size(490, 20), .ForeColor = System.Drawing.Color.Firebrick}
        Me.Controls.Add(lblEstado)

        btnAceptar = New System.Windows.Forms.Button() With {.Text = "Otorgar", .Location = New System.Drawing.Point(300, 208), .Size = New System.Drawing.Size(100, 30)}
        AddHandler btnAceptar.Click, AddressOf btnAceptar_Click
        Me.Controls.Add(btnAceptar)

        Dim btnCancelar As New System.Windows.Forms.Button() With {.Text = "Cancelar", .Location = New System.Drawing.Point(408, 208), .Size = New System.Drawing.Size(100, 30), .DialogResult = System.Windows.Forms.DialogResult.Cancel}
        Me.Controls.Add(btnCancelar)

        Me.CancelButton = btnCancelar
    End Sub

    Private Sub CargarSituacion()
        Try
            Using conn = Datos.AbrirConexion()
                ' Called first on the same connection, before the prórroga queries.
                MikrotikEsquema.Asegurar(conn, False)
                disponibles = Prorrogas.DiasDisponibles(conn, clienteId, Nothing)
                vigente = Prorrogas.VigenteHasta(conn, clienteId, Nothing)
            End Using
        Catch ex As Exception
            lblEstado.Text = "No se pudo revisar la situación del cliente: " & ex.Message
            ' If the situation cannot be read, nothing can be granted, because the days left are
            ' unknown.
            btnAceptar.Enabled = False
            Return
        End Try

        Dim ademas = If(vigente.HasValue, $" Ya trae prórroga hasta el {vigente.Value:dd/MM/yyyy}; los días nuevos se le suman a ésa.", "")

        ' With no days left, every input is disabled and only Cancelar works.
        If disponibles <= 0 Then
            lblInfo.Text = $"{nombreCliente}" & vbCrLf & $"Ya agotó los {Prorrogas.DiasMaximos()} día(s) de prórroga de este periodo.{ademas}"
            lblInfo.ForeColor = System.Drawing.Color.Firebrick
            lblEstado.Text = "No se le puede dar más tiempo: hay que cobrarle o cortarlo."
            nudDias.Enabled = False
            txtMotivo.Enabled = False
            btnAceptar.Enabled = False
            Return
        End If

        lblInfo.Text = $"{nombreCliente}" & vbCrLf & $"Le quedan {disponibles} día(s) de prórroga en este periodo (el tope son {Prorrogas.DiasMaximos()}).{ademas}"
        ' The user cannot request more days than are left in the period.
        nudDias.Maximum = disponibles
        DescribirVencimiento()
        Me.ActiveControl = txtMotivo
    End Sub

    Private Sub DescribirVencimiento()
        ' Preview only. New days start from a prórroga that is still in the future, otherwise from
        ' today. For example, today 05/03 with one running to 10/03, plus 3 days, gives 13/03. An
        ' expired one gives today plus 3.
        Dim desde = If(vigente.HasValue AndAlso vigente.Value > Date.Today, vigente.Value, Date.Today)
        lblQuedaria.Text = $"Queda protegido hasta el {desde.AddDays(CInt(nudDias.Value)):dd/MM/yyyy}."
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs)
        ' Read-only mode is checked before any other validation.
        If Sesion.BloqueadoPorSoloConsulta(Me, "otorgar prórrogas") Then Return

        ' Whitespace alone does not count as a reason.
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            lblEstado.Text = "Escribe el motivo: es lo que explica después por qué a este cliente no se le cortó."
            txtMotivo.Focus()
            Return
        End If

        Try
            Using conn = Datos.AbrirConexion()
                ' Vence takes the date returned by Otorgar, not the preview. If Otorgar throws,
                ' the dialog stays open with the message and Vence is not set.
                _Vence = Prorrogas.Otorgar(conn, clienteId, CInt(nudDias.Value), txtMotivo.Text, Nothing)

                ' Ya tiene crédito para entrarle: hay que prenderle de nuevo su
                ' señal en el rutero, que fue lo que el corte le dejó apagada.
                ' Se le avisa, pero si esto falla la prórroga de todos modos ya
                ' quedó anotada, así que el aviso es aparte y se toma suave.

                _AvisoRouter = ""

                Try
                    Dim resultadoRouter = CorteAdeudo.ReactivarPorProrroga(clienteId)
                    ' A Nothing result counts as nothing to warn about.
                    If resultadoRouter IsNot Nothing AndAlso Not resultadoRouter.Exito Then
                        _AvisoRouter = resultadoRouter.Mensaje
                    End If
                Catch ExRouter As Exception
                    _AvisoRouter = "La prorroga quedo anotada, pero no se pudo reactivar en el router: " & ExRouter.Message
                End Try
            End Using
            ' Reached even when the router step failed. The caller reads AvisoRouter to show that
            ' warning.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            lblEstado.Text = ex.Message
        End Try
    End Sub

End Class
