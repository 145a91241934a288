' Draws a bar chart of one client's traffic or one target's availability over the last 24 hours, 7
' days or 30 days, with one bar per hour or day, and builds a one-line summary of the same
' figures. Each public Mostrar method goes through Preparar, which sets the mode and range, builds
' empty buckets with ArmarCubos and runs a fill routine. The fill routine queries the database and
' passes the rows to Volcar, which places them on buckets by start time. The Mostrar method then
' totals the buckets that hold data into Resumen and invalidates the panel. OnPaint draws from
' that same list and stores each bucket's rectangle, so OnMouseMove can show a tooltip for the bar
' under the pointer.
Imports System.Drawing.Drawing2D

Friend Class PanelHistorial
    Inherits Panel

#Region "Una barra = una hora o un día"
    ''' <summary>
    ''' One bucket of the chart. Volcar fills it only when its Inicio equals, to the second, the
    ''' cubo value a query row returns. The traffic fields and the availability fields share this
    ''' class; only the ones for the current mode are ever filled.
    ''' </summary>
    Private Class Cubo
        Public Inicio As Date                   ' inicio del intervalo que representa
        Public Etiqueta As String
        Public Bajada As Double                 ' consumo: bytes bajados en el intervalo
        Public Subida As Double
        Public Muestras As Integer              ' disponibilidad: mediciones en el intervalo
        Public Arriba As Integer                ' ...cuántas vieron restablecido el servicio
        Public Abajo As Integer
        ''' <summary>
        ''' Average ping for the interval; 0 is read everywhere as no ping measured.
        ''' </summary>
        Public Ping As Integer
        ''' <summary>
        ''' In traffic mode any matching row sets this; in availability mode only a row with
        ''' Muestras above zero does.
        ''' </summary>
        Public HayDato As Boolean               ' ¿hubo alguien midiendo en ese intervalo?
        ''' <summary>
        ''' Written while painting, so it stays empty until the first paint and the mouse handler
        ''' finds no bar before then.
        ''' </summary>
        Public Caja As Rectangle                ' dónde quedó dibujado, para el globo
    End Class

    Private Enum Modo
        Consumo
        Disponibilidad
    End Enum
#End Region

