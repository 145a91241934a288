<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MDIParent1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MDIParent1))
        Me.MenuStrip = New System.Windows.Forms.MenuStrip()
        Me.FileMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.PruebasConexiónToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.AltaClientesInternetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClientesAltaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClientesModificaciónToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InvenarioToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConsultaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ComunidadesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AltaComunidadesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AltaRutasComunidadesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FormulariosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MantenimientoBDToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GestionPermisosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AltaUsuariosToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ApiConfigToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GenerarCuentasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReportesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PendientesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PagosToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReportePagosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReportePagosConsolidadosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReporteClientesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReporteEquiposToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReporteDiagnosticosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReportePagosSimpleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MikrotikOperacionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MikrotikPendientesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MikrotikDiagnosticoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MikrotikConfiguracionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CorteMensualToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProrrogasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VelocidadesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MapaRedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EquiposRedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PlanesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TiposReporteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BaulToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip = New System.Windows.Forms.ToolStrip()
        Me.NewToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton3 = New System.Windows.Forms.ToolStripButton()
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.MenuStrip.SuspendLayout()
        Me.ToolStrip.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip
        '
        Me.MenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenu, Me.ReportesToolStripMenuItem, Me.RedToolStripMenuItem, Me.HelpMenu})
        Me.MenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip.Name = "MenuStrip"
        Me.MenuStrip.Size = New System.Drawing.Size(1083, 24)
        Me.MenuStrip.TabIndex = 5
        Me.MenuStrip.Text = "MenuStrip"
        '
        'FileMenu
        '
        Me.FileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewToolStripMenuItem, Me.ToolStripSeparator3, Me.ToolStripSeparator5, Me.PruebasConexiónToolStripMenuItem, Me.ToolStripSeparator4, Me.AltaClientesInternetToolStripMenuItem, Me.InvenarioToolStripMenuItem, Me.ComunidadesToolStripMenuItem, Me.PlanesToolStripMenuItem, Me.TiposReporteToolStripMenuItem, Me.BaulToolStripMenuItem, Me.FormulariosToolStripMenuItem, Me.GenerarCuentasToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.FileMenu.ImageTransparentColor = System.Drawing.SystemColors.ActiveBorder
        Me.FileMenu.Name = "FileMenu"
        Me.FileMenu.Size = New System.Drawing.Size(59, 20)
        Me.FileMenu.Text = "&General"
        '
        'NewToolStripMenuItem
        '
        Me.NewToolStripMenuItem.Image = CType(resources.GetObject("NewToolStripMenuItem.Image"), System.Drawing.Image)
        Me.NewToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Black
        Me.NewToolStripMenuItem.Name = "NewToolStripMenuItem"
        Me.NewToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.NewToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.NewToolStripMenuItem.Text = "&Consulta"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(181, 6)
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(181, 6)
        '
        'RedToolStripMenuItem
        '
        Me.RedToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MikrotikOperacionToolStripMenuItem, Me.MikrotikPendientesToolStripMenuItem, Me.CorteMensualToolStripMenuItem, Me.ProrrogasToolStripMenuItem, Me.MapaRedToolStripMenuItem, Me.EquiposRedToolStripMenuItem, Me.VelocidadesToolStripMenuItem, Me.MikrotikDiagnosticoToolStripMenuItem, Me.MikrotikConfiguracionToolStripMenuItem})
        Me.RedToolStripMenuItem.Name = "RedToolStripMenuItem"
        Me.RedToolStripMenuItem.Size = New System.Drawing.Size(48, 24)
        Me.RedToolStripMenuItem.Text = "&Red"
        '
        'MikrotikOperacionToolStripMenuItem
        '
        Me.MikrotikOperacionToolStripMenuItem.Name = "MikrotikOperacionToolStripMenuItem"
        Me.MikrotikOperacionToolStripMenuItem.Size = New System.Drawing.Size(280, 26)
        Me.MikrotikOperacionToolStripMenuItem.Text = "Router MikroTik (altas, cortes, velocidades)"
        '
        'MikrotikPendientesToolStripMenuItem
        '
        Me.MikrotikPendientesToolStripMenuItem.Name = "MikrotikPendientesToolStripMenuItem"
        Me.MikrotikPendientesToolStripMenuItem.Size = New System.Drawing.Size(280, 26)
        Me.MikrotikPendientesToolStripMenuItem.Text = "Pendientes del router"
        '
        'MikrotikDiagnosticoToolStripMenuItem
        '
        Me.MikrotikDiagnosticoToolStripMenuItem.Name = "MikrotikDiagnosticoToolStripMenuItem"
        Me.MikrotikDiagnosticoToolStripMenuItem.Size = New System.Drawing.Size(280, 26)
        Me.MikrotikDiagnosticoToolStripMenuItem.Text = "Diagnóstico de enlace por comunidad"
        '
        'MikrotikConfiguracionToolStripMenuItem
        '
        Me.MikrotikConfiguracionToolStripMenuItem.Name = "MikrotikConfiguracionToolStripMenuItem"
        Me.MikrotikConfiguracionToolStripMenuItem.Size = New System.Drawing.Size(280, 26)
        Me.MikrotikConfiguracionToolStripMenuItem.Text = "Configuración del router"
        '
        'CorteMensualToolStripMenuItem
        '
        Me.CorteMensualToolStripMenuItem.Name = "CorteMensualToolStripMenuItem"
        Me.CorteMensualToolStripMenuItem.Size = New System.Drawing.Size(280, 26)
        Me.CorteMensualToolStripMenuItem.Text = "Corte del periodo por adeudo"
        '
        'ProrrogasToolStripMenuItem
        '
        Me.ProrrogasToolStripMenuItem.Name = "ProrrogasToolStripMenuItem"
        Me.ProrrogasToolStripMenuItem.Size = New System.Drawing.Size(280, 26)
        Me.ProrrogasToolStripMenuItem.Text = "Prórrogas de pago"
        '
        'VelocidadesToolStripMenuItem
        '
        Me.VelocidadesToolStripMenuItem.Name = "VelocidadesToolStripMenuItem"
        Me.VelocidadesToolStripMenuItem.Size = New System.Drawing.Size(280, 26)
        Me.VelocidadesToolStripMenuItem.Text = "Verificar velocidades contra el router"
        '
        'EquiposRedToolStripMenuItem
        '
        Me.EquiposRedToolStripMenuItem.Name = "EquiposRedToolStripMenuItem"
        Me.EquiposRedToolStripMenuItem.Size = New System.Drawing.Size(280, 26)
        Me.EquiposRedToolStripMenuItem.Text = "Equipos de la red (inventario)"
        '
        'MapaRedToolStripMenuItem
        '
        Me.MapaRedToolStripMenuItem.Name = "MapaRedToolStripMenuItem"
        Me.MapaRedToolStripMenuItem.Size = New System.Drawing.Size(280, 26)
        Me.MapaRedToolStripMenuItem.Text = "Mapa de la red"
        '
        'PlanesToolStripMenuItem
        '
        Me.PlanesToolStripMenuItem.Name = "PlanesToolStripMenuItem"
        Me.PlanesToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.PlanesToolStripMenuItem.Text = "Planes de servicio (cuotas y velocidades)"
        '
        'TiposReporteToolStripMenuItem
        '
        Me.TiposReporteToolStripMenuItem.Name = "TiposReporteToolStripMenuItem"
        Me.TiposReporteToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.TiposReporteToolStripMenuItem.Text = "Tipos de reporte"
        '
        'BaulToolStripMenuItem
        '
        Me.BaulToolStripMenuItem.Name = "BaulToolStripMenuItem"
        Me.BaulToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.BaulToolStripMenuItem.Text = "Bajas permanentes (baúl)"
        '
        'PruebasConexiónToolStripMenuItem
        '
        Me.PruebasConexiónToolStripMenuItem.Name = "PruebasConexiónToolStripMenuItem"
        Me.PruebasConexiónToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.PruebasConexiónToolStripMenuItem.Text = "Pruebas Conexión"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(181, 6)
        '
        'AltaClientesInternetToolStripMenuItem
        '
        Me.AltaClientesInternetToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ClientesAltaToolStripMenuItem, Me.ClientesModificaciónToolStripMenuItem})
        Me.AltaClientesInternetToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.TopRight
        Me.AltaClientesInternetToolStripMenuItem.Name = "AltaClientesInternetToolStripMenuItem"
        Me.AltaClientesInternetToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.AltaClientesInternetToolStripMenuItem.Text = "Clientes"
        '
        'ClientesAltaToolStripMenuItem
        '
        Me.ClientesAltaToolStripMenuItem.Name = "ClientesAltaToolStripMenuItem"
        Me.ClientesAltaToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.ClientesAltaToolStripMenuItem.Text = "Clientes Alta"
        '
        'ClientesModificaciónToolStripMenuItem
        '
        Me.ClientesModificaciónToolStripMenuItem.Name = "ClientesModificaciónToolStripMenuItem"
        Me.ClientesModificaciónToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.ClientesModificaciónToolStripMenuItem.Text = "Clientes Modificación"
        '
        'InvenarioToolStripMenuItem
        '
        Me.InvenarioToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConsultaToolStripMenuItem})
        Me.InvenarioToolStripMenuItem.Name = "InvenarioToolStripMenuItem"
        Me.InvenarioToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.InvenarioToolStripMenuItem.Text = "Invenario"
        '
        'ConsultaToolStripMenuItem
        '
        Me.ConsultaToolStripMenuItem.Name = "ConsultaToolStripMenuItem"
        Me.ConsultaToolStripMenuItem.Size = New System.Drawing.Size(121, 22)
        Me.ConsultaToolStripMenuItem.Text = "Inventario"
        '
        'ComunidadesToolStripMenuItem
        '
        Me.ComunidadesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AltaComunidadesToolStripMenuItem, Me.AltaRutasComunidadesToolStripMenuItem})
        Me.ComunidadesToolStripMenuItem.Name = "ComunidadesToolStripMenuItem"
        Me.ComunidadesToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.ComunidadesToolStripMenuItem.Text = "Comunidades"
        '
        'AltaComunidadesToolStripMenuItem
        '
        Me.AltaComunidadesToolStripMenuItem.Name = "AltaComunidadesToolStripMenuItem"
        Me.AltaComunidadesToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.AltaComunidadesToolStripMenuItem.Text = "Comunidades (alta, cambios y bajas)"
        '
        'AltaRutasComunidadesToolStripMenuItem
        '
        Me.AltaRutasComunidadesToolStripMenuItem.Name = "AltaRutasComunidadesToolStripMenuItem"
        Me.AltaRutasComunidadesToolStripMenuItem.Size = New System.Drawing.Size(204, 22)
        Me.AltaRutasComunidadesToolStripMenuItem.Text = "Rutas de comunidades (ver Equipos de la red)"
        '
        'FormulariosToolStripMenuItem
        '
        Me.FormulariosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MantenimientoBDToolStripMenuItem, Me.GestionPermisosToolStripMenuItem, Me.AltaUsuariosToolStripMenuItem1, Me.ApiConfigToolStripMenuItem})
        Me.FormulariosToolStripMenuItem.Name = "FormulariosToolStripMenuItem"
        Me.FormulariosToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.FormulariosToolStripMenuItem.Text = "Sistema"
        '
        'MantenimientoBDToolStripMenuItem
        '
        Me.MantenimientoBDToolStripMenuItem.Name = "MantenimientoBDToolStripMenuItem"
        Me.MantenimientoBDToolStripMenuItem.Size = New System.Drawing.Size(191, 22)
        Me.MantenimientoBDToolStripMenuItem.Text = "Mantenimiento de BD"
        '
        'GestionPermisosToolStripMenuItem
        '
        Me.GestionPermisosToolStripMenuItem.Name = "GestionPermisosToolStripMenuItem"
        Me.GestionPermisosToolStripMenuItem.Size = New System.Drawing.Size(191, 22)
        Me.GestionPermisosToolStripMenuItem.Text = "Gestion Permisos"
        '
        'AltaUsuariosToolStripMenuItem1
        '
        Me.AltaUsuariosToolStripMenuItem1.Name = "AltaUsuariosToolStripMenuItem1"
        Me.AltaUsuariosToolStripMenuItem1.Size = New System.Drawing.Size(191, 22)
        Me.AltaUsuariosToolStripMenuItem1.Text = "Alta Usuarios"
        '
        'ApiConfigToolStripMenuItem
        '
        Me.ApiConfigToolStripMenuItem.Name = "ApiConfigToolStripMenuItem"
        Me.ApiConfigToolStripMenuItem.Size = New System.Drawing.Size(191, 22)
        Me.ApiConfigToolStripMenuItem.Text = "API (llaves y bitácora)"
        '
        'GenerarCuentasToolStripMenuItem
        '
        Me.GenerarCuentasToolStripMenuItem.Name = "GenerarCuentasToolStripMenuItem"
        Me.GenerarCuentasToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.GenerarCuentasToolStripMenuItem.Text = "Generar cuentas"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(184, 26)
        Me.ExitToolStripMenuItem.Text = "&Salir"
        '
        'ReportesToolStripMenuItem
        '
        Me.ReportesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PendientesToolStripMenuItem, Me.PagosToolStripMenuItem1, Me.ReportePagosToolStripMenuItem, Me.ReportePagosConsolidadosToolStripMenuItem, Me.ReporteClientesToolStripMenuItem, Me.ReporteEquiposToolStripMenuItem, Me.ReporteDiagnosticosToolStripMenuItem, Me.ReportePagosSimpleToolStripMenuItem})
        Me.ReportesToolStripMenuItem.Name = "ReportesToolStripMenuItem"
        Me.ReportesToolStripMenuItem.Size = New System.Drawing.Size(65, 20)
        Me.ReportesToolStripMenuItem.Text = "Reportes"
        '
        'PendientesToolStripMenuItem
        '
        Me.PendientesToolStripMenuItem.Image = CType(resources.GetObject("PendientesToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PendientesToolStripMenuItem.Name = "PendientesToolStripMenuItem"
        Me.PendientesToolStripMenuItem.Size = New System.Drawing.Size(229, 26)
        Me.PendientesToolStripMenuItem.Text = "Pendientes"
        '
        'PagosToolStripMenuItem1
        '
        Me.PagosToolStripMenuItem1.Image = CType(resources.GetObject("PagosToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.PagosToolStripMenuItem1.Name = "PagosToolStripMenuItem1"
        Me.PagosToolStripMenuItem1.Size = New System.Drawing.Size(229, 26)
        Me.PagosToolStripMenuItem1.Text = "Pagos"
        '
        'ReportePagosToolStripMenuItem
        '
        Me.ReportePagosToolStripMenuItem.Name = "ReportePagosToolStripMenuItem"
        Me.ReportePagosToolStripMenuItem.Size = New System.Drawing.Size(229, 26)
        Me.ReportePagosToolStripMenuItem.Text = "Reporte Pagos por Mes"
        '
        'ReportePagosConsolidadosToolStripMenuItem
        '
        Me.ReportePagosConsolidadosToolStripMenuItem.Name = "ReportePagosConsolidadosToolStripMenuItem"
        Me.ReportePagosConsolidadosToolStripMenuItem.Size = New System.Drawing.Size(229, 26)
        Me.ReportePagosConsolidadosToolStripMenuItem.Text = "Reporte Pagos Consolidados"
        '
        'ReporteEquiposToolStripMenuItem
        '
        Me.ReporteEquiposToolStripMenuItem.Name = "ReporteEquiposToolStripMenuItem"
        Me.ReporteEquiposToolStripMenuItem.Size = New System.Drawing.Size(229, 26)
        Me.ReporteEquiposToolStripMenuItem.Text = "Reporte Clientes y equipos"
        '
        'ReporteDiagnosticosToolStripMenuItem
        '
        Me.ReporteDiagnosticosToolStripMenuItem.Name = "ReporteDiagnosticosToolStripMenuItem"
        Me.ReporteDiagnosticosToolStripMenuItem.Size = New System.Drawing.Size(229, 26)
        Me.ReporteDiagnosticosToolStripMenuItem.Text = "Reincidencia de fallas"
        '
        'ReporteClientesToolStripMenuItem
        '
        Me.ReporteClientesToolStripMenuItem.Name = "ReporteClientesToolStripMenuItem"
        Me.ReporteClientesToolStripMenuItem.Size = New System.Drawing.Size(229, 26)
        Me.ReporteClientesToolStripMenuItem.Text = "Reporte Clientes"
        '
        'ReportePagosSimpleToolStripMenuItem
        '
        Me.ReportePagosSimpleToolStripMenuItem.Name = "ReportePagosSimpleToolStripMenuItem"
        Me.ReportePagosSimpleToolStripMenuItem.Size = New System.Drawing.Size(229, 26)
        Me.ReportePagosSimpleToolStripMenuItem.Text = "Reporte Pagos Simple"
        '
        'HelpMenu
        '
        Me.HelpMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripSeparator8, Me.AboutToolStripMenuItem})
        Me.HelpMenu.Name = "HelpMenu"
        Me.HelpMenu.Size = New System.Drawing.Size(53, 20)
        Me.HelpMenu.Text = "Ay&uda"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(177, 6)
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.AboutToolStripMenuItem.Text = "&Acerca de..."
        '
        'ToolStrip
        '
        Me.ToolStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewToolStripButton, Me.ToolStripSeparator1, Me.ToolStripButton1, Me.ToolStripButton2, Me.ToolStripButton3})
        Me.ToolStrip.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.Size = New System.Drawing.Size(1083, 27)
        Me.ToolStrip.TabIndex = 6
        Me.ToolStrip.Text = "ToolStrip"
        '
        'NewToolStripButton
        '
        Me.NewToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NewToolStripButton.Image = CType(resources.GetObject("NewToolStripButton.Image"), System.Drawing.Image)
        Me.NewToolStripButton.ImageTransparentColor = System.Drawing.Color.Black
        Me.NewToolStripButton.Name = "NewToolStripButton"
        Me.NewToolStripButton.Size = New System.Drawing.Size(24, 24)
        Me.NewToolStripButton.Text = "Consulta Clientes"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 27)
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(24, 24)
        Me.ToolStripButton1.Text = "Corte de Caja"
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton2.Image = CType(resources.GetObject("ToolStripButton2.Image"), System.Drawing.Image)
        Me.ToolStripButton2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton2.Name = "ToolStripButton2"
        Me.ToolStripButton2.Size = New System.Drawing.Size(24, 24)
        Me.ToolStripButton2.Text = "Quejas Clientes"
        '
        'ToolStripButton3
        '
        Me.ToolStripButton3.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton3.Image = CType(resources.GetObject("ToolStripButton3.Image"), System.Drawing.Image)
        Me.ToolStripButton3.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton3.Name = "ToolStripButton3"
        Me.ToolStripButton3.Size = New System.Drawing.Size(24, 24)
        Me.ToolStripButton3.Text = "Inventario"
        '
        'StatusStrip
        '
        Me.StatusStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 553)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(1083, 22)
        Me.StatusStrip.TabIndex = 7
        Me.StatusStrip.Text = "StatusStrip"
        '
        'ToolStripStatusLabel
        '
        Me.ToolStripStatusLabel.Name = "ToolStripStatusLabel"
        Me.ToolStripStatusLabel.Size = New System.Drawing.Size(42, 17)
        Me.ToolStripStatusLabel.Text = "Estado"
        '
        'MDIParent1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(1083, 575)
        Me.Controls.Add(Me.ToolStrip)
        Me.Controls.Add(Me.MenuStrip)
        Me.Controls.Add(Me.StatusStrip)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip
        Me.Name = "MDIParent1"
        Me.Text = "SISTEMA INFORMATICO ADMINISTRATIVO"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.MenuStrip.ResumeLayout(False)
        Me.MenuStrip.PerformLayout()
        Me.ToolStrip.ResumeLayout(False)
        Me.ToolStrip.PerformLayout()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents HelpMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents ToolStripStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents NewToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents NewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ReportesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PendientesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PagosToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripButton2 As System.Windows.Forms.ToolStripButton
    Friend WithEvents AltaClientesInternetToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GenerarCuentasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReportePagosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InvenarioToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConsultaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripButton3 As System.Windows.Forms.ToolStripButton
    Friend WithEvents FormulariosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MantenimientoBDToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReportePagosConsolidadosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReporteClientesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReporteEquiposToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReporteDiagnosticosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClientesAltaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClientesModificaciónToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GestionPermisosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ApiConfigToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AltaUsuariosToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ComunidadesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AltaComunidadesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AltaRutasComunidadesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PruebasConexiónToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReportePagosSimpleToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MikrotikOperacionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MikrotikPendientesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MikrotikDiagnosticoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MikrotikConfiguracionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CorteMensualToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ProrrogasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VelocidadesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MapaRedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EquiposRedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PlanesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TiposReporteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BaulToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
