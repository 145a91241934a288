Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Llaves y bitácora de la API de Wisp.
''' El token se genera, se le muestra UNA sola vez al dueño y desde ahí solo existe
''' como huella SHA-256 en la base (api_token.token_hash).
''' </summary>
Public Module ApiTokens

    ''' <summary>Huella SHA-256 de un token; es lo que se guarda en la BD.</summary>
    Public Function HashDeToken(token As String) As String
        Return variables.CifrarSHA256(token)
    End Function

    ''' <summary>Genera una llave nueva, la guarda (solo su huella) y devuelve el token en claro.</summary>
    Public Function Generar(nombre As String) As String
        Datos.ExigirBaseDeOperacion()

        ' Nothing is treated as an empty name.
        nombre = If(nombre, "").Trim()
        If nombre = "" Then Throw New ArgumentException("Ponle un nombre a la llave para saber después a quién se la diste.")
        ' 60 matches the MaxLength of the name box on the screen.
        If nombre.Length > 60 Then nombre = nombre.Substring(0, 60)

        ' The RNG fills 32 bytes (256 bits). Each byte becomes two lowercase hex digits (10 →
        ' "0a"), giving 64 characters.
        Dim crudo(31) As Byte
        Using gen = RandomNumberGenerator.Create()
            gen.GetBytes(crudo)
        End Using
        Dim sb As New System.Text.StringBuilder(64)
        For Each b In crudo
            sb.Append(b.ToString("x2"))
        Next
        Dim token = sb.ToString()

        ' Only the hash is stored. The returned token cannot be recovered later.
        Datos.Ejecutar("INSERT INTO api_token (nombre, token_hash, creado) VALUES (@nombre, @hash, @ahora)",
                       Datos.Parametros("@nombre", nombre, "@hash", HashDeToken(token), "@ahora", DateTime.Now))

        Return token
    End Function

    ''' <summary>Revoca una llave. Revocada, no vuelve a entrar; sus filas de la bitácora
    ''' se quedan. Devuelve True si la llave estaba vigente y acaba de revocarse.</summary>
    Public Function Revocar(id As Integer) As Boolean
        Datos.ExigirBaseDeOperacion()
        ' "revocado IS NULL" keeps the first revocation time. An unknown or already revoked id
        ' updates 0 rows and returns False.
        Return Datos.Ejecutar("UPDATE api_token SET revocado = @ahora WHERE id = @id AND revocado IS NULL",
                              Datos.Parametros("@ahora", DateTime.Now, "@id", id)) > 0
    End Function

    ''' <summary>Las llaves, con su estado ya resuelto.</summary>
    Public Function Listar() As DataTable
        ' "(revocado IS NOT NULL)" is 0 for active keys, so they list first, newest id first
        ' within each group.
        Return Datos.Consultar("SELECT id AS Id, nombre AS Nombre, creado AS Creado,
                    CASE WHEN revocado IS NULL THEN 'Vigente' ELSE 'Revocado' END AS Estado,
                    revocado AS Revocado, ultima_ip AS UltimaIp, ultimo_uso AS UltimoUso
               FROM api_token
              ORDER BY (revocado IS NOT NULL), id DESC", Nothing)
    End Function

    ''' <summary>La bitácora de un rango de fechas (inclusivas de los dos extremos), enlazada con su
    ''' llave para reconocer al que tocó. El tope es para no traer toda la historia de golpe:
    ''' basta con acotar las fechas para ver detalle; <see cref="TotalBitacora"/> dice cuántas
    ''' filas hay en el rango.</summary>
    Public Function Bitacora(desde As DateTime, hasta As DateTime, Optional tope As Integer = 1000) As DataTable
        ' The end bound is midnight after "hasta", so the last day is fully included. LEFT JOIN
        ' keeps rows with no token. A cap below 1 becomes 1.
        Return Datos.Consultar("SELECT b.fecha AS Fecha, COALESCE(t.nombre, '(sin token)') AS Llave, b.endpoint AS Operacion,
                    b.cliente_id AS Cliente, CASE WHEN b.simulado = 1 THEN 'Simulacro' ELSE '' END AS Modo,
                    b.http_codigo AS Codigo, b.resultado AS Resultado, b.intento_id AS Intento
               FROM api_bitacora b
               LEFT JOIN api_token t ON t.id = b.token_id
              WHERE b.fecha >= @desde AND b.fecha < @hasta
              ORDER BY b.id DESC
              LIMIT " & Math.Max(1, tope).ToString(),
                               Datos.Parametros("@desde", desde.Date, "@hasta", hasta.Date.AddDays(1)))
    End Function

    ''' <summary>Total de filas de bitácora en el mismo rango que <see cref="Bitacora"/> (para
    ''' que la pantalla avise de que el tope recortó la vista).</summary>
    Public Function TotalBitacora(desde As DateTime, hasta As DateTime) As Integer
        ' These bounds must stay identical to Bitacora's so the total compares with its rows.
        Return Datos.EscalarEntero("SELECT COUNT(*) FROM api_bitacora WHERE fecha >= @desde AND fecha < @hasta",
                                   Datos.Parametros("@desde", desde.Date, "@hasta", hasta.Date.AddDays(1)), 0)
    End Function

End Module
