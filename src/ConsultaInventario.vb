''' <summary>
''' La tabla de piezas de inventario. En ella se encuentran y se abren las
''' fichas, y en ella se señala qué piezas se mueven a otro lugar o reciben
''' la etiqueta. Trabaja sobre la vista_inventario, que trae en lenguaje
''' llano el lugar y la etiqueta de cada pieza.
''' </summary>
Partial Public Class ConsultaInventario

    ''' <summary>
    ''' Holds the rows last read by Cargar. Filtrar and Resumir work on it and return at once while
    ''' it is still Nothing, and every reload replaces it whole.
    ''' </summary>
    Private _tabla As DataTable = Nothing
    ''' <summary>
    ''' Both location combos are filled from these same objects, so a selected item can be cast back
    ''' to UbicacionInventario in Filtrar and BtnMover_Click.
    ''' </summary>
    Private _lugares As List(Of UbicacionInventario) = Nothing

    Private Sub ConsultaInventario_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.MdiParent = MDIParent1
        cerrar = 0
        ' Full-row multi-selection lets IdsSeñalados gather several ids from SelectedRows when
        ' moving pieces or printing labels.
        With DataGridView1
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = True
        End With

        ' Con permiso de solo consulta no se pueden alterar las piezas: se
        ' ocultan los botones que las mueven o las cargan, y se queda a la
        ' vista para revisar existencia y estado.
        Dim puedeEditar = Sesion.PuedeAbrir("altainventario")
        BtnNuevo.Visible = puedeEditar
        BtnAbrir.Visible = puedeEditar
        BtnMover.Visible = puedeEditar
        ComboDestino.Visible = puedeEditar
        LabelMover.Visible = puedeEditar
        BtnLugares.Visible = puedeEditar
        BtnTamanos.Visible = puedeEditar
        PanelEtiquetas.Visible = puedeEditar

        ' The combos are filled before Cargar so that Filtrar reads their selections. The label
        ' buttons are built here and built again after the sizes catalogue closes.
        LlenarCombos()
        ArmarBotonesDeEtiqueta()
        Cargar()
    End Sub

    ' La tabla se extiende a lo alto y a lo ancho de la ventana, y deja
    ' libre el renglón de botones de abajo.
    Private Sub ConsultaInventario_Resize(sender As Object, e As EventArgs) _
            Handles Me.Resize, Me.Shown
        ' The guard skips the layout when either control does not exist yet.
        If DataGridView1 Is Nothing OrElse PanelEtiquetas Is Nothing Then Exit Sub
        ' The grid's right margin equals its left offset, with a minimum of 400. For example, a
        ' client width of 1000 and a Left of 12 give 976. The height stops 12 px above the label
        ' panel, with a minimum of 200.
        DataGridView1.Width = Math.Max(400, Me.ClientSize.Width - DataGridView1.Left * 2)
        DataGridView1.Height = Math.Max(200, PanelEtiquetas.Top - DataGridView1.Top - 12)
    End Sub

