Imports MySql.Data.MySqlClient
Imports System.IO
Imports Renci.SshNet
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
''' <summary>
''' Holds the program's shared state and helpers: the MySQL connection settings, the logged-in
''' user's identifiers and a set of utility functions. When the module is first used, its
''' initializer reads par.txt, decrypting it if needed, and overrides the built-in defaults. If the
''' file is missing or empty, it writes an encrypted file from those defaults instead. Connection
''' strings are rebuilt from the current fields on each call, so later changes through
''' SeleccionarBase or GuardarConfiguracionConexion affect only connections created afterwards.
''' Selecting the historic base makes every new connection use the read-only account. The remaining
''' helpers spell amounts in Spanish words, compute a charge date, create users with a SHA-256
''' password hash and describe the client machine.
''' </summary>
Module variables
    ''' <summary>
    ''' Normally a folder holding par.txt. If a file exists at exactly this path,
    ''' ObtenerRutaConfiguracionConexion uses that file itself as the configuration.
    ''' </summary>
    Private Const RutaConfiguracionConexion As String = "C:\sistema"
    Public server As String = "localhost"
    Public user As String = "root"
    Public pass As String = "CAMBIAR_CLAVE"
    ''' <summary>
    ''' Starts as the operating base. The configuration file, SeleccionarBase or
    ''' GuardarConfiguracionConexion can replace it, and its value alone decides SoloConsulta.
    ''' </summary>
    Public bd As String = BaseOperacion
    Public puerto As String = "3306"
    Public Const BaseOperacion As String = "wisp_op"
    Public Const BaseHistorica As String = "wisp"
    ' The read-only account of the historic base; par.txt may name another (user_consulta, password_consulta).
    Private UsuarioSoloLectura As String = "wisp_consulta"
    Private ClaveSoloLectura As String = "CAMBIAR_CLAVE_SOLO_LECTURA"
    ' La base operativa (pruebas) no debe levantar advertencias de solo lectura;
    ' solo la base historica (produccion real) las activa.
    Public ReadOnly Property SoloConsulta As Boolean
        Get
            ' The comparison ignores case, so "WISP" is also treated as the historic base.
            Return String.Equals(bd, BaseHistorica, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    Public ReadOnly Property DescripcionBase As String
        Get
            If Not SoloConsulta Then
                Return $"Operación ({bd})"
            End If
            Return $"HISTÓRICO ({bd}) — SOLO CONSULTA"
        End Get
    End Property
    Public idUserOnline As String = "" 'almacena el id del usuario que está usando el sistema
    Public userOnline As String = ""
    Public cerrar As Integer
    Public idcliente As String
    Public idclienten As String
    Public id_inventarios As String
    Public idquejas As String
    Public idquejasn As String
    ''' <summary>
    ''' ToString returns the description, so controls that list items through ToString show the text
    ''' rather than the type name.
    ''' </summary>
    Public Class Comunidad
        Public Property Id As Integer
        Public Property Descripcion As String
        Public Overrides Function ToString() As String
            Return Descripcion
        End Function
    End Class
    ''' <summary>
    ''' Changing the base can switch SoloConsulta, and with it the credentials of later connections.
    ''' Connections already created keep their old string.
    ''' </summary>
    Public Sub SeleccionarBase(nombreBase As String)
        bd = nombreBase
    End Sub
    'funcion que armara la cadena de conexion
    Public Function CadenaConexion() As String
        ' The password is assigned through the builder instead of being placed in the template
        ' text.
        Dim cadena As New MySqlConnectionStringBuilder($"Server={server};Port={puerto};Database={bd};Uid={UsuarioConexion()};SslMode=None;AllowPublicKeyRetrieval=True;")
        cadena.Password = ClaveConexion()
        Return cadena.ConnectionString
    End Function
    ''' <summary>
    ''' Same credentials as CadenaConexion but without a Database entry, so the connection opens
    ''' without selecting a database.
    ''' </summary>
    Public Function CadenaConexionServidor() As String
        Dim cadena As New MySqlConnectionStringBuilder($"Server={server};Port={puerto};Uid={UsuarioConexion()};SslMode=None;AllowPublicKeyRetrieval=True;")
        cadena.Password = ClaveConexion()
        Return cadena.ConnectionString
    End Function
    ''' <summary>
    ''' The historic base gets the read-only account; any other base uses the configured user.
    ''' ClaveConexion mirrors this choice, so the two stay paired.
    ''' </summary>
    Public Function UsuarioConexion() As String
        If Not SoloConsulta Then Return user
        Return UsuarioSoloLectura
    End Function
    Public Function ClaveConexion() As String
        If Not SoloConsulta Then Return pass
        Return ClaveSoloLectura
    End Function
    Public Function ObtenerConexion() As MySqlConnection
        Return New MySqlConnection(CadenaConexion())
    End Function

    ''' <summary>
    ''' Runs once, before the module's members are first used, after the field initializers. The
    ''' file values therefore replace the defaults above.
    ''' </summary>
    Sub New()
        CargarConfiguracionConexion()
    End Sub

    Private Sub CargarConfiguracionConexion()
        Try
            Dim rutaArchivo = ObtenerRutaConfiguracionConexion()

            If Not File.Exists(rutaArchivo) Then
                GuardarConfiguracionConexionPorDefecto()
                Return
            End If

            ' The content is trimmed before the emptiness and cipher checks.
            Dim contenido = File.ReadAllText(rutaArchivo).Trim()
            If String.IsNullOrWhiteSpace(contenido) Then
                GuardarConfiguracionConexionPorDefecto()
                Return
            End If

            ' Si la configuracion esta cifrada, descifrarla antes de leerla.
            If CifradoConfiguracion.EsContenidoCifrado(contenido) Then
                contenido = CifradoConfiguracion.Descifrar(contenido)
            End If

            Dim valores = LeerValoresConfiguracion(contenido)

            ' Each setting takes the first alias with a non-blank value and otherwise keeps its
            ' current value. A partial file therefore overrides only what it names.
            server = ObtenerValorConfiguracion(valores, "server", "servidor", "host", "ip", server)
            puerto = ObtenerValorConfiguracion(valores, "port", "puerto", puerto)
            user = ObtenerValorConfiguracion(valores, "user", "usuario", "uid", user)
            pass = ObtenerValorConfiguracion(valores, "password", "pass", "pwd", "clave", pass)
            bd = ObtenerValorConfiguracion(valores, "database", "base", "bd", "dbname", bd)
            UsuarioSoloLectura = ObtenerValorConfiguracion(valores, "user_consulta", "usuario_consulta", UsuarioSoloLectura)
            ClaveSoloLectura = ObtenerValorConfiguracion(valores, "password_consulta", "clave_consulta", ClaveSoloLectura)
        Catch
            server = "localhost"
            puerto = "3306"
            user = "root"
            pass = "CAMBIAR_CLAVE"
            bd = BaseOperacion
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string on success and the exception message on failure. The in-memory
    ''' settings change only after the file write succeeds. The current read-only account is
    ''' appended so that saving does not drop it from the file.
    ''' </summary>
    Public Function GuardarConfiguracionConexion(servidor As String, puertoNuevo As String, usuario As String, clave As String, baseDatos As String) As String
        Try
            Dim contenidoPlano = CifradoConfiguracion.ArmarConfiguracion(servidor, puertoNuevo, usuario, clave, baseDatos) &
                vbLf & $"user_consulta={UsuarioSoloLectura}" & vbLf & $"password_consulta={ClaveSoloLectura}"
            Dim rutaArchivo = ObtenerRutaConfiguracionConexion()
            ' Creates the folder unless a file occupies that path. CreateDirectory does nothing if
            ' the folder already exists.
            If Not File.Exists(RutaConfiguracionConexion) Then Directory.CreateDirectory(RutaConfiguracionConexion)
            File.WriteAllText(rutaArchivo, CifradoConfiguracion.Cifrar(contenidoPlano))
            server = servidor
            puerto = puertoNuevo
            user = usuario
            pass = clave
            bd = baseDatos
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    Public Function RutaConfiguracionActual() As String
        Return ObtenerRutaConfiguracionConexion()
    End Function
    Private Function LeerValoresConfiguracion(contenido As String) As Dictionary(Of String, String)
        Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' CRLF and lone CR endings are normalized to LF so files from any editor split the same
        ' way.
        Dim lineas As String() = contenido.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
        Dim valoresSimples As New List(Of String)

        For Each lineaOriginal As String In lineas
            Dim linea = lineaOriginal.Trim()
            If linea = "" OrElse linea.StartsWith("#") Then Continue For

            If linea.Contains("=") Then
                ' The line is split at the first '=' only, so "pwd=a=b" yields the value "a=b". A
                ' repeated key keeps its last value.
                Dim partes = linea.Split({"="c}, 2)
                valores(partes(0).Trim()) = partes(1).Trim()
            Else
                ' Lines without '=' add positional values separated by commas, semicolons or
                ' pipes, accumulated in order across all such lines.
                valoresSimples.AddRange(linea.Split(",;|".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Select(Function(valor) valor.Trim()))
            End If
        Next

        ' Positional values overwrite key=value entries under the same canonical key. For example,
        ' "host1;3307;admin" sets server, port and user and leaves password and database to named
        ' keys or defaults.
        If valoresSimples.Count > 0 Then valores("server") = valoresSimples(0)
        If valoresSimples.Count > 1 Then valores("port") = valoresSimples(1)
        If valoresSimples.Count > 2 Then valores("user") = valoresSimples(2)
        If valoresSimples.Count > 3 Then valores("password") = valoresSimples(3)
        If valoresSimples.Count > 4 Then valores("database") = valoresSimples(4)

        Return valores
    End Function

    Private Function ObtenerValorConfiguracion(valores As Dictionary(Of String, String), clave1 As String, clave2 As String, valorDefault As String) As String
        Return ObtenerValorConfiguracion(valores, clave1, clave2, Nothing, Nothing, valorDefault)
    End Function

    Private Function ObtenerValorConfiguracion(valores As Dictionary(Of String, String), clave1 As String, clave2 As String, clave3 As String, valorDefault As String) As String
        Return ObtenerValorConfiguracion(valores, clave1, clave2, clave3, Nothing, valorDefault)
    End Function

    Private Function ObtenerValorConfiguracion(valores As Dictionary(Of String, String), clave1 As String, clave2 As String, clave3 As String, clave4 As String, valorDefault As String) As String
        ' Nothing aliases passed by the shorter overloads fail the whitespace test and are
        ' skipped.
        For Each clave In {clave1, clave2, clave3, clave4}
            If Not String.IsNullOrWhiteSpace(clave) AndAlso valores.ContainsKey(clave) AndAlso Not String.IsNullOrWhiteSpace(valores(clave)) Then
                Return valores(clave)
            End If
        Next

        Return valorDefault
    End Function
    ''' <summary>
    ''' Errors are swallowed, so the defaults stay in memory even when the file cannot be written.
    ''' </summary>
    Private Sub GuardarConfiguracionConexionPorDefecto()
        Try
            ' Siempre se escribe la configuracion cifrada.
            Dim contenidoPlano = CifradoConfiguracion.ArmarConfiguracion(server, puerto, user, pass, bd)
            Dim rutaArchivo = ObtenerRutaConfiguracionConexion()
            If Not File.Exists(RutaConfiguracionConexion) Then Directory.CreateDirectory(RutaConfiguracionConexion)
            File.WriteAllText(rutaArchivo, CifradoConfiguracion.Cifrar(contenidoPlano))
        Catch
        End Try
    End Sub
    Private Function ObtenerRutaConfiguracionConexion() As String
        ' If the path is a folder or does not exist yet, par.txt inside it is used. Only an
        ' existing file at that exact path is returned as is.
        If Directory.Exists(RutaConfiguracionConexion) OrElse Not File.Exists(RutaConfiguracionConexion) Then
            Return Path.Combine(RutaConfiguracionConexion, "par.txt")
        End If

        Return RutaConfiguracionConexion
    End Function

    ''' <summary>
    ''' Spells a number in Spanish capitals by recursing on the quotient and the remainder. For
    ''' example, 345 gives Num2Text(300) &amp; " " &amp; Num2Text(45), which is "TRESCIENTOS
    ''' CUARENTA Y CINCO".
    ''' </summary>
    Public Function Num2Text(ByVal value As Double) As String
        Select Case value
            Case 0 : Num2Text = "CERO"
            Case 1 : Num2Text = "UN"
            Case 2 : Num2Text = "DOS"
            Case 3 : Num2Text = "TRES"
            Case 4 : Num2Text = "CUATRO"
            Case 5 : Num2Text = "CINCO"
            Case 6 : Num2Text = "SEIS"
            Case 7 : Num2Text = "SIETE"
            Case 8 : Num2Text = "OCHO"
            Case 9 : Num2Text = "NUEVE"
            Case 10 : Num2Text = "DIEZ"
            Case 11 : Num2Text = "ONCE"
            Case 12 : Num2Text = "DOCE"
            Case 13 : Num2Text = "TRECE"
            Case 14 : Num2Text = "CATORCE"
            Case 15 : Num2Text = "QUINCE"
            ' Handles 16 to 19 by prefix, so 17 becomes "DIECI" & "SIETE".
            Case Is < 20 : Num2Text = "DIECI" & Num2Text(value - 10)
            Case 20 : Num2Text = "VEINTE"
            Case Is < 30 : Num2Text = "VEINTI" & Num2Text(value - 20)
            Case 30 : Num2Text = "TREINTA"
            Case 40 : Num2Text = "CUARENTA"
            Case 50 : Num2Text = "CINCUENTA"
            Case 60 : Num2Text = "SESENTA"
            Case 70 : Num2Text = "SETENTA"
            Case 80 : Num2Text = "OCHENTA"
            Case 90 : Num2Text = "NOVENTA"
            ' Splits into tens and units, so 45 becomes "CUARENTA" & " Y " & "CINCO".
            Case Is < 100 : Num2Text = Num2Text(Int(value \ 10) * 10) & " Y " & Num2Text(value Mod 10)
            Case 100 : Num2Text = "CIEN"
            Case Is < 200 : Num2Text = "CIENTO " & Num2Text(value - 100)
            ' 300 becomes Num2Text(3) & "CIENTOS", giving "TRESCIENTOS". 500, 700 and 900 have
            ' irregular forms and are listed separately.
            Case 200, 300, 400, 600, 800 : Num2Text = Num2Text(Int(value \ 100)) & "CIENTOS"
            Case 500 : Num2Text = "QUINIENTOS"
            Case 700 : Num2Text = "SETECIENTOS"
            Case 900 : Num2Text = "NOVECIENTOS"
            Case Is < 1000 : Num2Text = Num2Text(Int(value \ 100) * 100) & " " & Num2Text(value Mod 100)
            Case 1000 : Num2Text = "MIL"
            ' From 1001 to 1999 the number reads "MIL ...", not "UN MIL", so 1500 gives "MIL
            ' QUINIENTOS".
            Case Is < 2000 : Num2Text = "MIL " & Num2Text(value Mod 1000)
            Case Is < 1000000
                Num2Text = Num2Text(Int(value \ 1000)) & " MIL"
                ' A nonzero remainder converts to True. So 2000 stays "DOS MIL", while 2500
                ' appends " QUINIENTOS".
                If value Mod 1000 Then Num2Text = Num2Text & " " & Num2Text(value Mod 1000)
            Case 1000000 : Num2Text = "UN MILLON"
            Case Is < 2000000 : Num2Text = "UN MILLON " & Num2Text(value Mod 1000000)
            Case Is < 1000000000000.0#
                ' 3,000,000 gives "TRES MILLONES " with a trailing space. The remainder is
                ' appended only when it is nonzero.
                Num2Text = Num2Text(Int(value / 1000000)) & " MILLONES "
                If (value - Int(value / 1000000) * 1000000) Then _
                  Num2Text = Num2Text & " " & Num2Text(value - Int(value / 1000000) * 1000000)
            Case 1000000000000.0# : Num2Text = "UN BILLON"
            Case Is < 2000000000000.0# : Num2Text = "UN BILLON " & Num2Text(value - Int(value / 1000000000000.0#) * 1000000000000.0#)
            Case Else : Num2Text = Num2Text(Int(value / 1000000000000.0#)) & " BILLONES"
                If (value - Int(value / 1000000000000.0#) * 1000000000000.0#) Then _
                  Num2Text = Num2Text & " " & Num2Text(value - Int(value / 1000000000000.0#) * 1000000000000.0#)
        End Select
    End Function
    ''' <summary>
    ''' Returns the 4th of the month before the given one. For month 1 of year Y, that is December 4
    ''' of year Y-1. A month outside 1 to 12 makes the Date constructor throw.
    ''' </summary>
    Public Function ObtenerFechaCargo(mes As Integer, año As Integer) As Date
        If mes = 1 Then
            ' Para Enero, restar 1 al año del servicio y dejar 4 de diciembre como fecha
            Return New Date(año - 1, 12, 4)
        Else
            ' Para otros meses, restar 1 al mes del servicio y dejar 4 como fecha
            Return New Date(año, mes - 1, 4)
        End If
    End Function
    ''' <summary>
    ''' Returns the new user's id, or 0 on blank fields, a duplicate user name or any database
    ''' error. Each outcome is reported in a message box over the active form.
    ''' </summary>
    Public Function CrearUsuarioConClavePersonalizada(nombre As String, usuario As String, contraseña As String) As Integer
        If String.IsNullOrWhiteSpace(nombre) OrElse String.IsNullOrWhiteSpace(usuario) OrElse String.IsNullOrWhiteSpace(contraseña) Then
            MessageBox.Show(Form.ActiveForm, "Todos los campos son obligatorios.")
            Return 0
        End If

        Try
            Using conn As MySqlConnection = ObtenerConexion()
                conn.Open()

                ' Verificar si el usuario ya existe
                Using cmdCheck As New MySqlCommand("SELECT COUNT(*) FROM usuarios WHERE usuario = @usuario", conn)
                    cmdCheck.Parameters.AddWithValue("@usuario", usuario)
                    ' COUNT(*) arrives as a numeric object. Convert turns it into an Integer for
                    ' the duplicate test.
                    Dim existe As Integer = Convert.ToInt32(cmdCheck.ExecuteScalar())

                    If existe > 0 Then
                        MessageBox.Show(Form.ActiveForm, "El nombre de usuario ya está registrado.")
                        Return 0
                    End If
                End Using

                ' Cifrar contraseña
                Dim hashClave As String = CifrarSHA256(contraseña)

                ' Insertar nuevo usuario
                Using cmd As New MySqlCommand("INSERT INTO usuarios (nombre, usuario, password_hash) VALUES (@nombre, @usuario, @password)", conn)
                    cmd.Parameters.AddWithValue("@nombre", nombre)
                    cmd.Parameters.AddWithValue("@usuario", usuario)
                    cmd.Parameters.AddWithValue("@password", hashClave)
                    cmd.ExecuteNonQuery()
                End Using

                ' Obtener el ID del usuario recién creado
                Dim nuevoId As Integer = 0
                ' LAST_INSERT_ID is tracked per connection, so it must run on the same connection,
                ' right after the INSERT.
                Using cmdId As New MySqlCommand("SELECT LAST_INSERT_ID()", conn)
                    nuevoId = Convert.ToInt32(cmdId.ExecuteScalar())
                End Using

                MessageBox.Show(Form.ActiveForm, "Usuario creado exitosamente.")
                Return nuevoId
            End Using
        Catch ex As Exception
            MessageBox.Show(Form.ActiveForm, "Error al crear usuario: " & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Produces 64 lowercase hex characters from the UTF-8 bytes. Any comparison with password_hash
    ''' must hash the text the same way.
    ''' </summary>
    Public Function CifrarSHA256(texto As String) As String
        Using algoritmoHash As SHA256 = SHA256.Create()
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(texto)
            Dim hash As Byte() = algoritmoHash.ComputeHash(bytes)
            Dim sb As New StringBuilder()
            For Each b In hash
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function
    Public Function ObtenerIP() As String
        Try
            Dim host = Dns.GetHostEntry(Dns.GetHostName())

            For Each address In host.AddressList
                If address.AddressFamily = AddressFamily.InterNetwork Then
                    Return address.ToString()
                End If
            Next

            Return "127.0.0.1"
        Catch ex As Exception
            Return "0.0.0.0"
        End Try
    End Function
    ''' <summary>
    ''' Builds a pipe-separated description of the operating system, architecture, machine and
    ''' Windows user. If any of these lookups throws, it returns a fixed fallback text.
    ''' </summary>
    Public Function ObtenerUserAgent() As String
        Try
            Dim sistemaOperativo As String = My.Computer.Info.OSFullName
            Dim versionWindows As String = My.Computer.Info.OSVersion
            Dim arquitectura As String = If(Environment.Is64BitOperatingSystem, "x64", "x86")
            Dim pcNombre As String = Environment.MachineName
            Dim pcUsuario As String = Environment.UserName

            Return $"SO: {sistemaOperativo} ({arquitectura}) | Versión: {versionWindows} | PC: {pcNombre} | Usuario: {pcUsuario}"
        Catch ex As Exception
            Return "Información de dispositivo no disponible"
        End Try
    End Function
End Module
