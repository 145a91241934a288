''' <summary>
''' Captura una cuenta, CLABE o tarjeta de banco donde el cliente deposita.
''' </summary>
Public Class cuentaPagoDialogo

    ''' <summary>
    ''' The account being edited. Guardar copies the form values back into this same object before
    ''' handing it to CuentasCasa.Guardar, so the caller's instance carries the changes.
    ''' </summary>
    Private ReadOnly cuenta As CuentaCasa

    Public Sub New(laCuenta As CuentaCasa)
        cuenta = laCuenta

        ' An Id above zero is treated as an existing record. Zero or below gets the "new account"
        ' title.
        Text = If(cuenta.Id > 0, "Editar cuenta", "Cuenta nueva")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ' This is a provisional size. Construir resets ClientSize once it knows where the last row
        ' ends.
        ClientSize = New Size(560, 430)

        Construir()
    End Sub

    ''' <summary>
    ''' Lays out the controls top to bottom with a running y that each row advances. It calls Llenar
    ''' last, so values are loaded only after every control exists.
    ''' </summary>
    Private Sub Construir()
        Dim y = 16

        txtAlias = Campo("Cómo le decimos:", y, 330)
        y += 32

        ' Inputs sit at x=160 and y-3 so their text lines up with the label that Etiqueta places
        ' at x=16, y.
        cboTipo = New ComboBox() With {
            .Location = New Point(160, y - 3),
            .Size = New Size(150, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        cboTipo.Items.AddRange({"CUENTA", "CLABE", "TARJETA"})
        Controls.Add(Etiqueta("Tipo:", y))
        Controls.Add(cboTipo)
        y += 32

        txtBanco = Campo("Banco:", y, 200)
        y += 32

        txtNumero = Campo("Número completo:", y, 260)
        lblTermina = New Label() With {
            .Location = New Point(430, y),
            .Size = New Size(110, 20),
            .ForeColor = Color.SeaGreen
        }
        ' Refreshes the ending shown beside the number on every keystroke. It uses the same
        ' TerminacionDe that Guardar validates against.
        AddHandler txtNumero.TextChanged,
            Sub() lblTermina.Text = "termina en ···" & CuentasCasa.TerminacionDe(txtNumero.Text)
        Controls.Add(lblTermina)
        y += 32

        txtTitular = Campo("A nombre de:", y, 330)
        y += 32

        Controls.Add(Etiqueta("Le cae el pago de:", y))
        cboForma = New ComboBox() With {
            .Location = New Point(160, y - 3),
            .Size = New Size(260, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        ' If loading fails, the dialog still opens with an empty combo. Guardar then leaves
        ' FormaPagoId as it was, because SelectedValue is Nothing.
        Try
            cboForma.DisplayMember = "descripcion"
            cboForma.ValueMember = "id"
            cboForma.DataSource = Datos.Consultar(
                "SELECT id, descripcion FROM formapagos ORDER BY descripcion", Nothing)
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las formas de pago: " & ex.Message,
                "Cuenta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Controls.Add(cboForma)
        y += 36

        ' The caption is split over two labels, the second 16 px lower, because it does not fit in
        ' one 140-px label.
        Controls.Add(Etiqueta("Cómo se ve en el", y))
        Controls.Add(New Label() With {
            .Text = "estado de cuenta:",
            .Location = New Point(16, y + 16),
            .Size = New Size(140, 20)
        })
        txtComoAparece = New TextBox() With {
            .Location = New Point(160, y - 3),
            .Size = New Size(380, 70),
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical
        }
        Controls.Add(txtComoAparece)
        ' Advances 80 instead of 32 because the multiline box is 70 px tall.
        y += 80

        txtNotas = Campo("Notas:", y, 380)
        y += 34

        chkActiva = New CheckBox() With {
            .Text = "Vigente (le sigue cayendo dinero)",
            .Location = New Point(160, y),
            .Size = New Size(300, 24)
        }
        Controls.Add(chkActiva)
        y += 38

        Dim btnGuardar As New Button() With {.Text = "Guardar", .Location = New Point(330, y), .Size = New Size(100, 30)}
        AddHandler btnGuardar.Click, Sub() Guardar()
        Controls.Add(btnGuardar)
        ' Enter runs Guardar. This button has no DialogResult, so the dialog closes only when
        ' Guardar succeeds.
        AcceptButton = btnGuardar

        Dim cancelar As New Button() With {
            .Text = "Cancelar",
            .Location = New Point(438, y),
            .Size = New Size(100, 30),
            .DialogResult = DialogResult.Cancel
        }
        Controls.Add(cancelar)
        ' Esc or Cancelar closes the dialog with Cancel and never writes to cuenta.
        CancelButton = cancelar

        ' Traced through the steps above, y reaches 364 at the button row, giving a client height
        ' of 410.
        ClientSize = New Size(560, y + 46)

        Llenar()
    End Sub

    Private Function Etiqueta(texto As String, y As Integer) As Label
        Return New Label() With {
            .Text = texto,
            .Location = New Point(16, y),
            .Size = New Size(140, 20)
        }
    End Function

    ''' <summary>
    ''' Adds both the label and the box to Controls but returns only the box, so the caller can keep
    ''' it in a field.
    ''' </summary>
    Private Function Campo(rotulo As String, y As Integer, ancho As Integer) As TextBox
        Controls.Add(Etiqueta(rotulo, y))
        Dim caja As New TextBox() With {
            .Location = New Point(160, y - 3),
            .Size = New Size(ancho, 24)
        }
        Controls.Add(caja)
        Return caja
    End Function

    Private Sub Llenar()
        txtAlias.Text = cuenta.Alias_
        txtBanco.Text = cuenta.Banco
        txtNumero.Text = cuenta.Numero
        txtTitular.Text = cuenta.Titular
        txtComoAparece.Text = cuenta.ComoAparece
        txtNotas.Text = cuenta.Notas
        ' New accounts (Id 0) start as vigente. Existing ones show their stored Activa.
        chkActiva.Checked = cuenta.Id = 0 OrElse cuenta.Activa

        ' An empty type defaults to CUENTA. A stored type outside the list leaves SelectedIndex at
        ' -1, and the next line then forces the first option.
        cboTipo.SelectedItem = If(cuenta.Tipo = "", "CUENTA", cuenta.Tipo)
        If cboTipo.SelectedIndex < 0 Then cboTipo.SelectedIndex = 0

        ' Set explicitly because assigning txtNumero.Text does not raise TextChanged when the text
        ' is unchanged, for example when the number is empty.
        lblTermina.Text = "termina en ···" & CuentasCasa.TerminacionDe(txtNumero.Text)
    End Sub

    ' La forma de pago se elige al cargar: elegida en el constructor, Mono la pierde al mostrar
    ' el diálogo y el combo se queda en su primera forma.
    Private Sub cuentaPagoDialogo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' An Id of zero or below leaves the combo on whatever binding selected first. Any
            ' error is swallowed so the dialog still opens.
            If cuenta.FormaPagoId > 0 Then cboForma.SelectedValue = cuenta.FormaPagoId
        Catch
        End Try
    End Sub

    Private Sub Guardar()
        If txtAlias.Text.Trim() = "" Then
            MessageBox.Show(Me, "Ponle un nombre con el que se reconozca (CLABE SPEI, Tarjeta OXXO…).",
                "Cuenta", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtAlias.Focus()
            Return
        End If

        ' Rejects the number when TerminacionDe yields fewer than four characters, and returns
        ' focus to the number box.
        If CuentasCasa.TerminacionDe(txtNumero.Text).Length < 4 Then
            MessageBox.Show(Me, "Captura el número completo. De ahí salen los últimos cuatro dígitos, que es lo único que trae el comprobante y lo único con lo que se puede comparar.",
                "Cuenta", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtNumero.Focus()
            Return
        End If

        ' Values reach cuenta only after both checks pass, so a rejected attempt leaves the object
        ' untouched.
        cuenta.Alias_ = txtAlias.Text
        cuenta.Banco = txtBanco.Text
        cuenta.Tipo = Convert.ToString(cboTipo.SelectedItem)
        cuenta.Numero = txtNumero.Text
        cuenta.Titular = txtTitular.Text
        cuenta.ComoAparece = txtComoAparece.Text
        cuenta.Notas = txtNotas.Text
        cuenta.Activa = chkActiva.Checked
        Try
            ' A value that cannot convert to an integer stores 0.
            If cboForma.SelectedValue IsNot Nothing Then cuenta.FormaPagoId = Convert.ToInt32(cboForma.SelectedValue)
        Catch
            cuenta.FormaPagoId = 0
        End Try

        ' On success the dialog returns OK. On failure it stays open with the captured values, so
        ' the user can retry.
        Try
            CuentasCasa.Guardar(cuenta)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo guardar: " & ex.Message,
                "Cuenta", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
