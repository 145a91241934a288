' Modal dialog, built entirely in code, for adding or editing one device of a client: a
' description, a brand and model picked from catalog combos, an IP and an optional MAC. The
' constructor keeps the device being edited (Nothing means adding) and builds the controls. Load
' fills the brand list from the database and, when editing, preloads the fields. Any change of
' brand reloads the model list. Accept validates the fields and sets OK only when every check
' passes, and the caller then reads the result through the read-only properties, which read the
' controls live.
Imports System.Windows.Forms

Public Class AparatoDeClienteDialogo

    ''' <summary>
    ''' Nothing means add mode; it sets the title and decides whether Load preloads the fields.
    ''' </summary>
    Private ReadOnly original As EquipoCliente

    ''' <summary>Qué es el aparato dentro de la instalación; es lo que lo distingue de los
    ''' otros equipos del mismo cliente en la lista y en el diagnóstico a simple vista.</summary>
    Public ReadOnly Property NombreAparato As String
        Get
            Return txtNombre.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property Ip As String
        Get
            Return txtIp.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property Mac As String
        Get
            ' Normalized on every read; when the box has text but this returns empty, Aceptar
            ' treats the MAC as invalid.
            Return MikrotikServicio.NormalizarMac(txtMac.Text)
        End Get
    End Property

    Public ReadOnly Property MarcaId As Integer
        Get
            ' Gives 0 when no brand is selected, so 0 means "no brand" throughout the class.
            Return ValorEntero(cboMarca)
        End Get
    End Property

    Public ReadOnly Property ModeloId As Integer
        Get
            Return ValorEntero(cboModelo)
        End Get
    End Property

    ''' <summary>
    ''' Only set by the constructor and handed back unchanged; no control edits it.
    ''' </summary>
    Private _Orden As Integer
    Public ReadOnly Property Orden As Integer
        Get
            Return _Orden
        End Get
    End Property

    ''' <summary>
    ''' The client name goes only into Tag, and this class never reads it again.
    ''' </summary>
    Public Sub New(aparato As EquipoCliente, nombreCliente As String, ordenAparato As Integer)
        original = aparato
        _Orden = ordenAparato
        ConstruirInterfaz()
        Text = If(aparato Is Nothing, "Agregar equipo", "Editar equipo")
        Tag = nombreCliente
    End Sub

    Private Sub ConstruirInterfaz()
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New System.Drawing.Size(440, 250)

        ' Qué es, antes que nada: aquí va el aparato del cliente.
        Controls.Add(New Label With {
            .Text = "Qué es:",
            .Location = New Drawing.Point(16, 20),
            .Size = New Drawing.Size(90, 20)})
        txtNombre = New TextBox With {
            .Location = New Drawing.Point(112, 17),
            .Size = New Drawing.Size(180, 24),
            .MaxLength = 60}
        Controls.Add(txtNombre)
        Controls.Add(New Label With {
            .Text = "Antena, MikroTik, Switch…",
            .Location = New Drawing.Point(300, 20),
            .Size = New Drawing.Size(130, 20),
            .ForeColor = Drawing.Color.DimGray})

        ' Marca y modelo. No se escribe a mano el modelo: Catálogo de equipos, en Red.
        Controls.Add(New Label With {
            .Text = "Marca:",
            .Location = New Drawing.Point(16, 56),
            .Size = New Drawing.Size(90, 20)})
        cboMarca = New ComboBox With {
            .Location = New Drawing.Point(112, 53),
            .Size = New Drawing.Size(200, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Reloads models with 0, so picking another brand drops the previous model choice;
        ' assigning DataSource or SelectedValue on the brand combo can also fire this.
        AddHandler cboMarca.SelectedIndexChanged, Sub()
                                                      CargarModelos(0)
                                                  End Sub
        Controls.Add(cboMarca)

        Controls.Add(New Label With {
            .Text = "Modelo:",
            .Location = New Drawing.Point(16, 92),
            .Size = New Drawing.Size(90, 20)})
        cboModelo = New ComboBox With {
            .Location = New Drawing.Point(112, 89),
            .Size = New Drawing.Size(280, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(cboModelo)

        ' Datos de red. La IP es obligatoria: es lo que casa al equipo con el inventario y
        ' el diagnóstico le hace ping a la IP. La MAC es opcional, pero si se escribe debe ser válida.
        Controls.Add(New Label With {
            .Text = "IP:",
            .Location = New Drawing.Point(16, 128),
            .Size = New Drawing.Size(90, 20)})
        txtIp = New TextBox With {
            .Location = New Drawing.Point(112, 125),
            .Size = New Drawing.Size(140, 24)}
        Controls.Add(txtIp)

        Controls.Add(New Label With {
            .Text = "MAC:",
            .Location = New Drawing.Point(16, 164),
            .Size = New Drawing.Size(90, 20)})
        txtMac = New TextBox With {
            .Location = New Drawing.Point(112, 161),
            .Size = New Drawing.Size(180, 24)}
        Controls.Add(txtMac)
        Controls.Add(New Label With {
            .Text = "AA:BB:CC:DD:EE:FF",
            .Location = New Drawing.Point(300, 164),
            .Size = New Drawing.Size(130, 20),
            .ForeColor = Drawing.Color.DimGray})

        ' Aceptar y Cancelar.
        Dim btnAceptar As New Button With {
            .Text = "Aceptar",
            .Location = New Drawing.Point(232, 206),
            .Size = New Drawing.Size(96, 30)}
        AddHandler btnAceptar.Click, Sub()
                                         Aceptar()
                                     End Sub
        Controls.Add(btnAceptar)
        ' Enter runs Aceptar; this button has no DialogResult, so the dialog closes only after
        ' validation passes.
        AcceptButton = btnAceptar

        Dim btnCancelar As New Button With {
            .Text = "Cancelar",
            .Location = New Drawing.Point(336, 206),
            .Size = New Drawing.Size(96, 30),
            .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancelar)
        CancelButton = btnCancelar
    End Sub

    Private Sub AparatoDeClienteDialogo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Marcas para el combo.
        Try
            ' If loading fails, a warning is shown and the dialog stays open with an empty brand
            ' list, so MarcaId is 0 and the model combo ends up disabled.
            Using cn = Datos.AbrirConexion()
                cboMarca.DataSource = CatalogoEquipos.MarcasParaCombo(cn, 0)
            End Using
            cboMarca.DisplayMember = "nombre"
            cboMarca.ValueMember = "id"
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar las marcas: " & ex.Message,
                            "Equipo del cliente", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        If original Is Nothing Then
            ' Add mode: asking for brand 0 leaves no real brand selected, so CargarModelos(0)
            ' clears and disables the model combo.
            cboMarca.SelectedValue = 0
            CargarModelos(0)
            txtNombre.Focus()
            Return
        End If

        ' Editar: precargar con lo que el cliente ya tiene.
        txtNombre.Text = original.Nombre
        txtIp.Text = original.Ip
        txtMac.Text = original.Mac
        Dim marca = original.MarcaId
        ' A device with a model but no brand gets its brand from the model, for example MarcaId 0
        ' and ModeloId 12 resolves the brand of model 12; if the lookup fails, marca keeps the
        ' stored value.
        If marca <= 0 AndAlso original.ModeloId > 0 Then
            Try
                Using cn = Datos.AbrirConexion()
                    marca = CatalogoEquipos.MarcaDelModelo(cn, original.ModeloId)
                End Using
            Catch
                ' Si no se resuelve, se queda en "sin marca".
            End Try
        End If
        ' Selecting the brand can fire the handler that reloads models with 0, so the next line
        ' must run after it to restore the stored model.
        cboMarca.SelectedValue = marca
        CargarModelos(original.ModeloId)
        txtNombre.Focus()
    End Sub

    ''' <summary>
    ''' Brand 0 or less empties and disables the model combo; any error disables it and leaves
    ''' whatever list it already had.
    ''' </summary>
    Private Sub CargarModelos(modeloActual As Integer)
        Try
            Dim marcaId = ValorEntero(cboMarca)
            If marcaId <= 0 Then
                ' The DataSource is removed before Items.Clear because WinForms does not allow
                ' editing Items while the combo is bound.
                cboModelo.DataSource = Nothing
                cboModelo.Items.Clear()
                cboModelo.Enabled = False
                Return
            End If
            Using cn = Datos.AbrirConexion()
                ' The current model is passed to the query as well as selected below.
                cboModelo.DataSource = CatalogoEquipos.ModelosParaCombo(cn, marcaId, modeloActual)
            End Using
            cboModelo.DisplayMember = "etiqueta"
            cboModelo.ValueMember = "id"
            cboModelo.Enabled = True
            cboModelo.SelectedValue = modeloActual
        Catch
            cboModelo.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Null, DBNull and non-integer values all become 0, for example "7" gives 7 and "abc" gives 0.
    ''' </summary>
    Private Function ValorEntero(combo As ComboBox) As Integer
        If combo Is Nothing OrElse combo.SelectedValue Is Nothing OrElse
           combo.SelectedValue Is DBNull.Value Then Return 0
        Dim res As Integer
        Return If(Integer.TryParse(Convert.ToString(combo.SelectedValue), res), res, 0)
    End Function

    ''' <summary>
    ''' The checks run in order: description, IP present, IP valid, then MAC. The first failure
    ''' warns, focuses its field and returns without closing.
    ''' </summary>
    Private Sub Aceptar()
        If txtNombre.Text.Trim() = "" Then
            MessageBox.Show(Me,
                "Escribe qué es este aparato dentro de la instalación: Antena, MikroTik, Switch…" & vbCrLf & vbCrLf &
                "Es lo único que lo distingue de los otros equipos del mismo cliente en la lista y en el diagnóstico.",
                "Falta qué es", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtNombre.Focus()
            Return
        End If
        ' Ip is trimmed, so an IP box holding only spaces counts as missing.
        If Ip = "" Then
            MessageBox.Show(Me,
                "Captura la IP del aparato." & vbCrLf & vbCrLf &
                "Es con lo que se identifica en el inventario y por donde el diagnóstico le hace ping: " &
                "sin ella no se puede ni guardar ni revisar.",
                "Falta la IP", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtIp.Focus()
            Return
        End If
        If Not MikrotikServicio.EsIPValida(Ip) Then
            MessageBox.Show(Me, $"'{Ip}' no es una dirección IP válida.", "IP del equipo",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtIp.Focus()
            Return
        End If
        ' A blank MAC is accepted; only text that normalizes to empty is rejected.
        If txtMac.Text.Trim() <> "" AndAlso Mac = "" Then
            MessageBox.Show(Me, $"'{txtMac.Text.Trim()}' no es una MAC válida. Usa el formato AA:BB:CC:DD:EE:FF.",
                            "MAC del equipo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtMac.Focus()
            Return
        End If
        ' Setting OK is what the caller checks after the dialog closes.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
