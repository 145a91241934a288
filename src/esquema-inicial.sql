-- Esquema inicial de la base del sistema.
-- InicializadorBase.CrearBase lo corre completo (MySqlScript) sobre una base nueva, y
-- EstructuraBD lo lee para revisar que a una base existente no le falten tablas ni columnas.
-- Cada tabla lleva una columna por renglón, entre comillas invertidas.
--
-- Las tablas que el programa crea solo (sus rutinas Asegurar) no van aquí, salvo las que
-- alguna pantalla lee antes de que su rutina haya corrido; esas van con la misma definición
-- que les da el programa.

-- ------------------------------------------------------------------
-- Usuarios, permisos y accesos
-- ------------------------------------------------------------------

CREATE TABLE `usuarios` (
  `id` int NOT NULL AUTO_INCREMENT,
  `nombre` varchar(60) DEFAULT NULL,
  `usuario` varchar(60) NOT NULL,
  `password_hash` varchar(64) NOT NULL,
  `perfil` varchar(20) NOT NULL DEFAULT 'ADMIN' COMMENT 'ADMIN | COLABORADOR (ver PerfilesUsuario.vb)',
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `formularios` (
  `id` int NOT NULL AUTO_INCREMENT,
  `nombre_formulario` varchar(60) NOT NULL,
  `descripcion` varchar(255) DEFAULT NULL,
  PRIMARY KEY (`id`),
  UNIQUE KEY `uq_formularios_nombre` (`nombre_formulario`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `permisos` (
  `id` int NOT NULL AUTO_INCREMENT,
  `usuario_id` int NOT NULL,
  `formulario_id` int NOT NULL,
  `puede_abrir` tinyint(1) NOT NULL DEFAULT '1',
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `log_login` (
  `id` int NOT NULL AUTO_INCREMENT,
  `fecha` datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  `usuario_nombre` varchar(60) DEFAULT NULL,
  `ip_origen` varchar(45) DEFAULT NULL,
  `dispositivo` varchar(255) DEFAULT NULL,
  `exito` tinyint(1) NOT NULL DEFAULT '0',
  `motivo_fallo` varchar(255) DEFAULT NULL,
  `version_app` varchar(20) DEFAULT NULL COMMENT 'Version del programa con que se entro',
  `esquema_bd` int DEFAULT NULL COMMENT 'Esquema que traia la base en ese momento',
  `esquema_requerido` int DEFAULT NULL COMMENT 'Esquema que pedia el programa',
  `base_datos` varchar(120) DEFAULT NULL COMMENT 'Servidor y base contra los que se entro',
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `configuracion` (
  `clave` varchar(60) NOT NULL,
  `valor` varchar(255) NOT NULL,
  `descripcion` varchar(255) DEFAULT NULL COMMENT 'Qué significa, en palabras',
  `fecha` datetime NOT NULL COMMENT 'Cuándo se cambió por última vez',
  `usuario` varchar(60) DEFAULT NULL COMMENT 'Quién lo cambió',
  `secreto` tinyint(1) NOT NULL DEFAULT 0 COMMENT 'El valor está cifrado',
  PRIMARY KEY (`clave`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `api_token` (
  `id` int NOT NULL AUTO_INCREMENT,
  `nombre` varchar(60) NOT NULL,
  `token_hash` varchar(64) NOT NULL,
  `creado` datetime NOT NULL,
  `revocado` datetime DEFAULT NULL,
  `ultima_ip` varchar(45) DEFAULT NULL,
  `ultimo_uso` datetime DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `api_bitacora` (
  `id` int NOT NULL AUTO_INCREMENT,
  `fecha` datetime NOT NULL,
  `token_id` int DEFAULT NULL,
  `endpoint` varchar(120) DEFAULT NULL,
  `cliente_id` int DEFAULT NULL,
  `simulado` tinyint(1) NOT NULL DEFAULT '0',
  `http_codigo` int DEFAULT NULL,
  `resultado` varchar(255) DEFAULT NULL,
  `intento_id` varchar(64) DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- ------------------------------------------------------------------
-- Clientes y sus catálogos
-- ------------------------------------------------------------------

CREATE TABLE `comunidad` (
  `id` int NOT NULL AUTO_INCREMENT,
  `descripcion` varchar(45) NOT NULL,
  `estatus` int DEFAULT '1',
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `rutasComunidad` (
  `id` int NOT NULL AUTO_INCREMENT,
  `id_comunidad` int NOT NULL,
  `descripcion` varchar(60) DEFAULT NULL,
  `orden` int DEFAULT NULL,
  `ip` varchar(20) DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `tiposcliente` (
  `id` int NOT NULL AUTO_INCREMENT,
  `descripcion` varchar(45) NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- El id no es consecutivo: NumeracionClientes da de alta con el hueco más bajo.
CREATE TABLE `cliente` (
  `id` int NOT NULL AUTO_INCREMENT,
  `nombre` varchar(60) DEFAULT NULL,
  `direccion` varchar(80) DEFAULT NULL,
  `telefono` varchar(20) DEFAULT NULL,
  `celular` varchar(20) DEFAULT NULL,
  `email` varchar(45) DEFAULT NULL,
  `observaciones` longtext,
  `id_comunidad` int DEFAULT NULL,
  `id_tiposcliente` int DEFAULT NULL,
  `contrato` tinyint(1) NOT NULL DEFAULT '0',
  `documentos` tinyint(1) NOT NULL DEFAULT '0',
  `comprobante` tinyint(1) NOT NULL DEFAULT '0',
  `fecha_alta` date DEFAULT NULL,
  `ult_pago` date DEFAULT NULL,
  `estatus` int NOT NULL DEFAULT '1' COMMENT '0 baja | 1 activo | 2 pendiente de instalar',
  `cantidad` decimal(10,2) DEFAULT NULL COMMENT 'Cuota mensual',
  `ip` varchar(20) DEFAULT NULL,
  `plan_id` int DEFAULT NULL COMMENT 'Plan contratado',
  `mac` varchar(20) DEFAULT NULL COMMENT 'MAC del equipo del cliente, para el lease fijo',
  `usuario_mk` varchar(60) DEFAULT NULL COMMENT 'Identificador del cliente en el router (usuario hotspot / secret PPPoE)',
  `velocidad_subida` varchar(10) DEFAULT NULL COMMENT 'Velocidad de subida contratada, formato RouterOS (5M)',
  `velocidad_bajada` varchar(10) DEFAULT NULL COMMENT 'Velocidad de bajada contratada, formato RouterOS (10M)',
  `emisor_id` int DEFAULT NULL COMMENT 'Emisor del que cuelga el cliente (comunidad_dispositivo.id)',
  `tipo_persona` varchar(10) DEFAULT NULL COMMENT 'FISICA | MORAL',
  `rfc` varchar(20) DEFAULT NULL,
  `representante_legal` varchar(120) DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- CatalogoPlanes la crea sin tipo_id; AjustePlan filtra los planes por tipo de cliente.
CREATE TABLE `plan_servicio` (
  `id` int NOT NULL AUTO_INCREMENT,
  `nombre` varchar(60) NOT NULL,
  `tarifa` decimal(10,2) NOT NULL,
  `velocidad_subida` varchar(10) NOT NULL,
  `velocidad_bajada` varchar(10) NOT NULL,
  `activo` tinyint(1) NOT NULL DEFAULT '1',
  `notas` varchar(255) DEFAULT NULL,
  `tipo_id` int DEFAULT NULL COMMENT 'tiposcliente.id al que se ofrece; NULL = a todos',
  PRIMARY KEY (`id`),
  UNIQUE KEY `uq_plan_nombre` (`nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `plan_ajuste` (
  `id` int NOT NULL AUTO_INCREMENT,
  `fecha` datetime NOT NULL,
  `usuario` varchar(60) DEFAULT NULL,
  `cliente_id` int NOT NULL,
  `nombre` varchar(120) DEFAULT NULL,
  `plan_antes` int DEFAULT NULL,
  `plan_despues` int DEFAULT NULL,
  `cuota_antes` decimal(10,2) DEFAULT NULL,
  `cuota_despues` decimal(10,2) DEFAULT NULL,
  `bajada_antes` varchar(10) DEFAULT NULL,
  `subida_antes` varchar(10) DEFAULT NULL,
  `bajada_despues` varchar(10) DEFAULT NULL,
  `subida_despues` varchar(10) DEFAULT NULL,
  `es_bajada` tinyint(1) NOT NULL DEFAULT '0',
  `motivo` varchar(255) DEFAULT NULL,
  `estado` varchar(12) NOT NULL DEFAULT 'PENDIENTE',
  `avisado` tinyint(1) NOT NULL DEFAULT '0',
  `fecha_resolucion` datetime DEFAULT NULL,
  `cargos_tocados` int DEFAULT NULL,
  `detalle` varchar(255) DEFAULT NULL,
  `mensaje` text,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ------------------------------------------------------------------
-- Cobros y caja
-- ------------------------------------------------------------------

-- El id 1 es el efectivo (CorteEntrega.FormaEfectivo).
CREATE TABLE `formapagos` (
  `id` int NOT NULL AUTO_INCREMENT,
  `descripcion` varchar(45) NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- Un renglón por cargo mensual; fecha_pago NULL = sin pagar.
CREATE TABLE `pagos` (
  `id` int NOT NULL AUTO_INCREMENT,
  `cliente_id` int NOT NULL,
  `fecha_cargo` date NOT NULL,
  `cantidad` decimal(10,2) DEFAULT NULL,
  `fecha_pago` date DEFAULT NULL,
  `forma_pago` int DEFAULT NULL COMMENT 'formapagos.id',
  `impreso` char(1) DEFAULT NULL,
  `descuento_monto` decimal(10,2) NOT NULL DEFAULT 0,
  `descuento_dias` int NOT NULL DEFAULT 0,
  `corte_caja_id` int DEFAULT NULL COMMENT 'caja_entrega.id del corte que lo selló',
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- Copia de pagos para el baúl (ArchivoClientes): archivo_id y luego las columnas de pagos
-- en el mismo orden. CorteEntrega la lee aunque no se haya archivado a nadie.
CREATE TABLE `pagos_archivo` (
  `archivo_id` int NOT NULL,
  `id` int NOT NULL,
  `cliente_id` int NOT NULL,
  `fecha_cargo` date NOT NULL,
  `cantidad` decimal(10,2) DEFAULT NULL,
  `fecha_pago` date DEFAULT NULL,
  `forma_pago` int DEFAULT NULL,
  `impreso` char(1) DEFAULT NULL,
  `descuento_monto` decimal(10,2) NOT NULL DEFAULT 0,
  `descuento_dias` int NOT NULL DEFAULT 0,
  `corte_caja_id` int DEFAULT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- tipo 1 = ingreso; cualquier otro, egreso (se guarda en negativo).
CREATE TABLE `gastos_concepto` (
  `id` int NOT NULL AUTO_INCREMENT,
  `descripcion` varchar(60) NOT NULL,
  `tipo` int DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `entradassalidas` (
  `id` int NOT NULL AUTO_INCREMENT,
  `cliente_id` int DEFAULT NULL,
  `nombre` varchar(60) DEFAULT NULL,
  `beneficiario` varchar(60) DEFAULT NULL,
  `direccion` varchar(80) DEFAULT NULL,
  `telefono` varchar(20) DEFAULT NULL,
  `celular` varchar(20) DEFAULT NULL,
  `comunidad` varchar(45) DEFAULT NULL,
  `concepto_id` int DEFAULT NULL,
  `cantidad` decimal(10,2) NOT NULL DEFAULT 0,
  `descripcion` text,
  `fecha` datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  `corte_caja_id` int DEFAULT NULL COMMENT 'caja_entrega.id del corte que lo selló',
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- Copia de entradassalidas para el baúl, como pagos_archivo.
CREATE TABLE `entradassalidas_archivo` (
  `archivo_id` int NOT NULL,
  `id` int NOT NULL,
  `cliente_id` int DEFAULT NULL,
  `nombre` varchar(60) DEFAULT NULL,
  `beneficiario` varchar(60) DEFAULT NULL,
  `direccion` varchar(80) DEFAULT NULL,
  `telefono` varchar(20) DEFAULT NULL,
  `celular` varchar(20) DEFAULT NULL,
  `comunidad` varchar(45) DEFAULT NULL,
  `concepto_id` int DEFAULT NULL,
  `cantidad` decimal(10,2) NOT NULL DEFAULT 0,
  `descripcion` text,
  `fecha` datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  `corte_caja_id` int DEFAULT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `caja_entrega` (
  `id` int NOT NULL AUTO_INCREMENT,
  `fecha` datetime NOT NULL,
  `usuario` varchar(60) DEFAULT NULL,
  `entrega` varchar(80) DEFAULT NULL,
  `fondo_anterior` decimal(12,2) NOT NULL DEFAULT 0,
  `cobros_efectivo` decimal(12,2) DEFAULT NULL,
  `cobros_cuantos` int DEFAULT NULL,
  `ingresos` decimal(12,2) DEFAULT NULL,
  `ingresos_cuantos` int DEFAULT NULL,
  `gastos` decimal(12,2) DEFAULT NULL,
  `gastos_cuantos` int DEFAULT NULL,
  `debe_haber` decimal(12,2) DEFAULT NULL,
  `entregado` decimal(12,2) NOT NULL DEFAULT 0,
  `queda_en_caja` decimal(12,2) NOT NULL DEFAULT 0,
  `diferencia` decimal(12,2) DEFAULT NULL,
  `nota` varchar(255) DEFAULT NULL,
  `es_arranque` tinyint(1) NOT NULL DEFAULT '0',
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `caja_correccion` (
  `id` int NOT NULL AUTO_INCREMENT,
  `fecha` datetime NOT NULL,
  `usuario` varchar(60) DEFAULT NULL,
  `movimiento_id` int NOT NULL COMMENT 'entradassalidas.id',
  `cliente_id` int DEFAULT NULL,
  `nombre` varchar(120) DEFAULT NULL,
  `concepto` varchar(120) DEFAULT NULL,
  `accion` varchar(12) NOT NULL COMMENT 'CORREGIDO | CANCELADO',
  `importe_antes` decimal(10,2) DEFAULT NULL,
  `importe_despues` decimal(10,2) DEFAULT NULL,
  `fecha_movimiento` datetime DEFAULT NULL,
  `motivo` varchar(255) DEFAULT NULL,
  `estado` varchar(12) NOT NULL DEFAULT 'APLICADO',
  `avisado` tinyint(1) NOT NULL DEFAULT '0',
  `fecha_resolucion` datetime DEFAULT NULL,
  `mensaje` text,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `forma_correccion` (
  `id` int NOT NULL AUTO_INCREMENT,
  `fecha` datetime NOT NULL,
  `usuario` varchar(60) DEFAULT NULL,
  `cliente_id` int NOT NULL,
  `nombre` varchar(120) DEFAULT NULL,
  `pagos_ids` varchar(255) NOT NULL COMMENT 'Los renglones de pagos corregidos',
  `fecha_pago` date DEFAULT NULL,
  `importe` decimal(10,2) DEFAULT NULL,
  `forma_antes` int DEFAULT NULL,
  `forma_antes_txt` varchar(60) DEFAULT NULL,
  `forma_despues` int DEFAULT NULL,
  `forma_despues_txt` varchar(60) DEFAULT NULL,
  `folio` varchar(60) DEFAULT NULL,
  `banco` varchar(60) DEFAULT NULL,
  `tiene_comprobante` tinyint(1) NOT NULL DEFAULT '0',
  `motivo` varchar(255) DEFAULT NULL,
  `estado` varchar(12) NOT NULL DEFAULT 'APLICADO',
  `avisado` tinyint(1) NOT NULL DEFAULT '0',
  `fecha_resolucion` datetime DEFAULT NULL,
  `mensaje` text,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Misma definición que le da ReferenciaPago.Asegurar (con sus columnas añadidas):
-- CorreccionFormaPago y ComprobantePago la leen sin pasar por él.
CREATE TABLE `pago_referencia` (
  `id` int NOT NULL AUTO_INCREMENT,
  `pago_id` int NULL COMMENT 'pagos.id del recibo cobrado',
  `cliente_id` int DEFAULT NULL,
  `forma_pago` int DEFAULT NULL,
  `folio` varchar(40) NOT NULL COMMENT 'Folio de operacion del banco o de OXXO',
  `fecha_operacion` datetime DEFAULT NULL,
  `cuenta_abono` varchar(20) DEFAULT NULL COMMENT 'Ultimos digitos de la cuenta que recibio',
  `descripcion` varchar(120) DEFAULT NULL COMMENT 'Lo que escribio el cliente en el concepto',
  `tienda` varchar(60) DEFAULT NULL COMMENT 'Tienda OXXO donde se hizo el deposito',
  `importe` decimal(10,2) DEFAULT NULL,
  `capturado` datetime NOT NULL,
  `usuario` varchar(60) DEFAULT NULL,
  `conciliado` tinyint(1) NOT NULL DEFAULT '0',
  `fecha_conciliacion` datetime DEFAULT NULL,
  `usuario_concilia` varchar(60) DEFAULT NULL,
  `nota` varchar(255) DEFAULT NULL,
  `entrada_id` int DEFAULT NULL COMMENT 'entradassalidas.id cuando el cobro no es una mensualidad',
  `importe_deposito` decimal(10,2) DEFAULT NULL COMMENT 'Total del comprobante; puede cubrir a varios clientes',
  `comprobante` varchar(80) DEFAULT NULL COMMENT 'Archivo de la imagen del comprobante (sha256.jpg): 64 del sha256 mas .jpg',
  `comprobante_subido` datetime DEFAULT NULL,
  `comprobante_por` varchar(60) DEFAULT NULL,
  PRIMARY KEY (`id`),
  KEY `idx_referencia_pago` (`pago_id`),
  KEY `idx_referencia_cliente` (`cliente_id`),
  KEY `idx_referencia_pendiente` (`conciliado`, `fecha_operacion`),
  KEY `idx_referencia_folio` (`folio`),
  KEY `idx_referencia_entrada` (`entrada_id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `dias_festivos` (
  `id` int NOT NULL AUTO_INCREMENT,
  `fecha` date NOT NULL,
  `descripcion` varchar(100) NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- Misma definición que le da Prorrogas.Asegurar: la lista de clientes (Principal) la lee
-- antes de que nada la haya creado.
CREATE TABLE `prorroga_pago` (
  `id` int NOT NULL AUTO_INCREMENT,
  `cliente_id` int NOT NULL,
  `periodo` date NOT NULL COMMENT 'Cargo del periodo al que se le dio la prórroga',
  `dias` int NOT NULL,
  `fecha_otorga` datetime NOT NULL,
  `vence` date NOT NULL COMMENT 'Último día en que no se le corta',
  `motivo` varchar(255) DEFAULT NULL,
  `usuario` varchar(60) DEFAULT NULL,
  `cancelada` tinyint(1) NOT NULL DEFAULT '0',
  `fecha_cancela` datetime DEFAULT NULL,
  `usuario_cancela` varchar(60) DEFAULT NULL,
  PRIMARY KEY (`id`),
  KEY `idx_prorroga_vigencia` (`cliente_id`, `cancelada`, `vence`),
  KEY `idx_prorroga_periodo` (`periodo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- ------------------------------------------------------------------
-- Reportes (quejas) y órdenes de trabajo
-- ------------------------------------------------------------------

-- status: 0 sin atender | 1 en seguimiento | 2 terminado.
CREATE TABLE `reporte` (
  `id` int NOT NULL AUTO_INCREMENT,
  `cliente_id` int DEFAULT NULL,
  `detalles` text,
  `fecha_alta` datetime DEFAULT CURRENT_TIMESTAMP,
  `fecha_cierre` datetime DEFAULT NULL,
  `respuesta` text,
  `status` int NOT NULL DEFAULT '0',
  `tipo_id` int DEFAULT NULL COMMENT 'reporte_tipo.id',
  `pendiente` varchar(160) DEFAULT NULL COMMENT 'Que falta para poder cerrarlo',
  `fecha_movimiento` datetime DEFAULT NULL COMMENT 'Ultima vez que se le hizo algo',
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- Misma definición que le da ReporteTipos.Asegurar (que también la siembra): el cargo del
-- mes (modelo.GenerarCargos) la consulta al entrar, antes que nada la cree.
CREATE TABLE `reporte_tipo` (
  `id` int NOT NULL AUTO_INCREMENT,
  `clave` varchar(30) DEFAULT NULL COMMENT 'Clave fija de los tipos con comportamiento propio. NULL en los que se dan de alta a mano.',
  `descripcion` varchar(60) NOT NULL,
  `orden` int NOT NULL DEFAULT '100',
  `activo` tinyint(1) NOT NULL DEFAULT '1',
  `notas` varchar(255) DEFAULT NULL,
  PRIMARY KEY (`id`),
  UNIQUE KEY `uq_reporte_tipo_clave` (`clave`),
  UNIQUE KEY `uq_reporte_tipo_descripcion` (`descripcion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- Misma definición que le da SeguimientoReportes.Asegurar; la lee vista_reportes.
CREATE TABLE `reporte_seguimiento` (
  `id` int NOT NULL AUTO_INCREMENT,
  `reporte_id` int NOT NULL,
  `cliente_id` int DEFAULT NULL COMMENT 'Para que el movimiento viaje al baul con el cliente',
  `fecha` datetime NOT NULL,
  `usuario` varchar(60) DEFAULT NULL,
  `origen` varchar(20) NOT NULL DEFAULT 'app' COMMENT 'app | telegram | historico',
  `status_anterior` int DEFAULT NULL,
  `status_nuevo` int DEFAULT NULL,
  `nota` text,
  PRIMARY KEY (`id`),
  KEY `idx_reporte_seguimiento_reporte` (`reporte_id`, `fecha`),
  KEY `idx_reporte_seguimiento_cliente` (`cliente_id`, `fecha`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `tipos_orden` (
  `id` int NOT NULL AUTO_INCREMENT,
  `descripcion` varchar(60) NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `insumos` (
  `id` int NOT NULL AUTO_INCREMENT,
  `descripcion` varchar(60) NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `herramientas` (
  `id` int NOT NULL AUTO_INCREMENT,
  `descripcion` varchar(60) NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `flujos` (
  `id` int NOT NULL AUTO_INCREMENT,
  `Descripcion` varchar(60) NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `ordenes` (
  `id` int NOT NULL AUTO_INCREMENT,
  `cliente_id` int DEFAULT NULL,
  `nombre` varchar(60) DEFAULT NULL,
  `direccion` varchar(80) DEFAULT NULL,
  `telefono` varchar(20) DEFAULT NULL,
  `celular` varchar(20) DEFAULT NULL,
  `descripcion` text,
  `tipos_orden_id` int DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `ordenes_insumos` (
  `id` int NOT NULL AUTO_INCREMENT,
  `ordenes_id` int NOT NULL,
  `insumos_id` int NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `ordenes_inventario` (
  `id` int NOT NULL AUTO_INCREMENT,
  `ordenes_id` int NOT NULL,
  `inventario_id` int NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `ordenes_herramientas` (
  `id` int NOT NULL AUTO_INCREMENT,
  `ordenes_id` int NOT NULL,
  `herramientas_id` int NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `ordenes_flujos` (
  `id` int NOT NULL AUTO_INCREMENT,
  `ordenes_id` int NOT NULL,
  `flujos_id` int NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- ------------------------------------------------------------------
-- Inventario (InventarioEsquema, el paso de esquema 55, le agrega ubicaciones, fotos,
-- movimientos, su índice único de código y las vistas)
-- ------------------------------------------------------------------

CREATE TABLE `familias` (
  `id` int NOT NULL AUTO_INCREMENT,
  `descripcion` varchar(60) NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `provedores` (
  `id` int NOT NULL AUTO_INCREMENT,
  `descripcion` varchar(60) NOT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `inventarios` (
  `id` int NOT NULL AUTO_INCREMENT,
  `codigo` varchar(20) DEFAULT NULL,
  `descripcion` varchar(120) DEFAULT NULL,
  `id_familia` int DEFAULT NULL,
  `id_provedor` int DEFAULT NULL,
  `noserie` varchar(60) DEFAULT NULL,
  `ubicacion` varchar(120) DEFAULT NULL,
  `observaciones` text,
  `existencia` decimal(10,2) DEFAULT NULL,
  `fecha_ingreso` datetime DEFAULT NULL,
  `estado_fisico` varchar(15) NOT NULL DEFAULT 'desconocido',
  `ubicacion_id` int DEFAULT NULL,
  `ubicado_desde` datetime DEFAULT NULL,
  `marca_id` int DEFAULT NULL,
  `modelo_id` int DEFAULT NULL,
  `mac` varchar(20) DEFAULT NULL,
  `cliente_id` int DEFAULT NULL,
  `costo` decimal(10,2) DEFAULT NULL,
  `fecha_compra` date DEFAULT NULL,
  `foto_id` int DEFAULT NULL,
  `etiqueta_impresa` datetime DEFAULT NULL,
  `por_cantidad` tinyint(1) NOT NULL DEFAULT 0,
  `activo` tinyint(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `etiqueta_tipo` (
  `id` int NOT NULL AUTO_INCREMENT,
  `nombre` varchar(40) NOT NULL,
  `ancho_mm` int NOT NULL,
  `alto_mm` int NOT NULL,
  `orden` int NOT NULL DEFAULT '0',
  `activo` tinyint(1) NOT NULL DEFAULT '1',
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- ------------------------------------------------------------------
-- Red: catálogo de equipos, topología y diagnósticos. Misma definición que les dan
-- MikrotikEsquema.Asegurar y CatalogoEquipos.Asegurar (con las columnas que agregan): la
-- pantalla de clientes, Equipos de la red, Reincidencia de fallas y el cierre de
-- instalación las leen sin pasar antes por esas rutinas.
-- ------------------------------------------------------------------

CREATE TABLE `equipo_marca` (
  `id` int NOT NULL AUTO_INCREMENT,
  `nombre` varchar(40) NOT NULL,
  `activo` tinyint(1) NOT NULL DEFAULT '1',
  PRIMARY KEY (`id`),
  UNIQUE KEY `uq_equipo_marca` (`nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `equipo_modelo` (
  `id` int NOT NULL AUTO_INCREMENT,
  `marca_id` int NOT NULL,
  `nombre` varchar(60) NOT NULL,
  `tipo` enum('sectorial','cpe','router','switch','otro') NOT NULL DEFAULT 'cpe',
  `banda` varchar(10) DEFAULT NULL,
  `activo` tinyint(1) NOT NULL DEFAULT '1',
  PRIMARY KEY (`id`),
  UNIQUE KEY `uq_equipo_modelo` (`marca_id`, `nombre`),
  KEY `idx_equipo_modelo_marca` (`marca_id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `comunidad_red` (
  `comunidad_id` int NOT NULL,
  `prefijo` varchar(20) DEFAULT NULL COMMENT 'Primeros tres octetos, p. ej. 192.168.13',
  `notas` varchar(255) DEFAULT NULL,
  PRIMARY KEY (`comunidad_id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `comunidad_dispositivo` (
  `id` int NOT NULL AUTO_INCREMENT,
  `comunidad_id` int NOT NULL,
  `rol` varchar(30) NOT NULL COMMENT 'emisor_oficina | receptor_comunidad | emisor_cliente | otro',
  `nombre` varchar(60) DEFAULT NULL,
  `ip` varchar(20) NOT NULL,
  `orden` int NOT NULL DEFAULT '0',
  `activo` tinyint(1) NOT NULL DEFAULT '1',
  `en_trazo` tinyint(1) NOT NULL DEFAULT '1',
  `modelo` varchar(60) DEFAULT NULL,
  `auditoria` varchar(12) NOT NULL DEFAULT 'enlace' COMMENT 'Qué se le revisa cada mañana: internet | enlace | ninguna',
  `marca_id` int DEFAULT NULL COMMENT 'Marca del equipo (equipo_marca)',
  `modelo_id` int DEFAULT NULL COMMENT 'Modelo del equipo (equipo_modelo)',
  `marca` varchar(30) DEFAULT NULL COMMENT 'Marca en texto, deducida de la MAC (OUI) cuando el equipo no anuncia modelo',
  `mac` varchar(20) DEFAULT NULL COMMENT 'MAC del equipo',
  `firmware` varchar(30) DEFAULT NULL COMMENT 'Version reportada por el equipo',
  `cliente_id` int DEFAULT NULL COMMENT 'Cliente dueño del equipo, cuando es su CPE',
  `visto_router` tinyint(1) NOT NULL DEFAULT '0' COMMENT 'Si el router lo reporto en el ultimo inventario',
  `fecha_inventario` datetime DEFAULT NULL COMMENT 'Ultima vez que se le vio en la red',
  PRIMARY KEY (`id`),
  UNIQUE KEY `uq_comunidad_dispositivo_ip` (`comunidad_id`, `ip`),
  KEY `idx_comunidad_dispositivo_orden` (`comunidad_id`, `orden`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `enlace_internet` (
  `id` int NOT NULL AUTO_INCREMENT,
  `nombre` varchar(60) NOT NULL,
  `ip` varchar(20) NOT NULL,
  `proveedor` varchar(60) DEFAULT NULL,
  `activo` tinyint(1) NOT NULL DEFAULT '1',
  `orden` int NOT NULL DEFAULT '0',
  `notas` varchar(255) DEFAULT NULL,
  `auditoria` varchar(12) NOT NULL DEFAULT 'internet' COMMENT 'Qué se le revisa cada mañana: internet | enlace | ninguna',
  `marca_id` int DEFAULT NULL COMMENT 'Marca del equipo (equipo_marca)',
  `modelo_id` int DEFAULT NULL COMMENT 'Modelo del equipo (equipo_modelo)',
  `mac` varchar(20) DEFAULT NULL COMMENT 'MAC del módem',
  `firmware` varchar(30) DEFAULT NULL COMMENT 'Version reportada por el equipo',
  `visto_router` tinyint(1) NOT NULL DEFAULT '0' COMMENT 'Si el router lo reporto en el ultimo inventario',
  `fecha_inventario` datetime DEFAULT NULL COMMENT 'Ultima vez que se le vio en la red',
  PRIMARY KEY (`id`),
  UNIQUE KEY `uq_enlace_ip` (`ip`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `diagnostico_red` (
  `id` int NOT NULL AUTO_INCREMENT,
  `fecha` datetime NOT NULL,
  `comunidad_id` int DEFAULT NULL,
  `cliente_id` int DEFAULT NULL,
  `usuario` varchar(60) DEFAULT NULL,
  `resultado` varchar(20) NOT NULL COMMENT 'OK | FALLA',
  `punto_falla` varchar(80) DEFAULT NULL,
  `resumen` varchar(255) DEFAULT NULL,
  PRIMARY KEY (`id`),
  KEY `idx_diagnostico_red_fecha` (`fecha`),
  KEY `idx_diagnostico_red_comunidad` (`comunidad_id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `diagnostico_detalle` (
  `id` int NOT NULL AUTO_INCREMENT,
  `diagnostico_id` int NOT NULL,
  `orden` int NOT NULL DEFAULT '0',
  `rol` varchar(30) DEFAULT NULL,
  `nombre` varchar(60) DEFAULT NULL,
  `ip` varchar(20) DEFAULT NULL,
  `respondio` tinyint(1) NOT NULL DEFAULT '0',
  `enviados` int DEFAULT NULL,
  `recibidos` int DEFAULT NULL,
  `perdida` int DEFAULT NULL,
  `latencia_ms` decimal(8,2) DEFAULT NULL,
  `detalle` varchar(255) DEFAULT NULL,
  PRIMARY KEY (`id`),
  KEY `idx_diagnostico_detalle_encabezado` (`diagnostico_id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `mikrotik_bitacora` (
  `id` int NOT NULL AUTO_INCREMENT,
  `fecha` datetime NOT NULL,
  `usuario_id` int DEFAULT NULL,
  `usuario` varchar(60) DEFAULT NULL,
  `cliente_id` int DEFAULT NULL,
  `operacion` varchar(30) NOT NULL,
  `identificador` varchar(80) DEFAULT NULL,
  `detalle` varchar(255) DEFAULT NULL,
  `exito` tinyint(1) NOT NULL DEFAULT '0',
  `mensaje` text,
  PRIMARY KEY (`id`),
  KEY `idx_mikrotik_bitacora_cliente` (`cliente_id`),
  KEY `idx_mikrotik_bitacora_fecha` (`fecha`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- ------------------------------------------------------------------
-- Vistas
-- ------------------------------------------------------------------

-- La ficha del cliente como la leen las pantallas (Clave primero: Principal toma la
-- columna 0 como número de cliente).
CREATE OR REPLACE VIEW `vista_clientes` AS
SELECT c.`id`                AS `Clave`,
       c.`nombre`            AS `Nombre`,
       c.`direccion`         AS `Direccion`,
       c.`telefono`          AS `Telefono`,
       c.`celular`           AS `Celular`,
       c.`cantidad`          AS `Cantidad`,
       c.`ult_pago`          AS `Ult_pago`,
       com.`descripcion`     AS `Comunidad`,
       tc.`descripcion`      AS `Tipo_cliente`,
       c.`fecha_alta`        AS `Fecha_Alta`,
       c.`ip`                AS `ip`,
       c.`estatus`           AS `estatus`
  FROM `cliente` c
  LEFT JOIN `comunidad` com ON com.`id` = c.`id_comunidad`
  LEFT JOIN `tiposcliente` tc ON tc.`id` = c.`id_tiposcliente`;

-- Un recibo por cargo. Cada fecha_cargo paga el mes siguiente (MES_QUE_CUBRE, con los
-- nombres de mes de lc_time_names). descripcion es la comunidad, forma_pago el nombre de
-- la forma, y total_a_pagar el importe menos el descuento por falla.
CREATE OR REPLACE VIEW `vista_recibos` AS
SELECT p.`id`                AS `id`,
       p.`cliente_id`        AS `cliente_id`,
       c.`nombre`            AS `nombre`,
       com.`descripcion`     AS `descripcion`,
       p.`fecha_cargo`       AS `fecha_cargo`,
       DATE_FORMAT(p.`fecha_cargo` + INTERVAL 1 MONTH, '%M %Y') AS `MES_QUE_CUBRE`,
       p.`cantidad`          AS `cantidad`,
       p.`descuento_monto`   AS `descuento_monto`,
       p.`descuento_dias`    AS `descuento_dias`,
       p.`cantidad` - p.`descuento_monto` AS `total_a_pagar`,
       p.`fecha_pago`        AS `fecha_pago`,
       f.`descripcion`       AS `forma_pago`,
       p.`impreso`           AS `impreso`
  FROM `pagos` p
  LEFT JOIN `cliente` c ON c.`id` = p.`cliente_id`
  LEFT JOIN `comunidad` com ON com.`id` = c.`id_comunidad`
  LEFT JOIN `formapagos` f ON f.`id` = p.`forma_pago`;

-- Movimientos de caja con el nombre de su concepto.
CREATE OR REPLACE VIEW `vista_entradassalidas` AS
SELECT e.`id`                AS `id`,
       e.`cliente_id`        AS `cliente_id`,
       g.`descripcion`       AS `concepto`,
       e.`descripcion`       AS `descripcion`,
       e.`cantidad`          AS `cantidad`,
       e.`fecha`             AS `fecha`
  FROM `entradassalidas` e
  LEFT JOIN `gastos_concepto` g ON g.`id` = e.`concepto_id`;

-- Cargos vencidos: sin pagar y anteriores al cargo del mes en curso, el mismo límite que
-- CorteAdeudo.FechaCargoDelMes (día dia_cargo de configuracion, 4 si no está, acotado al
-- último día del mes).
CREATE OR REPLACE VIEW `vista_cargo_vencido` AS
SELECT p.`id`                AS `id`,
       p.`cliente_id`        AS `cliente_id`,
       p.`fecha_cargo`       AS `fecha_cargo`,
       p.`cantidad`          AS `cantidad`
  FROM `pagos` p
 WHERE p.`fecha_pago` IS NULL
   AND p.`fecha_cargo` < CURDATE() - INTERVAL (DAYOFMONTH(CURDATE()) - 1) DAY
         + INTERVAL (LEAST(GREATEST(COALESCE((SELECT CAST(cf.`valor` AS SIGNED) FROM `configuracion` cf
                                               WHERE cf.`clave` = 'dia_cargo'), 4), 1),
                           DAYOFMONTH(LAST_DAY(CURDATE()))) - 1) DAY;

-- Misma vista que arma ReporteTipos.Asegurar (que la vuelve a crear cada vez): Reportes del
-- cliente (repQueCliente) la lee sin pasar por él.
CREATE OR REPLACE VIEW `vista_reportes` AS
SELECT r.`id`              AS `No_Reporte`,
       vc.`Nombre`         AS `nombre`,
       vc.`Comunidad`      AS `comunidad`,
       r.`detalles`        AS `detalles`,
       r.`fecha_alta`      AS `fecha_alta`,
       vc.`Direccion`      AS `direccion`,
       vc.`Telefono`       AS `telefono`,
       vc.`Celular`        AS `celular`,
       r.`fecha_cierre`    AS `fecha_cierre`,
       vc.`Clave`          AS `clave`,
       r.`respuesta`       AS `respuesta`,
       r.`status`          AS `status`,
       r.`tipo_id`         AS `tipo_id`,
       COALESCE(rt.`descripcion`, '(sin clasificar)') AS `tipo`,
       COALESCE(rt.`clave`, '')                       AS `tipo_clave`,
       CASE r.`status`
            WHEN 0 THEN 'Sin atender'
            WHEN 1 THEN 'En seguimiento'
            WHEN 2 THEN 'Terminado'
            ELSE CONCAT('Estatus ', r.`status`) END   AS `estado`,
       r.`pendiente`                                  AS `pendiente`,
       r.`fecha_movimiento`                           AS `fecha_movimiento`,
       DATEDIFF(COALESCE(r.`fecha_cierre`, NOW()), r.`fecha_alta`) AS `dias`,
       (SELECT COUNT(*) FROM `reporte_seguimiento` sg
         WHERE sg.`reporte_id` = r.`id`)              AS `movimientos`
  FROM `reporte` r
  JOIN `vista_clientes` vc ON vc.`Clave` = r.`cliente_id`
  LEFT JOIN `reporte_tipo` rt ON rt.`id` = r.`tipo_id`;

-- ------------------------------------------------------------------
-- Datos de arranque
-- ------------------------------------------------------------------

-- Entrada inicial: admin / admin (conexionConfig lo anuncia). password_hash es el SHA-256
-- en hexadecimal minúsculo de la contraseña recortada, como variables.CifrarSHA256. Al
-- entrar, Sesion y PerfilesUsuario dan de alta los formularios y le abren todos (ADMIN).
INSERT INTO `usuarios` (`id`, `nombre`, `usuario`, `password_hash`, `perfil`) VALUES
  (1, 'Administrador', 'admin', '8c6976e5b5410415bde908bd4dee15dfb167a9c873fc4bb8a81f6f2ab448a918', 'ADMIN');

-- Formas de pago. La 1 es el efectivo (CorteEntrega.FormaEfectivo); pagoClientes busca la de
-- contado por "efectiv" y la regularización sin cobro por "baja"; ReferenciaPago pide folio a
-- las que dicen TRANSFER, DEPOSITO u OXXO.
INSERT INTO `formapagos` (`id`, `descripcion`) VALUES
  (1, 'EFECTIVO'),
  (2, 'TRANSFERENCIA'),
  (3, 'DEPOSITO'),
  (4, 'PAGO EN OXXO'),
  (5, 'BAJA');

-- altaContrato busca 'INGRESO CONTRATO' para el cobro de la instalación. No hay pantalla
-- para dar de alta conceptos: va también uno de egreso para la caja.
INSERT INTO `gastos_concepto` (`id`, `descripcion`, `tipo`) VALUES
  (1, 'INGRESO CONTRATO', 1),
  (2, 'GASTO GENERAL', 2);

-- Tipos de cliente: TRONKAL (clientes internos, no se les cobra ni se les corta) se busca por
-- nombre. No hay pantalla para darlos de alta.
INSERT INTO `tiposcliente` (`id`, `descripcion`) VALUES
  (1, 'RESIDENCIAL'),
  (2, 'TRONKAL');

-- La etiqueta de toda la vida (TipoEtiqueta.PorOmision).
INSERT INTO `etiqueta_tipo` (`id`, `nombre`, `ancho_mm`, `alto_mm`, `orden`, `activo`) VALUES
  (1, '51 x 25 mm', 51, 25, 1, 1);

-- Pago meses adelantados: meses:meses que se cobran (6 meses con medio mes de descuento, 12 con uno).
INSERT INTO `configuracion` (`clave`, `valor`, `fecha`) VALUES
  ('descuento_adelantado', '6:5.5,12:11', NOW());

-- sistema_migraciones: one row per schema step applied (MigracionesBD.AplicarPendientes).
-- MigracionesBD also creates it with this same definition (CREATE TABLE IF NOT EXISTS) on bases older
-- than it, before recording the first step. Keep the two in step.
CREATE TABLE `sistema_migraciones` (
  `id` int NOT NULL AUTO_INCREMENT,
  `migracion` varchar(80) NOT NULL COMMENT 'Id del cambio (DefinicionMigracion.Id)',
  `numero_esquema` int NOT NULL COMMENT 'Esquema al que lleva el cambio',
  `descripcion` varchar(255) DEFAULT NULL,
  `version_app` varchar(20) DEFAULT NULL COMMENT 'Version del programa que lo aplico',
  `fecha` datetime NOT NULL DEFAULT CURRENT_TIMESTAMP COMMENT 'Cuando se aplico',
  PRIMARY KEY (`id`),
  UNIQUE KEY `uq_sistema_migraciones_migracion` (`migracion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- Clientes Soluciones (Principal, pestaña «Clientes Soluciones»; modClientesn, repQueClienten,
-- altaReportesn, modReportesn, RepQuejasn). status de reportesn: 0 activo, 1 en proceso, 2 terminado.

CREATE TABLE `clientesn` (
  `idcliente` int NOT NULL AUTO_INCREMENT,
  `nombre` varchar(100) NOT NULL DEFAULT '',
  `telefono` varchar(30) DEFAULT NULL,
  `celular` varchar(30) DEFAULT NULL,
  `ciudad` varchar(80) DEFAULT NULL,
  PRIMARY KEY (`idcliente`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

CREATE TABLE `reportesn` (
  `idreporte` int NOT NULL AUTO_INCREMENT,
  `idcliente` int NOT NULL,
  `detalle` text,
  `respuesta` text,
  `status` int NOT NULL DEFAULT 0,
  `fecha_alta` datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  `fecha_termino` datetime DEFAULT NULL,
  PRIMARY KEY (`idreporte`),
  KEY `idx_reportesn_cliente` (`idcliente`),
  KEY `idx_reportesn_status` (`status`, `fecha_alta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

-- Monitoreo de red: lo que escribe el monitor (programa aparte) y lo que lee
-- el sistema (MonitoreoRed, PanelHistorial, Principal, EstadoRedCliente,
-- DiagnosticoAntena, ConsumoMensual, CorteEntrega).
-- Las vistas leen `cliente`, `comunidad` y `pagos`: van después de esas tablas.

--
-- Lo que el monitor vigila (un cliente o un equipo de la red) y cómo lo vio
-- la última vez. El id es el objetivo de monitoreo_disponibilidad y de
-- monitoreo_incidencia, y cliente_id va vacío en los equipos de la red.
--
CREATE TABLE `monitoreo_servicio` (
  `id` int NOT NULL AUTO_INCREMENT,
  `cliente_id` int DEFAULT NULL COMMENT 'cliente.id, NULL si es un equipo de la red',
  `nombre` varchar(100) DEFAULT NULL COMMENT 'Nombre del equipo cuando no es un cliente',
  `comunidad_id` int DEFAULT NULL COMMENT 'comunidad.id del equipo cuando no es un cliente',
  `ip` varchar(20) NOT NULL,
  `estado` varchar(20) NOT NULL DEFAULT 'EN_LINEA' COMMENT 'EN_LINEA | CAIDO',
  `cortado` tinyint(1) NOT NULL DEFAULT '0' COMMENT '1 = el router lo tiene cortado',
  `caido_desde` datetime DEFAULT NULL,
  `cortado_desde` datetime DEFAULT NULL,
  `ping_ms` int DEFAULT NULL,
  `ultima_lectura` datetime DEFAULT NULL,
  PRIMARY KEY (`id`),
  UNIQUE KEY `uq_monitoreo_servicio_cliente` (`cliente_id`),
  KEY `idx_monitoreo_servicio_ip` (`ip`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

--
-- Cada caída que vio el monitor: fin queda en NULL mientras sigue caído.
--
CREATE TABLE `monitoreo_incidencia` (
  `id` int NOT NULL AUTO_INCREMENT,
  `objetivo_id` int DEFAULT NULL COMMENT 'monitoreo_servicio.id',
  `ip` varchar(20) NOT NULL,
  `inicio` datetime NOT NULL,
  `fin` datetime DEFAULT NULL,
  `detalle` varchar(255) DEFAULT NULL,
  PRIMARY KEY (`id`),
  KEY `idx_monitoreo_incidencia_ip` (`ip`, `inicio`),
  KEY `idx_monitoreo_incidencia_inicio` (`inicio`),
  KEY `idx_monitoreo_incidencia_objetivo` (`objetivo_id`, `inicio`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

--
-- Lecturas de los contadores del cliente en el router (acumulados: se
-- ponen en cero al capturar el consumo del periodo).
--
CREATE TABLE `monitoreo_consumo` (
  `id` bigint NOT NULL AUTO_INCREMENT,
  `cliente_id` int NOT NULL,
  `fecha` datetime NOT NULL,
  `bytes_baja` bigint NOT NULL DEFAULT '0',
  `bytes_sub` bigint NOT NULL DEFAULT '0',
  PRIMARY KEY (`id`),
  KEY `idx_monitoreo_consumo_cliente` (`cliente_id`, `fecha`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

--
-- Disponibilidad por hora de cada objetivo: cuántas mediciones, cuántas lo
-- vieron arriba y cuántas abajo. hora es el inicio de la hora (mm:ss = 0).
--
CREATE TABLE `monitoreo_disponibilidad` (
  `objetivo_id` int NOT NULL COMMENT 'monitoreo_servicio.id',
  `hora` datetime NOT NULL,
  `muestras` int NOT NULL DEFAULT '0',
  `arriba` int NOT NULL DEFAULT '0',
  `abajo` int NOT NULL DEFAULT '0',
  `ping_prom` int DEFAULT NULL,
  PRIMARY KEY (`objetivo_id`, `hora`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3;

--
-- Avisos en cola para Telegram: el sistema los deja con avisado = 0 y el
-- bot (programa aparte) los manda y los marca.
--
CREATE TABLE `monitoreo_telegram_saliente` (
  `id` int NOT NULL AUTO_INCREMENT,
  `texto` text NOT NULL,
  `origen` varchar(20) NOT NULL DEFAULT 'app',
  `creado` datetime NOT NULL,
  `avisado` tinyint(1) NOT NULL DEFAULT '0',
  `fecha_avisado` datetime DEFAULT NULL,
  PRIMARY KEY (`id`),
  KEY `idx_monitoreo_telegram_avisado` (`avisado`, `creado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

--
-- Estado de cada objetivo con su cliente y su pago. El periodo vigente de un
-- cliente empieza en su último cargo ya vencido (fecha_cargo <= hoy), y vencidos
-- son los cargos sin pagar anteriores a él.
--
CREATE OR REPLACE VIEW `vista_monitoreo_estado` AS
SELECT s.id,
       s.cliente_id,
       COALESCE(c.nombre, s.nombre, s.ip) AS nombre,
       COALESCE(c.id_comunidad, s.comunidad_id) AS comunidad_id,
       COALESCE(com.descripcion, '') AS comunidad,
       s.ip,
       s.estado,
       IF(s.cortado = 1, 'CORTADO', 'ACTIVO') AS servicio,
       s.caido_desde,
       s.ping_ms,
       s.ultima_lectura,
       IF(s.cliente_id IS NULL, 0,
          (SELECT COUNT(*) FROM pagos p
            WHERE p.cliente_id = s.cliente_id AND p.fecha_pago IS NULL
              AND p.fecha_cargo < (SELECT MAX(p2.fecha_cargo) FROM pagos p2
                                    WHERE p2.cliente_id = s.cliente_id AND p2.fecha_cargo <= CURDATE()))) AS vencidos,
       COALESCE(s.cortado_desde,
          (SELECT MIN(p.fecha_cargo) FROM pagos p
            WHERE p.cliente_id = s.cliente_id AND p.fecha_pago IS NULL
              AND p.fecha_cargo < (SELECT MAX(p2.fecha_cargo) FROM pagos p2
                                    WHERE p2.cliente_id = s.cliente_id AND p2.fecha_cargo <= CURDATE()))) AS cortado_desde,
       IF(EXISTS (SELECT 1 FROM pagos p
                   WHERE p.cliente_id = s.cliente_id AND p.fecha_pago IS NOT NULL
                     AND p.fecha_cargo = (SELECT MAX(p2.fecha_cargo) FROM pagos p2
                                           WHERE p2.cliente_id = s.cliente_id AND p2.fecha_cargo <= CURDATE())), 1, 0) AS pagado_periodo
  FROM monitoreo_servicio s
  LEFT JOIN cliente c ON c.id = s.cliente_id
  LEFT JOIN comunidad com ON com.id = COALESCE(c.id_comunidad, s.comunidad_id);

--
-- Incidencias con su objetivo, cliente y comunidad. duracion_seg queda en
-- NULL mientras siguen abiertas, y un parpadeo volvió en menos de 90 s.
--
CREATE OR REPLACE VIEW `vista_incidencia` AS
SELECT i.id,
       i.objetivo_id,
       s.cliente_id,
       COALESCE(c.nombre, s.nombre, i.ip) AS nombre,
       COALESCE(c.id_comunidad, s.comunidad_id) AS comunidad_id,
       COALESCE(com.descripcion, '') AS comunidad,
       i.ip,
       i.inicio,
       i.fin,
       TIMESTAMPDIFF(SECOND, i.inicio, i.fin) AS duracion_seg,
       IF(i.fin IS NOT NULL AND TIMESTAMPDIFF(SECOND, i.inicio, i.fin) < 90, 1, 0) AS parpadeo,
       i.detalle
  FROM monitoreo_incidencia i
  LEFT JOIN monitoreo_servicio s ON s.id = i.objetivo_id
  LEFT JOIN cliente c ON c.id = s.cliente_id
  LEFT JOIN comunidad com ON com.id = COALESCE(c.id_comunidad, s.comunidad_id);

--
-- Consumo del periodo vigente por cliente, en GB: la suma de lo que avanzó el
-- contador entre lecturas (si bajó, el contador volvió a cero y cuenta la
-- lectura entera). El periodo empieza en el último cargo ya vencido del
-- cliente, o el día 1 del mes si aún no tiene cargos.
--
CREATE OR REPLACE VIEW `vista_monitoreo_consumo` AS
SELECT d.cliente_id,
       ROUND(SUM(d.baja + d.sub) / POW(1024, 3), 2) AS consumo_periodo,
       ROUND(SUM(d.baja + d.sub) / POW(1024, 3) / (DATEDIFF(CURDATE(), MIN(d.inicio)) + 1), 2) AS consumo_dia,
       DATEDIFF(CURDATE(), MIN(d.inicio)) + 1 AS dias_periodo,
       SUM(d.baja) AS bytes_baja,
       SUM(d.sub) AS bytes_sub
  FROM (SELECT t.cliente_id, t.inicio,
               CASE WHEN t.d_baja IS NULL THEN 0 WHEN t.d_baja < 0 THEN t.bytes_baja ELSE t.d_baja END AS baja,
               CASE WHEN t.d_sub IS NULL THEN 0 WHEN t.d_sub < 0 THEN t.bytes_sub ELSE t.d_sub END AS sub
          FROM (SELECT mc.cliente_id, pe.inicio, mc.bytes_baja, mc.bytes_sub,
                       mc.bytes_baja - LAG(mc.bytes_baja) OVER (PARTITION BY mc.cliente_id ORDER BY mc.fecha) AS d_baja,
                       mc.bytes_sub - LAG(mc.bytes_sub) OVER (PARTITION BY mc.cliente_id ORDER BY mc.fecha) AS d_sub
                  FROM monitoreo_consumo mc
                  JOIN (SELECT c.id AS cliente_id,
                               COALESCE((SELECT MAX(p.fecha_cargo) FROM pagos p
                                          WHERE p.cliente_id = c.id AND p.fecha_cargo <= CURDATE()),
                                        CURDATE() - INTERVAL (DAYOFMONTH(CURDATE()) - 1) DAY) AS inicio
                          FROM cliente c) pe ON pe.cliente_id = mc.cliente_id
                 WHERE mc.fecha >= pe.inicio) t) d
 GROUP BY d.cliente_id;
