' Shows the record of one inventory item, either to create it or to edit an existing one with its
' photo and movement history, and can print its labels. On load it fills the family, supplier,
' location and condition lists first, then reads the item when the id is above zero. Saving either
' creates the item through Inventario.Alta, which returns its new id and code, or updates the row
' and records a movement when the location changed. The id, the code and the original location are
' kept in fields between events, and the photo and print buttons act only once a code exists.
Imports MySql.Data.MySqlClient

Public Class altainventario

    ' ---------------------------------------------------------------
    ' Ficha de un artículo del inventario. Si llega 0 en
    ' variables.id_inventarios es un artículo nuevo; si no, se trata de
    ' uno que ya existe y se muestra con su foto y su historial.
    ' ---------------------------------------------------------------

    Private _id As Integer = 0
    Private _codigo As String = ""
    ''' <summary>
    ''' Locations loaded once per form; the combo holds these same objects, so the selected item can
    ''' be cast back to read its Id and Ruta.
    ''' </summary>
    Private _lugares As List(Of UbicacionInventario) = Nothing
    ''' <summary>
    ''' Location the item had when loaded or last saved; Guardar compares against it so only a real
    ''' change of place becomes a movement.
    ''' </summary>
    Private _ubicacionOriginal As Integer = 0
    Private _archivoFoto As String = ""

    Private Sub altainventario_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Zero means a new item; any positive value is the id of an existing row to load.
        _id = CInt(variables.id_inventarios)

        Try
            ' Catalogs must be filled before Cargar, because selecting family, supplier, location
            ' and condition only works against items already in the combos.
            LlenarCatalogos()

            If _id > 0 Then
                Cargar()
            Else
                LabelCodigo.Text = "Artículo nuevo"
                BtnFoto.Enabled = False
                GridHistorial.Visible = False
                LabelHistorial.Visible = False
                SeleccionarEstado("desconocido")
            End If

            ' Runs after loading so the quantity, serial and MAC fields match the checkbox; for a
            ' unit item the quantity is reset to "1".
            AcomodarCantidad()
            ' Built last so the buttons are enabled only when a code was loaded.
            ArmarBotonesDeEtiqueta()
        Catch ex As Exception
            ' Any failure while loading, including an id whose row no longer exists, ends with
            ' this message and the form closing.
            MessageBox.Show(Me, "No se pudo abrir el artículo: " & ex.Message, "Inventario", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Close()
        End Try
    End Sub

    Private Sub LlenarCatalogos()
        ' Both catalog queries share one connection, closed when the block ends.
        Using conn = Datos.AbrirConexion()
            ComboFamilia.DisplayMember = "descripcion"
            ComboFamilia.ValueMember = "id"
            ComboFamilia.DataSource = Datos.Consultar(conn, "SELECT id, descripcion FROM familias ORDER BY descripcion", Nothing)

            ComboProveedor.DisplayMember = "descripcion"
            ComboProveedor.ValueMember = "id"
            ComboProveedor.DataSource = Datos.Consultar(conn, "SELECT id, descripcion FROM provedores ORDER BY descripcion", Nothing)
        End Using

        ' Locations come from Inventario rather than a query here and are added as objects, not
        ' bound through DataSource.
        _lugares = Inventario.Ubicaciones(True)
        ComboLugar.Items.Clear()
        For Each lugar As UbicacionInventario In _lugares
            ComboLugar.Items.Add(lugar)
        Next

        ComboEstado.Items.Clear()
        For Each estado In Inventario.Estados
            ' Only the label (Item2) is shown; the combo index stays parallel to
            ' Inventario.Estados, which is how EstadoElegido maps the selection back to its key.
            ComboEstado.Items.Add(estado.Item2)
        Next
        ComboEstado.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Matches the stored key ignoring case, so "Bueno" would select key "bueno"; a key that
    ''' matches nothing falls back to the first entry.
    ''' </summary>
    Private Sub SeleccionarEstado(clave As String)
        For i As Integer = 0 To Inventario.Estados.Length - 1
            If String.Equals(Inventario.Estados(i).Item1, clave, StringComparison.OrdinalIgnoreCase) Then
                ComboEstado.SelectedIndex = i
                Return
            End If
        Next
        ComboEstado.SelectedIndex = 0
    End Sub

    Private Function EstadoElegido() As String
        ' With nothing selected the key saved is "desconocido".
        If ComboEstado.SelectedIndex < 0 Then Return "desconocido"
        Return Inventario.Estados(ComboEstado.SelectedIndex).Item1
    End Function

    ''' <summary>
    ''' Looks for the location by Id; when none matches (for example Id 0 from a null column) the
    ''' current selection is left as it is.
    ''' </summary>
    Private Sub SeleccionarLugar(ubicacionId As Integer)
        For i As Integer = 0 To ComboLugar.Items.Count - 1
            Dim lugar = TryCast(ComboLugar.Items(i), UbicacionInventario)
            If lugar IsNot Nothing AndAlso lugar.Id = ubicacionId Then
                ComboLugar.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    Private Sub Cargar()
        ' The local variable is named datos, and VB ignores case, so the Datos module has to be
        ' written with its full namespace inside this method.
        Dim datos As DataTable = SistemaAdministrativo.Datos.Consultar(
            "SELECT codigo, descripcion, id_familia, id_provedor, ubicacion_id, estado_fisico,
                    noserie, mac, por_cantidad, existencia, costo, fecha_compra, observaciones
             FROM inventarios WHERE id = @id",
            SistemaAdministrativo.Datos.Parametros("@id", _id))

        ' Thrown to the Load handler, which shows the message and closes the form.
        If datos.Rows.Count = 0 Then Throw New InvalidOperationException("Ese artículo ya no está en el inventario.")
        Dim fila As DataRow = datos.Rows(0)

        _codigo = Convert.ToString(fila("codigo"))
        LabelCodigo.Text = _codigo
        TextDescripcion.Text = Convert.ToString(fila("descripcion"))

        If Not IsDBNull(fila("id_familia")) Then ComboFamilia.SelectedValue = Convert.ToInt32(fila("id_familia"))
        If Not IsDBNull(fila("id_provedor")) Then ComboProveedor.SelectedValue = Convert.ToInt32(fila("id_provedor"))

        ' A null location is kept as 0, giving Guardar a numeric baseline.
        _ubicacionOriginal = If(IsDBNull(fila("ubicacion_id")), 0, Convert.ToInt32(fila("ubicacion_id")))
        SeleccionarLugar(_ubicacionOriginal)
        SeleccionarEstado(Convert.ToString(fila("estado_fisico")))

        TextSerie.Text = If(IsDBNull(fila("noserie")), "", Convert.ToString(fila("noserie")))
        TextMac.Text = If(IsDBNull(fila("mac")), "", Convert.ToString(fila("mac")))
        ' Setting Checked raises CheckedChanged; it is done before the quantity is filled so the
        ' reset to "1" for unit items does not overwrite the loaded value.
        ChkPorCantidad.Checked = Not IsDBNull(fila("por_cantidad")) AndAlso Convert.ToInt32(fila("por_cantidad")) = 1
        ' "0.##" drops trailing zeros: 2.50 shows as "2.5" and 3.00 as "3"; a null stock shows
        ' "1".
        TextCantidad.Text = If(IsDBNull(fila("existencia")), "1", Convert.ToDecimal(fila("existencia")).ToString("0.##"))
        ' Always two decimals, so 12.5 shows as "12.50"; null leaves the box empty.
        TextCosto.Text = If(IsDBNull(fila("costo")), "", Convert.ToDecimal(fila("costo")).ToString("0.00"))

        ' A null date checks the box, whose handler disables the date picker instead of showing a
        ' made-up date.
        If IsDBNull(fila("fecha_compra")) Then
            ChkSinFechaCompra.Checked = True
        Else
            ChkSinFechaCompra.Checked = False
            FechaCompra.Value = Convert.ToDateTime(fila("fecha_compra"))
        End If

        TextObservaciones.Text = If(IsDBNull(fila("observaciones")), "", Convert.ToString(fila("observaciones")))

        CargarFoto()
        CargarHistorial()
    End Sub

    Private Sub CargarHistorial()
        Dim historial As DataTable = Inventario.Historial(_id)

        ' El tipo de movimiento se muestra con su etiqueta legible.
        For Each fila As DataRow In historial.Rows
            ' Replaces the stored movement code with its readable label in the same column before
            ' binding.
            fila("tipo") = Inventario.EtiquetaMovimiento(Convert.ToString(fila("tipo")))
        Next
        ' Clears the Modified state the label rewrite left on every row, so the table looks
        ' unchanged.
        historial.AcceptChanges()
        GridHistorial.DataSource = historial

        Dim encabezados As New Dictionary(Of String, String) From {
            {"fecha", "Cuándo"}, {"tipo", "Qué pasó"}, {"de", "De"}, {"a", "A"},
            {"cliente", "Cliente"}, {"usuario", "Quién"}, {"nota", "Nota"}}

        ' Columns are generated from the table's column names; any column without a Spanish header
        ' in the dictionary is hidden.
        For Each columna As DataGridViewColumn In GridHistorial.Columns
            If encabezados.ContainsKey(columna.Name) Then
                columna.HeaderText = encabezados(columna.Name)
            Else
                columna.Visible = False
            End If
        Next
    End Sub

    Private Sub ChkPorCantidad_CheckedChanged(sender As Object, e As EventArgs) Handles ChkPorCantidad.CheckedChanged
        AcomodarCantidad()
    End Sub

    ' Los artículos por cantidad no tienen serie ni MAC: se cuentan por montón.
    Private Sub AcomodarCantidad()
        ' The quantity is editable only for items counted in bulk, and serial and MAC only for
        ' single units.
        TextCantidad.Enabled = ChkPorCantidad.Checked
        If Not ChkPorCantidad.Checked Then TextCantidad.Text = "1"
        TextSerie.Enabled = Not ChkPorCantidad.Checked
        TextMac.Enabled = Not ChkPorCantidad.Checked
    End Sub

    Private Sub ChkSinFechaCompra_CheckedChanged(sender As Object, e As EventArgs) Handles ChkSinFechaCompra.CheckedChanged
        FechaCompra.Enabled = Not ChkSinFechaCompra.Checked
    End Sub

    Private Sub BtnGuardar_Click(sender As Object, e As EventArgs) Handles BtnGuardar.Click
        ' The description is the only required field; the rest may be empty and is saved as null
        ' or a default.
        If String.IsNullOrWhiteSpace(TextDescripcion.Text) Then
            MessageBox.Show(Me, "Falta decir qué es el artículo.", "Inventario", MessageBoxButtons.OK, MessageBoxIcon.Information)
            TextDescripcion.Focus()
            Return
        End If

        Dim lugar = TryCast(ComboLugar.SelectedItem, UbicacionInventario)

        Try
            ' An id of 0 means the item does not exist yet, so it is created instead of updated.
            If _id = 0 Then
                Dim alta = Inventario.Alta(TextDescripcion.Text, ValorCombo(ComboFamilia), ValorCombo(ComboProveedor),
                                           If(lugar Is Nothing, 0, lugar.Id), TextSerie.Text, TextMac.Text,
                                           EstadoElegido(), ChkPorCantidad.Checked, CantidadCapturada(),
                                           CostoCapturado(), FechaCompraCapturada(), TextObservaciones.Text)
                ' Alta returns the new id in Item1 and the generated code in Item2; from here on
                ' the form behaves as an existing item.
                _id = alta.Item1
                _codigo = alta.Item2
                ' Keeps the shared variable in step with the form, stored as text like the value
                ' read on load.
                variables.id_inventarios = CStr(_id)

                MessageBox.Show(Me, $"Guardado como {_codigo}. Ya se le puede imprimir la etiqueta.", "Inventario", MessageBoxButtons.OK, MessageBoxIcon.Information)
                LabelCodigo.Text = _codigo
                BtnFoto.Enabled = True
                ' Rebuilt now that the code is set, so the print buttons become enabled.
                ArmarBotonesDeEtiqueta()
                LabelHistorial.Visible = True
                GridHistorial.Visible = True

                ' The location given at creation becomes the baseline, so the next save does not
                ' record it again as a move.
                _ubicacionOriginal = If(lugar Is Nothing, 0, lugar.Id)
                CargarHistorial()
            Else
                Guardar(lugar)
                MessageBox.Show(Me, "Guardado.", "Inventario", MessageBoxButtons.OK, MessageBoxIcon.Information)
                CargarHistorial()
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo guardar: " & ex.Message, "Inventario", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Actualiza los datos del artículo; si cambió el lugar, se registra como movimiento.
    Private Sub Guardar(lugar As UbicacionInventario)
        ' Empty optional values are sent as DBNull: family or supplier 0, blank serial, MAC or
        ' notes, an unparsable cost and the no-date box all become NULL.
        Datos.Ejecutar("UPDATE inventarios
             SET descripcion = @d, id_familia = @f, id_provedor = @p, estado_fisico = @e,
                 noserie = @s, mac = @m, por_cantidad = @q, existencia = @n,
                 costo = @c, fecha_compra = @fc, observaciones = @o
             WHERE id = @id",
            Datos.Parametros(
                "@d", TextDescripcion.Text.Trim(),
                "@f", If(ValorCombo(ComboFamilia) > 0, CType(ValorCombo(ComboFamilia), Object), DBNull.Value),
                "@p", If(ValorCombo(ComboProveedor) > 0, CType(ValorCombo(ComboProveedor), Object), DBNull.Value),
                "@e", EstadoElegido(),
                "@s", If(String.IsNullOrWhiteSpace(TextSerie.Text), CType(DBNull.Value, Object), TextSerie.Text.Trim()),
                "@m", If(String.IsNullOrWhiteSpace(TextMac.Text), CType(DBNull.Value, Object), TextMac.Text.Trim()),
                "@q", If(ChkPorCantidad.Checked, 1, 0),
                "@n", CantidadCapturada(),
                "@c", If(CostoCapturado(), CType(DBNull.Value, Object)),
                "@fc", If(FechaCompraCapturada(), CType(DBNull.Value, Object)),
                "@o", If(String.IsNullOrWhiteSpace(TextObservaciones.Text), CType(DBNull.Value, Object), TextObservaciones.Text.Trim()),
                "@id", _id))

        ' A move is recorded only for a selected location that differs from the baseline; clearing
        ' the combo never registers one, and if the UPDATE throws this is not reached.
        Dim idUbicacion As Integer = If(lugar Is Nothing, 0, lugar.Id)
        If idUbicacion > 0 AndAlso idUbicacion <> _ubicacionOriginal Then
            Inventario.Mover({_id}, idUbicacion, "Cambiado desde la ficha")
            _ubicacionOriginal = idUbicacion
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing is selected or the value is a database null; callers treat 0 as
    ''' "none".
    ''' </summary>
    Private Function ValorCombo(combo As ComboBox) As Integer
        If combo.SelectedValue Is Nothing OrElse IsDBNull(combo.SelectedValue) Then Return 0
        Return Convert.ToInt32(combo.SelectedValue)
    End Function

    ''' <summary>
    ''' Unit items always count 1; for bulk items "2.5" gives 2.5, while "0", "-3" or "abc" fall
    ''' back to 1. Parsing uses the current culture.
    ''' </summary>
    Private Function CantidadCapturada() As Decimal
        If Not ChkPorCantidad.Checked Then Return 1D
        Dim cantidad As Decimal
        If Decimal.TryParse(TextCantidad.Text.Trim(), cantidad) AndAlso cantidad > 0 Then Return cantidad
        Return 1D
    End Function

    ''' <summary>
    ''' Returns a boxed Decimal, or Nothing for text that does not parse or is negative; zero is
    ''' accepted.
    ''' </summary>
    Private Function CostoCapturado() As Object
        Dim costo As Decimal
        If Decimal.TryParse(TextCosto.Text.Trim(), costo) AndAlso costo >= 0 Then Return costo
        Return Nothing
    End Function

    Private Function FechaCompraCapturada() As Object
        ' Nothing when the no-date box is checked; otherwise only the date part, without time.
        If ChkSinFechaCompra.Checked Then Return Nothing
        Return FechaCompra.Value.Date
    End Function

    Private Sub CargarFoto()
        ' Convert.ToString turns both a missing row and a null column into an empty string, so
        ' either case shows "Sin foto".
        _archivoFoto = Convert.ToString(Datos.Escalar(
            "SELECT f.archivo FROM inventario_foto f
             JOIN inventarios i ON i.foto_id = f.id
             WHERE i.id = @id",
            Datos.Parametros("@id", _id)))

        If String.IsNullOrEmpty(_archivoFoto) Then
            MostrarSinFoto("Sin foto")
            Return
        End If

        ' A Nothing result means the image could not be obtained, shown as its own message.
        Dim imagen = FotoInventario.Imagen(_archivoFoto)
        If imagen Is Nothing Then
            MostrarSinFoto("No se pudo traer la foto")
            Return
        End If

        ' The previous image is disposed before being replaced so its bitmap does not stay
        ' allocated.
        If CuadroFoto.Image IsNot Nothing Then CuadroFoto.Image.Dispose()
        CuadroFoto.Image = imagen
    End Sub

    Private Sub MostrarSinFoto(motivo As String)
        If CuadroFoto.Image IsNot Nothing Then
            CuadroFoto.Image.Dispose()
            CuadroFoto.Image = Nothing
        End If

        ' Draws a placeholder the size of the picture box with the reason centered, in the form's
        ' font; the box then owns it and disposes it on the next change.
        Dim lienzo As New Bitmap(CuadroFoto.Width, CuadroFoto.Height)
        Using graficos As Graphics = Graphics.FromImage(lienzo)
            graficos.Clear(SystemColors.ControlLight)
            Using pincel As New SolidBrush(SystemColors.GrayText)
                Using formato As New StringFormat() With {.Alignment = StringAlignment.Center,
                                                          .LineAlignment = StringAlignment.Center}
                    graficos.DrawString(motivo, Font, pincel, New RectangleF(0, 0, lienzo.Width, lienzo.Height), formato)
                End Using
            End Using
        End Using
        CuadroFoto.Image = lienzo
    End Sub

    Private Sub BtnFoto_Click(sender As Object, e As EventArgs) Handles BtnFoto.Click
        ' A photo is tied to the item code, which exists only once the item is saved.
        If _codigo = "" Then Exit Sub

        Using dialogo As New OpenFileDialog()
            dialogo.Title = "Foto de " & _codigo
            dialogo.Filter = "Imágenes|*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.heic|Todos los archivos|*.*"
            If dialogo.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim cursorAnterior As Cursor = Cursor
            Cursor = Cursors.WaitCursor
            BtnFoto.Enabled = False

            Try
                ' After uploading, CargarFoto reads the file name again from the database and
                ' displays it.
                _archivoFoto = FotoInventario.Subir(_codigo, dialogo.FileName)
                CargarFoto()
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Foto del inventario", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Runs whether the upload worked or failed, so the cursor and button are always
                ' restored.
                Cursor = cursorAnterior
                BtnFoto.Enabled = True
            End Try
        End Using
    End Sub

    ' Botones de impresión de etiquetas, uno por formato.
    Private Sub ArmarBotonesDeEtiqueta()
        ' Removes earlier buttons so rebuilding after a save does not duplicate them.
        PanelEtiquetas.Controls.Clear()

        Dim tipos = TipoEtiqueta.Todos()
        For Each tipo In tipos
            Dim boton As New Button() With {
                .FlatStyle = FlatStyle.Flat,
                .Height = 36,
                .Margin = New Padding(0, 0, 8, 0),
                .Tag = tipo,
                .Enabled = (_codigo <> ""),
                .Text = If(tipos.Count = 1, "Imprimir etiqueta", "Imprimir " & tipo.Nombre)}
            ' The width fits the measured caption plus 28 pixels of padding.
            boton.Width = TextRenderer.MeasureText(boton.Text, boton.Font).Width + 28
            AddHandler boton.Click, AddressOf ImprimirCon
            PanelEtiquetas.Controls.Add(boton)
        Next
    End Sub

    ''' <summary>
    ''' Shared click handler for every label button; the Tag of the clicked button carries its
    ''' TipoEtiqueta.
    ''' </summary>
    Private Sub ImprimirCon(sender As Object, e As EventArgs)
        If _codigo = "" Then Exit Sub
        ' Printing stops if AsegurarImpresora returns False.
        If Not EtiquetaInventario.AsegurarImpresora(Me) Then Exit Sub
        Dim tipo = TryCast(DirectCast(sender, Button).Tag, TipoEtiqueta)

        Try
            ' Se manda el lugar que trae el ComboBox, no el que dice la base:
            ' así sale reflejado cualquier cambio de la ficha aunque todavía
            ' no se haya guardado.
            Dim lugar = TryCast(ComboLugar.SelectedItem, UbicacionInventario)
            EtiquetaInventario.Imprimir(EtiquetaInventario.Zpl(_codigo, TextDescripcion.Text,
                                                               If(lugar Is Nothing, "", lugar.Ruta), tipo))
            ' Marked as printed only after Imprimir returns; a failure jumps to the message and
            ' leaves the mark unset.
            Inventario.MarcarEtiquetaImpresa({_id})
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo imprimir: " & ex.Message, "Etiquetas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
