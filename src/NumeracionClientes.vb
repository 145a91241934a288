Imports MySql.Data.MySqlClient

Public Module NumeracionClientes

    ' Los números de cliente no son una sucesión continua: quedan huecos.
    ' El número libre se busca como el hueco más bajo, con un LEFT JOIN de
    ' los candidatos (1 y cada id + 1) contra la propia tabla de clientes.
    '
    ' El alta se inserta con ese número explícito. Si otra alta se lleva el
    ' mismo hueco al mismo tiempo, el INSERT choca con la llave duplicada y
    ' se busca otro número y se reintenta.

    Private Const IntentosPorChoque As Integer = 4

    ''' <summary>
    ''' Example: ids 1, 2, 3 and 5 give candidates 1, 2, 3, 4 and 6. Of these, 4 and 6 are missing,
    ''' so the result is 4. An empty table leaves only candidate 1.
    ''' </summary>
    Public Function SiguienteIdLibre(conn As MySqlConnection,
                                     Optional transaccion As MySqlTransaction = Nothing) As Integer
        Using cmd As New MySqlCommand(
            "SELECT MIN(candidato.id)
               FROM (SELECT 1 AS id
                     UNION ALL
                     (SELECT id + 1 FROM cliente FOR UPDATE)) candidato
               LEFT JOIN cliente c ON c.id = candidato.id
              WHERE c.id IS NULL
                FOR UPDATE", conn, transaccion)
            ' Zero means no time limit.
            cmd.CommandTimeout = 0
            Dim hueco = cmd.ExecuteScalar()
            If hueco Is Nothing OrElse hueco Is DBNull.Value Then Return 1
            Return Convert.ToInt32(hueco)
        End Using
    End Function

    ' Inserta un alta con el número libre más bajo. Corre dentro de la
    ' transacción del llamador.
    Public Function InsertarCliente(conn As MySqlConnection,
                                    transaccion As MySqlTransaction,
                                    columnas As String,
                                    valores As String,
                                    parametros As IDictionary(Of String, Object)) As Integer
        Datos.ExigirBaseDeOperacion()

        ' The columnas and valores texts go into the SQL as written, and only the values travel as
        ' parameters. The names used in valores must match the keys in parametros, and neither
        ' text may include id.
        Dim sql = $"INSERT INTO cliente (id, {columnas}) VALUES (@__id, {valores})"

        ' Each attempt looks for the gap again. On the last attempt a duplicate key (1062) is not
        ' caught and reaches the caller.
        For intento = 1 To IntentosPorChoque
            Dim id = SiguienteIdLibre(conn, transaccion)
            Try
                Using cmd As New MySqlCommand(sql, conn, transaccion)
                    cmd.CommandTimeout = 0
                    cmd.Parameters.AddWithValue("@__id", id)
                    If parametros IsNot Nothing Then
                        For Each par In parametros
                            ' Nothing is sent as SQL NULL.
                            cmd.Parameters.AddWithValue(par.Key, If(par.Value, DBNull.Value))
                        Next
                    End If
                    cmd.ExecuteNonQuery()
                End Using
                Return id
            Catch ex As MySqlException When ex.Number = 1062 AndAlso intento < IntentosPorChoque
                ' Otra alta se llevó el mismo número: se busca otro y se
                ' reintenta.
            End Try
        Next

        Throw New InvalidOperationException("No se pudo apartar un número de cliente libre: varias altas al mismo tiempo se están llevando el mismo hueco. " &
                                            "Inténtalo otra vez.")
    End Function

End Module
