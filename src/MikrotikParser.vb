' Turns RouterOS console text into DataTables. ParsearTerse and ParsearDetail split the output
' into records keyed by their leading index. TokenizarCampos, LeerValor and EmpiezaClave break
' each record into a case-insensitive field dictionary. ConstruirTabla merges those dictionaries
' into one table whose columns are the union of all keys. LeerCampo reuses ParsearDetail to fetch
' one value from the first record, and the module keeps no state besides its compiled header
' regex.
Imports System.Text
Imports System.Text.RegularExpressions

Public Module MikrotikParser

    '  Parser del formato `key="valor"` con que RouterOS emite la salida
    '  de `terse` y `detail`. Junta cada registro en una fila de un DataTable.

    '  Encabezado de registro: `<indice> <resto-de-la-linea>`. RouterOS lo
    '  emite asi tanto en `terse` como en `detail`.
    Private ReadOnly EncabezadoRegistro As New Regex(
        "^\s*(\d+)\s+(.*)$",
        RegexOptions.Compiled)

    '  `terse`: cada registro es una linea con `key=valor` separados por
    '  espacios; los valores con espacios van entre comillas.
    Public Function ParsearTerse(salida As String) As DataTable
        Dim registros As New List(Of Dictionary(Of String, String))
        For Each linea In NormalizarLineas(salida)
            Dim actual = linea.Trim()
            ' Blank lines and ERROR: lines are skipped, and lines without a leading index are
            ' dropped next, so terse output yields one record per indexed line.
            If actual = "" OrElse actual.StartsWith("ERROR:") Then Continue For
            Dim coincidencia = EncabezadoRegistro.Match(actual)
            If Not coincidencia.Success Then Continue For

            Dim registro = TokenizarCampos(coincidencia.Groups(2).Value)
            ' The index is stored under "#" after tokenizing, so it overrides any parsed field
            ' literally named "#".
            registro("#") = coincidencia.Groups(1).Value
            registros.Add(registro)
        Next
        Return ConstruirTabla(registros)
    End Function

    '  `detail`: el registro puede ocupar varias lineas; las lineas que
    '  empiezan con `;;;` se acumulan en el campo `comment`.
    Public Function ParsearDetail(salida As String) As DataTable
        Dim registros As New List(Of Dictionary(Of String, String))
        ' acumulado collects the text of the open record and indiceActual holds its index; an
        ' empty index means no record has started yet.
        Dim acumulado As New StringBuilder()
        Dim indiceActual As String = ""

        For Each linea In NormalizarLineas(salida)
            Dim actual = linea.Trim()
            If actual = "" OrElse actual.StartsWith("ERROR:") Then Continue For

            If actual.StartsWith(";;;") Then
                ' A standalone ;;; line is attached to whatever record is currently open, not the
                ' one that follows; if none is open, the next header clears it and it is lost.
                acumulado.Append(" comment=""").Append(actual.Substring(3).Trim()).Append(""""c)
                Continue For
            End If

            Dim coincidencia = EncabezadoRegistro.Match(actual)
            If coincidencia.Success Then
                ' A new header closes the previous record before the buffer is reset for the new
                ' one.
                If indiceActual <> "" Then registros.Add(CerrarRegistro(indiceActual, acumulado))
                indiceActual = coincidencia.Groups(1).Value
                acumulado.Clear()
                Dim resto = coincidencia.Groups(2).Value
                Dim posComentario = resto.IndexOf(";;;")
                ' The ;;; marker only counts as a comment when no = precedes it: "0 X ;;; uplink"
                ' gives flags "X" and comment "uplink", while "0 name=a;;;b" keeps the text inside
                ' the value.
                If posComentario >= 0 AndAlso resto.Substring(0, posComentario).IndexOf("="c) < 0 Then
                    acumulado.Append(resto.Substring(0, posComentario))
                    acumulado.Append(" comment=""").Append(resto.Substring(posComentario + 3).Trim()).Append(""""c)
                Else
                    acumulado.Append(resto)
                End If
            ElseIf indiceActual <> "" Then
                ' Continuation lines are joined with a space; lines seen before the first header
                ' are ignored.
                acumulado.Append(" "c).Append(actual)
            End If
        Next

        ' The last record has no following header to close it, so it is closed here.
        If indiceActual <> "" Then registros.Add(CerrarRegistro(indiceActual, acumulado))
        Return ConstruirTabla(registros)
    End Function

    '  Lee un único campo del primer registro de un output `detail`.
    '  Devuelve cadena vacía si no hay registros o el campo no existe.
    Public Function LeerCampo(salida As String, campo As String) As String
        Dim tabla = ParsearDetail(salida)
        If tabla.Rows.Count = 0 OrElse Not tabla.Columns.Contains(campo) Then Return ""
        ' Rows lacking this field hold DBNull, which Convert.ToString also turns into an empty
        ' string.
        Return Convert.ToString(tabla.Rows(0)(campo))
    End Function

    Private Function CerrarRegistro(indice As String, acumulado As StringBuilder) _
                                    As Dictionary(Of String, String)
        Dim registro = TokenizarCampos(acumulado.ToString())
        registro("#") = indice
        Return registro
    End Function

    '  Recorre la línea caracter a caracter. RouterOS escribe campos como
    '  `<clave>=<valor>` (valor sin espacios) o `<clave>="<valor con espacios>"`.
    '  Las palabras sueltas que acompañan a las marcas de estado
    '  ("I H", "D", "X") se acumulan en la columna `banderas`.
    Private Function TokenizarCampos(texto As String) As Dictionary(Of String, String)
        ' Keys compare case-insensitively, so a later field whose name differs only in case
        ' overwrites the earlier one.
        Dim campos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim banderas As New List(Of String)
        Dim i As Integer = 0

        While i < texto.Length
            While i < texto.Length AndAlso Char.IsWhiteSpace(texto(i))
                i += 1
            End While
            If i >= texto.Length Then Exit While

            Dim inicioToken = i
            While i < texto.Length AndAlso texto(i) <> "="c AndAlso
                  Not Char.IsWhiteSpace(texto(i))
                i += 1
            End While
            Dim token = texto.Substring(inicioToken, i - inicioToken)

            ' A token not followed by = is a flag: "X D name=a" yields flags X and D plus the
            ' field name.
            If i >= texto.Length OrElse texto(i) <> "="c Then
                If token <> "" Then banderas.Add(token)
                Continue While
            End If

            ' Skip the = and let LeerValor advance i past the value by reference.
            i += 1
            campos(token) = LeerValor(texto, i)
        End While

        If banderas.Count > 0 Then
            ' Flags are joined with no separator, so X and D become "XD"; this replaces any real
            ' field named banderas.
            campos("banderas") = String.Join("", banderas)
        End If
        Return campos
    End Function

    Private Function LeerValor(texto As String, ByRef posicion As Integer) As String
        ' Quoted value: a backslash copies the next character literally, the closing quote ends
        ' it, and an unterminated quote runs to the end of the text.
        If posicion < texto.Length AndAlso texto(posicion) = """"c Then
            posicion += 1
            Dim sb As New StringBuilder()
            While posicion < texto.Length
                Dim caracter = texto(posicion)
                If caracter = "\"c AndAlso posicion + 1 < texto.Length Then
                    sb.Append(texto(posicion + 1))
                    posicion += 2
                ElseIf caracter = """"c Then
                    posicion += 1
                    Exit While
                Else
                    sb.Append(caracter)
                    posicion += 1
                End If
            End While
            Return sb.ToString()
        End If

        ' Unquoted value: it runs until whitespace followed by something EmpiezaClave accepts as a
        ' key, so "comment=foo bar name=x" yields "foo bar", and "a= b=1" gives a an empty value.
        Dim inicio = posicion
        Dim finReal = texto.Length
        While posicion < texto.Length
            If Char.IsWhiteSpace(texto(posicion)) Then
                If EmpiezaClave(texto, posicion) Then
                    finReal = posicion
                    Exit While
                End If
            End If
            posicion += 1
        End While
        If posicion >= texto.Length Then finReal = texto.Length
        ' TrimEnd removes whitespace left before the end of the text.
        Return texto.Substring(inicio, finReal - inicio).TrimEnd()
    End Function

    ''' <summary>
    ''' Only letters, digits, -, _ and . count as key characters here, so "a=1 x:y=2" leaves a as "1
    ''' x:y=2", even though TokenizarCampos would accept x:y as a key.
    ''' </summary>
    Private Function EmpiezaClave(texto As String, posicion As Integer) As Boolean
        Dim secuencia = posicion
        While secuencia < texto.Length AndAlso Char.IsWhiteSpace(texto(secuencia))
            secuencia += 1
        End While
        Dim fin = secuencia
        While fin < texto.Length AndAlso (Char.IsLetterOrDigit(texto(fin)) OrElse
              texto(fin) = "-"c OrElse texto(fin) = "_"c OrElse texto(fin) = "."c)
            fin += 1
        End While
        Return fin > secuencia AndAlso fin < texto.Length AndAlso texto(fin) = "="c
    End Function

    ''' <summary>
    ''' Columns must exist before a row can be filled, so the first pass collects the union of keys
    ''' in first-seen order; values absent from a record stay DBNull, and an empty list gives a
    ''' table with no columns or rows.
    ''' </summary>
    Private Function ConstruirTabla(registros As List(Of Dictionary(Of String, String))) As DataTable
        Dim tabla As New DataTable()
        For Each registro In registros
            For Each clave In registro.Keys
                If Not tabla.Columns.Contains(clave) Then tabla.Columns.Add(clave)
            Next
        Next
        For Each registro In registros
            Dim renglon = tabla.NewRow()
            For Each par In registro
                renglon(par.Key) = par.Value
            Next
            tabla.Rows.Add(renglon)
        Next
        Return tabla
    End Function

    Private Function NormalizarLineas(salida As String) As String()
        ' CRLF is replaced before a lone CR so that a Windows line ending becomes one LF instead
        ' of two.
        If salida Is Nothing Then Return {}
        Return salida.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
    End Function

End Module