#Region "Filtros y datos"

    Private Sub LlenarCombos()
        Try
            ' ComboDestino gets no "all" entry, so each of its items is a location. In ComboLugar,
            ' index 0 is a plain string.
            _lugares = Inventario.Ubicaciones(True)
            ComboLugar.Items.Clear()
            ComboLugar.Items.Add("Todos los lugares")
            ComboDestino.Items.Clear()
            For Each lugar As UbicacionInventario In _lugares
                ComboLugar.Items.Add(lugar)
                ComboDestino.Items.Add(lugar)
            Next
            ' Setting index 0 raises SelectedIndexChanged and so calls Filtrar. On the first load
            ' _tabla is still Nothing, so Filtrar returns without doing anything.
            ComboLugar.SelectedIndex = 0

            ComboEstado.Items.Clear()
            ComboEstado.Items.Add("Cualquier estado")
            ' Only Item2 of each state is shown. Filtrar later maps the combo index, minus one for
            ' "Cualquier estado", back to Item1 of the same list, so the combo must keep the order
            ' of Inventario.Estados.
            For Each estado In Inventario.Estados
                ComboEstado.Items.Add(estado.Item2)
            Next
            ComboEstado.SelectedIndex = 0
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los lugares: " & ex.Message, "Inventario",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Cargar()
        Try
            ' The current code is read before the DataSource changes, so the same piece can be
            ' selected again after the rebind.
            Dim codigoAntes = CodigoSeñalado()

            ' Only active rows are loaded, sorted by codigo. All later filtering happens in memory
            ' through DefaultView and runs no new query.
            _tabla = Datos.Consultar("SELECT * FROM vista_inventario WHERE activo = 1 ORDER BY codigo", Nothing)
            DataGridView1.DataSource = _tabla
            ' This runs after every bind so that headers, visibility and widths apply to the
            ' columns of the new DataSource.
            AcomodarColumnas()
            Filtrar()
            ' Resumir counts over _tabla.Rows rather than the filtered view, so the summary covers
            ' every active row whatever the filter.
            Resumir()

            ' Si la fila señalada sigue en la lista, vuelve a quedar señalada.
            VolverASeñalar(codigoAntes)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo consultar el inventario: " & ex.Message, "Inventario",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' La vista trae más campos de los que se muestran: ocultos quedan el id
    ' y los demás que no están en la lista. Las columnas que se deben ver
    ' salen con su nombre y en el orden en que se leen.
    Private Sub AcomodarColumnas()
        Dim etiquetas As New Dictionary(Of String, String) From {
            {"codigo", "Código"},
            {"descripcion", "Artículo"},
            {"familia", "Familia"},
            {"estado_fisico", "Estado"},
            {"ubicacion", "Dónde está"},
            {"dias_ahi", "Días ahí"},
            {"noserie", "Serie"},
            {"existencia", "Cant."},
            {"etiqueta_impresa", "Etiqueta"}}

        ' Any column not in the dictionary is hidden, including id. The id column stays in the
        ' grid because IdsSeñalados reads it from the row cells.
        For Each columna As DataGridViewColumn In DataGridView1.Columns
            If etiquetas.ContainsKey(columna.Name) Then
                columna.HeaderText = etiquetas(columna.Name)
                columna.Visible = True
            Else
                columna.Visible = False
            End If
        Next

        Dim orden = {"codigo", "descripcion", "familia", "estado_fisico", "ubicacion",
                     "dias_ahi", "noserie", "existencia", "etiqueta_impresa"}
        ' A name missing from the view is skipped without error.
        For i = 0 To orden.Length - 1
            If DataGridView1.Columns.Contains(orden(i)) Then
                DataGridView1.Columns(orden(i)).DisplayIndex = i
            End If
        Next

        ' Anchos relativos: el nombre del artículo y el lugar son los que más
        ' espacio necesitan; el código, los días y la cantidad, los que menos.
        Dim anchos As New Dictionary(Of String, Integer) From {
            {"codigo", 60}, {"descripcion", 220}, {"familia", 100},
            {"estado_fisico", 75}, {"ubicacion", 165}, {"dias_ahi", 55},
            {"noserie", 105}, {"existencia", 40}, {"etiqueta_impresa", 85}}
        ' In Fill mode, FillWeight is a proportion, not pixels. For example, descripcion at 220
        ' gets about 3.7 times the width of codigo at 60.
        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        For Each par In anchos
            If DataGridView1.Columns.Contains(par.Key) Then
                DataGridView1.Columns(par.Key).FillWeight = par.Value
            End If
        Next
    End Sub

    Private Sub Resumir()
        If _tabla Is Nothing Then Exit Sub
        Dim total = _tabla.Rows.Count
        Dim sinRevisar = 0, sinLugar = 0, sinEtiqueta = 0
        For Each fila As DataRow In _tabla.Rows
            ' "desconocido" is matched without regard to case.
            If String.Equals(Convert.ToString(fila("estado_fisico")), "desconocido",
                             StringComparison.OrdinalIgnoreCase) Then sinRevisar += 1
            ' A location counts as unreliable when it is null or when its text starts with "Por
            ' ubicar". This StartsWith is case-sensitive.
            If IsDBNull(fila("ubicacion")) OrElse Convert.ToString(fila("ubicacion")).StartsWith("Por ubicar") Then sinLugar += 1
            ' Only a null value counts as unprinted. Any stored value, even an empty one, counts
            ' as printed.
            If IsDBNull(fila("etiqueta_impresa")) Then sinEtiqueta += 1
        Next
        ' For example, 120 rows with 5 unknown, 3 unplaced and 40 unprinted read "120 artículos ·
        ' 5 sin revisar · 3 sin lugar seguro · 40 sin etiqueta impresa".
        LabelResumen.Text = String.Format("{0} artículos · {1} sin revisar · ", total, sinRevisar) &
                            String.Format("{0} sin lugar seguro · {1} sin etiqueta impresa", sinLugar, sinEtiqueta)
    End Sub

    Private Sub TextFiltro_TextChanged(sender As Object, e As EventArgs) Handles TextFiltro.TextChanged
        Filtrar()
    End Sub

    Private Sub ComboLugar_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboLugar.SelectedIndexChanged
        Filtrar()
    End Sub

    Private Sub ComboEstado_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboEstado.SelectedIndexChanged
        Filtrar()
    End Sub

    ''' <summary>
    ''' Builds a DataView RowFilter from the text box and the two combos, joined with AND. When none
    ''' is active, the filter is empty and every row shows.
    ''' </summary>
    Private Sub Filtrar()
        If _tabla Is Nothing Then Exit Sub
        Dim condiciones As New List(Of String)

        ' The typed text goes through Datos.EscaparLike, and then its single quotes are doubled
        ' because it is placed inside quoted literals of the filter expression.
        Dim texto = Datos.EscaparLike(TextFiltro.Text.Trim()).Replace("'", "''")
        If texto <> "" Then
            ' The same text is matched as a substring in five columns joined with OR. For example,
            ' "HP" finds a row whose code, description, series, family or mac contains HP.
            condiciones.Add(String.Format("(descripcion LIKE '%{0}%' OR codigo LIKE '%{1}%' OR ", texto, texto) &
                            String.Format("noserie LIKE '%{0}%' OR familia LIKE '%{1}%' OR mac LIKE '%{2}%')",
                                          texto, texto, texto))
        End If

        Dim lugar = TryCast(ComboLugar.SelectedItem, UbicacionInventario)
        If lugar IsNot Nothing Then
            ' This is a prefix match on the location's Ruta. Choosing a location therefore also
            ' shows every row whose ubicacion text begins with that path.
            condiciones.Add(String.Format("ubicacion LIKE '{0}%'", Datos.EscaparLike(lugar.Ruta).Replace("'", "''")))
        End If

        If ComboEstado.SelectedIndex > 0 Then
            ' Index 0 is "Cualquier estado", so index n picks Estados(n - 1).
            condiciones.Add(String.Format("estado_fisico = '{0}'", Inventario.Estados(ComboEstado.SelectedIndex - 1).Item1))
        End If

        Try
            ' An invalid expression throws an exception, and the catch clears the filter so the
            ' full list shows instead.
            _tabla.DefaultView.RowFilter = String.Join(" AND ", condiciones)
        Catch
            _tabla.DefaultView.RowFilter = ""
        End Try
    End Sub

    Private Function IdsSeñalados() As List(Of Integer)
        Dim ids As New List(Of Integer)
        ' The new row and rows with an empty or null id are skipped. The order is that of
        ' SelectedRows, so ids(0) need not be the topmost row shown.
        For Each fila As DataGridViewRow In DataGridView1.SelectedRows
            If fila.IsNewRow Then Continue For
            Dim celdaId = fila.Cells("id")
            If celdaId IsNot Nothing AndAlso celdaId.Value IsNot Nothing AndAlso Not IsDBNull(celdaId.Value) Then
                ids.Add(Convert.ToInt32(celdaId.Value))
            End If
        Next
        Return ids
    End Function

    Private Function CodigoSeñalado() As String
        ' Returns "" when there is no current row or no codigo column. VolverASeñalar treats "" as
        ' nothing to restore.
        If DataGridView1.CurrentRow Is Nothing OrElse Not DataGridView1.Columns.Contains("codigo") Then Return ""
        Dim valor = DataGridView1.CurrentRow.Cells("codigo").Value
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return Convert.ToString(valor)
    End Function

    Private Sub VolverASeñalar(codigo As String)
        If codigo = "" OrElse Not DataGridView1.Columns.Contains("codigo") Then Exit Sub
        ' Only rows that pass the current filter are in the grid. A code that is filtered out is
        ' not found, and the selection stays where the binding left it.
        For Each fila As DataGridViewRow In DataGridView1.Rows
            If String.Equals(Convert.ToString(fila.Cells("codigo").Value), codigo, StringComparison.Ordinal) Then
                DataGridView1.CurrentCell = fila.Cells(DataGridView1.Columns("codigo").Index)
                Exit Sub
            End If
        Next
    End Sub

