Public Class FaltanteEstructura
    Public Property Tabla As String = ""
    Public Property Columna As String = ""
    Public Property Sql As String = ""

    Public ReadOnly Property Descripcion As String
        Get
            ' An empty Columna means the whole table is missing.
            If Columna <> "" Then Return $"A {Tabla} le falta la columna {Columna}"
            Return $"Falta la tabla {Tabla}"
        End Get
    End Property
End Class

''' <summary>
''' Compara la estructura de la base (tablas y columnas) contra el esquema
''' estándar incluido en el programa, y permite arreglar las diferencias.
'''
''' Las diferencias que arregla:
'''   - tablas que faltan enteras
'''   - columnas que faltan dentro de tablas que ya existen
'''
''' No toca las diferencias de detalle (tipo de una columna distinto, índices
''' distintos, llaves foráneas) ni se mete con las tablas "modificadoras"
''' (bak_, _clienteb06...): aquí la ventaja es que se puede hacer varias
''' veces sin que pase nada malo — si ya no falta nada, no hace nada.
''' </summary>
Public Module EstructuraBD

    Private _modelo As List(Of TablaModelo) = Nothing

    ''' <summary>
    ''' Devuelve lo que falta, comparando la base contra el esquema estándar.
    ''' Es sólo lectura: no cambia nada y la puede correr cualquiera. En modo
    ''' de sólo consulta devuelve una lista vacía.
    ''' </summary>
    Public Function Revisar(conn As MySql.Data.MySqlClient.MySqlConnection) As List(Of FaltanteEstructura)
        Dim faltantes As New List(Of FaltanteEstructura)
        If variables.SoloConsulta Then Return faltantes

        For Each tabla In LeerModelo()
            ' A missing table becomes a single entry whose CREATE already brings all its columns,
            ' so they are not listed one by one.
            If Not MigracionesBD.ExisteTabla(conn, tabla.Nombre) Then
                faltantes.Add(New FaltanteEstructura() With {.Tabla = tabla.Nombre, .Sql = tabla.CreateSql})
                Continue For
            End If

            For Each columna In tabla.Columnas
                If Not MigracionesBD.ExisteColumna(conn, tabla.Nombre, columna.Key) Then
                    faltantes.Add(New FaltanteEstructura() With {
                        .Tabla = tabla.Nombre,
                        .Columna = columna.Key,
                        .Sql = $"ALTER TABLE `{tabla.Nombre}` ADD COLUMN `{columna.Key}` {columna.Value}"})
                End If
            Next
        Next

        Return faltantes
    End Function

    ''' <summary>
    ''' Agrega a la base de datos lo que falta respecto al esquema estándar
    ''' (las columnas sueltas y las tablas enteras). Hay que tener elegida
    ''' una empresa antes de correrla. Devuelve cuántas cosas se acomodaron
    ''' y, en `errores`, las que no se pudieron arreglar — punto por punto,
    ''' en lugar de que el programa truene así nomás a mitad.
    ''' </summary>
    Public Function Estandarizar(conn As MySql.Data.MySqlClient.MySqlConnection,
                                 ByRef errores As List(Of String)) As Integer
        ' Checked before any change, so without an operating database nothing is altered.
        Datos.ExigirBaseDeOperacion()

        errores = New List(Of String)
        Dim arreglados = 0
        For Each f In Revisar(conn)
            ' Each statement has its own Try, so one failure does not stop the rest. Only
            ' successes are counted.
            Try
                Using cmd As New MySql.Data.MySqlClient.MySqlCommand(f.Sql, conn)
                    ' In seconds. An ALTER on a large table can outlast the 30-second default of
                    ' Connector/NET.
                    cmd.CommandTimeout = 300
                    cmd.ExecuteNonQuery()
                End Using
                arreglados += 1
            Catch ex As Exception
                errores.Add($"{f.Descripcion}: {ex.Message}")
            End Try
        Next

        Return arreglados
    End Function

    ''' <summary>
    ''' Lee el esquema estándar (el que viene dentro del programa) y construye
    ''' un modelo: por cada tabla, por cada columna, su definición. Las tablas
    ''' que empiezan con "bak_" o con "_" no van al modelo, porque pueden
    ''' cambiar de forma sin que eso sea un error.
    ''' </summary>
    Private Function LeerModelo() As List(Of TablaModelo)
        ' The embedded schema is parsed only on the first call and then reused.
        If _modelo IsNot Nothing Then Return _modelo

        _modelo = New List(Of TablaModelo)
        ' Singleline lets the lazy body span lines up to the first ") ENGINE=". Anything after
        ' ENGINE= is not captured.
        Dim tablas = System.Text.RegularExpressions.Regex.Matches(
            InicializadorBase.LeerEsquemaEmbebido(),
            "CREATE\s+TABLE\s+`(?<nombre>[^`]+)`\s*\((?<cuerpo>.*?)\)\s*ENGINE=",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)

        For Each t As System.Text.RegularExpressions.Match In tablas
            Dim nombre = t.Groups("nombre").Value
            If nombre.StartsWith("bak_", StringComparison.OrdinalIgnoreCase) OrElse nombre.StartsWith("_", StringComparison.Ordinal) Then Continue For

            ' The match ends at "ENGINE=", so the text appended completes it. The table options
            ' then come from this fixed text rather than from the embedded schema. IF NOT EXISTS
            ' keeps the statement from failing if the table appears before it runs.
            Dim tabla As New TablaModelo() With {
                .Nombre = nombre,
                .CreateSql = "CREATE TABLE IF NOT EXISTS " & t.Value.Substring("CREATE TABLE ".Length) & "InnoDB DEFAULT CHARSET=utf8mb3"}

            For Each linea In t.Groups("cuerpo").Value.Split({vbLf}, StringSplitOptions.None)
                Dim item = linea.Trim().TrimEnd(","c)
                ' Only lines that open with a backtick are columns. KEY, PRIMARY KEY and
                ' CONSTRAINT lines are skipped.
                If item.StartsWith("`") Then
                    Dim cierre = item.IndexOf("`"c, 1)
                    If cierre > 1 Then
                        Dim columna = item.Substring(1, cierre - 1)
                        Dim definicion = item.Substring(cierre + 1).Trim()
                        If definicion <> "" Then
                            ' MySQL rejects adding an AUTO_INCREMENT column that is not a key. For
                            ' example, "`id` int NOT NULL AUTO_INCREMENT," becomes id → "int NOT
                            ' NULL".
                            definicion = System.Text.RegularExpressions.Regex.Replace(definicion, "\s*AUTO_INCREMENT\s*", " ", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim()
                            tabla.Columnas(columna) = definicion
                        End If
                    End If
                End If
            Next

            _modelo.Add(tabla)
        Next

        Return _modelo
    End Function

    Private Class TablaModelo
        Public Property Nombre As String = ""
        Public Property CreateSql As String = ""
        ''' <summary>
        ''' Case-insensitive, like MySQL column names. If a name repeats, the last definition wins.
        ''' </summary>
        Public Property Columnas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Class

End Module
