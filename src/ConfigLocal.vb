Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class ConfigLocal

    ' ============================================================
    '  Config de ESTA maquina (etiquetas, basculas, escaners, recibo).
    '  Vive en %ProgramData%\Wisp\config.json. Cada maquina del grupo
    '  tiene la suya, distinta de la del servidor (nadie la borra).
    '
    '  Lo que es del grupo (la empresa, el corte de caja, la ciudad del
    '  recibo, etc.) vive en la base, tabla configuracion, no aqui.
    '
    '  Cargar carga el archivo la primera vez; Cargar y Guardar nunca
    '  tumban el programa si el archivo falta o viene dañado.
    ' ============================================================

    Private Shared ReadOnly Carpeta As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Wisp")
    Private Shared ReadOnly Archivo As String = Path.Combine(Carpeta, "config.json")
    Private Const CarpetaVieja As String = "C:\sistema" ' donde estuvo etiquetas.txt

    Public Shared Property Impresora As String = ""
    Public Shared Property PuntosPorPulgada As Integer = 203 ' densidad del cabezal de la Zebra

    ' Cuál es ESTA maquina del grupo (sus escaners viven aqui), no la básica de Sesion.
    Public Shared Property Servidor As String = "192.168.11.100"
    Public Shared Property ServidorVpn As String = "10.50.11.100"
    Public Shared Property Puerto As Integer = 8080

    ' Puerto del lector de recibos (Servidor\lector\leer_recibo.py).
    ' El codigo que dicta el cliente vive en la base (configuracion.lector_codigo).
    Public Shared Property PuertoLector As Integer = 8098

    Private Shared _cargada As Boolean = False

    ' El servidor que SI se alcanza ahora. Se prueba en un hilo aparte y se
    ' recuerda, para no detenerse en cada pedido. Si no supo, sirve la básica.
    ' Se prueban las dos.
    Private Shared _servidorVivo As String = ""
    Private Shared _probadoEn As DateTime = DateTime.MinValue
    Private Shared _probando As Boolean = False

    ' ============================================================
    '  Cuál de los dos servidores alcanza ahora, para hablarle al lector
    ' ============================================================

    ' forzar = True para pegarle DE VERDAD: el botón "Probar" del modal
    ' de configuración, y el PRIMER pedido real del programa. Sin forzar,
    ' usa lo recordado, y si no supo, sirve la de siempre.
    Public Shared Function ServidorActivo(Optional ByVal forzar As Boolean = False) As String
        Cargar()
        If forzar Then
            Probar()
            Return If(_servidorVivo <> "", _servidorVivo, Servidor)
        End If
        ' Lo recordado dura 5 minutos. Cada pedido mira solo lo recordado y,
        ' si ya caducó, lanza la prueba en segundo plano (y al pedido que la
        ' lanzó le sirve lo que hubiera): así el pedido no se queda esperando
        ' SU PROPIA prueba.
        If _servidorVivo <> "" AndAlso (DateTime.Now - _probadoEn).TotalMinutes < 5 Then
            Return _servidorVivo
        End If
        LanzarPrueba()
        Return If(_servidorVivo <> "", _servidorVivo, Servidor)
    End Function

    Private Shared Sub LanzarPrueba()
        SyncLock GetType(ConfigLocal)
            If _probando Then Return
            _probando = True
        End SyncLock
        Task.Run(Sub()
                     Try : Probar() : Finally : _probando = False : End Try
                 End Sub)
    End Sub

    Private Shared Sub Probar()
        For Each dir As String In {Servidor, ServidorVpn}
            If Not String.IsNullOrWhiteSpace(dir) AndAlso Contesta(dir) Then
                _servidorVivo = dir
                _probadoEn = DateTime.Now
                Return
            End If
        Next
        ' No supo: lo recuerda el tiempo de siempre, para no andar probando
        ' a cada pedido; se vuelve a intentar cuando se caduque.
        _probadoEn = DateTime.Now
    End Sub

    Private Shared Function Contesta(ByVal direccion As String) As Boolean
        Try
            Dim pet As HttpWebRequest = CType(WebRequest.Create(
                                         $"http://{direccion}:{PuertoLector}/salud"), HttpWebRequest)
            pet.Proxy = Nothing
            ' Tres segundos alcanzan para contestar, o para caer, sin dejar
            ' el pedido (y el mensaje) atorados esperando.
            pet.Timeout = 3000
            pet.ReadWriteTimeout = 3000
            pet.Method = "GET"
            Using rsp As HttpWebResponse = CType(pet.GetResponse(), HttpWebResponse)
                Return rsp.StatusCode = HttpStatusCode.OK
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Sub Cargar(Optional ByVal forzar As Boolean = False)
        If _cargada AndAlso Not forzar Then Return
        _cargada = True
        Try
            If Not File.Exists(Archivo) Then
                ' Primera vez en esta maquina: si venia de la era de la
                ' carpeta C:\sistema, traer lo que hubiera alli (impresora,
                ' PPP, servidor y puerto). Y dejar el archivo creado.
                TraerDeLaCarpetaVieja()
                Guardar()
                Return
            End If
            Dim json As String = File.ReadAllText(Archivo, Encoding.UTF8)
            Impresora = Cadena(json, "impresora", Impresora)
            Servidor = Cadena(json, "servidor", Servidor)
            ServidorVpn = Cadena(json, "servidor_vpn", ServidorVpn)
            Puerto = Entero(json, "puerto", Puerto)
            PuertoLector = Entero(json, "puerto_lector", PuertoLector)
            PuntosPorPulgada = Entero(json, "ppp", PuntosPorPulgada)
        Catch
            ' Si el archivo viene dañado, sirve lo que trae el programa.
        End Try
    End Sub

    ' Primera corrida de esta maquina: rescata los renglones que le
    ' interesan del etiquetas.txt de la era vieja.
    Private Shared Sub TraerDeLaCarpetaVieja()
        Try
            Dim viejo As String = Path.Combine(CarpetaVieja, "etiquetas.txt")
            If Not File.Exists(viejo) Then Return
            For Each linea As String In File.ReadAllLines(viejo)
                Dim i As Integer = linea.IndexOf("="c)
                If i <= 0 OrElse linea.TrimStart().StartsWith("#") Then Continue For
                Dim clave As String = linea.Substring(0, i).Trim().ToLowerInvariant()
                Dim valor As String = linea.Substring(i + 1).Trim()
                Select Case clave
                    Case "impresora" : Impresora = valor
                    Case "servidor" : Servidor = valor
                    Case "puerto" : Puerto = ANumero(valor, Puerto)
                    Case "ppp" : PuntosPorPulgada = ANumero(valor, PuntosPorPulgada)
                End Select
            Next
        Catch
        End Try
    End Sub

    Public Shared Sub Guardar()
        Try
            If Not Directory.Exists(Carpeta) Then Directory.CreateDirectory(Carpeta)
            Dim s As New StringBuilder()
            s.AppendLine("{")
            s.AppendLine("  ""_nota"": ""Ajustes de ESTA maquina. Lo compartido vive en la base (tabla configuracion).""," )
            s.AppendLine($"  ""impresora"": {Comillas(Impresora)},")
            s.AppendLine($"  ""ppp"": {PuntosPorPulgada},")
            s.AppendLine($"  ""servidor"": {Comillas(Servidor)},")
            s.AppendLine($"  ""servidor_vpn"": {Comillas(ServidorVpn)},")
            s.AppendLine($"  ""puerto"": {Puerto},")
            s.AppendLine($"  ""puerto_lector"": {PuertoLector}")
            s.AppendLine("}")
            File.WriteAllText(Archivo, s.ToString(), New UTF8Encoding(False))
        Catch
            ' Guardarlo no debe tumbar nada.
        End Try
    End Sub

    Public Shared ReadOnly Property Ruta As String
        Get
            Return Archivo
        End Get
    End Property

    ' ---- Un par de rutinas chicas para leer y escribir el json a la
    '      mano, como lo hace el resto del programa.

    Private Shared Function Comillas(ByVal v As String) As String
        Return """" & (If(v, "")).Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    Private Shared Function Cadena(ByVal json As String, ByVal clave As String, ByVal porDefecto As String) As String
        Dim m As Match = Regex.Match(json, """" & clave & """\s*:\s*""([^""\\]*(?:\\.[^""\\]*)*)""")
        If Not m.Success Then Return porDefecto
        Return m.Groups(1).Value.Replace("\""", """").Replace("\\", "\")
    End Function

    Private Shared Function Entero(ByVal json As String, ByVal clave As String, ByVal porDefecto As Integer) As Integer
        Dim m As Match = Regex.Match(json, """" & clave & """\s*:\s*(\d+)")
        If Not m.Success Then Return porDefecto
        Return ANumero(m.Groups(1).Value, porDefecto)
    End Function

    Private Shared Function ANumero(ByVal texto As String, ByVal porDefecto As Integer) As Integer
        Dim n As Integer
        If Integer.TryParse(texto, n) AndAlso n > 0 Then Return n
        Return porDefecto
    End Function

End Class
