Imports MySql.Data.MySqlClient

''' <summary>
''' El sistema es uno solo, pero su operación no es el archivo App.config:
''' vive en la base de datos, en la tabla <c>configuracion</c>.
''' Un archivo se toca en el servidor, se comparte y se rompe con un mal
''' guardado; una tabla se respalda, la ven todos y entra al gemelo sola.
''' App.config se queda con una sola cosa: cómo llegar a la base.
'''
'''   Lectura:   ConfiguracionSistema.Leer(conn, clave, porOmision)
'''   Escritura: ConfiguracionSistema.Escribir(conn, clave, valor)
'''
''' El valor va cifrado (CifradoConfiguracion) en el renglón y aquí entra ya
''' descifrado: quien usa la clase no sabe nada de cifrados.
''' </summary>
Public Module ConfiguracionSistema

    ' ---- Claves -----------------------------------------------------------
    ' Las constantes existen para que nadie escriba una clave a mano y se la
    ' trague. Si una configuración nueva se agrega, se da de alta aquí y en el
    ' diccionario; si es secreta, también en Secretas.

    Public Const CveDiaCorte As String = "dia_corte"
    Public Const CveDiaCargo As String = "dia_cargo"
    Public Const CveCorteAutomatico As String = "corte_automatico"
    Public Const CveHoraCorte As String = "hora_corte"
    Public Const CvePeriodosVencidos As String = "periodos_vencidos"
    Public Const CveCargoAutomatico As String = "cargo_automatico"
    Public Const CveBajaAutomatica As String = "baja_automatica"
    Public Const CveMesesBaja As String = "meses_baja"
    Public Const CveReactivarAlPagar As String = "reactivar_al_pagar"
    Public Const CveDiasMaximosProrroga As String = "dias_maximos_prorroga"
    Public Const CveDiasVerCortados As String = "dias_ver_cortados"
    Public Const CveCorreoPagos As String = "correo_pagos"
    Public Const CveWhatsappPagos As String = "whatsapp_pagos"
    ' Horario de oficina: lv los días de semana, sab el sábado, dom domingo
    ' y días festivos.
    Public Const CveHorarioLv As String = "horario_lv"
    Public Const CveHorarioSab As String = "horario_sab"
    Public Const CveHorarioDom As String = "horario_dom"
    Public Const CveAsuntoPago As String = "asunto_pago"
    Public Const CveCorreoAutoUmbral As String = "correo_auto_umbral"
    Public Const CveCorreoAutoVentaja As String = "correo_auto_ventaja"
    Public Const CveHost As String = "host"
    Public Const CveHostBalanceador As String = "host_balanceador"
    Public Const CvePuerto As String = "puerto"
    Public Const CveUsuario As String = "usuario"
    Public Const CveClave As String = "clave"
    Public Const CveModoOperacion As String = "modo"
    Public Const CvePerfilActivo As String = "perfil_activo"
    Public Const CvePerfilCortado As String = "perfil_cortado"
    Public Const CveListaBloqueo As String = "lista_bloqueo"
    Public Const CveSubidaPorDefecto As String = "subida"
    Public Const CveBajadaPorDefecto As String = "bajada"
    Public Const CveServidorDhcp As String = "servidor_dhcp"
    Public Const CveVelocidadPorCola As String = "velocidad_por_cola"
    Public Const CveUsuarioEsMac As String = "usuario_es_mac"
    Public Const CveEspera As String = "espera"
    Public Const CveUsuarioAntena As String = "usuario_antena"
    Public Const CveClaveAntena As String = "clave_antena"
    Public Const CveClaveAntenaAc As String = "clave_antena_ac"
    Public Const CvePuertoAntena As String = "puerto_antena"
    Public Const CveProtocoloAntena As String = "protocolo_antena"

    ''' <summary>
    ''' Claves cuyo valor va cifrado y no se muestra jamás.
    ''' </summary>
    Public ReadOnly Secretas As String() = {CveClave, CveClaveAntena, CveClaveAntenaAc}

    Public Function EsSecreta(clave As String) As Boolean
        ' Case-insensitive, like the Explicacion dictionary, so "Clave" or "CLAVE" still counts as
        ' secret and gets encrypted on write.
        Return Secretas.Any(Function(k) String.Equals(k, clave, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Lo que la pantalla Trámites y las bitácoras le dicen al usuario sobre
    ''' cada clave. Sin esto, "subida" o "espera" son un acertijo.
    ''' </summary>
    Public ReadOnly Explicacion As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {CveDiaCorte, "Día del mes en que se corta a los morosos (si cae en fin de semana se recorre al lunes)"},
        {CveDiaCargo, "Día del mes con que nacen los cargos. NO es el mismo que el de corte"},
        {CveCorteAutomatico, "Si el corte del periodo se aplica solo"},
        {CveHoraCorte, "A partir de qué hora del día de corte se aplica"},
        {CvePeriodosVencidos, "Cuántos periodos sin pagar se toleran antes de cortar"},
        {CveCargoAutomatico, "Si el cargo del mes se genera solo al abrir el sistema"},
        {CveBajaAutomatica, "Si se manda al baúl solo a quien lleva demasiado sin pagar"},
        {CveMesesBaja, "Cuántos meses sin pagar antes de mandar al baúl"},
        {CveReactivarAlPagar, "Si al registrar el pago se reactiva solo en el router"},
        {CveDiasMaximosProrroga, "Tope de días de prórroga que se le pueden dar a un cliente por periodo"},
        {CveDiasVerCortados, "Días después del corte en que el monitoreo arranca mostrando también a los cortados"},
        {CveCorreoPagos, "Correo al que el cliente manda su comprobante. Lo anuncia el portal cautivo y lo lee el guardián: cambiarlo aquí cambia los dos"},
        {CveWhatsappPagos, "WhatsApp de pagos y reportes. Lo contesta una persona, así que sólo sirve dentro del horario"},
        {CveHorarioLv, "Horario de oficina de lunes a viernes, como 09:00-15:00. Vacío = cerrado"},
        {CveHorarioSab, "Horario del sábado. Vacío = cerrado"},
        {CveHorarioDom, "Horario del domingo y días festivos. Vacío = CERRADO"},
        {CveAsuntoPago, "Palabra que se le pide al cliente en el asunto del correo. La pide el portal y la busca el guardián: es UNA sola definición"},
        {CveCorreoAutoUmbral, "Puntos para que un pago llegado por correo se aplique SIN preguntar. Correo ya reconocido=100, nombre completo=60, monto exacto=25"},
        {CveCorreoAutoVentaja, "Ventaja que debe sacarle al segundo candidato. Dos parecidos no son certeza: son un volado con el dinero de alguien"},
        {CveHost, "IP del router de clientes (CCR)"},
        {CveHostBalanceador, "IP del router balanceador"},
        {CvePuerto, "Puerto SSH del router"},
        {CveUsuario, "Usuario con que se entra al router"},
        {CveClave, "Contraseña del router (guardada cifrada)"},
        {CveModoOperacion, "Cómo se corta: Hotspot, PPPoE o IP directa"},
        {CvePerfilActivo, "Perfil de hotspot del cliente al corriente"},
        {CvePerfilCortado, "Perfil de hotspot del cliente cortado"},
        {CveListaBloqueo, "Lista de direcciones donde se anota al cortado"},
        {CveSubidaPorDefecto, "Velocidad de subida por omisión"},
        {CveBajadaPorDefecto, "Velocidad de bajada por omisión"},
        {CveServidorDhcp, "Servidor DHCP donde se dan de alta los leases"},
        {CveVelocidadPorCola, "Si la velocidad se aplica con cola simple"},
        {CveUsuarioEsMac, "Si la cuenta de hotspot se llama igual que la MAC"},
        {CveEspera, "Segundos de espera al hablarle al router"},
        {CveUsuarioAntena, "Usuario con que se entra a las antenas"},
        {CveClaveAntena, "Contraseña de las antenas serie M (guardada cifrada)"},
        {CveClaveAntenaAc, "Contraseña de las antenas serie AC (guardada cifrada)"},
        {CvePuertoAntena, "Puerto SSH de las antenas"},
        {CveProtocoloAntena, "http o https para abrir la antena en el navegador"}
    }

    ''' <summary>
    ''' One flag per process: once the table is checked, later reads and writes skip the DDL.
    ''' Passing forzar runs the check again.
    ''' </summary>
    Private _verificado As Boolean = False

    ''' <summary>
    ''' Crea la tabla la primera vez que se pide, y de paso la columna que
    ''' marca los valores cifrados, para no reventar una base que ya existe.
    ''' </summary>
    Public Sub Asegurar(conn As MySqlConnection, Optional forzar As Boolean = False)
        ' In read-only mode nothing is created or altered. Reads still go to the SELECT, and if
        ' the table is missing, Leer falls back to porOmision through its Catch.
        If variables.SoloConsulta Then Return
        If _verificado AndAlso Not forzar Then Return

        ' CREATE IF NOT EXISTS leaves an existing table as it is, so a table without the secreto
        ' column keeps lacking it. The ALTER below adds it.
        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `configuracion` (
                `clave` varchar(60) NOT NULL,
                `valor` varchar(255) NOT NULL,
                `descripcion` varchar(255) DEFAULT NULL COMMENT 'Qué significa, en palabras',
                `fecha` datetime NOT NULL COMMENT 'Cuándo se cambió por última vez',
                `usuario` varchar(60) DEFAULT NULL COMMENT 'Quién lo cambió',
                `secreto` tinyint(1) NOT NULL DEFAULT 0 COMMENT 'El valor está cifrado',
                PRIMARY KEY (`clave`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        ' A failure while checking or adding the column leaves the flag unset, so the next call
        ' tries again.
        Try
            If Not MigracionesBD.ExisteColumna(conn, "configuracion", "secreto") Then
                Datos.Ejecutar(conn,
                               "ALTER TABLE `configuracion` ADD COLUMN `secreto` tinyint(1) NOT NULL DEFAULT 0",
                               Nothing)
            End If
        Catch
            Return
        End Try
        ' This is reached only if the CREATE and the column step did not fail. If either failed,
        ' the next call tries again.
        _verificado = True
    End Sub

    ''' <summary>
    ''' El valor de la configuración, o el valor por omisión si todavía no
    ''' existe (primer arranque o clave nueva).
    ''' </summary>
    Public Function Leer(conn As MySqlConnection, clave As String,
                         porOmision As String) As String
        ' Any failure returns porOmision instead of throwing: a missing table, a lost connection
        ' or a bad query. Callers can't tell an error from an absent key.
        Try
            Asegurar(conn)
            Dim v = Datos.Escalar(conn,
                                  "SELECT valor FROM configuracion WHERE clave = @c",
                                  Datos.Parametros("@c", clave))
            If v Is Nothing OrElse IsDBNull(v) Then Return porOmision
            ' Spaces around the stored value are dropped, and a blank value counts as not set.
            Dim s As String = Convert.ToString(v).Trim()
            If s = "" Then Return porOmision

            ' The stored text decides this, not the secreto column or Secretas. Any value that
            ' looks encrypted is decrypted, whatever its key.
            If CifradoConfiguracion.EsContenidoCifrado(s) Then
                Try
                    Return CifradoConfiguracion.Descifrar(s)
                Catch
                    ' A value that can't be decrypted gives porOmision, never the encrypted text.
                    Return porOmision
                End Try
            End If
            Return s
        Catch
            Return porOmision
        End Try
    End Function

    Public Function LeerEntero(conn As MySqlConnection, clave As String,
                               porOmision As Integer) As Integer
        Dim v As Integer
        ' The default goes through Leer as text, so an absent key parses back to the same number.
        ' A stored value that isn't a whole number, like "5 días", also falls back to porOmision.
        If Integer.TryParse(Leer(conn, clave, porOmision.ToString()), v) Then Return v
        Return porOmision
    End Function

    ''' <summary>
    ''' Casilla prendida o apagada. Se acepta lo mismo que una casilla manda:
    ''' si / sí / 1 / true / no (cualquier cosa que no sea un sí, cuenta no).
    ''' </summary>
    Public Function LeerBooleano(conn As MySqlConnection, clave As String,
                                 porOmision As Boolean) As Boolean
        ' Lowercased with the invariant culture, so "Sí" and "SI" count as yes. Any other text,
        ' including "yes" or "on", is false. A missing key turns the default into "si" or "no",
        ' and it comes back the same.
        Dim v = Leer(conn, clave, If(porOmision, "si", "no")).Trim().ToLowerInvariant()
        Return v = "si" OrElse v = "sí" OrElse v = "1" OrElse v = "true"
    End Function

    Public Sub Escribir(conn As MySqlConnection, clave As String, valor As String)
        If variables.SoloConsulta Then Return
        Asegurar(conn)
        Dim usuario As String = Sesion.NombreUsuarioActual
        ' A blank user is stored as "(sin firma)", so the usuario column is never empty after a
        ' write from here.
        If usuario Is Nothing OrElse usuario.Trim() = "" Then usuario = "(sin firma)"

        Dim secreta As Boolean = EsSecreta(clave)
        ' Nothing becomes empty text because valor is NOT NULL. An empty secret is stored empty
        ' and unencrypted, and Leer then treats it as not set.
        Dim guardado As String = If(valor, "")
        If secreta AndAlso guardado <> "" Then guardado = CifradoConfiguracion.Cifrar(guardado)

        ' Upsert on the primary key clave replaces the whole row. The descripcion is refreshed
        ' from Explicacion, so editing the dictionary text reaches the table at the next write. A
        ' key with no entry gets a NULL description.
        Datos.Ejecutar(conn, "
            INSERT INTO configuracion (clave, valor, descripcion, fecha, usuario, secreto)
            VALUES (@c, @v, @d, @f, @u, @s)
            ON DUPLICATE KEY UPDATE
                valor = VALUES(valor), descripcion = VALUES(descripcion),
                fecha = VALUES(fecha), usuario = VALUES(usuario), secreto = VALUES(secreto)",
                       Datos.Parametros("@s", If(secreta, 1, 0), "@c", clave,
                                        "@v", guardado,
                                        "@d", If(Explicacion.ContainsKey(clave), Explicacion(clave), Nothing),
                                        "@f", Date.Now, "@u", usuario))
    End Sub

    Public Sub EscribirEntero(conn As MySqlConnection, clave As String, valor As Integer)
        Escribir(conn, clave, valor.ToString())
    End Sub

    Public Sub EscribirBooleano(conn As MySqlConnection, clave As String, valor As Boolean)
        Escribir(conn, clave, If(valor, "si", "no"))
    End Sub

    ''' <summary>
    ''' Llena la tabla con el valor de hoy, sin pisar los que ya haya.
    ''' Se usa al mudar una configuración que antes vivía en un archivo: se
    ''' siembra de lo mudado, y desde ese día la tabla es de donde sale.
    ''' </summary>
    Public Sub SembrarSiFalta(conn As MySqlConnection, clave As String, valor As String)
        If variables.SoloConsulta Then Return
        Asegurar(conn)
        Dim secreta As Boolean = EsSecreta(clave)
        Dim guardado As String = If(valor, "")
        If secreta AndAlso guardado <> "" Then guardado = CifradoConfiguracion.Cifrar(guardado)
        ' Unlike Escribir, this leaves an existing row untouched, whatever its value, even a blank
        ' one. The existence check and the insert are a single statement.
        Datos.Ejecutar(conn, "
            INSERT INTO configuracion (clave, valor, descripcion, fecha, usuario, secreto)
            SELECT @c, @v, @d, @f, @u, @s FROM DUAL
             WHERE NOT EXISTS (SELECT 1 FROM configuracion WHERE clave = @c)",
                       Datos.Parametros("@s", If(secreta, 1, 0), "@c", clave,
                                        "@v", guardado,
                                        "@d", If(Explicacion.ContainsKey(clave), Explicacion(clave), Nothing),
                                        "@f", Date.Now, "@u", "(mudanza del archivo)"))
    End Sub

    ''' <summary>
    ''' Para la pantalla Trámites, en castellano. Las cifradas no se leen: se
    ''' dice que están guardadas, cifradas.
    ''' </summary>
    Public Function Todas(conn As MySqlConnection) As DataTable
        Asegurar(conn)
        ' Masking happens in the SQL, so the stored text of a secret row never reaches the
        ' DataTable. The secreto column decides it, not Secretas.
        Return Datos.Consultar(conn, "SELECT clave,
                    CASE WHEN COALESCE(secreto,0) = 1 THEN '(guardada, cifrada)' ELSE valor END AS valor,
                    COALESCE(descripcion,'') AS descripcion,
                    fecha, COALESCE(usuario,'') AS usuario, COALESCE(secreto,0) AS secreto
               FROM configuracion ORDER BY clave", Nothing)
    End Function

End Module
