' Lets the operator move one client to another service plan and see beforehand what the change
' will do. Construir builds every control and fills the plan list from the database. It preselects
' a plan and then shows the first preview through Recalcular. Recalcular runs again each time the
' selection changes and decides whether the button is enabled and what it says. Hacerlo requires a
' reason, hands the change to AjustePlan.Aplicar and closes with OK only when that call reports
' success. PlanElegido opens its own connection, so both the preview and the applied change use
' the plan as it is stored at that moment.
Imports MySql.Data.MySqlClient

' Pantalla para cambiar el paquete de un cliente sin que quede algo mal.
'   Si el cambio es una baja, se avisa por Telegram.

Partial Public Class ajustePlanDialogo

    ' El diagnóstico del cliente: su paquete, su cuota y su velocidad.
    Private ReadOnly d As AjustePlan.Desajuste

#Region "La pantalla"

    ''' <summary>
    ''' The diagnosis must be stored before Construir runs, because Construir reads it to write the
    ''' texts and to choose the plans.
    ''' </summary>
    Public Sub New(diagnostico As AjustePlan.Desajuste)
        d = diagnostico
        Construir()
    End Sub

    ''' <summary>
    ''' Returns Nothing when nothing is selected, and both callers stop there. Otherwise it reads
    ''' the plan again from the database on every call instead of keeping a copy.
    ''' </summary>
    Private Function PlanElegido() As PlanServicio
        If cboPlan.SelectedValue Is Nothing Then Return Nothing
        Using conexion = Datos.AbrirConexion()
            Return CatalogoPlanes.Obtener(conexion, CInt(cboPlan.SelectedValue))
        End Using
    End Function

    Private Sub Construir()
        Text = "Ajustar el paquete"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(620, 470)

        Controls.Add(New Label With {
            .Text = d.Nombre,
            .Location = New Point(16, 14),
            .Size = New Size(588, 22),
            .Font = New Font(Font.FontFamily, 11, FontStyle.Bold)})

        Dim grupoAntes = New GroupBox With {.Text = "Como está hoy", .Location = New Point(16, 42), .Size = New Size(588, 96)}
        Controls.Add(grupoAntes)
        lblAntes = New Label With {.Location = New Point(14, 22), .Size = New Size(560, 66)}
        grupoAntes.Controls.Add(lblAntes)
        Dim enQuePasa As String = "Paquete:      " & If(d.Plan Is Nothing, "(sin asignar)", d.Plan.Nombre) & vbCrLf &
                                  "Se le cobra:  " & d.CuotaFicha.ToString("C2") & vbCrLf &
                                  "Velocidad:    " & d.VelocidadFicha &
                                  If(d.RouterLeido, "     (el router le da " & d.VelocidadRouter & ")", "")
        ' The amount still owed is shown only when there are open charges and their total is above
        ' zero.
        If d.CargosAbiertos > 0 AndAlso d.ImportePendiente > 0 Then
            enQuePasa &= vbCrLf & "Va a pagar:   " & d.ImportePendiente.ToString("C2") & "   en " & d.CargosAbiertos.ToString() & " recibo(s) sin pagar"
        End If
        lblAntes.Text = enQuePasa

        Controls.Add(New Label With {
            .Text = "Pásalo a este paquete:",
            .Location = New Point(16, 150),
            .Size = New Size(300, 18)})
        cboPlan = New ComboBox With {
            .Location = New Point(16, 170),
            .Size = New Size(588, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(cboPlan)

        Dim btnCerrar As Button
        Using conexion = Datos.AbrirConexion()
            ' The third argument is the current plan's id, or 0 when the client has no plan yet.
            Dim planesDeSuTipo = AjustePlan.ParaSuTipo(conexion, d.TipoId, If(d.Plan Is Nothing, 0, d.Plan.Id))
            cboPlan.DisplayMember = "etiqueta"
            cboPlan.ValueMember = "id"
            cboPlan.DataSource = planesDeSuTipo

            Dim correcto As PlanServicio = Nothing
            ' A plan matching the amount owed is looked up only when that amount differs from what
            ' the record charges. For example, a record charging 300.00 with 400.00 owed looks for
            ' a plan priced at 400.00. If 300.00 is owed, or nothing is owed, the current plan
            ' stays selected.
            If d.ImportePendiente > 0 AndAlso d.ImportePendiente <> d.CuotaFicha Then
                correcto = AjustePlan.PlanQueCorresponde(conexion, d.TipoId, d.ImportePendiente)
            End If
            If correcto IsNot Nothing Then
                cboPlan.SelectedValue = correcto.Id
            ElseIf d.Plan IsNot Nothing Then
                cboPlan.SelectedValue = d.Plan.Id
            End If
        End Using
        ' The handler is attached only after preselection because Recalcular uses lblDespues and
        ' btnHacerlo, which are not created until further down. Attaching it earlier would run it
        ' against controls that do not exist yet.
        AddHandler cboPlan.SelectedIndexChanged, AddressOf Recalcular

        lblDespues = New Label With {.Location = New Point(16, 204), .Size = New Size(588, 40)}
        Controls.Add(lblDespues)

        Controls.Add(New Label With {
            .Text = "Motivo (obligatorio):",
            .Location = New Point(16, 250),
            .Size = New Size(300, 18)})
        cboMotivo = New ComboBox With {.Location = New Point(16, 270), .Size = New Size(588, 24), .DropDownStyle = ComboBoxStyle.DropDown}
        cboMotivo.Items.AddRange({
            "El cliente está pagando este paquete y ése es el que debe recibir",
            "El cliente contrató más velocidad",
            "El cliente pidió bajar de paquete",
            "Corrección: estaba capturado en el paquete equivocado",
            "Ajuste de tarifa acordado con el cliente"})
        Controls.Add(cboMotivo)

        lblQuePasa = New Label With {.Location = New Point(16, 304), .Size = New Size(588, 92)}
        Controls.Add(lblQuePasa)

        btnHacerlo = New Button With {.Location = New Point(16, 408), .Size = New Size(430, 40)}
        AddHandler btnHacerlo.Click, AddressOf Hacerlo
        Controls.Add(btnHacerlo)
        btnCerrar = New Button With {.Text = "Cerrar", .Location = New Point(514, 408), .Size = New Size(90, 40), .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCerrar)
        CancelButton = btnCerrar

        ' Fills the preview for the preselected plan now that every control exists. With no
        ' selection it leaves the button disabled.
        Recalcular(Nothing, Nothing)
    End Sub

#End Region

#Region "El cambio"

    Private Sub Recalcular(sender As Object, e As EventArgs)
        Dim plan = PlanElegido()
        If plan Is Nothing Then
            lblDespues.Text = ""
            btnHacerlo.Enabled = False
            btnHacerlo.Text = "Escoge un paquete"
            lblQuePasa.Text = ""
            Exit Sub
        End If

        lblDespues.ForeColor = Color.Black
        lblDespues.Text = "Queda en:     " & plan.Nombre & vbCrLf & "                     " &
                          plan.Tarifa.ToString("C2") & "  ·  " & plan.Bajada & "/" & plan.Subida

        ' The dialog reports "nothing to change" only when the price, both speeds and the plan id
        ' all match. The same plan with a different price or speed on the record still enables the
        ' button.
        If plan.Tarifa = d.CuotaFicha AndAlso plan.Bajada = d.BajadaFicha AndAlso plan.Subida = d.SubidaFicha AndAlso d.Plan IsNot Nothing AndAlso d.Plan.Id = plan.Id Then
            btnHacerlo.Enabled = False
            btnHacerlo.Text = "Ya está en ese paquete"
            lblQuePasa.ForeColor = Color.DimGray
            lblQuePasa.Text = "No hay nada que cambiar."
            Exit Sub
        End If

        btnHacerlo.Enabled = True

        Dim lineas As New List(Of String) From {
            "· Su ficha queda en " & plan.Tarifa.ToString("C2") & " y " & plan.Bajada & "/" & plan.Subida & "."}
        ' The open-charges line is always added, even when there are zero open charges.
        lineas.Add("· Sus " & d.CargosAbiertos.ToString() & " recibo(s) sin pagar quedan a " & plan.Tarifa.ToString("C2") & ".")
        ' The router line depends only on whether an IP is recorded.
        If d.Ip <> "" Then
            lineas.Add("· El router le da " & plan.Bajada & "/" & plan.Subida & " desde ese momento.")
        Else
            lineas.Add("· No tiene IP capturada, así que el router no se toca.")
        End If
        lineas.Add("· Lo ya cobrado NO se toca: no se cobra ni se devuelve nada del pasado.")

        ' AjustePlan.EsBajada chooses between two kinds of change. A downgrade gets amber colors
        ' and a warning that a Telegram notice with a revert button will follow. Any other change
        ' gets green colors.
        If AjustePlan.EsBajada(d, plan) Then
            btnHacerlo.Text = "Bajarlo a " & plan.Tarifa.ToString("C2") & " y avisar"
            btnHacerlo.BackColor = Color.FromArgb(255, 240, 220)
            lblQuePasa.ForeColor = Color.DarkGoldenrod
            lblQuePasa.Text = "Es una BAJA de " & d.CuotaFicha.ToString("C2") & " " & d.VelocidadFicha & " a " &
                              plan.Tarifa.ToString("C2") & " " & plan.Bajada & "/" & plan.Subida & ". " &
                              "Se aplica ahora y se avisa por Telegram, con el botón para revertirla." & vbCrLf &
                              "Pasa esto:" & vbCrLf & String.Join(vbCrLf, lineas)
        Else
            btnHacerlo.Text = "Aplicar el cambio ahora"
            btnHacerlo.BackColor = Color.FromArgb(230, 245, 230)
            lblQuePasa.ForeColor = Color.DarkGreen
            lblQuePasa.Text = "Se aplica de inmediato y no hay nada que avisar:" & vbCrLf &
                              String.Join(vbCrLf, lineas)
        End If
    End Sub

    Private Sub Hacerlo(sender As Object, e As EventArgs)
        Dim plan = PlanElegido()
        If plan Is Nothing Then Exit Sub

        ' The reason box is editable (DropDown style), so a suggested reason or free text is
        ' accepted. After trimming, it must have at least 5 characters.
        Dim motivo = cboMotivo.Text.Trim()
        If motivo.Length < 5 Then
            MessageBox.Show(Me, "Escribe el motivo. Es lo que después explica por qué a este cliente se le cobra lo que se le cobra.",
                            "Falta el motivo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            cboMotivo.Focus()
            Exit Sub
        End If

        Try
            Using conexion = Datos.AbrirConexion()
                ' The result reports success, a message for the user, and whether the change was a
                ' downgrade. That last flag only changes the title of the confirmation.
                Dim r = AjustePlan.Aplicar(conexion, d, plan, motivo)

                If r.Bien Then
                    MessageBox.Show(Me, "Listo." & vbCrLf & vbCrLf & r.Mensaje,
                            If(r.EsBajada, "Paquete bajado: se avisa por Telegram", "Paquete ajustado"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' OK tells the caller the change was applied; Cerrar returns Cancel. On
                    ' failure the dialog stays open so another plan or reason can be tried.
                    DialogResult = DialogResult.OK
                    Close()
                Else
                    MessageBox.Show(Me, r.Mensaje, "No se cambió el paquete", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
