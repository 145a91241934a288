Imports System.Text
Imports System.Text.RegularExpressions

Public Module SalidasInternet

    'Para revisar que las salidas a internet estén vivas se usa la red de
    'clientes, no el router de monitoreo: ese sólo ve nuestra propia red de
    'administración y ahí todas las salidas caen al mismo punto, así que
    '"responden por su WAN" no significa que den internet. En cambio, en la
    'red de clientes cada módem tiene un cliente detrás, y desde el punto de
    'vista del cliente, un módem que contesta pero no da salida es exactamente
    'un corte. De paso se consulta al balanceador cuáles salidas están
    'repartiendo tráfico.
    'Para probar internet se le pingea a DNS públicos conocidos: la grande no
    'es que respondan sino que salgan al mundo.
    Private Const DestinoPrueba As String = "8.8.8.8"

    'Revisa los módems de internet desde la red de clientes cruzando con la
    'salida que cada balanceador está repartiendo.
    Public Function Revisar(servicio As MikrotikServicio, conn As MySql.Data.MySqlClient.MySqlConnection) As ResultadoSalidas
        Dim resultado As New ResultadoSalidas()
        Dim registro As New StringBuilder()
        Dim enlaces As List(Of DispositivoRed) = RutinaRevision.ObtenerEnlaces(conn)

        'Primero se vuelve a preguntar si llega internet: con el caso real en
        'la mano, el incidente es si no está saliendo a internet o no.
        Dim hacia As ResultadoPing = DiagnosticoRed.ParsearPing(servicio.Ejecutar($"/ping address={DestinoPrueba} count=4"))
        resultado.InternetResponde = hacia.Respondio
        resultado.InternetPerdida = hacia.PerdidaPorcentaje
        registro.AppendLine($"Internet ({DestinoPrueba}): " & If(hacia.Respondio, $"responde, {hacia.PerdidaPorcentaje}% de pérdida, {hacia.LatenciaMs:0.##} ms", "NO RESPONDE"))

        'El balanceador es opcional. Si no está configurado se sigue, pero no
        'se puede distinguir la salida que está cortada aunque responda.
        Dim dePorDestino As Dictionary(Of String, SalidaInternet) = Nothing
        Try
            dePorDestino = ConsultarBalanceador(registro)
            ' This stays False when there is no host, when the connection fails, or when an
            ' exception is caught below.
            resultado.BalanceadorConsultado = (dePorDestino IsNot Nothing)
        Catch ex As Exception
            registro.AppendLine("No se pudo consultar el balanceador: " & ex.Message)
        End Try

        'Se pinga a cada módem desde la red de clientes y se cruza con la salida
        'que el balanceador dice que está cubriendo. Eso distingue el módem que
        'responde pero no está dando salida.
        For Each enlace In enlaces
            Dim salida As New SalidaInternet() With {.Nombre = enlace.Nombre, .Ip = enlace.Ip}

            If MikrotikServicio.EsIPValida(enlace.Ip) Then
                Dim pingModem As ResultadoPing = DiagnosticoRed.ParsearPing(servicio.Ejecutar($"/ping address={MikrotikServicio.EscaparValor(enlace.Ip)} count=3"))
                salida.Responde = pingModem.Respondio
                salida.PerdidaPorcentaje = pingModem.PerdidaPorcentaje
                salida.LatenciaMs = pingModem.LatenciaMs
                If Not pingModem.Respondio Then salida.Detalle = pingModem.Detalle
            Else
                salida.Detalle = "IP inválida o sin capturar"
            End If

            'Si el nombre del módem no incluye el nombre corto que le da el
            'balanceador, se le agrega para reconocer la salida.
            If dePorDestino IsNot Nothing AndAlso dePorDestino.ContainsKey(enlace.Ip) Then
                Dim deBalanceador As SalidaInternet = dePorDestino(enlace.Ip)
                salida.EsSalida = True
                salida.ConInternet = deBalanceador.ConInternet
                salida.EnUso = deBalanceador.EnUso
                ' The balancer name was uppercased when read, so comparing it with the uppercased
                ' modem name ignores case. For example, "Modem Norte" and "WAN6" become "Modem
                ' Norte (WAN6)".
                If deBalanceador.Nombre <> "" AndAlso Not salida.Nombre.ToUpperInvariant().Contains(deBalanceador.Nombre) Then
                    salida.Nombre = $"{salida.Nombre} ({deBalanceador.Nombre})"
                End If
                ' A ping failure detail set above is kept. The balancer message only fills an
                ' empty detail.
                If Not deBalanceador.ConInternet AndAlso salida.Detalle = "" Then
                    salida.Detalle = "El balanceador la reporta inalcanzable: el módem contesta pero no está dando salida."
                End If
                ' If several exits are in use, the last one in the link list is the one reported.
                If deBalanceador.EnUso Then resultado.PorDondeSale = enlace.Ip
            End If

            ' The log uses the link's original name, not the one with the WAN label added.
            registro.AppendLine($"{enlace.Nombre} ({enlace.Ip}): {salida.Estado}" & If(salida.Detalle = "", "", " — " & salida.Detalle))
            resultado.Salidas.Add(salida)
        Next

        resultado.Detalle = registro.ToString()
        resultado.Resumen = ArmarResumen(resultado)
        Return resultado
    End Function

    'Entra al balanceador y deja una salida por cada /ip route con destino
    '0.0.0.0/0. De la que está cubriendo el tráfico lee por dónde sale; no
    'hay que declarar nombre porque el propio balanceador ya lo informa.
    Private Function ConsultarBalanceador(registro As StringBuilder) As Dictionary(Of String, SalidaInternet)
        MikrotikConfiguracion.Cargar(False)
        Dim hostBalanceador As String = MikrotikConfiguracion.HostBalanceador.Trim()
        If hostBalanceador = "" Then
            registro.AppendLine("No hay balanceador configurado: sólo se revisó que los módems respondan.")
            Return Nothing
        End If

        Using ssh As New SshMikrotik()
            If Not ssh.Connect(hostBalanceador, MikrotikConfiguracion.Usuario, MikrotikConfiguracion.Clave, MikrotikConfiguracion.Puerto, MikrotikConfiguracion.TiempoEsperaSegundos) Then
                registro.AppendLine($"No se pudo entrar al balanceador {hostBalanceador}: {ssh.UltimoError}")
                Return Nothing
            End If

            Dim dePorDestino As Dictionary(Of String, SalidaInternet) = LeerRutasPorDefecto(ssh.ExecuteCommand("/ip route print terse without-paging where dst-address=0.0.0.0/0"))
            Dim conInternet As Integer = Enumerable.Count(dePorDestino.Values, Function(s) s.ConInternet)
            registro.AppendLine($"Balanceador {hostBalanceador}: {dePorDestino.Count} salida(s) configurada(s), {conInternet} dando internet.")
            ssh.Disconnect()
            Return dePorDestino
        End Using
    End Function

    'Saca de la salida de "ip route print terse" cada ruta por defecto hacia
    'una IP 192.168.x.x: el nombre de la WAN, si está activa (A) y no
    'deshabilitada (X), si su gateway es alcanzable y si lleva routing-mark.
    'De ahí se sabe dónde reparte tráfico el balanceador.
    Private Function LeerRutasPorDefecto(salida As String) As Dictionary(Of String, SalidaInternet)
        Dim resultado As New Dictionary(Of String, SalidaInternet)(StringComparer.OrdinalIgnoreCase)
        If salida Is Nothing Then Return resultado

        ' Lone CR and CRLF are both turned into LF first, so each route stays on one line whatever
        ' line endings the router sends.
        For Each linea In salida.Replace(vbCrLf, vbLf).Replace(CChar(vbCr), CChar(vbLf)).Split(CChar(vbLf))
            'Linea de ruta:   0 A S dst-address=0.0.0.0/0 gateway=6.6.6.6 distance=1 ...
            If Not linea.Contains("dst-address=0.0.0.0/0") Then Continue For

            ' Only the first 192.168.x.x address on the line is taken. A default route with no
            ' such address is skipped and never becomes an exit.
            Dim ipDestino As String = PrimeraIpPrivada(linea)
            If ipDestino = "" Then Continue For

            'El nombre de la WAN se busca después de la IP de la salida.
            Dim nombreWan As String = Regex.Match(linea.Substring(linea.IndexOf(ipDestino, StringComparison.Ordinal)), "WAN\d+", RegexOptions.IgnoreCase).Value
            'Una ruta con routing-mark sólo lleva el tráfico marcado.
            Dim marcaRuta As String = Regex.Match(linea, "routing-mark=(\S+)").Groups(1).Value
            Dim tieneGateway As Boolean = Not linea.ToLowerInvariant().Contains("unreachable")
            ' The leading route number is skipped. The run of letters and spaces after it is
            ' treated as the flag letters.
            Dim letrasDeFlags As String = Regex.Match(linea, "^\s*\d+\s+([A-Za-z ]*)").Groups(1).Value.ToUpperInvariant()
            'Una salida cuenta como viva si está activa (A) y no deshabilitada (X).
            Dim viva As Boolean = letrasDeFlags.Contains("A") AndAlso Not letrasDeFlags.Contains("X")

            ' Several default routes to the same IP merge into one entry keyed by that IP,
            ' ignoring case. The first WAN name found is kept.
            If Not resultado.ContainsKey(ipDestino) Then resultado(ipDestino) = New SalidaInternet() With {.Ip = ipDestino, .EsSalida = True}
            Dim salida2 As SalidaInternet = resultado(ipDestino)
            If nombreWan <> "" AndAlso salida2.Nombre = "" Then salida2.Nombre = nombreWan.ToUpperInvariant()
            ' The flags only ever go from False to True. One live route with a reachable gateway
            ' is enough for ConInternet, and one live route without routing-mark is enough for
            ' EnUso.
            If viva Then
                If tieneGateway Then salida2.ConInternet = True
            End If
            If viva AndAlso marcaRuta = "" Then salida2.EnUso = True
        Next

        Return resultado
    End Function

    Private Function PrimeraIpPrivada(texto As String) As String
        Dim match As Match = Regex.Match(If(texto, ""), "192\.168\.\d{1,3}\.\d{1,3}")
        If Not match.Success Then Return ""
        Return match.Value
    End Function

    'Nombre corto de cada salida según lo declara el balanceador (WAN6,
    'WAN15...), para que siempre salga la misma etiqueta. Si no se puede
    'leer, devuelve lo que se haya juntado.
    Public Function NombresDeWan() As Dictionary(Of String, String)
        Dim nombres As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Any error is swallowed, so callers get the names gathered so far, or an empty
        ' dictionary, and never an exception.
        Try
            MikrotikConfiguracion.Cargar(False)
            Dim hostBalanceador As String = MikrotikConfiguracion.HostBalanceador.Trim()
            If hostBalanceador = "" Then Return nombres
            Using ssh As New SshMikrotik()
                If Not ssh.Connect(hostBalanceador, MikrotikConfiguracion.Usuario, MikrotikConfiguracion.Clave, MikrotikConfiguracion.Puerto, MikrotikConfiguracion.TiempoEsperaSegundos) Then Return nombres
                Dim dePorDestino As Dictionary(Of String, SalidaInternet) = LeerRutasPorDefecto(ssh.ExecuteCommand("/ip route print terse without-paging where dst-address=0.0.0.0/0"))
                For Each par In dePorDestino
                    If par.Value.Nombre <> "" Then nombres(par.Key) = par.Value.Nombre
                Next
                ssh.Disconnect()
            End Using
        Catch
        End Try
        Return nombres
    End Function

    'Resume el resultado en oraciones cortas.
    Private Function ArmarResumen(resultado As ResultadoSalidas) As String
        Dim total As Integer = resultado.Salidas.Count
        Dim caidos As List(Of SalidaInternet) = resultado.Salidas.Where(Function(s) Not s.Responde).ToList()
        ' Cortados requires Responde, so a modem never shows up both as down and as cut off.
        ' EsSalida is set only for IPs the balancer reported.
        Dim cortados As List(Of SalidaInternet) = resultado.Salidas.Where(Function(s) s.Responde AndAlso s.EsSalida AndAlso Not s.ConInternet).ToList()

        Dim lineas As New StringBuilder()
        If Not resultado.InternetResponde Then
            lineas.AppendLine("NO HAY INTERNET: el router de clientes no alcanza a salir.")
        ElseIf resultado.InternetPerdida > 0 Then
            lineas.AppendLine($"Hay internet pero degradado: {resultado.InternetPerdida}% de pérdida hacia {DestinoPrueba}.")
        Else
            lineas.AppendLine("Hay internet y sin pérdida de paquetes.")
        End If
        ' For example, 5 modems with 1 down prints "4 de 5".
        lineas.AppendLine($"Módems: {total - caidos.Count} de {total} responden.")
        For Each salida In caidos
            lineas.AppendLine($"  · {salida.Nombre} ({salida.Ip}): no responde.")
        Next
        For Each salida In cortados
            lineas.AppendLine($"  · {salida.Nombre} ({salida.Ip}): responde pero no está dando internet.")
        Next
        If Not resultado.BalanceadorConsultado Then
            lineas.AppendLine("  (No se pudo consultar el balanceador, así que sólo se sabe cuáles módems responden.)")
        ElseIf resultado.PorDondeSale <> "" Then
            lineas.AppendLine($"El internet está saliendo por {resultado.PorDondeSale}.")
        End If

        ' TrimEnd drops the newline left by the last AppendLine.
        Return lineas.ToString().TrimEnd()
    End Function

