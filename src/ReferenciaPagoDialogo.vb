Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

''' <summary>
''' Modal dialog that collects the proof for a single charge. The caller reads Referencia only after
''' DialogResult.OK; on Cancel only Referencia.Importe has been set.
''' </summary>
Public Class referenciaPagoDialogo
    Inherits Form

    Private ReadOnly clienteId As Integer
    Private ReadOnly formaTexto As String
    Private ReadOnly formaPagoId As Integer
    Private ReadOnly esOxxo As Boolean
    Private ReadOnly cuentasEsperadas As List(Of CuentaCasa)

    Private txtFolio As TextBox
    Private dtpOperacion As DateTimePicker
    Private txtCuenta As TextBox
    Private txtDescripcion As TextBox
    Private txtTienda As TextBox
    Private txtImporte As TextBox
    ' El importe sólo cuenta como tecleado si lo escribió el cajero; lo que pone el sistema
    ' no, y eso se puede reemplazar con lo que diga el comprobante.
    Private importeTecleado As Boolean
    ''' <summary>
    ''' True only while PonerImporte writes the box, so the TextChanged handler can tell system
    ''' writes from the cashier's typing.
    ''' </summary>
    Private poniendoImporte As Boolean
    Private lblAviso As Label
    Private lblComprobante As Label
    Private lblReparto As Label
    ''' <summary>
    ''' What this charge takes from the deposit. Aceptar rejects a deposit smaller than this and
    ''' stores this value, not the deposit total, in Referencia.Importe.
    ''' </summary>
    Private ReadOnly importeDeEsteCobro As Decimal
    Private vistaComprobante As PictureBox
    ''' <summary>
    ''' An empty path means no image yet; Aceptar refuses to close while it stays empty.
    ''' </summary>
    Private rutaComprobante As String = ""

    Private _Referencia As New ReferenciaDePago()
    Public ReadOnly Property Referencia As ReferenciaDePago
        Get
            Return _Referencia
        End Get
    End Property

    Public Sub New(idCliente As Integer, nombreCliente As String, formaDePago As String, importe As Decimal, Optional idFormaDePago As Integer = 0)
        clienteId = idCliente
        formaTexto = formaDePago
        formaPagoId = idFormaDePago
        importeDeEsteCobro = importe
        ' If the expected accounts can't be loaded, the list is left empty and the dialog still
        ' opens, showing the red "no accounts" line.
        Try
            cuentasEsperadas = CuentasCasa.DeLaForma(idFormaDePago, True)
        Catch
            cuentasEsperadas = New List(Of CuentaCasa)()
        End Try
        ' esOxxo has to be known before ConstruirInterfaz, because it decides which labels and
        ' which optional boxes (Tienda or Concepto) exist.
        esOxxo = ReferenciaPago.EsOxxoPorNombre(formaDePago)
        ConstruirInterfaz()
        Me.Text = $"Respaldo del pago — {formaDePago}"
        ' This must come after ConstruirInterfaz, which creates txtImporte. It goes through
        ' PonerImporte so that importeTecleado stays False and a later receipt reading may replace
        ' the amount.
        PonerImporte(importe)
        ' Si el cajero confirma sin tocar nada, va este importe.
        Referencia.Importe = importe
    End Sub

    Private Sub ConstruirInterfaz()
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ' Only the width counts here; the height is recomputed at the end from y. The guide box at
        ' x 530, 252 wide, ends at 782 inside 796.
        ClientSize = New Size(796, 330)

        ' La guía de los bancos está SIEMPRE a la vista, no detrás de un botón: el cajero
        ' tiene que ver, al mismo tiempo, el nombre que trae su papel y lo que significa.
        ConstruirGuiaDeBancos()

        Controls.Add(New Label() With {
            .Text = If(esOxxo,
                       "La AUTORIZACIÓN del ticket es lo que identifica el depósito, y la tienda es lo que ayuda a encontrarlo en el estado de cuenta. A la derecha, qué es cada cosa de las que vienen impresas.",
                       "El número que identifica la operación es el mismo que aparece en el estado de cuenta. Cada banco le pone otro nombre: búscalo con la lista de la derecha."),
            .Location = New Point(16, 14),
            .Size = New Size(490, 34),
            .ForeColor = Color.DimGray
        })

        ' Running vertical position. Optional rows add their height only when they are created, so
        ' nothing leaves a gap.
        Dim y As Integer = 58
        ' El folio es PRIMERO: es lo que identifica el depósito.
        Controls.Add(Etiqueta(If(esOxxo, "Autorización:", "Folio o referencia:"), y))
        txtFolio = New TextBox() With {.Location = New Point(170, y - 3), .Size = New Size(180, 24), .MaxLength = 40}
        ' En cuanto se captura, se muestra cuánto de ese depósito ya se usó.
        AddHandler txtFolio.Leave, Sub() MostrarReparto()
        Controls.Add(txtFolio)

        ' Cuándo se hizo el depósito, según el comprobante.
        y += 34
        Controls.Add(Etiqueta(If(esOxxo, "Fecha y hora del ticket:", "Fecha y hora del recibo:"), y))
        dtpOperacion = New DateTimePicker() With {
            .Location = New Point(170, y - 3), .Size = New Size(200, 24),
            .Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy HH:mm"
        }
        Controls.Add(dtpOperacion)
        Controls.Add(New Label() With {.Text = "la que dice el comprobante", .Location = New Point(378, y), .Size = New Size(160, 20), .ForeColor = Color.DimGray})

        y += 34
        ' La tienda, en el OXXO, se captura aparte porque es la que ayuda a encontrarlo en el
        ' estado de cuenta, y no va mezclada en la AUTORIZACIÓN.
        If esOxxo Then
            Controls.Add(Etiqueta("Tienda:", y))
            txtTienda = New TextBox() With {.Location = New Point(170, y - 3), .Size = New Size(330, 24), .MaxLength = 60}
            Controls.Add(txtTienda)
            y += 34
        End If

        ' Dónde cayó: la casa trabaja con varias cuentas y hay que saber cuál recibió el dinero.
        Controls.Add(Etiqueta(If(esOxxo, "Cuenta donde cayó:", "Cuenta que recibió:"), y))
        txtCuenta = New TextBox() With {.Location = New Point(170, y - 3), .Size = New Size(110, 24), .MaxLength = 20}
        Controls.Add(txtCuenta)
        Controls.Add(New Label() With {
            .Text = "últimos dígitos", .Location = New Point(288, y),
            .Size = New Size(120, 20), .ForeColor = Color.DimGray
        })

        ' Y le decimos en cuál espera que haya caído ESTA forma de pago.
        y += 26
        Dim esperada As String = "no hay cuentas dadas de alta para esta forma de pago"
        ' The first account is filled in before any receipt is read. Because PintarLectura fills
        ' the account only when it is empty, the receipt's account never overwrites this one
        ' unless the cashier clears it.
        If cuentasEsperadas.Count > 0 Then
            esperada = "Debe caer en:  " + String.Join("   ó   ",
                       cuentasEsperadas.Select(Function(c) $"···{c.Terminacion} ({c.Alias_})"))
            ' La primera cuenta de la lista la ponemos ya, en terminación: el cajero sólo la
            ' cambia si ese depósito cayó en otra.
            txtCuenta.Text = cuentasEsperadas.First().Terminacion
        End If
        Controls.Add(New Label() With {
            .Text = esperada, .Location = New Point(170, y),
            .Size = New Size(336, 18),
            .ForeColor = If(cuentasEsperadas.Count > 0, Color.SeaGreen, Color.Firebrick)
        })

        y += 30
        ' En el OXXO el concepto no existe; en una transferencia sí.
        If Not esOxxo Then
            Controls.Add(Etiqueta("Concepto que puso:", y))
            txtDescripcion = New TextBox() With {.Location = New Point(170, y - 3), .Size = New Size(330, 24), .MaxLength = 120}
            Controls.Add(txtDescripcion)
            y += 34
        End If
        Controls.Add(Etiqueta("Importe del depósito:", y))
        txtImporte = New TextBox() With {.Location = New Point(170, y - 3), .Size = New Size(110, 24)}
        ' Sólo se marca como tecleado si lo escribió el cajero, no si lo puso el sistema.
        AddHandler txtImporte.TextChanged, Sub()
                                               ' This also fires for PonerImporte writes, hence the
                                               ' guard. Once True, it stays True for the life of
                                               ' the dialog.
                                               If Not poniendoImporte Then importeTecleado = True
                                           End Sub
        Controls.Add(txtImporte)
        Controls.Add(New Label() With {
            .Text = $"lo que dice el comprobante{vbCrLf}a este cobro se le aplican ${importeDeEsteCobro:N2}",
            .Location = New Point(288, y - 4),
            .Size = New Size(250, 34), .ForeColor = Color.DimGray
        })

        ' El reparto del folio que el cajero acaba de teclear. Vacío hasta entonces.
        y += 36
        lblReparto = New Label() With {
            .Location = New Point(170, y), .Size = New Size(336, 34)
        }
        Controls.Add(lblReparto)

        ' El comprobante.
        y += 40
        Controls.Add(Etiqueta("Comprobante:", y))
        ' Pegar es la vía principal: el cajero abre la imagen y la copia, sin guardarla en el disco.
        Dim btnPegar As New Button() With {.Text = "Pegar (Ctrl+V)", .Location = New Point(170, y - 5), .Size = New Size(110, 26)}
        AddHandler btnPegar.Click, Sub() PegarDelPortapapeles()
        Controls.Add(btnPegar)
        ' Y buscar, como alternativa para cuando la imagen ya está guardada en algún lado.
        Dim btnBuscar As New Button() With {.Text = "Buscar…", .Location = New Point(286, y - 5), .Size = New Size(80, 26)}
        AddHandler btnBuscar.Click, Sub() ElegirArchivo()
        Controls.Add(btnBuscar)
        lblComprobante = New Label() With {
            .Text = "sin imagen", .Location = New Point(372, y),
            .Size = New Size(134, 20), .ForeColor = Color.Firebrick
        }
        Controls.Add(lblComprobante)
        y += 34
        ' Que se vea el comprobante que se está respaldando.
        vistaComprobante = New PictureBox() With {
            .Location = New Point(170, y), .Size = New Size(120, 120),
            .SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle
        }
        Controls.Add(vistaComprobante)
        Controls.Add(New Label() With {
            .Text = "Manda que te pasen la captura, ábrela y cópiala (Ctrl+C); aquí se pega con Ctrl+V. Es lo que dice a qué cuenta cayó el dinero.",
            .Location = New Point(298, y), .Size = New Size(208, 120), .ForeColor = Color.DimGray
        })

        y += 128
        lblAviso = New Label() With {
            .Location = New Point(16, y), .Size = New Size(490, 72),
            .ForeColor = Color.Firebrick
        }
        Controls.Add(lblAviso)

        ' Los botones van DESPUÉS del aviso, y el alto del formulario se calcula al final
        ' para que «Aceptar» y «Cancelar» queden a la vista.
        Dim yBotones As Integer = y + 78
        ' Worked example for a transfer: y goes 58→92→126→152→182→216→252→292→326→454, so yBotones
        ' is 532 and the height is 576. For OXXO the Tienda row adds 34 and the missing Concepto
        ' row removes 34, which gives the same 576.
        ClientSize = New Size(796, yBotones + 44)

        Dim btnOk As New Button() With {.Text = "Aceptar", .Location = New Point(576, yBotones), .Size = New Size(100, 30)}
        AddHandler btnOk.Click, Sub() Aceptar()
        Controls.Add(btnOk)
        AcceptButton = btnOk

        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Location = New Point(682, yBotones), .Size = New Size(100, 30), .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancelar)
        CancelButton = btnCancelar

        ' The form sees Ctrl+V before the focused control does, so the image paste works whichever
        ' box has focus.
        KeyPreview = True
        AddHandler Me.KeyDown, Sub(remitente, e)
                                   If e.Control AndAlso e.KeyCode = Keys.V Then
                                       PegarDelPortapapeles()
                                       e.Handled = True
                                   End If
                               End Sub
    End Sub

    ' Toma la imagen que el cajero tiene copiada y la guarda en un archivo temporal.
    Private Sub PegarDelPortapapeles()
        Try
            If Not Clipboard.ContainsImage() Then
                Avisar("No hay ninguna imagen copiada. Abre la captura, cópiala con Ctrl+C y vuelve a intentar.")
                Return
            End If
            Dim rutaTemporal As String
            Using imagen As Image = Clipboard.GetImage()
                If imagen Is Nothing Then
                    Avisar("No se pudo leer la imagen del portapapeles.")
                    Return
                End If
                ' The Guid makes every paste its own file, so pastes never overwrite each other. The
                ' file has to outlive the dialog because its path is handed back in RutaComprobante.
                rutaTemporal = IO.Path.Combine(
                    IO.Path.GetTempPath(), $"comprobante-{Guid.NewGuid():N}.png")
                ' The image is saved as PNG whatever its original format.
                imagen.Save(rutaTemporal, ImageFormat.Png)
            End Using
            UsarImagen(rutaTemporal, "pegada del portapapeles")
        Catch ex As Exception
            Avisar("No se pudo pegar la imagen: " & ex.Message)
        End Try
    End Sub

    ' Lee el comprobante en segundo plano y, al terminar, pinta lo que encontró.
    Private Sub LeerComprobante(ruta As String)
        ' The name is kept so the label can drop the "leyendo…" suffix once the reading is
        ' painted.
        Dim avisoPrevio = lblComprobante.Text
        lblComprobante.Text = avisoPrevio & "  ·  leyendo…"
        ' The reading runs off the UI thread; it touches controls only through BeginInvoke.
        Task.Run(
            Sub()
                Dim lectura = LectorRecibo.Leer(ruta)
                Try
                    ' The dialog may close while the reading runs. The check skips painting in
                    ' that case, and the empty Catch absorbs a close that happens between the
                    ' check and BeginInvoke.
                    If IsHandleCreated AndAlso Not IsDisposed Then
                        BeginInvoke(Sub()
                                        ' Only the reading of the image still chosen is painted.
                                        If ruta = rutaComprobante Then PintarLectura(lectura, avisoPrevio)
                                    End Sub)
                    End If
                Catch
                End Try
            End Sub)
    End Sub

    ' Lo que se llena solo: el folio y la cuenta si estaban vacíos, y el importe si el cajero
    ' no lo tecleó. Los desacuerdos con lo capturado se avisan.
    Private Sub PintarLectura(r As LectorRecibo.Lectura, comoSeLlama As String)
        lblComprobante.Text = comoSeLlama
        If Not r.Leyo Then
            If r.Motivo <> "" Then Avisar("No se pudo leer el comprobante: " & r.Motivo)
            Return
        End If

        ' A folio already typed by the cashier wins. Setting Text here doesn't raise Leave, so the
        ' split for an auto-filled folio appears only once the box is entered and left.
        If txtFolio IsNot Nothing AndAlso txtFolio.Text.Trim() = "" AndAlso r.Folio <> "" Then
            txtFolio.Text = r.Folio
        End If

        Dim avisos As New List(Of String)

        ' Si el comprobante dice otra cantidad: lo tecleado por el cajero se respeta y se avisa;
        ' lo que puso el sistema se reemplaza por el del comprobante.
        If r.Monto > 0 AndAlso txtImporte IsNot Nothing Then
            Dim tecleado As Decimal
            ' A failed parse leaves 0, so a blank box always differs from any receipt amount.
            ' Example: receipt 1,500 and an empty box, with nothing typed, means 1,500.00 is put
            ' in.
            Decimal.TryParse(txtImporte.Text.Trim(), tecleado)
            ' Differences under one centavo are treated as the same amount.
            If Math.Abs(r.Monto - tecleado) >= 0.01D Then
                If importeTecleado Then
                    avisos.Add($"⚠ EL COMPROBANTE DICE ${r.Monto:N2} y tú capturaste ${tecleado:N2}. " &
                               "Revísalo antes de guardar.")
                Else
                    PonerImporte(r.Monto)
                    avisos.Add($"⚠ EL COMPROBANTE DICE ${r.Monto:N2} y la casilla traía ${tecleado:N2}. " &
                               "Se tomó el del comprobante.")
                End If
            End If
        End If

        ' La cuenta sólo se pone sola si cuadra con las cuentas de la casa.
        If txtCuenta IsNot Nothing AndAlso txtCuenta.Text.Trim() = "" AndAlso r.CuentaDestino <> "" Then
            ' Cuadra is nullable; in an If, Nothing acts as False, so an undecided reading never
            ' fills the account.
            If r.Cuadra Then txtCuenta.Text = r.CuentaDestino
        End If

        ' Si el destino no es una cuenta de la casa, se dice.
        If r.Cuadra.HasValue Then
            If Not r.Cuadra.Value Then
                avisos.Add("⚠ ESE PAGO NO FUE A UNA CUENTA DE LA CASA (termina en " & r.CuentaDestino & "). " &
                           "Revísalo antes de guardar.")
            End If
        End If

        ' Warnings replace the summary; the summary shows only when nothing disagreed.
        If avisos.Count = 0 Then
            Avisar("Leído del comprobante: " &
                   If(r.Resumen <> "", r.Resumen, "sin datos claros"))
        Else
            Avisar(String.Join(vbCrLf, avisos))
        End If
    End Sub

    ' Pone un importe en la casilla sin que cuente como tecleado por el cajero.
    Private Sub PonerImporte(valor As Decimal)
        poniendoImporte = True
        Try
            ' "0.00" uses the current culture's decimal separator, the same one the TryParse calls
            ' read back.
            txtImporte.Text = valor.ToString("0.00")
        Finally
            ' Finally clears the flag even if the write throws, so later typing is still counted.
            poniendoImporte = False
        End Try
    End Sub

    ' Busca el archivo del comprobante en el disco.
    Private Sub ElegirArchivo()
        Using dlg As New OpenFileDialog()
            dlg.Title = "Comprobante del pago"
            dlg.Filter = "Imágenes|*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.heic|Todos los archivos|*.*"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            UsarImagen(dlg.FileName, Path.GetFileName(dlg.FileName))
        End Using
    End Sub

    ' La imagen entra por una sola vía, venga de donde venga, para que el preview y el
    ' cajero siempre vean lo mismo.
    Private Sub UsarImagen(ruta As String, comoSeLlama As String)
        ' The path counts as the receipt even if the preview below can't draw it.
        rutaComprobante = ruta
        lblComprobante.Text = comoSeLlama
        lblComprobante.ForeColor = Color.SeaGreen
        ' Clears any warning left by an earlier image or validation.
        Avisar("")

        ' Lectura del comprobante, en segundo plano.
        LeerComprobante(ruta)

        ' Lo dibujamos en el cuadro. Copiamos los bytes y soltamos el archivo, para no
        ' dejarlo tomado.
        Try
            Dim bytes = File.ReadAllBytes(ruta)
            ' The stream stays open for as long as the image that reads from it.
            Dim ms As New MemoryStream(bytes)
            ' The previous preview is disposed before it is replaced, so repeated pastes don't
            ' pile up images.
            If vistaComprobante.Image IsNot Nothing Then vistaComprobante.Image.Dispose()
            vistaComprobante.Image = Image.FromStream(ms)
        Catch
            vistaComprobante.Image = Nothing
        End Try
    End Sub

    ' La lista de cómo se ve cada forma de pago en su estado de cuenta. Vive a la derecha y
    ' siempre a la vista.
    Private Sub ConstruirGuiaDeBancos()
        Dim caja As New GroupBox() With {
            .Text = If(esOxxo, "Cómo viene en el ticket", "Cómo le dice cada banco"),
            .Location = New Point(530, 8), .Size = New Size(252, 312)
        }

        Dim lista As New ListView() With {
            .Location = New Point(10, 20), .Size = New Size(232, 214),
            .View = View.Details, .HeaderStyle = ColumnHeaderStyle.None,
            .FullRowSelect = True, .MultiSelect = False, .HideSelection = True,
            .BorderStyle = BorderStyle.None, .BackColor = SystemColors.Control
        }
        ' Column widths 106 + 122 = 228 fit inside the list's 232.
        lista.Columns.Add(If(esOxxo, "Dice", "Banco"), 106)
        lista.Columns.Add(If(esOxxo, "Es", "Cómo le dice"), 122)
        For Each fila In NombresDelFolio.Guia(esOxxo)
            lista.Items.Add(fila.Item1).SubItems.Add(fila.Item2)
        Next
        caja.Controls.Add(lista)

        caja.Controls.Add(New Label() With {
            .Text = If(esOxxo,
                       "OJO: en el ticket, «referencia» casi siempre es la CUENTA a la que se depositó, no el número de la operación. El que identifica el movimiento es la AUTORIZACIÓN.",
                       "Si no aparece con ninguno de esos nombres, en cualquier SPEI sirve la CLAVE DE RASTREO."),
            .Location = New Point(10, 242), .Size = New Size(232, 62),
            .ForeColor = If(esOxxo, Color.Firebrick, Color.DimGray)
        })

        Controls.Add(caja)
    End Sub

    Private Function Etiqueta(texto As String, y As Integer) As Label
        Return New Label() With {.Text = texto, .Location = New Point(16, y), .Size = New Size(150, 20)}
    End Function

    Private Sub Aceptar()
        ' Checks run in order: folio, image, date, amount > 0, amount ≥ this charge, the account,
        ' then the shared-deposit question. The first failure stops with the dialog still open.
        Dim folio As String = txtFolio.Text.Trim()
        If folio = "" Then
            Avisar(If(esOxxo,
                      "Captura la AUTORIZACIÓN del ticket —no la «referencia», que ahí es la cuenta—. " &
                      "Sin ella, el día que alguien reclame no hay con qué encontrar este depósito en el estado de cuenta.",
                      "Captura el folio o referencia de la operación —a la derecha está cómo le dice cada banco—. " &
                      "Sin él, el día que alguien reclame no hay con qué encontrar este pago en el estado de cuenta."))
            txtFolio.Focus()
            Return
        End If
        If rutaComprobante = "" Then
            ' Sin la imagen del comprobante no se registra.
            Avisar("Falta la imagen del comprobante. Es lo único que dice a qué cuenta " &
                   "cayó el dinero; sin ella no hay cómo notar un depósito a una cuenta " &
                   "equivocada.")
            Return
        End If

        ' La fecha del comprobante no puede ser futura.
        If dtpOperacion.Value > DateTime.Now.AddMinutes(5) Then
            Avisar("La fecha y hora del comprobante no puede ser futura. Captura la que dice el recibo.")
            dtpOperacion.Focus()
            Return
        End If

        ' El importe tiene que ser un número positivo.
        Dim importeDeposito As Decimal
        ' Zero, negative or unparsable amounts are rejected here.
        If Not Decimal.TryParse(txtImporte.Text.Trim(), importeDeposito) OrElse importeDeposito <= 0 Then
            Avisar("El importe del deposito debe ser un numero mayor que cero.")
            txtImporte.Focus()
            Return
        End If
        ' Y no puede ser menor que lo que ESTE cobro se está llevando.
        If importeDeposito < importeDeEsteCobro Then
            Avisar($"El deposito dice ${importeDeposito:N2} y a este cobro se le estan aplicando " &
                   $"${importeDeEsteCobro:N2}. Revisa el comprobante.")
            txtImporte.Focus()
            Return
        End If
        If Not CuentaCorrecta() Then
            txtCuenta.Focus()
            Return
        End If

        ' La última revisión va ANTES de cerrar el diálogo: si el cajero dice «no», el
        ' cobro vuelve sin guardar nada.
        Try
            Using cn = Datos.AbrirConexion()
                Dim reparto = ReferenciaPago.RepartoDelFolio(cn, folio)
                ' Item3 lists the earlier uses of this folio; an empty list means a first use, and
                ' no question is asked.
                If reparto.Item3.Count > 0 Then
                    ' El total del depósito: el ya registrado con ese folio o, si no lo hay,
                    ' el que capturó el cajero.
                    Dim depositoTotal As Decimal = If(reparto.Item1 > 0, reparto.Item1, importeDeposito)
                    ' Example: a registered deposit of 1,000, 700 already applied and this charge
                    ' of 400 sum to 1,100. That is over by 100, so the red question follows.
                    Dim sumado As Decimal = reparto.Item2 + importeDeEsteCobro
                    Dim lista As String = String.Join(vbCrLf, reparto.Item3.Select(Function(q) "    " & q))
                    Dim detalle As String =
                        $"El deposito {folio} ya se repartio asi:" & vbCrLf & vbCrLf &
                        lista & vbCrLf & vbCrLf &
                        $"Total del deposito:  ${depositoTotal:N2}" & vbCrLf &
                        $"Ya aplicado:         ${reparto.Item2:N2}" & vbCrLf &
                        $"Se le sumarian:      ${importeDeEsteCobro:N2}" & vbCrLf &
                        $"Quedaria en:         ${sumado:N2}" & vbCrLf & vbCrLf

                    ' Si se pasa de lo que el depósito alcanza, se pregunta con el «no» por delante.
                    If sumado > depositoTotal Then
                        ' Button2 as default means Enter answers No.
                        If MessageBox.Show(Me, detalle &
                                $"ESO ES ${sumado - depositoTotal:N2} MAS DE LO QUE DICE EL COMPROBANTE." &
                                vbCrLf & vbCrLf &
                                "O el deposito era de mas, o este cobro no le corresponde a ese " &
                                "comprobante." & vbCrLf & vbCrLf &
                                "Registrarlo de todas formas?", "Se esta aplicando de mas",
                                MessageBoxButtons.YesNo, MessageBoxIcon.Error,
                                MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                            ' Returning leaves the dialog open with nothing stored in Referencia.
                            Return
                        End If

                        ' Si alcanza, sólo se confirma que el depósito se comparte.
                    ElseIf MessageBox.Show(Me, detalle &
                            "Es normal cuando un mismo deposito paga a varios clientes." &
                            vbCrLf & vbCrLf & "Aplicarlo a este cliente tambien?",
                            "Un deposito, varios clientes",
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                        Return
                    End If
                End If
            End Using
        Catch
            ' Si la revisión falla, no estorba el cobro.
        End Try

        ' Referencia is filled only after every check has passed.
        Referencia.Folio = folio
        Referencia.FechaOperacion = dtpOperacion.Value
        Referencia.CuentaAbono = txtCuenta.Text.Trim()
        ' txtDescripcion solo existe en transferencias: en un OXXO no hay concepto.
        Referencia.Descripcion = If(txtDescripcion Is Nothing, "", txtDescripcion.Text.Trim())
        Referencia.Tienda = If(txtTienda Is Nothing, "", txtTienda.Text.Trim())

        ' A este cobro se le aplica su propio importe, no el total del depósito.
        Referencia.Importe = importeDeEsteCobro
        ' Lo que dice el depósito viaja aparte, tal como lo capturó el cajero.
        Referencia.ImporteDeposito = importeDeposito
        Referencia.RutaComprobante = rutaComprobante
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ' Revisión de la cuenta capturada: se avisa y el cajero decide.
    Private Function CuentaCorrecta() As Boolean
        Dim cuenta As String = txtCuenta.Text.Trim()
        If cuenta = "" Then Return True
        Dim v As CuentasCasa.Veredicto
        Dim deAqui As CuentaCasa
        Try
            Dim juicio = CuentasCasa.Juzgar(formaPagoId, cuenta)
            v = juicio.Item1
            deAqui = juicio.Item2
        Catch
            Return True
        End Try

        Select Case v
            Case CuentasCasa.Veredicto.Correcta, CuentasCasa.Veredicto.SinDatos
                Return True
            Case CuentasCasa.Veredicto.OtraDeLaCasa
                Return MessageBox.Show(Me,
                    $"Ese dinero cayó en {deAqui}, que es de la casa pero NO es donde cae " &
                    $"normalmente un pago de «{formaTexto}»." & vbCrLf & vbCrLf &
                    "No está perdido; sólo hay que buscarlo en esa cuenta al conciliar." & vbCrLf & vbCrLf &
                    "¿Registrarlo así?", "Cayó en otra cuenta",
                    MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes
            Case CuentasCasa.Veredicto.DadaDeBaja
                Return MessageBox.Show(Me,
                    $"Ese depósito fue a {deAqui}, que está DADA DE BAJA." & vbCrLf & vbCrLf &
                    "El banco le va a devolver el dinero al cliente: ese pago NO va a llegar. " &
                    "Antes de registrarlo, avísale y pásale la cuenta buena." & vbCrLf & vbCrLf &
                    "¿Registrarlo de todas formas?", "A una cuenta dada de baja",
                    MessageBoxButtons.YesNo, MessageBoxIcon.Error,
                    MessageBoxDefaultButton.Button2) = DialogResult.Yes
        End Select

        Dim dondeDebia As String = If(cuentasEsperadas.Count = 0, "—",
            String.Join(vbCrLf, cuentasEsperadas.Select(Function(c) "    " & c.ToString())))
        Return MessageBox.Show(Me,
            $"···{CuentasCasa.TerminacionDe(cuenta)} NO es ninguna cuenta de la casa." & vbCrLf & vbCrLf &
            "Ese dinero no llegó aquí. Revisa el comprobante: si de verdad dice esa cuenta, " &
            "el cliente depositó a otro lado y el banco se lo va a devolver." & vbCrLf & vbCrLf &
            "Donde debía caer:" & vbCrLf & dondeDebia & vbCrLf & vbCrLf &
            "¿Registrarlo de todas formas?", "Esa cuenta no es nuestra",
            MessageBoxButtons.YesNo, MessageBoxIcon.Error,
            MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ' El reparto del folio, en el momento de teclearlo: cuánto de ese depósito ya se usó y
    ' cuánto queda por aplicar.
    Private Sub MostrarReparto()
        ' Cleared first so an empty folio, a first use or a failed query never leaves an older
        ' split on screen.
        lblReparto.Text = ""
        Dim folio = txtFolio.Text.Trim()
        If folio = "" Then Return
        Try
            Using cn = Datos.AbrirConexion()
                Dim reparto = ReferenciaPago.RepartoDelFolio(cn, folio)
                If reparto.Item3.Count = 0 Then Return

                ' Si el folio ya trae el total del depósito registrado, ése es el importe.
                Dim importeDeposito As Decimal
                Decimal.TryParse(txtImporte.Text.Trim(), importeDeposito)
                ' A registered total overrides the box through PonerImporte, so it doesn't count
                ' as typed and a receipt reading may still replace it.
                If reparto.Item1 > 0 Then
                    importeDeposito = reparto.Item1
                    PonerImporte(importeDeposito)
                End If
                ' Example: a total of 1,000 with 700 used leaves 300. With this charge at 400 the
                ' line turns red.
                Dim resto = importeDeposito - reparto.Item2
                lblReparto.Text = $"Este deposito ya se uso: ${reparto.Item2:N2} en {reparto.Item3.Count} cliente(s)." & vbCrLf &
                                  $"Quedan ${resto:N2} por aplicar."
                lblReparto.ForeColor = If(resto >= importeDeEsteCobro, Color.SeaGreen, Color.Firebrick)
            End Using
        Catch
            ' Si falla la consulta, se revisará al registrar: no estorbamos al cajero.
        End Try
    End Sub

    Private Sub Avisar(texto As String)
        lblAviso.Text = texto
    End Sub

End Class
