Partial Class altaComunidades
    Inherits System.Windows.Forms.Form

    Private txtDescripcion As System.Windows.Forms.TextBox
    Private chkActivo As System.Windows.Forms.CheckBox
    Private dgvComunidades As System.Windows.Forms.DataGridView
    Private btnGuardar As System.Windows.Forms.Button
    Private btnModificar As System.Windows.Forms.Button
    Private btnEstatus As System.Windows.Forms.Button
    Private btnLimpiar As System.Windows.Forms.Button
    Private lblAyuda As System.Windows.Forms.Label

    Private Sub InitializeComponent()
        Me.Text = "Comunidades"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New System.Drawing.Size(760, 430)

        ' ---- Lado izquierdo: captura ----
        Dim lblDesc As New Label() With {.Text = "Descripcion", .Location = New System.Drawing.Point(24, 28), .AutoSize = True}
        txtDescripcion = New TextBox() With {.Location = New System.Drawing.Point(24, 52), .Size = New System.Drawing.Size(260, 24)}
        chkActivo = New CheckBox() With {.Text = "Activo", .Location = New System.Drawing.Point(24, 92), .AutoSize = True, .Checked = True}

        btnGuardar = New Button() With {.Text = "Guardar", .Location = New System.Drawing.Point(24, 132), .Size = New System.Drawing.Size(120, 38)}
        btnModificar = New Button() With {.Text = "Modificar", .Location = New System.Drawing.Point(164, 132), .Size = New System.Drawing.Size(120, 38), .Enabled = False}
        btnEstatus = New Button() With {.Text = "Inactivar comunidad", .Location = New System.Drawing.Point(24, 184), .Size = New System.Drawing.Size(260, 34), .Enabled = False}
        btnLimpiar = New Button() With {.Text = "Limpiar", .Location = New System.Drawing.Point(24, 228), .Size = New System.Drawing.Size(260, 34)}

        lblAyuda = New Label() With {.Text = "Selecciona una comunidad de la lista para modificarla o darla de baja. Una comunidad inactiva deja de aparecer al dar de alta clientes y en la revisión de la red.", .Location = New System.Drawing.Point(24, 274), .Size = New System.Drawing.Size(260, 80), .ForeColor = System.Drawing.Color.DimGray}

        ' ---- Lado derecho: grid ----
        dgvComunidades = New DataGridView() With {
            .Location = New System.Drawing.Point(320, 24),
            .Size = New System.Drawing.Size(400, 330),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }

        AddHandler Me.Load, AddressOf altaComunidades_Load
        AddHandler btnGuardar.Click, AddressOf btnGuardar_Click
        AddHandler btnModificar.Click, AddressOf btnModificar_Click
        AddHandler btnEstatus.Click, AddressOf btnEstatus_Click
        AddHandler btnLimpiar.Click, AddressOf btnLimpiar_Click
        AddHandler dgvComunidades.CellDoubleClick, AddressOf dgvComunidades_CellDoubleClick
        AddHandler dgvComunidades.SelectionChanged, AddressOf dgvComunidades_SelectionChanged

        Me.Controls.Add(lblDesc)
        Me.Controls.Add(txtDescripcion)
        Me.Controls.Add(chkActivo)
        Me.Controls.Add(btnGuardar)
        Me.Controls.Add(btnModificar)
        Me.Controls.Add(btnEstatus)
        Me.Controls.Add(btnLimpiar)
        Me.Controls.Add(lblAyuda)
        Me.Controls.Add(dgvComunidades)
    End Sub

End Class
