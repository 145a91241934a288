''' <summary>
''' Catálogo de las pantallas que se abren con permiso: una entrada por cada
''' clave que el programa revisa (Sesion.PuedeAbrir / AbrirFormularioConPermiso,
''' MenuPorPermisos). Al entrar, Sesion.SincronizarCatalogoFormularios lo vuelca
''' a la tabla formularios y PerfilesUsuario.AplicarPermisos reparte los permisos
''' según el perfil. Nombre es la clave (nombre_formulario) y Descripcion lo que
''' ve el administrador en la pantalla de permisos.
''' </summary>
Public Module CatalogoFormularios

    ''' <summary>
    ''' Each Nombre is the key kept in nombre_formulario, so it has to stay spelled and cased
    ''' exactly as the permission checks use it. The keys mix casing styles (altainventario,
    ''' ConsultaInventario, RepQuejas) and are used as written. Keys that differ only by a trailing
    ''' letter, such as modClientes and modClientesn or repQueCliente and repQueClienten, are
    ''' separate screens with separate permissions. Adding a screen means adding one pair here.
    ''' Descripcion is only the text the administrator reads in the permissions screen.
    ''' </summary>
    Public ReadOnly Formularios As New List(Of (Nombre As String, Descripcion As String)) From {
        ("altaClientes", "Clientes Alta"),
        ("modClientes", "Clientes Modificación"),
        ("altaContrato", "Alta de cliente y contrato"),
        ("pruAnt", "Pruebas Conexión"),
        ("ConsultaInventario", "Inventario (consulta y movimientos)"),
        ("altainventario", "Inventario: ficha del artículo (alta y cambios)"),
        ("altaComunidades", "Comunidades (alta, cambios y bajas)"),
        ("planes", "Planes de servicio (cuotas y velocidades)"),
        ("tiposReporte", "Tipos de reporte"),
        ("baul", "Bajas permanentes (baúl)"),
        ("mantenimientoBD", "Mantenimiento de BD"),
        ("permisos", "Gestión Permisos"),
        ("altaUsuarios", "Alta Usuarios"),
        ("apiConfig", "API (llaves y bitácora)"),
        ("empresaConfig", "Datos de la empresa"),
        ("contratoPlantilla", "Texto del contrato"),
        ("RepQuejas", "Reportes pendientes (quejas de clientes)"),
        ("repCorte", "Corte de caja (entrega de efectivo)"),
        ("repPagMes", "Reporte Pagos por Mes"),
        ("reportePagosSimple", "Reporte Pagos Simple"),
        ("reportePagosConsolidado", "Reporte Pagos Consolidados"),
        ("repCli", "Reporte Clientes"),
        ("repEquipos", "Reporte Clientes y equipos"),
        ("repDiagnosticos", "Reincidencia de fallas"),
        ("resumenMensual", "Resumen mensual (cobros y gastos)"),
        ("cajaGeneral", "Movimientos de caja (capturar, corregir y cancelar)"),
        ("moverPago", "Mover un pago al cliente correcto"),
        ("conciliacionBancaria", "Conciliación bancaria"),
        ("cuentasPago", "Cuentas para pagos"),
        ("mikrotikPanel", "Router MikroTik (altas, cortes, velocidades)"),
        ("mikrotikPendientes", "Pendientes del router"),
        ("corteMensual", "Corte del periodo por adeudo"),
        ("prorrogaPago", "Prórrogas de pago"),
        ("mapaRed", "Mapa de la red"),
        ("equipos", "Equipos de la red (inventario)"),
        ("mikrotikVelocidades", "Verificar velocidades contra el router"),
        ("mikrotikDiagnostico", "Diagnóstico de enlace por comunidad"),
        ("mikrotikConfig", "Configuración del router"),
        ("equiposApagados", "Equipos apagados (revisión de clientes)"),
        ("monitoreoRed", "Monitoreo en vivo (en línea e incidencias)"),
        ("pagoClientes", "Pagar (cobro de recibos y corrección de la forma de pago)"),
        ("IngresosEgresos", "Agregar Ingresos/Egresos"),
        ("ordenes", "Generar Ordenes"),
        ("repQueCliente", "Reportes del cliente"),
        ("reiPag", "Estado de cuenta"),
        ("pagoMesesAdelantados", "Pago meses adelantados"),
        ("diagnosticoCliente", "Diagnóstico del cliente"),
        ("repQueClienten", "Clientes Soluciones: reportes"),
        ("modClientesn", "Clientes Soluciones: datos del cliente")}

End Module
