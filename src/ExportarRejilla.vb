' Exports a DataGridView either to a CSV file or to a printed table, and also prints hand-built
' lists of lines with an optional amount on the right. Columnas and Renglones choose what is
' exported: visible columns in display order and visible rows without the new-row placeholder. The
' CSV and print paths both use them. Each print routine builds a PrintDocument whose PrintPage
' handler draws from a captured counter that is reset on BeginPrint, then passes it to Mostrar for
' preview or printing. In CSV, every cell goes through Valor, and text goes through Celda for
' quoting.
Imports System.Drawing.Printing
Imports System.Text
Imports System.Globalization
Imports System.IO

Public Module ExportarRejilla

    ' ==================================================================
    '  EXCEL (CSV) — una rejilla; respeta columnas visibles y filtros.
    '  Las columnas ocultas no van; los filtros sí van (fila de metadato).
    '  El número va "puro" (0.##) para que Excel lo sume como número.
    ' ==================================================================
    Private ReadOnly Invariante As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' Ordering by DisplayIndex follows any column reordering the user made. The collection order
    ''' would not. The same list drives both the header and every row, so cell positions stay
    ''' aligned.
    ''' </summary>
    Private Function Columnas(rejilla As DataGridView) As List(Of DataGridViewColumn)
        Return rejilla.Columns.Cast(Of DataGridViewColumn)() _
            .Where(Function(c) c.Visible) _
            .OrderBy(Function(c) c.DisplayIndex) _
            .ToList()
    End Function

    ''' <summary>
    ''' Rows hidden by a filter are skipped, and so is the new-row placeholder at the end of an
    ''' editable grid.
    ''' </summary>
    Private Function Renglones(rejilla As DataGridView) As IEnumerable(Of DataGridViewRow)
        Return rejilla.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Visible AndAlso Not r.IsNewRow)
    End Function

    Public Sub ACsv(duenio As IWin32Window, rejilla As DataGridView, titulo As String, filtro As String)
        If rejilla Is Nothing OrElse rejilla.Columns.Count = 0 Then Return
        ' Splitting on invalid file-name characters and joining with "_" replaces each one with an
        ' underscore. For example, a title "A/B" yields "A_B" followed by the timestamp.
        Dim nombre As String = String.Join("_", (titulo & " " & Date.Now.ToString("yyyy-MM-dd HHmm")).Split(Path.GetInvalidFileNameChars()))
        Using sfd As New SaveFileDialog With {.Filter = "Excel (CSV)|*.csv", .FileName = nombre & ".csv"}
            ' If the dialog is cancelled, the method returns before any text is built.
            If sfd.ShowDialog(duenio) <> DialogResult.OK Then Return
            Dim cols = Columnas(rejilla)
            Dim b As New StringBuilder()
            ' The title and optional filter each become a single quoted cell above the header.
            ' Data therefore starts on the third or fourth line.
            b.AppendLine(Celda(titulo))
            If Not String.IsNullOrWhiteSpace(filtro) Then b.AppendLine(Celda(filtro))   ' Filtros del reporte
            b.AppendLine(String.Join(",", cols.Select(Function(c) Celda(c.HeaderText))))   ' Encabezado
            For Each r In Renglones(rejilla)
                ' The cell is looked up by the column's collection Index, not its display
                ' position. The raw Value is used rather than FormattedValue, so Valor controls
                ' the format.
                b.AppendLine(String.Join(",", cols.Select(Function(c) Valor(r.Cells(c.Index).Value))))
            Next
            ' BOM UTF-8 para que Excel acentúe bien
            File.WriteAllText(sfd.FileName, b.ToString(), New UTF8Encoding(True))
            ' The file is already written at this point. Any failure to open it through its shell
            ' association is swallowed.
            Try
                Process.Start(New ProcessStartInfo(sfd.FileName) With {.UseShellExecute = True})
            Catch
            End Try
        End Using
    End Sub

    ' Número sin formato de miles/ coma decimal del usuario: punto fijo (Excel suma);
    ' lo demás va como texto entre comillas.
    Private Function Valor(v As Object) As String
        ' Missing values become an empty, unquoted field.
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        ' Dates use a fixed invariant pattern, whatever the user's regional settings.
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm", Invariante)
        If TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single OrElse
           TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short Then
            ' Numbers get no grouping, a point as separator and at most two decimals, and are left
            ' unquoted. For example, 1234.567 becomes 1234.57 and 5 stays 5.
            Return Convert.ToDecimal(v).ToString("0.##", Invariante)
        End If
        ' Booleans are written as 1 or 0 rather than as localized words.
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        ' Any other type is converted to its string form and quoted as text.
        Return Celda(Convert.ToString(v))
    End Function

    ''' <summary>
    ''' A null input gives an empty quoted cell. Line breaks become spaces so each record stays on
    ''' one CSV line.
    ''' </summary>
    Private Function Celda(t As String) As String
        Dim s As String = (If(t, "")).Replace(vbCr, " ").Replace(vbLf, " ")
        ' Inner quotes are doubled, so He said "hi" is written as "He said ""hi""".
        Return """" & s.Replace("""", """""") & """"
    End Function

    ' ==================================================================
    '  IMPRIMIR — una rejilla como tabla; apaisado si hay más de cinco
    '  columnas, y los anchos se reparten según los de la rejilla.
    '  Los filtros van como renglón de metadato arriba de la tabla, igual
    '  que en Excel; las columnas ocultas no se imprimen.
    ' ==================================================================
    Public Sub Imprimir(duenio As IWin32Window, rejilla As DataGridView, titulo As String, filtro As String)
        If rejilla Is Nothing OrElse rejilla.Columns.Count = 0 Then Return
        Dim cols = Columnas(rejilla)
        ' The rows are taken once as their displayed strings, so the printout matches what the
        ' grid shows. The print handler never reads the grid again.
        Dim datos As List(Of String()) = Renglones(rejilla).Select(
            Function(r) cols.Select(Function(c) Convert.ToString(r.Cells(c.Index).FormattedValue)).ToArray()).ToList()
        Dim encabezado() As String = cols.Select(Function(c) c.HeaderText).ToArray()
        ' Column widths act as weights, with a floor of 30 so very narrow columns still get space.
        Dim pesos() As Single = cols.Select(Function(c) CSng(Math.Max(c.Width, 30))).ToArray()
        ' Only columns whose default style is exactly MiddleRight are printed right-aligned.
        Dim derecha() As Boolean = cols.Select(Function(c) c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight).ToArray()

        ' Despite its name, this holds the index of the next data row to print. Its value persists
        ' across PrintPage calls.
        Dim pagina As Integer = 0

        Using pd As New PrintDocument()
            pd.DocumentName = titulo
            pd.DefaultPageSettings.Landscape = cols.Count > 5
            ' Resetting on BeginPrint lets a second pass, such as printing from the preview, start
            ' again at the first row.
            AddHandler pd.BeginPrint, Sub(sender, ev) pagina = 0
            AddHandler pd.PrintPage, Sub(sender, ev)
                                         ' Fonts are created and disposed on every page.
                                         Using fNorm = New Font("Arial", 8), fEnc = New Font("Arial", 8, FontStyle.Bold), fTitulo = New Font("Arial", 12, FontStyle.Bold)
                                             Dim area As Rectangle = ev.MarginBounds
                                             Dim y As Single = area.Top
                                             ' The title and filter are repeated at the top of
                                             ' each page.
                                             ev.Graphics.DrawString(titulo, fTitulo, Brushes.Black, area.Left, y)
                                             y += fTitulo.GetHeight(ev.Graphics) + 2
                                             If Not String.IsNullOrWhiteSpace(filtro) Then
                                                 ev.Graphics.DrawString(filtro, fNorm, Brushes.Black, area.Left, y)
                                                 y += fNorm.GetHeight(ev.Graphics) + 6
                                             End If

                                             Dim pesoTot As Single = pesos.Sum()
                                             ' Weights are scaled to the printable width. For
                                             ' example, weights 100, 50 and 50 on a width of 800
                                             ' give 400, 200 and 200.
                                             Dim anchos() As Single = pesos.Select(Function(p) p / pesoTot * area.Width).ToArray()
                                             Dim altoFila As Single = fNorm.GetHeight(ev.Graphics) + 2

                                             Dim dibujaFila As Action(Of String(), Font) =
                                                 Sub(textos, f)
                                                     Dim x As Single = area.Left
                                                     For i = 0 To textos.Length - 1
                                                         ' The box is 4 units narrower than its column to
                                                         ' leave a gap. The lambda reads and advances the
                                                         ' outer y.
                                                         Dim caja As New RectangleF(x, y, anchos(i) - 4, altoFila)
                                                         Using fmt As New StringFormat() With {.Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap, .Alignment = If(derecha(i), StringAlignment.Far, StringAlignment.Near)}
                                                             ev.Graphics.DrawString(textos(i), f, Brushes.Black, caja, fmt)
                                                         End Using
                                                         x += anchos(i)
                                                     Next
                                                     y += altoFila
                                                 End Sub

                                             ' The header row and its rule line are redrawn on
                                             ' every page.
                                             dibujaFila(encabezado, fEnc)
                                             ev.Graphics.DrawLine(Pens.Black, area.Left, y, area.Right, y)
                                             y += 2

                                             ' Rows are drawn only while a whole row still fits
                                             ' above the bottom margin.
                                             While pagina < datos.Count AndAlso y + altoFila < area.Bottom
                                                 dibujaFila(datos(pagina), fNorm)
                                                 pagina += 1
                                             End While
                                             ' Another page is requested while any snapshot rows
                                             ' remain.
                                             ev.HasMorePages = (pagina < datos.Count)
                                         End Using
                                     End Sub
            ' Grid printing always opens the preview first.
            Mostrar(duenio, pd, True)
        End Using
    End Sub

    ' ==================================================================
    '  IMPRIMIR LÍNEAS — para reportes hechos a mano:
    '  una lista de renglones, negrita opcional y un importe a la derecha.
    '  vistaPrevia = True muestra la vista previa en vez de mandarlo al papel.
    ' ==================================================================
    Public Sub ImprimirLineas(duenio As IWin32Window, titulo As String, subtitulo As String,
                              lineas As List(Of (Texto As String, Importe As String, Negrita As Boolean)),
                              vistaPrevia As Boolean)
        ' Index of the next line to print. It carries over from page to page.
        Dim pagina As Integer = 0
        Using pd As New PrintDocument()
            pd.DocumentName = titulo
            AddHandler pd.BeginPrint, Sub(sender, ev) pagina = 0
            AddHandler pd.PrintPage, Sub(sender, ev)
                                         Using fNorm = New Font("Arial", 9), fBold = New Font("Arial", 9, FontStyle.Bold), fTitulo = New Font("Arial", 14, FontStyle.Bold)
                                             Dim area As Rectangle = ev.MarginBounds
                                             Dim y As Single = area.Top
                                             ev.Graphics.DrawString(titulo, fTitulo, Brushes.Black, area.Left, y)
                                             y += fTitulo.GetHeight(ev.Graphics) + 2
                                             ' The subtitle is drawn even when it is empty, so its
                                             ' space is always reserved.
                                             ev.Graphics.DrawString(subtitulo, fNorm, Brushes.Black, area.Left, y)
                                             y += fNorm.GetHeight(ev.Graphics) + 10
                                             Dim altoLinea As Single = fNorm.GetHeight(ev.Graphics) + 3
                                             ' Amounts are right-aligned in a 110-unit strip at
                                             ' the right margin. The text rectangle stops short of
                                             ' that strip so the two never overlap.
                                             Using fmtImporte As New StringFormat() With {.Alignment = StringAlignment.Far}
                                                 ' A line is drawn only if its full height fits above
                                                 ' the bottom margin. Otherwise it moves to the next
                                                 ' page.
                                                 While pagina < lineas.Count AndAlso y + altoLinea < area.Bottom
                                                     Dim ln = lineas(pagina)
                                                     Dim fuente As Font = If(ln.Negrita, fBold, fNorm)
                                                     ev.Graphics.DrawString(ln.Texto, fuente, Brushes.Black, New RectangleF(area.Left, y, area.Width - 110, altoLinea))
                                                     ' In VB, Nothing compares equal to "", so both a
                                                     ' null and an empty amount are skipped.
                                                     If ln.Importe <> "" Then
                                                         ev.Graphics.DrawString(ln.Importe, fuente, Brushes.Black, New RectangleF(area.Right - 110, y, 110, altoLinea), fmtImporte)
                                                     End If
                                                     y += altoLinea
                                                     pagina += 1
                                                 End While
                                             End Using
                                             ' More pages are requested while any lines remain.
                                             ev.HasMorePages = (pagina < lineas.Count)
                                         End Using
                                     End Sub
            Mostrar(duenio, pd, vistaPrevia)
        End Using
    End Sub

    Private Sub Mostrar(duenio As IWin32Window, doc As PrintDocument, vistaPrevia As Boolean)
        If vistaPrevia Then
            ' The preview is modal. The document is still alive here and is disposed by the
            ' caller's Using after this returns.
            Using ppd As New PrintPreviewDialog() With {.Document = doc, .Width = 900, .Height = 900, .UseAntiAlias = True}
                ppd.ShowDialog(duenio)
            End Using
        Else
            Using pdii As New PrintDialog() With {.Document = doc, .UseEXDialog = True}
                ' Printing happens only when the user confirms the print dialog.
                If pdii.ShowDialog(duenio) = DialogResult.OK Then doc.Print()
            End Using
        End If
    End Sub

End Module
