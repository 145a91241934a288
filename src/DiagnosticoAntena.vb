' Diagnoses a customer's radio antenna and the network chain in front of it, and writes the result
' as a plain-text report. For most brands it logs in over SSH, runs mca-status and reads key=value
' pairs. For MikroTik it reads three monitor commands as key:value lines instead. Either way it
' turns signal, CCQ, chains, LAN and CPU readings into report lines plus weighted problems, sorted
' heaviest first. TextoDiagnostico picks the path from the brand stored in the database and then
' appends BloqueCertero. BloqueCertero sorts the last 30 days of incidents into causes by matching
' them against other outages, then adds a diagnosis and an ordered list of fixes. Recorrido
' separately pings the network devices in the client's address prefix, in chain order.
Imports Renci.SshNet

Public Module DiagnosticoAntena

    ''' <summary>
    ''' Shared result of both diagnosis paths; Alcanzada false with Error_ set means the antenna
    ''' could not be read, and then Renglones and Problemas stay empty.
    ''' </summary>
    Public Class Resultado
        Public Alcanzada As Boolean = False
        Public Error_ As String = ""
        Public Renglones As New Generic.List(Of String)
        Public Problemas As New Generic.List(Of Problema)
        Public Modelo As String = ""
        Public Firmware As String = ""
        ''' <summary>
        ''' Reads only the first problem, so it is the worst weight only after the descending sort
        ''' done at the end of Diagnosticar and DiagnosticarMikrotik; zero when there are no
        ''' problems.
        ''' </summary>
        Public ReadOnly Property Urgencia As Integer
            Get
                Return If(Problemas.Count = 0, 0, Problemas(0).Peso)
            End Get
        End Property
        ''' <summary>
        ''' Maps the top weight to a label, e.g. 100 or 70 give URGENTE, 45 or 55 give IMPORTANTE,
        ''' 28 gives MENOR, no problems gives BIEN.
        ''' </summary>
        Public ReadOnly Property Nivel As String
            Get
                If Urgencia >= 70 Then Return "URGENTE"
                If Urgencia >= 40 Then Return "IMPORTANTE"
                If Urgencia > 0 Then Return "MENOR"
                Return "BIEN"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Peso ranks urgency (values used here run 25 to 100); Texto is also scanned by Categoria for
    ''' keywords, so rewording a message can change the suggested fix.
    ''' </summary>
    Public Structure Problema
        Public Peso As Integer
        Public Texto As String
    End Structure

    ''' <summary>
    ''' Default path for antennas that answer mca-status; when LeerMcaStatus returns Nothing, r
    ''' already carries the error text and Alcanzada stays false.
    ''' </summary>
    Public Function Diagnosticar(ip As String) As Resultado
        Dim r As New Resultado()
        Dim salida As String = LeerMcaStatus(ip, r)
        If salida Is Nothing Then Return r
        r.Alcanzada = True

        Dim d = Parsear(salida)
        r.Modelo = Valor(d, "platform")
        r.Firmware = Valor(d, "firmwareVersion")
        Analizar(d, r)

        ' Heaviest first so Urgencia, Nivel and the printed list start with the worst problem;
        ' List.Sort is not stable, so equal weights may come out in any order.
        r.Problemas.Sort(Function(a, b) b.Peso.CompareTo(a.Peso))
        Return r
    End Function

    Private Function LeerMcaStatus(ip As String, r As Resultado) As String
        MikrotikConfiguracion.Cargar(False)
        ' Falls back to a fixed default user name when none is configured.
        Dim usuario As String = If(MikrotikConfiguracion.UsuarioAntena = "", "ubnt", MikrotikConfiguracion.UsuarioAntena)
        Dim candidatas As New Generic.List(Of String)()
        ' Builds the ordered password list: ClaveAntena, ClaveAntenaAc, then ClaveAntena with "*"
        ' appended; empty values and duplicates are skipped.
        Dim add = Sub(c As String)
                      If c <> "" AndAlso Not candidatas.Contains(c) Then candidatas.Add(c)
                  End Sub
        add(MikrotikConfiguracion.ClaveAntena)
        add(MikrotikConfiguracion.ClaveAntenaAc)
        If MikrotikConfiguracion.ClaveAntena <> "" Then add(MikrotikConfiguracion.ClaveAntena & "*")

        ' With no configured password there is nothing to try, so the report shows a configuration
        ' hint instead of an SSH error.
        If candidatas.Count = 0 Then
            r.Error_ = "No hay clave de antena configurada (Configuración → clave de antena)."
            Return Nothing
        End If

        Dim ultimoErr As String = ""
        ' Tries each password in order and returns the first output that contains
        ' firmwareVersion=; Error_ ends up holding only the last candidate's failure. Each try can
        ' take up to the 12 s connect timeout plus the 12 s command timeout.
        For Each clave In candidatas
            Try
                Dim ci As New ConnectionInfo(ip, 22, usuario, New AuthenticationMethod() {
                    New PasswordAuthenticationMethod(usuario, clave)}) With {.Timeout = TimeSpan.FromSeconds(12)}
                Using cliente As New SshClient(ci)
                    cliente.Connect()
                    Using cmd = cliente.CreateCommand("mca-status")
                        cmd.CommandTimeout = TimeSpan.FromSeconds(12)
                        Dim out = cmd.Execute()
                        cliente.Disconnect()
                        ' The firmwareVersion= check tells a real status dump apart from a login
                        ' that succeeded on a device that answered something else.
                        If out IsNot Nothing AndAlso out.Contains("firmwareVersion=") Then Return out
                        ultimoErr = "la antena contestó algo inesperado"
                    End Using
                End Using
            Catch ex As Exception
                ultimoErr = ex.Message
            End Try
        Next
        r.Error_ = ultimoErr
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits on commas and line breaks, then on the first '=' of each piece, e.g.
    ''' "signal=-65,noise=-95" gives signal and noise. Keys are case-insensitive, the first
    ''' occurrence wins, and pieces with no key before '=' are dropped; a value containing a comma
    ''' is cut at it.
    ''' </summary>
    Private Function Parsear(salida As String) As Generic.Dictionary(Of String, String)
        Dim dic As New Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim partes = salida.Split(New Char() {","c, ControlChars.Lf, ControlChars.Cr})
        For Each t In partes
            Dim i = t.IndexOf("="c)
            If i > 0 Then
                Dim clave = t.Substring(0, i).Trim()
                Dim valor = t.Substring(i + 1).Trim()
                If clave <> "" AndAlso Not dic.ContainsKey(clave) Then dic(clave) = valor
            End If
        Next
        Return dic
    End Function

    ''' <summary>
    ''' Missing keys read as "", which Num and the LAN checks treat as absent.
    ''' </summary>
    Private Function Valor(d As Generic.Dictionary(Of String, String), k As String) As String
        Return If(d.ContainsKey(k), d(k), "")
    End Function

    ''' <summary>
    ''' Invariant culture so "-65.5" parses with a dot on any machine; empty or unparseable values
    ''' give Nothing, and Analizar then skips that metric entirely.
    ''' </summary>
    Private Function Num(d As Generic.Dictionary(Of String, String), k As String) As Double?
        Dim s = Valor(d, k)
        Dim x As Double
        If s <> "" AndAlso Double.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, x) Then Return x
        Return Nothing
    End Function

    Private Sub Analizar(d As Generic.Dictionary(Of String, String), r As Resultado)
        ' Margin is signal minus noise, e.g. -70 and -95 give 25 (no problem), -80 and -92 give 12
        ' (weight 55), -85 and -90 give 5 (weight 80). CInt rounds halves to even.
        Dim sig = Num(d, "signal"), ruido = Num(d, "noise")
        If sig.HasValue AndAlso ruido.HasValue Then
            Dim m = CInt(sig.Value - ruido.Value)
            r.Renglones.Add($"Señal {CInt(sig.Value)} dBm ({AcotaSenal(sig.Value)}) · ruido {CInt(ruido.Value)} dBm ({AcotaRuido(ruido.Value)}) · margen {m} dB ({AcotaSnr(m)})")
            If m < 10 Then
                r.Problemas.Add(New Problema With {.Peso = 80, .Texto = $"señal casi nula (margen {m} dB): apuntamiento, obstrucción o cable de antena"})
            ElseIf m < 15 Then
                r.Problemas.Add(New Problema With {.Peso = 55, .Texto = $"señal débil (margen {m} dB): revisar apuntamiento"})
            ElseIf m < 20 Then
                r.Problemas.Add(New Problema With {.Peso = 28, .Texto = $"señal al límite (margen {m} dB)"})
            End If
        End If

        Dim ccq = Num(d, "ccq")
        If ccq.HasValue Then
            ' Values above 100 are divided by ten, e.g. 875 becomes 87.5 and is labelled "justo"
            ' with no problem; values of 100 or less are taken as a percent.
            Dim v = If(ccq.Value > 100, ccq.Value / 10.0, ccq.Value)
            r.Renglones.Add($"CCQ {CInt(v)}% ({AcotaCcq(v)})")
            If v < 70 Then
                r.Problemas.Add(New Problema With {.Peso = 50, .Texto = $"CCQ {CInt(v)}%: el enlace reintenta mucho (interferencia)"})
            ElseIf v < 80 Then
                r.Problemas.Add(New Problema With {.Peso = 30, .Texto = $"CCQ {CInt(v)}%: enlace justo"})
            End If
        End If

        Dim c0 = Num(d, "chain0Signal"), c1 = Num(d, "chain1Signal")
        If c0.HasValue AndAlso c1.HasValue Then
            ' Absolute gap between the two chains, e.g. -60 and -71 give 11 (weight 45), a gap of
            ' 8 gives 25, and 6 or less adds nothing.
            Dim desp = CInt(Math.Abs(c0.Value - c1.Value))
            r.Renglones.Add($"Cadenas {CInt(c0.Value)} / {CInt(c1.Value)} dB")
            If desp > 9 Then
                r.Problemas.Add(New Problema With {.Peso = 45, .Texto = $"cadenas desparejas {desp} dB: apuntamiento o polarización"})
            ElseIf desp > 6 Then
                r.Problemas.Add(New Problema With {.Peso = 25, .Texto = $"cadenas desparejas {desp} dB"})
            End If
        End If

        Dim lan = Valor(d, "lanSpeed"), plug = Valor(d, "lanPlugged")
        ' An unplugged cable gets weight 100, the highest used, so it always sorts first; the
        ' speed is only examined when the cable is not reported unplugged.
        If plug = "0" OrElse plug.ToLowerInvariant() = "false" Then
            r.Renglones.Add("LAN: CABLE DESCONECTADO")
            r.Problemas.Add(New Problema With {.Peso = 100, .Texto = "cable de red DESCONECTADO en la antena: es lo primero a ver"})
        ElseIf lan <> "" Then
            r.Renglones.Add($"LAN {lan}")
            ' Takes the first run of digits, e.g. "10Mbps-Full" gives 10 (weight 70). For
            ' "100Mbps-Half" the speed test fails and the half-duplex test gives 65. No digits
            ' gives 0, which skips the speed test; a slow half-duplex link reports only its speed.
            Dim mm = Text.RegularExpressions.Regex.Match(lan, "\d+")
            Dim mb As Integer = If(mm.Success, CInt(mm.Value), 0)
            If mb > 0 AndAlso mb < 100 Then
                r.Problemas.Add(New Problema With {.Peso = 70, .Texto = $"LAN a {mb} Mbps: cable dañado, conector con agua o puerto"})
            ElseIf lan.ToLowerInvariant().Contains("half") Then
                r.Problemas.Add(New Problema With {.Peso = 65, .Texto = "LAN en half duplex: casi siempre es cable"})
            End If
        End If

        Dim cpu = Num(d, "cpuUsage")
        If cpu.HasValue Then
            r.Renglones.Add($"CPU {CInt(cpu.Value)}%")
            ' 95 or more is weight 60 and 85 to 94 is weight 35; below 85 only the reading line is
            ' added.
            If cpu.Value >= 95 Then
                r.Problemas.Add(New Problema With {.Peso = 60, .Texto = $"CPU al {CInt(cpu.Value)}%: la antena va ahogada, lenta aunque el radio se vea bien. Reiniciar; si vuelve, cambiar"})
            ElseIf cpu.Value >= 85 Then
                r.Problemas.Add(New Problema With {.Peso = 35, .Texto = $"CPU alta ({CInt(cpu.Value)}%): vigilar"})
            End If
        End If

        Dim dist = Num(d, "distance")
        ' Divides by 1000 for kilometres, e.g. 2500 prints "a ~2.5 km"; the decimal separator
        ' follows the current culture; zero or missing distance adds nothing.
        If dist.HasValue AndAlso dist.Value > 0 Then r.Renglones.Add($"a ~{dist.Value / 1000:0.0} km")
    End Sub

    'Acotaciones textuales (para que la gente joven, sin experiencia, no tenga que juzgar si es bueno o malo).
    Public Function AcotaSenal(s As Double) As String
        ' Bands are checked from strongest down, e.g. -70 fails -68 but meets -76 and is
        ' "aceptable"; anything below -82 is "débil".
        If s >= -60 Then Return "excelente"
        If s >= -68 Then Return "bien"
        If s >= -76 Then Return "aceptable"
        If s >= -82 Then Return "justo"
        Return "débil"
    End Function

    Public Function AcotaRuido(rr As Double) As String
        'Más cerca de 0 = peor. Menos de -90 es limpio.
        If rr <= -90 Then Return "limpio"
        ' e.g. -88 is above -90 but at or below -85, so it reads "normal".
        If rr <= -85 Then Return "normal"
        Return "ruidoso"
    End Function

    Public Function AcotaSnr(x As Double) As String
        ' Labels only; Analizar flags margins below 20 even though 15 to 24 is labelled "justo"
        ' here.
        If x >= 25 Then Return "bien"
        If x >= 15 Then Return "justo"
        Return "malo"
    End Function

    Public Function AcotaCcq(x As Double) As String
        ' e.g. 85 reads "justo"; the problem thresholds in Analizar and AnalizarMk are lower (80
        ' and 70).
        If x >= 90 Then Return "bien"
        If x >= 80 Then Return "justo"
        Return "malo"
    End Function

    'Recorrido de punto a punto rural: cadena detrás de cadena.
    'El corte lo nombra quien es (la gente no conoce las IPs),
    'y se revisa la cadena entera: emisor oficina → receptor → emisor a clientes.
    Public Function Recorrido(clienteIp As String) As String
        'Pingeamos: si alguno no responde, la cadena está cortada
        'ahí y todo lo de atrás se cae (la intermedia muere y la antena con ella), aunque
        'la antena en sí esté perfecta.
        clienteIp = If(clienteIp, "").Trim()
        ' The prefix is everything up to and including the last dot plus a LIKE wildcard, e.g.
        ' "a.b.c.d" gives "a.b.c.%"; an address with no dot, or with a dot only in first position,
        ' yields an empty report.
        Dim pos = clienteIp.LastIndexOf("."c)
        If pos <= 0 Then Return ""
        Dim patron As String = clienteIp.Substring(0, pos + 1) & "%"

        Dim dtc As DataTable
        Try
            ' Rows come back in chain order: office emitter, then community receiver, then client
            ' emitter, then the orden column, then numeric address. A database error yields an
            ' empty report rather than an exception.
            dtc = Datos.Consultar(
                "SELECT rol, nombre, ip " &
                "FROM comunidad_dispositivo " &
                "WHERE activo=1 AND ip LIKE @p AND rol IN ('emisor_oficina','receptor_comunidad','emisor_cliente') " &
                "ORDER BY FIELD(rol,'emisor_oficina','receptor_comunidad','emisor_cliente'), orden, INET_ATON(ip)",
                Datos.Parametros("@p", patron))
        Catch
            Return ""
        End Try
        If dtc Is Nothing OrElse dtc.Rows.Count = 0 Then Return ""

        Dim sb As New Text.StringBuilder()
        sb.AppendLine("CAMINO A LA ANTENA")

        Dim cortePrimero As String = Nothing

        ' Pings are sequential and each can wait up to 1.5 s, so the report takes longer as more
        ' devices match the prefix.
        For Each fila As DataRow In dtc.Rows
            Dim rol = Convert.ToString(fila("rol"))
            Dim nombre = Convert.ToString(fila("nombre"))
            Dim ipd = Convert.ToString(fila("ip")).Trim()
            Dim etiqueta As String = RolCorto(rol)
            Dim ms As Integer = PingMs(ipd)
            If ms >= 0 Then
                sb.AppendLine($"  OK  {etiqueta} · {ms} ms · {ipd}")
            Else
                sb.AppendLine($"  --- {etiqueta} NO responde · {ipd}")
                ' Only the first silent device in chain order is named as the cut, because the
                ' devices behind it depend on it.
                If cortePrimero Is Nothing Then cortePrimero = $"{nombre} ({ipd})"
            End If
        Next

        If cortePrimero IsNot Nothing Then
            sb.AppendLine()
            sb.AppendLine("*** El corte está en la RED, no en el cliente:")
            sb.AppendLine($"    {cortePrimero} caído. Todo lo de atrás se cae. Revisar ahí primero.")
        Else
            sb.AppendLine("  -> camino completo hasta el cliente")
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Unknown roles are shown as stored.
    ''' </summary>
    Private Function RolCorto(rol As String) As String
        Select Case rol
            Case "emisor_oficina" : Return "emisor oficina"
            Case "receptor_comunidad" : Return "receptor"
            Case "emisor_cliente" : Return "emisor a clientes"
            Case Else : Return rol
        End Select
    End Function

    Private Function PingMs(ip As String) As Integer
        'Latencia de ping en ms, o -1 si el equipo no responde.
        Try
            Using p As New Net.NetworkInformation.Ping()
                ' Any status other than Success, and any exception, are treated the same and give
                ' -1.
                Dim rr = p.Send(ip, 1500)
                If rr IsNot Nothing AndAlso rr.Status = Net.NetworkInformation.IPStatus.Success Then
                    Return CInt(rr.RoundtripTime)
                End If
            End Using
        Catch
            'No responde o no se pudo pingear: se reporta como caído.
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Clamps negatives to 0 and uses integer division, e.g. 45 gives "45s", 150 gives "2m", 5400
    ''' gives "1h 30m", 90000 gives "1d 1h".
    ''' </summary>
    Private Function RatoTexto(seg As Long) As String
        Dim s = If(seg < 0, 0, seg)
        If s < 60 Then Return $"{s}s"
        If s < 3600 Then Return $"{s \ 60}m"
        If s < 86400 Then Return $"{s \ 3600}h {(s Mod 3600) \ 60}m"
        Return $"{s \ 86400}d {(s Mod 86400) \ 3600}h"
    End Function


    Private Function SinAcentos(t As String) As String
        If t Is Nothing Then Return ""
        ' Lowercases, decomposes accented letters (FormD) and drops the combining marks, so
        ' "Señal" becomes "senal" and keyword tests need no accents; Nothing gives "".
        Dim n = t.ToLowerInvariant().Normalize(Text.NormalizationForm.FormD)
        Dim sb As New Text.StringBuilder()
        For Each ch In n
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) <> Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

    'Mapea un problema a su categoría de solución (para sugerir lo que toca).
    Private Function Categoria(texto As String) As String
        ' The first match wins, so order matters. The margin-below-10 text also mentions cable and
        ' maps to "cable", not "senal". Chain texts mention apuntamiento but map to "cadenas"
        ' first. SNR texts map to "senal".
        Dim s = SinAcentos(texto)
        If s.Contains("cable") OrElse s.Contains("half") OrElse s.Contains(" lan") Then Return "cable"
        If s.Contains("cpu") Then Return "cpu"
        If s.Contains("cadenas") Then Return "cadenas"
        If s.Contains("ccq") Then Return "ccq"
        If s.Contains("senal") OrElse s.Contains("margen") OrElse s.Contains("snr") OrElse s.Contains("apunt") Then Return "senal"
        Return Nothing
    End Function

    ''' <summary>
    ''' N30 counts non-flicker incidents in 30 days and N7 those in the last 7. Fuera sums seconds
    ''' out, flickers included. Luz, Troncal, Comunidad and Propio split N30 by cause. Cortas and
    ''' Largas are subsets of Propio. Tam is the number of active devices in the prefix. Franja is
    ''' the start hour of the busiest 3-hour window, or -1.
    ''' </summary>
    Public Class HistMetrics
        Public N30 As Integer, N7 As Integer, Fuera As Integer
        Public Luz As Integer, Troncal As Integer, Comunidad As Integer, Propio As Integer
        Public Cortas As Integer, Largas As Integer, Tam As Integer
        Public Parpadeos As Integer, ParpadeosJuntos As Integer
        Public Franja As Integer = -1, Disp As Double
    End Class

    'Resume el historial de incidencias clasificado.
    Public Function HistorialIncidencias(ip As String, Optional comunidadId As Integer = -1) As HistMetrics
        ' With no incidents it returns all zeros, Franja -1 and Disp 0; BloqueCertero prints
        ' history only when N30 or Parpadeos is positive, which needs rows.
        Dim r As New HistMetrics()
        Dim dth As DataTable = Datos.Consultar(
            "SELECT inicio, fin, COALESCE(duracion_seg, TIMESTAMPDIFF(SECOND,inicio,NOW())) AS dur, comunidad_id, parpadeo " &
            "FROM vista_incidencia " &
            "WHERE ip=@ip AND inicio >= NOW() - INTERVAL 30 DAY ORDER BY inicio",
            Datos.Parametros("@ip", ip))
        If dth Is Nothing OrElse dth.Rows.Count = 0 Then Return r

        ' The prefix used to find the same segment and to exclude it from the zone-wide count.
        Dim red As String = ip.Substring(0, ip.LastIndexOf("."c))
        Dim total As Integer = 0
        Dim dtTot As DataTable = Datos.Consultar(
            "SELECT COUNT(DISTINCT ip) FROM comunidad_dispositivo WHERE activo=1 AND ip LIKE @p",
            Datos.Parametros("@p", red & ".%"))
        If dtTot IsNot Nothing AndAlso dtTot.Rows.Count > 0 AndAlso Not IsDBNull(dtTot.Rows(0)(0)) Then total = Convert.ToInt32(dtTot.Rows(0)(0))
        r.Tam = total
        ' Threshold for blaming the community: 40% of its devices, at least 3, or 4 when the count
        ' is unknown. For example, 10 devices give 4 and 5 devices give 3.
        Dim pico As Integer = If(total > 0, Math.Max(3, CInt(total * 0.4)), 4)

        Dim ahora = DateTime.Now
        Dim porHora(23) As Integer
        ' Each incident runs two more queries, so cost grows with the number of incidents in the
        ' window.
        For Each fila As DataRow In dth.Rows
            Dim ini As DateTime = Convert.ToDateTime(fila("inicio"))
            Dim dur As Integer = If(IsDBNull(fila("dur")), 0, Convert.ToInt32(fila("dur")))
            r.Fuera += dur
            Dim parp As Boolean = Not IsDBNull(fila("parpadeo")) AndAlso Convert.ToInt32(fila("parpadeo")) = 1
            If Not parp Then
                r.N30 += 1
                If (ahora - ini).TotalDays < 7 Then r.N7 += 1
            End If

            Dim conMism As Integer = 0, gruposMism As Integer = 0
            ' conMism counts distinct other prefixes with an incident starting within 120 s either
            ' side; two or more means a zone-wide event.
            Dim dtr As DataTable = Datos.Consultar(
                "SELECT COUNT(DISTINCT SUBSTRING_INDEX(ip,'.',3)) FROM monitoreo_incidencia WHERE SUBSTRING_INDEX(ip,'.',3) <> @p AND inicio BETWEEN @ci - INTERVAL 120 SECOND AND @ci + INTERVAL 120 SECOND",
                Datos.Parametros("@p", red, "@ci", ini))
            If dtr IsNot Nothing AndAlso dtr.Rows.Count > 0 AndAlso Not IsDBNull(dtr.Rows(0)(0)) Then conMism = Convert.ToInt32(dtr.Rows(0)(0))
            ' gruposMism counts other addresses in the same prefix that went down within 120 s
            ' either side.
            Dim dt3 As DataTable = Datos.Consultar(
                "SELECT COUNT(DISTINCT ip) FROM monitoreo_incidencia WHERE ip LIKE @pl AND ip<>@ip AND inicio BETWEEN @ci - INTERVAL 120 SECOND AND @ci + INTERVAL 120 SECOND",
                Datos.Parametros("@pl", red & ".%", "@ip", ip, "@ci", ini))
            If dt3 IsNot Nothing AndAlso dt3.Rows.Count > 0 AndAlso Not IsDBNull(dt3.Rows(0)(0)) Then gruposMism = Convert.ToInt32(dt3.Rows(0)(0))

            ' Classification order is flicker, then zone-wide (Luz if it lasted 180 s or more,
            ' otherwise Troncal), then community-wide, then Propio. Each non-flicker lands in
            ' exactly one of Luz, Troncal, Comunidad or Propio, so they add up to N30.
            If parp Then
                r.Parpadeos += 1
                If conMism >= 2 Then r.ParpadeosJuntos += 1
            ElseIf conMism >= 2 Then
                If dur >= 180 Then r.Luz += 1 Else r.Troncal += 1
            ElseIf gruposMism >= pico Then
                r.Comunidad += 1
            Else
                r.Propio += 1
                ' Only Propio incidents feed the short/long counts and the hour histogram, so
                ' Franja reflects the client's own outages.
                If dur < 180 Then r.Cortas += 1
                If dur >= 3600 Then r.Largas += 1
                porHora(ini.Hour) += 1
            End If
        Next

        Dim mejorSuma As Integer = -1
        For hh = 0 To 23
            ' Windows wrap past midnight, e.g. hour 22 sums 22, 23 and 0.
            Dim suma = porHora(hh Mod 24) + porHora((hh + 1) Mod 24) + porHora((hh + 2) Mod 24)
            ' A window needs at least max(3, 40% of Propio), e.g. 4 when Propio is 10; the strict
            ' comparison keeps the earliest hour on ties, and Franja stays -1 if none qualifies.
            If suma > mejorSuma AndAlso suma >= Math.Max(3, CInt(r.Propio * 0.4)) Then
                mejorSuma = suma : r.Franja = hh
            End If
        Next
        ' 2592000 is 30 days in seconds, e.g. 7200 s out gives 100 × (1 − 0.00278) ≈ 99.7.
        r.Disp = 100.0 * (1.0 - (r.Fuera / 2592000.0))
        Return r
    End Function

    ''' <summary>
    ''' Runs the incident history and turns both problem texts and history into a category set.
    ''' History adds "rf" for mostly short own outages and "sitio" for any long one. The set drives
    ''' the diagnosis line, the numbered fixes and the argument paragraph.
    ''' </summary>
    Public Function BloqueCertero(ip As String, problemas As Generic.IEnumerable(Of Problema)) As String
        Dim hm = HistorialIncidencias(ip)
        Dim cats As New Generic.HashSet(Of String)()
        If problemas IsNot Nothing Then
            For Each p In problemas
                Dim c = Categoria(p.Texto)
                If c IsNot Nothing Then cats.Add(c)
            Next
        End If

        Dim lineas As New Generic.List(Of String)()
        Dim iloc As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        ' The history block is shown only when there is at least one outage or flicker.
        If hm.N30 > 0 OrElse hm.Parpadeos > 0 Then
            lineas.Add("")
            lineas.Add("📉 HISTORIAL · 30 DIAS")
            lineas.Add($"{hm.N30} caidas ({hm.N7} en 7 dias) · {RatoTexto(hm.Fuera)} fuera · disp {hm.Disp.ToString("0.0", iloc)}%")
            If hm.Parpadeos > 0 Then
                lineas.Add("〰" & ChrW(&HFE0F) & $" {hm.Parpadeos} PARPADEOS aparte (menos de 90 s: volvio antes del segundo sondeo). No son caidas y no suenan el telefono, pero un enlace que parpadea asi esta enfermo.")
                If hm.ParpadeosJuntos > 0 Then lineas.Add($"   {hm.ParpadeosJuntos} de ellos parpadearon junto con otras zonas: eso no es su antena.")
            End If

            If hm.Luz > 0 Then lineas.Add($"⚡ {hm.Luz} fueron CORTE DE LUZ de la zona (varias comunidades, minutos).")
            If hm.Troncal > 0 Then lineas.Add($"📡 {hm.Troncal} fueron PARPADEOS del ENLACE DE LA ZONA (varias comunidades a la vez, cortos): troncal o relevo compartido, no su antena ni la luz.")
            If hm.Comunidad > 0 Then lineas.Add($"🔧 {hm.Comunidad} fueron del EMISOR/comunidad (nuestro lado o mantenimiento), no de su antena.")
            If hm.Propio > 0 Then
                Dim det As New Generic.List(Of String)()
                ' Short outages count as intermittent when they reach max(3, 60% of Propio), e.g.
                ' 3 of 5.
                If hm.Cortas >= Math.Max(3, CInt(hm.Propio * 0.6)) Then det.Add("cortas (<3 min): intermitente") : cats.Add("rf")
                If hm.Largas > 0 Then det.Add($"{hm.Largas} larga(s)") : cats.Add("sitio")
                Dim detS As String = String.Join(" · ", det)
                lineas.Add($"📍 {hm.Propio} de SU equipo" & If(detS <> "", ": " & detS, ""))
                ' Prints the 3-hour window with a wrapped end hour, e.g. Franja 22 prints
                ' "22-01h".
                If hm.Franja >= 0 Then lineas.Add($"   se repiten sobre las {hm.Franja:00}-{(hm.Franja + 3) Mod 24:00}h")
            ElseIf hm.N30 > 0 Then
                lineas.Add("✅ NINGUNA fue de su equipo.")
            End If
        End If

        '=== Qué decir de la antena ===
        lineas.Add("")
        lineas.Add("🧠 DIAGNOSTICO")
        ' The first matching branch wins; a cable category overrides every other finding and all
        ' history.
        If cats.Contains("cable") Then
            lineas.Add("Problema de CABLE en la antena del cliente.")
        ElseIf cats.Contains("rf") AndAlso (cats.Contains("senal") OrElse cats.Contains("cadenas")) Then
            lineas.Add("Enlace intermitente por RF + apuntamiento flojo.")
        ElseIf cats.Contains("rf") Then
            lineas.Add("Enlace intermitente de su equipo (RF o energia).")
        ElseIf cats.Contains("senal") OrElse cats.Contains("cadenas") Then
            lineas.Add("Enlace debil / mal apuntado.")
        ElseIf cats.Contains("cpu") Then
            lineas.Add("El equipo del cliente va ahogado (CPU).")
        ElseIf hm.N30 > 0 AndAlso hm.Propio = 0 Then
            lineas.Add("Su servicio esta BIEN: las caidas fueron externas (luz/emisor), no su antena.")
        ElseIf hm.N30 = 0 AndAlso cats.Count = 0 Then
            lineas.Add("Se ve BIEN por radio, cable e historial. Revisar modem/WiFi del cliente.")
        Else
            lineas.Add("Sin patron claro; revisar en sitio.")
        End If

        ' Row order here, not the order in which categories were found, decides the numbering of
        ' the printed solutions.
        Dim sug As String(,) = {
            {"cable", "🔌 Cable de red: rehacer el conector (agua / mal ponchado), probar otro cable y otro puerto."},
            {"energia", "🔌 Energia: revisar el inyector PoE y el cable de corriente; medir voltaje (posible brownout)."},
            {"senal", "📡 Señal debil: reapuntar la antena; revisar linea de vista/obstruccion y el pigtail."},
            {"cadenas", "📡 Cadenas desparejas: reapuntar y verificar la polarizacion de la antena."},
            {"rf", "📶 Enlace intermitente por RF: reapuntar, cambiar de canal por interferencia y revisar el emisor."},
            {"ccq", "🎯 CCQ bajo (interferencia): cambiar de canal y reapuntar."},
            {"cpu", "🧠 CPU saturada: reiniciar; si vuelve a subir, cambiar el equipo o quitarle carga."},
            {"sitio", "🚚 Sin patron claro o fallas largas: agendar visita a sitio."}
        }
        Dim sol As New Generic.List(Of String)()
        For i = 0 To sug.GetLength(0) - 1
            If cats.Contains(sug(i, 0)) Then sol.Add(sug(i, 1))
        Next
        If sol.Count > 0 Then
            lineas.Add("")
            lineas.Add("🛠" & ChrW(&HFE0F) & " SOLUCIONES (en orden)")
            For i = 0 To sol.Count - 1
                lineas.Add($"{i + 1}. {sol(i)}")
            Next
        End If

        'Tapadera: cuántas caídas fueron ajenas a su equipo (luz / emisor).
        Dim ajenas As Integer = hm.Luz + hm.Troncal + hm.Comunidad
        ' The argument is written only for two or more outages with at least one external cause.
        ' Since the four cause counts add up to N30, ajenas plus Propio equals the total quoted.
        If hm.N30 >= 2 AndAlso ajenas > 0 Then
            lineas.Add("")
            lineas.Add("💬 ARGUMENTO")
            Dim partes As New Generic.List(Of String)()
            If hm.Luz > 0 Then partes.Add($"{hm.Luz} por corte de luz de la zona")
            If hm.Troncal > 0 Then partes.Add($"{hm.Troncal} por parpadeos del enlace de la zona (no de su equipo)")
            If hm.Comunidad > 0 Then partes.Add($"{hm.Comunidad} del emisor de la comunidad")
            Dim sg = $"De sus {hm.N30} caidas del mes, {ajenas} fueron ajenas a su equipo ({String.Join(", ", partes)})"
            If hm.Propio > 0 Then sg &= $"; solo {hm.Propio} fueron de su antena, que ya atendemos"
            sg &= $". Disponibilidad del mes: {hm.Disp.ToString("0.0", iloc)}%."
            lineas.Add(sg)
        End If

        ' Joined with CRLF; the block starts with an empty line so it separates from whatever the
        ' caller printed before.
        Return String.Join(vbCrLf, lineas)
    End Function

    Public Function TextoDiagnostico(ip As String, nombre As String, comunidad As String) As String
        ' The brand comes from the device table; "" (not found or query error) and any other brand
        ' use the mca-status path. The comparisons are case-sensitive.
        Dim marca = MarcaDe(ip)

        Dim r As Resultado
        If marca = "Mimosa" Then
            ' Mimosa antennas are not logged into at all; only the header and the history block
            ' are returned, and here the community line is emitted even when empty.
            Return $"ANTENA · {nombre}" & vbCrLf & comunidad & vbCrLf &
                   $"({ip})" & vbCrLf & vbCrLf &
                   "Es un Mimosa: su detalle (señal, SNR, LAN) lo da el diagnóstico del bot por SNMP. Aquí el recorrido de arriba ya dice si la comunidad llega." & vbCrLf &
                   BloqueCertero(ip, Nothing)
        ElseIf marca = "MikroTik" Then
            r = DiagnosticarMikrotik(ip)
        Else
            r = Diagnosticar(ip)
        End If

        Dim sb As New Text.StringBuilder()
        sb.AppendLine($"ANTENA · {nombre}")
        If comunidad <> "" Then sb.AppendLine(comunidad)
        sb.AppendLine($"({ip})")
        sb.AppendLine()
        ' When the antenna cannot be read, the history block still runs, with no problem
        ' categories.
        If Not r.Alcanzada Then
            sb.AppendLine("No se pudo entrar a la antena:")
            sb.AppendLine(r.Error_)
            sb.AppendLine()
            sb.AppendLine("Revisar usuario/clave de antena en Configuración, o que tenga SSH abierto.")
            sb.Append(BloqueCertero(ip, Nothing))
            Return sb.ToString()
        End If
        If r.Modelo <> "" Then sb.AppendLine(r.Modelo)
        For Each el In r.Renglones
            sb.AppendLine(el)
        Next
        sb.AppendLine()
        If r.Problemas.Count = 0 Then
            sb.AppendLine("DIAGNÓSTICO: se ve BIEN por radio y cable.")
            sb.AppendLine("Si el cliente se queja, revisar su módem, su WiFi o sus dispositivos.")
        Else
            ' Problems print in sorted order, so the first bullet is the one that set the level.
            sb.AppendLine($"DIAGNÓSTICO ({r.Nivel}) — lo que urge primero:")
            For Each p In r.Problemas
                sb.AppendLine("• " & p.Texto)
            Next
        End If
        sb.Append(BloqueCertero(ip, r.Problemas))
        Return sb.ToString()
    End Function

    Public Function MarcaDe(ip As String) As String
        Try
            Dim dt As DataTable = Datos.Consultar(
                "SELECT COALESCE(marca,'') FROM comunidad_dispositivo WHERE ip=@i LIMIT 1",
                Datos.Parametros("@i", ip))
            ' Only the first matching row is used; any failure yields "".
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then Return Convert.ToString(dt.Rows(0)(0))
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Uses the router credentials from MikrotikConfiguracion rather than the antenna passwords,
    ''' and makes one attempt only.
    ''' </summary>
    Public Function DiagnosticarMikrotik(ip As String) As Resultado
        'Las antenas MikroTik se entran por SSH y se pregunta al radio.
        Dim r As New Resultado()

        'Entramos cada vez: la lectura ya trae la señal y el CCQ, y eso alcanza para el diagnóstico.
        MikrotikConfiguracion.Cargar(False)
        Dim ssh As New SshMikrotik()
        Try
            If Not ssh.Connect(ip, MikrotikConfiguracion.Usuario, MikrotikConfiguracion.Clave, 22, 12) Then
                ' The fallback text is used only when UltimoError is Nothing.
                r.Error_ = If(ssh.UltimoError, "no se pudo entrar por SSH")
                Return r
            End If

            Dim d As New Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' The three outputs go into one dictionary where the first key wins. For example,
            ' status and rate from the ethernet monitor take precedence over same-named keys
            ' printed later.
            FusionarLineas(d, ssh.ExecuteCommand("/interface ethernet monitor ether1 once without-paging"))
            FusionarLineas(d, ssh.ExecuteCommand("/interface wireless monitor wlan1 once without-paging"))
            FusionarLineas(d, ssh.ExecuteCommand("/system resource print without-paging"))

            ' Set only after all three commands returned; an exception before this point leaves
            ' Alcanzada false with the exception message as Error_.
            r.Alcanzada = True
            r.Modelo = Valor(d, "board-name")
            AnalizarMk(d, r)
            r.Problemas.Sort(Function(a, b) b.Peso.CompareTo(a.Peso))
        Catch ex As Exception
            r.Error_ = ex.Message
        Finally
            ' Runs on every exit, including the early return after a failed Connect.
            ssh.Disconnect()
        End Try

        Return r
    End Function

    'Parsea líneas 'clave:valor' y las suma al diccionario sin pisar lo que ya estaba.
    Private Sub FusionarLineas(d As Generic.Dictionary(Of String, String), salida As String)
        ' Outputs starting with "ERROR:" are ignored entirely. Lines split at the first colon
        ' only, so values containing colons, such as times, stay whole.
        If salida Is Nothing OrElse salida.StartsWith("ERROR:") Then Return
        For Each ln In salida.Split(New Char() {ControlChars.Lf, ControlChars.Cr})
            Dim i = ln.IndexOf(":"c)
            If i > 0 Then
                Dim clave = ln.Substring(0, i).Trim()
                Dim val = ln.Substring(i + 1).Trim()
                If clave <> "" AndAlso Not d.ContainsKey(clave) Then d(clave) = val
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same role as Analizar, with thresholds on the reported SNR: below 15 is weight 70, 15 to 21
    ''' is weight 32. Chains count only when more than 6 apart, and CPU counts only at 95 or more.
    ''' </summary>
    Private Sub AnalizarMk(d As Generic.Dictionary(Of String, String), r As Resultado)
        'Lee la lectura del radio y el cable, saca la señal y el SNR,
        'arma los renglones con las acotaciones y decide qué se debe atender primero.
        Dim sig = NumMk(d, "signal-strength"), ruido = NumMk(d, "noise-floor"), snr = NumMk(d, "signal-to-noise")
        If sig.HasValue Then
            r.Renglones.Add($"Señal {CInt(sig.Value)} dBm ({AcotaSenal(sig.Value)})" & If(ruido.HasValue, $" · ruido {CInt(ruido.Value)} dBm ({AcotaRuido(ruido.Value)})", ""))
        End If
        If snr.HasValue Then
            r.Renglones.Add($"SNR {CInt(snr.Value)} dB ({AcotaSnr(snr.Value)})")
            If snr.Value < 15 Then
                r.Problemas.Add(New Problema With {.Peso = 70, .Texto = $"SNR {CInt(snr.Value)} dB: enlace pobre, interferencia o mal apuntado"})
            ElseIf snr.Value < 22 Then
                r.Problemas.Add(New Problema With {.Peso = 32, .Texto = $"SNR {CInt(snr.Value)} dB: justo"})
            End If
        End If

        Dim c0 = NumMk(d, "signal-strength-ch0"), c1 = NumMk(d, "signal-strength-ch1")
        If c0.HasValue AndAlso c1.HasValue Then
            Dim des = CInt(Math.Abs(c0.Value - c1.Value))
            r.Renglones.Add($"Cadenas {CInt(c0.Value)} / {CInt(c1.Value)} dBm")
            If des > 6 Then r.Problemas.Add(New Problema With {.Peso = 30, .Texto = $"cadenas desparejas {des} dB: apuntamiento"})
        End If

        Dim ccq = NumMk(d, "tx-ccq")
        ' Falls back to the overall figure when the per-link key is missing.
        If Not ccq.HasValue Then ccq = NumMk(d, "overall-tx-ccq")
        If ccq.HasValue Then
            r.Renglones.Add($"CCQ {CInt(ccq.Value)}% ({AcotaCcq(ccq.Value)})")
            If ccq.Value < 70 Then
                r.Problemas.Add(New Problema With {.Peso = 50, .Texto = $"CCQ {CInt(ccq.Value)}%: el enlace reintenta mucho"})
            ElseIf ccq.Value < 80 Then
                r.Problemas.Add(New Problema With {.Peso = 30, .Texto = $"CCQ {CInt(ccq.Value)}%: justo"})
            End If
        End If

        ' Both rates must parse above zero to be shown, e.g. "54Mbps" and "48Mbps" print "tasa
        ' 54/48 Mbps".
        Dim tx = NumTasa(Valor(d, "tx-rate")), rx = NumTasa(Valor(d, "rx-rate"))
        If tx > 0 AndAlso rx > 0 Then r.Renglones.Add($"tasa {tx:0.#}/{rx:0.#} Mbps")

        Dim estado = Valor(d, "status"), rate = Valor(d, "rate")
        ' Any reported status other than link-ok or one containing "connected" counts as no link
        ' (weight 100); an empty status falls through to the rate check.
        If estado <> "" AndAlso estado <> "link-ok" AndAlso Not estado.Contains("connected") Then
            r.Renglones.Add("LAN sin enlace")
            r.Problemas.Add(New Problema With {.Peso = 100, .Texto = "el puerto de red (LAN) está sin enlace: revisar cable"})
        ElseIf rate <> "" Then
            r.Renglones.Add($"LAN {rate}")
            Dim mr = Text.RegularExpressions.Regex.Match(rate, "\d+")
            ' e.g. rate "10Mbps" gives 10, below 100, so weight 70.
            If mr.Success AndAlso CInt(mr.Value) < 100 Then
                r.Problemas.Add(New Problema With {.Peso = 70, .Texto = $"LAN a {mr.Value} Mbps: cable dañado o puerto"})
            End If
        End If

        Dim cpu = NumMk(d, "cpu-load")
        If cpu.HasValue Then
            r.Renglones.Add($"CPU {CInt(cpu.Value)}%")
            If cpu.Value >= 95 Then
                r.Problemas.Add(New Problema With {.Peso = 60, .Texto = $"CPU al {CInt(cpu.Value)}%: la antena va ahogada. Reiniciar; si vuelve, cambiar"})
            End If
        End If

        Dim uptime = Valor(d, "uptime")
        If uptime <> "" Then r.Renglones.Add($"encendida hace {uptime}")
    End Sub

    Private Function NumTasa(s As String) As Double
        ' Takes the first run of digits and dots; no match or an unparseable run such as "." gives
        ' 0, which hides the rate line.
        Dim m = Text.RegularExpressions.Regex.Match(If(s, ""), "[\d.]+")
        Dim x As Double
        Return If(m.Success AndAlso Double.TryParse(m.Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, x), x, 0)
    End Function

    Private Function NumMk(d As Generic.Dictionary(Of String, String), k As String) As Double?
        ' Takes the leading number and ignores a unit suffix such as dBm, dB or %.
        Dim m = Text.RegularExpressions.Regex.Match(Valor(d, k), "^\s*-?\d+(\.\d+)?")
        Dim x As Double
        If m.Success AndAlso Double.TryParse(m.Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, x) Then Return x
        Return Nothing
    End Function


End Module