End Module

Public Class DispositivoRed
    Public Property Id As Integer
    Public Property Orden As Integer
    Public Property Rol As String = ""
    Public Property Nombre As String = ""
    Public Property Ip As String = ""
    Public Property EnTrazo As Boolean = True
    Public Property TipoAuditoria As String = "enlace"
    Public Property Modelo As String = ""

    Public ReadOnly Property RolDescripcion As String
        Get
            Return DiagnosticoRed.DescribirRol(Rol)
        End Get
    End Property
End Class

Public Class ResultadoPing
    Public Property Enviados As Integer
    Public Property Recibidos As Integer
    ''' <summary>
    ''' Starting at 100 means a result that was never filled in reads as total loss.
    ''' </summary>
    Public Property PerdidaPorcentaje As Integer = 100
    Public Property LatenciaMs As Double = 0
    Public Property Detalle As String = ""

    Public ReadOnly Property Respondio As Boolean
        Get
            ' One reply is enough to count as responding, even with 3 of 4 lost (75% loss).
            Return Recibidos > 0
        End Get
    End Property
End Class

Public Class PasoDiagnostico
    Public Property Dispositivo As DispositivoRed
    Public Property Ping As ResultadoPing

    Public ReadOnly Property Lento As Boolean
        Get
            ' Only replies slower than 50 ms are slow, and exactly 50 ms is not. A missing or
            ' failed ping is never slow.
            Return Ping IsNot Nothing AndAlso Ping.Respondio AndAlso Ping.LatenciaMs > Auditoria.LatenciaAltaMs
        End Get
    End Property
End Class

Public Class ResultadoDiagnostico
    ''' <summary>
    ''' The list itself cannot be replaced, but callers add steps through Pasos.
    ''' </summary>
    Private ReadOnly _Pasos As New List(Of PasoDiagnostico)

    Public ReadOnly Property Pasos As List(Of PasoDiagnostico)
        Get
            Return _Pasos
        End Get
    End Property

    Public Property PuntoFalla As String = ""
    Public Property Resumen As String = ""
    Public Property Salida As String = ""

    Public ReadOnly Property Exito As Boolean
        Get
            ' An empty PuntoFalla means success, so a failure must always set a non-empty value.
            Return PuntoFalla = ""
        End Get
    End Property
End Class