#End Region

#Region "Botones de arriba"

    Private Sub BtnActualizar_Click(sender As Object, e As EventArgs) Handles BtnActualizar.Click
        ' Rebuilding the combos sets both of them back to their first entry before the reload. The
        ' text filter is left as it is.
        LlenarCombos()
        Cargar()
    End Sub

    Private Sub BtnNuevo_Click(sender As Object, e As EventArgs) Handles BtnNuevo.Click
        ' On this path id_inventarios is 0. AbrirSeñalado instead sets it to the first selected id
        ' before the same AbrirFicha call.
        id_inventarios = 0
        AbrirFicha()
    End Sub

    Private Sub BtnAbrir_Click(sender As Object, e As EventArgs) Handles BtnAbrir.Click
        AbrirSeñalado()
    End Sub

    Private Sub DataGridView1_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) _
            Handles DataGridView1.CellDoubleClick
        AbrirSeñalado()
    End Sub

    Private Sub AbrirSeñalado()
        ' A double-click also reaches this method, so the permission is checked here as well as by
        ' hiding the buttons.
        If Not Sesion.PuedeAbrir("altainventario") Then Exit Sub
        Dim ids = IdsSeñalados()
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Señala un artículo de la lista.", "Inventario",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        id_inventarios = ids(0)
        AbrirFicha()
    End Sub

    Private Sub AbrirFicha()
        ' cerrar is 1 only while the modal ficha is open. The list is reloaded afterwards so that
        ' changes made in the ficha appear.
        cerrar = 1
        Using ficha As New altainventario
            ficha.ShowDialog(Me)
        End Using
        cerrar = 0
        Cargar()
    End Sub

