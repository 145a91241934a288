Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Punto único de acceso operativo al router. Abre UNA conexión SSH e invoca la
''' instrucción idéntica que el operador escribiría a mano. Operaciones de
''' escritura: "corte", "activación", "cambio de velocidad", la baja de un equipo
''' y el alta de un cliente (reservación DHCP por MAC, cola con la velocidad del
''' plan y, si vino identificador, la cuenta del modo activo). Las consultas son
''' de solo lectura.
''' Cada operación devuelve un ResultadoMikrotik; el llamador decide cómo informarlo.
''' </summary>
Public Class MikrotikServicio
    Implements IDisposable

    ''' <summary>
    ''' One channel is used for the object's whole lifetime, and Dispose closes it.
    ''' </summary>
    Private ReadOnly ssh As New SshMikrotik()
    ' Errores acumulados por el SshMikrotik durante la operación actual.
    Private ReadOnly erroresOperacion As New List(Of String)
    ' Traza del intercambio con el router: cada instrucción enviada y cada respuesta
    ' cruda recibida, en orden. El llamador la consulta para depuración.
    Public ReadOnly Property Traza As New List(Of String)

    ''' <summary>
    ''' Errores del router acumulados en la operación actual, ya unidos en una sola
    ''' cadena. Cada operación lo limpia al empezar (IniciarOperacion) y terminado
    ''' el cambio lo inspecciona: un comando rechazado (una entrada que ya no
    ''' existe, un formato inválido) no levanta excepción, solo llena el
    ''' UltimoError del canal; sin esta revisión el fallo se declararía éxito.
    ''' </summary>
    Private ReadOnly Property ErrorOperacion As String
        Get
            Return String.Join(" | ", erroresOperacion)
        End Get
    End Property

    ' Punto de partida de toda operación: sin errores del intento anterior.
    Private Sub IniciarOperacion()
        erroresOperacion.Clear()
    End Sub

    Public ReadOnly Property Conectado As Boolean
        Get
            Return ssh.Conectado
        End Get
    End Property

    ''' <summary>Abre la conexión SSH con la configuración vigente.</summary>
    Public Function Conectar() As ResultadoMikrotik
        MikrotikConfiguracion.Cargar(False)
        If ssh.Connect() Then
            Return ResultadoMikrotik.Ok($"Conectado a {MikrotikConfiguracion.Host}:{MikrotikConfiguracion.Puerto} como {MikrotikConfiguracion.Usuario}.")
        End If
        Return ResultadoMikrotik.Falla($"No se pudo conectar por SSH a {MikrotikConfiguracion.Host}:{MikrotikConfiguracion.Puerto}. {ssh.UltimoError}" & vbCrLf &
                                       "Verifica que el servicio SSH esté habilitado en el router " &
                                       "(/ip service enable ssh) y que el usuario tenga permiso.")
    End Function

    ''' <summary>
    ''' Prueba la conexión con el router: conecta y ejecuta una consulta inocua
    ''' (identidad y recursos del sistema). No cambia nada.
    ''' </summary>
    Public Function ProbarConexion() As ResultadoMikrotik
        Dim conexion As ResultadoMikrotik = Conectar()
        If Not conexion.Exito Then Return conexion

        Dim identidad As String = Ejecutar("/system identity print")
        Dim recursos As String = Ejecutar("/system resource print")
        ' Only the identity reply is checked. A failed resources query still returns success.
        If identidad.StartsWith("ERROR:") Then
            Return ResultadoMikrotik.Falla("Se conectó, pero el router rechazó el comando de prueba. " & ssh.UltimoError, identidad)
        End If
        Return ResultadoMikrotik.Ok(conexion.Mensaje, identidad & vbCrLf & recursos)
    End Function

    ''' <summary>
    ''' Da de alta a un cliente nuevo en el router: un lease DHCP estático atado a
    ''' la MAC con la IP y el comentario (y el servidor DHCP configurado, si lo
    ''' hay), la cola simple por IP con la velocidad del plan y, si vino
    ''' identificador, la cuenta del modo activo. El router desconoce todo lo demás
    ''' (precio, zona, fecha de corte, teléfono): eso queda en el sistema.
    ''' </summary>
    Public Function AltaCliente(comentario As String, ip As String, mac As String,
                                subida As String, bajada As String,
                                Optional identificadorCuenta As String = "",
                                Optional claveCuenta As String = "") As ResultadoMikrotik
        IniciarOperacion()
        If Not Conectado Then Return ResultadoMikrotik.Falla("No hay conexión con el router.")

        ' La reservación va por IP + MAC; se valida antes de hablarle al router.
        Dim valIP = ValidarIP(ip)
        If valIP IsNot Nothing Then Return valIP
        Dim macNorm As String = NormalizarMac(mac)
        ' The MAC is validated before any command is sent, so a bad MAC leaves the router
        ' untouched.
        If macNorm = "" Then Return ResultadoMikrotik.Falla($"'{mac}' no es una MAC válida. Usa el formato AA:BB:CC:DD:EE:FF.")
        Dim valVel = ValidarVelocidades(subida, bajada)
        If valVel IsNot Nothing Then Return valVel

        ' El comentario viaja entre comillas dentro del script del router: un salto
        ' de línea lo cerraría a la mitad. (Las comillas se escapan más abajo.)
        If comentario IsNot Nothing AndAlso
           (comentario.Contains(vbCr) OrElse comentario.Contains(vbLf)) Then
            Return ResultadoMikrotik.Falla("El comentario del cliente contiene saltos de línea y no se puede enviar al router.")
        End If

        Dim ipEsc As String = EscaparValor(ip.Trim())
        Dim macEsc As String = EscaparValor(macNorm)
        Dim comEsc As String = EscaparValor(If(comentario, "").Trim())
        ' Upload comes first, then download. For example, "2m" and "10M" give "2M/10M".
        Dim limite As String = $"{NormalizarVelocidad(subida)}/{NormalizarVelocidad(bajada)}"
        Dim salida As New StringBuilder()

        ' 1) Lease DINÁMICO con esa MAC → se promueve (make-static), para que no
        '    haya dos leases con la misma MAC al hacer el set.
        salida.AppendLine(Ejecutar(
            $":if ([:len [/ip dhcp-server lease find mac-address=""{macEsc}"" dynamic=yes]] > 0) do={{" &
            $"/ip dhcp-server lease make-static [find mac-address=""{macEsc}"" dynamic=yes]}}"))
        ' 2) Sin lease con esa MAC se crea (con el servidor DHCP configurado, si lo
        '    hay); si ya existe se corrigen su IP y su comentario.
        Dim parametroServidor As String = If(String.IsNullOrWhiteSpace(MikrotikConfiguracion.ServidorDhcp), "",
            $" server=""{EscaparValor(MikrotikConfiguracion.ServidorDhcp.Trim())}""")
        salida.AppendLine(Ejecutar(
            $":if ([:len [/ip dhcp-server lease find mac-address=""{macEsc}""]] = 0) do={{" &
            $"/ip dhcp-server lease add address=""{ipEsc}"" mac-address=""{macEsc}"" comment=""{comEsc}""{parametroServidor}}} else={{" &
            $"/ip dhcp-server lease set [find mac-address=""{macEsc}""] address=""{ipEsc}"" comment=""{comEsc}""}}"))
        ' This is checked before the queue is touched, so a rejected lease never leaves a queue or
        ' account behind.
        If ErrorOperacion <> "" Then
            Return ResultadoMikrotik.Falla($"El router rechazó el alta del lease de '{comentario}': {ErrorOperacion}", salida.ToString())
        End If

        ' La cola de velocidad por IP, en el mismo viaje.
        Dim queue As String = If(String.IsNullOrWhiteSpace(comentario), ip.Trim(), comentario.Trim())
        salida.AppendLine(AjustarCola(ip, limite, queue))

        ' Con identificador se crea también la cuenta del modo activo (usuario de
        ' hotspot o secret de PPPoE); en IP fija no hay cuenta. En hotspot con
        ' usuario por MAC, la cuenta lleva la MAC como nombre.
        Dim avisoCuenta As String = ""
        Dim identificadorDeCuenta As String = identificadorCuenta
        ' When hotspot users are named by MAC, the account is always created from the MAC, even if
        ' the caller passed no identifier.
        If MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot AndAlso
           MikrotikConfiguracion.UsuarioHotspotEsMac Then
            identificadorDeCuenta = macNorm
        End If
        If Not String.IsNullOrWhiteSpace(identificadorDeCuenta) AndAlso MikrotikConfiguracion.Modo <> MikrotikConfiguracion.ModoOperacion.IpDirecta Then
            ' comEsc is already escaped and must not be escaped again inside CrearCuenta.
            Dim resCuenta = CrearCuenta(identificadorDeCuenta, claveCuenta, comEsc, limite, salida)
            If Not resCuenta.Exito Then Return resCuenta
            avisoCuenta = " " & resCuenta.Mensaje
        End If

        ' En hotspot se borra la entrada de Host que el equipo tuviera, para que
        ' se registre de nuevo con su estado actual.
        If MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot Then
            Try
                ' A rejection by the router does not throw. It lands in erroresOperacion and is
                ' caught by the check below, not by this Catch.
                salida.AppendLine(Ejecutar($"/ip hotspot host remove [find mac-address=""{macEsc}""]"))
            Catch
                ' Sin host que quitar no hay nada que barrer.
            End Try
        End If
        ' Errors from the queue, the account and the host removal all accumulate and surface here
        ' together. The account may already exist when this fails.
        If ErrorOperacion <> "" Then
            Return ResultadoMikrotik.Falla($"El alta de '{comentario}' quedó incompleta: {ErrorOperacion}", salida.ToString())
        End If

        Dim avisoPrueba As String = ""
        If MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot Then
            Try
                ' This blocks the calling thread for two seconds, giving the device time to
                ' register in the hotspot before sessions are counted.
                System.Threading.Thread.Sleep(2000)
                Dim respPrueba As String = Ejecutar(
                    $":put [:len [/ip hotspot active find address=""{ipEsc}""]]")
                salida.AppendLine(respPrueba)
                Dim sesiones As New System.Text.StringBuilder()
                Dim sesionesN As Integer
                ' Only the digits of the reply are kept, so trailing line breaks or spaces do not
                ' break the parse. A reply with no digits counts as zero sessions.
                For Each car As Char In If(respPrueba, "")
                    If Char.IsDigit(car) Then sesiones.Append(car)
                Next
                Integer.TryParse(sesiones.ToString(), sesionesN)
                If sesionesN > 0 Then
                    avisoPrueba = " YA ESTA NAVEGANDO."
                Else
                    avisoPrueba = " OJO: todavia no entra al hotspot; no te vayas sin verlo navegar. Revisa que la antena este enlazada y vuelve a intentar."
                End If
            Catch
                ' Solo aviso: la prueba no afecta el resultado del alta.
            End Try
        End If

        Return ResultadoMikrotik.Ok(
            $"Cliente dado de alta en el router: lease fijo {ip} para la MAC {macNorm}, cola a {limite}.{avisoCuenta}{avisoPrueba}",
            salida.ToString())
    End Function

    ' Crea la cuenta del modo activo (usuario de hotspot o secret de PPPoE) o, si
    ' ya existe, le actualiza el comentario y la habilita.
    Private Function CrearCuenta(identificador As String, clave As String, comentarioEscapado As String,
                                 limite As String, salida As StringBuilder) As ResultadoMikrotik
        Dim idEsc As String = EscaparValor(identificador.Trim())
        Dim esHotspot As Boolean = MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot
        Dim ruta As String = If(esHotspot, "/ip hotspot user", "/ppp secret")
        Dim atributos As String
        ' A MAC-named hotspot user carries only a comment. There is no password, profile or
        ' rate-limit.
        If esHotspot AndAlso MikrotikConfiguracion.UsuarioHotspotEsMac Then
            atributos = $"comment=""{comentarioEscapado}"""
        Else
            Dim claveEsc As String = EscaparValor(If(clave, ""))
            Dim perfilEsc As String = EscaparValor(MikrotikConfiguracion.PerfilActivo)
            Dim servicio As String = If(esHotspot, "", " service=pppoe")
            ' With VelocidadPorCola the speed lives only in the simple queue, so the account gets
            ' no rate-limit.
            Dim velocidad As String = If(MikrotikConfiguracion.VelocidadPorCola, "", $" rate-limit=""{limite}""")
            atributos = $"password=""{claveEsc}"" profile=""{perfilEsc}""{velocidad} comment=""{comentarioEscapado}""{servicio}"
        End If
        salida.AppendLine(Ejecutar(
            $":if ([:len [{ruta} find name=""{idEsc}""]] = 0) do={{" &
            $"{ruta} add name=""{idEsc}"" {atributos}}} else={{" &
            $"{ruta} set [find name=""{idEsc}""] comment=""{comentarioEscapado}"" disabled=no}}"))
        If ErrorOperacion <> "" Then
            Return ResultadoMikrotik.Falla($"No se pudo crear la cuenta '{identificador}' en {ruta}: {ErrorOperacion}", salida.ToString())
        End If
        Return ResultadoMikrotik.Ok($"Cuenta '{identificador}' creada/actualizada en {ruta}.")
    End Function

    ' Ajusta la cola simple por IP: la crea si no existe (nombre por etiqueta y
    ' límite del plan) o le fija el límite si ya existe. Devuelve la respuesta
    ' del router; el llamador la agrega a su salida.
    Private Function AjustarCola(ip As String, limite As String, etiqueta As String) As String
        Dim ipEsc As String = EscaparValor(ip.Trim())
        Dim nombreEsc As String = EscaparValor(If(String.IsNullOrWhiteSpace(etiqueta), ip.Trim(), etiqueta.Trim()))
        ' The lookup matches the "/32" form the router stores for a single-host target, while add
        ' passes the bare IP. Dropping the "/32" from find would add a duplicate queue on every
        ' call.
        Return Ejecutar(
            $":if ([:len [/queue simple find target=""{ipEsc}/32""]] = 0) do={{" &
            $"/queue simple add name=""{nombreEsc}"" target=""{ipEsc}"" max-limit={limite}}} else={{" &
            $"/queue simple set [find target=""{ipEsc}/32""] max-limit={limite}}}")
    End Function

    ''' <summary>
    ''' Quita del router a un equipo por su MAC: en hotspot lo borra como usuario,
    ''' entrada de host y sesión activa; en todos los modos borra su lease DHCP.
    ''' Sirve para reemplazar un equipo cuya cuenta sigue a nombre de la MAC vieja.
    ''' </summary>
    Public Function QuitarEquipo(mac As String) As ResultadoMikrotik
        IniciarOperacion()
        If Not Conectado Then Return ResultadoMikrotik.Falla("No hay conexión con el router.")

        Dim macNorm As String = NormalizarMac(mac)
        If macNorm = "" Then Return ResultadoMikrotik.Falla($"'{mac}' no es una MAC válida. Usa el formato AA:BB:CC:DD:EE:FF.")
        Dim macEsc As String = EscaparValor(macNorm)
        Dim salida As New StringBuilder()
        ' Las entradas de hotspot solo existen en modo hotspot.
        If MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot Then
            salida.AppendLine(Ejecutar($"/ip hotspot user remove [find name=""{macEsc}""]"))
            salida.AppendLine(Ejecutar($"/ip hotspot host remove [find mac-address=""{macEsc}""]"))
            salida.AppendLine(Ejecutar($"/ip hotspot active remove [find user=""{macEsc}""]"))
        End If
        salida.AppendLine(Ejecutar($"/ip dhcp-server lease remove [find mac-address=""{macEsc}""]"))
        If ErrorOperacion <> "" Then
            Return ResultadoMikrotik.Falla(
                $"No se le pudo quitar al router el equipo {macNorm}: {ErrorOperacion}", salida.ToString())
        End If
        Return ResultadoMikrotik.Ok($"Se le quitó al router el equipo {macNorm}.", salida.ToString())
    End Function

    ''' <summary>
    ''' Corta el servicio a un cliente:
    ''' - Modo hotspot: deshabilita su cuenta, saca su sesión activa, borra su
    '''   entrada de host y avisa si el equipo trae paso (ip-binding bypassed).
    ''' - Modo pppoe: deshabilita su secret y saca su sesión activa.
    ''' - Modo IP fija: mete su IP en la lista de bloqueo del firewall y derriba
    '''   sus conexiones establecidas para que el corte surta efecto de inmediato.
    ''' </summary>
    Public Function Cortar(identificador As String, Optional ipCliente As String = "") As ResultadoMikrotik
        IniciarOperacion()
        Dim validacion = ValidarIdentificador(identificador)
        If validacion IsNot Nothing Then Return validacion

        Dim idEsc As String = EscaparValor(identificador)
        Dim salida As New StringBuilder()
        Dim avisoHost As String = ""

        Select Case MikrotikConfiguracion.Modo
            Case MikrotikConfiguracion.ModoOperacion.Hotspot
                Dim existe = VerificarExistencia("/ip hotspot user", "name", idEsc, identificador)
                If existe IsNot Nothing Then Return existe
                salida.AppendLine(Ejecutar($"/ip hotspot user set [find name=""{idEsc}""] disabled=yes"))
                salida.AppendLine(Ejecutar($"/ip hotspot active remove [find user=""{idEsc}""]"))
                ' Un corte se consuma en el momento: el equipo sale del hotspot de
                ' inmediato (host remove).
                avisoHost = LiberarHostHotspot(identificador, ipCliente, salida)
                ' Si el equipo trae paso en el hotspot, el corte no le quita el
                ' internet: se avisa.
                Dim avisoPaso As String = AvisoSiTraePaso(identificador)
                If avisoPaso <> "" Then
                    avisoHost = If(avisoHost = "", avisoPaso, avisoHost & vbCrLf & avisoPaso)
                End If

            Case MikrotikConfiguracion.ModoOperacion.Pppoe
                Dim existe = VerificarExistencia("/ppp secret", "name", idEsc, identificador)
                If existe IsNot Nothing Then Return existe
                salida.AppendLine(Ejecutar($"/ppp secret set [find name=""{idEsc}""] disabled=yes"))
                salida.AppendLine(Ejecutar($"/ppp active remove [find name=""{idEsc}""]"))

            Case Else
                ' IP fija o DHCP: corte por firewall contra la IP, no por identidad.
                ' La cuenta no se toca.
                Dim existe = ValidarIP(identificador)
                If existe IsNot Nothing Then Return existe

                ' La regla de firewall que obedece la lista de bloqueo debe existir
                ' antes del corte: sin ella la lista es letra muerta.
                Dim avisoRegla As ResultadoMikrotik = AsegurarReglaBloqueo()
                If Not avisoRegla.Exito Then Return avisoRegla
                If avisoRegla.Mensaje <> "" Then salida.AppendLine(avisoRegla.Mensaje)

                Dim listaEsc As String = EscaparValor(MikrotikConfiguracion.ListaBloqueo)
                ' The timestamp uses local time.
                Dim etiqueta As String = EscaparValor($"Wisp: corte {Date.Now:yyyy-MM-dd HH:mm}")
                ' The conditional add keeps repeated cuts from listing the same IP twice. The
                ' first cut's timestamp is the one kept.
                salida.AppendLine(Ejecutar(
                    $":if ([:len [/ip firewall address-list find list=""{listaEsc}"" address=""{idEsc}""]] = 0) do={{" &
                    $"/ip firewall address-list add list=""{listaEsc}"" address=""{idEsc}"" comment=""{etiqueta}""}}"))

                ' LAS CONEXIONES YA ESTABLECIDAS no vuelven a pasar por la regla de
                ' la lista, así que hay que derribarlas para que el corte surta
                ' efecto de inmediato (un cliente con descarga en marcha seguiría
                ' navegando).
                Dim ipPatron As String = identificador.Trim().Replace(".", "\\.")
                salida.AppendLine(Ejecutar(
                    $"/ip firewall connection remove [find src-address~""^{ipPatron}:""]"))
        End Select

        If ErrorOperacion <> "" Then
            Return ResultadoMikrotik.Falla($"El router rechazó el corte de '{identificador}': {ErrorOperacion}", salida.ToString())
        End If
        Dim msgActivo As String = $"Cliente '{identificador}' cortado en el router."
        If avisoHost <> "" Then msgActivo &= vbCrLf & vbCrLf & avisoHost
        Return ResultadoMikrotik.Ok(msgActivo, salida.ToString())
    End Function

    Public Function Activar(identificador As String, Optional ipCliente As String = "") As ResultadoMikrotik
        IniciarOperacion()
        Dim validacion = ValidarIdentificador(identificador)
        If validacion IsNot Nothing Then Return validacion

        Dim idEsc As String = EscaparValor(identificador)
        Dim salida As New StringBuilder()
        Dim avisoHost As String = ""

        Select Case MikrotikConfiguracion.Modo
            Case MikrotikConfiguracion.ModoOperacion.Hotspot
                Dim existe = VerificarExistencia("/ip hotspot user", "name", idEsc, identificador)
                If existe IsNot Nothing Then Return existe
                salida.AppendLine(Ejecutar($"/ip hotspot user set [find name=""{idEsc}""] disabled=no"))
                ' Activation also reapplies the active profile when one is configured.
                If MikrotikConfiguracion.PerfilActivo <> "" Then
                    salida.AppendLine(Ejecutar($"/ip hotspot user set [find name=""{idEsc}""] profile=""{EscaparValor(MikrotikConfiguracion.PerfilActivo)}"""))
                End If
                ' Lo mismo del corte, al revés: se tumba la entrada de host para que
                ' el equipo se registre de nuevo y navegue.
                avisoHost = LiberarHostHotspot(identificador, ipCliente, salida)

            Case MikrotikConfiguracion.ModoOperacion.Pppoe
                Dim existe = VerificarExistencia("/ppp secret", "name", idEsc, identificador)
                If existe IsNot Nothing Then Return existe
                salida.AppendLine(Ejecutar($"/ppp secret set [find name=""{idEsc}""] disabled=no"))
                If MikrotikConfiguracion.PerfilActivo <> "" Then
                    salida.AppendLine(Ejecutar($"/ppp secret set [find name=""{idEsc}""] profile=""{EscaparValor(MikrotikConfiguracion.PerfilActivo)}"""))
                End If

            Case Else
                ' IP fija o DHCP: reactivar consiste en quitarlo de la lista de
                ' bloqueo; la cuenta no se toca. La regla de firewall tampoco:
                ' basta revisarla al crear el corte.
                Dim existe = ValidarIP(identificador)
                If existe IsNot Nothing Then Return existe

                Dim listaEsc As String = EscaparValor(MikrotikConfiguracion.ListaBloqueo)
                salida.AppendLine(Ejecutar($"/ip firewall address-list remove [find list=""{listaEsc}"" address=""{idEsc}""]"))
        End Select

        If ErrorOperacion <> "" Then
            Return ResultadoMikrotik.Falla($"El router rechazó la activación de '{identificador}': {ErrorOperacion}", salida.ToString())
        End If
        Dim msgActivo As String = $"Cliente '{identificador}' activado en el router."
        If avisoHost <> "" Then msgActivo &= vbCrLf & vbCrLf & avisoHost
        Return ResultadoMikrotik.Ok(msgActivo, salida.ToString())
    End Function

    ''' <summary>
    ''' Libera al equipo del hotspot: borra su entrada de IP > Hotspot > Host por
    ''' MAC y por IP, para que se registre de nuevo con su estado actual. No toca
    ''' la sesión activa. Un fallo aquí no hace fallar la operación: devuelve un
    ''' aviso para el operador, o cadena vacía si todo salió bien.
    ''' </summary>
    Private Function LiberarHostHotspot(identificador As String, ipCliente As String, salida As StringBuilder) As String
        Dim filtros As New List(Of String)
        ' The identifier is used as a filter only if it normalizes to a MAC. Otherwise only the
        ' captured IP is used.
        Dim macNorm As String = NormalizarMac(identificador)
        If macNorm <> "" Then
            filtros.Add($"mac-address=""{EscaparValor(macNorm)}""")
        End If
        Dim ipNorm As String = If(ipCliente, "").Trim()
        If ipNorm <> "" Then
            filtros.Add($"address=""{EscaparValor(ipNorm)}""")
        End If
        ' With neither a MAC nor an IP, nothing is sent, and only the warning is returned.
        If filtros.Count = 0 Then
            Return "AVISO: la cuenta quedó habilitada, pero no se pudo liberar su sesión del hotspot porque el cliente no tiene MAC ni IP capturada. Si no navega, bórralo en IP > Hotspot > Host para que se registre de nuevo."
        End If

        Dim errores As New List(Of String)
        For Each filtro As String In filtros
            Dim instruccion As String = $"/ip hotspot host remove [find {filtro}]"
            ' This calls the channel directly, not through Ejecutar, so a failed host removal
            ' never reaches erroresOperacion. The cut or activation still succeeds and the error
            ' comes back only as an operator warning. The trace entries are still written here by
            ' hand.
            Dim respuesta As String = ssh.ExecuteCommand(instruccion)
            Traza.Add($"> {instruccion}")
            If Not String.IsNullOrWhiteSpace(respuesta) Then Traza.Add(respuesta.TrimEnd())
            salida.AppendLine(respuesta)
            If ssh.UltimoError <> "" Then errores.Add(ssh.UltimoError)
        Next
        If errores.Count = 0 Then Return ""
        Return "AVISO: la cuenta quedó habilitada, pero no se pudo borrar su entrada de IP > Hotspot > Host (" &
               String.Join(" | ", errores) & "). Si el cliente no navega, bórrala a mano para que vuelva a registrarse."
    End Function

    Public Function CambiarVelocidad(identificador As String, ip As String, subida As String, bajada As String,
                                     Optional reiniciarSesion As Boolean = True) As ResultadoMikrotik
        IniciarOperacion()
        Dim validacion = ValidarVelocidades(subida, bajada)
        If validacion IsNot Nothing Then Return validacion

        Dim limite As String = $"{NormalizarVelocidad(subida)}/{NormalizarVelocidad(bajada)}"
        Dim salida As New StringBuilder()

        ' Con velocidad por cola, o en IP fija, la velocidad vive en la cola simple
        ' por IP y aplica de inmediato. En hotspot/pppoe va en el rate-limit de la
        ' cuenta.
        If MikrotikConfiguracion.VelocidadPorCola OrElse MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.IpDirecta Then
            If Not Conectado Then Return ResultadoMikrotik.Falla("No hay conexión con el router.")
            Dim valIP = ValidarIP(ip)
            If valIP IsNot Nothing Then Return valIP
            salida.AppendLine(AjustarCola(ip, limite, identificador))
            If ErrorOperacion <> "" Then
                Return ResultadoMikrotik.Falla($"El router rechazó el cambio de velocidad de '{identificador}': {ErrorOperacion}", salida.ToString())
            End If
            Return ResultadoMikrotik.Ok($"Velocidad de '{identificador}' fijada en {limite} (subida/bajada) en su cola simple. Aplica de inmediato.", salida.ToString())
        End If

        Dim valId = ValidarIdentificador(identificador)
        If valId IsNot Nothing Then Return valId
        Dim idEsc As String = EscaparValor(identificador)

        Dim rutaUsuario As String = If(MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot, "/ip hotspot user", "/ppp secret")
        Dim rutaActiva As String = If(MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot, "/ip hotspot active", "/ppp active")
        ' El nombre del campo en /active varía: el hotspot usa "user", el PPP "name".
        Dim campoActivo As String = If(MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot, "user", "name")

        Dim existe = VerificarExistencia(rutaUsuario, "name", idEsc, identificador)
        If existe IsNot Nothing Then Return existe

        salida.AppendLine(Ejecutar($"{rutaUsuario} set [find name=""{idEsc}""] rate-limit=""{limite}"""))
        ' rate-limit solo se aplica al establecer la sesión: sacarla la obliga a
        ' reconectar y tomar la velocidad nueva al instante. Sin reinicio, la
        ' velocidad entra en su próxima conexión.
        Dim tail As String
        If reiniciarSesion Then
            ' The active-session field is "user" in hotspot and "name" in PPP, chosen above.
            salida.AppendLine(Ejecutar($"{rutaActiva} remove [find {campoActivo}=""{idEsc}""]"))
            tail = " Se cerró su sesión para que tome la velocidad nueva."
        Else
            tail = " Tomará efecto en su próxima conexión."
        End If
        If ErrorOperacion <> "" Then
            Return ResultadoMikrotik.Falla($"El router rechazó el cambio de velocidad de '{identificador}': {ErrorOperacion}", salida.ToString())
        End If
        Return ResultadoMikrotik.Ok($"Velocidad de '{identificador}' fijada en {limite} (subida/bajada).{tail}", salida.ToString())
    End Function

    '  Revisión de solo lectura del cliente. En IP fija la fuente de verdad es el
    '  firewall: si el cliente está en la lista de bloqueo, está cortado; si no, no.
    '  Con una IP utilizable se agregan su lease DHCP y un ping.
    Public Function ConsultarEstado(identificador As String, Optional ipCliente As String = "") As ResultadoMikrotik
        IniciarOperacion()
        Dim validacion = ValidarIdentificador(identificador)
        If validacion IsNot Nothing Then Return validacion

        Dim idEsc As String = EscaparValor(identificador)
        Dim salida As New StringBuilder()

        Select Case MikrotikConfiguracion.Modo
            Case MikrotikConfiguracion.ModoOperacion.Hotspot
                salida.AppendLine("── Cuenta de hotspot ──")
                salida.AppendLine(Ejecutar($"/ip hotspot user print detail without-paging where name=""{idEsc}"""))
                salida.AppendLine("── Sesión activa ──")
                salida.AppendLine(Ejecutar($"/ip hotspot active print detail without-paging where user=""{idEsc}"""))

            Case MikrotikConfiguracion.ModoOperacion.Pppoe
                salida.AppendLine("── Secret PPPoE ──")
                salida.AppendLine(Ejecutar($"/ppp secret print detail without-paging where name=""{idEsc}"""))
                salida.AppendLine("── Sesión activa ──")
                salida.AppendLine(Ejecutar($"/ppp active print detail without-paging where name=""{idEsc}"""))

            Case Else
                ' IP fija: el firewall decide si hay corte; se muestra además su
                ' cola simple.
                Dim listaEsc As String = EscaparValor(MikrotikConfiguracion.ListaBloqueo)
                salida.AppendLine("── ¿Está en la lista de cortados? ──")
                salida.AppendLine(Ejecutar($"/ip firewall address-list print detail without-paging where list=""{listaEsc}"" address=""{idEsc}"""))
                salida.AppendLine("── Cola simple ──")
                salida.AppendLine(Ejecutar($"/queue simple print detail without-paging where target=""{idEsc}/32"""))
        End Select

        ' Datos opcionales con la IP capturada o, sin ella, el propio identificador.
        ' Sin IP utilizable, nada de esto: el ping a una IP vacía no existe.
        Dim ipConsulta As String = If(String.IsNullOrWhiteSpace(ipCliente), identificador, ipCliente.Trim())
        If EsIPValida(ipConsulta) Then
            Dim ipEsc As String = EscaparValor(ipConsulta)
            salida.AppendLine("── Lease DHCP ──")
            salida.AppendLine(Ejecutar($"/ip dhcp-server lease print detail without-paging where address=""{ipEsc}"""))
            salida.AppendLine("── Ping (4 intentos) ──")
            ' Four pings make this call wait on the router until they finish.
            salida.AppendLine(Ejecutar($"/ping address={ipEsc} count=4"))
        End If

        If ErrorOperacion <> "" Then
            Return ResultadoMikrotik.Falla($"La revisión de '{identificador}' terminó con error: {ErrorOperacion}", salida.ToString())
        End If
        Return ResultadoMikrotik.Ok($"Revisión de '{identificador}' completa.", salida.ToString())
    End Function

    Public Function ListarCortados() As DataTable
        Select Case MikrotikConfiguracion.Modo
            Case MikrotikConfiguracion.ModoOperacion.Hotspot
                Return MikrotikParser.ParsearTerse(Ejecutar("/ip hotspot user print terse without-paging where disabled=yes"))
            Case MikrotikConfiguracion.ModoOperacion.Pppoe
                Return MikrotikParser.ParsearTerse(Ejecutar("/ppp secret print terse without-paging where disabled=yes"))
            Case Else
                Dim listaEsc As String = EscaparValor(MikrotikConfiguracion.ListaBloqueo)
                Return MikrotikParser.ParsearTerse(Ejecutar($"/ip firewall address-list print terse without-paging where list=""{listaEsc}"""))
        End Select
    End Function

    ' En modo IP fija no hay sesiones: los clientes activos se deducen de los leases
    ' DHCP en estado bound.
    Public Function ListarActivos() As DataTable
        Select Case MikrotikConfiguracion.Modo
            Case MikrotikConfiguracion.ModoOperacion.Hotspot
                Return MikrotikParser.ParsearTerse(Ejecutar("/ip hotspot active print terse without-paging"))
            Case MikrotikConfiguracion.ModoOperacion.Pppoe
                Return MikrotikParser.ParsearTerse(Ejecutar("/ppp active print terse without-paging"))
            Case Else
                Return MikrotikParser.ParsearTerse(Ejecutar("/ip dhcp-server lease print terse without-paging where status=bound"))
        End Select
    End Function

    ''' <summary>
    ''' Lista los leases DHCP del router con su IP, MAC, equipo, servidor, estado,
    ''' vencimiento y comentario, ordenados por IP. Por omisión solo los dinámicos;
    ''' con segmentoPrefijo (p. ej. "172.16.10") se acota a esa subred.
    ''' </summary>
    Public Function ListarLeases(Optional soloDinamicos As Boolean = True,
                                 Optional segmentoPrefijo As String = "") As List(Of LeaseDhcp)
        Dim filtro As String = If(soloDinamicos, " where dynamic=yes", "")
        Dim tabla As DataTable = MikrotikParser.ParsearTerse(
            Ejecutar($"/ip dhcp-server lease print terse without-paging{filtro}"))

        Dim prefijo As String = DiagnosticoRed.NormalizarPrefijo(segmentoPrefijo)
        Dim resultado As New List(Of LeaseDhcp)
        For Each fila As DataRow In tabla.Rows
            Dim reg As New LeaseDhcp() With {
                .Ip = Campo(tabla, fila, "address"),
                .Mac = NormalizarMac(Campo(tabla, fila, "mac-address")),
                .Equipo = Campo(tabla, fila, "host-name"),
                .Servidor = Campo(tabla, fila, "server"),
                .Estado = Campo(tabla, fila, "status"),
                .Expira = Campo(tabla, fila, "expires-after"),
                .Comentario = Campo(tabla, fila, "comment")
            }
            ' Leases without an IP, or whose MAC does not normalize, are dropped.
            If reg.Ip = "" OrElse reg.Mac = "" Then Continue For
            ' The prefix is compared with its trailing dot, so "172.16.1" does not match
            ' 172.16.10.5.
            If prefijo <> "" AndAlso Not reg.Ip.StartsWith(prefijo & ".", StringComparison.Ordinal) Then Continue For
            resultado.Add(reg)
        Next

        ' Orden por IP numérica, no alfabética.
        Return resultado.OrderBy(Function(l) OrdenIp(l.Ip)).ToList()
    End Function

    ''' <summary>Llave de orden de una IP en una sola cuenta de 64 bits.</summary>
    Private Function OrdenIp(ip As String) As Long
        Dim partes As String() = ip.Split("."c)
        If partes.Length <> 4 Then Return Long.MaxValue
        Dim total As Long = 0
        For Each parte In partes
            Dim valor As Integer
            If Not Integer.TryParse(parte, valor) Then Return Long.MaxValue
            total = total * 256 + valor
        Next
        Return total
    End Function

    ''' <summary>
    ''' Lee las colas simples del router y devuelve el max-limit de cada una,
    ''' indexado por la IP de su "target" (host o subred, p. ej. 172.16.10.50/32).
    ''' </summary>
    Public Function ObtenerColasPorIp() As Dictionary(Of String, String)
        Dim colas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim tabla As DataTable = MikrotikParser.ParsearTerse(Ejecutar("/queue simple print terse without-paging"))
        For Each fila As DataRow In tabla.Rows
            ' The columns are the same for every row, so if either is missing, every row is
            ' skipped.
            If Not (tabla.Columns.Contains("target") AndAlso tabla.Columns.Contains("max-limit")) Then Continue For
            Dim target As String = Convert.ToString(fila("target"))
            If String.IsNullOrWhiteSpace(target) Then Continue For
            ' El target puede venir como host o subred (a.b.c.d/32).
            Dim soloIp As String = target.Split("/"c)(0).Trim()
            ' When several queues share an IP, the first one listed wins.
            If Not EsIPValida(soloIp) OrElse colas.ContainsKey(soloIp) Then Continue For
            colas(soloIp) = Convert.ToString(fila("max-limit"))
        Next
        Return colas
    End Function

    ''' <summary>
    ''' Lee los vecinos directos que el router detecta en la red (ip neighbor),
    ''' solo los que traen una IPv4 válida. Solo lectura.
    ''' </summary>
    Public Function ObtenerVecinos() As List(Of VecinoRed)
        Dim resultado As New List(Of VecinoRed)
        Dim tabla As DataTable = MikrotikParser.ParsearTerse(Ejecutar("/ip neighbor print terse without-paging"))
        For Each fila As DataRow In tabla.Rows
            Dim ip As String = Campo(tabla, fila, "address")
            If Not EsIPValida(ip) Then Continue For
            resultado.Add(New VecinoRed() With {
                .Interfaz = Campo(tabla, fila, "interface"),
                .Ip = ip,
                .Mac = Campo(tabla, fila, "mac-address"),
                .Identidad = Campo(tabla, fila, "identity"),
                .Plataforma = Campo(tabla, fila, "platform"),
                .Version = Campo(tabla, fila, "version"),
                .Placa = Campo(tabla, fila, "board")
            })
        Next
        Return resultado
    End Function

    Private Function Campo(tabla As DataTable, fila As DataRow, columna As String) As String
        ' A missing column or a DBNull value yields an empty string, never an exception.
        If Not tabla.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return ""
        Return Convert.ToString(fila(columna)).Trim()
    End Function

    ' Traza la instrucción y su respuesta cruda, y si el SshMikrotik registró un
    ' error lo acumula, para poder inspeccionarlo al cerrar la operación.
    Public Function Ejecutar(instruccion As String) As String
        ' UltimoError is read right after the call, before another command can replace it.
        Dim respuesta As String = ssh.ExecuteCommand(instruccion)
        Traza.Add($"> {instruccion}")
        If Not String.IsNullOrWhiteSpace(respuesta) Then Traza.Add(respuesta.TrimEnd())
        ' Errors keep accumulating until the next IniciarOperacion. The read-only listings never
        ' clear them.
        If ssh.UltimoError <> "" Then erroresOperacion.Add(ssh.UltimoError)
        Return respuesta
    End Function

    Public ReadOnly Property UltimoError As String
        Get
            Return ssh.UltimoError
        End Get
    End Property

    ' En modo IP fija garantiza que exista la regla de firewall que hace obedecer a
    ' la lista de bloqueo, creándola una sola vez si falta. Devuelve un aviso
    ' ("" si no se requirió nada) o una falla si no se pudo.
    Private Function AsegurarReglaBloqueo() As ResultadoMikrotik
        Dim listaEsc As String = EscaparValor(MikrotikConfiguracion.ListaBloqueo)
        Dim comentarioEsc As String = EscaparValor("Wisp: clientes cortados")
        ' The rule is found only by its exact comment. If that comment is edited on the router,
        ' the next cut adds a second drop rule.
        Dim resp As String = Ejecutar($":put [:len [/ip firewall filter find comment=""{comentarioEsc}""]]")
        If resp.StartsWith("ERROR:") Then
            Return ResultadoMikrotik.Falla("No se pudo revisar el firewall del router: " & ssh.UltimoError, resp)
        End If
        Dim cuenta As Integer
        ' A reply that is not a number is treated like zero, and the rule gets created.
        If Integer.TryParse(resp.Trim(), cuenta) AndAlso cuenta > 0 Then Return ResultadoMikrotik.Ok("")
        ' La regla no existe: se crea.
        Dim creada As String = Ejecutar($"/ip firewall filter add chain=forward src-address-list=""{listaEsc}"" action=drop comment=""{comentarioEsc}""")
        If creada.StartsWith("ERROR:") Then
            Return ResultadoMikrotik.Falla("No se pudo crear la regla de firewall de cortados: " & ssh.UltimoError, creada)
        End If
        ' La add no declara place-before, así que el router la pone AL FINAL de la
        ' cadena. Si arriba hay un accept amplio, la regla no se alcanza nunca; no
        ' se mueve sola: se avisa al operador.
        Return ResultadoMikrotik.Ok($"AVISO: se creó la regla de firewall 'Wisp: clientes cortados' (chain=forward, drop, lista '{MikrotikConfiguracion.ListaBloqueo}')." & vbCrLf &
                                    "Se agregó al final de la cadena forward. Revisa en /ip firewall filter que no quede debajo de una regla accept que deje pasar a los clientes, o el corte no surtirá efecto.")
    End Function

    ' El script del router devuelve una línea por cuenta con el formato
    ' "name,bytesIn,bytesOut,uptime". Una línea malformada no debe tirar el ciclo,
    ' por eso se ignora.
    Public Function LeerConsumoHotspot() As List(Of LecturaConsumo)
        Dim resultado As New List(Of LecturaConsumo)
        If Not Conectado Then Return resultado

        Dim respuesta As String = Ejecutar(
            ":foreach x in=[/ip hotspot user find] do={:put ([/ip hotspot user get $x name]."",""" &
            ".[:tostr [/ip hotspot user get $x bytes-in]]."",""" &
            ".[:tostr [/ip hotspot user get $x bytes-out]]."",""" &
            ".[:tostr [/ip hotspot user get $x uptime]])}")
        ' Sin esto, un error del router se tomaría como líneas mal partidas y se
        ' silenciaría.
        If respuesta.StartsWith("ERROR:") Then Return resultado
        ' Splitting on both CR and LF and dropping empty entries turns CRLF line endings into
        ' single lines.
        Dim lineas As String() = respuesta.Split(New String() {vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
        For Each linea As String In lineas
            Dim partes As String() = linea.Split(","c)
            ' Lines with fewer than four comma-separated fields are skipped.
            If partes.Length < 4 Then Continue For
            Dim cuenta As String = partes(0).Trim()
            If cuenta = "" Then Continue For
            resultado.Add(New LecturaConsumo() With {
                .Cuenta = cuenta,
                .BytesEntrada = ANumero(partes(1)),
                .BytesSalida = ANumero(partes(2)),
                .SegundosConectado = ASegundos(partes(3))
            })
        Next
        Return resultado
    End Function

    Public Function ReiniciarContadorHotspot(cuenta As String) As Boolean
        If Not Conectado OrElse String.IsNullOrWhiteSpace(cuenta) Then Return False
        Dim respuesta As String = Ejecutar($"/ip hotspot user reset-counters [find name=""{EscaparValor(cuenta)}""]")
        ' Success means only that the reply did not start with "ERROR:".
        Return Not respuesta.StartsWith("ERROR:")
    End Function

    ' Los bytes vienen como entero plano; lo que no encaje se toma como cero.
    Private Function ANumero(texto As String) As Long
        Dim valor As Long
        If Long.TryParse(If(texto, "").Trim(), valor) Then Return valor
        Return 0
    End Function

    ' RouterOS los muestra como "1w02:15:40" / "06:27" / "1h5m32s" / "45s". Se suman
    ' por separado para aceptar cualquier combinación.
    Private Function ASegundos(texto As String) As Long
        Dim t As String = If(texto, "").Trim().ToLowerInvariant()
        If t = "" Then Return 0

        Dim segundos As Long = 0
        ' The week and day counts are added first. Then either an hh:mm:ss block or separate h/m/s
        ' letters are used, never both. For example, "1w02:15:40" = 604800 + 7200 + 900 + 40 =
        ' 612940, and "1h5m32s" = 3932.
        segundos += Unidad(t, "w") * 604800
        segundos += Unidad(t, "d") * 86400
        Dim hms As Match = Regex.Match(t, "(\d+):(\d+):(\d+)")
        If hms.Success Then
            segundos += CLng(hms.Groups(1).Value) * 3600
            segundos += CLng(hms.Groups(2).Value) * 60
            segundos += CLng(hms.Groups(3).Value)
            Return segundos
        End If
        segundos += Unidad(t, "h") * 3600
        segundos += Unidad(t, "m") * 60
        segundos += Unidad(t, "s")
        Return segundos
    End Function

    Private Function Unidad(texto As String, letra As String) As Long
        ' Only the first run of digits directly before the letter is taken.
        Dim m As Match = Regex.Match(texto, "(\d+)" & letra)
        If Not m.Success Then Return 0
        Dim valor As Long
        If Long.TryParse(m.Groups(1).Value, valor) Then Return valor
        Return 0
    End Function

    ''' <summary>
    ''' Aviso para el corte: mientras el equipo trae paso en el router (ip-binding
    ''' type=bypassed), el corte NO le quita el internet, porque con esa entrada no
    ''' pasa por el hotspot. Es información operativa; no afecta el resultado.
    ''' </summary>
    Private Function AvisoSiTraePaso(identificador As String) As String
        Dim macNorm As String = NormalizarMac(identificador)
        If macNorm = "" Then Return ""
        Dim cuenta As String = Ejecutar(
            $":put [:len [/ip hotspot ip-binding find mac-address=""{EscaparValor(macNorm)}"" type=bypassed]]")
        ' A failed or unreadable lookup returns no warning, so it never blocks the cut.
        If cuenta Is Nothing OrElse cuenta.StartsWith("ERROR:") Then Return ""
        Dim n As Integer
        If Not Integer.TryParse(cuenta.Trim(), n) OrElse n = 0 Then Return ""
        Return "OJO: este equipo trae PASO puesto en el hotspot (ip-binding bypassed, " & macNorm &
               "), así que el corte NO le quita el internet: con esa entrada no pasa por el hotspot. " &
               "Quítale el paso desde el bot (Paso → quitar) para que el corte surta efecto."
    End Function

    ' Verifica que la cuenta exista antes de operarla, para que la mención "no existe"
    ' sea exacta y no se confunda con un error distinto. Si comprueba que no existe
    ' (o no pudo hacerlo), devuelve la falla; Nothing si se puede continuar.
    Private Function VerificarExistencia(ruta As String, campo As String, idEscapado As String, idOriginal As String) As ResultadoMikrotik
        Dim resp As String = Ejecutar($":put [:len [{ruta} find {campo}=""{idEscapado}""]]")
        If resp.StartsWith("ERROR:") Then
            Return ResultadoMikrotik.Falla($"No se pudo consultar '{idOriginal}' en el router: {ssh.UltimoError}", resp)
        End If
        Dim cuenta As Integer
        ' A reply that is not a number is reported as a failure, not as "does not exist".
        If Not Integer.TryParse(resp.Trim(), cuenta) Then
            Return ResultadoMikrotik.Falla($"Respuesta inesperada del router al buscar '{idOriginal}'.", resp)
        End If
        ' Zero matches stops the operation before any set or remove runs.
        If cuenta = 0 Then
            Return ResultadoMikrotik.Falla($"El router no tiene ningún registro '{idOriginal}' en {ruta}. Revisa el identificador del cliente.", resp)
        End If
        Return Nothing
    End Function

    ' Comprueba la conexión y que el identificador pueda viajar en una instrucción
    ' del router.
    Private Function ValidarIdentificador(identificador As String) As ResultadoMikrotik
        If Not Conectado Then Return ResultadoMikrotik.Falla("No hay conexión con el router.")
        If String.IsNullOrWhiteSpace(identificador) Then
            Return ResultadoMikrotik.Falla("El cliente no tiene identificador de router asignado. Captúralo en la columna correspondiente antes de operarlo.")
        End If
        ' A line break inside an identifier would end the router command partway through.
        If identificador.Contains(vbCr) OrElse identificador.Contains(vbLf) Then
            Return ResultadoMikrotik.Falla("El identificador del cliente contiene saltos de línea y no se puede enviar al router.")
        End If
        Return Nothing
    End Function

    ' En modo IP fija el valor es la dirección misma; se exige que sea una IPv4.
    Private Function ValidarIP(valor As String) As ResultadoMikrotik
        If EsIPValida(valor) Then Return Nothing
        Return ResultadoMikrotik.Falla($"'{valor}' no es una dirección IP válida. En modo IP fija el cliente debe tener su IP capturada.")
    End Function

    ' Velocidad en formato de RouterOS: número entero o decimal seguido de k/K, M o G.
    Private Function ValidarVelocidades(subida As String, bajada As String) As ResultadoMikrotik
        For Each velocidad In New String() {subida, bajada}
            If String.IsNullOrWhiteSpace(velocidad) Then
                Return ResultadoMikrotik.Falla("Captura la velocidad de subida y la de bajada.")
            End If
            ' The unit is optional, so "10" passes as a bare number. Surrounding spaces are
            ' trimmed, but "1,5M", ".5M" and "5 M" are rejected.
            If Not Regex.IsMatch(velocidad.Trim(), "^\d+(\.\d+)?[kKmMgG]?$") Then
                Return ResultadoMikrotik.Falla($"'{velocidad}' no es una velocidad válida. Usa el formato de RouterOS: 512k, 5M, 1.5M, 1G.")
            End If
        Next
        Return Nothing
    End Function

    ' Minúscula 'm' o 'g' se corrigen en mayúscula para no mandar un valor
    ' ambiguo al router.
    Private Function NormalizarVelocidad(velocidad As String) As String
        Dim v As String = velocidad.Trim()
        ' Only "m" and "g" are uppercased. "k" and "K" go through unchanged. For example, "1.5m"
        ' becomes "1.5M".
        If v.EndsWith("m", StringComparison.Ordinal) OrElse v.EndsWith("g", StringComparison.Ordinal) Then
            Return v.Substring(0, v.Length - 1) & Char.ToUpperInvariant(v.Chars(v.Length - 1))
        End If
        Return v
    End Function

    ''' <summary>
    ''' Normaliza una dirección MAC a la forma AA:BB:CC:DD:EE:FF que usa el router.
    ''' Acepta entrada con dos puntos, guiones o sin separador; cualquier cosa que
    ''' no resulte en 12 hex válidos devuelve cadena vacía.
    ''' </summary>
    Public Shared Function NormalizarMac(valor As String) As String
        If String.IsNullOrWhiteSpace(valor) Then Return ""
        ' Every hex character anywhere in the input counts, with or without separators. Only the
        ' total of 12 decides. For example, "aa-bb-cc-dd-ee-ff" becomes AA:BB:CC:DD:EE:FF.
        Dim hex As String = New String(valor.Where(Function(c) Uri.IsHexDigit(c)).ToArray())
        If hex.Length <> 12 Then Return ""
        Dim grupos(5) As String
        For i As Integer = 0 To 5
            grupos(i) = hex.Substring(i * 2, 2).ToUpperInvariant()
        Next
        Return String.Join(":", grupos)
    End Function

    Public Shared Function EsIPValida(valor As String) As Boolean
        If String.IsNullOrWhiteSpace(valor) Then Return False
        Dim direccion As IPAddress = Nothing
        ' Only IPv4 passes. IPv6 is rejected here.
        Return IPAddress.TryParse(valor.Trim(), direccion) AndAlso direccion.AddressFamily = AddressFamily.InterNetwork
    End Function

    Public Shared Function EscaparValor(valor As String) As String
        If valor Is Nothing Then Return ""
        ' Backslashes must be doubled first. Doing it later would also double the backslash just
        ' added before each quote. The dollar sign is escaped so the router script does not read
        ' the value as a variable. For example, a"b$c becomes a\"b\$c.
        Return valor.Replace("\", "\\").Replace("""", "\""").Replace("$", "\$")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ssh.Dispose()
        GC.SuppressFinalize(Me)
    End Sub
End Class
