Imports MySql.Data.MySqlClient

''' <summary>
''' Concilia los pagos contra el estado de cuenta.
'''
''' Cada pago trae al lado el movimiento que el banco reporta, y por debajo el
''' comprobante que subió el cajero (la prueba).
'''
''' La agrupación es por FOLIO: si una transferencia se capturó como pago de
''' varios meses, en el banco es un solo movimiento y se cotejan todos los
''' recibos de un jalón.
''' </summary>
Public Class conciliacionBancaria
    Inherits Form

    Private Const DiasAlarmaBanco As Integer = 3
    Private Const DiasAlarmaOxxo As Integer = 4

    Private tabs As TabControl
    Private dgvBanco As DataGridView
    Private dgvOxxo As DataGridView
    Private lblEncabezado As Label
    Private lblPie As Label
    Private btnConciliar As Button

    ' Los botones van en un grupo alineado a la derecha contra un margen.
    Private Const Margen As Integer = 16
    Private Const AnchoVer As Integer = 138
    Private Const AnchoConciliar As Integer = 200
    Private Const AnchoActualizar As Integer = 90

    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Text = "Conciliación bancaria"
        ClientSize = New Size(1020, 560)
        StartPosition = FormStartPosition.CenterParent

        ' El grupo arranca ya alineado contra el margen derecho con el ancho
        ' fijo con que queda una vez instalados sus botones.
        Dim anchoBotones As Integer = 444
        ' The group's width must equal the right edge of its last button: 354 + 90 = 444. At the
        ' starting width of 1020 the group's left edge is 1020 - 16 - 444 = 560. Its right anchor
        ' keeps it against the margin when the form is resized.
        Dim barra As New Panel() With {
            .Location = New Point(ClientSize.Width - Margen - anchoBotones, 10),
            .Size = New Size(anchoBotones, 34),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        Controls.Add(barra)

        ' El encabezado recibe el ancho sobrante, que queda determinado por
        ' donde asentó el grupo, para que el texto nunca le caiga encima.
        Dim anchoLabel As Integer = barra.Left - 32
        ' With the group at 560, this gives 560 - 32 = 528, so the label spans 16 to 544 and
        ' leaves a 16-pixel gap before the buttons.
        lblEncabezado = New Label() With {
            .Location = New Point(16, 14),
            .Size = New Size(anchoLabel, 22),
            .Font = New Font(Font, FontStyle.Bold),
            .AutoEllipsis = True,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblEncabezado)

        Controls.Add(New Label() With {
            .Text = "Pagos que no entraron en efectivo y todavía no se han " &
                    "cotejado contra el estado de cuenta.",
            .Location = New Point(16, 36),
            .Size = New Size(anchoLabel, 20),
            .AutoEllipsis = True,
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })

        Dim btnVer As New Button() With {
            .Text = "Ver comprobante",
            .Location = New Point(0, 2),
            .Size = New Size(AnchoVer, 30)
        }
        AddHandler btnVer.Click, Sub() VerComprobante()
        barra.Controls.Add(btnVer)

        btnConciliar = New Button() With {
            .Text = "Marcar como visto en el banco",
            .Location = New Point(146, 2),
            .Size = New Size(AnchoConciliar, 30),
            .Enabled = False
        }
        AddHandler btnConciliar.Click, Sub() Conciliar()
        barra.Controls.Add(btnConciliar)

        ' Each button starts 8 pixels after the previous one: 138 + 8 = 146, then 146 + 200 + 8 =
        ' 354. Changing any width means moving the buttons to its right and changing anchoBotones.
        Dim actualizar As New Button() With {
            .Text = "Actualizar",
            .Location = New Point(354, 2),
            .Size = New Size(AnchoActualizar, 30)
        }
        AddHandler actualizar.Click, Sub() Cargar()
        barra.Controls.Add(actualizar)

        dgvBanco = NuevaCuadricula()
        dgvOxxo = NuevaCuadricula()

        Dim tabBanco As New TabPage("Transferencias y depósitos")
        tabBanco.Controls.Add(dgvBanco)
        Dim tabOxxo As New TabPage("Pagos en OXXO")
        tabOxxo.Controls.Add(dgvOxxo)

        tabs = New TabControl() With {
            .Location = New Point(16, 62),
            .Size = New Size(988, 420),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        tabs.TabPages.Add(tabBanco)
        tabs.TabPages.Add(tabOxxo)
        ' Switching tabs recomputes the header, the footer and the button from the newly shown
        ' grid's own rows and selection.
        AddHandler tabs.SelectedIndexChanged, Sub() ActualizarResumen()
        Controls.Add(tabs)

        lblPie = New Label() With {
            .Location = New Point(16, 494),
            .Size = New Size(988, 40),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblPie)
    End Sub

    Private Function NuevaCuadricula() As DataGridView
        Dim dgv As New DataGridView() With {
            .Dock = DockStyle.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        ' This handler reads btnConciliar, so the grids must be built after that button exists;
        ' built earlier, the first selection change would hit a null button. It checks the active
        ' tab's grid, not the grid that raised the event.
        AddHandler dgv.SelectionChanged, Sub() btnConciliar.Enabled = FolioSeleccionado() <> ""
        AddHandler dgv.CellDoubleClick, Sub() VerComprobante()
        ' Las filas se regeneran al mostrarse por primera vez o al ordenar; se repinta cada vez.
        AddHandler dgv.DataBindingComplete, Sub() PintarVeredicto(dgv)
        Return dgv
    End Function

    Private Sub conciliacionBancaria_Load(sender As Object, e As EventArgs) Handles Me.Load
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            Dim tabla As DataTable
            Using cnn As MySqlConnection = Datos.AbrirConexion()
                tabla = ReferenciaPago.Pendientes(cnn)
            End Using

            ' Un solo SELECT y dos vistas: así el botón Actualizar refresca las
            ' dos pestañas de golpe y no hay consultas con filtros
            ' independientes que puedan desfasarse.
            dgvBanco.DataSource = New DataView(tabla) With {.RowFilter = "es_oxxo = 0"}
            dgvOxxo.DataSource = New DataView(tabla) With {.RowFilter = "es_oxxo = 1"}

            ' Columns are generated when the DataSource is set, and PintarVeredicto walks the
            ' bound rows. Formatting and painting must therefore come after binding.
            DarFormato(dgvBanco, esOxxo:=False)
            DarFormato(dgvOxxo, esOxxo:=True)
            PintarVeredicto(dgvBanco)
            PintarVeredicto(dgvOxxo)
            ActualizarResumen()
        Catch ex As Exception
            ' On failure the grids keep whatever they showed before, and the header keeps this
            ' message because ActualizarResumen is not reached.
            lblEncabezado.Text = "No se pudo cargar: " & ex.Message
        End Try
    End Sub

    Private Sub DarFormato(rejilla As DataGridView, esOxxo As Boolean)
        With rejilla
            ' Every step first checks the column, so formatting tolerates a query that omits any
            ' of these columns.
            If .Columns.Contains("id") Then .Columns("id").Visible = False
            If .Columns.Contains("es_oxxo") Then .Columns("es_oxxo").Visible = False
            If .Columns.Contains("folio") Then
                .Columns("folio").HeaderText = If(esOxxo, "No. de autorización", "Folio / referencia")
            End If
            If .Columns.Contains("fecha_operacion") Then
                .Columns("fecha_operacion").HeaderText = If(esOxxo, "Fecha del ticket", "Fecha de operación")
            End If
            If .Columns.Contains("cliente") Then .Columns("cliente").HeaderText = "Cliente"
            If .Columns.Contains("cuenta_abono") Then .Columns("cuenta_abono").HeaderText = "Cuenta"
            If .Columns.Contains("capturado") Then .Columns("capturado").HeaderText = "Capturado"
            If .Columns.Contains("usuario") Then .Columns("usuario").HeaderText = "Quién cobró"
            If .Columns.Contains("dias") Then .Columns("dias").HeaderText = "Días"

            ' La forma de pago y el concepto sólo aplican al banco; en el OXXO
            ' se muestra la tienda.
            If .Columns.Contains("forma") Then
                .Columns("forma").HeaderText = "Forma"
                .Columns("forma").Visible = Not esOxxo
            End If
            If .Columns.Contains("descripcion") Then
                .Columns("descripcion").HeaderText = "Concepto que puso"
                .Columns("descripcion").Visible = Not esOxxo
            End If
            If .Columns.Contains("tienda") Then
                .Columns("tienda").HeaderText = "Tienda"
                .Columns("tienda").Visible = esOxxo
                If esOxxo Then
                    Try
                        ' Columns("cliente") throws when that column is absent; the Try keeps that
                        ' case from aborting the rest of the formatting.
                        .Columns("tienda").DisplayIndex = .Columns("cliente").DisplayIndex + 1
                    Catch
                        ' El orden es adorno: que no truene el formato por eso.
                    End Try
                End If
            End If

            If .Columns.Contains("importe") Then
                .Columns("importe").HeaderText = "Importe"
                ' "C2" uses the current culture's currency symbol and two decimals.
                .Columns("importe").DefaultCellStyle.Format = "C2"
                .Columns("importe").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If

            If .Columns.Contains("cayo_en") Then .Columns("cayo_en").HeaderText = "Cayó en"
            If .Columns.Contains("cuenta_ok") Then .Columns("cuenta_ok").HeaderText = "¿Nuestra?"
            If .Columns.Contains("con_imagen") Then .Columns("con_imagen").HeaderText = "Imagen"

            If .Columns.Contains("comprobante") Then .Columns("comprobante").Visible = False

            If .Columns.Contains("fecha_operacion") Then .Columns("fecha_operacion").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"

        End With
    End Sub

    ''' <summary>
    ''' Hace visible de un vistazo el veredicto del banco: en rojo los pagos a
    ''' una cuenta que no es de la empresa o dada de baja, y marcadas en
    ''' amarillo las filas a las que les falta la imagen del comprobante.
    ''' </summary>
    Private Sub PintarVeredicto(rejilla As DataGridView)
        For Each fila As DataGridViewRow In rejilla.Rows
            Dim cuentaOk As String = ""
            If rejilla.Columns.Contains("cuenta_ok") AndAlso fila.Cells("cuenta_ok").Value IsNot Nothing Then
                cuentaOk = Convert.ToString(fila.Cells("cuenta_ok").Value)
            End If
            ' Red takes precedence: a row with a foreign or closed account that also lacks its
            ' image shows only the red. Only these exact texts trigger it; any other value, null
            ' included, keeps the default colors.
            If cuentaOk = "NO ES NUESTRA" OrElse cuentaOk = "DADA DE BAJA" Then
                fila.DefaultCellStyle.BackColor = Color.MistyRose
                fila.DefaultCellStyle.ForeColor = Color.Firebrick
            ElseIf rejilla.Columns.Contains("con_imagen") AndAlso
                   Convert.ToString(fila.Cells("con_imagen").Value) = "FALTA" Then
                fila.DefaultCellStyle.BackColor = Color.LemonChiffon
            End If
        Next
    End Sub

    ''' <summary>
    ''' Muestra el comprobante que subió el cajero: la prueba de a qué cuenta
    ''' fue el dinero. La imagen se trae de la caja del rack.
    ''' </summary>
    Private Sub VerComprobante()
        Dim rejilla As DataGridView = If(TabDeOxxo(), dgvOxxo, dgvBanco)
        If rejilla.CurrentRow Is Nothing Then Return

        Dim clave As String = ""
        ' A missing "comprobante" column, a null value and an empty value all end up as "" and get
        ' the no-image message.
        Try
            clave = Convert.ToString(rejilla.CurrentRow.Cells("comprobante").Value)
        Catch
        End Try

        If clave = "" Then
            MessageBox.Show(Me,
                "Ese pago no tiene imagen del comprobante." & vbCrLf & vbCrLf &
                "Se capturó antes de que la imagen fuera obligatoria, o no se pudo " &
                "subir. Sin ella no hay cómo saber a qué cuenta fue el dinero.",
                "Comprobante", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim imagen = ComprobantePago.Imagen(clave)
        If imagen Is Nothing Then
            MessageBox.Show(Me,
                "No se pudo traer la imagen." & vbCrLf & vbCrLf &
                "La caja del rack puede estar apagada o sin red. La imagen no se " &
                "perdió: está allá.",
                "Comprobante", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Using visor As New Form() With {
                .Text = "Comprobante",
                .StartPosition = FormStartPosition.CenterParent,
                .ClientSize = New Size(640, 800),
                .MinimizeBox = False
            }
            visor.Controls.Add(New PictureBox() With {
                .Dock = DockStyle.Fill,
                .SizeMode = PictureBoxSizeMode.Zoom,
                .Image = imagen
            })
            visor.ShowDialog(Me)
        End Using
        ' Disposing the form disposes the PictureBox but not its Image, so the bitmap is released
        ' here, after the dialog closes.
        imagen.Dispose()
    End Sub

    ''' <summary>
    ''' Dice de un vistazo cuánto está pendiente de cotejar y si hay que
    ''' alarmar por algo estancado. Los días de la alarma son de antigüedad
    ''' real: un depósito de OXXO que hoy no aparece es normal, por el corte de
    ''' caja; una transferencia, en cambio, en tres días ya no va a caer.
    ''' </summary>
    Private Sub ActualizarResumen()
        Dim esOxxo As Boolean = TabDeOxxo()
        ' Before the first successful load there is no DataView. Returning here keeps any
        ' load-error text in the header.
        Dim vista = TryCast(RejillaActiva().DataSource, DataView)
        If vista Is Nothing Then Return
        Dim visibles As List(Of DataRow) = vista.Cast(Of DataRowView)().Select(Function(v) v.Row).ToList()

        ' Rows with a null importe are left out of the total but still counted as receipts. For
        ' example, 500, 500 and null give a total of 1000 in 3 receipts.
        Dim total As Decimal = If(visibles.Count = 0, 0D,
                                  visibles.Where(Function(f) Not f.IsNull("importe")).Sum(Function(f) Convert.ToDecimal(f("importe"))))
        ' En el banco lo medido no son renglones sino folios: un folio agrupa
        ' varias mensualidades y es un solo movimiento que se cotejó junto.
        Dim movimientos As Integer = visibles.Select(Function(f) Convert.ToString(f("folio"))).Distinct().Count()
        Dim tipo As String = If(esOxxo, "depósito(s) en OXXO", "movimiento(s)")

        lblEncabezado.Text =
            If(visibles.Count = 0,
               If(esOxxo, "No hay depósitos de OXXO pendientes de conciliar.",
                  "No hay transferencias pendientes de conciliar."),
               $"{movimientos} {tipo} sin cotejar, en {visibles.Count} recibo(s). Total: {total:C2}")

        Dim alarma As Integer = If(esOxxo, DiasAlarmaOxxo, DiasAlarmaBanco)
        ' The day count must reach the threshold, and a null count is never late. A receipt at 3
        ' days is late on the bank tab (3) but not on the OXXO tab (4).
        Dim atrasados As Integer = visibles.AsEnumerable().Count(Function(f)
                                                      Return Not f.IsNull("dias") AndAlso
                                                             Convert.ToInt32(f("dias")) >= alarma
                                                  End Function)

        If atrasados = 0 Then
            lblPie.Text = If(esOxxo,
                "El depósito hecho en caja no se abona hasta el día hábil " &
                "siguiente: que hoy no aparezca es normal.",
                "Se concilia por folio: si un movimiento cubrió varios meses, " &
                "se cotejan todos sus recibos de una vez.")
            lblPie.ForeColor = Color.DimGray
        Else
            ' The bank text spells out three days in words; it matches DiasAlarmaBanco only while
            ' that constant stays at 3.
            lblPie.Text = $"OJO: {atrasados} recibo(s) llevan {alarma} días o más sin aparecer en el banco. " &
                          If(esOxxo,
                             "Un depósito de OXXO que no se abona en ese plazo hay que buscarlo con el ticket en la mano.",
                             "Una transferencia que no se refleja en tres días casi siempre es que no se hizo.")
            lblPie.ForeColor = Color.Firebrick
        End If

        btnConciliar.Enabled = FolioSeleccionado() <> ""
    End Sub

    Private Function TabDeOxxo() As Boolean
        ' Index 1 is the OXXO tab only because it is added second. The null check covers calls
        ' made before the TabControl is built.
        Return tabs IsNot Nothing AndAlso tabs.SelectedIndex = 1
    End Function

    Private Function RejillaActiva() As DataGridView
        Return If(TabDeOxxo(), dgvOxxo, dgvBanco)
    End Function

    Private Function FolioSeleccionado() As String
        Dim rejilla As DataGridView = RejillaActiva()
        ' A grid can keep a current row with nothing selected; that counts as no selection, and
        ' the button stays disabled.
        If rejilla Is Nothing OrElse rejilla.CurrentRow Is Nothing OrElse
           rejilla.SelectedRows.Count = 0 Then Return ""
        Dim vista = TryCast(rejilla.CurrentRow.DataBoundItem, DataRowView)
        ' A row with no folio column or a null folio yields "", so it can neither enable nor
        ' trigger a conciliation.
        If vista Is Nothing OrElse Not vista.Row.Table.Columns.Contains("folio") Then Return ""
        Return Convert.ToString(vista.Row("folio"))
    End Function

    ''' <summary>
    ''' Marca un pago (o todos los meses cubiertos por un mismo depósito) como
    ''' cotejado contra el estado de cuenta, con una nota opcional.
    ''' </summary>
    Private Sub Conciliar()
        Dim folio As String = FolioSeleccionado()
        If folio = "" Then Exit Sub
        ' The read-only check comes after a folio is known and before any confirmation, so a
        ' blocked user sees no dialogs.
        If Sesion.BloqueadoPorSoloConsulta(Me, "conciliar pagos") Then Exit Sub

        Dim respuesta = MessageBox.Show(Me,
            $"Se va a marcar el folio {folio} como visto en el estado de cuenta." &
            vbCrLf & vbCrLf &
            "Si ese movimiento cubrió varios meses, se cotejan todos sus recibos " &
            "de una vez: en el banco es un solo movimiento." & vbCrLf & vbCrLf &
            "Queda registrado con tu usuario. ¿Continuar?",
            "Conciliar", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If respuesta <> DialogResult.Yes Then Exit Sub

        ' InputBox returns an empty string on Cancel as well as on an empty entry, so Cancel here
        ' still goes ahead, just with no note.
        Dim nota As String = InputBox(
            $"Nota de la conciliación del folio {folio} (opcional):",
            "Conciliar", "").Trim()

        Try
            Dim afectados As Integer
            Using cnn As MySqlConnection = Datos.AbrirConexion()
                afectados = ReferenciaPago.Conciliar(cnn, folio, nota)
            End Using
            MessageBox.Show(Me,
                $"Folio {folio} conciliado: {afectados} recibo(s) marcados.",
                "Conciliar", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Reloading rebuilds both views, which drops the current selection and re-evaluates
            ' the button.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo conciliar: " & ex.Message, "Conciliar",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
