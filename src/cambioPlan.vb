' Modal dialog that shows a client's plan change side by side, asks for a reason and lets the user
' choose whether to push the new speed to the router. The constructor stores the inputs and builds
' the controls. Revisar then checks the new plan's speed format, the client IP, the client status
' and any fee drop, and uses the results to enable or disable the router option. The dialog writes
' nothing itself: on OK the caller reads Motivo and AplicarEnRouter.
Imports System.Text.RegularExpressions

Public Class cambioPlan

    Private ReadOnly clienteNombre As String
    Private ReadOnly planAnterior As PlanServicio
    Private ReadOnly planNuevo As PlanServicio
    Private ReadOnly velocidadAnterior As String
    Private ReadOnly ipCliente As String
    Private ReadOnly estatusCliente As Integer

    ''' <summary>El motivo, ya sin espacios. Lo lee el formulario que llama.</summary>
    Public ReadOnly Property Motivo As String
        Get
            ' Returns "" if the combo has not been built yet. The combo also accepts free text
            ' typed outside the listed reasons.
            Return If(cboMotivo Is Nothing, "", cboMotivo.Text.Trim())
        End Get
    End Property

    ''' <summary>Si tras aceptar se quiere aplicar la velocidad en el router.</summary>
    Public ReadOnly Property AplicarEnRouter As Boolean
        Get
            ' Requires Enabled as well as Checked, so a router apply blocked by Revisar always
            ' reads False.
            Return chkAplicar IsNot Nothing AndAlso chkAplicar.Enabled AndAlso chkAplicar.Checked
        End Get
    End Property

    ''' <param name="velocidadActual">La que trae el cliente en la cola del router, tal cual.</param>
    Public Sub New(nombre As String, anterior As PlanServicio, velocidadActual As String,
                   nuevo As PlanServicio, ip As String, estatus As Integer)
        clienteNombre = nombre
        planAnterior = anterior
        planNuevo = nuevo
        velocidadAnterior = velocidadActual
        ' Null becomes "" and surrounding spaces are removed before EsIPValida checks the IP.
        ipCliente = If(ip, "").Trim()
        estatusCliente = estatus
        ' The fields must be set first, because ConstruirInterfaz and Revisar read them.
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Me.Text = "Cambio de paquete"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(540, 420)

        Controls.Add(New Label() With {
            .Text = clienteNombre,
            .Location = New Point(16, 14), .Size = New Size(508, 22),
            .Font = New Font(Font, FontStyle.Bold)})

        ' El recordatorio: antes y después de lo que realmente cambia.
        Dim gb = New GroupBox() With {
            .Text = "Lo que cambia", .Location = New Point(16, 40), .Size = New Size(508, 124)}
        Controls.Add(gb)

        Renglon(gb, 26, "", "Antes", "Después", True)
        Renglon(gb, 50, "Paquete:", NombreDe(planAnterior), NombreDe(planNuevo), False)
        Renglon(gb, 72, "Cuota mensual:", TarifaDe(planAnterior), TarifaDe(planNuevo), False)
        ' A queue speed of "/" means both halves are empty, so it shows as "(sin capturar)".
        ' Anything else is shown exactly as given.
        Renglon(gb, 94, "Velocidad:",
                If(velocidadAnterior = "/", "(sin capturar)", velocidadAnterior),
                $"{planNuevo.Bajada}/{planNuevo.Subida}", False)

        Controls.Add(New Label() With {
            .Text = "Motivo del cambio (obligatorio):",
            .Location = New Point(16, 176), .Size = New Size(300, 18)})

        cboMotivo = New ComboBox() With {
            .Location = New Point(16, 196), .Size = New Size(508, 24),
            .DropDownStyle = ComboBoxStyle.DropDown}
        cboMotivo.Items.AddRange(New Object() {
            "El cliente contrató más velocidad",
            "El cliente pidió bajar de paquete",
            "Ajuste de tarifa acordado con el cliente",
            "Corrección: estaba capturado en el paquete equivocado",
            "Promoción",
            "Cambio por convenio de pago"})
        Controls.Add(cboMotivo)

        ' Starts checked. Revisar unchecks and disables it when the router cannot take the change.
        chkAplicar = New CheckBox() With {
            .Text = "Aplicar la velocidad nueva en el router al guardar",
            .Location = New Point(16, 234), .Size = New Size(508, 22), .Checked = True}
        Controls.Add(chkAplicar)

        lblAvisos = New Label() With {
            .Location = New Point(16, 262), .Size = New Size(508, 96)}
        Controls.Add(lblAvisos)

        Dim btnAceptar = New Button() With {
            .Text = "Guardar el cambio", .Location = New Point(276, 372), .Size = New Size(150, 30)}
        AddHandler btnAceptar.Click, AddressOf btnAceptar_Click
        Controls.Add(btnAceptar)

        Dim btnCancelar = New Button() With {
            .Text = "Cancelar", .Location = New Point(434, 372), .Size = New Size(90, 30),
            .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancelar)
        Me.CancelButton = btnCancelar

        ' Must run after chkAplicar and lblAvisos exist, since Revisar writes to both.
        Revisar()
    End Sub

    Private Sub Renglon(contenedor As Control, y As Integer, etiqueta As String,
                        antes As String, despues As String, esEncabezado As Boolean)
        ' Only the header row is bold, in both columns. The "before" column is always grey.
        Dim estilo = If(esEncabezado, FontStyle.Bold, FontStyle.Regular)
        contenedor.Controls.Add(New Label() With {
            .Text = etiqueta, .Location = New Point(14, y), .Size = New Size(120, 20)})
        contenedor.Controls.Add(New Label() With {
            .Text = antes, .Location = New Point(140, y), .Size = New Size(170, 20),
            .Font = New Font(Font, estilo), .ForeColor = Color.DimGray})
        contenedor.Controls.Add(New Label() With {
            .Text = "->", .Location = New Point(312, y), .Size = New Size(22, 20)})
        contenedor.Controls.Add(New Label() With {
            .Text = despues, .Location = New Point(338, y), .Size = New Size(160, 20),
            .Font = New Font(Font, estilo)})
    End Sub

    Private Function NombreDe(plan As PlanServicio) As String
        ' A plan with Id 0 is treated the same as a missing plan.
        If plan Is Nothing OrElse plan.Id = 0 Then Return "(sin paquete)"
        Return plan.Nombre
    End Function

    Private Function TarifaDe(plan As PlanServicio) As String
        If plan Is Nothing OrElse plan.Id = 0 Then Return "(sin definir)"
        ' "C2" formats the fee in the current culture's currency with two decimals.
        Return plan.Tarifa.ToString("C2")
    End Function

    ''' <summary>
    ''' Avisa de lo que puede sorprender: velocidad mal capturada en
    ''' el paquete, cliente sin IP que se pueda mandar a la cola,
    ''' cliente que no está activo, baja de cuota. Todos se pueden
    ''' guardar igual, son para que no se aplique a ciegas.
    ''' </summary>
    Private Sub Revisar()
        ' Only a bad speed format or an invalid IP clear routerPosible. The status and fee
        ' warnings inform but never block the router option.
        Dim avisos = New List(Of String)()
        Dim routerPosible = True

        ' Si la velocidad del paquete no tiene el formato que acepta el router, no se manda.
        If Not EsVelocidad(planNuevo.Subida) OrElse Not EsVelocidad(planNuevo.Bajada) Then
            avisos.Add($"El paquete '{planNuevo.Nombre}' tiene la velocidad mal capturada " &
                       $"({planNuevo.Bajada}/{planNuevo.Subida}). " &
                       "Corrígela en Archivo › Planes de servicio: el router no la va a aceptar.")
            routerPosible = False
        End If

        If Not MikrotikServicio.EsIPValida(ipCliente) Then
            avisos.Add("El cliente no tiene IP válida capturada, y la velocidad se controla " &
                       "con la cola que apunta a su IP. Captúrasela para poder aplicar el cambio " &
                       "en el router.")
            routerPosible = False
        End If

        ' Status 2 gets the pending-installation note. Any other status apart from 1 gets the
        ' dismissal note.
        If estatusCliente <> 1 Then
            avisos.Add(If(estatusCliente = 2,
                "El cliente está pendiente de instalación: la cola se crea, pero no tendrá servicio " &
                "hasta que se instale.",
                "El cliente está dado de baja. Revisa si de verdad corresponde cambiarle el paquete."))
        End If

        ' Warns only on a strict drop. An equal fee or a missing old plan gives no warning.
        If planAnterior IsNot Nothing AndAlso planNuevo IsNot Nothing AndAlso
           planNuevo.Tarifa < planAnterior.Tarifa Then
            avisos.Add($"Baja de cuota: de {planAnterior.Tarifa:C2} a {planNuevo.Tarifa:C2}. " &
                       "El cobro del próximo periodo será menor.")
        End If

        chkAplicar.Enabled = routerPosible
        If Not routerPosible Then
            chkAplicar.Checked = False
            chkAplicar.Text = "Aplicar la velocidad nueva en el router (no se puede todavía)"
        End If

        If avisos.Count = 0 Then
            lblAvisos.ForeColor = Color.DarkGreen
            lblAvisos.Text = "Todo listo: al guardar se le cobra la cuota nueva y se le ajusta " &
                             "la velocidad en el router."
        Else
            ' Goldenrod means there are warnings but the router can still be updated. Firebrick
            ' means the router option was blocked.
            lblAvisos.ForeColor = If(routerPosible, Color.DarkGoldenrod, Color.Firebrick)
            ' Each warning goes on its own line with a dot in front, so two warnings become "· A",
            ' a line break, then "· B".
            lblAvisos.Text = "· " & String.Join(vbCrLf & "· ", avisos)
        End If
    End Sub

    Private Function EsVelocidad(valor As String) As Boolean
        ' After trimming, the value must be digits with an optional decimal part and one k, m or g
        ' unit in either case. "10M", " 1.5m ", "512" pass. "10 M" and "10Mb" fail.
        Return Regex.IsMatch((If(valor, "")).Trim(), "^\d+(\.\d+)?[kKmMgG]?$")
    End Function

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs)
        ' The reason is trimmed first, so a short entry such as "ok", or padded spaces, are
        ' rejected.
        If Motivo.Length < 5 Then
            MessageBox.Show(Me, "Escribe el motivo del cambio. Es lo que después explica por " &
                            "qué a este cliente se le cobra lo que se le cobra.",
                            "Falta el motivo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            cboMotivo.Focus()
            Return
        End If

        ' Asks only when the router could be updated but the user unchecked it. When Revisar
        ' disabled the box, no question is asked. The default button is No.
        If chkAplicar.Enabled AndAlso Not chkAplicar.Checked Then
            If MessageBox.Show(Me,
                "No vas a aplicar la velocidad en el router." & vbCrLf & vbCrLf &
                "El cliente va a pagar la cuota nueva pero seguirá navegando a la velocidad " &
                "anterior. El cambio queda como pendiente en la bitácora de paquetes. ¿Continuar así?",
                "Confirmar",
                MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return
            End If
        End If

        ' Setting OK makes the caller's ShowDialog return OK, and the caller then reads Motivo and
        ' AplicarEnRouter.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
