''' <summary>
''' Holds the application's current palette in shared module fields and pushes it onto WinForms
''' controls. CargarTema copies a TemaConfig (for example one from TemasPredet, whose colors can be
''' converted to and from "#RRGGBB" text with HexAColor and ColorAHex) into those fields.
''' AplicarTema and EstilarControles then walk a form's control tree recursively, choosing a styler
''' by control type. Enganchar and AplicarATodos style an MDI parent's menu, client area and
''' children; Enganchar also hooks children added later, and MostrarDialogo does the same for modal
''' dialogs. Every styler reads the fields when it runs, so CargarTema must come first, and controls
''' already styled change only when they are styled again.
''' </summary>
Public Module TemaVisual

    ' ==========================================================================
    '  TEMA VISUAL DE LA APLICACION
    '  Paleta base (se sobreescribe con el tema elegido del usuario al iniciar)
    ' ==========================================================================

    Public Primario As Color = Color.FromArgb(23, 42, 74)     ' Azul marino profundo
    Public Secundario As Color = Color.FromArgb(44, 123, 229)    ' Azul cobalto (brillante)
    Public Acento As Color = Color.FromArgb(0, 185, 140)    ' Verde menta (acciones)
    Public FondoClaro As Color = Color.FromArgb(238, 244, 251)    ' Azul muy pálido
    ''' <summary>
    ''' CargarTema never assigns Superficie, so text boxes, lists and grid cells keep this color
    ''' under every theme.
    ''' </summary>
    Public Superficie As Color = Color.White
    Public TextoPrincipal As Color = Color.FromArgb(31, 41, 55)   ' Casi negro
    ''' <summary>
    ''' CargarTema never assigns TextoSuave either, so the date pickers' trailing-day color stays
    ''' fixed across themes.
    ''' </summary>
    Public TextoSuave As Color = Color.FromArgb(100, 116, 139)  ' Gris azulado
    Public Borde As Color = Color.FromArgb(203, 213, 225)  ' Gris-azul medio
    Public FilaAlterna As Color = Color.FromArgb(241, 245, 254)   ' Azul ultra-pálido
    Public Peligro As Color = Color.FromArgb(185, 28, 28)
    Public Alerta As Color = Color.FromArgb(217, 119, 6)
    Public FondoMdi As Color = Color.FromArgb(220, 230, 241)   ' Azul agrisado — se ve el "papel"

    ' Color de texto del tema anterior, para reconocer etiquetas ya estilizadas.
    Private TextoPrincipalPrevio As Color = TextoPrincipal

    ''' <summary>
    ''' One shared instance of each font is assigned to every styled control, so these are created
    ''' once and never disposed here.
    ''' </summary>
    Public ReadOnly FuenteBase As New Font("Segoe UI", 9.0F)
    Public ReadOnly FuenteNegrita As New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)

    ''' <summary>Estiliza el fondo del formulario y todos sus controles de forma recursiva.</summary>
    Public Sub AplicarTema(frm As Form)
        ' Sets only the form's own background and font; every child control is handled by
        ' EstilarControles below.
        frm.BackColor = FondoClaro
        frm.Font = FuenteBase
        EstilarControles(frm.Controls)
    End Sub

    ''' <summary>Recorre la colección de controles y aplica el estilo correcto a cada uno.</summary>
    Public Sub EstilarControles(controles As Control.ControlCollection)
        ' The first matching branch wins, so order matters: TabPage derives from Panel and must be
        ' tested before it, and a LinkLabel (a Label subclass) takes the Label branch. Controls of
        ' unmatched types still get the font and are still recursed into.
        For Each ctrl As Control In controles
            ctrl.Font = FuenteBase
            If TypeOf ctrl Is Button Then
                EstilarBoton(CType(ctrl, Button))
            ElseIf TypeOf ctrl Is DataGridView Then
                EstilarGrid(CType(ctrl, DataGridView))
            ElseIf TypeOf ctrl Is TextBox Then
                EstilarTextBox(CType(ctrl, TextBox))
            ElseIf TypeOf ctrl Is RichTextBox Then
                ctrl.BackColor = Superficie
                ctrl.ForeColor = TextoPrincipal
            ElseIf TypeOf ctrl Is ComboBox Then
                EstilarComboBox(CType(ctrl, ComboBox))
            ElseIf TypeOf ctrl Is NumericUpDown Then
                EstilarNumeric(CType(ctrl, NumericUpDown))
            ElseIf TypeOf ctrl Is DateTimePicker Then
                EstilarDatePicker(CType(ctrl, DateTimePicker))
            ElseIf TypeOf ctrl Is Label Then
                EstilarLabel(CType(ctrl, Label))
            ElseIf TypeOf ctrl Is CheckBox Then
                EstilarCheckBox(CType(ctrl, CheckBox))
            ElseIf TypeOf ctrl Is RadioButton Then
                ctrl.ForeColor = TextoPrincipal
                ctrl.BackColor = Color.Transparent
            ElseIf TypeOf ctrl Is ListBox Then
                ctrl.BackColor = Superficie
                ctrl.ForeColor = TextoPrincipal
            ElseIf TypeOf ctrl Is GroupBox Then
                ctrl.ForeColor = Primario
                ctrl.BackColor = FondoClaro
            ElseIf TypeOf ctrl Is TabPage Then
                ctrl.BackColor = FondoClaro
            ElseIf TypeOf ctrl Is Panel Then
                ' A panel is recolored only while it still has the system default color, so a
                ' panel given its own color in the designer keeps it.
                If ctrl.BackColor = SystemColors.Control Then ctrl.BackColor = FondoClaro
            End If
            ' Recursion runs after the parent is styled, so controls nested in group boxes, tab
            ' pages, panels or unmatched containers are reached at any depth.
            If ctrl.HasChildren Then EstilarControles(ctrl.Controls)
        Next
    End Sub

    ''' <summary>Aplica color semánticamente correcto según lo que hace el botón.</summary>
    Public Sub EstilarBoton(btn As Button)
        ' The color is chosen from uppercase word stems in the caption, and the first group that
        ' matches wins. For example, "Cancelar importación" becomes "CANCELAR IMPORTACIÓN", which
        ' contains "IMPORT" and so gets Acento, not the neutral cancel color.
        Dim txt As String = btn.Text.ToUpperInvariant()
        Dim colorBase As Color
        If txt.Contains("GUARD") OrElse txt.Contains("ACTIV") OrElse
           txt.Contains("APLIC") OrElse txt.Contains("IMPORT") Then
            colorBase = Acento
        ElseIf txt.Contains("ELIMIN") OrElse txt.Contains("BORRAR") OrElse
               txt.Contains("QUITAR") OrElse txt.Contains("RETIRAR") Then
            colorBase = Peligro
        ElseIf txt.Contains("CANCEL") OrElse txt.Contains("CERRAR") OrElse
               txt.Contains("SALIR") Then
            ' Cancel, close and exit buttons share this fixed slate color with print buttons, and
            ' it does not change with the theme.
            colorBase = Color.FromArgb(71, 85, 105)
        ElseIf txt.Contains("IMPRIM") Then
            colorBase = Color.FromArgb(71, 85, 105)
        Else
            colorBase = Secundario
        End If
        ' With the flat style and a zero border, BackColor fills the whole button; the hover and
        ' pressed colors are the same base color darkened by 18% and 32%.
        btn.FlatStyle = FlatStyle.Flat
        btn.BackColor = colorBase
        btn.ForeColor = Color.White
        btn.FlatAppearance.BorderSize = 0
        btn.FlatAppearance.MouseOverBackColor = OscurecerColor(colorBase, 0.18F)
        btn.FlatAppearance.MouseDownBackColor = OscurecerColor(colorBase, 0.32F)
        btn.Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Scales each channel by (1 - factor) and rounds with CInt. For Secundario (44,123,229) at
    ''' 0.18, this gives 36.08, 100.86 and 187.78, which round to (36,101,188). Alpha is dropped, so
    ''' the result is always opaque, and Math.Max clamps to 0 only when the factor exceeds 1.
    ''' </summary>
    Private Function OscurecerColor(c As Color, factor As Single) As Color
        Return Color.FromArgb(
            Math.Max(0, CInt(c.R * (1 - factor))),
            Math.Max(0, CInt(c.G * (1 - factor))),
            Math.Max(0, CInt(c.B * (1 - factor))))
    End Function

    ''' <summary>
    ''' Public so a form can restyle a grid it creates after AplicarTema. Header colors only take
    ''' effect because EnableHeadersVisualStyles is False. RowTemplate.Height applies only to rows
    ''' added afterwards.
    ''' </summary>
    Public Sub EstilarGrid(grid As DataGridView)
        grid.BackgroundColor = Superficie
        grid.BorderStyle = BorderStyle.None
        grid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        grid.GridColor = Borde
        grid.EnableHeadersVisualStyles = False
        grid.ColumnHeadersDefaultCellStyle.BackColor = Primario
        grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grid.ColumnHeadersDefaultCellStyle.Font = FuenteNegrita
        grid.ColumnHeadersDefaultCellStyle.Padding = New Padding(6, 0, 6, 0)
        grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        grid.ColumnHeadersHeight = 38
        grid.DefaultCellStyle.BackColor = Superficie
        grid.DefaultCellStyle.ForeColor = TextoPrincipal
        grid.DefaultCellStyle.SelectionBackColor = Secundario
        grid.DefaultCellStyle.SelectionForeColor = Color.White
        grid.DefaultCellStyle.Padding = New Padding(6, 3, 6, 3)
        grid.AlternatingRowsDefaultCellStyle.BackColor = FilaAlterna
        grid.AlternatingRowsDefaultCellStyle.SelectionBackColor = Secundario
        grid.AlternatingRowsDefaultCellStyle.SelectionForeColor = Color.White
        grid.RowHeadersVisible = False
        grid.RowTemplate.Height = 32
    End Sub

    ''' <summary>
    ''' The single-line border replaces the default 3D border so boxes look flat against FondoClaro.
    ''' </summary>
    Private Sub EstilarTextBox(txt As TextBox)
        txt.BackColor = Superficie
        txt.ForeColor = TextoPrincipal
        txt.BorderStyle = BorderStyle.FixedSingle
    End Sub

    ''' <summary>
    ''' The flat style is what lets the back and fore colors show on the drop-down box.
    ''' </summary>
    Private Sub EstilarComboBox(cbo As ComboBox)
        cbo.BackColor = Superficie
        cbo.ForeColor = TextoPrincipal
        cbo.FlatStyle = FlatStyle.Flat
    End Sub

    Private Sub EstilarNumeric(nud As NumericUpDown)
        nud.BackColor = Superficie
        nud.ForeColor = TextoPrincipal
    End Sub

    ''' <summary>
    ''' Only the drop-down calendar's colors are set; the editing box itself keeps its default look.
    ''' </summary>
    Private Sub EstilarDatePicker(dtp As DateTimePicker)
        dtp.CalendarMonthBackground = Superficie
        dtp.CalendarTitleBackColor = Primario
        dtp.CalendarTitleForeColor = Color.White
        dtp.CalendarForeColor = TextoPrincipal
        dtp.CalendarTrailingForeColor = TextoSuave
    End Sub

    ''' <summary>
    ''' Only default-looking values are replaced: a system-colored background becomes transparent so
    ''' the parent shows through. Text is recolored only if it still has the system color or the
    ''' previous theme's TextoPrincipal. For example, after switching from "Azul marino" to
    ''' "Carbón", a label at (31,41,55) becomes (30,27,75), while a label set to red stays red.
    ''' </summary>
    Private Sub EstilarLabel(lbl As Label)
        If lbl.BackColor = SystemColors.Control Then lbl.BackColor = Color.Transparent
        If lbl.ForeColor = SystemColors.ControlText OrElse lbl.ForeColor = TextoPrincipalPrevio Then lbl.ForeColor = TextoPrincipal
    End Sub

    ''' <summary>
    ''' Unlike radio buttons, check boxes get an opaque FondoClaro background, with Acento filling
    ''' the box when checked and FilaAlterna on hover.
    ''' </summary>
    Public Sub EstilarCheckBox(chk As CheckBox)
        chk.ForeColor = TextoPrincipal
        chk.BackColor = FondoClaro
        chk.FlatStyle = FlatStyle.Flat
        chk.FlatAppearance.BorderColor = Color.FromArgb(71, 85, 105)
        chk.FlatAppearance.CheckedBackColor = Acento
        chk.FlatAppearance.MouseOverBackColor = FilaAlterna
        chk.Padding = New Padding(2, 0, 2, 0)
    End Sub

    ''' <summary>
    ''' EstilarControles never reaches grid columns, so callers must pass each check box column
    ''' here. NullValue False makes new or null cells show as unchecked, and ThreeState False limits
    ''' them to two states.
    ''' </summary>
    Public Sub EstilarColumnaCheck(columna As DataGridViewCheckBoxColumn)
        columna.FlatStyle = FlatStyle.Flat
        columna.ThreeState = False
        columna.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        columna.DefaultCellStyle.NullValue = False
        columna.DefaultCellStyle.BackColor = Superficie
        columna.DefaultCellStyle.SelectionBackColor = Secundario
    End Sub

    ''' <summary>
    ''' Only top-level items get a white ForeColor here; drop-down items still draw white because
    ''' the renderer forces the text color.
    ''' </summary>
    Public Sub AplicarMenuStrip(menu As MenuStrip)
        menu.Renderer = New TemaMenuRenderer()
        menu.BackColor = Primario
        menu.ForeColor = Color.White
        For Each item As ToolStripItem In menu.Items
            item.ForeColor = Color.White
        Next
    End Sub

    ''' <summary>
    ''' The gray area of an MDI parent is its MdiClient control, so that control's BackColor is set,
    ''' and the loop stops at the first one found.
    ''' </summary>
    Public Sub AplicarFondoMdi(frm As Form)
        For Each ctrl As Control In frm.Controls
            If TypeOf ctrl Is MdiClient Then
                ctrl.BackColor = FondoMdi
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Paints menus with the module's current colors each time it draws, so a repaint after
    ''' CargarTema shows the new palette without a new renderer.
    ''' </summary>
    Public Class TemaMenuRenderer
        Inherits ToolStripProfessionalRenderer
        Public Sub New()
            MyBase.New(New TemaColorTable())
        End Sub
        ''' <summary>
        ''' Fills the item's own bounds, starting at (0,0) in item coordinates, with Secundario
        ''' while hovered or pressed and Primario otherwise. The base method is not called, so the
        ''' gradient colors in TemaColorTable are not used for item backgrounds.
        ''' </summary>
        Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
            If e.Item.Selected OrElse e.Item.Pressed Then
                Using b As New SolidBrush(Secundario)
                    e.Graphics.FillRectangle(b, New Rectangle(0, 0, e.Item.Width, e.Item.Height))
                End Using
            Else
                Using b As New SolidBrush(Primario)
                    e.Graphics.FillRectangle(b, New Rectangle(0, 0, e.Item.Width, e.Item.Height))
                End Using
            End If
        End Sub
        ''' <summary>
        ''' Forces white text on every item regardless of its ForeColor, then lets the base class
        ''' draw the text.
        ''' </summary>
        Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
            e.TextColor = Color.White
            MyBase.OnRenderItemText(e)
        End Sub
        ''' <summary>
        ''' Fills the whole area of any strip this renderer draws with Primario.
        ''' </summary>
        Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
            Using b As New SolidBrush(Primario)
                e.Graphics.FillRectangle(b, e.AffectedBounds)
            End Using
        End Sub
        ''' <summary>
        ''' Left empty so no border is drawn around the strip.
        ''' </summary>
        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
        End Sub
        ''' <summary>
        ''' Draws a semi-transparent white line (alpha 70) across the middle of the separator, inset
        ''' 8 pixels on each side.
        ''' </summary>
        Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
            Dim y = e.Item.Height \ 2
            Using p As New Pen(Color.FromArgb(70, 255, 255, 255))
                e.Graphics.DrawLine(p, 8, y, e.Item.Width - 8, y)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Supplies the colors the base renderer still uses. Some properties read the module fields at
    ''' call time and follow the theme; the drop-down, image-margin and menu-border values are fixed
    ''' and stay the same in every theme.
    ''' </summary>
    Public Class TemaColorTable
        Inherits ProfessionalColorTable
        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return TemaVisual.Secundario
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return TemaVisual.Secundario
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return TemaVisual.Secundario
            End Get
        End Property
        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return Color.FromArgb(28, 48, 82)
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return Color.FromArgb(28, 48, 82)
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return Color.FromArgb(28, 48, 82)
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return Color.FromArgb(28, 48, 82)
            End Get
        End Property
        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return Color.FromArgb(44, 123, 229)
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return Color.Transparent
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return TemaVisual.Acento
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return TemaVisual.Acento
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientBegin As Color
            Get
                Return TemaVisual.Primario
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientEnd As Color
            Get
                Return TemaVisual.Primario
            End Get
        End Property
        Public Overrides ReadOnly Property CheckBackground As Color
            Get
                Return TemaVisual.Acento
            End Get
        End Property
        Public Overrides ReadOnly Property CheckSelectedBackground As Color
            Get
                Return TemaVisual.Acento
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Plain data for one theme. It has no Superficie or TextoSuave, and any color left unset stays
    ''' Color.Empty, which CargarTema copies as is.
    ''' </summary>
    Public Class TemaConfig
        Public Property Id As Integer = 0
        Public Property Nombre As String = ""
        Public Property EsSistema As Boolean = True
        Public Property Primario As Color
        Public Property Secundario As Color
        Public Property Acento As Color
        Public Property FondoClaro As Color
        Public Property TextoPrincipal As Color
        Public Property Borde As Color
        Public Property FilaAlterna As Color
        Public Property Peligro As Color
        Public Property Alerta As Color
        Public Property FondoMdi As Color
    End Class

    ''' <summary>
    ''' Only overwrites the module fields and restyles nothing; callers must then apply the theme
    ''' again, for example with AplicarATodos, to see it.
    ''' </summary>
    Public Sub CargarTema(t As TemaConfig)
        Primario = t.Primario : Secundario = t.Secundario : Acento = t.Acento
        ' Must run before TextoPrincipal is overwritten, so EstilarLabel can still recognize
        ' labels that carry the outgoing text color.
        TextoPrincipalPrevio = TextoPrincipal
        FondoClaro = t.FondoClaro : TextoPrincipal = t.TextoPrincipal
        Borde = t.Borde : FilaAlterna = t.FilaAlterna
        Peligro = t.Peligro : Alerta = t.Alerta : FondoMdi = t.FondoMdi
    End Sub

    ' Engancha el tema a todos los formularios del MDI, incluidos los que se abran
    ' en el futuro.
    Public Sub Enganchar(mdi As Form)
        ' A missing MDI form is ignored.
        If mdi Is Nothing Then Return
        ' Any exception in the steps below is swallowed, and whatever was already applied stays in
        ' place.
        Try
            If mdi.MainMenuStrip IsNot Nothing Then AplicarMenuStrip(mdi.MainMenuStrip)
            AplicarFondoMdi(mdi)
            ' Cuando se crea un formulario hijo, se le aplica el tema y, al mostrarse,
            ' el ajuste de AjusteDeVentanas.
            For Each ctrl As Control In mdi.Controls
                ' Child forms become controls of the MdiClient when they are shown as MDI
                ' children, so ControlAdded fires for each one. Each call to Enganchar adds
                ' another handler, so it should run once per MDI form.
                Dim cliente = TryCast(ctrl, MdiClient)
                If cliente IsNot Nothing Then
                    AddHandler cliente.ControlAdded, Sub(remitente, e)
                                                         Dim frm = TryCast(e.Control, Form)
                                                         If frm IsNot Nothing Then
                                                             AplicarTema(frm)
                                                             ' The handler is attached to Shown so
                                                             ' AjusteDeVentanas.Aplicar runs only after the form
                                                             ' has been styled and displayed.
                                                             AddHandler frm.Shown, Sub() AjusteDeVentanas.Aplicar(frm)
                                                         End If
                                                     End Sub
                    Exit For
                End If
            Next
            ' Children already open were added before the handler existed, so they are styled here
            ' directly.
            For Each frm As Form In mdi.MdiChildren
                AplicarTema(frm)
            Next
        Catch
        End Try
    End Sub

    ' Muestra el formulario indicado como dialogo, ya con el tema, y aplica el
    ' ajuste de tamano en cuanto se muestra (asi no es necesario modificar cada form).
    Public Function MostrarDialogo(ventana As Form, duenio As IWin32Window) As DialogResult
        ' Styling happens before ShowDialog so the first paint already uses the theme. The call
        ' blocks until the dialog closes and returns its result.
        AplicarTema(ventana)
        AddHandler ventana.Shown, Sub() AjusteDeVentanas.Aplicar(ventana)
        Return ventana.ShowDialog(duenio)
    End Function

    ''' <summary>
    ''' Same steps as Enganchar but without hooks, a null check or exception handling, for
    ''' reapplying a theme after CargarTema; mdi must not be Nothing.
    ''' </summary>
    Public Sub AplicarATodos(mdi As Form)
        If mdi.MainMenuStrip IsNot Nothing Then AplicarMenuStrip(mdi.MainMenuStrip)
        AplicarFondoMdi(mdi)
        For Each frm As Form In mdi.MdiChildren
            AplicarTema(frm)
        Next
    End Sub

    ''' <summary>Devuelve la lista de temas predeterminados del sistema.</summary>
    Public Function TemasPredet() As List(Of TemaConfig)
        ' Builds a new list on every call, with Id 0 for each entry. The first entry matches the
        ' module's initial field values, and all five share the same Peligro and Alerta.
        Return New List(Of TemaConfig) From {
        New TemaConfig() With {
            .Nombre = "Azul marino",
            .EsSistema = True,
            .Primario = Color.FromArgb(23, 42, 74),
            .Secundario = Color.FromArgb(44, 123, 229),
            .Acento = Color.FromArgb(0, 185, 140),
            .FondoClaro = Color.FromArgb(238, 244, 251),
            .TextoPrincipal = Color.FromArgb(31, 41, 55),
            .Borde = Color.FromArgb(203, 213, 225),
            .FilaAlterna = Color.FromArgb(241, 245, 254),
            .Peligro = Color.FromArgb(185, 28, 28),
            .Alerta = Color.FromArgb(217, 119, 6),
            .FondoMdi = Color.FromArgb(220, 230, 241)
        },
        New TemaConfig() With {
            .Nombre = "Carbón",
            .EsSistema = True,
            .Primario = Color.FromArgb(28, 28, 46),
            .Secundario = Color.FromArgb(124, 58, 237),
            .Acento = Color.FromArgb(6, 182, 212),
            .FondoClaro = Color.FromArgb(241, 241, 245),
            .TextoPrincipal = Color.FromArgb(30, 27, 75),
            .Borde = Color.FromArgb(196, 196, 206),
            .FilaAlterna = Color.FromArgb(237, 237, 248),
            .Peligro = Color.FromArgb(185, 28, 28),
            .Alerta = Color.FromArgb(217, 119, 6),
            .FondoMdi = Color.FromArgb(212, 212, 222)
        },
        New TemaConfig() With {
            .Nombre = "Bosque",
            .EsSistema = True,
            .Primario = Color.FromArgb(20, 58, 42),
            .Secundario = Color.FromArgb(22, 163, 74),
            .Acento = Color.FromArgb(234, 88, 12),
            .FondoClaro = Color.FromArgb(240, 253, 244),
            .TextoPrincipal = Color.FromArgb(20, 58, 42),
            .Borde = Color.FromArgb(187, 247, 208),
            .FilaAlterna = Color.FromArgb(220, 252, 231),
            .Peligro = Color.FromArgb(185, 28, 28),
            .Alerta = Color.FromArgb(217, 119, 6),
            .FondoMdi = Color.FromArgb(209, 244, 220)
        },
        New TemaConfig() With {
            .Nombre = "Pizarra",
            .EsSistema = True,
            .Primario = Color.FromArgb(30, 41, 59),
            .Secundario = Color.FromArgb(59, 130, 246),
            .Acento = Color.FromArgb(236, 72, 153),
            .FondoClaro = Color.FromArgb(248, 250, 252),
            .TextoPrincipal = Color.FromArgb(30, 41, 59),
            .Borde = Color.FromArgb(203, 213, 225),
            .FilaAlterna = Color.FromArgb(241, 245, 249),
            .Peligro = Color.FromArgb(185, 28, 28),
            .Alerta = Color.FromArgb(217, 119, 6),
            .FondoMdi = Color.FromArgb(226, 232, 240)
        },
        New TemaConfig() With {
            .Nombre = "Índigo",
            .EsSistema = True,
            .Primario = Color.FromArgb(49, 46, 129),
            .Secundario = Color.FromArgb(99, 102, 241),
            .Acento = Color.FromArgb(245, 158, 11),
            .FondoClaro = Color.FromArgb(238, 242, 255),
            .TextoPrincipal = Color.FromArgb(49, 46, 129),
            .Borde = Color.FromArgb(199, 210, 254),
            .FilaAlterna = Color.FromArgb(224, 231, 255),
            .Peligro = Color.FromArgb(185, 28, 28),
            .Alerta = Color.FromArgb(217, 119, 6),
            .FondoMdi = Color.FromArgb(224, 231, 255)
        }
    }
    End Function

    ''' <summary>Convierte un string hex "#RRGGBB" a Color.</summary>
    Public Function HexAColor(hex As String) As Color
        ' Leading '#' characters are removed before whitespace is trimmed, so " #2C7BE5" keeps its
        ' '#', has length 7 and returns black. "#2C7BE5" gives (44,123,229). Nothing, non-hex
        ' digits or any length other than 6 (short or alpha forms) also give black.
        Try
            hex = hex.TrimStart("#"c).Trim()
            If hex.Length = 6 Then
                Dim r = Convert.ToInt32(hex.Substring(0, 2), 16)
                Dim g = Convert.ToInt32(hex.Substring(2, 2), 16)
                Dim b = Convert.ToInt32(hex.Substring(4, 2), 16)
                Return Color.FromArgb(r, g, b)
            End If
        Catch : End Try
        Return Color.Black
    End Function

    ''' <summary>Convierte un Color a string hex "#RRGGBB".</summary>
    Public Function ColorAHex(c As Color) As String
        ' Writes two uppercase hex digits per channel and drops alpha, so Color.Transparent, which
        ' is (0,255,255,255), comes back from HexAColor as opaque white.
        Return "#" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
    End Function

End Module
