''' <summary>
''' Ayuda > Acerca de: nombre del programa, versión y para qué sirve.
''' </summary>
Partial Public Class AboutBox1

    Public Sub New()
        Text = "Acerca de " & My.Application.Info.AssemblyName
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(440, 250)

        lblProducto = New Label With {
            .Text = "Sistema Administrativo",
            .Location = New Point(15, 15), .Size = New Size(410, 28),
            .Font = New Font(Font.FontFamily, 14, FontStyle.Bold)}
        Controls.Add(lblProducto)

        ' La versión visible es la de ModVersionApp (la que compara el
        ' actualizador); la del ensamblado va entre paréntesis.
        lblVersion = New Label With {
            .Text = "Versión " & ModVersionApp.VersionApp &
                    "  (ensamblado " & My.Application.Info.Version.ToString() &
                    ", esquema de base " & ModVersionApp.EsquemaRequerido & ")",
            .Location = New Point(15, 48), .Size = New Size(410, 20)}
        Controls.Add(lblVersion)

        txtDescripcion = New TextBox With {
            .Multiline = True, .ReadOnly = True, .TabStop = False,
            .ScrollBars = ScrollBars.Vertical,
            .Location = New Point(15, 78), .Size = New Size(410, 118),
            .Text = "Administración de un proveedor de internet inalámbrico: clientes y contratos, " &
                    "cobros y recibos, caja y cortes, reportes de fallas, inventario, " &
                    "y la red (router MikroTik, monitoreo y diagnósticos)."}
        Controls.Add(txtDescripcion)

        btnAceptar = New Button With {.Text = "Aceptar", .Location = New Point(325, 208),
            .Size = New Size(100, 30), .DialogResult = DialogResult.OK}
        ' Se abre con Show (no modal): el botón cierra la ventana él mismo.
        AddHandler btnAceptar.Click, Sub() Close()
        Controls.Add(btnAceptar)

        AcceptButton = btnAceptar
        CancelButton = btnAceptar
    End Sub

End Class
