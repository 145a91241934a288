''' <summary>
''' Reads data from a MikroTik router over SSH and shows it in grids: one button lists DHCP leases
''' sorted by IP, and another lists disabled hotspot users. Each handler connects through
''' ConectarRouter, runs one RouterOS print command, disconnects, and passes the raw text to a
''' parser. The parser splits the text into records at blank lines and pulls key=value fields with
''' shared extraction helpers. The resulting table is bound to a DataGridView, and its row count
''' goes into a TextBox.
''' </summary>
Public Class pruAnt

    ''' <summary>
    ''' Returns True when the connection succeeds. Otherwise it shows a dialog with the configured
    ''' host, port and the object's last error, and returns False so the caller exits before sending
    ''' any command.
    ''' </summary>
    Private Function ConectarRouter(ssh As SshMikrotik) As Boolean

        If ssh.Connect() Then
            Return True
        End If

        MessageBox.Show(Me, String.Format("No se pudo conectar por SSH al MikroTik ({0}:{1}).", MikrotikConfiguracion.Host, MikrotikConfiguracion.Puerto) & vbCrLf & ssh.UltimoError & vbCrLf & vbCrLf & "Revisa los datos en Red › Configuración del router.")
        Return False

    End Function

    Private Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click

        Dim ssh As New SshMikrotik()
        If Not ConectarRouter(ssh) Then Exit Sub

        ' Only this one command's output is kept, so the session is closed right away and the
        ' parsing works on the captured text alone.
        Dim salida As String = ssh.ExecuteCommand("/ip dhcp-server lease print detail without-paging")
        ssh.Disconnect()

        Dim dt As DataTable = ParseLeasesSSH(salida)
        Dim dtOrdenado As DataTable = OrdenarPorIP(dt)
        DataGridView3.DataSource = dtOrdenado
        TextBox1.Text = dtOrdenado.Rows.Count.ToString()

    End Sub

    ' ============================================================
    '  PARSER SSH — "/ip dhcp-server lease print detail"
    ' ============================================================
    Private Function ParseLeasesSSH(salida As String) As DataTable

        Dim dt As New DataTable()
        dt.Columns.Add("IP")
        dt.Columns.Add("MAC")
        dt.Columns.Add("Host")
        dt.Columns.Add("Status")
        dt.Columns.Add("Visto")
        dt.Columns.Add("Expira")
        dt.Columns.Add("Servidor")

        ' Records are separated by a blank line, in either CRLF or LF form; RemoveEmptyEntries
        ' drops empty pieces so runs of extra blank lines make no empty records.
        Dim bloques = salida.Split(New String() {vbCrLf & vbCrLf, vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)

        For Each bloque In bloques
            Dim lineas = bloque.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim ip As String = ""
            Dim mac As String = ""
            Dim hostName As String = ""
            Dim status As String = ""
            Dim lastSeen As String = ""
            Dim comment As String = ""
            Dim expira As String = ""
            Dim server As String = ""

            For Each linea In lineas
                ' RouterOS prints the comment on its own ";;; text" line, not as comment=.
                If linea.Contains(";;;") Then
                    ' Only the first ";;;" line of a block is kept, taking the trimmed text after
                    ' the three semicolons.
                    If comment = "" Then comment = linea.Substring(linea.IndexOf(";;;") + 3).Trim()
                    Continue For
                End If
                ' Every field keeps its first match; the empty-string guard stops later lines in
                ' the same block from overwriting it.
                If linea.Contains("address=") AndAlso ip = "" Then
                    ip = ExtraerValor(linea, "address=")
                End If
                If linea.Contains("mac-address=") AndAlso mac = "" Then
                    mac = ExtraerValor(linea, "mac-address=")
                End If
                If linea.Contains("host-name=") AndAlso hostName = "" Then
                    hostName = ExtraerValor(linea, "host-name=")
                End If
                If linea.Contains("status=") AndAlso status = "" Then
                    status = ExtraerValor(linea, "status=")
                End If
                If linea.Contains("comment=") AndAlso comment = "" Then
                    comment = ExtraerValor(linea, "comment=")
                End If
                If linea.Contains("last-seen=") AndAlso lastSeen = "" Then
                    lastSeen = ExtraerValor(linea, "last-seen=")
                End If
                If linea.Contains("expires-after=") AndAlso expira = "" Then
                    expira = ExtraerValor(linea, "expires-after=")
                End If
                If linea.Contains("active-server=") AndAlso server = "" Then
                    server = ExtraerValor(linea, "active-server=")
                End If
            Next

            ' A lease with no host-name shows its comment text in the Host column instead.
            If String.IsNullOrEmpty(hostName) Then hostName = comment

            ' A block in which no address= was found produces no row.
            If ip <> "" Then
                dt.Rows.Add(ip, mac, hostName, status, lastSeen, expira, server)
            End If
        Next

        Return dt

    End Function

    Private Function OrdenarPorIP(tabla As DataTable) As DataTable
        ' Clone copies only the column schema, so rows can be imported in sorted order into a
        ' table shaped the same as the input.
        Dim dt As DataTable = tabla.Clone()
        Dim filas = tabla.AsEnumerable().OrderBy(Function(r) IPToSortableString(r.Field(Of String)("IP")))
        For Each f In filas
            dt.ImportRow(f)
        Next
        Return dt
    End Function

    Private Function IPToSortableString(ip As String) As String
        Try
            Dim partes = ip.Split("."c)
            Return String.Join(".", partes.Select(Function(p) Integer.Parse(p).ToString("D3")))
        Catch ex As Exception
            Return ip
        End Try
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim ssh As New SshMikrotik()
        If Not ConectarRouter(ssh) Then Exit Sub

        ' The router itself filters the output with disabled=yes, so every record parsed below is
        ' a disabled user.
        Dim salida As String = ssh.ExecuteCommand("/ip hotspot user print detail where disabled=yes")
        ssh.Disconnect()

        Dim dt As DataTable = ParseUsuariosHotspotDeshabilitados(salida)
        DataGridView4.DataSource = dt
        TextBox2.Text = dt.Rows.Count.ToString()

    End Sub

    Private Function ParseUsuariosHotspotDeshabilitados(salida As String) As DataTable

        Dim dt As New DataTable()
        dt.Columns.Add("Usuario")
        dt.Columns.Add("Perfil")
        dt.Columns.Add("IP")
        dt.Columns.Add("MAC")
        dt.Columns.Add("Comentario")

        Dim bloques = salida.Split(New String() {vbCrLf & vbCrLf, vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)

        For Each bloque In bloques
            Dim lineas = bloque.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim usuario As String = ""
            Dim perfil As String = ""
            Dim ip As String = ""
            Dim mac As String = ""
            Dim comentario As String = ""

            For Each linea In lineas
                ' Unlike the lease parser, later matches overwrite earlier ones here, so a
                ' comment= line replaces text taken from a ";;;" line.
                If linea.Contains(";;;") Then comentario = linea.Substring(linea.IndexOf(";;;") + 3).Trim() : Continue For
                ' Uses the quote-aware helper so that a quoted user name containing spaces is kept
                ' whole.
                If linea.Contains("name=") Then usuario = ObtenerValorEntreComillas(linea, "name=")
                If linea.Contains("profile=") Then perfil = ExtraerValor(linea, "profile=")
                ' Prefixing a space makes the search match only a key that starts a word, so
                ' "mac-address=" is not read as the IP, while a key at the very start of the line
                ' still matches.
                If (" " & linea).Contains(" address=") Then ip = ExtraerValor(" " & linea, " address=")
                If linea.Contains("mac-address=") Then mac = ExtraerValor(linea, "mac-address=")
                If linea.Contains("comment=") Then comentario = ObtenerValorConEspacios(linea, "comment=")
            Next

            If usuario <> "" Then dt.Rows.Add(usuario, perfil, ip, mac, comentario)
        Next

        Return dt

    End Function

    ''' <summary>
    ''' Takes everything from after the key to the end of the line, then trims spaces and quotes
    ''' from both ends. A comment with spaces therefore stays whole, but any keys that follow on the
    ''' same line are included in the value.
    ''' </summary>
    Private Function ObtenerValorConEspacios(texto As String, clave As String) As String
        Dim pos = texto.IndexOf(clave)
        If pos = -1 Then Return ""
        Return texto.Substring(pos + clave.Length).Trim().Trim(""""c)
    End Function

    ''' <summary>
    ''' Takes a quoted value up to its closing quote, so spaces inside stay whole; unquoted values
    ''' end at the next space.
    ''' </summary>
    Private Function ObtenerValorEntreComillas(texto As String, clave As String) As String
        Dim pos = texto.IndexOf(clave)
        If pos = -1 Then Return ""
        Dim inicio = pos + clave.Length
        ' Example: for name="ana lopez" profile=x, the text between the quotes, ana lopez, is
        ' returned. A quote that never closes runs to the end of the line.
        If inicio < texto.Length AndAlso texto(inicio) = """"c Then
            Dim fin = texto.IndexOf(""""c, inicio + 1)
            If fin = -1 Then fin = texto.Length
            Return texto.Substring(inicio + 1, fin - inicio - 1).Trim()
        End If
        Return ExtraerValor(texto, clave)
    End Function

    ''' <summary>
    ''' The value runs from just after the key to the next space. For example, "status=bound
    ''' host-name=pc1" with key "status=" gives "bound". A missing key gives "". Quotes are trimmed
    ''' from both ends, so a quoted value containing spaces is cut at its first space.
    ''' </summary>
    Private Function ExtraerValor(texto As String, clave As String) As String
        Dim pos = texto.IndexOf(clave)
        If pos = -1 Then Return ""
        Dim inicio = pos + clave.Length
        Dim fin = texto.IndexOf(" ", inicio)
        If fin = -1 Then fin = texto.Length
        Return texto.Substring(inicio, fin - inicio).Trim().Trim(""""c)
    End Function

    Private Sub pruAnt_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

End Class
