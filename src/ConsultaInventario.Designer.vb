<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ConsultaInventario
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.LabelFiltro = New System.Windows.Forms.Label()
        Me.TextFiltro = New System.Windows.Forms.TextBox()
        Me.ComboLugar = New System.Windows.Forms.ComboBox()
        Me.ComboEstado = New System.Windows.Forms.ComboBox()
        Me.BtnActualizar = New System.Windows.Forms.Button()
        Me.LabelResumen = New System.Windows.Forms.Label()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.BtnNuevo = New System.Windows.Forms.Button()
        Me.BtnAbrir = New System.Windows.Forms.Button()
        Me.LabelMover = New System.Windows.Forms.Label()
        Me.ComboDestino = New System.Windows.Forms.ComboBox()
        Me.BtnMover = New System.Windows.Forms.Button()
        Me.PanelEtiquetas = New System.Windows.Forms.FlowLayoutPanel()
        Me.BtnTamanos = New System.Windows.Forms.Button()
        Me.BtnLugares = New System.Windows.Forms.Button()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelFiltro
        '
        Me.LabelFiltro.AutoSize = True
        Me.LabelFiltro.Location = New System.Drawing.Point(13, 20)
        Me.LabelFiltro.Name = "LabelFiltro"
        Me.LabelFiltro.Size = New System.Drawing.Size(53, 17)
        Me.LabelFiltro.Text = "Buscar:"
        '
        'TextFiltro
        '
        Me.TextFiltro.Location = New System.Drawing.Point(72, 16)
        Me.TextFiltro.Name = "TextFiltro"
        Me.TextFiltro.Size = New System.Drawing.Size(280, 22)
        Me.TextFiltro.TabIndex = 0
        '
        'ComboLugar
        '
        Me.ComboLugar.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboLugar.Location = New System.Drawing.Point(364, 16)
        Me.ComboLugar.Name = "ComboLugar"
        Me.ComboLugar.Size = New System.Drawing.Size(280, 24)
        Me.ComboLugar.TabIndex = 1
        '
        'ComboEstado
        '
        Me.ComboEstado.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboEstado.Location = New System.Drawing.Point(656, 16)
        Me.ComboEstado.Name = "ComboEstado"
        Me.ComboEstado.Size = New System.Drawing.Size(180, 24)
        Me.ComboEstado.TabIndex = 2
        '
        'BtnActualizar
        '
        Me.BtnActualizar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnActualizar.Location = New System.Drawing.Point(848, 14)
        Me.BtnActualizar.Name = "BtnActualizar"
        Me.BtnActualizar.Size = New System.Drawing.Size(110, 28)
        Me.BtnActualizar.TabIndex = 3
        Me.BtnActualizar.Text = "Actualizar"
        Me.BtnActualizar.UseVisualStyleBackColor = True
        '
        'LabelResumen
        '
        Me.LabelResumen.AutoSize = True
        Me.LabelResumen.Location = New System.Drawing.Point(13, 50)
        Me.LabelResumen.Name = "LabelResumen"
        Me.LabelResumen.Size = New System.Drawing.Size(0, 17)
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(13, 76)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.Size = New System.Drawing.Size(1010, 500)
        Me.DataGridView1.TabIndex = 4
        '
        'BtnNuevo
        '
        Me.BtnNuevo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnNuevo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnNuevo.Location = New System.Drawing.Point(13, 590)
        Me.BtnNuevo.Name = "BtnNuevo"
        Me.BtnNuevo.Size = New System.Drawing.Size(120, 34)
        Me.BtnNuevo.TabIndex = 5
        Me.BtnNuevo.Text = "Nuevo artículo"
        Me.BtnNuevo.UseVisualStyleBackColor = True
        '
        'BtnAbrir
        '
        Me.BtnAbrir.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnAbrir.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnAbrir.Location = New System.Drawing.Point(139, 590)
        Me.BtnAbrir.Name = "BtnAbrir"
        Me.BtnAbrir.Size = New System.Drawing.Size(100, 34)
        Me.BtnAbrir.TabIndex = 6
        Me.BtnAbrir.Text = "Abrir"
        Me.BtnAbrir.UseVisualStyleBackColor = True
        '
        'LabelMover
        '
        Me.LabelMover.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelMover.AutoSize = True
        Me.LabelMover.Location = New System.Drawing.Point(262, 599)
        Me.LabelMover.Name = "LabelMover"
        Me.LabelMover.Size = New System.Drawing.Size(60, 17)
        Me.LabelMover.Text = "Mover a:"
        '
        'ComboDestino
        '
        Me.ComboDestino.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ComboDestino.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboDestino.Location = New System.Drawing.Point(328, 595)
        Me.ComboDestino.Name = "ComboDestino"
        Me.ComboDestino.Size = New System.Drawing.Size(280, 24)
        Me.ComboDestino.TabIndex = 7
        '
        'BtnMover
        '
        Me.BtnMover.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnMover.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnMover.Location = New System.Drawing.Point(614, 590)
        Me.BtnMover.Name = "BtnMover"
        Me.BtnMover.Size = New System.Drawing.Size(110, 34)
        Me.BtnMover.TabIndex = 8
        Me.BtnMover.Text = "Mover aquí"
        Me.BtnMover.UseVisualStyleBackColor = True
        '
        'PanelEtiquetas
        '
        Me.PanelEtiquetas.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PanelEtiquetas.Location = New System.Drawing.Point(740, 588)
        Me.PanelEtiquetas.Name = "PanelEtiquetas"
        Me.PanelEtiquetas.Size = New System.Drawing.Size(600, 38)
        Me.PanelEtiquetas.TabIndex = 9
        Me.PanelEtiquetas.WrapContents = False
        '
        'BtnLugares
        '
        Me.BtnLugares.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnLugares.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnLugares.Location = New System.Drawing.Point(780, 590)
        Me.BtnLugares.Name = "BtnLugares"
        Me.BtnLugares.Size = New System.Drawing.Size(119, 34)
        Me.BtnLugares.TabIndex = 10
        Me.BtnLugares.Text = "Lugares…"
        Me.BtnLugares.UseVisualStyleBackColor = True
        '
        'BtnTamanos
        '
        Me.BtnTamanos.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnTamanos.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnTamanos.Location = New System.Drawing.Point(904, 590)
        Me.BtnTamanos.Name = "BtnTamanos"
        Me.BtnTamanos.Size = New System.Drawing.Size(119, 34)
        Me.BtnTamanos.TabIndex = 11
        Me.BtnTamanos.Text = "Etiquetas…"
        Me.BtnTamanos.UseVisualStyleBackColor = True
        '
        'ConsultaInventario
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1036, 640)
        Me.Controls.Add(Me.LabelFiltro)
        Me.Controls.Add(Me.TextFiltro)
        Me.Controls.Add(Me.ComboLugar)
        Me.Controls.Add(Me.ComboEstado)
        Me.Controls.Add(Me.BtnActualizar)
        Me.Controls.Add(Me.LabelResumen)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.BtnNuevo)
        Me.Controls.Add(Me.BtnAbrir)
        Me.Controls.Add(Me.LabelMover)
        Me.Controls.Add(Me.ComboDestino)
        Me.Controls.Add(Me.BtnMover)
        Me.Controls.Add(Me.BtnTamanos)
        Me.Controls.Add(Me.BtnLugares)
        Me.Controls.Add(Me.PanelEtiquetas)
        Me.Name = "ConsultaInventario"
        Me.Text = "Inventario"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelFiltro As Label
    Friend WithEvents TextFiltro As TextBox
    Friend WithEvents ComboLugar As ComboBox
    Friend WithEvents ComboEstado As ComboBox
    Friend WithEvents BtnActualizar As Button
    Friend WithEvents LabelResumen As Label
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents BtnNuevo As Button
    Friend WithEvents BtnAbrir As Button
    Friend WithEvents LabelMover As Label
    Friend WithEvents ComboDestino As ComboBox
    Friend WithEvents BtnMover As Button
    Friend WithEvents PanelEtiquetas As FlowLayoutPanel
    Friend WithEvents BtnTamanos As Button
    Friend WithEvents BtnLugares As Button
End Class
