''' <summary>
''' Los tamanos de la etiqueta y la impresora.
'''
''' Los tamanos son los mismos para todas las computadoras. La impresora
''' y su resolucion si dependen de cada equipo, asi que se guardan aparte.
''' </summary>
Public Class tamanosEtiqueta

    ''' <summary>
    ''' Cargar(False) must run before the combo is filled, because setting SelectedIndex below
    ''' raises SelectedIndexChanged, which writes PuntosPorPulgada back and calls Guardar. If the
    ''' stored settings were not loaded first, that event would save the default resolution over
    ''' them.
    ''' </summary>
    Private Sub tamanosEtiqueta_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        EtiquetaInventario.Cargar(False)

        ' The item order is significant: index 1 is read as 300 ppp and index 0 as 203 ppp, both
        ' here and in ComboPpp_SelectedIndexChanged. A stored 300 selects index 1, and the handler
        ' saves 300 again; any value under 300, such as 250, selects index 0 and is saved back as
        ' 203.
        ComboPpp.Items.Clear()
        ComboPpp.Items.Add("203 ppp (8 puntos/mm)")
        ComboPpp.Items.Add("300 ppp (11.8 puntos/mm)")
        ComboPpp.SelectedIndex = If(EtiquetaInventario.PuntosPorPulgada >= 300, 1, 0)

        MostrarImpresora()
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            ' The column aliases are the exact names that TipoSeñalado reads from the grid row, so
            ' a renamed alias breaks the test print.
            Dim tabla As DataTable = Datos.Consultar(
                "SELECT id, nombre AS `Para qué es`, ancho_mm AS `Ancho (mm)`, alto_mm AS `Alto (mm)`
                 FROM etiqueta_tipo WHERE activo = 1 ORDER BY orden, nombre", Nothing)
            Lista.DataSource = tabla
            ' The id column is hidden but kept in the grid, because IdSeñalado and TipoSeñalado
            ' read it from the current row.
            If Lista.Columns.Contains("id") Then Lista.Columns("id").Visible = False
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los tamaños: " & ex.Message, "Etiquetas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarImpresora()
        LabelImpresora.Text = "Impresora: " & If(String.IsNullOrWhiteSpace(EtiquetaInventario.Impresora),
            "(todavía no se ha elegido)", EtiquetaInventario.Impresora)
    End Sub

    ' ---------------------------------------------------------------------------
    ' Agregar un tamano. Se pide el ancho y el alto en milimetros y ya.
    ' ---------------------------------------------------------------------------
    Private Sub BtnAgregar_Click(sender As Object, e As EventArgs) Handles BtnAgregar.Click
        Dim ancho As Integer
        Dim alto As Integer
        ' TryParse rejects blank text, decimals such as "50.5" and numbers outside the Integer
        ' range. Zero and negative values get through here, and any rejection from
        ' TipoEtiqueta.Agregar arrives as an exception whose message is shown.
        If Not Integer.TryParse(TextAncho.Text.Trim(), ancho) OrElse
           Not Integer.TryParse(TextAlto.Text.Trim(), alto) Then
            MessageBox.Show(Me, "El ancho y el alto van en milímetros, con números.", "Etiquetas",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Try
            TipoEtiqueta.Agregar(TextNombre.Text, ancho, alto)
            ' The inputs are cleared only after a successful add, so a failed one leaves the typed
            ' values in place for correction.
            TextNombre.Text = ""
            TextAncho.Text = ""
            TextAlto.Text = ""
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Etiquetas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub BtnRetirar_Click(sender As Object, e As EventArgs) Handles BtnRetirar.Click
        Dim id As Integer = IdSeñalado()
        ' A 0 means no row is selected; IdSeñalado has already shown the message.
        If id = 0 Then Exit Sub

        ' No se dejan todos los tamanos retirados. Sin ninguno no se podria imprimir.
        Dim activos As Integer = Datos.EscalarEntero(
            "SELECT COUNT(*) FROM etiqueta_tipo WHERE activo = 1", Nothing, 0)
        ' The count covers every active size, not only the selected one. With 2 active sizes, one
        ' can be retired and 1 is left. A count that comes back as the default 0 is also blocked.
        If activos <= 1 Then
            MessageBox.Show(Me, "Es el único tamaño que queda. Sin ninguno no se podría imprimir.",
                            "Etiquetas", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        TipoEtiqueta.Retirar(id)
        Cargar()
    End Sub

    Private Function IdSeñalado() As Integer
        If Lista.CurrentRow Is Nothing OrElse Not Lista.Columns.Contains("id") Then
            MessageBox.Show(Me, "Señala un tamaño de la lista.", "Etiquetas",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return 0
        End If
        ' This returns 0 only when no row is selected, so callers treat 0 as "nothing selected".
        Return Convert.ToInt32(Lista.CurrentRow.Cells("id").Value)
    End Function

    ''' <summary>
    ''' The size is rebuilt from the visible row instead of being read again from the database.
    ''' Unlike IdSeñalado, it shows no message and leaves that to the caller.
    ''' </summary>
    Private Function TipoSeñalado() As TipoEtiqueta
        If Lista.CurrentRow Is Nothing Then Return Nothing
        Return New TipoEtiqueta() With {
            .Id = Convert.ToInt32(Lista.CurrentRow.Cells("id").Value),
            .Nombre = Convert.ToString(Lista.CurrentRow.Cells("Para qué es").Value),
            .AnchoMm = Convert.ToInt32(Lista.CurrentRow.Cells("Ancho (mm)").Value),
            .AltoMm = Convert.ToInt32(Lista.CurrentRow.Cells("Alto (mm)").Value)}
    End Function

    ' ---------------------------------------------------------------------------
    ' Imprimir una de prueba, con el tamano que este senalado.
    ' ---------------------------------------------------------------------------
    Private Sub BtnPrueba_Click(sender As Object, e As EventArgs) Handles BtnPrueba.Click
        Dim tipo As TipoEtiqueta = TipoSeñalado()
        If tipo Is Nothing Then
            MessageBox.Show(Me, "Señala el tamaño que quieres probar.", "Etiquetas",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        If Not EtiquetaInventario.AsegurarImpresora(Me) Then Exit Sub
        ' The label is refreshed because AsegurarImpresora may just have stored a newly chosen
        ' printer.
        MostrarImpresora()

        Try
            ' The third line prints the size and resolution being used, so they can be checked on
            ' paper. For example, a 50 x 25 row at 203 gives "50 x 25 mm a 203 ppp".
            EtiquetaInventario.Imprimir(EtiquetaInventario.Zpl("INV-00000",
                "ETIQUETA DE PRUEBA — " & tipo.Nombre,
                $"{tipo.AnchoMm} x {tipo.AltoMm} mm a {EtiquetaInventario.PuntosPorPulgada} ppp", tipo))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Etiquetas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnImpresora_Click(sender As Object, e As EventArgs) Handles BtnImpresora.Click
        ' The stored printer is emptied before AsegurarImpresora. If no printer is chosen, the
        ' earlier one is put back, and the label shows whatever is stored afterwards.
        Dim anterior As String = EtiquetaInventario.Impresora
        EtiquetaInventario.Impresora = ""
        If Not EtiquetaInventario.AsegurarImpresora(Me) Then EtiquetaInventario.Impresora = anterior
        MostrarImpresora()
    End Sub

    Private Sub ComboPpp_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboPpp.SelectedIndexChanged
        ' Any index other than 1, including -1, maps to 203. The setting is saved at once, and
        ' this also happens for the selection made during Load.
        EtiquetaInventario.PuntosPorPulgada = If(ComboPpp.SelectedIndex = 1, 300, 203)
        EtiquetaInventario.Guardar()
    End Sub

End Class
