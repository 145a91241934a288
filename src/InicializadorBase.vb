Imports MySql.Data.MySqlClient
Imports System.IO

''' <summary>
''' Probes and creates the database before any configuration exists. Connections here name no
''' database, so they open even when the target schema is missing.
''' </summary>
Public Module InicializadorBase

    Private Const RecursoEsquema As String = "esquema-inicial.sql"

    Private Function CadenaAlServidor(servidor As String, puerto As String, usuario As String, clave As String) As String
        ' The string has no Database key, so the login works against a missing schema. The connect
        ' timeout is 10 seconds.
        Dim cadena As New MySqlConnectionStringBuilder($"Server={servidor};Port={puerto};Uid={usuario};" &
               "SslMode=None;AllowPublicKeyRetrieval=True;Connection Timeout=10;")
        cadena.Password = clave
        Return cadena.ConnectionString
    End Function

    ''' Si el nombre coincide con una base que ya existe. Si no hay conexión, deja
    ''' el mensaje del driver en fallo: sirve para distinguir "no conecta" de "no existe".
    Public Function ExisteBase(servidor As String, puerto As String, usuario As String,
                               clave As String, baseDatos As String, ByRef fallo As String) As Boolean
        fallo = ""
        Try
            Using cnn As New MySqlConnection(CadenaAlServidor(servidor, puerto, usuario, clave))
                cnn.Open()
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.SCHEMATA " &
                                              "WHERE SCHEMA_NAME = @base", cnn)
                    cmd.Parameters.AddWithValue("@base", baseDatos)
                    ' SCHEMATA holds at most one row per name, so the count is 0 or 1.
                    Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
                End Using
            End Using
        Catch ex As Exception
            ' fallo is non-empty only when the connection or the query failed. An empty fallo with
            ' False means the server answered and the schema is absent.
            fallo = ex.Message
            Return False
        End Try
    End Function

    ''' Crea la base y la llena con el esquema inicial. Devuelve "" si salió bien,
    ''' o el error.
    Public Function CrearBase(servidor As String, puerto As String, usuario As String,
                              clave As String, baseDatos As String) As String
        Dim esquema As String
        Try
            ' The schema is read first, so a missing resource is reported before the server is
            ' touched.
            esquema = LeerEsquema()
        Catch ex As Exception
            Return "No se pudo leer el esquema inicial: " & ex.Message
        End Try

        ' The name goes inside backticks in CREATE and DROP, because identifiers cannot be
        ' parameters. This check limits it to letters, digits and underscore.
        If Not EsNombreValido(baseDatos) Then
            Return $"'{baseDatos}' no es un nombre válido de base de datos. Sólo letras, números y guion bajo."
        End If

        Dim creada As Boolean = False
        Try
            Using cnn As New MySqlConnection(CadenaAlServidor(servidor, puerto, usuario, clave))
                cnn.Open()
                ' Si la base ya existía, se deja intacta: esto no pisa nada.
                Using cmd As New MySqlCommand($"CREATE DATABASE `{baseDatos}` " &
                                              "DEFAULT CHARACTER SET utf8mb3", cnn)
                    cmd.ExecuteNonQuery()
                End Using
                ' creada turns True only after CREATE succeeded, so the cleanup below drops only a
                ' database this call made.
                creada = True
                ' The script's unqualified statements run against the new database because of this
                ' switch.
                cnn.ChangeDatabase(baseDatos)
                Call New MySqlScript(cnn, esquema).Execute()
            End Using
            Return ""
        Catch ex As Exception
            ' A medio camino no se deja una base cascarón encerrada: la borramos.
            If creada Then BorrarBase(servidor, puerto, usuario, clave, baseDatos)
            Return ex.Message
        End Try
    End Function

    Private Sub BorrarBase(servidor As String, puerto As String, usuario As String,
                           clave As String, baseDatos As String)
        ' Errors are swallowed so the caller reports the original failure, not the cleanup's.
        Try
            Using cnn As New MySqlConnection(CadenaAlServidor(servidor, puerto, usuario, clave))
                cnn.Open()
                Using cmd As New MySqlCommand($"DROP DATABASE IF EXISTS `{baseDatos}`", cnn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    Private Function EsNombreValido(baseDatos As String) As Boolean
        If String.IsNullOrWhiteSpace(baseDatos) Then Return False
        For Each c As Char In baseDatos
            ' Char.IsLetterOrDigit accepts any Unicode letter or digit, not just ASCII.
            If Not Char.IsLetterOrDigit(c) AndAlso c <> "_"c Then Return False
        Next
        Return True
    End Function

    ''' Para verificar, sin una BD corriendo, el SQL que se va a ejecutar.
    Public Function LeerEsquemaEmbebido() As String
        Return LeerEsquema()
    End Function

    Private Function LeerEsquema() As String
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

        ' El nombre exacto del recurso depende de la carpeta del .vbproj, así que
        ' se busca por el nombre del archivo en vez de fijar la ruta.
        Dim nombre As String = asm.GetManifestResourceNames() _
            .FirstOrDefault(Function(x) x.EndsWith(RecursoEsquema, StringComparison.OrdinalIgnoreCase))

        If nombre Is Nothing Then
            Throw New InvalidOperationException(
                $"El ejecutable no trae {RecursoEsquema}. Debe estar en el proyecto como recurso incrustado.")
        End If

        Using flujo As Stream = asm.GetManifestResourceStream(nombre)
            Using lector As New StreamReader(flujo)
                Return lector.ReadToEnd()
            End Using
        End Using
    End Function

End Module
