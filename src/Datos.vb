' Wraps MySQL access in module helpers that open a connection, bind a name/value dictionary to a
' command and run it as a table fill, a non-query or a scalar. Each operation has an overload that
' opens and closes its own connection, plus overloads that reuse a caller's open connection and,
' optionally, transaction, so several statements can share one transaction. Every Ejecutar path
' checks SoloConsulta before executing, while Consultar and Escalar do not check it. Parametros
' builds the dictionary the other helpers take, and AgregarParametros is where all values are
' bound.
Imports MySql.Data.MySqlClient

Public Module Datos

    ' -------------------------------------------------------------------
    ' DATOS - capa de acceso a datos centralizada de Wisp.
    '
    ' Convención: las consultas son SQL parametrizado con @nombre.
    ' Use Datos.Parametros(...) para armar los parámetros de forma cómoda.
    ' -------------------------------------------------------------------

    ' ===== APERTURA DE CONEXIÓN =====

    Public Function AbrirConexion() As MySqlConnection
        ' The caller owns the returned open connection and must dispose it; the self-contained
        ' overloads below do so with Using.
        Dim conexion As New MySqlConnection(CadenaConexion())
        conexion.Open()
        Return conexion
    End Function

    ' ===== CONSULTAS (SELECT) - devuelven DataTable =====

    Public Function Consultar(sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing) As DataTable
        Using conexion = AbrirConexion()
            ' The DataTable is filled completely before the Using disposes the connection, so the
            ' caller gets rows that no longer depend on it.
            Return Consultar(conexion, sql, parametros)
        End Using
    End Function

    Public Function Consultar(conexion As MySqlConnection, sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing) As DataTable
        Using comando As New MySqlCommand(sql, conexion)
            AgregarParametros(comando, parametros)
            Dim tabla As New DataTable()
            Using adaptador As New MySqlDataAdapter(comando)
                ' Fill leaves an already-open connection open, so a caller's shared connection
                ' stays usable for later commands.
                adaptador.Fill(tabla)
            End Using
            Return tabla
        End Using
    End Function

    Public Function Consultar(conexion As MySqlConnection, transaccion As MySqlTransaction, sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing) As DataTable
        Using comando As New MySqlCommand(sql, conexion, transaccion)
            AgregarParametros(comando, parametros)
            Dim tabla As New DataTable()
            Using adaptador As New MySqlDataAdapter(comando)
                adaptador.Fill(tabla)
            End Using
            Return tabla
        End Using
    End Function

    ' ===== EJECUCIONES SIN RESULTADO (INSERT / UPDATE / DELETE) - devuelven filas afectadas =====

    Public Function Ejecutar(sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing) As Integer
        Using conexion = AbrirConexion()
            ' Delegating here means the historical-base check in the connection overload also
            ' covers this path.
            Return Ejecutar(conexion, sql, parametros)
        End Using
    End Function

    Public Function Ejecutar(conexion As MySqlConnection, sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing) As Integer
        ' Runs before the command is built, so a rejected statement never reaches the server.
        ImpedirEscrituraEnHistorico(sql)
        Using comando As New MySqlCommand(sql, conexion)
            AgregarParametros(comando, parametros)
            Return comando.ExecuteNonQuery()
        End Using
    End Function

    Public Function Ejecutar(conexion As MySqlConnection, transaccion As MySqlTransaction, sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing) As Integer
        ImpedirEscrituraEnHistorico(sql)
        Using comando As New MySqlCommand(sql, conexion, transaccion)
            AgregarParametros(comando, parametros)
            Return comando.ExecuteNonQuery()
        End Using
    End Function

    ' En SoloConsulta (base histórica) NO está permitido modificar ni borrar: solo leer.
    Private Sub ImpedirEscrituraEnHistorico(sql As String)
        ' When not on the historical base, statements pass without being inspected.
        If Not SoloConsulta Then Exit Sub
        ' Leading whitespace and case are ignored: "  select * from x" becomes "SELECT * FROM X"
        ' and passes, while "delete from x" falls through to ExigirBaseDeOperacion and throws.
        Dim operacion = sql.TrimStart().ToUpperInvariant()
        If operacion.StartsWith("SELECT") OrElse operacion.StartsWith("SET") OrElse operacion.StartsWith("SHOW") Then Exit Sub
        ExigirBaseDeOperacion()
    End Sub

    ' Lo llaman las pantallas de alta/baja con su propio SQL (insert/update/delete directos):
    ' si estamos en el histórico, se explica y no se hace nada.
    Public Sub ExigirBaseDeOperacion()
        If SoloConsulta Then Throw New InvalidOperationException("Estás trabajando sobre la base HISTÓRICA, que es de solo consulta." & vbCrLf & "Para cobrar o modificar datos, vuelve a entrar y elige la base de operación.")
    End Sub

    ' ===== ESCALAR (una sola columna) =====

    Public Function Escalar(sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing) As Object
        Using conexion = AbrirConexion()
            Return Escalar(conexion, sql, parametros)
        End Using
    End Function

    Public Function Escalar(conexion As MySqlConnection, sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing) As Object
        Using comando As New MySqlCommand(sql, conexion)
            AgregarParametros(comando, parametros)
            Dim resultado = comando.ExecuteScalar()
            ' ExecuteScalar returns DBNull for a NULL value and Nothing when no row comes back;
            ' both leave here as Nothing, which the typed wrappers replace with their default.
            If resultado Is DBNull.Value Then Return Nothing
            Return resultado
        End Using
    End Function

    Public Function EscalarDecimal(sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing, Optional valorDefault As Decimal = 0) As Decimal
        Dim resultado = Escalar(sql, parametros)
        ' Example: SELECT SUM(monto) over zero matching rows yields NULL, so the result is
        ' valorDefault, 0 unless the caller passes another.
        If resultado Is Nothing Then Return valorDefault
        Return Convert.ToDecimal(resultado)
    End Function

    Public Function EscalarEntero(sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing, Optional valorDefault As Integer = 0) As Integer
        Dim resultado = Escalar(sql, parametros)
        If resultado Is Nothing Then Return valorDefault
        ' Convert.ToInt32 accepts the Long that COUNT returns but throws OverflowException outside
        ' the Int32 range, and rounds a decimal result to the nearest even integer on ties.
        Return Convert.ToInt32(resultado)
    End Function

    Public Function EscalarEntero(conexion As MySqlConnection, sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing, Optional valorDefault As Integer = 0) As Integer
        Dim resultado = Escalar(conexion, sql, parametros)
        If resultado Is Nothing Then Return valorDefault
        Return Convert.ToInt32(resultado)
    End Function

    ' Escalar sobre una conexión/transacción ya abierta.
    Public Function Escalar(conexion As MySqlConnection, transaccion As MySqlTransaction, sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing) As Object
        Using comando As New MySqlCommand(sql, conexion, transaccion)
            AgregarParametros(comando, parametros)
            Dim resultado = comando.ExecuteScalar()
            If resultado Is DBNull.Value Then Return Nothing
            Return resultado
        End Using
    End Function

    Public Function EscalarEntero(conexion As MySqlConnection, transaccion As MySqlTransaction, sql As String, Optional parametros As IDictionary(Of String, Object) = Nothing, Optional valorDefault As Integer = 0) As Integer
        Dim resultado = Escalar(conexion, transaccion, sql, parametros)
        If resultado Is Nothing Then Return valorDefault
        Return Convert.ToInt32(resultado)
    End Function

    ' ===== PARÁMETROS =====

    Public Function Parametros(ParamArray paresClaveValor() As Object) As Dictionary(Of String, Object)
        ' Names are matched ignoring case, so "@Id" and "@id" are the same key.
        Dim diccionario As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If paresClaveValor Is Nothing Then Return diccionario
        If paresClaveValor.Length Mod 2 <> 0 Then
            Throw New ArgumentException("Datos.Parametros espera pares nombre/valor: Parametros(""@id"", 5, ""@fecha"", hoy).")
        End If
        For i = 0 To paresClaveValor.Length - 2 Step 2
            ' Assigning through the indexer makes a repeated name overwrite the earlier one:
            ' Parametros("@id", 5, "@ID", 7) yields a single entry with value 7; the even-length
            ' check above keeps i + 1 in range.
            diccionario(Convert.ToString(paresClaveValor(i))) = paresClaveValor(i + 1)
        Next
        Return diccionario
    End Function

    Private Sub AgregarParametros(comando As MySqlCommand, parametros As IDictionary(Of String, Object))
        ' Sin tope de tiempo: las operaciones largas (chequeos, reportes, backups) deben poder terminar.
        comando.CommandTimeout = 0
        If parametros Is Nothing Then Exit Sub
        For Each par In parametros
            ' A Nothing value is sent as DBNull so the column receives SQL NULL; keys must match
            ' the @nombre placeholders written in the SQL.
            comando.Parameters.AddWithValue(par.Key, If(par.Value, DBNull.Value))
        Next
    End Sub

    ''' <summary>Brackets and wildcards are enclosed in brackets so a RowFilter LIKE reads them
    ''' literally.</summary>
    Public Function EscaparLike(valor As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In valor
            ' Example: "50%[x]" becomes "50[%][[]x[]]", since each of the four listed characters
            ' is wrapped in its own brackets and everything else is copied unchanged.
            If c = "["c OrElse c = "]"c OrElse c = "*"c OrElse c = "%"c Then
                sb.Append("["c).Append(c).Append("]"c)
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function
End Module