#End Region

#Region "Mover las piezas señaladas"

    Private Sub BtnMover_Click(sender As Object, e As EventArgs) Handles BtnMover.Click
        Dim ids = IdsSeñalados()
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Señala en la lista las piezas que se mueven.", "Inventario",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' ComboDestino holds only locations, so Nothing here means no destination was chosen.
        Dim destino = TryCast(ComboDestino.SelectedItem, UbicacionInventario)
        If destino Is Nothing Then
            MessageBox.Show(Me, "Elige a qué lugar se mueven.", "Inventario",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Try
            ' A count of zero is reported as pieces that were already there. The list is reloaded
            ' in either case.
            Dim movidas = Inventario.Mover(ids, destino.Id, "")
            If movidas = 0 Then
                MessageBox.Show(Me, "Esas piezas ya estaban ahí.", "Inventario",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron mover: " & ex.Message, "Inventario",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Etiquetas"

    ' Una botonera con su "imprimir ..." por tamaño que haya, en el renglón
    ' de abajo; se arma de nuevo al cambiar los tamaños.
    Private Sub ArmarBotonesDeEtiqueta()
        ' The old buttons are removed first so that each size gets exactly one button after a
        ' rebuild.
        PanelEtiquetas.Controls.Clear()
        Dim tamaños = TipoEtiqueta.Todos()
        For Each tamaño In tamaños
            Dim boton As New Button With {
                .FlatStyle = FlatStyle.Flat,
                .Height = 34,
                .Margin = New Padding(0, 0, 8, 0),
                .Tag = tamaño,
                .Text = If(tamaños.Count = 1, "Imprimir etiqueta", "Imprimir " & tamaño.Nombre)}
            ' The width fits the measured text plus 28 px of padding.
            boton.Width = TextRenderer.MeasureText(boton.Text, boton.Font).Width + 28
            AddHandler boton.Click, AddressOf ImprimirCon
            PanelEtiquetas.Controls.Add(boton)
        Next
    End Sub

    Private Sub ImprimirCon(sender As Object, e As EventArgs)
        ' The size comes from the Tag that ArmarBotonesDeEtiqueta stored on each button.
        Dim tamaño = TryCast(DirectCast(sender, Button).Tag, TipoEtiqueta)
        Dim ids = IdsSeñalados()
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Señala en la lista las piezas cuya etiqueta se imprime.", "Inventario",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The printer check comes after the selection check, so there is no printer prompt when
        ' nothing is selected, and before the confirmation question.
        If Not EtiquetaInventario.AsegurarImpresora(Me) Then Exit Sub

        ' Confirmation is asked only when more than one label will be printed.
        If ids.Count > 1 AndAlso
           MessageBox.Show(Me, $"Se van a imprimir {ids.Count} etiquetas. ¿Continuar?", "Inventario",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If

        Try
            For Each id In ids
                ' Each piece is read again by id, so the label uses the view's current codigo,
                ' descripcion and ubicacion rather than the grid cells.
                Dim pieza = Datos.Consultar("SELECT codigo, descripcion, ubicacion FROM vista_inventario WHERE id = @id",
                                            Datos.Parametros("@id", id))
                ' A piece that is no longer found is skipped, but MarcarEtiquetaImpresa still
                ' receives the full list of ids.
                If pieza.Rows.Count = 0 Then Continue For
                EtiquetaInventario.Imprimir(EtiquetaInventario.Zpl(
                    Convert.ToString(pieza.Rows(0)("codigo")),
                    Convert.ToString(pieza.Rows(0)("descripcion")),
                    Convert.ToString(pieza.Rows(0)("ubicacion")), tamaño))
            Next
            ' Marking happens only after the whole loop. An exception during any print skips
            ' marking for every piece, including those already printed.
            Inventario.MarcarEtiquetaImpresa(ids)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo imprimir: " & ex.Message, "Etiquetas",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnTamanos_Click(sender As Object, e As EventArgs) Handles BtnTamanos.Click
        Using catalogo As New tamanosEtiqueta
            catalogo.ShowDialog(Me)
        End Using
        ' The buttons are rebuilt whenever the sizes catalogue closes, whatever its dialog result.
        ArmarBotonesDeEtiqueta()
    End Sub

    Private Sub BtnLugares_Click(sender As Object, e As EventArgs) Handles BtnLugares.Click
        Using catalogo As New ubicacionesInventario
            catalogo.ShowDialog(Me)
        End Using
        ' After the locations catalogue closes, both combos and the table are reloaded so that the
        ' location lists and the view's ubicacion text are read again.
        LlenarCombos()
        Cargar()
    End Sub

#End Region

End Class
