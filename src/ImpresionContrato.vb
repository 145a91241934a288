' Prints a subscriber contract from a PrintDocument, showing it first in a preview. The
' constructor reads everything up front: company details, logo, the current template text and one
' client row joined with community and plan. It fills the template's markers once. Each PrintPage
' call goes to Dibujar, which draws the letterhead on every page. The cover goes on the first
' page, and the filled clauses follow across as many pages as they need, tracked through
' `restante`. A BeginPrint handler resets that state so every run starts again from the cover. The
' caller must dispose the instance to release the fonts, logo and document.
Imports System.Drawing.Printing
Imports System.Globalization

''' <summary>
''' Arma el documento impreso del contrato: el membrete de la empresa, la
''' carátula con todos los datos capturados y, después, las cláusulas de la
''' plantilla vigente. Las cláusulas van tal cual están en el texto, con los
''' datos llenos donde les tocan.
'''
''' No define precio ni vigencia; recibe el <see cref="Contrato"/> ya capturado
''' y lo imprime. Se instancia y se muestra con <see cref="MostrarVistaPrevia"/>,
''' que dibuja las páginas con <see cref="Dibujar"/>.
''' </summary>
Public Class ImpresionContrato
    Implements IDisposable

    ''' <summary>
    ''' Its BeginPrint and PrintPage events are wired in the constructor, and the preview dialog
    ''' drives it.
    ''' </summary>
    Private ReadOnly documento As New PrintDocument
    Private empresa As FichaEmpresa
    Private logo As Image
    ''' <summary>
    ''' Stays Nothing when no client matches the id; Texto and Numero then yield "" and 0, so every
    ''' client field prints blank.
    ''' </summary>
    Private cliente As DataRow
    Private ReadOnly contrato As Contrato
    ''' <summary>
    ''' The template after markers are filled; kept intact so BeginPrint can restore `restante` from
    ''' it.
    ''' </summary>
    Private clausulas As String = ""
    ''' <summary>
    ''' The clause text not yet printed; each page after the cover cuts off what it drew.
    ''' </summary>
    Private restante As String = ""
    ''' <summary>
    ''' False until the cover has been drawn; Dibujar uses it to tell the first page from the rest.
    ''' </summary>
    Private caratulaImpresa As Boolean = False

    ''' <summary>
    ''' These fonts belong to the instance and are released in Dispose.
    ''' </summary>
    Private ReadOnly tituloFuente As New Font("Arial", 13, FontStyle.Bold)
    Private ReadOnly membreteFuente As New Font("Arial", 8)
    Private ReadOnly etiquetaFuente As New Font("Arial", 8, FontStyle.Bold)
    Private ReadOnly datoFuente As New Font("Arial", 9)
    Private ReadOnly textoFuente As New Font("Arial", 8)

    ''' <param name="terminos">Los parámetros de la captura que se está imprimiendo.</param>
    Public Sub New(clienteId As Integer, terminos As Contrato)
        contrato = terminos
        ' The connection lives only for the constructor; drawing pages never queries the database.
        Using conn = Datos.AbrirConexion()
            empresa = DatosEmpresa.Obtener(conn)
            logo = DatosEmpresa.LogoComoImagen(empresa)
            ' When there is no current template, Convert.ToString yields "". LlenarMarcadores then
            ' returns "", and the cover shows the missing-clauses warning.
            clausulas = TextoVigente(conn)
            ' The aliases comunidad, plan, bajada and subida are the names Texto looks up. The
            ' LEFT JOINs with COALESCE keep the client row even without a community or plan,
            ' giving '' for those fields.
            Dim t As DataTable = Datos.Consultar(conn, "SELECT c.*, COALESCE(com.descripcion,'') AS comunidad, COALESCE(p.nombre,'') AS plan,
                        COALESCE(p.velocidad_bajada,'') AS bajada, COALESCE(p.velocidad_subida,'') AS subida
                   FROM cliente c
                   LEFT JOIN comunidad com ON com.id = c.id_comunidad
                   LEFT JOIN plan_servicio p ON p.id = c.plan_id
                  WHERE c.id = @id", Datos.Parametros("@id", clienteId))
            ' Only the first row is used; with none, `cliente` stays Nothing.
            If t.Rows.Count > 0 Then cliente = t.Rows(0)
        End Using

        ' Markers are replaced a single time here rather than on each page.
        clausulas = LlenarMarcadores(clausulas)
        restante = clausulas
        ' Cada corrida del documento (la vista previa y luego su botón Imprimir) empieza por la
        ' carátula y con todas las cláusulas.
        AddHandler documento.BeginPrint, Sub()
                                             caratulaImpresa = False
                                             restante = clausulas
                                         End Sub
        ' Called once per page for as long as the previous call set HasMorePages.
        AddHandler documento.PrintPage, AddressOf Dibujar
    End Sub

    ''' <summary>
    ''' Llena los marcadores con los datos del cliente, del contrato y de la
    ''' empresa. Los datos vacíos llevan <c>"________________"</c>; los
    ''' marcadores que no se conocen se quedan tal cual.
    ''' </summary>
    Private Function LlenarMarcadores(plantilla As String) As String
        ' A missing or whitespace-only template becomes "", so printing stops after the cover.
        If plantilla Is Nothing OrElse plantilla.Trim() = "" Then Return ""

        Dim enBlanco As String = "________________"
        ' Trims the value, and turns an all-blank value into the underscore line; "  Ana " becomes
        ' "Ana".
        Dim oEnBlanco As Func(Of String, String) = Function(valor) If(valor.Trim() = "", enBlanco, valor.Trim())

        ' La fecha del contrato es la de firma.
        Dim fecha As Date = contrato.FechaFirma
        ' Mes en texto, en la voz del cliente: "a 4 de julio".
        Dim meses() As String = CultureInfo.GetCultureInfo("es-MX").DateTimeFormat.MonthNames
        ' With bajada "10 Mbps" and no subida this gives "10 Mbps de bajada /  de subida"; only
        ' when both are empty does it become the blank line.
        Dim vel As String = $"{Texto("bajada")} de bajada / {Texto("subida")} de subida"
        If Texto("bajada") = "" AndAlso Texto("subida") = "" Then vel = enBlanco

        ' La tarifa capturada en el contrato manda; si no hay, la mensualidad del cliente.
        Dim precio As Decimal = If(contrato.Tarifa > 0, contrato.Tarifa, Numero("cantidad"))

        ' Keys are the literal braced markers; String.Replace matches them case-sensitively, so
        ' "{cliente}" would stay untouched.
        Dim valores As New Dictionary(Of String, String) From {
            {"{CLIENTE}", oEnBlanco(Texto("nombre"))},
            {"{DOMICILIO}", oEnBlanco(Texto("direccion"))},
            {"{COMUNIDAD}", oEnBlanco(Texto("comunidad"))},
            {"{PLAN}", oEnBlanco(Texto("plan"))},
            {"{VELOCIDAD}", vel}
        }
        ' C2 formats in the current culture's currency style; unlike the cover, a zero price here
        ' becomes the blank line.
        valores.Add("{MENSUALIDAD}", If(precio > 0, $"{precio:C2} pesos", enBlanco))
        valores.Add("{INSTALACION}", If(contrato.CostoInstalacion > 0,
            $"{contrato.CostoInstalacion:C2} pesos", enBlanco))
        valores.Add("{EQUIPO}", oEnBlanco(contrato.ModalidadEquipo))
        ' The same billing-day setting the cover prints under "Fecha de pago".
        valores.Add("{DIA_PAGO}", MikrotikConfiguracion.DiaCargo.ToString())
        valores.Add("{FOLIO}", oEnBlanco(contrato.FolioCrt))
        ' For the 4th day of month 7, {FECHA_FIRMA} starts "04/07/", {DIA} is "4" and {MES} is
        ' "julio".
        valores.Add("{FECHA_FIRMA}", fecha.ToString("dd/MM/yyyy"))
        valores.Add("{DIA}", fecha.Day.ToString())
        ' MonthNames is zero-based, so Month − 1 maps months 1–12 to indexes 0–11.
        valores.Add("{MES}", meses(fecha.Month - 1))
        valores.Add("{ANIO}", fecha.Year.ToString())
        valores.Add("{EMPRESA}", oEnBlanco(empresa.Nombre))
        valores.Add("{PROPIETARIO}", oEnBlanco(empresa.Propietario))
        valores.Add("{RFC_EMPRESA}", oEnBlanco(empresa.Rfc))
        valores.Add("{TELEFONO_EMPRESA}", oEnBlanco(empresa.Telefono))
        valores.Add("{CORREO_EMPRESA}", oEnBlanco(empresa.Correo))

        ' Each marker is replaced everywhere it appears in the template.
        For Each v In valores
            plantilla = plantilla.Replace(v.Key, v.Value)
        Next
        Return plantilla
    End Function

    ''' <summary>
    ''' The preview renders the document, and its print button runs the document again. That second
    ''' run is why BeginPrint must reset the page state. Disposing the dialog leaves `documento`
    ''' usable.
    ''' </summary>
    Public Sub MostrarVistaPrevia(duenio As IWin32Window)
        Using previa As New PrintPreviewDialog
            previa.Document = documento
            previa.WindowState = FormWindowState.Maximized
            previa.ShowDialog(duenio)
        End Using
    End Sub

    Private Sub Dibujar(remitente As Object, e As PrintPageEventArgs)
        Dim ejeX As Single = e.MarginBounds.Left
        Dim ancho As Single = e.MarginBounds.Width
        Dim cursorY As Single = e.MarginBounds.Top

        ' The letterhead repeats on every page, and the cursor continues below it.
        cursorY = DibujarMembrete(e.Graphics, ejeX, cursorY, ancho)

        ' Primera página: la carátula. Las siguientes: solo el contrato.
        If Not caratulaImpresa Then
            ' The cover is laid out at fixed offsets and is not split across pages.
            DibujarCaratula(e.Graphics, ejeX, cursorY, ancho)
            caratulaImpresa = True
            ' With no clauses, the job ends after this single page.
            e.HasMorePages = restante.Trim() <> ""
            Return
        End If

        ' The space offered runs from below the letterhead to the bottom margin; whatever does not
        ' fit carries over to the next page.
        restante = DibujarTexto(e.Graphics, restante, ejeX, cursorY, ancho,
                                e.MarginBounds.Bottom - cursorY)
        e.HasMorePages = restante.Trim() <> ""
    End Sub

    ''' <returns>El cursor debajo del membrete.</returns>
    Private Function DibujarMembrete(g As Graphics, x As Single, y As Single, ancho As Single) As Single
        Dim inicioY As Single = y
        Dim textoX As Single, altura As Single, escala As Single

        If logo IsNot Nothing Then
            altura = 46
            ' Keeps the logo's aspect ratio at a height of 46; a 200×100 logo draws at 92×46. The
            ' zero-height check avoids dividing by zero.
            escala = If(logo.Height = 0, 1, CSng(logo.Width) / CSng(logo.Height))
            g.DrawImage(logo, x, y, altura * escala, altura)
        End If

        ' The text column always starts 130 units right of the margin, whether or not a logo was
        ' drawn.
        textoX = x + 130
        ' Empty pieces make empty lines, which the loop skips. Join followed by Trim drops a
        ' leading or trailing separator, so an empty Poblacion with postal code 12345 gives "C.P.
        ' 12345".
        Dim lineas As String() = {
            empresa.Nombre,
            empresa.Propietario,
            If(empresa.Rfc = "", "", "RFC: " & empresa.Rfc),
            empresa.Domicilio,
            String.Join("  ", {empresa.Poblacion,
                              If(empresa.CodigoPostal = "", "", "C.P. " & empresa.CodigoPostal)}).Trim(),
            String.Join("   ", {If(empresa.Telefono = "", "", "Tel: " & empresa.Telefono),
                                empresa.Correo, empresa.SitioWeb}).Trim()}

        For Each linea In lineas
            If linea.Trim() = "" Then Continue For
            g.DrawString(linea, membreteFuente, Brushes.Black, textoX, y)
            y += membreteFuente.GetHeight(g) + 1
        Next

        ' The header is at least 50 units tall, enough for the 46-unit logo, plus 6 of padding
        ' above the rule.
        y = Math.Max(y, inicioY + 50) + 6
        g.DrawLine(Pens.Black, x, y, x + ancho, y)
        Return y + 10
    End Function

    Private Sub DibujarCaratula(g As Graphics, x As Single, y As Single, ancho As Single)
        g.DrawString("CONTRATO DE SERVICIO DE INTERNET FIJO",
                     tituloFuente, Brushes.Black, x, y)
        y += tituloFuente.GetHeight(g) + 10

        y = Seccion(g, "SUSCRIPTOR", x, y, ancho)
        y = Dato(g, "Tipo de persona:", Texto("tipo_persona"), x, y)
        y = Dato(g, "Nombre / razón social:", Texto("nombre"), x, y)
        y = Dato(g, "Representante legal:", Texto("representante_legal"), x, y)
        y = Dato(g, "Domicilio:", Texto("direccion"), x, y)
        y = Dato(g, "Comunidad:", Texto("comunidad"), x, y)
        ' When both numbers are empty, the trim leaves "", and Dato prints the underscore line.
        y = Dato(g, "Teléfono fijo / móvil:",
                 (Texto("telefono") & "   " & Texto("celular")).Trim(), x, y)
        y = Dato(g, "Correo:", Texto("email"), x, y)
        y = Dato(g, "RFC:", Texto("rfc"), x, y)
        y += 6

        y = Seccion(g, "SERVICIO DE INTERNET FIJO", x, y, ancho)
        y = Dato(g, "Paquete / oferta:", Texto("plan"), x, y)
        y = Dato(g, "Velocidad:", $"{Texto("bajada")} de bajada / {Texto("subida")} de subida", x, y)
        ' This uses the contract tariff, or the client's cantidad column when there is none. Because
        ' the string always has content, a zero prints as $0.00, not as the blank line.
        y = Dato(g, "Total mensualidad:", $"{If(contrato.Tarifa > 0, contrato.Tarifa, Numero("cantidad")):C2} M.N.", x, y)
        y = Dato(g, "Folio CRT:", contrato.FolioCrt, x, y)
        y = Dato(g, "Fecha de firma:", contrato.FechaFirma.ToString("dd/MM/yyyy"), x, y)
        y = Dato(g, "Fecha de pago:", $"Día {MikrotikConfiguracion.DiaCargo} de cada mes", x, y)
        y = Dato(g, "Modalidad de pago:", contrato.MetodoPago, x, y)
        y += 6

        y = Seccion(g, "VIGENCIA Y PENALIDAD", x, y, ancho)
        ' A term of zero or less means open-ended; 12 prints "PLAZO FORZOSO 12 MESES" and adds the
        ' penalty row.
        y = Dato(g, "Vigencia:",
                 If(contrato.PlazoForzosoMeses <= 0, "INDEFINIDO — sin penalidad",
                    $"PLAZO FORZOSO {contrato.PlazoForzosoMeses} MESES"), x, y)
        If contrato.PlazoForzosoMeses > 0 Then
            y = Dato(g, "Penalidad:",
                     "20% del monto total de los meses pendientes por cubrir del plazo forzoso.", x, y)
        End If
        y = Dato(g, "Tarifa por reconexión:",
                 If(contrato.AplicaReconexion, $"SÍ — {contrato.TarifaReconexion:C2} M.N.", "NO"), x, y)
        y += 6

        y = Seccion(g, "EQUIPO Y INSTALACIÓN", x, y, ancho)
        y = Dato(g, "Equipo entregado en:", contrato.ModalidadEquipo, x, y)
        ' Exact comparison with the constant; any other modality, such as COMODATO, shows no
        ' equipment amount.
        If contrato.ModalidadEquipo = Contratos.ModalidadCompraventa Then
            y = Dato(g, "Importe del equipo:",
                     $"{contrato.MontoEquipo:C2} M.N. — pago único", x, y)
        End If
        y = Dato(g, "Costo de instalación:", $"{contrato.CostoInstalacion:C2} M.N.", x, y)
        y = Dato(g, "Domicilio de instalación:", Texto("direccion"), x, y)

        y += 4
        ' The 30-unit box holds about two lines of this font; y then moves past it by 34.
        g.DrawString("El proveedor se obliga a instalar y empezar a prestar el servicio en un " &
                     "plazo que no exceda de 10 días hábiles a partir de la firma de este contrato.",
                     textoFuente, Brushes.Black, New RectangleF(x, y, ancho, 30))
        y += 34

        ' Líneas de firma del suscriptor y del proveedor.
        Dim media As Single = ancho / 2
        y += 30
        ' The two signature lines split the width at the centre, leaving a 30-unit gap on each
        ' side of it and a 20-unit inset from the outer edges.
        g.DrawLine(Pens.Black, x + 20, y, x + media - 30, y)
        g.DrawLine(Pens.Black, x + media + 30, y, x + ancho - 20, y)
        y += 4
        g.DrawString("EL SUSCRIPTOR", etiquetaFuente, Brushes.Black, x + 20, y)
        g.DrawString("EL PROVEEDOR", etiquetaFuente, Brushes.Black, x + media + 30, y)
        y += etiquetaFuente.GetHeight(g) + 2
        g.DrawString(Texto("nombre"), textoFuente, Brushes.Black, x + 20, y)
        g.DrawString(empresa.Propietario, textoFuente, Brushes.Black, x + media + 30, y)

        ' Checked after marker filling, so a template that was only whitespace also triggers the
        ' warning.
        If clausulas.Trim() = "" Then
            y += 30
            g.DrawString("AVISO: no hay cláusulas capturadas en el sistema. " &
                         "Captúralas en la plantilla del contrato antes de usar este documento " &
                         "como contrato firmado.", etiquetaFuente, Brushes.Firebrick,
                         New RectangleF(x, y, ancho, 30))
        End If
    End Sub

    ''' <summary>
    ''' Draws a grey band 16 units high and returns 20 below its top, leaving a small gap before the
    ''' first row.
    ''' </summary>
    Private Function Seccion(g As Graphics, titulo As String, x As Single, y As Single, ancho As Single) As Single
        g.FillRectangle(Brushes.Gainsboro, x, y, ancho, 16)
        g.DrawString(titulo, etiquetaFuente, Brushes.Black, x + 3, y + 2)
        Return y + 20
    End Function

    Private Function Dato(g As Graphics, etiqueta As String, valor As String, x As Single, y As Single) As Single
        g.DrawString(etiqueta, etiquetaFuente, Brushes.Black, x + 4, y)
        ' Label and value share one row, with values aligned at 150 units; blank values print as
        ' underscores.
        g.DrawString(If(valor.Trim() = "", "________________________", valor),
                     datoFuente, Brushes.Black, x + 150, y)
        Return y + datoFuente.GetHeight(g) + 3
    End Function

    ''' <summary>Imprime cuanto quepa del texto y devuelve lo que sobró.</summary>
    Private Function DibujarTexto(g As Graphics, contenido As String, x As Single, y As Single,
                                  ancho As Single, alto As Single) As String
        If contenido.Trim() = "" Then Return ""
        ' LineLimit lays out only whole lines, so the character count measured matches what
        ' DrawString shows.
        Using formato As New StringFormat(StringFormatFlags.LineLimit)
        Dim chars As Integer, lines As Integer
        g.MeasureString(contenido, textoFuente, New SizeF(ancho, alto), formato, chars, lines)
        g.DrawString(contenido, textoFuente, Brushes.Black, New RectangleF(x, y, ancho, alto), formato)
        ' If 5000 characters remain and 1800 fit, the text from index 1800 onward goes to the next
        ' page.
        Return If(chars >= contenido.Length, "", contenido.Substring(chars))
        End Using
    End Function

    Private Function Texto(columna As String) As String
        ' Returns "" for a missing row, an unknown column or a database null; otherwise the value
        ' is trimmed.
        If cliente Is Nothing OrElse Not cliente.Table.Columns.Contains(columna) OrElse cliente.IsNull(columna) Then Return ""
        Return Convert.ToString(cliente(columna)).Trim()
    End Function

    Private Function Numero(columna As String) As Decimal
        ' Same guards as Texto, with 0 in place of "".
        If cliente Is Nothing OrElse Not cliente.Table.Columns.Contains(columna) OrElse cliente.IsNull(columna) Then Return 0
        Return Convert.ToDecimal(cliente(columna))
    End Function

    ''' <summary>
    ''' Frees the GDI resources this instance created; the DataRow and strings need no release.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        documento.Dispose()
        tituloFuente.Dispose()
        membreteFuente.Dispose()
        etiquetaFuente.Dispose()
        datoFuente.Dispose()
        textoFuente.Dispose()
        If logo IsNot Nothing Then logo.Dispose()
    End Sub

End Class
