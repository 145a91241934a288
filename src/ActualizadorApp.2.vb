' Checks a server for a newer published version of the Windows app and, if the user agrees,
' downloads and runs its installer. BuscarADemanda fetches the manifest on a worker thread through
' ConsultarUltimaPublicada and LeerManifiesto. It then filters the result with EsMasNueva and
' EsInstalador and hands it to Ofrecer, which builds the offer dialog. The dialog's button starts
' InstalarLaNueva, which downloads, compares the SHA-256 of the file with the manifest's value,
' launches the installer and exits the application. The worker-thread steps never touch controls;
' progress and results come back to the UI thread through Progress and Await.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization

Public Module ActualizadorApp

    ' Actualizador de la app de Windows. El servidor expone:
    '   · GET /api/actualizacion/Wisp           → JSON con la última versión publicada
    '         (version, titulo, notas, url, tamano_bytes, sha256, publicada_en)
    '         (404 si no hay ninguna publicada todavía)
    '   · GET /Descargas/<archivo>.exe          → el instalador publicado

    ''' <summary>Nombre de producto que el servidor usa como clave.</summary>
    Public Const Producto As String = "Wisp"

    ''' <summary>De dónde se jala el manifiesto.</summary>
    Private Const UrlDelManifiesto As String = "https://actualizaciones.example/api/actualizacion/"

    ''' <summary>Aquí viven los instaladores para descargar.</summary>
    Private Const UrlDeDescargas As String = "https://actualizaciones.example/Descargas"

    ''' <summary>
    ''' Used as both the connect timeout and the read/write timeout of the manifest request, so a
    ''' silent server blocks the worker thread for about 8 seconds at most per phase.
    ''' </summary>
    Private Const MilisegundosDeEspera As Integer = 8000

    ''' <summary>
    ''' Busca a demanda si hay una versión más nueva publicada.
    ''' <paramref name="duenio"/> sirve para centrar los mensajes.
    ''' </summary>
    Public Async Sub BuscarADemanda(ByVal duenio As Form)
        Dim cursorAnterior As Cursor = Nothing
        ' Without an owner there are no messages to centre, so nothing is checked, and the cursor
        ' is never changed.
        If duenio Is Nothing Then Return
        cursorAnterior = duenio.Cursor
        duenio.Cursor = Cursors.WaitCursor

        Try
            Const versionLocal As String = "16.5"

            Dim consultada As VersionPublicada = Nothing
            Dim problema As String = ""
            ' The lambda catches its own exceptions and keeps only the message, so the Await never
            ' throws and a network failure becomes an informational message.
            Await Task.Run(Sub()
                               Try
                                   consultada = ConsultarUltimaPublicada()
                               Catch ex As Exception
                                   problema = ex.Message
                               End Try
                           End Sub)

            ' The owner form may have been closed during the request, and showing a MessageBox
            ' over a disposed form would fail.
            If duenio.IsDisposed Then Return

            ' The checks run in a fixed order: query error, nothing published, not newer, not
            ' installable. Only a version that passes all four reaches Ofrecer.
            If problema <> "" Then
                MessageBox.Show(duenio, "No se pudo preguntar al servidor de versiones." & vbCrLf & vbCrLf &
                                problema & vbCrLf & vbCrLf &
                                "Se puede seguir trabajando: esto sólo sirve para saber si hay una versión más nueva.",
                                "Buscar actualización", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            If consultada Is Nothing Then
                MessageBox.Show(duenio, $"El servidor de versiones no tiene ningún instalador publicado de {Producto}." & vbCrLf & vbCrLf &
                                $"Aquí sigue corriendo la versión {versionLocal}.",
                                "Buscar actualización", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            If Not EsMasNueva(consultada.Version, versionLocal) Then
                MessageBox.Show(duenio, $"Ya tienes la versión más reciente de {Producto} ({versionLocal}).",
                                "Buscar actualización", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            If Not EsInstalador(consultada) Then
                MessageBox.Show(duenio, $"La versión {consultada.Version} está publicada como un archivo que no es un instalador, así que no se puede instalar sola." &
                                vbCrLf & vbCrLf & "Se puede bajar a mano desde " & UrlDeDescargas,
                                "Buscar actualización", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Ofrecer(duenio, consultada)
        Finally
            ' This is wrapped in its own Try so that restoring the cursor can never replace an
            ' exception or return already in progress.
            Try
                If Not duenio.IsDisposed Then duenio.Cursor = cursorAnterior
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Pregunta el manifiesto. Devuelve Nothing si no hay ninguna versión
    ''' publicada todavía (404) o si la respuesta no se puede leer.
    ''' </summary>
    Public Function ConsultarUltimaPublicada() As VersionPublicada
        ' Adds TLS 1.2 to the process-wide protocol set without removing the ones already enabled.
        ' Where the setting is refused, the request goes ahead with the defaults.
        Try : System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12 : Catch : End Try
        Dim solicitud = CType(System.Net.WebRequest.Create(UrlDelManifiesto & Producto), HttpWebRequest)
        solicitud.Method = "GET"
        solicitud.Timeout = MilisegundosDeEspera
        solicitud.ReadWriteTimeout = MilisegundosDeEspera
        solicitud.UserAgent = Producto & "/16.5"

        Dim cuerpo As String
        Dim respuesta As HttpWebResponse
        Try
            ' Only a 404 is turned into Nothing. Timeouts, DNS errors and other HTTP codes
            ' propagate to the caller, where BuscarADemanda reports them.
            respuesta = CType(solicitud.GetResponse(), HttpWebResponse)
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse AndAlso
                                      CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound
            Return Nothing
        End Try

        Using respuesta
            Using lector = New StreamReader(respuesta.GetResponseStream(), Encoding.UTF8)
                cuerpo = lector.ReadToEnd()
            End Using
        End Using

        ' A body that arrives but cannot be parsed also ends as Nothing, which is
        ' indistinguishable here from a 404.
        Return LeerManifiesto(cuerpo)
    End Function

    ''' <summary>
    ''' Lee el JSON del manifiesto sin distinguir mayúsculas de minúsculas en las
    ''' llaves. Si el cuerpo no trae nada legible, devuelve Nothing.
    ''' </summary>
    Public Function LeerManifiesto(ByVal json As String) As VersionPublicada
        If String.IsNullOrWhiteSpace(json) Then Return Nothing

        Dim datos As Dictionary(Of String, Object) = Nothing
        Try
            datos = TryCast(New JavaScriptSerializer().DeserializeObject(json), Dictionary(Of String, Object))
        Catch
            Return Nothing
        End Try
        If datos Is Nothing Then Return Nothing

        ' Keys are copied into a case-insensitive dictionary, so "Version" and "version" both
        ' match. If the JSON has both spellings, the one enumerated last wins.
        Dim campos As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each par In datos
            campos(par.Key) = par.Value
        Next

        Dim nueva As New VersionPublicada With {
            .Version = Texto(campos, "version"),
            .Titulo = Texto(campos, "titulo"),
            .Notas = Texto(campos, "notas"),
            .Url = Texto(campos, "url"),
            .Sha256 = Texto(campos, "sha256").Trim().ToLowerInvariant(),
            .PublicadaEn = Texto(campos, "publicada_en"),
            .TamanoBytes = Numero(campos, "tamano_bytes")
        }

        ' A version or url that is missing or blank makes the whole manifest count as absent.
        Return If(String.IsNullOrWhiteSpace(nueva.Version) OrElse
                  String.IsNullOrWhiteSpace(nueva.Url), Nothing, nueva)
    End Function

    Private Function Texto(ByVal campos As Dictionary(Of String, Object), ByVal nombre As String) As String
        Dim valor As Object = Nothing
        ' A missing key and a JSON null both give "", so callers only ever test for blank strings.
        If Not campos.TryGetValue(nombre, valor) OrElse valor Is Nothing Then Return ""
        Return Convert.ToString(valor)
    End Function

    Private Function Numero(ByVal campos As Dictionary(Of String, Object), ByVal nombre As String) As Long
        Dim valor As Object = Nothing
        If Not campos.TryGetValue(nombre, valor) OrElse valor Is Nothing Then Return 0
        Dim n As Long
        ' Only whole-number text parses. A value such as 1.5, or text that is not a number, gives
        ' 0, which EnMegas shows as unknown size.
        Return If(Long.TryParse(Convert.ToString(valor), n), n, 0)
    End Function

    ''' <summary>Compara versiones «1.2.3…» segmento por segmento; lo que sigue a los dígitos de un segmento no cuenta.</summary>
    Public Function EsMasNueva(ByVal remota As String, ByVal local As String) As Boolean
        ' An empty remote version never counts as newer, while an empty local version makes any
        ' remote version newer.
        If String.IsNullOrWhiteSpace(remota) Then Return False
        If String.IsNullOrWhiteSpace(local) Then Return True

        Dim s1 = Segmentos(remota)
        Dim s2 = Segmentos(local)
        ' Missing segments count as 0, so "16.5" and "16.5.0" are equal and return False. For
        ' "16.10" against "16.5", the first segments tie at 16, and then 10 > 5 returns True.
        For i = 0 To Math.Max(s1.Length, s2.Length) - 1
            Dim a = If(i < s1.Length, s1(i), 0)
            Dim b = If(i < s2.Length, s2(i), 0)
            If a > b Then Return True
            If a < b Then Return False
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each segment keeps only its leading digits: "5b" becomes 5, and "v17" becomes 0 because it
    ''' starts with a non-digit.
    ''' </summary>
    Private Function Segmentos(ByVal version As String) As Integer()
        Dim partes = version.Trim().Split("."c)
        Dim numeros(partes.Length - 1) As Integer
        For i = 0 To partes.Length - 1
            Dim digitos As New StringBuilder()
            For Each c In partes(i).Trim()
                If Not Char.IsDigit(c) Then Exit For
                digitos.Append(c)
            Next
            ' When the digit string is empty or too large for Integer, TryParse leaves 0 in that
            ' slot.
            Integer.TryParse(digitos.ToString(), numeros(i))
        Next
        Return numeros
    End Function

    ''' <summary>
    ''' Sólo un .exe publicado con una huella SHA-256 válida se puede instalar solo.
    ''' </summary>
    Public Function EsInstalador(ByVal nueva As VersionPublicada) As Boolean
        ' The hash must be exactly 64 characters of lowercase hex, the form HuellaSha256 produces
        ' and LeerManifiesto normalizes to.
        If nueva Is Nothing OrElse nueva.Sha256 Is Nothing OrElse nueva.Sha256.Length <> 64 Then Return False
        For Each c In nueva.Sha256
            If Not ((c >= "0"c AndAlso c <= "9"c) OrElse (c >= "a"c AndAlso c <= "f"c)) Then Return False
        Next

        Dim ruta As String
        Try
            ' AbsolutePath drops the query string, so ".../setup.exe?x=1" still passes. A relative
            ' or malformed Url throws and is rejected.
            ruta = New Uri(nueva.Url).AbsolutePath
        Catch
            Return False
        End Try
        Return ruta.EndsWith(".exe", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub Ofrecer(ByVal duenio As Form, ByVal nueva As VersionPublicada)
        Dim ventana = New Form With {
            .Text = "Hay una versión nueva de " & Producto,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent,
            .MaximizeBox = False, .MinimizeBox = False, .ShowInTaskbar = False,
            .ClientSize = New Size(560, 380),
            .BackColor = TemaVisual.Superficie,
            .Font = TemaVisual.FuenteBase
        }
        ' Leaves a 24-pixel margin on each side of the 560-wide client area, giving controls 512
        ' pixels of width.
        Dim ancho = ventana.ClientSize.Width - 48

        Dim titulo As New Label With {
            .Text = Producto & " " & nueva.Version,
            .Font = New Font("Segoe UI Semibold", 16.0!, FontStyle.Bold),
            .ForeColor = TemaVisual.Primario,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        titulo.SetBounds(24, 24, ancho, 34)
        ventana.Controls.Add(titulo)

        Dim subtitulo As New Label With {
            .Text = If(String.IsNullOrWhiteSpace(nueva.Titulo), "", nueva.Titulo),
            .ForeColor = TemaVisual.TextoPrincipal,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' Each control is placed from the Bottom of the one above it. Titulo spans 24–58,
        ' subtitulo 60–82, datos 84–104, notas 118–308, estado 316–336, barra 338–346 and the
        ' button 358–396.
        subtitulo.SetBounds(24, titulo.Bottom + 2, ancho, 22)
        ventana.Controls.Add(subtitulo)

        Dim datos As New Label With {
            .Text = $"Tienes la 16.5 · publicada el {nueva.PublicadaEn} · {EnMegas(nueva.TamanoBytes)}",
            .ForeColor = TemaVisual.TextoSuave,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        datos.SetBounds(24, subtitulo.Bottom + 2, ancho, 20)
        ventana.Controls.Add(datos)

        Dim notas As New TextBox With {
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = TemaVisual.Superficie,
            .ForeColor = TemaVisual.TextoPrincipal,
            .Text = If(String.IsNullOrWhiteSpace(nueva.Notas), "(sin notas)", nueva.Notas)
        }
        notas.SetBounds(24, datos.Bottom + 14, ancho, 190)
        ventana.Controls.Add(notas)

        Dim estado As New Label With {
            .ForeColor = TemaVisual.TextoSuave,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        estado.SetBounds(24, notas.Bottom + 8, ancho, 20)
        ventana.Controls.Add(estado)

        Dim barra As New ProgressBar With {.Visible = False}
        barra.SetBounds(24, estado.Bottom + 2, ancho, 8)
        ventana.Controls.Add(barra)

        Dim actualizar As New Button With {.Text = "Actualizar ahora"}
        actualizar.SetBounds(24, barra.Bottom + 12, ancho, 38)
        TemaVisual.EstilarBoton(actualizar)
        ventana.Controls.Add(actualizar)
        ' The button is disabled and the close box hidden before the download starts, so the
        ' dialog cannot be closed or the download restarted while it runs. InstalarLaNueva returns
        ' at its first Await, so this handler returns at once.
        AddHandler actualizar.Click, Sub()
                                         actualizar.Enabled = False
                                         barra.Visible = True
                                         ventana.ControlBox = False
                                         InstalarLaNueva(ventana, nueva, estado, barra, actualizar)
                                     End Sub

        ' Shrinks or grows the dialog to fit the stacked controls: 396 + 24 gives a client height
        ' of 420.
        ventana.ClientSize = New Size(ventana.ClientSize.Width, actualizar.Bottom + 24)
        Try
            ventana.ShowDialog(duenio)
        Finally
            ' While a download still runs, InstalarLaNueva keeps using the window and its controls.
            If actualizar.Enabled Then
                ' The title font was created here rather than inherited, so it is not released
                ' with the form and is disposed separately.
                Dim fuenteTitulo = titulo.Font
                ventana.Dispose()
                fuenteTitulo.Dispose()
            End If
        End Try
    End Sub

    Private Async Sub InstalarLaNueva(ByVal ventana As Form, ByVal nueva As VersionPublicada,
                                      ByVal estado As Label, ByVal barra As ProgressBar,
                                      ByVal actualizar As Button)
        Dim rutaInstalador = ""
        Try
            estado.Text = "Descargando…"
            ' Writes to the user's temp folder. FileMode.Create in Descargar overwrites any
            ' earlier file with the same name.
            rutaInstalador = Path.Combine(Path.GetTempPath(), NombreDeArchivo(nueva))
            ' Progress is created on the UI thread, so its callback runs there even though
            ' Descargar reports from a worker. The clamp keeps the bar at 100 when the downloaded
            ' size exceeds the expected total.
            Dim avance = New Progress(Of Integer)(Sub(p)
                                                      barra.Value = Math.Max(0, Math.Min(100, p))
                                                      estado.Text = $"Descargando… {barra.Value}%"
                                                  End Sub)
            Await Task.Run(Sub() Descargar(nueva.Url, rutaInstalador, nueva.TamanoBytes, avance))

            estado.Text = "Comprobando el archivo…"
            Dim huella = Await Task.Run(Function() HuellaSha256(rutaInstalador))
            If String.IsNullOrWhiteSpace(nueva.Sha256) Then _
                Throw New Exception("El servidor no mandó la huella SHA-256 del archivo, así que no se puede comprobar que llegó completo. No se ejecuta nada.")
            ' The hash is compared only after the whole file is on disk. A mismatch throws, so the
            ' file is never executed and the Catch deletes it.
            If Not String.Equals(huella, nueva.Sha256, StringComparison.OrdinalIgnoreCase) Then _
                Throw New Exception("El archivo descargado no coincide con el que publicó el servidor." & vbCrLf &
                                     "Se esperaba: " & nueva.Sha256 & vbCrLf &
                                     "Llegó:       " & huella)

            estado.Text = "Instalando…"
            ' The installer is started through the shell, and the application closes right after.
            ' The installer runs on its own and receives the switch to relaunch the app.
            Process.Start(New ProcessStartInfo(rutaInstalador, "/SILENT /NORESTART /RELANZAR=si") With {
                .UseShellExecute = True
            })
            Application.Exit()
        Catch ex As Exception
            Try
                ' Any failure, whether download, hash or launch, removes the partial or rejected
                ' file, ignoring errors from the delete itself.
                If rutaInstalador <> "" AndAlso File.Exists(rutaInstalador) Then File.Delete(rutaInstalador)
            Catch
            End Try
            ' Restores the controls that the click handler disabled so the user can retry or close
            ' the dialog.
            barra.Visible = False
            ventana.ControlBox = True
            actualizar.Enabled = True
            estado.Text = "No se pudo actualizar."
            MessageBox.Show(ventana, "No se pudo actualizar." & vbCrLf & vbCrLf &
                            ex.Message & vbCrLf & vbCrLf &
                            "Se puede seguir trabajando con la versión actual e intentarlo más tarde.",
                            "Actualización de Wisp", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the file name from the URL when it ends in .exe. Otherwise, or if the URL does not
    ''' parse, a name like Wisp-17.0-setup.exe is built from the version.
    ''' </summary>
    Private Function NombreDeArchivo(ByVal nueva As VersionPublicada) As String
        Try
            Dim desdeUrl = Path.GetFileName(New Uri(nueva.Url).LocalPath)
            If desdeUrl <> "" AndAlso desdeUrl.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then Return desdeUrl
        Catch
        End Try
        Return $"{Producto}-{nueva.Version}-setup.exe"
    End Function

    Private Sub Descargar(ByVal url As String, ByVal destino As String, ByVal tamanoEsperado As Long,
                          ByVal avance As IProgress(Of Integer))
        Try : System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12 : Catch : End Try
        Dim solicitud = CType(System.Net.WebRequest.Create(url), HttpWebRequest)
        solicitud.Method = "GET"
        ' Waits up to 60 seconds for the response and up to 5 minutes for any single read or
        ' write.
        solicitud.Timeout = 60000
        solicitud.ReadWriteTimeout = 5 * 60 * 1000
        solicitud.UserAgent = Producto & "/16.5"

        Using respuesta = CType(solicitud.GetResponse(), HttpWebResponse)
            Dim total = respuesta.ContentLength
            ' When the server sends no Content-Length (-1), the manifest's tamano_bytes is used.
            ' If neither is known, no progress is reported at all.
            If total <= 0 Then total = tamanoEsperado

            Using flujo = respuesta.GetResponseStream(),
                  archivo = New FileStream(destino, FileMode.Create, FileAccess.Write, FileShare.None)
                Dim buffer(81919) As Byte
                Dim leido As Integer
                Dim acumulado As Long = 0
                Dim ultimoPorcentaje = -1
                Do
                    leido = flujo.Read(buffer, 0, buffer.Length)
                    If leido <= 0 Then Exit Do
                    archivo.Write(buffer, 0, leido)
                    acumulado += leido
                    If total > 0 AndAlso avance IsNot Nothing Then
                        ' Integer division gives whole percentages. With total 20,000,000, after
                        ' one 81,920-byte block the result is 0, and after three blocks (245,760)
                        ' it is 1. Reporting only changes limits updates to about 101 calls.
                        Dim porcentaje = CInt(acumulado * 100 \ total)
                        If porcentaje <> ultimoPorcentaje Then
                            ultimoPorcentaje = porcentaje
                            avance.Report(porcentaje)
                        End If
                    End If
                Loop
            End Using
        End Using
    End Sub

    Private Function HuellaSha256(ByVal ruta As String) As String
        Using sha = SHA256.Create(), flujo As New FileStream(ruta, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' ComputeHash reads the stream to its end, so the whole file is hashed without loading
            ' it into memory at once.
            Dim bytes = sha.ComputeHash(flujo)
            Dim texto As New StringBuilder(bytes.Length * 2)
            For Each b In bytes
                ' Two lowercase hex digits per byte give the 64-character form that is compared
                ' with the manifest's hash.
                texto.Append(b.ToString("x2"))
            Next
            Return texto.ToString()
        End Using
    End Function

    Private Function EnMegas(ByVal bytes As Long) As String
        If bytes <= 0 Then Return "tamaño desconocido"
        ' Divides by 1024², so 5,242,880 bytes shows as 5.0 MB. The decimal separator follows the
        ' current culture.
        Return (bytes / 1024 ^ 2).ToString("0.0") & " MB"
    End Function

    ''' <summary>
    ''' Plain holder for one manifest. LeerManifiesto fills every string with a non-null value,
    ''' defaulting to "".
    ''' </summary>
    Public Class VersionPublicada
        Public Property Version As String
        Public Property Titulo As String
        Public Property Notas As String
        Public Property Url As String
        Public Property TamanoBytes As Long
        Public Property Sha256 As String
        Public Property PublicadaEn As String
    End Class

End Module
