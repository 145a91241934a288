' Dialog that lets the user tick paid receipts of one client, pick the method they should have had
' and give a reason. A live summary shows how the day's cash total would change. The constructor
' builds the controls and loads data at once: the paid receipts come from
' CorreccionFormaPago.Cobrados, plus the list of usable methods. Recalcular runs on every tick and
' method change. Pedir asks for a folio and photo through referenciaPagoDialogo when the new
' method needs one, then calls Aplicar and uploads the photo only after that call returns.
Imports MySql.Data.MySqlClient

''' <summary> Corrige la forma de pago de uno o varios recibos que ya están cobrados,
''' cuando el cobro se capturó con la forma equivocada.</summary>
Public Class correccionFormaDialogo : Inherits Form

    Private ReadOnly clienteId As Integer
    Private ReadOnly clienteNombre As String

    Private rejilla As DataGridView
    Private cboForma As ComboBox
    Private cboMotivo As ComboBox
    Private lblResumen As Label
    Private btnPedir As Button
    ''' <summary>
    ''' The captured folio and photo stay in this field between clicks on Pedir. Recalcular reads it
    ''' to show whether proof is already captured.
    ''' </summary>
    Private respaldo As ReferenciaDePago

    Public Sub New(ByVal id As Integer, ByVal nombre As String)
        clienteId = id
        clienteNombre = nombre
        ' Construir queries the database, so creating the dialog already opens a connection.
        Construir()
    End Sub

    Private Sub Construir()
        Text = "Corregir la forma de pago"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(700, 520)

        Controls.Add(New Label With {
            .Text = clienteNombre,
            .Location = New Point(16, 14), .Size = New Size(668, 22),
            .Font = New Font(Font.FontFamily, 11, FontStyle.Bold)})

        Controls.Add(New Label With {
            .Text = "Señala los recibos que quedaron con la forma equivocada:",
            .Location = New Point(16, 42), .Size = New Size(500, 18)})

        rejilla = New DataGridView With {
            .Location = New Point(16, 64), .Size = New Size(668, 190),
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Controls.Add(rejilla)

        Controls.Add(New Label With {
            .Text = "Debió quedar como:", .Location = New Point(16, 266), .Size = New Size(200, 18)})
        ' DropDownList limits the choice to the loaded methods. The handler is attached before
        ' Cargar binds the list, so setting DataSource fires Recalcular once.
        cboForma = New ComboBox With {
            .Location = New Point(16, 286), .Size = New Size(330, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList}
        AddHandler cboForma.SelectedIndexChanged, AddressOf Recalcular
        Controls.Add(cboForma)

        Controls.Add(New Label With {
            .Text = "Motivo (obligatorio):", .Location = New Point(16, 320), .Size = New Size(300, 18)})
        ' DropDown style lets the user type any reason. The listed phrases are only suggestions.
        cboMotivo = New ComboBox With {
            .Location = New Point(16, 340), .Size = New Size(668, 24),
            .DropDownStyle = ComboBoxStyle.DropDown}
        cboMotivo.Items.AddRange({
            "Se capturó en efectivo pero el pago entró por transferencia",
            "Se capturó como transferencia pero el cliente pagó en efectivo",
            "El cliente trajo el comprobante después",
            "Error de captura al cobrar"})
        Controls.Add(cboMotivo)

        lblResumen = New Label With {.Location = New Point(16, 374), .Size = New Size(668, 78)}
        Controls.Add(lblResumen)

        btnPedir = New Button With {
            .Text = "Corregir y avisar", .Location = New Point(16, 462), .Size = New Size(400, 40)}
        AddHandler btnPedir.Click, AddressOf Pedir
        Controls.Add(btnPedir)
        Dim btnCerrar As New Button With {
            .Text = "Cerrar", .Location = New Point(594, 462), .Size = New Size(90, 40),
            .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCerrar)
        CancelButton = btnCerrar

        ' Cargar runs last because it fills rejilla, cboForma and lblResumen, which must already
        ' exist.
        Cargar()
    End Sub

    Private Sub Cargar()
        Using conn = Datos.AbrirConexion()
            ' lc_time_names is a MySQL session variable. It must be set on this same connection
            ' before Cobrados for the %M month names to come out in Spanish.
            Datos.Ejecutar(conn, "SET lc_time_names = 'es_MX'", Nothing)
            Dim t = CorreccionFormaPago.Cobrados(conn, clienteId)
            ' The corregir column exists only in memory. AcceptChanges leaves every row in the
            ' Unchanged state after the False defaults are set.
            t.Columns.Add("corregir", GetType(Boolean))
            For Each r As DataRow In t.Rows
                r("corregir") = False
            Next
            t.AcceptChanges()

            ' With AutoGenerateColumns off, only these five columns show. id and forma_id stay in
            ' the rows, where Señalados and Recalcular read them.
            rejilla.AutoGenerateColumns = False
            rejilla.Columns.Clear()
            rejilla.Columns.Add(New DataGridViewCheckBoxColumn With {
                .Name = "corregir", .DataPropertyName = "corregir", .HeaderText = "",
                .Width = 34, .AutoSizeMode = DataGridViewAutoSizeColumnMode.None})
            rejilla.Columns.Add(New DataGridViewTextBoxColumn With {
                .DataPropertyName = "mes_que_cubre", .HeaderText = "Mes que cubre", .ReadOnly = True})
            rejilla.Columns.Add(New DataGridViewTextBoxColumn With {
                .DataPropertyName = "fecha_pago", .HeaderText = "Se cobró el", .ReadOnly = True})
            rejilla.Columns.Add(New DataGridViewTextBoxColumn With {
                .DataPropertyName = "cantidad", .HeaderText = "Importe", .ReadOnly = True,
                .DefaultCellStyle = New DataGridViewCellStyle With {
                    .Format = "C2", .Alignment = DataGridViewContentAlignment.MiddleRight}})
            rejilla.Columns.Add(New DataGridViewTextBoxColumn With {
                .DataPropertyName = "forma", .HeaderText = "Quedó como", .ReadOnly = True})
            rejilla.DataSource = t

            ' UPPER makes the exclusions case-insensitive. Any method whose description contains
            ' BAJA, CANCELADA or NO CARGADA is left out.
            Dim formas = Datos.Consultar(conn,
                "SELECT id, descripcion FROM formapagos
                  WHERE UPPER(descripcion) NOT LIKE '%BAJA%'
                    AND UPPER(descripcion) NOT LIKE '%CANCELADA%'
                    AND UPPER(descripcion) NOT LIKE '%NO CARGADA%'
                  ORDER BY descripcion", Nothing)
            cboForma.DisplayMember = "descripcion"
            cboForma.ValueMember = "id"
            cboForma.DataSource = formas
        End Using
        ' A checkbox edit normally commits only when the cell loses focus. Committing on dirty
        ' makes CellValueChanged, and so Recalcular, fire on each click.
        AddHandler rejilla.CurrentCellDirtyStateChanged,
            Sub()
                If rejilla.IsCurrentCellDirty Then rejilla.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End Sub
        AddHandler rejilla.CellValueChanged, AddressOf Recalcular
        Recalcular(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Reads the ticks from the bound DataTable, not from grid cells. A DBNull value counts as
    ''' unticked.
    ''' </summary>
    Private Function Señalados() As List(Of DataRow)
        Dim lista As New List(Of DataRow)
        Dim t = TryCast(rejilla.DataSource, DataTable)
        If t Is Nothing Then Return lista
        For Each r As DataRow In t.Rows
            If Not IsDBNull(r("corregir")) AndAlso CBool(r("corregir")) Then lista.Add(r)
        Next
        Return lista
    End Function

    Private Sub Recalcular(ByVal sender As Object, ByVal e As EventArgs)
        Dim señal = Señalados()
        If señal.Count = 0 Then
            btnPedir.Enabled = False
            lblResumen.ForeColor = Color.DimGray
            lblResumen.Text = "Señala al menos un recibo."
            Return
        End If
        Dim total = señal.Sum(Function(f) Convert.ToDecimal(f("cantidad")))
        ' While the method list has no selection the value is 0.
        Dim nueva = If(cboForma.SelectedValue Is Nothing, 0, CInt(cboForma.SelectedValue))
        Dim nombre = If(cboForma.Text, "")
        btnPedir.Enabled = True
        lblResumen.ForeColor = Color.Black
        Dim texto = señal.Count.ToString() & " recibo(s) por " & total.ToString("C2") &
            " pasan a «" & nombre & "»."
        ' For example, 300 cash plus 200 transfer moved to transfer shows the cash dropping by
        ' 300. The same receipts moved to cash show it rising by 500 − 300 = 200. If every ticked
        ' receipt is already cash and the new method is cash, no cash line is added.
        Dim antesAFectivo = señal.Any(
            Function(f) Not ReferenciaPago.RequiereReferencia(CInt(f("forma_id"))))
        Dim despuesAFectivo = Not ReferenciaPago.RequiereReferencia(nueva)
        Dim efectivoAntes = señal.Where(
            Function(f) Not ReferenciaPago.RequiereReferencia(CInt(f("forma_id")))).Sum(
            Function(f) Convert.ToDecimal(f("cantidad")))
        ' Cash drops by the cash portion when any ticked receipt was cash and the new method
        ' needs a reference. It rises by the non-cash portion when the new method is cash.
        If antesAFectivo AndAlso Not despuesAFectivo Then
            texto &= vbCrLf & "El efectivo de ese día BAJA " & efectivoAntes.ToString("C2") &
                ": ese dinero no está en el cajón, está en el banco."
        ElseIf despuesAFectivo AndAlso efectivoAntes <> total Then
            texto &= vbCrLf & "El efectivo de ese día SUBE " &
                (total - efectivoAntes).ToString("C2") & ": ese dinero sí está en el cajón."
        End If
        ' If a folio has not been captured yet, the summary warns that one will be asked for. If
        ' it has, the summary shows it and whether a photo came with it.
        If ReferenciaPago.RequiereReferencia(nueva) Then
            If respaldo Is Nothing OrElse respaldo.Folio = "" Then
                texto &= vbCrLf & vbCrLf & "Al corregir se te va a pedir el folio y la foto " &
                    "del comprobante: sin eso, la corrección sería sólo un cambio de opinión " &
                    "sobre un dinero que ya se contó."
            Else
                texto &= vbCrLf & vbCrLf & "Respaldo capturado: folio " & respaldo.Folio &
                    If(respaldo.RutaComprobante <> "", "  ·  con foto", "  ·  SIN foto")
            End If
        End If
        lblResumen.Text = texto
    End Sub

    Private Sub Pedir(ByVal sender As Object, ByVal e As EventArgs)
        Dim señal = Señalados()
        If señal.Count = 0 Then Return
        ' This assumes the method list has a selection, since the list is loaded when the dialog
        ' opens.
        Dim nueva = CInt(cboForma.SelectedValue)
        Dim motivo = cboMotivo.Text.Trim()
        ' This requires at least five characters after trimming, which is stricter than Aplicar's
        ' non-blank check.
        If motivo.Length < 5 Then
            MessageBox.Show(Me, "Escribe el motivo. Es lo que después explica por qué ese " &
                "recibo cambió de forma de pago.",
                "Falta el motivo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cboMotivo.Focus()
            Return
        End If
        Dim total = señal.Sum(Function(f) Convert.ToDecimal(f("cantidad")))

        ' Cancelling the reference dialog stops here, before any database work, and respaldo keeps
        ' whatever it held before.
        If ReferenciaPago.RequiereReferencia(nueva) Then
            Using ventana As New referenciaPagoDialogo(CInt(clienteId.ToString()), clienteNombre,
                    ReferenciaPago.DescripcionForma(nueva), total, nueva)
                If ventana.ShowDialog(Me) <> DialogResult.OK Then
                    MessageBox.Show(Me, "No se corrigió: decir que un pago entró por " &
                        ReferenciaPago.DescripcionForma(nueva) & " sin su respaldo es justo " &
                        "lo que se está tratando de arreglar.",
                        "Corrección", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                respaldo = ventana.Referencia
            End Using
        End If

        Try
            Dim comprobantePara = 0
            Dim solicitud As Integer
            ' The connection is opened only for Aplicar. The photo upload below runs after it is
            ' closed and outside the transaction.
            Using conn = Datos.AbrirConexion()
                solicitud = CorreccionFormaPago.Aplicar(conn, clienteId, clienteNombre,
                    señal.Select(Function(f) CInt(f("id"))), nueva, respaldo, motivo, comprobantePara)
            End Using

            ' The photo goes to the first reference id that Aplicar reported, and only after the
            ' correction has been committed.
            If comprobantePara > 0 AndAlso respaldo IsNot Nothing AndAlso respaldo.RutaComprobante <> "" Then
                ComprobantePago.Subir(comprobantePara, respaldo.RutaComprobante)
            End If

            MessageBox.Show(Me, "Corregido (folio " & solicitud.ToString() & ")." & vbCrLf & vbCrLf &
                señal.Count.ToString() & " recibo(s) por " & total.ToString("C2") &
                " quedaron como «" & ReferenciaPago.DescripcionForma(nueva) & "», con su folio " &
                "y su comprobante." & vbCrLf & vbCrLf &
                "Cambia el corte de caja de ese día, así que se avisa por Telegram con el " &
                "detalle y con el botón para revertirlo. No hay que esperar a nadie; si el " &
                "aviso no puede salir ahora, sale en cuanto se pueda." & vbCrLf & vbCrLf &
                "Ya NO hace falta el movimiento de caja a mano para cuadrar el corte: eso era " &
                "el parche.",
                "Forma de pago corregida", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Setting DialogResult to OK lets the caller tell a finished correction from a dialog
            ' closed with Cerrar.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo corregir", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
