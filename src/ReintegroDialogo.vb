' Shows an archived client's record by its row id in cliente_archivo, proposes a new client
' number, and collects the community, client type and address needed to bring the client back. The
' constructor builds the controls first, then CargarFicha uses one connection to read the record,
' get the next free number, and fill both combos, preselecting the entries whose description
' matches the archived text. RevisarSiSePuede runs after loading and on each combo change, and it
' enables the button only when both combos have a value and a number was proposed. The button only
' returns DialogResult.OK, so the chosen values are read afterwards from the public properties.
Imports System.Text

Public Class ReintegroDialogo

    ' ============================================================
    '  ReintegroDialogo
    '  El cliente vuelve con historial en blanco, porque a partir
    '  de la baja el que existe ahora es otro. Las capturas que
    '  quedaron en el baúl no se borran: ahí se queda lo de antes.
    ' ============================================================

    ' folio es el id del renglón del baúl desde el que se reintegra.
    Private ReadOnly folio As Integer

    ''' <summary>
    ''' Stays 0 if the folio is not found or loading fails, and RevisarSiSePuede keeps the button
    ''' disabled while it is 0.
    ''' </summary>
    Private idPropuesto As Integer

    ' Valores que se le siguen pidiendo al usuario. Si alguno está
    ' vacío el cliente queda incompleto y hay pantallas donde no aparece.
    Public ReadOnly Property ComunidadId() As Integer
        Get
            ' Valor gives 0 when nothing is selected, so 0 here means the user still has to
            ' choose.
            Return Valor(cboComunidad)
        End Get
    End Property

    Public ReadOnly Property TipoId() As Integer
        Get
            Return Valor(cboTipo)
        End Get
    End Property

    Public ReadOnly Property Direccion() As String
        Get
            Return txtDireccion.Text.Trim()
        End Get
    End Property

    Public Sub New(folio As Integer)
        Me.folio = folio
        ' Must run before CargarFicha, which writes into the labels and combos created here.
        ConstruirInterfaz()
        CargarFicha()
    End Sub

    Private Sub ConstruirInterfaz()
        Me.Text = "Reintegrar del baúl"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(560, 320)

        lblFicha = New Label With {.Location = New Point(15, 15), .Size = New Size(530, 90)}
        Me.Controls.Add(lblFicha)

        Me.Controls.Add(New Label With {.Text = "Comunidad:", .Location = New Point(15, 120), .Size = New Size(90, 20)})
        cboComunidad = New ComboBox With {.Location = New Point(110, 116), .Size = New Size(240, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Also fires when Llenar binds the list and sets SelectedIndex, so the button and message
        ' are updated during loading too.
        AddHandler cboComunidad.SelectedIndexChanged, Sub() RevisarSiSePuede()
        Me.Controls.Add(cboComunidad)

        Me.Controls.Add(New Label With {.Text = "Tipo:", .Location = New Point(15, 156), .Size = New Size(90, 20)})
        cboTipo = New ComboBox With {.Location = New Point(110, 152), .Size = New Size(240, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        AddHandler cboTipo.SelectedIndexChanged, Sub() RevisarSiSePuede()
        Me.Controls.Add(cboTipo)

        Me.Controls.Add(New Label With {.Text = "Domicilio:", .Location = New Point(15, 192), .Size = New Size(90, 20)})
        txtDireccion = New TextBox With {.Location = New Point(110, 188), .Size = New Size(435, 24)}
        Me.Controls.Add(txtDireccion)

        lblEstado = New Label With {.Location = New Point(15, 222), .Size = New Size(530, 36), .ForeColor = Color.Firebrick}
        Me.Controls.Add(lblEstado)

        ' Starts disabled; only RevisarSiSePuede turns it on.
        btnReintegrar = New Button With {
            .Location = New Point(285, 266), .Size = New Size(260, 32), .Enabled = False
        }
        AddHandler btnReintegrar.Click, AddressOf Reintegrar_Click
        Me.Controls.Add(btnReintegrar)

        Me.CancelButton = Nothing
    End Sub

    Private Sub CargarFicha()
        Try
            Using conn = Datos.AbrirConexion()
                Dim fichaDt = Datos.Consultar(conn,
                    "SELECT nombre, direccion, comunidad, tipo_cliente, cliente_id_original,
                            fecha_baja, motivo
                       FROM cliente_archivo WHERE id = @folio",
                    Datos.Parametros("@folio", folio))
                ' An unknown folio leaves the method before the final RevisarSiSePuede, so the
                ' button keeps its initial disabled state and has no caption.
                If fichaDt.Rows.Count = 0 Then
                    lblEstado.Text = $"No existe el folio {folio} en el baúl."
                    Exit Sub
                End If
                Dim r = fichaDt.Rows(0)

                ' Como si entrara nuevo: el número que toque ahora, sin
                ' atravesarse con ninguno de los activos.
                idPropuesto = NumeracionClientes.SiguienteIdLibre(conn, Nothing)

                ' The archive keeps community and type as text, not ids, so they are only used to
                ' find a matching catalog entry by description.
                Dim comunidadFoto = TextoDe(r, "comunidad")
                Dim tipoFoto = TextoDe(r, "tipo_cliente")
                lblFicha.Text = ArmarFicha(r, comunidadFoto)
                txtDireccion.Text = TextoDe(r, "direccion")

                ' Only active communities are listed, and a null estatus counts as active. If the
                ' archived community is inactive or was renamed, nothing is preselected and the
                ' user must pick one.
                Llenar(conn, cboComunidad,
                    "SELECT id, descripcion FROM comunidad WHERE IFNULL(estatus, 1) = 1 ORDER BY descripcion",
                    comunidadFoto)
                Llenar(conn, cboTipo,
                    "SELECT id, descripcion FROM tiposcliente ORDER BY descripcion",
                    tipoFoto)
            End Using
        Catch ex As Exception
            ' If this fails before idPropuesto is set, the number stays 0 and the button stays
            ' disabled.
            lblEstado.Text = "No se pudo leer el baúl: " & ex.Message
        End Try
        RevisarSiSePuede()
    End Sub

    ' Lo que el usuario necesita verse a la cara antes de meterlo de
    ' nuevo: quién era, quién es ahora y de dónde se fue.
    Private Function ArmarFicha(r As DataRow, comunidadFoto As String) As String
        Dim txt As New StringBuilder
        txt.AppendLine(TextoDe(r, "nombre"))

        ' A null or zero original id leaves that part out of the header, e.g. "Folio 12 · antes
        ' era el cliente 340" becomes just "Folio 12".
        Dim idOriginal = If(r.IsNull("cliente_id_original"), 0,
                            Convert.ToInt32(r("cliente_id_original")))
        Dim encabezado = $"Folio {folio}"
        If idOriginal > 0 Then encabezado &= $" · antes era el cliente {idOriginal}"
        If Not r.IsNull("fecha_baja") Then
            encabezado &= $" · se fue el {Convert.ToDateTime(r("fecha_baja")):dd/MM/yyyy}"
        End If
        txt.AppendLine(encabezado)

        Dim motivo = TextoDe(r, "motivo")
        If motivo <> "" Then txt.AppendLine("Motivo de la baja: " & motivo)

        txt.AppendLine($"Estaba en: {If(comunidadFoto = "", "(no se guardó)", comunidadFoto)}")
        txt.AppendLine("Vuelve con historial en blanco y como PENDIENTE DE INSTALACIÓN: lo de antes se queda en el baúl.")
        ' TrimEnd removes the line break that the last AppendLine adds.
        Return txt.ToString().TrimEnd()
    End Function

    Private Sub Llenar(conn As MySql.Data.MySqlClient.MySqlConnection,
                       combo As ComboBox, sql As String, preseleccion As String)
        Dim catalogo = Datos.Consultar(conn, sql, Nothing)
        combo.DisplayMember = "descripcion"
        combo.ValueMember = "id"
        combo.DataSource = catalogo
        ' Binding a DataSource selects the first row, so the selection is cleared here. Otherwise
        ' Valor would report an id the user never chose.
        combo.SelectedIndex = -1

        ' The match ignores surrounding spaces and case, and the first match wins: " norte "
        ' selects "Norte". A null or blank value leaves the combo empty.
        Dim buscado = If(preseleccion, "").Trim().ToUpperInvariant()
        If buscado = "" Then Exit Sub
        For i = 0 To catalogo.Rows.Count - 1
            If Convert.ToString(catalogo.Rows(i)("descripcion")).Trim().ToUpperInvariant() = buscado Then
                combo.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    Private Sub RevisarSiSePuede()
        Dim faltantes As New List(Of String)
        If Valor(cboComunidad) = 0 Then faltantes.Add("la comunidad")
        If Valor(cboTipo) = 0 Then faltantes.Add("el tipo de cliente")

        btnReintegrar.Enabled = (faltantes.Count = 0 AndAlso idPropuesto > 0)
        btnReintegrar.Text = If(idPropuesto > 0, $"Reintegrar como cliente {idPropuesto}", "Reintegrar")
        ' When idPropuesto is 0 the label is left alone, so a load error or missing-folio message
        ' stays visible.
        If faltantes.Count > 0 AndAlso idPropuesto > 0 Then
            lblEstado.Text = "Falta " & String.Join(" y ", faltantes) &
                ". Sin eso el cliente queda incompleto y hay pantallas donde no aparecería."
        ElseIf faltantes.Count = 0 Then
            lblEstado.Text = ""
        End If
    End Sub

    Private Sub Reintegrar_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Shared Function Valor(combo As ComboBox) As Integer
        ' A null combo, no selection, or a null value all give 0, so a catalog row whose id is 0
        ' would also count as missing.
        If combo Is Nothing OrElse combo.SelectedIndex < 0 OrElse combo.SelectedValue Is Nothing Then Return 0
        Return Convert.ToInt32(combo.SelectedValue)
    End Function

    Private Shared Function TextoDe(r As DataRow, columna As String) As String
        ' A missing column and a DBNull both give "", so callers treat absent and empty text the
        ' same way.
        If Not r.Table.Columns.Contains(columna) OrElse r.IsNull(columna) Then Return ""
        Return Convert.ToString(r(columna)).Trim()
    End Function
End Class
