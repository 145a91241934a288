''' <summary>
''' Descuento por falla del servicio en un recibo pendiente: se capturan los
''' días sin servicio y se descuenta la parte proporcional de la mensualidad
''' (cantidad / 30 por día). Queda en el propio recibo (pagos.descuento_dias y
''' pagos.descuento_monto) y vista_recibos lo resta en total_a_pagar.
''' </summary>
Partial Public Class descuentoPago

    ''' <summary>Días que se toman como un mes completo para el prorrateo.</summary>
    Private Const DiasDelMes As Integer = 30

    ''' <summary>
    ''' idRecibo and idcliente both go into the UPDATE's WHERE, so the discount can land only on
    ''' that receipt of that client; cantidad is the monthly fee that every amount here is prorated
    ''' from.
    ''' </summary>
    Private ReadOnly idRecibo As Integer
    Private ReadOnly idcliente As String
    Private ReadOnly cantidad As Decimal

    ''' <summary>
    ''' The whole dialog is built in code; the caller reads DialogResult, which becomes OK only
    ''' after the UPDATE touched a pending receipt, while Cancelar or Escape close it as Cancel.
    ''' </summary>
    Public Sub New(idRecibo As Integer, idcliente As String, mesQueCubre As String, cantidad As Decimal)
        Me.idRecibo = idRecibo
        Me.idcliente = idcliente
        Me.cantidad = cantidad

        Text = "Descuento por falla"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(420, 190)

        lblRecibo = New Label With {
            .Text = "Recibo " & idRecibo & " · " & mesQueCubre & vbCrLf &
                    "Mensualidad: " & cantidad.ToString("C2"),
            .Location = New Point(15, 15), .Size = New Size(390, 40),
            .Font = New Font(Font, FontStyle.Bold)}
        Controls.Add(lblRecibo)

        Controls.Add(New Label With {.Text = "Días sin servicio (1 a " & DiasDelMes & "):",
            .Location = New Point(15, 70), .Size = New Size(190, 20)})
        txtDias = New TextBox With {.Location = New Point(210, 67), .Size = New Size(60, 24),
            .TextAlign = HorizontalAlignment.Right}
        ' The preview is recomputed on every keystroke, so lblMonto always shows what Aplicar
        ' would save for the text as it stands.
        AddHandler txtDias.TextChanged, Sub() MostrarMonto()
        Controls.Add(txtDias)

        lblMonto = New Label With {.Location = New Point(15, 102), .Size = New Size(390, 20),
            .ForeColor = Color.DarkGreen}
        Controls.Add(lblMonto)

        btnAceptar = New Button With {.Text = "Aplicar", .Location = New Point(197, 145), .Size = New Size(100, 30)}
        AddHandler btnAceptar.Click, AddressOf btnAceptar_Click
        Controls.Add(btnAceptar)

        Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(305, 145),
            .Size = New Size(100, 30), .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancelar)

        ' Enter runs the same checks as clicking Aplicar, and Escape closes as Cancel without
        ' touching the database.
        AcceptButton = btnAceptar
        CancelButton = btnCancelar
    End Sub

    ''' <summary>
    ''' Lo que se descuenta por esos días: la mensualidad entre 30 por cada día,
    ''' a dos decimales. Con 30 días es la mensualidad completa.
    ''' </summary>
    Private Function MontoPorDias(dias As Integer) As Decimal
        ' Divides before multiplying and rounds once at the end: with a fee of 350 and 7 days, 350
        ' / 30 = 11.666…, times 7 = 81.666…, which rounds to 81.67.
        Return Math.Round(cantidad / DiasDelMes * dias, 2, MidpointRounding.AwayFromZero)
    End Function

    Private Sub MostrarMonto()
        Dim dias As Integer
        ' Uses the same 1 to 30 range as btnAceptar_Click, but text outside it only blanks the
        ' preview and shows no warning.
        If Integer.TryParse(txtDias.Text.Trim(), dias) AndAlso dias >= 1 AndAlso dias <= DiasDelMes Then
            Dim monto = MontoPorDias(dias)
            ' What remains to pay is the fee minus the discount: a fee of 350 with 7 days shows
            ' 81.67 off and 268.33 to pay.
            lblMonto.Text = "Se descuentan " & monto.ToString("C2") & "; paga " & (cantidad - monto).ToString("C2") & "."
        Else
            lblMonto.Text = ""
        End If
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs)
        ' The read-only check comes first, so a read-only session is stopped before any validation
        ' message appears.
        If Sesion.BloqueadoPorSoloConsulta(Me, "aplicar descuentos") Then Return

        Dim dias As Integer
        If Not Integer.TryParse(txtDias.Text.Trim(), dias) OrElse dias < 1 OrElse dias > DiasDelMes Then
            MessageBox.Show(Me, "Escribe los días sin servicio: un número del 1 al " & DiasDelMes & ".",
                            "Descuento por falla", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDias.Focus()
            Return
        End If
        Dim monto = MontoPorDias(dias)
        ' Even with days from 1 to 30, a zero or negative fee gives a monto of zero or less and is
        ' refused here, as is a tiny fee: 0.10 for 1 day is 0.0033, which rounds to 0.00.
        If monto <= 0 OrElse monto > cantidad Then
            MessageBox.Show(Me, "El descuento (" & monto.ToString("C2") & ") no puede pasar de la mensualidad (" &
                            cantidad.ToString("C2") & ") ni ser cero.",
                            "Descuento por falla", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            ' Solo un recibo de este cliente que siga sin pagar: uno ya cobrado no cambia.
            Dim tocados = Datos.Ejecutar(
                "UPDATE pagos SET descuento_monto = @monto, descuento_dias = @dias " &
                "WHERE id = @id AND cliente_id = @cliente AND fecha_pago IS NULL",
                Datos.Parametros("@monto", monto, "@dias", dias, "@id", idRecibo, "@cliente", idcliente))
            ' Zero rows means no pending receipt with that id and client exists, for example
            ' because it was paid after the dialog opened; the dialog stays open so the user can
            ' read why.
            If tocados = 0 Then
                MessageBox.Show(Me, "El recibo " & idRecibo & " ya no está pendiente; no se aplicó el descuento.",
                                "Descuento por falla", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' OK is set only after a successful update, so the caller can reload the receipt just
            ' in that case.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo guardar el descuento: " & ex.Message,
                            "Descuento por falla", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
