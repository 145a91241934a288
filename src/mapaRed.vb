' Builds and shows an interactive map of the network as a tree of boxes joined by elbow lines,
' colouring each box from the status stored for it. Dibujar rebuilds the tree for the chosen
' community, Acomodar lays it out in logical pixels, and lienzo_Paint scales that layout on
' screen. The same layout is used when a click is turned back into logical coordinates, and again
' when the map is exported at its unscaled size. The state shared by all of these is the root
' node, the selected node, the logical size and the zoom factor. Running a check through the
' router ends by calling Dibujar again so the new states are reloaded.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Mapa visual de la red: un árbol de nodos (routers, switches, antenas) del que
''' cuelgan los clientes, dibujado como cajitas conectadas por líneas, con un
''' color de fondo/borde que sale de la última revisión de estado guardada.
''' </summary>
Public Class mapaRed

    ''' <summary>
    ''' Layout sizes are in logical pixels, before the zoom is applied. Each column takes AnchoNodo
    ''' plus SeparacionColumnas, which is 270 px.
    ''' </summary>
    Private Const AnchoNodo As Integer = 210
    Private Const AltoNodo As Integer = 40
    Private Const SeparacionVertical As Integer = 10
    Private Const SeparacionColumnas As Integer = 60
    Private Const Margen As Integer = 20

    ''' <summary>
    ''' Root of the tree currently shown. Dibujar replaces it, and every painting, click and export
    ''' handler does nothing while it is Nothing.
    ''' </summary>
    Private raiz As NodoMapa
    ''' <summary>
    ''' Node whose box gets a 3 px border and whose data fills the detail box. It is cleared each
    ''' time the tree is rebuilt, because the old node object no longer belongs to the new tree.
    ''' </summary>
    Private seleccionado As NodoMapa
    ''' <summary>
    ''' Unscaled size of the whole layout, set by Acomodar. AplicarZoom, AjustarALaVentana and the
    ''' PNG export all read it.
    ''' </summary>
    Private anchoLogico As Integer
    Private altoLogico As Integer

    'ZOOM: el dibujo se hace con las coordenadas lógicas (tamaño normal); la escala
    'solo lo agranda/encoge en pantalla usando Graphics.ScaleTransform, tanto al
    'dibujar como al convertir el click del usuario.
    Private escala As Single = 1.0F
    ''' <summary>
    ''' Every zoom change is clamped to this range, so the map goes from 10 % to 300 %.
    ''' </summary>
    Private Const EscalaMinima As Single = 0.1F
    Private Const EscalaMaxima As Single = 3.0F

    Public Sub New()
        ConstruirInterfaz()
    End Sub

    'Construimos la interfaz a mano; cada botón se crea con un método auxiliar.
    Private Sub ConstruirInterfaz()
        Me.Text = "Mapa de la red"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1180, 720)
        Me.MinimumSize = New Size(900, 600)

        Me.Controls.Add(New Label() With {.Text = "Comunidad:", .Location = New Point(15, 16), .Size = New Size(80, 20)})
        cboComunidad = New ComboBox() With {.Location = New Point(95, 13), .Size = New Size(230, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Changing the community rebuilds the map straight away.
        AddHandler cboComunidad.SelectedIndexChanged, Sub(remitente, argumentos) Dibujar()
        Me.Controls.Add(cboComunidad)

        chkClientes = New CheckBox() With {.Text = "Mostrar clientes", .Location = New Point(335, 15), .Size = New Size(130, 22), .Checked = True}
        ' Clients are loaded by MapaRedDatos.Construir, so toggling this box rebuilds the tree
        ' rather than just hiding boxes.
        AddHandler chkClientes.CheckedChanged, Sub(remitente, argumentos) Dibujar()
        Me.Controls.Add(chkClientes)

        btnActualizar = CrearBoton("Actualizar", 470, 11, 110, AddressOf btnActualizar_Click)
        btnRevisar = CrearBoton("Revisar la red ahora", 588, 11, 170, AddressOf btnRevisar_Click)
        btnRevisar.ForeColor = Color.DarkGreen
        btnGuardarImagen = CrearBoton("Guardar imagen…", 766, 11, 150, AddressOf btnGuardarImagen_Click)

        'Zoom: − (alejar), porcentaje, + (acercar) y Ajustar (que vea todo el mapa de
        'un vistazo).  La rueda del ratón con Ctrl presionado también acerca/aleja.
        btnAlejar = CrearBoton("−", 926, 11, 34, Sub(remitente, argumentos) Acercar(0.8F))
        btnAcercar = CrearBoton("+", 962, 11, 34, Sub(remitente, argumentos) Acercar(1.25F))
        lblZoom = New Label() With {.Location = New Point(1000, 17), .Size = New Size(46, 20), .TextAlign = ContentAlignment.MiddleCenter, .Text = "100 %"}
        Me.Controls.Add(lblZoom)
        btnAjustar = CrearBoton("Ajustar", 1050, 11, 90, Sub(remitente, argumentos) AjustarALaVentana())

        lblResumen = New Label() With {.Location = New Point(15, 46), .Size = New Size(1150, 20), .ForeColor = Color.DimGray, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(lblResumen)

        ' The panel scrolls, and the canvas inside it is resized by AplicarZoom, so scrollbars
        ' appear only when the scaled map is bigger than the visible area.
        contenedor = New Panel() With {.Location = New Point(15, 70), .Size = New Size(880, 570), .AutoScroll = True, .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(contenedor)
        dibujo = New LienzoMapa()
        AddHandler dibujo.Paint, AddressOf lienzo_Paint
        AddHandler dibujo.MouseClick, AddressOf lienzo_MouseClick
        contenedor.Controls.Add(dibujo)
        ' The wheel is hooked on both the canvas and its container, so Ctrl+wheel zooms wherever
        ' the pointer is inside the scrolling area.
        AddHandler dibujo.MouseWheel, AddressOf dibujo_MouseWheel
        AddHandler contenedor.MouseWheel, AddressOf dibujo_MouseWheel

        Me.Controls.Add(New Label() With {.Text = "Detalle del equipo seleccionado:", .Location = New Point(905, 70), .Size = New Size(260, 20), .Anchor = AnchorStyles.Top Or AnchorStyles.Right})
        txtDetalle = New TextBox() With {.Location = New Point(905, 92), .Size = New Size(260, 548), .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BackColor = Color.White, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right}
        Me.Controls.Add(txtDetalle)

        lblEstado = New Label() With {.Location = New Point(15, 648), .Size = New Size(1150, 40), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(lblEstado)

        ' Communities are loaded and the first map is drawn only when the form is shown, not in
        ' the constructor.
        AddHandler Me.Load, AddressOf AlCargar
    End Sub

    ''' <summary>
    ''' Creates a 28 px high button, attaches the given click handler and adds it to the form, so
    ''' the callers only choose the text, position and width.
    ''' </summary>
    Private Function CrearBoton(ByVal texto As String, ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer, ByVal manejador As EventHandler) As Button
        Dim boton As New Button() With {.Text = texto, .Location = New Point(x, y), .Size = New Size(ancho, 28)}
        AddHandler boton.Click, manejador
        Me.Controls.Add(boton)
        Return boton
    End Function

    Private Sub CargarComunidades()
        Try
            ' The literal row with id 0 stands for the whole network, which matches the 0 that
            ' ComunidadSeleccionada returns when nothing is selected. IFNULL treats a community
            ' with no status as active.
            Dim tabla As DataTable = Datos.Consultar("SELECT 0 AS id, 'Toda la red' AS descripcion
                 UNION ALL
                 SELECT id, descripcion FROM comunidad WHERE IFNULL(estatus,1) = 1
                 ORDER BY id", Nothing)
            cboComunidad.DisplayMember = "descripcion"
            cboComunidad.ValueMember = "id"
            ' DataSource is assigned after the members are set, so the list shows descriptions and
            ' returns ids from the start. The assignment can raise SelectedIndexChanged and
            ' therefore call Dibujar.
            cboComunidad.DataSource = tabla
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar las comunidades: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0, which means the whole network, when nothing is selected.
    ''' </summary>
    Private Function ComunidadSeleccionada() As Integer
        If cboComunidad.SelectedValue Is Nothing Then Return 0
        Return Convert.ToInt32(cboComunidad.SelectedValue)
    End Function

    Private Sub btnActualizar_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dibujar()
    End Sub

    ''' <summary>
    ''' Rebuilds the tree and then lays it out, repaints it and updates the summary, in that order.
    ''' If anything fails, the error goes to the status label and the wait cursor is still restored.
    ''' </summary>
    Private Sub Dibujar()
        Me.Cursor = Cursors.WaitCursor
        Try
            raiz = MapaRedDatos.Construir(ComunidadSeleccionada(), chkClientes.Checked)
            seleccionado = Nothing
            txtDetalle.Clear()
            Acomodar()
            dibujo.Invalidate()
            ResumirMapa()
        Catch ex As Exception
            MostrarEstado("No se pudo armar el mapa: " & ex.Message, True)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub ResumirMapa()
        If raiz Is Nothing Then Return

        ' Network devices count only non-client nodes that have an IP, so grouping nodes without
        ' an address are left out. The same IP condition limits the not-checked count.
        Dim totalEquipos As Integer = raiz.Contar(Function(n) Not n.EsCliente AndAlso n.Ip <> "")
        Dim totalClientes As Integer = raiz.Contar(Function(n) n.EsCliente)
        Dim sinResponder As Integer = raiz.Contar(Function(n) n.Estado = EstadoNodo.NoResponde)
        Dim sinRevisar As Integer = raiz.Contar(Function(n) n.Estado = EstadoNodo.Desconocido AndAlso n.Ip <> "")

        lblResumen.Text = String.Format("{0} equipo(s) de red · {1} cliente(s) · {2} sin responder · {3} sin revisar",
                                        totalEquipos, totalClientes, sinResponder, sinRevisar)

        MostrarEstado("El color viene de la última revisión guardada; usa 'Revisar la red ahora' para volver a preguntarle al router. Para acercar o alejar: los botones + y −, 'Ajustar' para ver todo de un vistazo, o Ctrl + la rueda del ratón.", False)
    End Sub

    'Empieza poniendo las coordenadas lógicas del mapa (sin zoom), y al terminar
    'simplemente le dice al lienzo "tu tamaño es 'anchoLogico × altoLogico' multiplicado
    'por la escala actual" (AplicarZoom); el zoom real se hace solo al dibujar y al
    'convertir los clicks, con Graphics.ScaleTransform, sin tocar estas coordenadas.
    Private Sub Acomodar()
        ' cursorY is passed ByRef to Colocar and comes back just below the last leaf, plus one
        ' vertical gap.
        Dim cursorY As Integer = Margen

        If raiz IsNot Nothing Then
            Colocar(raiz, 0, cursorY)
        End If

        ' The last leaf already added a 10 px gap, so the bottom margin ends up being 30 px.
        altoLogico = cursorY + Margen
        ' Example: a tree 3 levels deep gives 3 × 270 + 40 = 850. The deepest column ends at 20 +
        ' 2 × 270 + 210 = 770, which leaves 80 px to its right.
        anchoLogico = (Profundidad(raiz) * (AnchoNodo + SeparacionColumnas)) + AltoNodo
        AplicarZoom()
    End Sub

    ''' <summary>
    ''' The canvas is never smaller than the visible area minus 4 px, so the white surface fills the
    ''' panel and still receives clicks and wheel events when the map is small.
    ''' </summary>
    Private Sub AplicarZoom()
        dibujo.Size = New Size(Math.Max(CInt(anchoLogico * escala), contenedor.ClientSize.Width - 4),
                               Math.Max(CInt(altoLogico * escala), contenedor.ClientSize.Height - 4))
        lblZoom.Text = String.Format("{0} %", CInt(escala * 100.0F))
        dibujo.Invalidate()
    End Sub

    ''' <summary>
    ''' Multiplies the scale by the factor and clamps the result. If clamping leaves the scale
    ''' practically unchanged, it stops without moving the scrollbars.
    ''' </summary>
    Private Sub Acercar(ByVal factor As Single)
        Dim anterior As Single = escala
        escala = Math.Min(EscalaMaxima, Math.Max(EscalaMinima, escala * factor))
        If Math.Abs(escala - anterior) < 0.001F Then Return

        'Para que no "se salte" al acercar/alejar, intentamos mantener el centro de la
        'pantalla más o menos en el mismo punto del mapa.
        Dim centroLogicoX As Double = (-contenedor.AutoScrollPosition.X + contenedor.ClientSize.Width / 2.0R) / anterior
        Dim centroLogicoY As Double = (-contenedor.AutoScrollPosition.Y + contenedor.ClientSize.Height / 2.0R) / anterior

        AplicarZoom()
        contenedor.AutoScrollPosition = New Point(
            Math.Max(0, CInt(centroLogicoX * escala - contenedor.ClientSize.Width / 2.0R)),
            Math.Max(0, CInt(centroLogicoY * escala - contenedor.ClientSize.Height / 2.0R)))
    End Sub

    ''' <summary>
    ''' Picks the largest scale at which both dimensions fit, leaving an 8 px slack. Example: an 850
    ''' × 1000 map in an 878 × 568 area gives min(1.02, 0.56) = 0.56. The map is then shown from its
    ''' top-left corner.
    ''' </summary>
    Private Sub AjustarALaVentana()
        If anchoLogico <= 0 OrElse altoLogico <= 0 Then Return

        Dim porAncho As Single = CSng(contenedor.ClientSize.Width - 8) / anchoLogico
        Dim porAlto As Single = CSng(contenedor.ClientSize.Height - 8) / altoLogico
        Dim ideal As Single = Math.Min(porAncho, porAlto)
        escala = Math.Min(EscalaMaxima, Math.Max(EscalaMinima, ideal))
        AplicarZoom()
        contenedor.AutoScrollPosition = New Point(0, 0)

        ' The unclamped value is compared here, so the message tells whether the map really fits
        ' or was cut off by the minimum scale.
        If ideal < EscalaMinima Then
            MostrarEstado("El mapa completo no cabe en la ventana ni al " & SeparacionVertical & " %. " &
                          "Quita la palomita de 'Mostrar clientes' para ver sólo la infraestructura, o elige una comunidad en la lista de arriba.", False)
        Else
            MostrarEstado("Mapa ajustado a la ventana.", False)
        End If
    End Sub

    Private Sub dibujo_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Without Ctrl the wheel is left alone and scrolls normally. With Ctrl, marking the event
        ' handled stops the panel from scrolling as well as zooming.
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            Dim evento = TryCast(e, HandledMouseEventArgs)
            If evento IsNot Nothing Then evento.Handled = True
            Acercar(If(e.Delta > 0, 1.15F, 0.87F))
        End If
    End Sub

    ''' <summary>
    ''' Lays out the subtree in depth-first order. Leaves are stacked downward from the shared
    ''' cursor, and each parent goes in the column to the left of its children. Example: a parent
    ''' whose two leaf children start at 20 puts them at 20 and 70 and leaves the cursor at 120. The
    ''' parent's top is then (20 + 110) \ 2 − 20 = 45.
    ''' </summary>
    Private Sub Colocar(ByVal nodo As NodoMapa, ByVal columna As Integer, ByRef cursor As Integer)
        Dim x As Integer = Margen + columna * (AnchoNodo + SeparacionColumnas)

        If nodo.Hijos.Count = 0 Then
            nodo.Marco = New Rectangle(x, cursor, AnchoNodo, AltoNodo)
            cursor += AltoNodo + SeparacionVertical
            Return
        End If

        ' Remembers where this subtree began, so the parent can be compared with it after
        ' centring.
        Dim inicio As Integer = cursor
        For Each hijo As NodoMapa In nodo.Hijos
            Colocar(hijo, columna + 1, cursor)
        Next

        'El padre se centra respecto de sus hijos así queda claro a qué cuelga cada caja.
        Dim primero As Rectangle = nodo.Hijos.First().Marco
        Dim ultimo As Rectangle = nodo.Hijos.Last().Marco
        Dim centroY As Integer = (primero.Top + ultimo.Bottom) \ 2
        nodo.Marco = New Rectangle(x, centroY - (AltoNodo \ 2), AnchoNodo, AltoNodo)

        ' If the centred parent would start above where its subtree began, the whole subtree is
        ' moved down and the cursor is advanced by the same amount, so later siblings do not
        ' overlap it.
        Dim sobresale As Integer = inicio - nodo.Marco.Top
        If sobresale > 0 Then
            Desplazar(nodo, sobresale)
            cursor += sobresale
        End If
    End Sub

    ''' <summary>
    ''' Moves a node and all its descendants vertically by the same amount, which keeps their
    ''' centring relative to each other.
    ''' </summary>
    Private Sub Desplazar(ByVal nodo As NodoMapa, ByVal pixeles As Integer)
        nodo.Marco = New Rectangle(nodo.Marco.X, nodo.Marco.Y + pixeles, nodo.Marco.Width, nodo.Marco.Height)
        For Each hijo As NodoMapa In nodo.Hijos
            Desplazar(hijo, pixeles)
        Next
    End Sub

    ''' <summary>
    ''' Counts levels, with a leaf, or a missing root, counting as 1. Acomodar uses it as the number
    ''' of columns.
    ''' </summary>
    Private Function Profundidad(ByVal nodo As NodoMapa) As Integer
        If nodo Is Nothing OrElse nodo.Hijos.Count = 0 Then Return 1
        Return 1 + nodo.Hijos.Max(Function(h) Profundidad(h))
    End Function

    Private Sub lienzo_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        If raiz Is Nothing Then Return
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' Below 95 % the text uses plain anti-aliasing, because ClearType grid fitting is tuned
        ' for unscaled text.
        e.Graphics.TextRenderingHint = If(escala < 0.95F, System.Drawing.Text.TextRenderingHint.AntiAlias, System.Drawing.Text.TextRenderingHint.ClearTypeGridFit)
        ' Everything after this draws in logical coordinates. The transform alone turns them into
        ' scaled screen pixels.
        e.Graphics.ScaleTransform(escala, escala)
        DibujarNodo(e.Graphics, raiz)
    End Sub

    ''' <summary>
    ''' Children and their connecting lines are drawn before the node's own box, so each box paints
    ''' over the end of the lines touching it.
    ''' </summary>
    Private Sub DibujarNodo(ByVal lienzoGrafico As Graphics, ByVal nodo As NodoMapa)
        For Each hijo As NodoMapa In nodo.Hijos
            DibujarUnion(lienzoGrafico, nodo, hijo)
            DibujarNodo(lienzoGrafico, hijo)
        Next

        Dim rect As Rectangle = nodo.Marco
        Dim colorFondo As Color = ColorDeFondo(nodo)
        Dim colorBorde As Color = ColorDeBorde(nodo)

        Using relleno As New SolidBrush(colorFondo)
            lienzoGrafico.FillRectangle(relleno, rect)
        End Using

        ' The thick border marks the node picked by lienzo_MouseClick. The PNG export uses this
        ' method too, so the selection also shows in the saved image.
        Dim grosorBorde As Integer = If(nodo Is seleccionado, 3, 1)
        Using lapiz As New Pen(colorBorde, grosorBorde)
            lienzoGrafico.DrawRectangle(lapiz, rect)
        End Using

        Using textoBrocha As New SolidBrush(Color.FromArgb(30, 30, 30))
            Using fuenteTitulo As New Font(Me.Font.FontFamily, 8.25F, FontStyle.Bold)
                lienzoGrafico.DrawString(Recortar(nodo.Titulo, 30), fuenteTitulo, textoBrocha,
                                         New RectangleF(rect.X + 6, rect.Y + 4, rect.Width - 12, 16))
            End Using

            Using fuenteSecundaria As New Font(Me.Font.FontFamily, 7.5F)
                ' The second line shows the IP followed by the subtitle, with the separator only
                ' when there is a subtitle. Without an IP, it shows just the subtitle.
                Dim secundario As String = If(nodo.Ip = "", nodo.Subtitulo, nodo.Ip & If(nodo.Subtitulo = "", "", "  ·  " & nodo.Subtitulo))
                Using textoGrisBrocha As New SolidBrush(Color.FromArgb(90, 90, 90))
                    lienzoGrafico.DrawString(Recortar(secundario, 38), fuenteSecundaria, textoGrisBrocha,
                                             New RectangleF(rect.X + 6, rect.Y + 21, rect.Width - 12, 14))
                End Using
            End Using
        End Using

        ' A 5 px strip in the border colour is drawn last along the left edge, so the state colour
        ' still shows clearly on top of the thin border.
        Using franjaBrocha As New SolidBrush(ColorDeBorde(nodo))
            lienzoGrafico.FillRectangle(franjaBrocha, New Rectangle(rect.X, rect.Y, 5, rect.Height))
        End Using
    End Sub

    ''' <summary>
    ''' Draws an elbow from the middle of the parent's right edge, 30 px to the right, then
    ''' vertically, then across to the middle of the child's left edge. With the 60 px column gap,
    ''' the vertical segment sits halfway between the columns.
    ''' </summary>
    Private Sub DibujarUnion(ByVal lienzoGrafico As Graphics, ByVal padre As NodoMapa, ByVal hijo As NodoMapa)
        Dim desde As New Point(padre.Marco.Right, padre.Marco.Top + (padre.Marco.Height \ 2))
        Dim hasta As New Point(hijo.Marco.Left, hijo.Marco.Top + (hijo.Marco.Height \ 2))
        Dim pasoPunteado As Integer = desde.X + 30

        Using lapiz As New Pen(Color.FromArgb(170, 170, 170), 1.0F)
            lienzoGrafico.DrawLine(lapiz, desde, New Point(pasoPunteado, desde.Y))
            lienzoGrafico.DrawLine(lapiz, New Point(pasoPunteado, desde.Y), New Point(pasoPunteado, hasta.Y))
            lienzoGrafico.DrawLine(lapiz, New Point(pasoPunteado, hasta.Y), hasta)
        End Using
    End Sub

    ''' <summary>
    ''' Each state maps to a pale fill. Any state not listed falls back to light grey.
    ''' </summary>
    Private Function ColorDeFondo(ByVal nodo As NodoMapa) As Color
        Select Case nodo.Estado
            Case EstadoNodo.NoResponde : Return Color.FromArgb(255, 235, 235)
            Case EstadoNodo.Degradado : Return Color.FromArgb(255, 248, 225)
            Case EstadoNodo.Responde : Return Color.FromArgb(238, 250, 240)
            Case Else : Return Color.FromArgb(247, 247, 247)
        End Select
    End Function

    Private Function ColorDeBorde(ByVal nodo As NodoMapa) As Color
        Select Case nodo.Estado
            Case EstadoNodo.NoResponde : Return Color.Firebrick
            Case EstadoNodo.Degradado : Return Color.DarkOrange
            Case EstadoNodo.Responde : Return Color.SeaGreen
            Case Else : Return Color.FromArgb(160, 160, 160)
        End Select
    End Function

    ''' <summary>
    ''' Shortens the text to exactly largo characters, the last one being an ellipsis. Example: 35
    ''' characters with largo 30 become the first 29 plus "…". Null or empty text becomes "".
    ''' </summary>
    Private Function Recortar(ByVal texto As String, ByVal largo As Integer) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        If texto.Length <= largo Then Return texto
        Return texto.Substring(0, largo - 1) & "…"
    End Function

    Private Sub lienzo_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        If raiz Is Nothing Then Return
        ' The canvas moves with the scroll, so e is already relative to the map. Dividing by the
        ' scale undoes ScaleTransform. Example: at 0.5, a click at (300, 100) hits logical point
        ' (600, 200).
        Dim punto As New Point(CInt(e.X / escala), CInt(e.Y / escala))
        Dim nodo As NodoMapa = Buscar(raiz, punto)
        If nodo Is Nothing Then Return

        seleccionado = nodo
        dibujo.Invalidate()

        Dim lineas As New List(Of String)
        lineas.Add(nodo.Titulo)
        lineas.Add(If(nodo.Ip = "", "(sin IP)", nodo.Ip))
        lineas.Add("Estado: " & MapaRedDatos.DescribirEstado(nodo.Estado))
        lineas.Add("")
        If nodo.Detalle <> "" Then lineas.Add(nodo.Detalle)

        ' Subtracts one from Total(), and the warning about everything depending on this node
        ' appears only when the result is positive.
        Dim cuelgan As Integer = nodo.Total() - 1
        If cuelgan > 0 Then
            lineas.Add("")
            lineas.Add(String.Format("De aquí cuelgan {0} equipo(s)/cliente(s): si esto se cae, se caen todos.", cuelgan))
        End If

        txtDetalle.Text = String.Join(vbCrLf, lineas)
    End Sub

    ''' <summary>
    ''' Searches in pre-order and returns the first box that contains the point. Colocar never makes
    ''' boxes overlap, so the match is unique. It returns Nothing for clicks on empty space.
    ''' </summary>
    Private Function Buscar(ByVal nodo As NodoMapa, ByVal punto As Point) As NodoMapa
        If nodo.Marco.Contains(punto) Then Return nodo
        For Each hijo As NodoMapa In nodo.Hijos
            Dim encontrado As NodoMapa = Buscar(hijo, punto)
            If encontrado IsNot Nothing Then Return encontrado
        Next
        Return Nothing
    End Function

    Private Sub btnRevisar_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Users limited by Sesion.BloqueadoPorSoloConsulta are stopped before any connection to
        ' the router is made.
        If Sesion.BloqueadoPorSoloConsulta(Me, "revisar la red") Then Return
        Me.Cursor = Cursors.WaitCursor

        ' The progress callback calls Application.DoEvents, which lets clicks get through during
        ' the check. Disabling these buttons keeps the check, a rebuild or an export from starting
        ' in the middle of it. Finally turns them back on, even after the early Return.
        Dim botones As Button() = {btnRevisar, btnActualizar, btnGuardarImagen}
        For Each boton In botones
            boton.Enabled = False
        Next

        Try
            Dim resultado As ResultadoRutina
            Using mk As New MikrotikServicio()
                Dim conexion As ResultadoMikrotik = mk.Conectar()
                If Not conexion.Exito Then
                    MostrarEstado(conexion.Mensaje, True)
                    Return
                End If

                resultado = RutinaRevision.Ejecutar(mk, Sub(titulo, actual, total)
                                                            MostrarEstado(String.Format("Revisando {0}… ({1} de {2})", titulo, actual, total), False)
                                                            Application.DoEvents()
                                                        End Sub)
            End Using

            ' The check updates the stored states, and rebuilding the tree is what loads the new
            ' colours. The status line is red only when some equipment is down.
            Dibujar()
            MostrarEstado(resultado.Resumen, resultado.EquiposCaidos > 0)

        Catch ex As Exception
            MostrarEstado("Error durante la revisión: " & ex.Message, True)
        Finally
            For Each boton In botones
                boton.Enabled = True
            Next
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnGuardarImagen_Click(ByVal sender As Object, ByVal e As EventArgs)
        If raiz Is Nothing Then Return

        Using guardar As New SaveFileDialog()
            guardar.Filter = "Imagen PNG|*.png"
            guardar.FileName = String.Format("mapa-red-{0:yyyy-MM-dd}.png", Date.Today)
            If guardar.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                ' Exports at the logical size with no scale transform, on a white background, so
                ' the file does not depend on the zoom shown on screen.
                Using mapa As New Bitmap(anchoLogico, altoLogico)
                    Using proyector As Graphics = Graphics.FromImage(mapa)
                        proyector.Clear(Color.White)
                        proyector.SmoothingMode = SmoothingMode.AntiAlias
                        DibujarNodo(proyector, raiz)
                    End Using
                    mapa.Save(guardar.FileName, ImageFormat.Png)
                End Using
                MostrarEstado("Mapa guardado en " & guardar.FileName, False)
            Catch ex As Exception
                MostrarEstado("No se pudo guardar la imagen: " & ex.Message, True)
            End Try
        End Using
    End Sub

    Private Sub MostrarEstado(ByVal mensaje As String, ByVal esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

    ''' <summary>
    ''' The list has to be filled before the first draw, because Dibujar reads the selected
    ''' community from it.
    ''' </summary>
    Private Sub AlCargar()
        CargarComunidades()
        Dibujar()
    End Sub

    ''' <summary>
    ''' Canvas panel with double buffering, to avoid flicker while painting, and ResizeRedraw, which
    ''' repaints all of it whenever AplicarZoom changes its size.
    ''' </summary>
    Private Class LienzoMapa
        Inherits Panel

        Public Sub New()
            MyBase.New()
            Me.DoubleBuffered = True
            Me.ResizeRedraw = True
            Me.BackColor = Color.White
        End Sub
    End Class

End Class