#Region "Datos y controles"
    ''' <summary>
    ''' Ordered oldest to newest. Preparar replaces the whole list on each request.
    ''' </summary>
    Private cubos As New List(Of Cubo)
    Private rango As RangoConsumo = RangoConsumo.Dia
    Private modoActual As Modo = Modo.Consumo
    Private titulo As String = ""
    Private aviso As String = "Señala un renglón de la lista para ver su historia."

    Private ReadOnly globo As New ToolTip()
    ''' <summary>
    ''' -1 means no bar. It is reset whenever the buckets are rebuilt so the next mouse move always
    ''' refreshes the tooltip.
    ''' </summary>
    Private cuboBajoElRaton As Integer = -1

    ' Resumen del último consumo, para quien quiera imprimirlo.
    Private _Resumen As String = ""
    ''' <summary>
    ''' Set by the Mostrar methods. Cleared by Limpiar and on a failed read. Equals the notice text
    ''' when the range has no readings.
    ''' </summary>
    Public Property Resumen As String
        Get
            Return _Resumen
        End Get
        Set(ByVal value As String)
            _Resumen = value
        End Set
    End Property

    ''' <summary>
    ''' Indexed by Date.DayOfWeek, which counts from Sunday as 0, so the order must start with
    ''' Sunday.
    ''' </summary>
    Private Shared ReadOnly DiasCortos As String() = {"dom", "lun", "mar", "mié", "jue", "vie", "sáb"}

    Public Sub New()
        DoubleBuffered = True
        ' The layout depends on the panel size, so a resize must repaint everything.
        ResizeRedraw = True
        BackColor = Color.White
        BorderStyle = BorderStyle.FixedSingle
    End Sub

    ' Vacía el panel y avisa por qué.
    Public Sub Limpiar(ByVal porQue As String)
        cubos.Clear()
        cuboBajoElRaton = -1
        titulo = ""
        aviso = porQue
        Resumen = ""
        ' An empty string removes the tooltip text from the panel.
        globo.SetToolTip(Me, "")
        Invalidate()
    End Sub
#End Region

#Region "Consumo de un cliente"
    Public Sub MostrarConsumo(ByVal clienteId As Integer, ByVal nombre As String, ByVal rangoPedido As RangoConsumo)
        ' A failed Preparar has already set the notice and redrawn, so there is nothing left to
        ' do.
        If Not Preparar(Modo.Consumo, nombre, rangoPedido, Sub() LlenarConsumo(clienteId)) Then Exit Sub

        ' Buckets without data are left out of the totals and the average. For example, 6 measured
        ' hours totalling 600 MB give 100 MB per hour, and AnotarSinMedir then adds "18 de 24
        ' horas sin medir".
        Dim conDato = cubos.Where(Function(c) c.HayDato).ToList()
        If conDato.Count = 0 Then
            SinLecturas("Sin lecturas de consumo para " & nombre & " en este rango.")
            Exit Sub
        End If

        Dim total = conDato.Sum(Function(c) c.Bajada)
        Dim subida = conDato.Sum(Function(c) c.Subida)
        ' The peak is chosen by download only. The ordering is stable, so on a tie the earliest
        ' bucket wins.
        Dim maximo = conDato.OrderByDescending(Function(c) c.Bajada).First()

        Resumen = $"{nombre} · {NombreRango(rango)} · bajó {Medida(total)} en total ({Medida(subida)} de subida) · {Medida(total / conDato.Count)} por {If(rango = RangoConsumo.Dia, "hora", "día")} · más alto {maximo.Etiqueta} con {Medida(maximo.Bajada)}"

        AnotarSinMedir(conDato.Count)
        Invalidate()
    End Sub
#End Region

#Region "Disponibilidad de un objetivo"
    Public Sub MostrarDisponibilidad(ByVal objetivoId As Integer, ByVal nombre As String, ByVal rangoPedido As RangoConsumo)
        If Not Preparar(Modo.Disponibilidad, nombre, rangoPedido, Sub() LlenarDisponibilidad(objetivoId)) Then Exit Sub

        Dim conDato = cubos.Where(Function(c) c.HayDato).ToList()
        If conDato.Count = 0 Then
            SinLecturas("Nadie ha medido " & nombre & " en este rango.")
            Exit Sub
        End If

        Dim muestras = conDato.Sum(Function(c) c.Muestras)
        Dim arriba = conDato.Sum(Function(c) c.Arriba)
        Dim abajo = conDato.Sum(Function(c) c.Abajo)
        ' Only buckets with a ping reading count toward the average, so intervals with no ping do
        ' not drag it toward zero.
        Dim conPing = conDato.Where(Function(c) c.Ping > 0).ToList()

        ' Cada caída dura como un intervalo; se calcula al volar, para no arrastrar
        ' la ventana de tiempo que hizo falta en el bloque.
        Dim minutosPorIntervalo = If(rango = RangoConsumo.Dia, 60.0, 1440.0)
        ' Downtime is estimated as the fraction of down samples times the interval length. For
        ' example, a day with 48 samples and 6 down gives 6/48 × 1440 = 180 min, which Duracion
        ' shows as "3 h 0 min".
        Dim caido = conDato.Sum(Function(c) If(c.Muestras = 0, 0.0, CDbl(c.Abajo) / c.Muestras * minutosPorIntervalo))

        Dim ping = If(conPing.Count > 0, $" · ping {conPing.Average(Function(c) c.Ping):N0} ms", "")
        ' The uptime percentage pools all samples across buckets (total arriba over total
        ' muestras) rather than averaging per-bucket percentages.
        Resumen = $"{nombre} · {NombreRango(rango)} · {If(muestras = 0, 0, 100.0 * arriba / muestras):N2} % en línea · {If(abajo = 0, "sin una sola caída", "caído " & Duracion(caido))}{ping}"

        AnotarSinMedir(conDato.Count)
        Invalidate()
    End Sub
#End Region

#Region "Preparación y llenado"
    ' Fija el rango y el modo, arma los cubos y los llena. Si algo falla, avisa.
    Private Function Preparar(ByVal m As Modo, ByVal nombre As String,
                              ByVal rangoPedido As RangoConsumo, ByVal llenar As Action) As Boolean
        ' These are set before the read, so even a failure leaves the title and mode of the new
        ' request.
        modoActual = m
        rango = rangoPedido
        titulo = nombre
        cuboBajoElRaton = -1
        globo.SetToolTip(Me, "")

        Try
            ' The fill routines read cubos(0).Inicio, so they must run after this assignment.
            cubos = ArmarCubos(rango)
            llenar()
            Return True

        Catch ex As Exception
            ' Emptying the list makes OnPaint show the error notice instead of leftover bars.
            cubos.Clear()
            aviso = "No se pudo leer la historia: " & ex.Message
            Resumen = ""
            Invalidate()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The buckets are kept, so the chart still draws every slot as an unmeasured stub. The notice
    ''' only appears on screen when the list is empty, so here the text mainly ends up in Resumen.
    ''' </summary>
    Private Sub SinLecturas(ByVal texto As String)
        aviso = texto
        Resumen = texto
        Invalidate()
    End Sub

    ' Cuando los cubos van más finos que el sensor, las barras vacías no son
    ' silencio: no había nadie midiendo ahí. Hay que saberlo de un vistazo.
    Private Sub AnotarSinMedir(ByVal conDato As Integer)
        ' The note is added only when some bucket lacks data. The missing count is the total
        ' buckets minus those with data.
        If conDato >= cubos.Count Then Exit Sub
        Resumen &= $" · {cubos.Count - conDato} de {cubos.Count} {If(rango = RangoConsumo.Dia, "horas", "días")} sin medir"
    End Sub

    ''' <summary>
    ''' Any range other than Dia and Mes is labelled as seven days, matching ArmarCubos, which
    ''' builds 7 buckets in that case.
    ''' </summary>
    Private Shared Function NombreRango(ByVal r As RangoConsumo) As String
        Select Case r
            Case RangoConsumo.Dia : Return "últimas 24 horas"
            Case RangoConsumo.Mes : Return "últimos 30 días"
            Case Else : Return "últimos 7 días"
        End Select
    End Function

    ' Arma los intervalos pasados, de la mañana a la noche, uno por cada hora o día.
    ' El último es el de ahora mismo.
    Private Function ArmarCubos(ByVal r As RangoConsumo) As List(Of Cubo)
        Dim lista As New List(Of Cubo)()
        Dim inicio As Date

        If r = RangoConsumo.Dia Then
            ' Truncates to the start of the current hour. Going back 23 hours gives 24 buckets,
            ' the last one being the current hour. At 14:37, for example, they run from 15:00
            ' yesterday to 14:00 today.
            Dim horaActual As New Date(Now.Year, Now.Month, Now.Day, Now.Hour, 0, 0)
            inicio = horaActual.AddHours(-23)

            For h As Integer = 0 To 23
                lista.Add(New Cubo() With {
                    .Inicio = inicio.AddHours(h),
                    .Etiqueta = inicio.AddHours(h).ToString("HH") & "h"
                })
            Next
        Else
            Dim dias As Integer = If(r = RangoConsumo.Mes, 30, 7)
            Dim hoy As Date = Now.Date
            ' Daily buckets start at midnight. Mes gives 30 buckets, from 29 days ago through
            ' today.
            inicio = hoy.AddDays(-(dias - 1))

            For i As Integer = 0 To dias - 1
                Dim d = inicio.AddDays(i)
                lista.Add(New Cubo() With {
                    .Inicio = d,
                    .Etiqueta = DiasCortos(d.DayOfWeek) & " " & d.Day.ToString()
                })
            Next
        End If

        Return lista
    End Function

    ''' <summary>
    ''' Traffic is stored as running byte counters, so each interval's amount is built from
    ''' differences between consecutive readings.
    ''' </summary>
    Private Sub LlenarConsumo(ByVal clienteId As Integer)
        Dim desde = cubos(0).Inicio
        ' Se agrupa como va la curva del Trafico: un corrimiento por el LAG cubre el
        ' borde del rango, así el primer renglón no cae en cero por una resta que no existe.
        Dim macro = If(rango = RangoConsumo.Dia, "DATE_ADD(DATE(t.fecha), INTERVAL HOUR(t.fecha) HOUR)", "DATE(t.fecha)")

        ' LAG takes the difference from the previous reading, over the client's rows starting two
        ' hours before desde, so the first reading inside the range has a predecessor. Rows before
        ' desde serve only as that baseline. GREATEST turns any drop in a counter into zero
        ' instead of a negative amount, and rows with no predecessor are dropped.
        Dim tabla = Datos.Consultar(
            "SELECT " & macro & " AS cubo, " &
            "       SUM(GREATEST(0, t.d_baja)) AS baja, SUM(GREATEST(0, t.d_sub)) AS sub_ " &
            "  FROM (SELECT fecha, " &
            "               bytes_baja - LAG(bytes_baja) OVER (ORDER BY fecha) AS d_baja, " &
            "               bytes_sub  - LAG(bytes_sub)  OVER (ORDER BY fecha) AS d_sub " &
            "          FROM monitoreo_consumo " &
            "         WHERE cliente_id = @id AND fecha >= @margen) t " &
            " WHERE t.fecha >= @desde AND t.d_baja IS NOT NULL " &
            " GROUP BY cubo ORDER BY cubo",
            Datos.Parametros("@id", clienteId, "@desde", desde, "@margen", desde.AddHours(-2)))

        Volcar(tabla, Sub(c, r)
                          c.Bajada = Numero(r("baja"))
                          c.Subida = Numero(r("sub_"))
                      End Sub)
    End Sub

    Private Sub LlenarDisponibilidad(ByVal objetivoId As Integer)
        Dim desde = cubos(0).Inicio
        ' La bitácora ya viene reventada: basta con leerla, filtrada al rango.
        Dim sql As String
        ' The hourly range reads the stored hourly rows as they are. The daily range sums the
        ' counts and averages ping with NULLIF, so hours that stored 0 do not lower the average.
        ' COALESCE turns "no ping at all" back into 0.
        If rango = RangoConsumo.Dia Then
            sql = "SELECT hora AS cubo, muestras, arriba, abajo, COALESCE(ping_prom,0) AS ping " &
                  "  FROM monitoreo_disponibilidad WHERE objetivo_id=@id AND hora >= @desde ORDER BY hora"
        Else
            sql = "SELECT DATE(hora) AS cubo, SUM(muestras) AS muestras, SUM(arriba) AS arriba, " &
                  "       SUM(abajo) AS abajo, COALESCE(ROUND(AVG(NULLIF(ping_prom,0))),0) AS ping " &
                  "  FROM monitoreo_disponibilidad WHERE objetivo_id=@id AND hora >= @desde " &
                  " GROUP BY DATE(hora) ORDER BY 1"
        End If

        Dim tabla = Datos.Consultar(sql, Datos.Parametros("@id", objetivoId, "@desde", desde))

        Volcar(tabla, Sub(c, r)
                          c.Muestras = CInt(Numero(r("muestras")))
                          c.Arriba = CInt(Numero(r("arriba")))
                          c.Abajo = CInt(Numero(r("abajo")))
                          c.Ping = CInt(Numero(r("ping")))
                      End Sub)
    End Sub

    Private Shared Function Numero(ByVal valor As Object) As Double
        ' Null or DBNull becomes 0, so a missing sum reads as no traffic or no samples.
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
        Return Convert.ToDouble(valor)
    End Function

    ' Acomoda las filas sobre los cubos del rango; marca HayDato cuando hubo alguien midiendo.
    Private Sub Volcar(ByVal tabla As Data.DataTable, ByVal asignar As Action(Of Cubo, Data.DataRow))
        ' Rows are keyed by bucket start time. A repeated time keeps the last row, and a time that
        ' matches no bucket is ignored.
        Dim llegada As New Dictionary(Of Date, Data.DataRow)()
        For Each r As Data.DataRow In tabla.Rows
            If Not IsDBNull(r("cubo")) Then llegada(Convert.ToDateTime(r("cubo"))) = r
        Next

        For i As Integer = 0 To cubos.Count - 1
            Dim r As Data.DataRow = Nothing
            If llegada.TryGetValue(cubos(i).Inicio, r) Then
                asignar(cubos(i), r)
                ' This runs after asignar, because availability mode decides from the Muestras
                ' value just written.
                cubos(i).HayDato = (modoActual = Modo.Consumo) OrElse (cubos(i).Muestras > 0)
            End If
        Next
    End Sub
#End Region

#Region "Dibujo"
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' With no buckets, only the notice text is drawn.
        If cubos.Count = 0 Then
            Using s As New SolidBrush(TemaVisual.TextoSuave)
                g.DrawString(aviso, TemaVisual.FuenteBase, s, 14, 14)
            End Using
            Exit Sub
        End If

        Const margenIzq As Integer = 66
        Const margenDer As Integer = 14
        Const margenSup As Integer = 26
        Const margenInf As Integer = 30
        ' Each side is held to at least 20 px, so a very small panel still gives a usable plot
        ' area.
        Dim area As New Rectangle(margenIzq, margenSup,
                                  Math.Max(20, Width - margenIzq - margenDer),
                                  Math.Max(20, Height - margenSup - margenInf))

        ' La escala es fija (% en uptime, el mayor tráfico en consumo) y un poco
        ' más alta para que las barras más grandes no toquen el tope.
        Dim tope As Double = 100
        ' The traffic scale top is the tallest stacked bar times 1.12. For a 500 MB peak, tope is
        ' 560 MB and the grid lines fall at 0, 140, 280, 420 and 560 MB. With no traffic at all, 1
        ' MB keeps the divisions from being zero.
        If modoActual = Modo.Consumo Then
            tope = cubos.Max(Function(c) c.Bajada + c.Subida)
            If tope <= 0 Then tope = 1024 * 1024
            tope *= 1.12
        End If

        ' The scale is drawn first, so the bars and the average line paint over the grid.
        DibujarEscala(g, area, tope)
        DibujarBarras(g, area, tope)
        If modoActual = Modo.Consumo Then DibujarPromedio(g, area, tope)
        DibujarLeyenda(g, area)
    End Sub

    Private Sub DibujarEscala(ByVal g As Graphics, ByVal area As Rectangle, ByVal tope As Double)
        Using lapiz As New Pen(TemaVisual.Borde), texto As New SolidBrush(TemaVisual.TextoSuave)
            ' Cuatro divisiones horizontales, la de hasta arriba es el tope.
            For i As Integer = 0 To 4
                ' Steps up from the bottom edge; i = 4 lands on area.Top.
                Dim y As Integer = area.Bottom - CInt(area.Height * i / 4.0)
                g.DrawLine(lapiz, area.Left, y, area.Right, y)

                ' Availability labels run 0 to 100 % in steps of 25. Each label is right-aligned 6
                ' px left of the plot and centred on its line.
                Dim eti = If(modoActual = Modo.Consumo, PanelHistorial.Medida(tope * i / 4.0), (i * 25).ToString() & " %")
                Dim medida = g.MeasureString(eti, TemaVisual.FuenteBase)
                g.DrawString(eti, TemaVisual.FuenteBase, texto,
                             area.Left - 6 - medida.Width, y - medida.Height / 2.0!)
            Next
        End Using
    End Sub

    ' Barras que crecen hacia arriba, todas desde el mismo piso.
    ' Apiladas en consumo (abajo la bajada, encima la subida); en uptime, a lo
    ' ancho: rojo arriba y verde abajo, la misma regla del semáforo.
    Private Sub DibujarBarras(ByVal g As Graphics, ByVal area As Rectangle, ByVal tope As Double)
        ' Each bucket gets an equal slot. The bar fills 66 % of the slot, centred, and is at least
        ' 3 px wide.
        Dim anchoCubo As Double = area.Width / cubos.Count
        Dim ancho As Integer = Math.Max(3, CInt(anchoCubo * 0.66))

        Using relleno As New SolidBrush(TemaVisual.Secundario),
              subidaBrush As New SolidBrush(TemaVisual.Acento),
              arriba As New SolidBrush(Color.FromArgb(34, 160, 94)),
              abajo As New SolidBrush(TemaVisual.Peligro),
              texto As New SolidBrush(TemaVisual.TextoPrincipal),
              vacio As New SolidBrush(TemaVisual.Borde)

            ' Cuántas se etiquetan, para que no se encimen: se mide la etiqueta más
            ' ancha (es, en caracteres, la misma para todas) y se calcula cuántas caben.
            Dim anchoEti As Single = g.MeasureString("mié 22", TemaVisual.FuenteBase).Width + 6
            ' Labels are drawn every cada-th bucket. For example, a 20 px slot and a 45 px label
            ' give ceiling(2.25) = 3, so every third bucket gets a label.
            Dim cada As Integer = Math.Max(1, CInt(Math.Ceiling(anchoEti / anchoCubo)))

            For i As Integer = 0 To cubos.Count - 1
                Dim c As Cubo = cubos(i)
                Dim x As Integer = area.Left + CInt(anchoCubo * i + (anchoCubo - ancho) / 2.0)

                If Not c.HayDato Then
                    ' A bucket without data gets a 2 px grey stub on the floor, the same colour as
                    ' the "Sin medir" legend swatch.
                    g.FillRectangle(vacio, x, area.Bottom - 2, ancho, 2)

                ElseIf modoActual = Modo.Consumo Then
                    Dim altoBajada As Integer = CInt(area.Height * (c.Bajada / tope))
                    Dim altoSubida As Integer = CInt(area.Height * (c.Subida / tope))
                    ' Any non-zero value gets at least 2 px so it stays visible.
                    If c.Bajada > 0 AndAlso altoBajada < 2 Then altoBajada = 2
                    If c.Subida > 0 AndAlso altoSubida < 2 Then altoSubida = 2

                    g.FillRectangle(relleno, x, area.Bottom - altoBajada, ancho, altoBajada)
                    ' Upload sits directly on top of download, so the total height is the sum of
                    ' both.
                    g.FillRectangle(subidaBrush, x, area.Bottom - altoBajada - altoSubida, ancho, altoSubida)

                Else
                    ' La parte roja nace hacia abajo, como en el semáforo de los monitores.
                    Dim altoRojo As Integer = 0
                    If c.Muestras > 0 AndAlso c.Abajo > 0 Then
                        ' The red share is down samples over all samples, measured from the top;
                        ' green fills the rest. For example, 10 of 40 down in a 200 px area gives
                        ' 50 px red and 150 px green.
                        altoRojo = CInt(area.Height * (CDbl(c.Abajo) / c.Muestras))
                        If altoRojo < 2 Then altoRojo = 2
                    End If

                    g.FillRectangle(arriba, x, area.Top + altoRojo, ancho, area.Height - altoRojo)
                    If altoRojo > 0 Then g.FillRectangle(abajo, x, area.Top, ancho, altoRojo)
                End If

                ' The hover box spans the whole slot and the full plot height, not just the bar,
                ' so pointing anywhere in the column picks the bucket.
                c.Caja = New Rectangle(CInt(area.Left + anchoCubo * i), area.Top, Math.Max(1, CInt(anchoCubo)), area.Height)
                cubos(i) = c

                If i Mod cada = 0 Then
                    Dim medida = g.MeasureString(c.Etiqueta, TemaVisual.FuenteBase)
                    ' Labels of unmeasured buckets use the grey swatch colour.
                    g.DrawString(c.Etiqueta, TemaVisual.FuenteBase, If(c.HayDato, texto, vacio),
                                 CSng(area.Left + anchoCubo * i + (anchoCubo - medida.Width) / 2.0), area.Bottom + 4)
                End If
            Next
        End Using
    End Sub

    ' La línea punteada y la cifra dicen, de un vistazo, si hubo un día pesado.
    Private Sub DibujarPromedio(ByVal g As Graphics, ByVal area As Rectangle, ByVal tope As Double)
        Dim conDato = cubos.Where(Function(c) c.HayDato).ToList()
        ' The average counts only measured buckets and download only, while tope also includes
        ' upload, so the line sits at or below the download scale.
        If conDato.Count < 2 Then Exit Sub

        Dim promedio = conDato.Average(Function(c) c.Bajada)
        If promedio <= 0 Then Exit Sub

        Dim y As Integer = area.Bottom - CInt(area.Height * (promedio / tope))

        Using lapiz As New Pen(TemaVisual.Alerta), texto As New SolidBrush(TemaVisual.Alerta)
            lapiz.DashStyle = DashStyle.Dash
            g.DrawLine(lapiz, area.Left, y, area.Right, y)

            Dim eti = "promedio " & PanelHistorial.Medida(promedio)
            Dim medida = g.MeasureString(eti, TemaVisual.FuenteBase)
            ' The label is right-aligned just above the dashed line.
            g.DrawString(eti, TemaVisual.FuenteBase, texto, area.Right - medida.Width, y - medida.Height - 1)
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' The legend has three swatches in a row at the top. Each one is placed after the measured
    ''' width of the previous text plus a 24 px gap. The title is right-aligned on the same row.
    ''' </summary>
    Private Sub DibujarLeyenda(ByVal g As Graphics, ByVal area As Rectangle)
        Dim eti1 = If(modoActual = Modo.Consumo, "Bajada (lo que consume)", "En línea")
        Dim eti2 = If(modoActual = Modo.Consumo, "Subida", "Caído")
        Dim col1 = If(modoActual = Modo.Consumo, TemaVisual.Secundario, Color.FromArgb(34, 160, 94))
        Dim col2 = If(modoActual = Modo.Consumo, TemaVisual.Acento, TemaVisual.Peligro)

        Using b1 As New SolidBrush(col1), b2 As New SolidBrush(col2),
                  b3 As New SolidBrush(TemaVisual.Borde), texto As New SolidBrush(TemaVisual.TextoSuave)

            Dim x As Integer = area.Left
            Dim y As Integer = 6

            g.FillRectangle(b1, x, y + 3, 10, 10)
            g.DrawString(eti1, TemaVisual.FuenteBase, texto, x + 14, y)

            Dim anchoA As Single = g.MeasureString(eti1, TemaVisual.FuenteBase).Width + 24
            g.FillRectangle(b2, CInt(x + anchoA), y + 3, 10, 10)
            g.DrawString(eti2, TemaVisual.FuenteBase, texto, x + anchoA + 14, y)

            Dim anchoB As Single = anchoA + g.MeasureString(eti2, TemaVisual.FuenteBase).Width + 24
            g.FillRectangle(b3, CInt(x + anchoB), y + 3, 10, 10)
            g.DrawString("Sin medir", TemaVisual.FuenteBase, texto, x + anchoB + 14, y)

            If titulo <> "" Then
                Dim medidaT = g.MeasureString(titulo, TemaVisual.FuenteNegrita)
                Using tb As New SolidBrush(TemaVisual.Primario)
                    g.DrawString(titulo, TemaVisual.FuenteNegrita, tb, area.Right - medidaT.Width, y)
                End Using
            End If
        End Using
    End Sub

#Region "Globo sobre la barra señalada"
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        Dim indice As Integer = -1
        ' The first bucket whose box contains the pointer wins. Before the first paint every box
        ' is empty, so nothing matches.
        For i As Integer = 0 To cubos.Count - 1
            If cubos(i).Caja.Contains(e.Location) Then
                indice = i
                Exit For
            End If
        Next
        ' The tooltip is updated only when the pointer moves to a different bucket, not on every
        ' mouse move.
        If indice = cuboBajoElRaton Then Exit Sub
        cuboBajoElRaton = indice

        If indice < 0 Then
            globo.SetToolTip(Me, "")
            Exit Sub
        End If

        Dim c As Cubo = cubos(indice)
        If Not c.HayDato Then
            globo.SetToolTip(Me, c.Etiqueta & " · sin lecturas (nadie estaba midiendo)")
            Exit Sub
        End If

        If modoActual = Modo.Consumo Then
            globo.SetToolTip(Me, $"{c.Etiqueta} · bajó {Medida(c.Bajada)} · subió {Medida(c.Subida)}")
        Else
            ' La duración se calcula al volar, como el resumen, con el paso del rango
            ' en minutos (60 por hora, 1440 por día).
            Dim minutosPorIntervalo As Double = If(rango = RangoConsumo.Dia, 60.0, 1440.0)
            Dim caido As Double = If(c.Muestras = 0, 0.0, CDbl(c.Abajo) / c.Muestras * minutosPorIntervalo)
            Dim ping = If(c.Ping > 0, " · ping " & c.Ping & " ms", "")
            globo.SetToolTip(Me, $"{c.Etiqueta} · {If(c.Muestras = 0, 0, 100.0 * c.Arriba / c.Muestras):N2} % en línea · {If(c.Abajo = 0, "sin caídas", "caído " & Duracion(caido))}{ping}")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Uses binary units. GB shows two decimals, MB and KB none, and the digits follow the current
    ''' culture's number format. Anything under 1024 bytes shows as a bare "0". For example, 1.5 ×
    ''' 1024³ bytes shows as 1.50 GB.
    ''' </summary>
    Friend Shared Function Medida(ByVal bytes As Double) As String
        If bytes >= 1024 * 1024 * 1024 Then Return (bytes / (1024 * 1024 * 1024)).ToString("N2") & " GB"
        If bytes >= 1024 * 1024 Then Return (bytes / (1024 * 1024)).ToString("N0") & " MB"
        If bytes >= 1024 Then Return (bytes / 1024).ToString("N0") & " KB"
        Return "0"
    End Function

    ''' <summary>
    ''' Worked examples: 0.5 gives "30 s", 90 gives "1 h 30 min", and 1500 gives 25 whole hours,
    ''' shown as "1 d 1 h". CInt rounds to the nearest value, so 59.7 minutes shows as "60 min".
    ''' </summary>
    Friend Shared Function Duracion(ByVal minutos As Double) As String
        If minutos < 1 Then Return CInt(minutos * 60) & " s"
        If minutos < 60 Then Return CInt(minutos) & " min"

        Dim horas As Double = Math.Floor(minutos / 60)
        If horas < 24 Then
            Return CInt(horas) & " h " & CInt(minutos - horas * 60) & " min"
        End If
        Return CInt(Math.Floor(horas / 24)) & " d " & CInt(horas Mod 24) & " h"
    End Function

End Class
