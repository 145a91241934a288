' Holds the router access data and the business rules in shared properties. They come from a local
' encrypted key=value file and from the database table reached through ConfiguracionSistema.
' Cargar runs once per process unless forced: it applies the file, then CargarDeLaBase seeds the
' base with the current values and reads every key back, so base values override file values. With
' no file or a blank one, Cargar takes the base values and then calls Guardar, which writes the
' encrypted file and then every value to the base. The Valor helpers turn file text into typed
' values and fall back to the value already held.
Imports MySql.Data.MySqlClient

''' <summary>
''' Because the constructor is private and the class cannot be inherited, callers use only the
''' shared members. Every property is therefore process-wide state, seen by all callers at once.
''' </summary>
Public NotInheritable Class MikrotikConfiguracion

    ''' <summary>
    ''' Stored in the file and the base by its name through ToString, and turned back into a member
    ''' by ValorModo.
    ''' </summary>
    Public Enum ModoOperacion
        Hotspot
        Pppoe
        IpDirecta
    End Enum

    '====================================================================
    '  ACCESO AL ROUTER Y REGLAS DEL NEGOCIO
    '--------------------------------------------------------------------
    '  Los datos del router Mikrotik de esta computadora se guardan en un
    '  archivo local cifrado. Todo se guarda además en la tabla
    '  'configuracion' de la base, y al cargar mandan los valores de ahí.
    '====================================================================

    '----------- Conexión al router (declaradas en esta computadora) -----
    Public Shared Property Host As String = "192.168.10.2"
    ''' <summary>
    ''' These initial values hold until Cargar replaces them. They are also what CargarDeLaBase
    ''' offers as seeds for keys the base does not have yet, so on a fresh base they become the
    ''' stored values.
    ''' </summary>
    Public Shared Property Puerto As Integer = 22
    Public Shared Property Usuario As String = "usuario.router"
    Public Shared Property Clave As String = "CLAVE_ROUTER"
    Public Shared Property Modo As ModoOperacion = ModoOperacion.Hotspot
    Public Shared Property HostBalanceador As String = "192.168.10.1"

    '----------- Perfiles y bloqueo (usados por el flujo de corte) -------
    Public Shared Property PerfilActivo As String = "default"
    Public Shared Property PerfilCortado As String = ""
    Public Shared Property ListaBloqueo As String = "cortados"

    '----------- Velocidades por omisión de los clientes ------------------
    Public Shared Property SubidaPorDefecto As String = "1M"
    Public Shared Property BajadaPorDefecto As String = "5M"
    Public Shared Property VelocidadPorCola As Boolean = True
    Public Shared Property UsuarioHotspotEsMac As Boolean = True

    '----------- Servidor DHCP (solo IP fija) ------------------------------
    Public Shared Property ServidorDhcp As String = ""
    ''' <summary>
    ''' No bound is applied after reading it from the base, unlike the clamped rule values below.
    ''' </summary>
    Public Shared Property TiempoEsperaSegundos As Integer = 15

    '----------- Ciclo del crédito (las reglas viven en la BD) --------------
    Public Shared Property DiaCorte As Integer = 3
    Public Shared Property DiaCargo As Integer = 4

    '----------- Interruptores del manejo automático de créditos -------------
    Public Shared Property CorteAutomaticoActivo As Boolean = True
    ''' <summary>
    ''' Both load paths clamp it to 0..23. For example, a stored 30 becomes 23.
    ''' </summary>
    Public Shared Property HoraCorte As Integer = 9
    '  Días que se siguen mostrando los renglones cortados.
    Public Shared Property DiasVerCortados As Integer = 3
    '  Periodos vencidos de diferencia para cortar el servicio (mínimo 1).
    Public Shared Property PeriodosVencidosParaCortar As Integer = 1
    Public Shared Property CargoAutomaticoActivo As Boolean = True
    Public Shared Property BajaAutomaticaActiva As Boolean = False
    ''' <summary>
    ''' Both load paths raise it to at least 2. For example, a stored 1 becomes 2.
    ''' </summary>
    Public Shared Property MesesParaBajaAutomatica As Integer = 3

    '----------- Cortesía ---------------------------------------------------
    Public Shared Property ReactivarAlPagar As Boolean = True
    ''' <summary>
    ''' Both load paths raise it to at least 1, so a stored 0 becomes 1.
    ''' </summary>
    Public Shared Property DiasMaximosProrroga As Integer = 5

    '----------- Antena Ubiquiti (por entorno) ----------------------------
    '  - ProtocoloAntena: "http" por omisión.
    '  - PuertoAntena: 22 por omisión.
    Public Shared Property UsuarioAntena As String = "ubnt"
    Public Shared Property ClaveAntena As String = ""
    Public Shared Property ClaveAntenaAc As String = ""
    Public Shared Property PuertoAntena As Integer = 22
    Public Shared Property ProtocoloAntena As String = "http"

    '--------------------------------------------------------------------
    Private Const CarpetaConfiguracion As String = "C:\sistema"
    Private Const NombreArchivo As String = "mikrotik.txt"
    ''' <summary>
    ''' Cargar sets this before any reading, so a load that fails is not retried by later plain
    ''' Cargar calls; only forzar repeats it. Guardar also sets it, so a later plain Cargar does not
    ''' reload over values just saved.
    ''' </summary>
    Private Shared _cargada As Boolean = False

    Private Sub New()
    End Sub

    '----------- Archivo local: los datos del router -------------------------

    Public Shared Sub Cargar(Optional forzar As Boolean = False)
        ' Returns at once when already loaded, unless the caller passes forzar to reread the file
        ' and the base.
        If _cargada AndAlso Not forzar Then Return
        _cargada = True
        Try
            Dim ruta As String = RutaArchivo()
            ' With no file yet, the base is read first, then Guardar writes the resulting values
            ' to the file and to the base. Then the method returns.
            If Not IO.File.Exists(ruta) Then
                ' A Return inside the Try exits the method, so the CargarDeLaBase after End Try
                ' does not run a second time on this path. If the base is unreachable, Guardar
                ' writes the current values, the defaults on a first run, into the new file.
                CargarDeLaBase()
                Guardar()
                Return
            End If
            Dim contenido As String = IO.File.ReadAllText(ruta).Trim()
            ' A file that holds only whitespace is handled like a missing file.
            If String.IsNullOrWhiteSpace(contenido) Then
                CargarDeLaBase()
                Guardar()
                Return
            End If
            ' The file is decrypted only when EsContenidoCifrado recognizes it, so a plain-text
            ' file in the same key=value format is also read.
            If CifradoConfiguracion.EsContenidoCifrado(contenido) Then
                contenido = CifradoConfiguracion.Descifrar(contenido)
            End If
            ' Every assignment below passes the current value as the fallback, so a key missing
            ' from the file leaves that property unchanged. Any exception while reading,
            ' decrypting or parsing is swallowed by the empty Catch, and the base is still
            ' consulted afterward. Properties assigned before the failure keep their file values.
            Dim valores As Dictionary(Of String, String) = LeerValores(contenido)
            Host = Valor(valores, "host", Host)
            HostBalanceador = Valor(valores, "host_balanceador", HostBalanceador)
            ' ValorEntero accepts only positive integers, so puerto=0 or a non-numeric port keeps
            ' the previous value.
            Puerto = ValorEntero(valores, "puerto", Puerto)
            Usuario = Valor(valores, "usuario", Usuario)
            Clave = Valor(valores, "clave", Clave)
            ' Unlike the other keys, an unrecognized modo does not keep the previous value:
            ' ValorModo returns Hotspot.
            Modo = ValorModo(Valor(valores, "modo", Modo.ToString()))
            PerfilActivo = Valor(valores, "perfil_activo", PerfilActivo)
            PerfilCortado = Valor(valores, "perfil_cortado", PerfilCortado)
            ListaBloqueo = Valor(valores, "lista_bloqueo", ListaBloqueo)
            SubidaPorDefecto = Valor(valores, "subida", SubidaPorDefecto)
            BajadaPorDefecto = Valor(valores, "bajada", BajadaPorDefecto)
            ServidorDhcp = Valor(valores, "servidor_dhcp", ServidorDhcp)
            VelocidadPorCola = ValorBooleano(valores, "velocidad_por_cola", VelocidadPorCola)
            UsuarioHotspotEsMac = ValorBooleano(valores, "usuario_es_mac", UsuarioHotspotEsMac)
            ' Guardar never writes these rule keys into the file. They take effect here only if
            ' present, and the base value read afterward replaces them whenever the base answers.
            DiaCorte = ValorEntero(valores, "dia_corte", DiaCorte)
            DiaCargo = ValorEntero(valores, "dia_cargo", DiaCargo)
            CorteAutomaticoActivo = ValorBooleano(valores, "corte_automatico", CorteAutomaticoActivo)
            ' Because ValorEntero already rejects 0, hora_corte=0 in the file keeps the previous
            ' hour, e.g. 9. The clamp only limits large values, such as 25 becoming 23.
            HoraCorte = Math.Min(Math.Max(ValorEntero(valores, "hora_corte", HoraCorte), 0), 23)
            PeriodosVencidosParaCortar = Math.Max(1, ValorEntero(valores, "periodos_vencidos", PeriodosVencidosParaCortar))
            CargoAutomaticoActivo = ValorBooleano(valores, "cargo_automatico", CargoAutomaticoActivo)
            BajaAutomaticaActiva = ValorBooleano(valores, "baja_automatica", BajaAutomaticaActiva)
            ' A file value of 1 becomes 2. Values of 0 or below are rejected by ValorEntero first,
            ' so they keep the current value.
            MesesParaBajaAutomatica = Math.Max(2, ValorEntero(valores, "meses_baja", MesesParaBajaAutomatica))
            ReactivarAlPagar = ValorBooleano(valores, "reactivar_al_pagar", ReactivarAlPagar)
            DiasMaximosProrroga = Math.Max(1, ValorEntero(valores, "dias_maximos_prorroga", DiasMaximosProrroga))
            ' DiasVerCortados has no file key. It is read and written only through the base.
            TiempoEsperaSegundos = ValorEntero(valores, "espera", TiempoEsperaSegundos)
            UsuarioAntena = Valor(valores, "usuario_antena", UsuarioAntena)
            ClaveAntena = Valor(valores, "clave_antena", ClaveAntena)
            ClaveAntenaAc = Valor(valores, "clave_antena_ac", ClaveAntenaAc)
            PuertoAntena = ValorEntero(valores, "puerto_antena", PuertoAntena)
            ProtocoloAntena = Valor(valores, "protocolo_antena", ProtocoloAntena)
        Catch
        End Try
        '  Las reglas del negocio viven en la base. Se toman de ahí.
        CargarDeLaBase()
    End Sub

    ''' <summary>
    ''' Seeds first, then reads. Each key is offered the value currently in memory, so whatever came
    ''' from the file, or the defaults, fills keys the base lacks. The reads that follow then bring
    ''' the stored value back into memory for every key.
    ''' </summary>
    Private Shared Sub CargarDeLaBase()
        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                ' Called before any seed or read of the configuracion keys, on the same
                ' connection.
                ConfiguracionSistema.Asegurar(conexion, False)
                ' Booleans are seeded as "si" or "no", the same words Guardar writes to the file.
                ConfiguracionSistema.SembrarSiFalta(conexion, "dia_corte", DiaCorte.ToString)
                ConfiguracionSistema.SembrarSiFalta(conexion, "dia_cargo", DiaCargo.ToString)
                ConfiguracionSistema.SembrarSiFalta(conexion, "corte_automatico",
                    If(CorteAutomaticoActivo, "si", "no"))
                ConfiguracionSistema.SembrarSiFalta(conexion, "hora_corte", HoraCorte.ToString)
                ConfiguracionSistema.SembrarSiFalta(conexion, "dias_ver_cortados", DiasVerCortados.ToString)
                ConfiguracionSistema.SembrarSiFalta(conexion, "periodos_vencidos", PeriodosVencidosParaCortar.ToString)
                ConfiguracionSistema.SembrarSiFalta(conexion, "cargo_automatico",
                    If(CargoAutomaticoActivo, "si", "no"))
                ConfiguracionSistema.SembrarSiFalta(conexion, "baja_automatica",
                    If(BajaAutomaticaActiva, "si", "no"))
                ConfiguracionSistema.SembrarSiFalta(conexion, "meses_baja", MesesParaBajaAutomatica.ToString)
                ConfiguracionSistema.SembrarSiFalta(conexion, "reactivar_al_pagar",
                    If(ReactivarAlPagar, "si", "no"))
                ConfiguracionSistema.SembrarSiFalta(conexion, "dias_maximos_prorroga", DiasMaximosProrroga.ToString)
                '  Datos del router: si la base ya los tiene, mandan. Si no, se
                '  siembra lo que traiga este archivo (o los defaults).
                ConfiguracionSistema.SembrarSiFalta(conexion, "host", Host)
                ConfiguracionSistema.SembrarSiFalta(conexion, "host_balanceador", HostBalanceador)
                ConfiguracionSistema.SembrarSiFalta(conexion, "puerto", Puerto.ToString)
                ConfiguracionSistema.SembrarSiFalta(conexion, "usuario", Usuario)
                ConfiguracionSistema.SembrarSiFalta(conexion, "clave", Clave)
                ConfiguracionSistema.SembrarSiFalta(conexion, "modo", Modo.ToString)
                ConfiguracionSistema.SembrarSiFalta(conexion, "perfil_activo", PerfilActivo)
                ConfiguracionSistema.SembrarSiFalta(conexion, "perfil_cortado", PerfilCortado)
                ConfiguracionSistema.SembrarSiFalta(conexion, "lista_bloqueo", ListaBloqueo)
                ConfiguracionSistema.SembrarSiFalta(conexion, "subida", SubidaPorDefecto)
                ConfiguracionSistema.SembrarSiFalta(conexion, "bajada", BajadaPorDefecto)
                ConfiguracionSistema.SembrarSiFalta(conexion, "servidor_dhcp", ServidorDhcp)
                ConfiguracionSistema.SembrarSiFalta(conexion, "velocidad_por_cola",
                    If(VelocidadPorCola, "si", "no"))
                ConfiguracionSistema.SembrarSiFalta(conexion, "usuario_es_mac",
                    If(UsuarioHotspotEsMac, "si", "no"))
                ConfiguracionSistema.SembrarSiFalta(conexion, "espera", TiempoEsperaSegundos.ToString)
                '  Antena Ubiquiti.
                ConfiguracionSistema.SembrarSiFalta(conexion, "usuario_antena", UsuarioAntena)
                ConfiguracionSistema.SembrarSiFalta(conexion, "clave_antena", ClaveAntena)
                ConfiguracionSistema.SembrarSiFalta(conexion, "clave_antena_ac", ClaveAntenaAc)
                ConfiguracionSistema.SembrarSiFalta(conexion, "puerto_antena", PuertoAntena.ToString)
                ConfiguracionSistema.SembrarSiFalta(conexion, "protocolo_antena", ProtocoloAntena)
                '  Todos los datos del router y las reglas viven en la base.
                DiaCorte = ConfiguracionSistema.LeerEntero(conexion, "dia_corte", DiaCorte)
                DiaCargo = ConfiguracionSistema.LeerEntero(conexion, "dia_cargo", DiaCargo)
                CorteAutomaticoActivo = ConfiguracionSistema.LeerBooleano(
                    conexion, "corte_automatico", CorteAutomaticoActivo)
                HoraCorte = Math.Min(Math.Max(ConfiguracionSistema.LeerEntero(
                    conexion, "hora_corte", HoraCorte), 0), 23)
                ' Negative stored values become 0. Unlike the file path, nothing here turns 0 into
                ' the previous value.
                DiasVerCortados = Math.Max(0, ConfiguracionSistema.LeerEntero(
                    conexion, "dias_ver_cortados", DiasVerCortados))
                PeriodosVencidosParaCortar = Math.Max(1, ConfiguracionSistema.LeerEntero(
                    conexion, "periodos_vencidos", PeriodosVencidosParaCortar))
                CargoAutomaticoActivo = ConfiguracionSistema.LeerBooleano(
                    conexion, "cargo_automatico", CargoAutomaticoActivo)
                BajaAutomaticaActiva = ConfiguracionSistema.LeerBooleano(
                    conexion, "baja_automatica", BajaAutomaticaActiva)
                MesesParaBajaAutomatica = Math.Max(2, ConfiguracionSistema.LeerEntero(
                    conexion, "meses_baja", MesesParaBajaAutomatica))
                ReactivarAlPagar = ConfiguracionSistema.LeerBooleano(
                    conexion, "reactivar_al_pagar", ReactivarAlPagar)
                DiasMaximosProrroga = Math.Max(1, ConfiguracionSistema.LeerEntero(
                    conexion, "dias_maximos_prorroga", DiasMaximosProrroga))
                Host = ConfiguracionSistema.Leer(conexion, "host", Host)
                HostBalanceador = ConfiguracionSistema.Leer(conexion, "host_balanceador", HostBalanceador)
                Puerto = ConfiguracionSistema.LeerEntero(conexion, "puerto", Puerto)
                Usuario = ConfiguracionSistema.Leer(conexion, "usuario", Usuario)
                Clave = ConfiguracionSistema.Leer(conexion, "clave", Clave)
                ' A stored modo that cannot be parsed becomes Hotspot, as with the file.
                Modo = ValorModo(ConfiguracionSistema.Leer(conexion, "modo", Modo.ToString()))
                PerfilActivo = ConfiguracionSistema.Leer(conexion, "perfil_activo", PerfilActivo)
                PerfilCortado = ConfiguracionSistema.Leer(conexion, "perfil_cortado", PerfilCortado)
                ListaBloqueo = ConfiguracionSistema.Leer(conexion, "lista_bloqueo", ListaBloqueo)
                SubidaPorDefecto = ConfiguracionSistema.Leer(conexion, "subida", SubidaPorDefecto)
                BajadaPorDefecto = ConfiguracionSistema.Leer(conexion, "bajada", BajadaPorDefecto)
                ServidorDhcp = ConfiguracionSistema.Leer(conexion, "servidor_dhcp", ServidorDhcp)
                VelocidadPorCola = ConfiguracionSistema.LeerBooleano(
                    conexion, "velocidad_por_cola", VelocidadPorCola)
                UsuarioHotspotEsMac = ConfiguracionSistema.LeerBooleano(
                    conexion, "usuario_es_mac", UsuarioHotspotEsMac)
                TiempoEsperaSegundos = ConfiguracionSistema.LeerEntero(
                    conexion, "espera", TiempoEsperaSegundos)
                '  Antena Ubiquiti.
                UsuarioAntena = ConfiguracionSistema.Leer(conexion, "usuario_antena", UsuarioAntena)
                ClaveAntena = ConfiguracionSistema.Leer(conexion, "clave_antena", ClaveAntena)
                ClaveAntenaAc = ConfiguracionSistema.Leer(conexion, "clave_antena_ac", ClaveAntenaAc)
                PuertoAntena = ConfiguracionSistema.LeerEntero(conexion, "puerto_antena", PuertoAntena)
                ' If the connection or any call throws, the empty Catch keeps the values already
                ' in memory. A failure partway through leaves earlier properties updated and later
                ' ones unchanged.
                ProtocoloAntena = ConfiguracionSistema.Leer(conexion, "protocolo_antena", ProtocoloAntena)
            End Using
        Catch
            '  Hasta que la base y la tabla existan, mandan los defaults.
        End Try
    End Sub

    ''' <summary>
    ''' Writes every property, including DiasVerCortados, which has no file key. Errors are
    ''' swallowed, so a failure partway can leave the base with only some keys updated, and the
    ''' caller is not told.
    ''' </summary>
    Private Shared Sub GuardarEnLaBase()
        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                ConfiguracionSistema.EscribirEntero(conexion, "dia_corte", DiaCorte)
                ConfiguracionSistema.EscribirEntero(conexion, "dia_cargo", DiaCargo)
                ConfiguracionSistema.EscribirBooleano(conexion, "corte_automatico", CorteAutomaticoActivo)
                ConfiguracionSistema.EscribirEntero(conexion, "hora_corte", HoraCorte)
                ConfiguracionSistema.EscribirEntero(conexion, "dias_ver_cortados", DiasVerCortados)
                ConfiguracionSistema.EscribirEntero(conexion, "periodos_vencidos", PeriodosVencidosParaCortar)
                ConfiguracionSistema.EscribirBooleano(conexion, "cargo_automatico", CargoAutomaticoActivo)
                ConfiguracionSistema.EscribirBooleano(conexion, "baja_automatica", BajaAutomaticaActiva)
                ConfiguracionSistema.EscribirEntero(conexion, "meses_baja", MesesParaBajaAutomatica)
                ConfiguracionSistema.EscribirBooleano(conexion, "reactivar_al_pagar", ReactivarAlPagar)
                ConfiguracionSistema.EscribirEntero(conexion, "dias_maximos_prorroga", DiasMaximosProrroga)
                '  Datos del router.
                ConfiguracionSistema.Escribir(conexion, "host", Host)
                ConfiguracionSistema.Escribir(conexion, "host_balanceador", HostBalanceador)
                ConfiguracionSistema.EscribirEntero(conexion, "puerto", Puerto)
                ConfiguracionSistema.Escribir(conexion, "usuario", Usuario)
                ConfiguracionSistema.Escribir(conexion, "clave", Clave)
                ConfiguracionSistema.Escribir(conexion, "modo", Modo.ToString())
                ConfiguracionSistema.Escribir(conexion, "perfil_activo", PerfilActivo)
                ConfiguracionSistema.Escribir(conexion, "perfil_cortado", PerfilCortado)
                ConfiguracionSistema.Escribir(conexion, "lista_bloqueo", ListaBloqueo)
                ConfiguracionSistema.Escribir(conexion, "subida", SubidaPorDefecto)
                ConfiguracionSistema.Escribir(conexion, "bajada", BajadaPorDefecto)
                ConfiguracionSistema.Escribir(conexion, "servidor_dhcp", ServidorDhcp)
                ConfiguracionSistema.EscribirBooleano(conexion, "velocidad_por_cola", VelocidadPorCola)
                ConfiguracionSistema.EscribirBooleano(conexion, "usuario_es_mac", UsuarioHotspotEsMac)
                ConfiguracionSistema.EscribirEntero(conexion, "espera", TiempoEsperaSegundos)
                '  Antena Ubiquiti.
                ConfiguracionSistema.Escribir(conexion, "usuario_antena", UsuarioAntena)
                ConfiguracionSistema.Escribir(conexion, "clave_antena", ClaveAntena)
                ConfiguracionSistema.Escribir(conexion, "clave_antena_ac", ClaveAntenaAc)
                ConfiguracionSistema.EscribirEntero(conexion, "puerto_antena", PuertoAntena)
                ConfiguracionSistema.Escribir(conexion, "protocolo_antena", ProtocoloAntena)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes the file first and the base second. Callers that change properties must call this, or
    ''' the change lives only in memory until the process ends.
    ''' </summary>
    Public Shared Sub Guardar()
        ' The file carries only router, speed and antenna keys, one per line, joined with LF. The
        ' # lines are skipped by LeerValores when read back. Values are written as-is, so a value
        ' containing a line break would split into another line on reading.
        Dim contenido As String = String.Join(vbLf, New String() {
            "# Acceso al router MikroTik (Wisp). Archivo cifrado, y SOLO de esta computadora.",
            "# Las reglas del negocio (dia de corte, prorrogas, bajas) NO viven aqui:",
            "# viven en la tabla `configuracion` de la base, firmadas por quien las cambia.",
            "host=" & Host,
            "host_balanceador=" & HostBalanceador,
            "puerto=" & Puerto.ToString(),
            "usuario=" & Usuario,
            "clave=" & Clave,
            "modo=" & Modo.ToString(),
            "perfil_activo=" & PerfilActivo,
            "perfil_cortado=" & PerfilCortado,
            "lista_bloqueo=" & ListaBloqueo,
            "subida=" & SubidaPorDefecto,
            "bajada=" & BajadaPorDefecto,
            "servidor_dhcp=" & ServidorDhcp,
            "velocidad_por_cola=" & If(VelocidadPorCola, "si", "no"),
            "usuario_es_mac=" & If(UsuarioHotspotEsMac, "si", "no"),
            "espera=" & TiempoEsperaSegundos.ToString(),
            "usuario_antena=" & UsuarioAntena,
            "clave_antena=" & ClaveAntena,
            "clave_antena_ac=" & ClaveAntenaAc,
            "puerto_antena=" & PuertoAntena.ToString(),
            "protocolo_antena=" & ProtocoloAntena
        })
        ' This write has no Try. If it throws, the exception reaches the caller, and neither
        ' GuardarEnLaBase nor the _cargada flag runs.
        IO.File.WriteAllText(RutaArchivo(), CifradoConfiguracion.Cifrar(contenido))
        GuardarEnLaBase()
        _cargada = True
    End Sub

    '----------- Utilidades ----------------------------------------------------

    Public Shared Function DescripcionModo(valor As ModoOperacion) As String
        ' Returns a human-readable label for each of the three modes.
        Select Case valor
            Case ModoOperacion.Hotspot
                Return "Usuario de Hotspot (/ip hotspot user)"
            Case ModoOperacion.Pppoe
                Return "Secret PPPoE (/ppp secret)"
            Case ModoOperacion.IpDirecta
                Return "IP fija (address-list para cortes, cola simple para velocidad)"
        End Select
        ' Reached only for a value outside the three named members, such as one cast from an
        ' integer. The number's text is returned instead.
        Return valor.ToString()
    End Function

    ''' <summary>
    ''' True only for IpDirecta, the one mode whose label names a fixed IP.
    ''' </summary>
    Public Shared Function IdentificadorEsIP(valor As ModoOperacion) As Boolean
        Return valor = ModoOperacion.IpDirecta
    End Function

    Public Shared Function RutaArchivo() As String
        ' The C:\sistema folder wins whenever it exists. Otherwise the file sits next to the
        ' executable, so its location depends on that folder being present at call time.
        If IO.Directory.Exists(CarpetaConfiguracion) Then
            Return IO.Path.Combine(CarpetaConfiguracion, NombreArchivo)
        End If
        Return IO.Path.Combine(Application.StartupPath, NombreArchivo)
    End Function

    ''' <summary>
    ''' Parses key=value text into a dictionary whose keys ignore case. A later duplicate key
    ''' overwrites an earlier one.
    ''' </summary>
    Private Shared Function LeerValores(contenido As String) As Dictionary(Of String, String)
        Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' CRLF is replaced first, then any lone CR, so files with Windows, old Mac or Unix line
        ' endings all split on LF. For example, "a=1" CR LF "b=2" gives two lines.
        Dim lineas() As String = contenido.Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10)).Split(ChrW(10))
        For Each linea As String In lineas
            Dim renglon As String = linea.Trim()
            ' Skips blank lines, lines starting with #, and lines without "=".
            If renglon = "" OrElse renglon.StartsWith("#") OrElse Not renglon.Contains("=") Then
                Continue For
            End If
            ' Splits only at the first "=", so values may contain "=". For example, "clave=a=b"
            ' yields key "clave" and value "a=b".
            Dim partes() As String = renglon.Split(New Char() {"="c}, 2)
            ' Both key and value are trimmed, so spaces at either end of a value are not kept.
            valores(partes(0).Trim()) = partes(1).Trim()
        Next
        Return valores
    End Function

    ''' <summary>
    ''' Returns the raw text when the key is present, even if empty. An empty line such as
    ''' "perfil_cortado=" therefore sets the property to an empty string.
    ''' </summary>
    Private Shared Function Valor(valores As Dictionary(Of String, String), clave As String, valorDefault As String) As String
        If valores.ContainsKey(clave) Then
            Return valores(clave)
        End If
        Return valorDefault
    End Function

    Private Shared Function ValorEntero(valores As Dictionary(Of String, String), clave As String, valorDefault As Integer) As Integer
        Dim numero As Integer
        ' Only strictly positive integers are accepted. Missing keys, text that is not a number, 0
        ' and negatives all return valorDefault.
        If valores.ContainsKey(clave) AndAlso Integer.TryParse(valores(clave), numero) AndAlso numero > 0 Then
            Return numero
        End If
        Return valorDefault
    End Function

    Private Shared Function ValorBooleano(valores As Dictionary(Of String, String), clave As String, valorDefault As Boolean) As Boolean
        If Not valores.ContainsKey(clave) Then
            Return valorDefault
        End If
        ' Matching ignores case and surrounding spaces, and accepts "sí" with the accent.
        Select Case valores(clave).Trim().ToLowerInvariant()
            Case "si", "sí", "true", "1", "yes"
                Return True
            Case "no", "false", "0"
                Return False
        End Select
        ' Any unrecognized word, such as "quizá", keeps valorDefault rather than choosing false.
        Return valorDefault
    End Function

    Private Shared Function ValorModo(texto As String) As ModoOperacion
        Dim modo As ModoOperacion
        ' Parsing ignores case, so "pppoe" gives Pppoe. Enum.TryParse also accepts numeric text,
        ' such as "2" for IpDirecta.
        If [Enum].TryParse(texto, True, modo) Then
            Return modo
        End If
        ' Null, empty or unknown text falls back to Hotspot.
        Return ModoOperacion.Hotspot
    End Function

End Class
