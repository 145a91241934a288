Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Actualización de la app contra el portal de descargas.
'''
''' Cómo funciona:
'''   * En segundo plano lee de configuracion_sistema la versión publicada y la obligatoria, y
'''     sólo sigue si la publicada es más nueva que la de esta computadora.
'''   * Si no es obligatoria, la ofrece una vez por sesión y sólo se baja cuando el usuario
'''     acepta.
'''   * Si es obligatoria, se instala en cuanto no haya otras pantallas abiertas encima.
'''   * El manifiesto del portal trae la url del instalador, las notas y la huella SHA-256.
'''     Si el servidor no manda huella, o no coincide, NO se instala nada.
''' </summary>
Public Module ActualizadorApp

    ''' <summary>
    ''' Producto selects which manifest is fetched and also appears in the user agent and the
    ''' fallback file name.
    ''' </summary>
    Public Const Producto As String = "Wisp"

    ''' <summary>
    ''' Endpoint del manifiesto. Devuelve el instalador más reciente de este producto como
    ''' JSON (version, titulo, notas, url, sha256, tamano_bytes, publicada_en), o 404 si no hay
    ''' ninguno publicado.
    ''' </summary>
    Private Const UrlDelManifiesto As String = "https://portal.example/api/actualizacion/"
    Private Const UrlDeDescargas As String = "https://portal.example/Descargas"

    Private Const MilisegundosDeEspera As Integer = 8000

    ' ── Revisión de versión contra la base ──
    ' La clave de configuracion_sistema donde queda la última versión publicada.
    Public Const CveVersionPublicada As String = "version_publicada"
    ' La clave de la versión obligatoria: la mínima aceptable.
    Public Const CveVersionObligatoria As String = "version_obligatoria_desde"

    ''' <summary>Una versión publicada, tal como la pone el manifiesto del portal.</summary>
    Public Class VersionPublicada
        Public Property Version As String
        Public Property Titulo As String
        Public Property Notas As String
        Public Property Url As String
        Public Property TamanoBytes As Long
        Public Property Sha256 As String
        Public Property PublicadaEn As String
    End Class

    ' No se empalman dos revisiones.
    Private revisando As Boolean
    ' No volver a ofrecer, en esta misma sesión, la versión que ya se ofreció.
    Private ofrecidaEnSesion As String = ""

    ' Versión obligatoria de la que ya se avisó que se espera a que se cierren las pantallas.
    Private avisoDeEsperaDado As String = ""

    ' Versión obligatoria de la que ya se avisó que no se pudo actualizar.
    Private avisoDeFallaDado As String = ""

    ' Cuentan los cuadros modales visibles que tiene encima y las hijas MDI visibles, salvo el
    ' monitoreo de red, que siempre está abierto.
    Private Function HayPantallasAbiertas(duenio As Form) As Boolean
        ' Only visible modal dialogs owned by the form and visible MDI children count.
        ' MonitoreoRed children are ignored, so they never hold back a mandatory install.
        Return duenio.OwnedForms.Any(Function(f) f.Visible AndAlso f.Modal) OrElse
               duenio.MdiChildren.Any(Function(f) f.Visible AndAlso Not TypeOf f Is MonitoreoRed)
    End Function

