Option Strict On

''' <summary>
''' Acomoda las ventanas hijas (formularios MDI) para que se adapten al tamaño
''' del Panel Principal.
'''
''' Regla general: un control neutral (paneles, labels, etc.) conserva su tamaño
''' original y su anclaje. Los controles estirables (DataGridView, TabControl,
''' controles de reportes, etc.) se anclan a la derecha y abajo cuando no tienen
''' otro control que se los impida, para llenar el espacio disponible.
'''
''' Las ventanas que hayan sido reacomodadas a mano llevan el valor
''' "layout-propio" en su Tag; esas quedan intactas.
''' </summary>
Public Module AjusteDeVentanas

    ''' <summary>
    ''' Valor que se pone en el Tag de una ventana para que el ajuste automático
    ''' la deje intacta (porque ya fue acomodada manualmente).
    ''' </summary>
    Public Const LayoutPropio As String = "layout-propio"

    Private ReadOnly SoloTopLeft As AnchorStyles = AnchorStyles.Top Or AnchorStyles.Left

    Public Sub Aplicar(ventana As Form)
        If ventana Is Nothing Then Exit Sub
        If String.Equals(Convert.ToString(ventana.Tag), LayoutPropio, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        Try
            Acomodar(ventana)
        Catch
        End Try
    End Sub

    Private Sub Acomodar(contenedor As Control)
        ' Docked controls are left out because Dock overrides Anchor. They are neither changed nor
        ' counted as neighbours of other controls.
        Dim hijos = contenedor.Controls.Cast(Of Control)() _
            .Where(Function(c) c.Dock = DockStyle.None).ToList()

        ' Columnas: un estirable que no tiene ningún control hermano a su
        ' derecha (en la misma franja vertical) se ancla también a la derecha.
        Dim columnas = hijos.Where(Function(c) c.Anchor = SoloTopLeft).ToList()
        For Each c In columnas.Where(Function(x) EsEstirable(x))
            ' The 4 px margin still counts a sibling that overlaps slightly. With c.Right = 300, a
            ' control at Left 297 blocks the right anchor.
            If Not hijos.Any(Function(o) o IsNot c AndAlso o.Left >= c.Right - 4 AndAlso SeCruzanEnVertical(o, c)) Then
                c.Anchor = SoloTopLeft Or AnchorStyles.Right
            End If
        Next

        ' Renglones: el estirable más grande se ancla también abajo si no tiene
        ' nada debajo; si debajo solo hay controles chicos no estirables, esos
        ' se anclan abajo a la izquierda y el grande se estira hacia abajo.
        Dim renglones = columnas.Where(Function(c) EsEstirable(c))
        ' Width and Height are widened to Long so the area cannot overflow Integer. Candidates
        ' come from the list taken before the right anchors were set, so a grid just anchored
        ' right can still be chosen. Bottom is added to its anchor and does not replace it.
        Dim dominante = renglones.OrderByDescending(Function(c) CLng(c.Width) * c.Height).FirstOrDefault()
        If dominante IsNot Nothing Then
            ' "Below" ignores horizontal position: any control whose Top is at least Bottom - 4
            ' counts, even one off to the side.
            Dim masAbajo = hijos.Where(Function(o) o IsNot dominante AndAlso o.Top >= dominante.Bottom - 4).ToList()
            If masAbajo.Count = 0 Then
                dominante.Anchor = dominante.Anchor Or AnchorStyles.Bottom
            ElseIf Not masAbajo.Any(Function(o) EsEstirable(o) OrElse o.Height >= 60) Then
                For Each c In masAbajo
                    ' Controls with a custom anchor keep it; only the default Top|Left is
                    ' switched.
                    If c.Anchor = SoloTopLeft Then
                        c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
                    End If
                Next
                dominante.Anchor = dominante.Anchor Or AnchorStyles.Bottom
            End If
        End If

        ' Los controles que tienen hijos se acomodan con la misma regla.
        For Each c In contenedor.Controls.Cast(Of Control)()
            ' This walks every child, docked ones included, because only the anchoring above skips
            ' them.
            If c.Controls.Count > 0 Then Acomodar(c)
        Next
    End Sub

    Private Function EsEstirable(control As Control) As Boolean
        If TypeOf control Is DataGridView OrElse TypeOf control Is TabControl OrElse
           TypeOf control Is ListBox OrElse TypeOf control Is ListView OrElse
           TypeOf control Is TreeView OrElse TypeOf control Is RichTextBox Then Return True
        Dim tipo = control.GetType().Name
        Return tipo.Contains("ReportViewer") OrElse tipo.Contains("CrystalReportViewer")
    End Function

    Private Function SeCruzanEnVertical(uno As Control, otro As Control) As Boolean
        Return uno.Top < otro.Bottom AndAlso otro.Top < uno.Bottom
    End Function

End Module
