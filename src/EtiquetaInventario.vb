Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Arma en ZPL las etiquetas de inventario y las manda a una Zebra.
'''
''' Lo que es de cada computadora vive aquí:
'''   · La impresora (la elige una sola vez quien configura la estación).
'''   · El servidor y el puerto a donde apunta la liga de la etiqueta.
'''   · Los puntos por pulgada de la impresora.
''' Todo se guarda, sin contraseña, en C:\sistema\etiquetas.txt; si falta, se usan
''' los valores de aquí abajo.
'''
''' El tamaño de la etiqueta NO vive en ese archivo ni aquí. Es catálogo compartido,
''' y vive en la base (tabla etiqueta_tipo).
''' </summary>
Public NotInheritable Class EtiquetaInventario

    ''' <summary>Servidor al que apunta la liga de la etiqueta.</summary>
    Public Shared Property Servidor As String = "192.168.11.100"
    ''' <summary>
    ''' Together with Servidor this is baked into every QR printed from now on, so a change only
    ''' affects labels printed afterwards.
    ''' </summary>
    Public Shared Property Puerto As Integer = 8080

    ''' <summary>La Zebra que se eligió en esta computadora. Vacío hasta que se elija.</summary>
    Public Shared Property Impresora As String = ""

    ''' <summary>
    ''' Puntos por pulgada de la Zebra. Se lee del archivo; el valor de abajo es
    ''' el que se usa si el archivo no lo trae.
    ''' </summary>
    Public Shared Property PuntosPorPulgada As Integer = 203

    Private Const CarpetaConfiguracion As String = "C:\sistema"
    Private Const NombreArchivo As String = "etiquetas.txt"

    ''' <summary>
    ''' This is set before the file is read, so a failed or partial read is not retried on every
    ''' call. Cargar(True) forces a reread.
    ''' </summary>
    Private Shared _cargada As Boolean = False

    ''' <summary>Si el archivo existe pero no se pudo leer, no se escribe encima.</summary>
    Private Shared _lecturaFallida As Boolean = False

    Private Sub New()
    End Sub

    ' ==============================================================
    '   Puntos por milímetro
    ' ==============================================================
    ' Cada Zebra imprime a su resolución. De ahí sale cuánto miden cada renglón
    ' y cada orilla, para que grande o pequeña se vea igual.
    Private Shared Function PuntosPorMm() As Double
        ' At the default 203 dpi this is about 7.99 dots per mm. Every size below is rounded with
        ' CInt, which rounds halves to even.
        Return PuntosPorPulgada / 25.4
    End Function

    ' ==============================================================
    '   Liga que va en la etiqueta
    ' ==============================================================
    Public Shared Function LigaDe(codigo As String) As String
        Return $"http://{Servidor}:{Puerto}/a/{codigo}"
    End Function

    ' ==============================================================
    '   Contenido de la etiqueta
    ' ==============================================================
    ' El QR va arriba a la izquierda. Si a su derecha queda al menos 15 mm de
    ' ancho, ahí van el código, la descripción y la ubicación; si no, sólo va
    ' el código, debajo del QR.
    Public Shared Function Zpl(codigo As String, descripcion As String, ubicacion As String,
                               tipo As TipoEtiqueta) As String
        ' A missing type falls back to the default size, so a caller can pass Nothing.
        If tipo Is Nothing Then tipo = TipoEtiqueta.PorOmision()

        ' Todo nace de cuántos puntos mide un milímetro en ESTA impresora.
        Dim ppmm As Double = PuntosPorMm()
        ' Example at 203 dpi for a 50 x 25 mm label: ancho = 400 and alto = 200 dots.
        Dim ancho As Integer = CInt(tipo.AnchoMm * ppmm)
        Dim alto As Integer = CInt(tipo.AltoMm * ppmm)

        Dim margen As Integer = CInt(2 * ppmm) ' la orilla en blanco: 2 mm
        ' The QR is square and fills the height between the margins, so its assumed width is also
        ' areaAlto. For 50 x 25 mm: margen = 16 and areaAlto = 168.
        Dim areaAlto As Integer = alto - (margen * 2)

        ' Lo que queda a la derecha del QR, descontando las orillas.
        Dim anchoTexto As Integer = ancho - (margen + areaAlto + CInt(2 * ppmm)) - margen
        ' For 50 x 25 mm: anchoTexto = 400 - (16 + 168 + 16) - 16 = 184, which is at least 120, so
        ' the text goes to the right. For 30 x 15 mm it is 104, so the code goes below.
        Dim centro As Boolean = anchoTexto >= CInt(15 * ppmm)

        ' For 50 x 25 mm: tam = 36, the QR side is 168, and the module is CInt(168 / 33) = 5. For
        ' 30 x 15 mm: tam = 24, the side is 56, and the module is clamped up to 2.
        Dim tam As Integer = If(centro, CInt(4.5 * ppmm), CInt(3 * ppmm))

        ' Lado del QR: todo el alto disponible, o menos el renglón del código
        ' cuando éste va debajo.
        Dim ladoQr As Integer = If(centro, areaAlto, alto - margen * 2 - tam - CInt(1 * ppmm))

        ' El módulo (cada punto del QR) se calcula para que el código quepa en
        ' su lado.
        Dim modulo As Integer = Math.Max(2, Math.Min(10, CInt(ladoQr / 33)))

        ' Dónde empieza la parte derecha, pasando el QR y 2 mm de holgura.
        Dim lado As Integer = margen + areaAlto + CInt(2 * ppmm)

        ' Width and length are sent in dots from the same rounded values used for the layout, so
        ' every position below lies inside the label.
        Dim z As New StringBuilder()
        z.AppendLine("^XA")
        z.AppendLine($"^PW{ancho}")
        z.AppendLine($"^LL{alto}")
        z.AppendLine("^LH0,0")
        ' This must stay in step with the UTF8 bytes sent in Imprimir, or accented text prints
        ' wrong.
        z.AppendLine("^CI28") ' UTF-8
        z.AppendLine("^MTD")  ' térmica directa

        ' ===== El código QR, arrimado a la orilla de arriba =====
        z.AppendLine($"^FO{margen},{margen}^BQN,2,{modulo}^FDLA,{LigaDe(Uri.EscapeDataString(If(codigo, "")).Replace("~", "%7E"))}^FS")

        ' Here the label carries only the QR and the code, and the function ends without
        ' description or location.
        If Not centro Then
            ' Sólo el código, centrado a lo ancho, 1 mm debajo del QR.
            z.AppendLine($"^FO{margen},{margen + ladoQr + CInt(1 * ppmm)}^FB{ancho - margen * 2},1,0,C^A0N,{tam},{tam}^FD{Limpiar(codigo)}^FS")
            z.AppendLine("^XZ")
            Return z.ToString()
        End If

        ' The code uses the large size; the description starts 6 mm below the top margin.
        z.AppendLine($"^FO{lado},{margen}^A0N,{tam},{tam}^FD{Limpiar(codigo)}^FS")
        Dim y As Integer = margen + CInt(6 * ppmm)

        ' La descripción: hasta dos líneas del ancho, si cabe en la altura.
        If alto - y >= CInt(7 * ppmm) Then
            ' For 50 x 25 mm: y = 64 leaves 136 dots, which is at least 56, so the description
            ' fits. Then y = 128 leaves 72, which is at least 32, so the location fits too.
            Dim tamDesc As Integer = CInt(2.8 * ppmm)
            ' Text is trimmed before cleaning; ^FB wraps the at most 44 characters over two lines
            ' of the text width.
            z.AppendLine($"^FO{lado},{y}^FB{anchoTexto},2,0,L^A0N,{tamDesc},{tamDesc}^FD{Limpiar(Recortar(descripcion, 44))}^FS")
            y += CInt(8 * ppmm)
        End If

        ' La ubicación: una línea, si todavía cabe.
        If alto - y >= CInt(4 * ppmm) Then
            Dim tamUbi As Integer = CInt(2.4 * ppmm)
            z.AppendLine($"^FO{lado},{y}^FB{anchoTexto},1,0,L^A0N,{tamUbi},{tamUbi}^FD{Limpiar(Recortar(ubicacion, 30))}^FS")
        End If

        z.AppendLine("^XZ")
        Return z.ToString()
    End Function

    ' Los delimitadores del ZPL (^ y ~) y los saltos de línea, si viaja uno
    ' solo, rompen el trabajo de impresión.
    Private Shared Function Limpiar(texto As String) As String
        If texto Is Nothing Then Return ""
        ' Nothing becomes empty text, so fields without data print blank instead of failing.
        Return texto.Replace("^"c, " "c).Replace("~"c, " "c).Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    ' Recorta el texto al largo dado, terminando en puntos suspensivos.
    Private Shared Function Recortar(texto As String, largo As Integer) As String
        If texto Is Nothing Then Return ""
        If texto.Length <= largo Then Return texto
        ' The result is exactly largo characters long, counting the ellipsis, so largo must be at
        ' least 1.
        Return texto.Substring(0, largo - 1) & "…"
    End Function

    ' ==============================================================
    '   Impresión
    ' ==============================================================
    Public Shared Sub Imprimir(zpl As String)
        ' The file is read first, so a printer saved in an earlier session is used even if
        ' AsegurarImpresora was not called in this one.
        Cargar()

        If String.IsNullOrWhiteSpace(Impresora) Then
            Throw New InvalidOperationException("Todavía no se ha elegido la impresora de etiquetas.")
        End If

        Dim nombre As String = Impresora
        ' UTF-8 to match ^CI28 in the label header.
        Dim datos() As Byte = Encoding.UTF8.GetBytes(zpl)
        ' WritePrinter takes a raw pointer. The Finally frees the memory even when sending throws.
        Dim memoria As IntPtr = Marshal.AllocCoTaskMem(datos.Length)
        Try
            Marshal.Copy(datos, 0, memoria, datos.Length)
            EnviarBytes(nombre, memoria, datos.Length)
        Finally
            Marshal.FreeCoTaskMem(memoria)
        End Try
    End Sub

    ' Sólo se pregunta la primera vez: de ahí en adelante la estación traerá su
    ' impresora, como el resto de la configuración.
    Public Shared Function AsegurarImpresora(dueño As Form) As Boolean
        Cargar()
        If Not String.IsNullOrWhiteSpace(Impresora) Then Return True

        Using dialogo As New PrintDialog()
            dialogo.AllowSomePages = False
            dialogo.AllowSelection = False
            dialogo.AllowPrintToFile = False
            dialogo.UseEXDialog = True

            ' On cancel nothing is saved, so the question comes back next time.
            If dialogo.ShowDialog(dueño) <> DialogResult.OK Then Return False

            Impresora = dialogo.PrinterSettings.PrinterName
            ' The choice is saved right away, so later runs find it in the file.
            Guardar()
        End Using

        Return True
    End Function

    ' Se manda como "RAW": el ZPL llega a la impresora igual que sale de la
    ' computadora, sin que Windows lo toque.
    Private Shared Sub EnviarBytes(impresora As String, datos As IntPtr, cuantos As Integer)
        Dim manija As IntPtr = IntPtr.Zero
        If Not OpenPrinter(impresora, manija, IntPtr.Zero) Then
            ' Win32Exception reads the last error, which is kept because of SetLastError; it must
            ' be created right after the failed call.
            Throw New InvalidOperationException($"No se pudo abrir la impresora ""{impresora}"": " & New Win32Exception().Message)
        End If

        Try
            ' pOutputFile stays Nothing, so the job goes to the printer and not to a file.
            Dim documento As New DOCINFOW With {
                .pDocName = "Etiqueta de inventario",
                .pDataType = "RAW"}

            ' Level 1 tells winspool the structure is DOC_INFO_1.
            If Not StartDocPrinter(manija, 1, documento) Then
                Throw New InvalidOperationException("La impresora no aceptó el trabajo: " & New Win32Exception().Message)
            End If
            ' Each End call matches a Start that succeeded, and ClosePrinter runs once the printer
            ' was opened, whatever fails in between.
            Try
                If Not StartPagePrinter(manija) Then
                    Throw New InvalidOperationException("La impresora no aceptó la página.")
                End If
                Try
                    Dim escritos As Integer = 0
                    ' A partial write counts as a failure, so a half-sent label is never reported
                    ' as printed.
                    If Not WritePrinter(manija, datos, cuantos, escritos) OrElse escritos <> cuantos Then
                        Throw New InvalidOperationException("La etiqueta se envió incompleta a la impresora.")
                    End If
                Finally
                    EndPagePrinter(manija)
                End Try
            Finally
                EndDocPrinter(manija)
            End Try
        Finally
            ClosePrinter(manija)
        End Try
    End Sub

    ' ==============================================================
    '   Archivo en C:\sistema (sin contraseña, sólo de la impresora y el servidor)
    ' ==============================================================
    Private Shared Function RutaArchivo() As String
        Return IO.Path.Combine(CarpetaConfiguracion, NombreArchivo)
    End Function

    ' Sin tocar la red: la impresora y el servidor son de ESTA computadora y van
    ' en el archivo.
    Public Shared Sub Cargar(Optional forzar As Boolean = False)
        If _cargada AndAlso Not forzar Then Exit Sub
        _cargada = True
        _lecturaFallida = False

        Try
            Dim ruta As String = RutaArchivo()
            If Not IO.File.Exists(ruta) Then
                ' With no file yet, the current values are written, so the next run finds a file
                ' to edit.
                Guardar()
                Exit Sub
            End If

            For Each linea As String In IO.File.ReadAllLines(ruta)
                Dim igual As Integer = linea.IndexOf("="c)
                ' Lines without "=", or with nothing before it, are skipped, which covers the #
                ' lines. Unknown keys are ignored, and a repeated key keeps its last value.
                If igual > 0 Then
                    ' Keys are compared without case; values are trimmed but keep their case.
                    Dim clave As String = linea.Substring(0, igual).Trim().ToLowerInvariant()
                    Dim valor As String = linea.Substring(igual + 1).Trim()

                    If clave = "impresora" Then
                        Impresora = valor
                    ElseIf clave = "servidor" Then
                        Servidor = valor
                    ElseIf clave = "puerto" Then
                        Puerto = Entero(valor, Puerto)
                    ElseIf clave = "ppp" Then
                        PuntosPorPulgada = Entero(valor, PuntosPorPulgada)
                    End If
                End If
            Next
        Catch
            _lecturaFallida = True
        End Try
    End Sub

    Private Shared Function Entero(texto As String, porDefecto As Integer) As Integer
        Dim n As Integer
        ' Zero, negative or unreadable numbers keep the value already held.
        If Integer.TryParse(texto, n) AndAlso n > 0 Then Return n
        Return porDefecto
    End Function

    Public Shared Sub Guardar()
        If _lecturaFallida Then Exit Sub
        Try
            If Not IO.Directory.Exists(CarpetaConfiguracion) Then IO.Directory.CreateDirectory(CarpetaConfiguracion)

            ' The whole file is rewritten with only these keys, so any other line added by hand is
            ' lost.
            IO.File.WriteAllLines(RutaArchivo(), {
                "# Etiquetas de inventario (Zebra). No lleva contraseñas.",
                "# Los TAMAÑOS de etiqueta NO están aquí: son catálogo compartido, en la base",
                "# (tabla etiqueta_tipo). Aquí sólo va lo que es de ESTA máquina y su impresora.",
                "impresora=" & Impresora,
                "servidor=" & Servidor,
                "puerto=" & Puerto,
                "ppp=" & PuntosPorPulgada})
        Catch
            ' no se pudo guardar: sólo quiere decir que la próxima vez se volverá a preguntar
        End Try
    End Sub

    ' ==============================================================
    '   La parte nativa (winspool)
    ' ==============================================================
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure DOCINFOW
        <MarshalAs(UnmanagedType.LPWStr)> Public pDocName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pOutputFile As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pDataType As String
    End Structure

    <DllImport("winspool.drv", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function OpenPrinter(src As String, ByRef hPrinter As IntPtr, pd As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True)>
    Private Shared Function ClosePrinter(hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function StartDocPrinter(hPrinter As IntPtr, level As Integer, ByRef di As DOCINFOW) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True)>
    Private Shared Function EndDocPrinter(hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True)>
    Private Shared Function StartPagePrinter(hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True)>
    Private Shared Function EndPagePrinter(hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True)>
    Private Shared Function WritePrinter(hPrinter As IntPtr, pBytes As IntPtr, dwCount As Integer, ByRef dwWritten As Integer) As Boolean
    End Function

End Class