#Region "Preguntar qué versión nos toca en sí"

    ''' <summary>
    ''' Le pide al servidor el instalador más nuevo que haya publicado. Devuelve Nothing si
    ''' todavía no se ha publicado ninguno.
    ''' Trabaja de forma síncrona, así que se llama desde un hilo de segundo plano.
    ''' </summary>
    Public Function ConsultarUltimaPublicada() As VersionPublicada
        ' The OR adds TLS 1.2 while keeping protocols already enabled. The setting is
        ' process-wide, and a failure to set it is ignored so the check still runs.
        Try
            ' TLS 1.2: el portal lo exige.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        Catch
        End Try

        ' The product name is appended with no separator, so the base URL must end in a slash.
        ' La tabla configuracion (clave url_actualizacion) puede apuntar el manifiesto a otro servidor.
        Dim base As String = UrlDelManifiesto
        Try
            Using cn = Datos.AbrirConexion()
                base = ConfiguracionSistema.Leer(cn, "url_actualizacion", UrlDelManifiesto)
            End Using
        Catch
        End Try
        Dim solicitud As HttpWebRequest = CType(WebRequest.Create(base & Producto), HttpWebRequest)
        solicitud.Method = "GET"
        ' The 8 s limit applies to getting the response and to each read. This runs on a pool
        ' thread, so blocking is acceptable.
        solicitud.Timeout = MilisegundosDeEspera
        solicitud.ReadWriteTimeout = MilisegundosDeEspera
        solicitud.UserAgent = Producto & "/16.8"

        Dim cuerpo As String
        Dim respuesta As HttpWebResponse
        Try
            ' Only a 404 becomes Nothing. Timeouts, other status codes and connection errors
            ' propagate, and both callers turn them into a failure message.
            respuesta = CType(solicitud.GetResponse(), HttpWebResponse)
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse AndAlso DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound
            ' 404 es el caso normal de "todavía no hay nada publicado": no es un error.
            Return Nothing
        End Try

        Using respuesta
            Using lector As New IO.StreamReader(respuesta.GetResponseStream(), Encoding.UTF8)
                cuerpo = lector.ReadToEnd()
            End Using
        End Using

        Return LeerManifiesto(cuerpo)
    End Function

    ''' <summary>
    ''' Lee el JSON que devuelve el manifiesto del portal. Sólo reconoce los campos que necesita,
    ''' así que da igual si el servicio suma otros. Los nombres se comparan sin distinguir
    ''' mayúsculas de minúsculas.
    ''' </summary>
    Public Function LeerManifiesto(json As String) As VersionPublicada
        If String.IsNullOrWhiteSpace(json) Then Return Nothing

        Dim crudo As Dictionary(Of String, Object) = Nothing
        Try
            ' A JSON array or scalar fails the TryCast and malformed JSON throws. Both are treated
            ' like nothing published.
            crudo = TryCast(New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(json), Dictionary(Of String, Object))
        Catch
            Return Nothing
        End Try
        If crudo Is Nothing Then Return Nothing

        ' Mapeamos el diccionario crudo a uno tolerante a mayúsculas y minúsculas.
        Dim campos As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' If two keys differ only in case, the later one wins.
        For Each par In crudo
            campos(par.Key) = par.Value
        Next

        Dim v As New VersionPublicada With {
            .Version = Texto(campos, "version"),
            .Titulo = Texto(campos, "titulo"),
            .Notas = Texto(campos, "notas"),
            .Url = Texto(campos, "url"),
            .Sha256 = Texto(campos, "sha256").Trim().ToLowerInvariant(),
            .PublicadaEn = Texto(campos, "publicada_en"),
            .TamanoBytes = Numero(campos, "tamano_bytes")
        }

        ' Sin versión o sin descarga no hay nada que ofrecer: se trata como si no estuviera publicado.
        If String.IsNullOrWhiteSpace(v.Version) OrElse String.IsNullOrWhiteSpace(v.Url) Then
            Return Nothing
        End If
        Return v
    End Function

    Private Function Texto(campos As Dictionary(Of String, Object), nombre As String) As String
        Dim valor As Object = Nothing
        ' A missing key and a JSON null both give "".
        If Not campos.TryGetValue(nombre, valor) OrElse valor Is Nothing Then Return ""
        Return Convert.ToString(valor)
    End Function

    Private Function Numero(campos As Dictionary(Of String, Object), nombre As String) As Long
        Dim valor As Object = Nothing
        If Not campos.TryGetValue(nombre, valor) OrElse valor Is Nothing Then Return 0
        Dim n As Long = 0
        ' A fractional or non-numeric size gives 0. EnMegas then shows "unknown size", and
        ' Descargar has no fallback total.
        Long.TryParse(Convert.ToString(valor), n)
        Return n
    End Function

    ''' <summary>Comparación numérica por segmentos. Un segmento no numérico cuenta como cero.
    ''' "16.3" contra "16.12" la haría mal si se compararan por texto.</summary>
    Public Function EsMasNueva(remota As String, local As String) As Boolean
        ' A blank remote version is never newer, and a blank local version makes any non-blank
        ' remote newer.
        If String.IsNullOrWhiteSpace(remota) Then Return False
        If String.IsNullOrWhiteSpace(local) Then Return True

        Dim r = Segmentos(remota)
        Dim l = Segmentos(local)
        Dim n = Math.Max(r.Length, l.Length)
        ' Missing trailing segments count as 0, so "16.8" equals "16.8.0". For "16.12" against
        ' "16.3", 16 ties and 12 > 3 gives True.
        For i As Integer = 0 To n - 1
            Dim a = If(i < r.Length, r(i), 0)
            Dim b = If(i < l.Length, l(i), 0)
            If a > b Then Return True
            If a < b Then Return False
        Next
        Return False
    End Function

    Private Function Segmentos(version As String) As Integer()
        ' Each segment keeps only its leading digits, so "8b" counts as 8 and "rc1" or an empty
        ' segment counts as 0.
        Dim trozos = version.Trim().Split("."c)
        Dim nums(trozos.Length - 1) As Integer
        For i As Integer = 0 To trozos.Length - 1
            Dim digitos As New Text.StringBuilder()
            For Each c As Char In trozos(i).Trim()
                If Not Char.IsDigit(c) Then Exit For
                digitos.Append(c)
            Next
            ' TryParse leaves 0 on failure, so a digit run too large for Integer also counts as
            ' zero.
            Integer.TryParse(digitos.ToString(), nums(i))
        Next
        Return nums
    End Function

    ''' <summary>Sólo se acepta como instalador algo con huella SHA-256 válida y cuya URL
    ''' termine en .exe; si no, no arrancamos nada.</summary>
    Public Function EsInstalador(nueva As VersionPublicada) As Boolean
        If nueva Is Nothing Then Return False
        ' Sin huella no hay con qué comprobar que llegó completo.
        If nueva.Sha256 Is Nothing OrElse nueva.Sha256.Length <> 64 Then Return False
        For Each c As Char In nueva.Sha256
            Dim hex As Boolean = (c >= "0"c AndAlso c <= "9"c) OrElse (c >= "a"c AndAlso c <= "f"c)
            If Not hex Then Return False
        Next
        Try
            ' A relative or malformed URL throws and is rejected. AbsolutePath excludes the query,
            ' so ".../setup.exe?t=1" passes and "...?f=a.exe" does not.
            Dim ruta = New Uri(nueva.Url).AbsolutePath
            Return ruta.EndsWith(".exe", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Preguntarle a la base, solito"

    ''' <summary>Revisa en segundo plano la versión publicada y la obligatoria en
    ''' configuracion_sistema. Si hay una más nueva que esta computadora y no es obligatoria, la
    ''' ofrece una vez por sesión; si es obligatoria, la instala en cuanto no haya pantallas
    ''' abiertas encima (o al entrar).</summary>
    Public Async Sub RevisarContraLaBase(ByVal duenio As Form, ByVal alEntrar As Boolean)
        ' revisando is a plain flag, so a call made while another check is running just returns
        ' and is not queued. Called from the UI thread, the code after each Await resumes there,
        ' so the flag is only touched from that thread.
        If duenio Is Nothing OrElse duenio.IsDisposed OrElse revisando Then Exit Sub
        If variables.SoloConsulta Then Exit Sub
        revisando = True

        ' The outer Try swallows every exception, because an exception escaping an Async Sub is
        ' raised on the UI context and can end the app. Finally always clears revisando, including
        ' on every early Exit Sub after it.
        Try
            Dim remota As String = ""
            Dim obligatoria As String = ""

            ' Any database failure leaves both versions blank. A blank published version is never
            ' newer, so the check ends silently and runs again on the next call.
            Await Task.Run(Sub()
                               Try
                                   Using cn As MySql.Data.MySqlClient.MySqlConnection = Datos.AbrirConexion()
                                       remota = ConfiguracionSistema.Leer(cn, CveVersionPublicada, "")
                                       obligatoria = ConfiguracionSistema.Leer(cn, CveVersionObligatoria, "")
                                   End Using
                               Catch
                                   ' Sin red o sin la tabla no hay nada que hacer; se vuelve a revisar después.
                               End Try
                           End Sub)

            ' The owner may have been closed during the Await, so this is checked before any
            ' dialog uses it.
            If duenio.IsDisposed OrElse Not EsMasNueva(remota, "16.8") Then Exit Sub

            ' The update is mandatory only when the minimum version itself is newer than this
            ' machine. A newer published version with a lower or blank minimum is optional.
            If Not EsMasNueva(obligatoria, "16.8") Then
                ' Una actualización normal: se ofrece una vez por sesión y el usuario decide.
                If ofrecidaEnSesion = remota Then Exit Sub
                ofrecidaEnSesion = remota
                If MessageBox.Show(duenio, "Ya se publicó la versión " & remota & " de " & Producto & " y esta computadora tiene la 16.8." & vbCrLf & vbCrLf & "¿Actualizar ahora?",
                                   "Hay una versión nueva", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                    BuscarADemanda(duenio)
                End If
                Exit Sub
            End If

            ' alEntrar skips the open-screens check, so at login a mandatory update installs right
            ' away.
            If Not alEntrar AndAlso HayPantallasAbiertas(duenio) Then
                ' Obligatoria, pero hay pantallas abiertas: se avisa una vez y se deja trabajar.
                If avisoDeEsperaDado <> remota Then
                    avisoDeEsperaDado = remota
                    MessageBox.Show(duenio, "Hay una actualización OBLIGATORIA (" & remota & "). Se instala sola en cuanto cierres las pantallas abiertas;" & vbCrLf & "termina lo que estás capturando.",
                                    "Actualización obligatoria", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Exit Sub
            End If

            Dim nueva As VersionPublicada = Nothing
            Dim fallo = ""
            Await Task.Run(Sub()
                               Try
                                   nueva = ConsultarUltimaPublicada()
                               Catch ex As Exception
                                   fallo = ex.Message
                               End Try
                           End Sub)

            If duenio.IsDisposed Then Exit Sub

            ' The database and the portal can disagree. The database may announce a newer version
            ' that the portal does not serve yet, and that case is reported as a failure, not as
            ' "up to date".
            If fallo = "" AndAlso (nueva Is Nothing OrElse Not EsMasNueva(nueva.Version, "16.8")) Then
                fallo = "El portal todavía no tiene una versión más nueva que la 16.8."
            ElseIf fallo = "" AndAlso Not EsInstalador(nueva) Then
                fallo = "Lo publicado no es un instalador que se pueda correr solo."
            End If

            If fallo = "" Then
                Ofrecer(duenio, nueva, True)
            ElseIf avisoDeFallaDado <> remota Then
                ' Se avisa una sola vez por versión, no cada que se vuelva a intentar.
                avisoDeFallaDado = remota
                MessageBox.Show(duenio, "La versión " & remota & " es obligatoria y esta computadora tiene la 16.8, pero no se pudo actualizar:" & vbCrLf & vbCrLf & fallo & vbCrLf & vbCrLf &
                                "Puedes seguir trabajando; se vuelve a intentar sola.",
                                "Actualización obligatoria", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch
        Finally
            revisando = False
        End Try
    End Sub

    ''' <summary>Baja el instalador, comprueba su huella y lo corre en silencio; la app se
    ''' cierra para que el instalador la reemplace.</summary>
    Private Async Sub InstalarLaNueva(ventana As Form, nueva As VersionPublicada, estado As Label, barra As ProgressBar, actualizar As Button)
        Dim archivo = ""
        Try
            estado.Text = "Descargando…"
            ' The file goes to the temp folder, and FileMode.Create in Descargar overwrites an
            ' earlier download with the same name.
            archivo = IO.Path.Combine(IO.Path.GetTempPath(), NombreDeArchivo(nueva))
            ' Progress is created here on the UI thread, so its callback can touch the label and
            ' bar. The value is clamped because the total may come from the manifest size and be
            ' smaller than the bytes actually received.
            Dim avance As New Progress(Of Integer)(Sub(p)
                                                       barra.Value = Math.Max(0, Math.Min(100, p))
                                                       estado.Text = "Descargando… " & barra.Value & "%"
                                                   End Sub)
            Await Task.Run(Sub() Descargar(nueva.Url, archivo, nueva.TamanoBytes, avance))

            estado.Text = "Comprobando el archivo…"
            ' Hashing runs on a pool thread so the dialog keeps repainting.
            Dim huella = Await Task.Run(Function() HuellaSha256(archivo))
            If String.IsNullOrWhiteSpace(nueva.Sha256) Then
                Throw New Exception("El servidor no mandó la huella SHA-256 del archivo, así que no se puede comprobar que llegó completo. No se ejecuta nada.")
            End If
            If Not String.Equals(huella, nueva.Sha256, StringComparison.OrdinalIgnoreCase) Then
                Throw New Exception("El archivo descargado no coincide con el que publicó el servidor." & vbCrLf &
                                    "Se esperaba: " & nueva.Sha256 & vbCrLf & "Llegó:       " & huella)
            End If

            estado.Text = "Instalando…"
            ' ShellExecute lets an installer that needs elevation start. The app exits right away
            ' so its files can be replaced.
            Process.Start(New ProcessStartInfo(archivo, "/SILENT /NORESTART /RELANZAR=si") With {.UseShellExecute = True})
            ' Se cierra la app para que el instalador pueda reemplazarla.
            Application.Exit()

        Catch ex As Exception
            Try
                ' Removes a partial or mismatched download. Errors here are ignored so the failure
                ' message is still shown.
                If archivo <> "" AndAlso IO.File.Exists(archivo) Then IO.File.Delete(archivo)
            Catch
            End Try
            ' Gives the controls back so the user can retry or close the dialog.
            barra.Visible = False
            ventana.ControlBox = True
            actualizar.Enabled = True
            estado.Text = "No se pudo actualizar."
            MessageBox.Show(ventana, "No se pudo actualizar." & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf &
                            "Se puede seguir trabajando con la versión actual e intentarlo más tarde.",
                            "Actualización de Wisp", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

#Region "Buscar actualización (a demanda)"

    ''' <summary>Búsqueda manual de actualización. Si el portal tiene un instalador más nuevo que
    ''' esta computadora, se ofrece y el usuario decide; si no, se le dice por qué. Mientras
    ''' consulta, la ventana muestra el cursor de espera.</summary>
    Public Async Sub BuscarADemanda(duenio As Form)
        If duenio Is Nothing Then Exit Sub
        ' The previous cursor is restored in Finally, even on the early exits.
        Dim anterior As Cursor = duenio.Cursor
        duenio.Cursor = Cursors.WaitCursor
        Try
            Dim encontrada As VersionPublicada = Nothing
            Dim falla = ""
            Await Task.Run(Sub()
                               Try
                                   encontrada = ConsultarUltimaPublicada()
                               Catch ex As Exception
                                   falla = ex.Message
                               End Try
                           End Sub)
            If duenio.IsDisposed Then Exit Sub

            If falla <> "" Then
                MessageBox.Show(duenio, "No se pudo preguntar al servidor de versiones." & vbCrLf & vbCrLf & falla & vbCrLf & vbCrLf &
                                "Se puede seguir trabajando: esto sólo sirve para saber si hay una versión más nueva.",
                                "Buscar actualización", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If encontrada Is Nothing Then
                MessageBox.Show(duenio, "El servidor de versiones no tiene ningún instalador publicado de " & Producto & "." & vbCrLf & vbCrLf &
                                "Aquí sigue corriendo la versión 16.8.",
                                "Buscar actualización", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If Not EsMasNueva(encontrada.Version, "16.8") Then
                MessageBox.Show(duenio, "Ya tienes la versión más reciente de " & Producto & " (16.8).",
                                "Buscar actualización", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If Not EsInstalador(encontrada) Then
                MessageBox.Show(duenio, "La versión " & encontrada.Version & " está publicada como un archivo que no es un instalador, así que no se puede instalar sola." & vbCrLf & vbCrLf &
                                "Se puede bajar a mano desde " & UrlDeDescargas,
                                "Buscar actualización", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Se muestran las notas y se le pregunta al usuario si quiere instalarla.
            Ofrecer(duenio, encontrada, False)

        Finally
            ' Siempre se regresa el cursor como estaba.
            Try
                If Not duenio.IsDisposed Then duenio.Cursor = anterior
            Catch
            End Try
        End Try
    End Sub

#End Region

#Region "Ofrecer la actualización encontrada"

    ''' <summary>Cuadro "hay versión más nueva" con las notas del instalador. Si es obligatoria,
    ''' no se puede cerrar y la instalación arranca sola al mostrarse.</summary>
    Private Sub Ofrecer(duenio As Form, nueva As VersionPublicada, Optional obligatoria As Boolean = False)
        Dim ventana As New Form With {
            .Text = If(obligatoria, "Actualización obligatoria de ", "Hay una versión nueva de ") & Producto,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .ShowInTaskbar = False,
            .ClientSize = New Size(560, 380),
            .BackColor = TemaVisual.Superficie,
            .Font = TemaVisual.FuenteBase
        }

        ' Leaves a 24 px margin on each side.
        Dim ancho = ventana.ClientSize.Width - 48

        Dim titulo As New Label With {
            .Text = "Wisp " & nueva.Version,
            .Font = New Font("Segoe UI Semibold", 16, FontStyle.Bold),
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
        subtitulo.SetBounds(24, titulo.Bottom + 2, ancho, 22)
        ventana.Controls.Add(subtitulo)

        Dim versiones As New Label With {
            .Text = "Tienes la 16.8" &
                    " · publicada el " & nueva.PublicadaEn &
                    " · " & EnMegas(nueva.TamanoBytes),
            .ForeColor = TemaVisual.TextoSuave,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        versiones.SetBounds(24, subtitulo.Bottom + 2, ancho, 20)
        ventana.Controls.Add(versiones)

        Dim notas As New TextBox With {
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = TemaVisual.Superficie,
            .ForeColor = TemaVisual.TextoPrincipal,
            .Text = If(String.IsNullOrWhiteSpace(nueva.Notas), "(sin notas)", nueva.Notas)
        }
        notas.SetBounds(24, versiones.Bottom + 14, ancho, 190)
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

        ' Mientras se instala, se bloquea el botón y se oculta el de cerrar.
        AddHandler actualizar.Click, Sub()
                                         actualizar.Enabled = False
                                         barra.Visible = True
                                         ventana.ControlBox = False
                                         InstalarLaNueva(ventana, nueva, estado, barra, actualizar)
                                     End Sub

        ' The window height is fitted to the last control plus a 24 px margin.
        ventana.ClientSize = New Size(ventana.ClientSize.Width, actualizar.Bottom + 24)

        ' For a mandatory update the close box is hidden and Shown clicks the button, so the
        ' download starts as soon as the dialog appears and cannot be cancelled. After a failure,
        ' InstalarLaNueva gives the close box back.
        If obligatoria Then
            ventana.ControlBox = False
            AddHandler ventana.Shown, Sub() actualizar.PerformClick()
        End If

        Dim fuenteTitulo = titulo.Font
        ventana.ShowDialog(duenio)
        ' While a download still runs, InstalarLaNueva keeps using the window and its controls.
        If actualizar.Enabled Then
            ventana.Dispose()
            fuenteTitulo.Dispose()
        End If
    End Sub

#End Region

#Region "Descarga"

    ''' <summary>Toma el nombre de archivo del instalador directo de la URL. Si no pudiera
    ''' sacarlo, se arma uno genérico ligado a la versión.</summary>
    Private Function NombreDeArchivo(nueva As VersionPublicada) As String
        Try
            ' LocalPath unescapes, so "%20" becomes a space. A name not ending in .exe falls back
            ' to Producto-version-setup.exe.
            Dim nombre = IO.Path.GetFileName(New Uri(nueva.Url).LocalPath)
            If nombre <> "" AndAlso nombre.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then Return nombre
        Catch
        End Try
        Return Producto & "-" & nueva.Version & "-setup.exe"
    End Function

    ''' <summary>Baja el instalador reportando el avance en porcentaje.</summary>
    Private Sub Descargar(url As String, destino As String, tamanoEsperado As Long, avance As IProgress(Of Integer))
        Try
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        Catch
        End Try

        Dim solicitud As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        solicitud.Method = "GET"
        ' Longer limits than the manifest query: 60 s for the response and 300 s for each read,
        ' because the body is large.
        solicitud.Timeout = 60000
        solicitud.ReadWriteTimeout = 300000
        solicitud.UserAgent = Producto & "/16.8"

        Using respuesta As HttpWebResponse = CType(solicitud.GetResponse(), HttpWebResponse)
            ' ContentLength is -1 when the server does not send a length. In that case the
            ' manifest size is used, and if that is also 0, no progress is reported at all.
            Dim total = respuesta.ContentLength
            If total <= 0 Then total = tamanoEsperado

            Using entrada As IO.Stream = respuesta.GetResponseStream()
                Using salida As New IO.FileStream(destino, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                    ' The buffer is 81,920 bytes, which stays below the 85,000-byte large-object
                    ' heap threshold.
                    Dim buffer(81919) As Byte
                    Dim leidos As Integer
                    Dim acumulado As Long = 0
                    Dim anterior As Integer = -1
                    Do
                        leidos = entrada.Read(buffer, 0, buffer.Length)
                        ' Read returning 0 marks the end of the stream. A short download is caught
                        ' by the later hash comparison, not here.
                        If leidos <= 0 Then Exit Do
                        salida.Write(buffer, 0, leidos)
                        acumulado += leidos
                        If total > 0 Then
                            If avance IsNot Nothing Then
                                ' Integer division on Long, for example 5,000,000 of 20,000,000
                                ' gives 25. Progress is reported only when the percentage changes,
                                ' which limits UI updates to about one per percent.
                                Dim porcentaje = CInt(acumulado * 100 \ total)
                                If porcentaje <> anterior Then
                                    anterior = porcentaje
                                    avance.Report(porcentaje)
                                End If
                            End If
                        End If
                    Loop
                End Using
            End Using
        End Using
    End Sub

    Private Function HuellaSha256(ruta As String) As String
        Using sha = SHA256.Create()
            Using archivo As New IO.FileStream(ruta, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Dim bytes = sha.ComputeHash(archivo)
                Dim cadena As New StringBuilder(bytes.Length * 2)
                For Each b In bytes
                    ' "x2" gives lowercase hex, the same form the manifest hash is normalized to.
                    cadena.Append(b.ToString("x2"))
                Next
                Return cadena.ToString()
            End Using
        End Using
    End Function

    Private Function EnMegas(bytes As Long) As String
        If bytes <= 0 Then Return "tamaño desconocido"
        ' 1048576 is 1024×1024, so 52,428,800 bytes shows as 50.0 MB with the current culture's
        ' decimal separator.
        Return (bytes / 1048576).ToString("0.0") & " MB"
    End Function

#End Region

End Module
