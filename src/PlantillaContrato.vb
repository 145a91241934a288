''' <summary>
''' La plantilla base del contrato de prestación de servicios y los
''' marcadores que la personalizan.
''' 
''' Es un catálogo DE TEXTO, sin dependencias de UI ni de base de datos,
''' para que el mismo contenido sirva tanto para <b>redactar</b> un
''' contrato (<see cref="FormContratos"/>) como para <b>restaurar</b> la
''' plantilla que el administrador eligió en «Empresa», y para probarlo
''' sin levantar formularios.
''' 
''' Los marcadores se sustituyen textualmente con los datos del cliente y
''' de la empresa; el texto del contrato NO se cambia sin permiso del
''' dueño (no se reescribe, solo se rellena).
''' </summary>
''' <remarks>
''' La lista de marcadores que están disponibles y su significado concreto
''' ya están en <see cref="FormContratos.SustituirMarcadoresCliente"/>; aquí
''' se nombran y se usan por clave, sin duplicar la lógica de sustitución.
''' </remarks>
Public Module PlantillaContrato

    ''' <summary>Nombre con el que se siembra la plantilla clásica la primera
    ''' vez (spec §2.5); el administrador puede crear, editar y borrar otras.</summary>
    Public Const NombreSemilla As String = "Contrato de prestación de servicios (el de siempre)"

    ''' <summary>Catálogo de marcadores: clave tal cual aparece en el texto y
    ''' etiqueta legible para el diálogo de elección.</summary>
    Public ReadOnly Marcadores As (Clave As String, Etiqueta As String)() = {
        ("{CLIENTE}", "Nombre del cliente"),
        ("{DOMICILIO}", "Domicilio del cliente"),
        ("{COMUNIDAD}", "Comunidad del cliente"),
        ("{PLAN}", "Paquete contratado"),
        ("{VELOCIDAD}", "Velocidad del paquete (bajada / subida)"),
        ("{MENSUALIDAD}", "Mensualidad, en pesos"),
        ("{INSTALACION}", "Costo de la instalación, en pesos"),
        ("{EQUIPO}", "COMODATO o COMPRAVENTA"),
        ("{DIA_PAGO}", "Día del mes en que se cobra"),
        ("{FOLIO}", "Folio CRT del contrato"),
        ("{FECHA_FIRMA}", "Fecha de firma (dd/mm/aaaa)"),
        ("{DIA}", "Día de la firma"),
        ("{MES}", "Mes de la firma, con letra"),
        ("{ANIO}", "Año de la firma"),
        ("{EMPRESA}", "Nombre comercial (ficha de la empresa)"),
        ("{PROPIETARIO}", "Propietario (ficha de la empresa)"),
        ("{RFC_EMPRESA}", "RFC de la empresa"),
        ("{TELEFONO_EMPRESA}", "Teléfono de la empresa"),
        ("{CORREO_EMPRESA}", "Correo de la empresa")}

    ''' <summary>Renglones de la plantilla clásica. Viven aquí y no en
    ''' <c>FormContratos</c>: conservar el texto ES parte de su función.
    ''' Sólo se cambia cuando el dueño lo pide.</summary>
    Private ReadOnly Renglones As String() = {
        "CONTRATO DE PRESTACIÓN DE SERVICIOS",
        "",
        "Contrato de prestación de servicios que celebran ANA PATRICIA GÓMEZ TORRES y {CLIENTE} a quienes en lo sucesivo y para los efectos de este contrato se les denominará prestador y prestatario respectivamente.",
        "",
        "Este instrumento lo celebran conforme a las declaraciones y cláusulas siguientes:",
        "",
        "DECLARACIONES",
        "",
        "I. El prestatario declara ser mexicano, mayor de edad, con pleno uso y goce de sus facultades y derechos, con domicilio ubicado en {DOMICILIO}, y con capacidad general y especial para celebrar el presente.",
        "",
        "II. Declara así mismo que ANA PATRICIA GÓMEZ TORRES cuenta con la capacidad, preparación, infraestructura y equipos suficientes para el cumplimiento del objeto de este instrumento. Además se le encuentra constituido como PERSONA FÍSICA, con RFC XAXX010101000 y que ofrece SERVICIOS DE TELECOMUNICACIONES, VENTA AL POR MENOR DE COMPUTADORA Y SUS ACCESORIOS. Inscrito ante las autoridades correspondientes competentes y de la que ha obtenido los permisos, licencias y documentación necesaria para realizar la actividad que se contrata.",
        "",
        "III. Declara que para todos los efectos del presente contrato el domicilio de ANA PATRICIA GÓMEZ TORRES se encuentra en el inmueble marcado con el número 100 en la Calle Principal, Colonia Centro en la Ciudad de San Ejemplo, Guanajuato.",
        "",
        "IV. Declara el Prestatario: Que es una persona física, de nacionalidad mexicana, mayor de edad, con pleno uso y goce de sus facultades y derechos y con capacidad general y especial para celebrar el presente. Así mismo que el objeto de su negociación es SERVICIOS DE TELECOMUNICACIONES, VENTA AL POR MENOR DE COMPUTADORA Y SUS ACCESORIOS.",
        "",
        "V. Ambas partes declaran que conocen y comprenden el contenido y naturaleza de este contrato y que el mismo se celebra de conformidad a la legislación civil aplicable y que no genera ni constituye relación de trabajo entre los contratantes y consecuentemente ninguna obligación derivada de la existencia de una relación o contrato de trabajo.",
        "",
        "CLÁUSULAS",
        "",
        "Primera.- Las partes se reconocen capacidad y la personalidad con la que comparecen a la celebración de este Instrumento.",
        "",
        "Segunda.- El prestador se obliga a prestar al prestatario los servicios de INTERNET expuestos en las declaraciones y con las modalidades contenidas en este contrato.",
        "",
        "Tercera.- El prestatario manifiesta que el horario de prestación de servicios será de 24 horas por día. Para prestar los servicios que se contratan, el prestador se obliga a proporcionar el equipo, material técnico o necesario para prestar satisfactoriamente el servicio que se contrata, mismo que queda a resguardo del prestatario, y que se devolverá al prestador de servicios al término del presente contrato o bien se rescinda; tomando en cuenta que cualquier defecto de fábrica o suceso ajeno al usuario correrá a cargo del prestador en caso de generar algún costo. Cualquier otro tipo de daño causado al equipo generará un costo que el prestatario deberá cubrir de manera íntegra para continuar con el servicio.",
        "",
        "Cuarta.- El prestatario se obliga a pagar al prestador la cantidad de prestación de servicios en y con las modalidades que se convienen en este instrumento, pagaderos en una sola exhibición, el día 25 de cada mes, teniendo hasta el día 3 del siguiente mes para efectuar el pago. En caso de que se rescinda el presente contrato antes de la fecha de término establecido en el mismo, se deberá cubrir de manera íntegra y en un solo pago las mensualidades faltantes al término del contrato. El prestador se obliga a entregar el recibo respectivo si le es solicitado por el prestatario.",
        "",
        "Quinta.- El prestador en este contrato se constituye como el responsable de recibir el pago relevando de toda responsabilidad al prestatario para todos los efectos legales a que haya lugar o correspondan.",
        "",
        "Sexta.- Ambas partes acuerdan en este contrato que en caso de no realizarse algún pago de la mensualidad quedará suspendido el servicio, reactivándose el día que se realice el pago.",
        "",
        "Séptima.- Ambas partes aceptan y reconocen expresamente que el presente contrato no crea ni genera ni constituye una relación de trabajo, por lo que ambas partes quedan relevadas de cualquier obligación de carácter laboral regulada y sancionada por la Ley Federal del Trabajo.",
        "",
        "Décima.- Los pagos de las mensualidades por parte del prestatario se efectuarán mediante pago en efectivo, depósito bancario (Bancomer 0000000000), o transferencia interbancaria (Banco: Bancomer, CLABE: 000000000000000000); enviando vía correo electrónico la ficha de depósito al correo contacto@proveedor.example, siendo el correo anterior el único medio para reconocer el pago.",
        "",
        "Décima Primera.- Ambas partes acuerdan que son causas de terminación del presente contrato:",
        "",
        "1. La muerte del prestatario o su extinción en caso de ser persona moral.",
        "",
        "2. El cierre parcial, temporal o definitivo del establecimiento del prestador, mismo que se obliga a restituir la cantidad pagada por el prestatario, siempre y cuando los servicios no hayan sido ejecutados.",
        "",
        "3. Después de 2 (dos) meses de no realizar el pago.",
        "",
        "4. Por voluntad propia.",
        "",
        "Décima Segunda.- Ambas partes están de acuerdo en que lo no previsto se aplique lo dispuesto por el Código Civil del Estado de Guanajuato y que en caso de controversia o conflicto sobre la interpretación, aplicación y alcances de este contrato, se someten a la jurisdicción de los tribunales competentes en el domicilio del prestatario, mismo que ha quedado señalado en la declaración primera de este instrumento.",
        "",
        "OBSERVACIONES",
        "",
        "• La cancelación del servicio no tiene costo pero se deberá presentar el equipo proporcionado y en correcto funcionamiento para proseguir a la baja; si el equipo no es presentado para su baja, deberá cubrir su costo, el cual es de $1,400.00 pesos (un mil cuatrocientos pesos) M.N.",
        "",
        "• El servicio tiene un costo de {MENSUALIDAD} M.N. para cubrir un mes de tiempo para navegar en internet.",
        "",
        "• Los documentos personales y la información de los clientes se manejan con privacidad, y las copias que se le solicitan al inicio del contrato le serán devueltas a cada uno al término de los contratos.",
        "",
        "• Las compras se registran en una base de datos para futuras promociones o descuentos que se lleven a cabo en la empresa.",
        "",
        "• Se define como equipo a la antena instalada en su domicilio.",
        "",
        "• El servicio de Internet Hogar contratado tiene una velocidad de {VELOCIDAD}.",
        "",
        "• El servicio ocupa un equipo, el cual es comodato por la empresa.",
        "",
        "• La instalación tiene un costo de {INSTALACION} M.N. por conexión a nodo, sin reembolso del mismo al término del presente contrato.",
        "",
        "• La instalación base sólo cubre un equipo cableado hasta 15 m. En caso de requerir equipos adicionales cableados tendrá un costo de $250.00 cubriendo hasta dos equipos más. En caso de que usted quisiera WIFI, su costo del módem es de $600.00 pesos M.N.",
        "",
        "• No se pueden anexar computadoras o equipos que no se encuentren en la dirección contratada, aun cuando ésta se encuentre a un lado, enfrente o detrás del domicilio contratado.",
        "",
        "• Durante los 365 días del año el servicio de internet recibe actualizaciones, las cuales se llevan a cabo en distintos minutos del día, y no se permite conexión con el servicio hasta que automáticamente termine la actualización.",
        "",
        "CONDICIONES",
        "",
        "• Para realizar el contrato deberá traer copia de INE y comprobante de domicilio del domicilio a prestar el servicio.",
        "",
        "• No alterar la clave instalada en la instalación, borrarla o modificarla, puesto que la reposición y la reactivación tendrá un costo de $300.00 pesos M.N.",
        "",
        "• En caso de haber dado por terminado el contrato de comodato, ya sea por el texto anterior o por decisión del contratante, se procederá a recoger el equipo.",
        "",
        "• En caso de que usted haya dado por terminado el contrato de comodato y quisiera obtener el servicio nuevamente, se cobrará nuevamente el costo del presente contrato.",
        "",
        "• El mal uso del servicio es responsabilidad total y absoluta del contratante.",
        "",
        "• Al término del contrato estipulado en la remisión, usted se encontrará obligado a presentarse con el equipo registrado (antena) al cual se le realizó la instalación del servicio para procesar la baja del mismo; de lo contrario deberá realizar un pago de $1,400.00 (un mil cuatrocientos pesos) M.N. en efectivo por concepto de incumplimiento de obligaciones, estipulado en el presente contrato. Así mismo, el centro de soporte se comunicará un día antes del término de contrato para recordar previa visita para la baja del servicio.",
        "",
        "• Usted tiene prohibido absolutamente vender el equipo instalado en su domicilio a un tercero, así como darle mal uso o modificaciones al equipo, ya que es propiedad de Ana Patricia Gómez Torres.",
        "",
        "SERVICIOS",
        "",
        "• En caso de falla técnica o falta de servicio, deberá comunicarse al centro de atención al cliente con número (01) 555 000 0000 para realizar el reporte del mismo; nuestro personal le proporcionará un número de folio para darle seguimiento.",
        "",
        "• El tiempo de respuesta al folio proporcionado es de 48 horas hábiles, en las cuales los técnicos responsables determinarán y ejecutarán las acciones conducentes para la solución del problema, las cuales pueden ser visita al domicilio o reconfiguración remota.",
        "",
        "• En caso de exceder las 48 horas hábiles y seguir sin el servicio de internet, se hará una bonificación económica en función del tiempo sin servicio a razón de (Cantidad pagada mensualmente) / 30 * (Días naturales sin servicio), mismos que se tomarán del reporte correspondiente.",
        "",
        "• El soporte telefónico está disponible de 9:00 a.m. a 5:00 p.m. en horario corrido de lunes a viernes, y sábados de 9:00 a.m. a 2:00 p.m., no estando disponible los domingos ni días feriados de Ley.",
        "",
        "• Sin embargo, se puede notificar de algún problema las 24 hrs. al correo contacto@proveedor.example.",
        "",
        "• En caso de daño de módem, éste tendrá un costo de $300.00 (Trescientos pesos 00/100 M.N.), ya que éste es propiedad del contratante.",
        "",
        "• En el cableado, en caso de daño por causa del sol y factores de desgaste natural, éste se repondrá sin costo.",
        "",
        "• En el cableado, en caso de daño por parte de negligencia del cliente, se cobra en razón de $14.00 pesos por metro lineal más $50.00 pesos del ponchado.",
        "",
        "• En caso de daño de antena por causas de uso y factores de desgaste natural, ésta se repondrá sin costo, en factor de que toda determinación del daño se haga antes del 25 del mes; se realizará el reemplazo a partir del día 6 del siguiente mes, teniendo como condición ir al corriente en sus pagos.",
        "",
        "• En caso de daño de antena por negligencia del contratante, ésta se repondrá en razón de $800.00 pesos y seguirá comodatada por la empresa, y de igual manera al término del contrato se retirará.",
        "",
        "Ambas partes manifiestan que conocen y aprueban el contenido y alcances de este instrumento, por lo que lo firman al calce (abajo) y al margen (a un lado de la hoja) como prueba eficaz de su pleno y total consentimiento, expresando que en él no concurre violencia física o moral, coacción o vicio alguno de la voluntad, a los {DIA} días del mes de {MES} del año {ANIO} en la ciudad de SAN EJEMPLO, GUANAJUATO, MÉXICO.",
        "",
        "",
        "Atentamente,",
        "",
        "",
        "__________________________________________",
        "Nombre y firma del cliente",
        ""}

    ''' <summary>La plantilla clásica completa, lista para grabar en el catálogo
    ''' (como se capturó originalmente a mano).</summary>
    Public ReadOnly Property Texto As String
        Get
            ' Joins the rows with CR+LF (vbCrLf), putting a separator between each pair of rows
            ' but not after the last one, so the array's row order is kept exactly. Each empty row
            ' becomes a blank line between paragraphs: {"A", "", "B"} gives "A", CR+LF, CR+LF,
            ' "B". The two consecutive empty rows before "Atentamente," give two blank lines. The
            ' final empty row makes the text end with a line break after the signature caption.
            ' The marker keys stay in their literal brace form for later textual substitution. The
            ' getter builds a new string on every read.
            Return String.Join(vbCrLf, Renglones)
        End Get
    End Property

End Module
