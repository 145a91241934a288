Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Sube, baja y guarda en caché las fotos de los comprobantes de pago.
'''
''' Primero se intenta mandar la foto al servicio de fotos. Si no responde, se
''' guarda una copia en una carpeta local de pendientes, y SubirPendientes se la
''' entrega cuando el servicio vuelva a responder.
''' </summary>
Public NotInheritable Class ComprobantePago
    Private Sub New()
    End Sub

    Private Shared ReadOnly CarpetaPendientes As String =
        Path.Combine("C:\sistema", "comprobantes-pendientes")

    Private Shared ReadOnly CarpetaCache As String =
        Path.Combine(Path.GetTempPath(), "wisp-comprobantes")

    Private Shared ReadOnly Property Raiz As String
        Get
            Return $"http://{ConfigLocal.ServidorActivo(False)}:{ConfigLocal.Puerto}"
        End Get
    End Property

    ''' <summary>
    ''' Filtro de archivos para los diálogos de elegir foto. HEIC se agrega
    ''' porque el celular por omisión guarda así y de ahí salen las fotos
    ''' de los comprobantes.
    ''' </summary>
    Public Const FiltroArchivos As String =
        "Imágenes|*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.heic|Todos los archivos|*.*"

    ''' <summary>
    ''' Sube la foto de una referencia de pago. Si el servicio de fotos no
    ''' responde, deja una copia del archivo en cola y devuelve False.
    ''' </summary>
    Public Shared Function Subir(referenciaId As Integer, rutaArchivo As String) As Boolean
        If referenciaId <= 0 OrElse String.IsNullOrWhiteSpace(rutaArchivo) Then Return False
        If Not File.Exists(rutaArchivo) Then Return False

        Try
            Enviar(referenciaId, rutaArchivo)
            Return True
        Catch
            Encolar(referenciaId, rutaArchivo)
            Return False
        End Try
    End Function

    Private Shared Sub Enviar(referenciaId As Integer, rutaArchivo As String)
        If String.IsNullOrWhiteSpace(Sesion.UsuarioWeb) Then
            Throw New InvalidOperationException(
                "No hay sesión con el servicio de comprobantes. " &
                "Vuelve a entrar al sistema.")
        End If

        Dim frontera = "----WispComprobante" & Guid.NewGuid().ToString("N")
        Dim cuerpo As New MemoryStream()

        EscribirCampo(cuerpo, frontera, "referencia", referenciaId.ToString())
        EscribirArchivo(cuerpo, frontera, "imagen", rutaArchivo)

        Dim cierre = Encoding.UTF8.GetBytes($"--{frontera}--" & vbCrLf)
        cuerpo.Write(cierre, 0, cierre.Length)

        Dim peticion = Preparar($"{Raiz}/api/comprobante")
        peticion.Method = "POST"
        peticion.ContentType = "multipart/form-data; boundary=" & frontera
        peticion.ContentLength = cuerpo.Length
        ' La foto puede pesar, así que se le da tiempo de sobra.
        peticion.Timeout = 120000
        peticion.ReadWriteTimeout = 120000

        Using destino = peticion.GetRequestStream()
            cuerpo.Position = 0
            cuerpo.CopyTo(destino)
        End Using

        Using respuesta = DirectCast(peticion.GetResponse(), HttpWebResponse)
            Using flujo = New StreamReader(respuesta.GetResponseStream())
                flujo.ReadToEnd()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Pone una copia local de la foto en cola. El nombre lleva la referencia
    ''' para que el reintento no tenga que adivinarla. Guid y no una marca de
    ''' tiempo: dos capturas en el mismo segundo no se pisan entre sí.
    ''' </summary>
    Private Shared Sub Encolar(referenciaId As Integer, rutaArchivo As String)
        Try
            Directory.CreateDirectory(CarpetaPendientes)
            Dim destino = Path.Combine(CarpetaPendientes,
                $"{referenciaId}-{Guid.NewGuid():N}{Path.GetExtension(rutaArchivo)}")
            File.Copy(rutaArchivo, destino, True)
        Catch
            ' Sin disco local no hay dónde dejar la copia: la captura sigue.
        End Try
    End Sub

    ''' <summary>
    ''' Vacía la cola: el servicio respondió de nuevo y le entregamos lo que dejó
    ''' guardado. Devuelve cuántas logró mandar.
    ''' </summary>
    Public Shared Function SubirPendientes() As Integer
        If Not Directory.Exists(CarpetaPendientes) Then Return 0

        Dim subidas = 0

        For Each ruta In Directory.GetFiles(CarpetaPendientes)
            Dim referenciaId As Integer
            Dim partes = Path.GetFileName(ruta).IndexOf("-"c)

            If partes <= 0 OrElse
               Not Integer.TryParse(Path.GetFileName(ruta).Substring(0, partes),
                                    referenciaId) Then Continue For

            Try
                Enviar(referenciaId, ruta)
                File.Delete(ruta)
                subidas += 1
            Catch
                ' Se queda en cola para el siguiente intento.
            End Try
        Next

        Return subidas
    End Function

    ''' <summary>Cuántas fotos andan pendientes de subir, para avisarle al encargado.</summary>
    Public Shared Function Pendientes() As Integer
        If Not Directory.Exists(CarpetaPendientes) Then Return 0
        Return Directory.GetFiles(CarpetaPendientes).Length
    End Function

    ''' <summary>
    ''' Ruta del archivo del comprobante tal como la anota <c>pago_referencia.comprobante</c>.
    ''' </summary>
    Public Shared Function ArchivoDe(conn As MySql.Data.MySqlClient.MySqlConnection,
                                     referenciaId As Integer) As String
        Return Convert.ToString(Datos.Escalar(conn,
            "SELECT COALESCE(comprobante, '') FROM pago_referencia WHERE id = @id",
            Datos.Parametros("@id", referenciaId)))
    End Function

    ''' <summary>
    ''' Entrega la foto para mostrarla. La primera vez la baja del servidor y la
    ''' guarda en la caché local para no repetir la descarga.
    ''' </summary>
    Public Shared Function Imagen(archivo As String) As Image
        If String.IsNullOrWhiteSpace(archivo) Then Return Nothing

        Try
            Dim ubicacion = Path.Combine(CarpetaCache, Path.GetFileName(archivo))

            If Not File.Exists(ubicacion) Then
                Directory.CreateDirectory(CarpetaCache)

                Dim peticion = Preparar($"{Raiz}/foto/{archivo}")
                peticion.Timeout = 30000

                Using respuesta = DirectCast(peticion.GetResponse(), HttpWebResponse),
                      recibida = respuesta.GetResponseStream()
                    ' Se baja a un archivo aparte para que una descarga cortada
                    ' no deje en caché una foto a medias.
                    Dim temporal = ubicacion & ".parcial"

                    Using almacen = File.Create(temporal)
                        recibida.CopyTo(almacen)
                    End Using

                    If File.Exists(ubicacion) Then File.Delete(ubicacion)
                    File.Move(temporal, ubicacion)
                End Using
            End If

            ' En memoria y suelto, para que el archivo del disco local no quede
            ' bloqueado mientras se está viendo.
            Dim bytes = File.ReadAllBytes(ubicacion)
            Using memoria = New MemoryStream(bytes),
                  original = Image.FromStream(memoria)
                Return New Bitmap(original)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Sub EscribirCampo(destino As Stream, frontera As String,
                                     nombre As String, valor As String)
        Dim bloque = $"--{frontera}" & vbCrLf &
            $"Content-Disposition: form-data; name=""{nombre}""" & vbCrLf & vbCrLf &
            valor & vbCrLf

        Dim du = Encoding.UTF8.GetBytes(bloque)
        destino.Write(du, 0, du.Length)
    End Sub

    Private Shared Sub EscribirArchivo(destino As Stream, frontera As String,
                                       nombre As String, ruta As String)
        Dim cabecera = $"--{frontera}" & vbCrLf &
            $"Content-Disposition: form-data; name=""{nombre}""; " &
            $"filename=""{Path.GetFileName(ruta)}""" & vbCrLf &
            "Content-Type: application/octet-stream" & vbCrLf & vbCrLf

        Dim du = Encoding.UTF8.GetBytes(cabecera)
        destino.Write(du, 0, du.Length)

        Using origen = File.OpenRead(ruta)
            origen.CopyTo(destino)
        End Using

        Dim cola = Encoding.UTF8.GetBytes(vbCrLf)
        destino.Write(cola, 0, cola.Length)
    End Sub

    Private Shared Function Preparar(url As String) As HttpWebRequest
        Dim peticion As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)

        Dim credencial =
            Convert.ToBase64String(Encoding.UTF8.GetBytes(
                $"{Sesion.UsuarioWeb}:{Sesion.ClaveWeb}"))

        peticion.Headers(HttpRequestHeader.Authorization) = $"Basic {credencial}"
        peticion.UserAgent = "Wisp/16.5"

        Return peticion
    End Function
End Class
