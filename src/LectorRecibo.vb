Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Habla con el lector de recibos del servidor (Servidor\lector\leer_recibo.py).
''' Le manda la foto del recibo y él la lee con Claude: ahí están el banco, los
''' folios, el monto, a qué cuenta fue y a nombre de quién. También dice si
''' cuadra con lo que hay anotado para esa clave.
''' </summary>
Public Class LectorRecibo

    Public Class Lectura
        Public Property Leyo As Boolean = False
        Public Property Banco As String = ""
        Public Property Folio As String = ""
        Public Property ClaveSeLlama As String = "" ' lo que VIENE en el recibo: número o nombre
        Public Property Monto As Decimal = 0
        Public Property CuentaDestino As String = "" ' la cuenta exacta que lee: número o alias
        Public Property Cuadra As Boolean? = Nothing ' vs. lo anotado; Nothing = no se pudo decir
        Public Property CuentaAlias As String = ""
        Public Property EnTienda As Boolean = False
        Public Property Resumen As String = ""
        ' Si no se leyó: la razón. El servidor la trae a pelo, para aclarar
        ' a nombre de quién está la clave o si algo no cuadra con lo anotado.
        Public Property Motivo As String = ""
    End Class

    ''' <summary>
    ''' Manda la foto al servidor y devuelve lo leído. Si algo falla (no hay
    ''' sesión, el servidor no contesta, no se pudo leer) vuelve sin leer y con
    ''' el motivo, porque esto corre mientras se captura y no debe frenarlo.
    ''' </summary>
    Public Shared Function Leer(ByVal rutaImagen As String) As Lectura
        Dim res As New Lectura
        Try
            If String.IsNullOrWhiteSpace(rutaImagen) OrElse Not File.Exists(rutaImagen) Then
                res.Motivo = "no hay imagen que leer"
                Return res
            End If
            Dim usuario As String = Sesion.UsuarioWeb
            Dim clave As String = Sesion.ClaveWeb
            If String.IsNullOrEmpty(usuario) OrElse String.IsNullOrEmpty(clave) Then
                res.Motivo = "no hay sesion con el servidor"
                Return res
            End If

            ' Cuál de los dos servidores de esta máquina alcanza ahora.
            Dim servidor As String = ConfigLocal.ServidorActivo()
            Dim url As String = $"http://{servidor}:{ConfigLocal.PuertoLector}/leer"

            Dim limite As String = "----wisp" & DateTime.Now.Ticks.ToString()
            Dim cabecera As Byte() = New UTF8Encoding(False).GetBytes(
                $"--{limite}{vbCrLf}" &
                $"Content-Disposition: form-data; name=""imagen""; filename=""{Path.GetFileName(rutaImagen)}""{vbCrLf}" &
                $"Content-Type: {TipoDe(rutaImagen)}{vbCrLf}{vbCrLf}")
            Dim cola As Byte() = New UTF8Encoding(False).GetBytes($"{vbCrLf}--{limite}--{vbCrLf}")
            Dim foto As Byte() = File.ReadAllBytes(rutaImagen)

            Dim pet As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            pet.Method = "POST"
            pet.Proxy = Nothing
            pet.ContentType = "multipart/form-data; boundary=" & limite
            pet.Headers(HttpRequestHeader.Authorization) = "Basic " &
                Convert.ToBase64String(Encoding.UTF8.GetBytes($"{usuario}:{clave}"))
            ' La lectura puede tardar: el recibo se le manda a Claude allá.
            pet.Timeout = 60000
            pet.ReadWriteTimeout = 60000
            pet.ContentLength = cabecera.Length + foto.Length + cola.Length

            Using corriente As Stream = pet.GetRequestStream()
                corriente.Write(cabecera, 0, cabecera.Length)
                corriente.Write(foto, 0, foto.Length)
                corriente.Write(cola, 0, cola.Length)
            End Using

            Dim texto As String
            Using rsp As HttpWebResponse = CType(pet.GetResponse(), HttpWebResponse)
                Using lector As New StreamReader(rsp.GetResponseStream(), Encoding.UTF8)
                    texto = lector.ReadToEnd()
                End Using
            End Using

            res.Leyo = Bandera(texto, "leyo")
            res.Banco = Cadena(texto, "banco")
            res.Folio = Cadena(texto, "folio")
            res.ClaveSeLlama = Cadena(texto, "clave_se_llama")
            res.CuentaDestino = Cadena(texto, "cuenta_destino")
            res.CuentaAlias = Cadena(texto, "cuenta_alias")
            res.Resumen = Cadena(texto, "resumen")
            res.EnTienda = Bandera(texto, "en_tienda")
            res.Monto = Numero(texto, "monto")
            Dim cuadra As Match = Regex.Match(texto, """cuadra""\s*:\s*(true|false|null)")
            If cuadra.Success AndAlso cuadra.Groups(1).Value <> "null" Then
                res.Cuadra = (cuadra.Groups(1).Value = "true")
            End If

            If Not res.Leyo AndAlso res.Motivo = "" Then
                res.Motivo = Cadena(texto, "aviso")
            End If
        Catch ex As WebException
            ' "No contestó": así dice la falta de señal, sin más vueltas.
            res.Motivo = "el servidor no contestó (" & ex.Message & ")"
        Catch ex As Exception
            res.Motivo = ex.Message
        End Try
        Return res
    End Function

    Private Shared Function TipoDe(ByVal ruta As String) As String
        Select Case Path.GetExtension(ruta).ToLowerInvariant()
            Case ".png" : Return "image/png"
            Case ".pdf" : Return "application/pdf"
        End Select
        Return "image/jpeg"
    End Function

    Private Shared Function Cadena(ByVal json As String, ByVal clave As String) As String
        Dim m As Match = Regex.Match(json, """" & clave & """\s*:\s*""([^""\\]*(?:\\.[^""\\]*)*)""")
        If Not m.Success Then Return ""
        Return m.Groups(1).Value.Replace("\""", """").Replace("\\", "\")
    End Function

    Private Shared Function Numero(ByVal json As String, ByVal clave As String) As Decimal
        Dim m As Match = Regex.Match(json, """" & clave & """\s*:\s*([0-9.]+)")
        Dim n As Decimal
        If m.Success AndAlso Decimal.TryParse(m.Groups(1).Value, NumberStyles.Any,
                                              CultureInfo.InvariantCulture, n) Then Return n
        Return 0D
    End Function

    Private Shared Function Bandera(ByVal json As String, ByVal clave As String) As Boolean
        Return Regex.IsMatch(json, """" & clave & """\s*:\s*true")
    End Function

End Class
