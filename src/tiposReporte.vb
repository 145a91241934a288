' A window for maintaining the report-type catalog, with every control built in code.
' ReporteTipos.Obtener fills the grid. Selecting a row copies it into the editor and keeps its id
' and clave in two fields. Nuevo clears those fields, so Guardar either inserts (id 0) or updates
' the chosen row. Guardar and Eliminar first pass the read-only session check. Both reload the
' grid before they write the status text.
Imports MySql.Data.MySqlClient

''' <summary>
''' Catalogo chico de los TIPOS DE REPORTE: REPORTE DIARIO, REPORTE
''' MENSUAL, REPORTE SEMANAL y los que se vayan necesitando.
'''
''' Aqui solo se cargan, se ve que tipos hay y a que se refiere cada uno.
''' Los tipos que traen clave del sistema se pueden renombrar, pero no
''' borrar: hay pantallas que los buscan por esa clave.
''' </summary>
Partial Public Class tiposReporte

    ''' <summary>
    ''' Zero means nothing is selected, and Guardar passes it straight to ReporteTipos.Guardar. With
    ''' 0 a new type is created; with an id above 0 that row is updated. Limpiar resets it, and
    ''' MostrarSeleccionado sets it.
    ''' </summary>
    Private tipoSeleccionado As Integer = 0
    ''' <summary>
    ''' Only decides the wording of lblClave. An empty value marks a type that was added from this
    ''' screen.
    ''' </summary>
    Private claveSeleccionada As String = ""

    Public Sub New()
        ' The controls are built in the constructor, before the Load event, so they already exist
        ' when Cargar binds and formats the grid.
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Text = "Tipos de reporte"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(880, 520)
        MinimumSize = New Size(820, 470)

        ' The grid is read-only with single full-row selection, so the editor mirrors at most one
        ' row. Column auto-sizing is off so the widths set in Cargar stay as set.
        dgvTipos = New DataGridView With {
            .Location = New Point(12, 12),
            .Size = New Size(560, 466),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        }
        ' This also fires when Cargar rebinds and when Limpiar clears the selection.
        ' MostrarSeleccionado has to tolerate both cases.
        AddHandler dgvTipos.SelectionChanged, Sub() MostrarSeleccionado()
        Controls.Add(dgvTipos)

        Dim grp As New GroupBox With {
            .Text = "Tipo",
            .Location = New Point(584, 12),
            .Size = New Size(284, 392),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        Controls.Add(grp)

        grp.Controls.Add(New Label With {
            .Text = "Nombre:",
            .Location = New Point(14, 28), .Size = New Size(80, 20)})
        txtDescripcion = New TextBox With {.Location = New Point(14, 48), .Size = New Size(254, 24), .MaxLength = 60}
        grp.Controls.Add(txtDescripcion)

        grp.Controls.Add(New Label With {
            .Text = "Orden en la lista:",
            .Location = New Point(14, 82), .Size = New Size(120, 20)})
        txtOrden = New TextBox With {.Location = New Point(140, 79), .Size = New Size(60, 24), .Text = "100"}
        grp.Controls.Add(txtOrden)

        chkActivo = New CheckBox With {
            .Text = "Se puede elegir al abrir un reporte",
            .Location = New Point(14, 112), .Size = New Size(254, 22), .Checked = True
        }
        grp.Controls.Add(chkActivo)

        grp.Controls.Add(New Label With {
            .Text = "Para qué es (se ve en el catálogo):",
            .Location = New Point(14, 142), .Size = New Size(254, 20)})
        txtNotas = New TextBox With {
            .Location = New Point(14, 162), .Size = New Size(254, 80),
            .Multiline = True, .ScrollBars = ScrollBars.Vertical, .MaxLength = 255
        }
        grp.Controls.Add(txtNotas)

        lblClave = New Label With {
            .Location = New Point(14, 250), .Size = New Size(254, 52),
            .ForeColor = Color.DimGray
        }
        grp.Controls.Add(lblClave)

        Dim btnNuevo As New Button With {.Text = "Nuevo", .Location = New Point(14, 310), .Size = New Size(80, 30)}
        AddHandler btnNuevo.Click, Sub() Limpiar()
        grp.Controls.Add(btnNuevo)

        Dim btnGuardar As New Button With {.Text = "Guardar", .Location = New Point(100, 310), .Size = New Size(84, 30)}
        AddHandler btnGuardar.Click, Sub() Guardar()
        grp.Controls.Add(btnGuardar)

        ' Starts disabled because there is no row to retire yet. MostrarSeleccionado enables it
        ' and Limpiar disables it again.
        btnEliminar = New Button With {
            .Text = "Retirar", .Location = New Point(190, 310), .Size = New Size(78, 30),
            .Enabled = False, .ForeColor = Color.Firebrick
        }
        AddHandler btnEliminar.Click, Sub() Eliminar()
        grp.Controls.Add(btnEliminar)

        lblEstado = New Label With {
            .Location = New Point(584, 414), .Size = New Size(284, 64),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .ForeColor = Color.DimGray
        }
        Controls.Add(lblEstado)
    End Sub

    Private Sub tiposReporte_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            dgvTipos.DataSource = ReporteTipos.Obtener(False)
            With dgvTipos
                ' Each column is touched only if it exists, so a result without one of these
                ' columns is still shown instead of throwing.
                If .Columns.Contains("id") Then .Columns("id").Visible = False
                If .Columns.Contains("orden") Then .Columns("orden").Visible = False
                If .Columns.Contains("clave") Then
                    .Columns("clave").HeaderText = "Clave"
                    .Columns("clave").Width = 110
                End If
                If .Columns.Contains("descripcion") Then
                    .Columns("descripcion").HeaderText = "Tipo"
                    .Columns("descripcion").Width = 170
                End If
                If .Columns.Contains("activo") Then
                    .Columns("activo").HeaderText = "Activo"
                    .Columns("activo").Width = 55
                End If
                If .Columns.Contains("notas") Then
                    .Columns("notas").HeaderText = "Para qué es"
                    .Columns("notas").Width = 210
                End If
            End With
            ' Binding selects a row and fills the editor. Limpiar undoes that and leaves the
            ' editor ready for a new type, also after every save or removal.
            Limpiar()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo cargar el catálogo: " & ex.Message,
                            "Tipos de reporte", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarSeleccionado()
        ' ClearSelection can leave CurrentRow set with no selected row. The second check stops a
        ' cleared grid from loading that row back into the editor.
        If dgvTipos.CurrentRow Is Nothing OrElse dgvTipos.SelectedRows.Count = 0 Then Return
        ' DataBoundItem is a DataRowView only when the grid is bound to a DataTable or DataView.
        ' Any other source makes this return without changes.
        Dim fila = TryCast(dgvTipos.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing Then Return

        tipoSeleccionado = Convert.ToInt32(fila("id"))
        claveSeleccionada = Convert.ToString(fila("clave"))
        txtDescripcion.Text = Convert.ToString(fila("descripcion"))
        txtOrden.Text = Convert.ToString(fila("orden"))
        txtNotas.Text = Convert.ToString(fila("notas"))
        chkActivo.Checked = Convert.ToBoolean(fila("activo"))
        btnEliminar.Enabled = True
        ' An empty clave gets the created-here text. Any other clave warns that the type can be
        ' renamed but not deleted.
        lblClave.Text = If(claveSeleccionada = "",
                           "Tipo dado de alta desde esta pantalla.",
                           $"Clave del sistema: {claveSeleccionada}. Se puede renombrar, pero no borrar: hay pantallas que lo buscan por esa clave.")
        lblEstado.Text = ""
    End Sub

    Private Sub Limpiar()
        tipoSeleccionado = 0
        claveSeleccionada = ""
        txtDescripcion.Clear()
        txtOrden.Text = "100"
        txtNotas.Clear()
        chkActivo.Checked = True
        btnEliminar.Enabled = False
        lblClave.Text = ""
        dgvTipos.ClearSelection()
    End Sub

    Private Sub Guardar()
        ' The read-only session check runs before validation, so a blocked user sees no other
        ' message.
        If Sesion.BloqueadoPorSoloConsulta(Me, "administrar los tipos de reporte") Then Return

        Dim desc = txtDescripcion.Text.Trim()
        If desc = "" Then
            MessageBox.Show(Me, "Captura el nombre del tipo.", "Tipos de reporte",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim orden As Integer
        ' Text that is not a number, or a negative number, saves as 100, the same as the default.
        ' For example, "abc" or "-5" both become 100.
        If Not Integer.TryParse(txtOrden.Text.Trim(), orden) OrElse orden < 0 Then orden = 100

        Try
            ReporteTipos.Guardar(tipoSeleccionado, desc, orden, chkActivo.Checked, txtNotas.Text.Trim())
            ' The wording is chosen before Cargar. Cargar calls Limpiar, which resets
            ' tipoSeleccionado to 0, so checking afterwards would always say "agregado".
            Dim mensaje = If(tipoSeleccionado > 0, "Tipo actualizado.", "Tipo agregado.")
            ' Cargar rebinds the grid, which selects a row and clears lblEstado: the message goes after it.
            Cargar()
            lblEstado.Text = mensaje
        Catch ex As MySqlException When ex.Number = 1062
            MessageBox.Show(Me, $"Ya existe un tipo llamado '{desc}'.", "Tipos de reporte",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo guardar: " & ex.Message, "Tipos de reporte",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Eliminar()
        If Sesion.BloqueadoPorSoloConsulta(Me, "administrar los tipos de reporte") Then Return
        ' With no row selected there is nothing to retire, so the method returns silently.
        If tipoSeleccionado <= 0 Then Return
        If MessageBox.Show(Me, $"¿Retirar el tipo '{txtDescripcion.Text.Trim()}'?" & vbCrLf & vbCrLf &
                           "Si ya se usó en algún reporte no se borra: queda inactivo y deja de aparecer " &
                           "al abrir uno nuevo, para no dejar reportes viejos apuntando a un tipo que ya no existe.",
                           "Tipos de reporte", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        Try
            ' An empty returned text means the type was deleted. Any other text is shown in place
            ' of the default message, such as a notice that the type was only deactivated. It is
            ' written after Cargar, which would otherwise clear it.
            Dim aviso = ReporteTipos.Eliminar(tipoSeleccionado)
            Cargar()
            lblEstado.Text = If(aviso = "", "Tipo eliminado.", aviso)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo retirar: " & ex.Message, "Tipos de reporte",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
