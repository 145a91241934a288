Option Strict On

Module MenuPorPermisos

    ' Mapa entre los nombres reales de las opciones del menú (y botones) y las
    ' claves de permiso, para las opciones que no llevan la clave en su Tag.
    ' Las opciones cuya clave no puede abrir la cuenta actual se ocultan.
    Private ReadOnly Mapa As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"AltaComunidadesToolStripMenuItem", "altaComunidades"},
        {"AltaRutasComunidadesToolStripMenuItem", "equipos"},
        {"AltaUsuariosToolStripMenuItem1", "altaUsuarios"},
        {"ApiConfigToolStripMenuItem", "apiConfig"},
        {"BaulToolStripMenuItem", "baul"},
        {"ClientesAltaToolStripMenuItem", "altaClientes"},
        {"ClientesModificaciónToolStripMenuItem", "modClientes"},
        {"ConsultaToolStripMenuItem", "ConsultaInventario"},
        {"CorteMensualToolStripMenuItem", "corteMensual"},
        {"EquiposRedToolStripMenuItem", "equipos"},
        {"GestionPermisosToolStripMenuItem", "permisos"},
        {"MantenimientoBDToolStripMenuItem", "mantenimientoBD"},
        {"MapaRedToolStripMenuItem", "mapaRed"},
        {"MikrotikConfiguracionToolStripMenuItem", "mikrotikConfig"},
        {"MikrotikDiagnosticoToolStripMenuItem", "mikrotikDiagnostico"},
        {"MikrotikOperacionToolStripMenuItem", "mikrotikPanel"},
        {"MikrotikPendientesToolStripMenuItem", "mikrotikPendientes"},
        {"PagosToolStripMenuItem1", "repCorte"},
        {"PendientesToolStripMenuItem", "RepQuejas"},
        {"PlanesToolStripMenuItem", "planes"},
        {"ProrrogasToolStripMenuItem", "prorrogaPago"},
        {"PruebasConexiónToolStripMenuItem", "pruAnt"},
        {"ReporteClientesToolStripMenuItem", "repCli"},
        {"ReporteDiagnosticosToolStripMenuItem", "repDiagnosticos"},
        {"ReporteEquiposToolStripMenuItem", "repEquipos"},
        {"ReportePagosConsolidadosToolStripMenuItem", "reportePagosConsolidado"},
        {"ReportePagosSimpleToolStripMenuItem", "reportePagosSimple"},
        {"ReportePagosToolStripMenuItem", "repPagMes"},
        {"TiposReporteToolStripMenuItem", "tiposReporte"},
        {"VelocidadesToolStripMenuItem", "mikrotikVelocidades"},
        {"ToolStripButton1", "repCorte"},
        {"ToolStripButton2", "RepQuejas"},
        {"ToolStripButton3", "ConsultaInventario"}
    }

    ' Botones sueltos de la pantalla de clientes, que se identifican solo por
    ' su nombre.
    Private ReadOnly BotonesDeClientes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Button1", "pagoClientes"},
        {"Button2", "IngresosEgresos"},
        {"Button3", "modClientes"},
        {"Button4", "ordenes"},
        {"Button5", "repQueCliente"},
        {"Button6", "repQueClienten"},
        {"Button7", "reiPag"},
        {"Button13", "pagoMesesAdelantados"},
        {"btnDiagnostico", "diagnosticoCliente"}
    }

    ''' <summary>
    ''' Oculta en la ventana todas las opciones para las que esta cuenta no
    ''' tiene permiso.
    ''' </summary>
    Public Sub Aplicar(ventana As Form)
        If ventana Is Nothing Then Exit Sub
        Try
            For Each barra In BarrasDe(ventana)
                For Each item As ToolStripItem In barra.Items
                    AplicarAItem(item)
                Next
                ' Separators are tidied only after every item in the bar has been decided.
                LimpiarSeparadores(barra.Items)
            Next
            ' The name map of loose buttons applies only when the window is a Principal.
            AplicarAControles(ventana, TypeOf ventana Is Principal)
        Catch
        End Try
    End Sub

    Private Function BarrasDe(ventana As Form) As List(Of ToolStrip)
        Dim barras As New List(Of ToolStrip)
        Recolectar(ventana.Controls, barras)
        Return barras
    End Function

    Private Sub Recolectar(controles As Control.ControlCollection, barras As List(Of ToolStrip))
        For Each control As Control In controles
            ' MenuStrip and StatusStrip derive from ToolStrip, so main menus are collected here
            ' too.
            Dim barra = TryCast(control, ToolStrip)
            If barra IsNot Nothing Then barras.Add(barra)
            If control.HasChildren Then Recolectar(control.Controls, barras)
        Next
    End Sub

    Private Sub AplicarAItem(item As ToolStripItem)
        Dim menu = TryCast(item, ToolStripMenuItem)
        If menu IsNot Nothing AndAlso menu.HasDropDownItems Then
            ' Submenus are decided first, so the empty-dropdown check below sees their final state
            ' and nested empty folders collapse upward.
            For Each sub1 As ToolStripItem In menu.DropDownItems
                AplicarAItem(sub1)
            Next
            LimpiarSeparadores(menu.DropDownItems)
        End If

        Dim clave = ClaveDe(item.Tag, item.Name)
        ' Items with no key are never hidden by permission. A hidden item returns early because
        ' its dropdown no longer matters.
        If clave <> "" AndAlso Not Sesion.PuedeAbrir(clave) Then
            item.Available = False
            Return
        End If

        ' Un desplegable sin nada visible se oculta; así no quedan carpetas vacías.
        If menu IsNot Nothing AndAlso menu.HasDropDownItems Then
            ' Available is read instead of Visible because Visible reports False for any item
            ' whose dropdown is not open at this moment.
            If Not menu.DropDownItems.Cast(Of ToolStripItem)() _
                    .Any(Function(h) h.Available AndAlso Not TypeOf h Is ToolStripSeparator) Then menu.Available = False
        End If
    End Sub

    ''' <summary>
    ''' Example: [A hidden, sep1, B, sep2, sep3, C hidden] hides sep1 because nothing is shown
    ''' before it, shows sep2, and hides sep3. At the end sep2 is hidden too because nothing visible
    ''' follows it.
    ''' </summary>
    Private Sub LimpiarSeparadores(items As ToolStripItemCollection)
        ' Un separador solo se muestra si antes de él (desde el separador
        ' anterior) queda algún elemento visible; los demás se ocultan.
        Dim pendiente As Boolean = False
        Dim ultimo As ToolStripSeparator = Nothing
        For Each item As ToolStripItem In items
            Dim sep = TryCast(item, ToolStripSeparator)
            If sep Is Nothing Then
                If item.Available Then pendiente = True
            Else
                sep.Available = pendiente
                ' Only a shown separator can be the trailing one that is hidden at the end.
                If pendiente Then ultimo = sep
                pendiente = False
            End If
        Next
        ' Si al desplegable le quedó un separador al final (p. ej. al ocultarse
        ' el último elemento visible), no se deja colgando.
        If ultimo IsNot Nothing AndAlso Not pendiente Then ultimo.Available = False
    End Sub

    Private Sub AplicarAControles(contenedor As Control, esPantallaDeClientes As Boolean)
        For Each control As Control In contenedor.Controls
            ' Key order: a Tag with perm:, then a Tag equal to a known permission, then a name in
            ' Mapa, and last, for the client buttons, BotonesDeClientes.
            Dim clave = ClaveDe(control.Tag, control.Name)

            ' Botones sueltos de la pantalla de clientes que no tienen clave
            ' propia: se toma la del mapa de botones de clientes.
            If clave = "" AndAlso esPantallaDeClientes AndAlso control.Name IsNot Nothing AndAlso
               BotonesDeClientes.ContainsKey(control.Name) Then
                clave = BotonesDeClientes(control.Name)
            End If

            ' A hidden control's children are not visited. A control that is allowed, or has no
            ' key, still has its children checked.
            If clave <> "" AndAlso Not Sesion.PuedeAbrir(clave) Then
                ' Sin permiso de verlo = no se muestra.
                control.Visible = False
            ElseIf control.HasChildren Then
                AplicarAControles(control, esPantallaDeClientes)
            End If
        Next
    End Sub

    Private Function ClaveDe(etiqueta As Object, nombre As String) As String
        ' 1) Etiquetado a mano con el prefijo "perm:x" tiene prioridad.
        Dim texto = Convert.ToString(If(etiqueta, "")).Trim()
        If texto.StartsWith("perm:", StringComparison.OrdinalIgnoreCase) Then
            ' Substring(5) drops the five-character prefix, so "perm: repCli " gives "repCli".
            Return texto.Substring(5).Trim()
        End If
        ' 2) Etiquetado en el Diseñador: la etiqueta es la clave misma.
        If texto <> "" AndAlso Sesion.Permisos.ContainsKey(texto) Then
            ' A Tag counts as a key only if Sesion.Permisos holds it, so a Tag used for other data
            ' is not taken as a permission.
            Return texto
        End If
        ' 3) Por nombre de control (mapa auxiliar).
        If nombre IsNot Nothing AndAlso Mapa.ContainsKey(nombre) Then
            ' Names match ignoring case. Toolbar buttons share keys with menu options, e.g.
            ' ToolStripButton1 and PagosToolStripMenuItem1 both use repCorte, so both hide
            ' together.
            Return Mapa(nombre)
        End If
        Return ""
    End Function

End Module
