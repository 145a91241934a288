''' <summary>
''' Solo da forma a los avisos que se mandan a Telegram (HTML). No decide
''' ni conecta.
'''
''' <list type="bullet">
''' <item>Cantidades que se contrastan (antes / después) van en <c>&lt;pre&gt;</c>,
''' con renglones de ancho fijo.</item>
''' <item>Separadores con guiones.</item>
''' </list>
''' </summary>
Public Module AvisoTelegram

    ''' <summary>Ancho máximo de una fila de dos columnas.</summary>
    Public Const AnchoPre As Integer = 22

#Region "Tablita"

    ''' <summary>
    ''' Recorta y escapa el texto para el formato HTML de Telegram.
    ''' </summary>
    Private Function Esc(texto As String) As String
        ' Nothing becomes an empty string. & has to be replaced first; otherwise the &lt; and &gt;
        ' just written would turn into &amp;lt; and &amp;gt;.
        If texto Is Nothing Then Return ""
        Return texto.Trim().Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>Importe con formato de moneda y dos decimales.</summary>
    Private Function Pesos(monto As Decimal) As String
        ' "C2" takes the currency symbol and separators from the current culture.
        Return monto.ToString("C2")
    End Function

    ''' <summary>Cantidad corta para cuando el número choca: 1,234 nada más.</summary>
    Private Function Corto(monto As Decimal) As String
        Return If(monto > 0D, "+", "") & monto.ToString("#,##0")
    End Function

    ''' <summary>
    ''' Junta la etiqueta y el valor en <see cref="AnchoPre"/> columnas, sin pasarse.
    ''' Si no cabe, le gana el valor y la etiqueta se corta, salvo que el
    ''' valor solo ya pase el ancho: ahí manda el valor, que es lo que cuenta.
    ''' </summary>
    Private Function Renglon(etiqueta As String, valor As String) As String
        ' izq holds the value and der the label; the value is right-aligned at the end of the
        ' line. Example: Renglon("Folio", "12345") leaves 16 columns for the label, pads "Folio"
        ' to 17 and returns exactly 22 characters.
        Dim izq = If(valor Is Nothing, "", valor)
        Dim der = If(etiqueta Is Nothing, "", etiqueta)
        ' The -1 keeps at least one space between label and value.
        Dim huecoIzq = AnchoPre - izq.Length - 1
        ' A value of 21 or more characters leaves no room, and no label is shown.
        If huecoIzq < 1 Then Return izq ' el precio solo no cabe: mejor largo que mal cortado
        If der.Length > huecoIzq Then der = der.Substring(0, huecoIzq)
        Return der.PadRight(AnchoPre - izq.Length) & izq
    End Function

    Private Function Separador() As String
        Return New String("-"c, AnchoPre)
    End Function

    Private Function Bloque(renglones As IEnumerable(Of String)) As String
        Return "<pre>" & String.Join(vbLf, renglones.Select(
            Function(r)
                ' A Nothing row becomes an empty line. Long rows are cut before escaping, so the
                ' cut never splits an entity.
                Dim ancho = If(r, "")
                If ancho.Length > AnchoPre Then ancho = ancho.Substring(0, AnchoPre)
                ' Sin recortar: los espacios de la izquierda alinean las columnas.
                Return ancho.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
            End Function)) & "</pre>"
    End Function

    ''' <summary>
    ''' Quita las etiquetas del HTML de Telegram y deja el texto plano.
    ''' </summary>
    Public Function SinEtiquetas(html As String) As String
        If html Is Nothing Then Return ""
        ' &amp; is decoded last, so an escaped "&amp;lt;" comes back as the literal "&lt;" and not
        ' as "<". Only the tags these functions produce are removed, and line breaks come out as
        ' CRLF.
        Return html.Replace("<pre>", "").Replace("</pre>", "") _
                   .Replace("<b>", "").Replace("</b>", "") _
                   .Replace("<i>", "").Replace("</i>", "") _
                   .Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&") _
                   .Replace(vbLf, vbCrLf)
    End Function

    Private Function Firma(usuario As String, cuando As Date) As String
        ' The timestamp shows day, month and time only, with no year.
        Return "Lo hizo <b>" & Esc(usuario) & "</b> · " & cuando.ToString("dd/MM HH:mm")
    End Function

    Private Function EfectoEnCaja(sube As Boolean, monto As Decimal, porque As String) As String
        ' The amount is printed without a sign; only sube decides between SUBE and BAJA.
        Return "El efectivo de ese día <b>" & If(sube, "SUBE ", "BAJA ") &
               Pesos(Math.Abs(monto)) & "</b>:" & vbLf & porque
    End Function

#End Region

#Region "Los mensajes"

    ''' <summary>
    ''' Baja de plan: cuota, bajada y subida de antes y de ahora, lo que
    ''' se deja de cobrar cada mes y quién la hizo.
    ''' </summary>
    Public Function DeBajadaDePlan(nombre As String, clienteId As Integer, comunidad As String,
                                   cuotaAntes As Decimal, cuotaDespues As Decimal,
                                   bajadaAntes As String, bajadaDespues As String,
                                   subidaAntes As String, subidaDespues As String,
                                   planAntes As String, planDespues As String,
                                   cargosTocados As Integer,
                                   router As String, motivo As String,
                                   usuario As String, cuando As Date) As String

        ' The header "ANTES  AHORA" lines up with figures padded to 6 and 7 columns, so each
        ' number ends under its heading. In VB a Nothing comunidad compares equal to "", so it is
        ' left out as well. The monthly line is cuotaAntes minus cuotaDespues: 450 to 350 prints a
        ' minus sign followed by 100.00 as currency.
        Dim l As New List(Of String) From {
            "📉 <b>BAJADA DE PLAN</b>",
            "<i>Ya está aplicada. Puedes revertirla.</i>",
            "",
            "<b>" & Esc(nombre) & "</b>",
            "Cliente #" & clienteId.ToString() &
                If(comunidad = "", "", " · " & Esc(comunidad)),
            "",
            Bloque({
                Renglon("", "ANTES  AHORA"),
                Renglon("Cuota", cuotaAntes.ToString("#,##0").PadLeft(6) & cuotaDespues.ToString("#,##0").PadLeft(7)),
                Renglon("Bajada", bajadaAntes.PadLeft(6) & bajadaDespues.PadLeft(7)),
                Renglon("Subida", subidaAntes.PadLeft(6) & subidaDespues.PadLeft(7))
            }),
            "Plan: " & Esc(planAntes) & " → " & Esc(planDespues),
            "<b>-" & Pesos(cuotaAntes - cuotaDespues) & " cada mes</b> de aquí en adelante.",
            ""
        }

        ' A count of zero or less gives the "nothing to move" line.
        If cargosTocados > 0 Then
            l.Add(cargosTocados.ToString() & " recibo(s) sin pagar quedaron en " & Pesos(cuotaDespues) & ".")
        Else
            l.Add("No tenía recibos sin pagar que mover.")
        End If
        l.Add(Esc(router))
        l.Add("")
        l.Add("Motivo: <i>" & Esc(motivo) & "</i>")
        l.Add(Firma(usuario, cuando))

        Return String.Join(vbLf, l)
    End Function

    ''' <summary>
    ''' Forma de pago. Si un pago en efectivo pasa a otra forma (o al
    ''' revés), el efectivo de ese día sube o baja, y el aviso lo dice.
    ''' </summary>
    Public Function DeFormaDePago(nombre As String, clienteId As Integer,
                                  importe As Decimal, recibos As Integer,
                                  formaAntes As String, formaDespues As String,
                                  eraEfectivo As Boolean, seraEfectivo As Boolean,
                                  folio As String, cuenta As String, tieneFoto As Boolean,
                                  motivo As String, usuario As String, cuando As Date) As String

        Dim l As New List(Of String) From {
            "🧾 <b>FORMA DE PAGO CORREGIDA</b>",
            "<i>Ya está hecho. Puedes revertirlo.</i>",
            "",
            "<b>" & Esc(nombre) & "</b> · #" & clienteId.ToString(),
            recibos.ToString() & " recibo(s) · <b>" & Pesos(importe) & "</b>",
            "",
            Esc(formaAntes) & " → <b>" & Esc(formaDespues) & "</b>",
            ""
        }

        ' Only a change between cash and non-cash affects the day's cash. Cash to cash, or
        ' non-cash to non-cash, adds no line.
        If eraEfectivo AndAlso Not seraEfectivo Then
            l.Add(EfectoEnCaja(False, importe, "ese dinero está en el banco, no en el cajón."))
            l.Add("")
        ElseIf Not eraEfectivo AndAlso seraEfectivo Then
            l.Add(EfectoEnCaja(True, importe, "ese dinero sí está en el cajón."))
            l.Add("")
        End If

        ' A Nothing folio also compares equal to "" and skips the block.
        If folio <> "" Then
            l.Add(Bloque({
                Renglon("Folio", folio),
                Renglon("Cuenta", If(cuenta = "", "-", cuenta)),
                Renglon("Foto", If(tieneFoto, "sí", "NO"))
            }))
        End If

        l.Add("Motivo: <i>" & Esc(motivo) & "</i>")
        l.Add(Firma(usuario, cuando))

        Return String.Join(vbLf, l)
    End Function

    ''' <summary>
    ''' Corrección en el corte de caja. <i>cancelado</i> dice si el
    ''' movimiento se quitó de tajo o sólo se le cambió la cantidad.
    ''' <i>deQuien</i> trae el beneficiario cuando lo tiene.
    ''' </summary>
    Public Function DeMovimientoDeCaja(folio As Integer, concepto As String, deQuien As String,
                                       importeAntes As Decimal, importeDespues As Decimal,
                                       cancelado As Boolean,
                                       motivo As String, usuario As String, cuando As Date) As String

        ' efecto is después minus antes. Its sign chooses SUBE or BAJA, and zero leaves the cash
        ' line out. Example: 300 to 450 gives +150, shown as SUBE 150.00.
        Dim efecto = importeDespues - importeAntes

        Dim l As New List(Of String) From {
            If(cancelado, "🗑 <b>MOVIMIENTO DE CAJA CANCELADO</b>",
               "✏️ <b>MOVIMIENTO DE CAJA CORREGIDO</b>"),
            "<i>Ya está hecho. Puedes revertirlo.</i>",
            "",
            Bloque({
                Renglon("Folio", folio.ToString()),
                Renglon("Era", importeAntes.ToString("#,##0.00")),
                Renglon("Queda", importeDespues.ToString("#,##0.00"))
            }),
            Esc(concepto)
        }

        If deQuien <> "" Then l.Add("A nombre de <b>" & Esc(deQuien) & "</b>")
        l.Add("")

        If efecto <> 0D Then
            l.Add(EfectoEnCaja(efecto > 0D, efecto,
                               If(cancelado, "ese movimiento deja de contar.",
                                  "cambió lo que ese movimiento resta.")))
            l.Add("")
        End If

        l.Add("Motivo: <i>" & Esc(motivo) & "</i>")
        l.Add(Firma(usuario, cuando))
        If cancelado Then
            l.Add("")
            l.Add("El renglón NO se borra: queda en cero, con la firma de quién y cuándo.")
        End If

        Return String.Join(vbLf, l)
    End Function

    ''' <summary>
    ''' Corte de caja (entrega de efectivo): de dónde sale lo que debe haber,
    ''' lo entregado, lo que se queda de fondo y si cuadró, faltó o sobró.
    ''' </summary>
    Public Function DeEntregaDeEfectivo(corteId As Integer, entrega As String,
                                        debeHaber As Decimal, entregado As Decimal,
                                        quedaEnCaja As Decimal, diferencia As Decimal,
                                        cobros As Decimal, ingresos As Decimal, gastos As Decimal,
                                        fondoAnterior As Decimal,
                                        usuario As String, cuando As Date) As String

        ' gastos already comes negative, so the four lines above the separator add up to
        ' debeHaber. diferencia is entregado + quedaEnCaja - debeHaber: negative is a shortfall.
        Dim l As New List(Of String) From {
            "💵 <b>CORTE DE CAJA #" & corteId.ToString() & "</b>",
            "<i>Ya está sellado: ese efectivo quedó entregado.</i>",
            "",
            "Entregó <b>" & Esc(entrega) & "</b>",
            "",
            Bloque({
                Renglon("Quedaba", fondoAnterior.ToString("#,##0.00")),
                Renglon("Cobros", cobros.ToString("#,##0.00")),
                Renglon("Ingresos", ingresos.ToString("#,##0.00")),
                Renglon("Gastos", gastos.ToString("#,##0.00")),
                Separador(),
                Renglon("Debe haber", debeHaber.ToString("#,##0.00")),
                Renglon("Entregado", entregado.ToString("#,##0.00")),
                Renglon("Se queda", quedaEnCaja.ToString("#,##0.00"))
            }),
            ""
        }

        If diferencia = 0D Then
            l.Add("✅ <b>Cuadra.</b>")
        ElseIf diferencia < 0D Then
            l.Add("⚠️ <b>FALTAN " & Pesos(-diferencia) & "</b>")
        Else
            l.Add("⚠️ <b>SOBRAN " & Pesos(diferencia) & "</b>")
        End If
        l.Add(Firma(usuario, cuando))

        Return String.Join(vbLf, l)
    End Function

#End Region

End Module
