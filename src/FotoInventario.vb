Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Habla con el servicio de fotos que corre en el servidor de la bodega.
'''
''' Cada artículo (código) puede tener una foto; muchos artículos no traen foto.
''' </summary>
Public NotInheritable Class FotoInventario

    Public Const FiltroArchivos As String = _
        "Imágenes|*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.heic|Todos los archivos|*.*"

    ' Donde vive una foto ya bajada.
    Private Shared ReadOnly CarpetaCache As String =
        IO.Path.Combine(IO.Path.GetTempPath(), "wisp-fotos")

    Private Sub New()
    End Sub

    ' La raíz del servicio de fotos, en el servidor activo.
    Private Shared ReadOnly Property Raiz As String
        Get
            ' The server is looked up on every access, so a change of active server applies to the
            ' next request.
            Return $"http://{ConfigLocal.ServidorActivo(False)}:{ConfigLocal.Puerto}"
        End Get
    End Property

    ' ==============================================================
    '   Subir
    ' ==============================================================
    ''' <summary>
    ''' Manda la foto al servidor, que la junta con la pieza (código) que se le
    ''' pida, y regresa el nombre que se le haya asignado. Bloquea mientras llega
    ''' la respuesta del servidor.
    ''' El formulario multipart se arma a mano para no meter dependencias.
    ''' </summary>
    Public Shared Function Subir(codigo As String, rutaArchivo As String) As String
        If Not File.Exists(rutaArchivo) Then
            Throw New FileNotFoundException("No se encontró el archivo de la foto.", rutaArchivo)
        End If

        ExigirCredencial()

        ' A GUID in the boundary makes it practically impossible for it to appear inside the photo
        ' bytes.
        Dim frontera As String = "----WispFoto" & Guid.NewGuid().ToString("N")

        ' The whole form is built in memory first, so ContentLength is known before anything is
        ' sent.
        Dim formulario As New MemoryStream()
        EscribirCampo(formulario, frontera, "codigo", codigo)
        EscribirArchivo(formulario, frontera, "foto", rutaArchivo)

        ' The boundary followed by "--" closes the form; without it the server sees an incomplete
        ' body.
        Dim cierre() As Byte = Encoding.UTF8.GetBytes($"--{frontera}--" & vbCrLf)
        formulario.Write(cierre, 0, cierre.Length)

        Dim peticion As HttpWebRequest = Preparar($"{Raiz}/api/foto")
        peticion.Method = "POST"
        peticion.ContentType = "multipart/form-data; boundary=" & frontera
        peticion.ContentLength = formulario.Length
        ' Two minutes both for connecting and for writing or reading the body.
        peticion.Timeout = 120000
        peticion.ReadWriteTimeout = 120000

        Using destino As Stream = peticion.GetRequestStream()
            formulario.Position = 0
            formulario.CopyTo(destino)
        End Using

        Dim respuesta As String = LeerRespuesta(peticion)
        ' Returns empty text if the response has no "archivo" field.
        Return ValorJson(respuesta, "archivo")
    End Function

    Private Shared Sub EscribirCampo(destino As Stream, frontera As String, nombre As String, valor As String)
        Dim datos As String =
            $"--{frontera}" & vbCrLf &
            $"Content-Disposition: form-data; name=""{nombre}""" & vbCrLf &
            vbCrLf &
            valor & vbCrLf

        Dim bytes() As Byte = Encoding.UTF8.GetBytes(datos)
        destino.Write(bytes, 0, bytes.Length)
    End Sub

    Private Shared Sub EscribirArchivo(destino As Stream, frontera As String, nombre As String, ruta As String)
        Dim cabecera As String =
            $"--{frontera}" & vbCrLf &
            $"Content-Disposition: form-data; name=""{nombre}""; filename=""{Path.GetFileName(ruta)}""" & vbCrLf &
            "Content-Type: application/octet-stream" & vbCrLf &
            vbCrLf

        Dim bytes() As Byte = Encoding.UTF8.GetBytes(cabecera)
        destino.Write(bytes, 0, bytes.Length)

        Using archivo As FileStream = File.OpenRead(ruta)
            archivo.CopyTo(destino)
        End Using

        ' This CRLF ends the file part, before the next boundary or the closing one.
        Dim cierre() As Byte = Encoding.UTF8.GetBytes(vbCrLf)
        destino.Write(cierre, 0, cierre.Length)
    End Sub

    ' ==============================================================
    '   Bajar
    ' ==============================================================
    ''' <summary>
    ''' Trae la imagen a partir del nombre de archivo; si no se puede, regresa
    ''' Nothing.
    ''' Se queda en el cache para no bajarla otra vez.
    ''' </summary>
    Public Shared Function Imagen(archivo As String) As Drawing.Image
        If String.IsNullOrWhiteSpace(archivo) Then Return Nothing

        ' Any failure, including a rejected credential or a timeout, returns Nothing, just like an
        ' item with no photo.
        Try
            ' The cache is keyed by file name only, so names from different server folders land on
            ' the same local file.
            Dim ruta As String = RutaEnCache(archivo)

            If Not File.Exists(ruta) Then
                Directory.CreateDirectory(CarpetaCache)

                Dim peticion As HttpWebRequest = Preparar($"{Raiz}/foto/{archivo}")
                peticion.Timeout = 30000

                Using respuesta As HttpWebResponse = peticion.GetResponse()
                    Using origen As Stream = respuesta.GetResponseStream()
                        ' Primero a un archivo parcial y después se cambia el
                        ' nombre: si se corta a la mitad, no queda en el cache
                        ' una foto incompleta.
                        Dim parcial As String = ruta & ".parcial"
                        Using salida As FileStream = File.Create(parcial)
                            origen.CopyTo(salida)
                        End Using

                        ' File.Move fails if the target exists, which can happen if another call
                        ' finished the same photo first.
                        If File.Exists(ruta) Then File.Delete(ruta)
                        File.Move(parcial, ruta)
                    End Using
                End Using
            End If

            ' Se lee a memoria y no directo del archivo, para no dejar bloqueado
            ' el archivo del cache.
            Dim bytes() As Byte = File.ReadAllBytes(ruta)
            Dim fotos As New MemoryStream(bytes)
            Return Drawing.Image.FromStream(fotos)
        Catch
            ' no hay foto: se trata como artículo sin foto
            Return Nothing
        End Try
    End Function

    Private Shared Function RutaEnCache(archivo As String) As String
        Dim nombreLocal As String = Path.GetFileName(archivo)
        ' GetFileName drops any folder part of the name, so the file always lands directly in
        ' CarpetaCache.
        Return Path.Combine(CarpetaCache, nombreLocal)
    End Function

    ' ==============================================================
    '   HTTP y los datos con que se entra al servicio de fotos
    ' ==============================================================
    Private Shared Sub ExigirCredencial()
        ' Only the upload checks this; downloads are sent even with an empty user.
        If String.IsNullOrWhiteSpace(Sesion.UsuarioWeb) Then
            Throw New InvalidOperationException(
                "No hay sesión con el servicio de fotos. Vuelve a entrar al sistema.")
        End If
    End Sub

    ' Cada petición lleva la credencial web de la sesión (Basic).
    Private Shared Function Preparar(url As String) As HttpWebRequest
        ' The header is set by hand so the credential goes out with the first request, without
        ' waiting for a 401 challenge.
        Dim peticion As HttpWebRequest = WebRequest.Create(url)
        Dim credencial As String = Convert.ToBase64String(
            Encoding.UTF8.GetBytes($"{Sesion.UsuarioWeb}:{Sesion.ClaveWeb}"))
        peticion.Headers(HttpRequestHeader.Authorization) = "Basic " & credencial
        peticion.UserAgent = "Wisp/16.5"
        Return peticion
    End Function

    Private Shared Function LeerRespuesta(peticion As HttpWebRequest) As String
        Try
            Using respuesta As HttpWebResponse = peticion.GetResponse()
                Using lector As New StreamReader(respuesta.GetResponseStream())
                    Return lector.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException
            ' WebRequest arroja una excepción para los códigos de error, y el
            ' cuerpo, donde viene el motivo, se busca en la respuesta
            Dim motivo As String = ""
            ' Response is Nothing on timeouts and connection failures, so only the generic message
            ' remains.
            If ex.Response IsNot Nothing Then
                Using lector As New StreamReader(ex.Response.GetResponseStream())
                    motivo = ValorJson(lector.ReadToEnd(), "error")
                End Using
            End If
            ' The server's own "error" text takes priority over the 401 message and the generic
            ' one.
            If motivo <> "" Then Throw New InvalidOperationException(motivo, ex)
            If TypeOf ex.Response Is HttpWebResponse AndAlso
                    DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Unauthorized Then
                Throw New InvalidOperationException(
                    "El servicio de fotos no aceptó tu usuario y contraseña.", ex)
            End If
            Throw New InvalidOperationException(
                "No se pudo hablar con el servicio de fotos de la caja del rack " &
                $"({EtiquetaInventario.Servidor}). ¿Está encendida? " & ex.Message, ex)
        End Try
    End Function

    Private Shared Function ValorJson(json As String, clave As String) As String
        If String.IsNullOrEmpty(json) Then Return ""

        ' The key is matched with its quotes, at its first occurrence anywhere in the text.
        Dim aguja As String = """" & clave & """"
        Dim lugar As Integer = json.IndexOf(aguja, StringComparison.Ordinal)
        If lugar < 0 Then Return ""

        ' Después le siguen: (dos puntos), comilla, valor, comilla
        lugar = json.IndexOf(":"c, lugar + aguja.Length)
        If lugar < 0 Then Return ""
        Dim inicio = json.IndexOf(""""c, lugar + 1)
        If inicio < 0 Then Return ""
        ' Only string values are read: the value ends at the next quote, so an escaped quote cuts
        ' it short.
        Dim fin = json.IndexOf(""""c, inicio + 1)
        If fin < 0 Then Return ""

        Return json.Substring(inicio + 1, fin - inicio - 1)
    End Function

End Class
