<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class tamanosEtiqueta
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.LabelAyuda = New System.Windows.Forms.Label()
        Me.Lista = New System.Windows.Forms.DataGridView()
        Me.LabelNombre = New System.Windows.Forms.Label()
        Me.TextNombre = New System.Windows.Forms.TextBox()
        Me.LabelAncho = New System.Windows.Forms.Label()
        Me.TextAncho = New System.Windows.Forms.TextBox()
        Me.LabelAlto = New System.Windows.Forms.Label()
        Me.TextAlto = New System.Windows.Forms.TextBox()
        Me.BtnAgregar = New System.Windows.Forms.Button()
        Me.BtnRetirar = New System.Windows.Forms.Button()
        Me.LabelImpresora = New System.Windows.Forms.Label()
        Me.LabelPpp = New System.Windows.Forms.Label()
        Me.ComboPpp = New System.Windows.Forms.ComboBox()
        Me.BtnImpresora = New System.Windows.Forms.Button()
        Me.BtnPrueba = New System.Windows.Forms.Button()
        CType(Me.Lista, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelAyuda
        '
        Me.LabelAyuda.AutoSize = True
        Me.LabelAyuda.Location = New System.Drawing.Point(13, 12)
        Me.LabelAyuda.Name = "LabelAyuda"
        Me.LabelAyuda.Size = New System.Drawing.Size(470, 17)
        Me.LabelAyuda.Text = "Los tamaños son iguales en todas las computadoras. La impresora y su resolución, no."
        '
        'Lista
        '
        Me.Lista.AllowUserToAddRows = False
        Me.Lista.AllowUserToDeleteRows = False
        Me.Lista.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.Lista.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.Lista.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.Lista.Location = New System.Drawing.Point(13, 38)
        Me.Lista.MultiSelect = False
        Me.Lista.Name = "Lista"
        Me.Lista.ReadOnly = True
        Me.Lista.RowHeadersVisible = False
        Me.Lista.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.Lista.Size = New System.Drawing.Size(530, 200)
        Me.Lista.TabIndex = 0
        '
        'LabelNombre
        '
        Me.LabelNombre.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.LabelNombre.AutoSize = True
        Me.LabelNombre.Location = New System.Drawing.Point(13, 254)
        Me.LabelNombre.Name = "LabelNombre"
        Me.LabelNombre.Size = New System.Drawing.Size(180, 17)
        Me.LabelNombre.Text = "Para qué es (Antena, Cable…):"
        '
        'TextNombre
        '
        Me.TextNombre.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.TextNombre.Location = New System.Drawing.Point(13, 274)
        Me.TextNombre.MaxLength = 40
        Me.TextNombre.Name = "TextNombre"
        Me.TextNombre.Size = New System.Drawing.Size(230, 22)
        Me.TextNombre.TabIndex = 1
        '
        'LabelAncho
        '
        Me.LabelAncho.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.LabelAncho.AutoSize = True
        Me.LabelAncho.Location = New System.Drawing.Point(255, 254)
        Me.LabelAncho.Name = "LabelAncho"
        Me.LabelAncho.Size = New System.Drawing.Size(80, 17)
        Me.LabelAncho.Text = "Ancho (mm)"
        '
        'TextAncho
        '
        Me.TextAncho.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.TextAncho.Location = New System.Drawing.Point(255, 274)
        Me.TextAncho.Name = "TextAncho"
        Me.TextAncho.Size = New System.Drawing.Size(80, 22)
        Me.TextAncho.TabIndex = 2
        '
        'LabelAlto
        '
        Me.LabelAlto.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.LabelAlto.AutoSize = True
        Me.LabelAlto.Location = New System.Drawing.Point(347, 254)
        Me.LabelAlto.Name = "LabelAlto"
        Me.LabelAlto.Size = New System.Drawing.Size(70, 17)
        Me.LabelAlto.Text = "Alto (mm)"
        '
        'TextAlto
        '
        Me.TextAlto.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.TextAlto.Location = New System.Drawing.Point(347, 274)
        Me.TextAlto.Name = "TextAlto"
        Me.TextAlto.Size = New System.Drawing.Size(80, 22)
        Me.TextAlto.TabIndex = 3
        '
        'BtnAgregar
        '
        Me.BtnAgregar.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.BtnAgregar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnAgregar.Location = New System.Drawing.Point(439, 271)
        Me.BtnAgregar.Name = "BtnAgregar"
        Me.BtnAgregar.Size = New System.Drawing.Size(104, 30)
        Me.BtnAgregar.TabIndex = 4
        Me.BtnAgregar.Text = "Agregar"
        Me.BtnAgregar.UseVisualStyleBackColor = True
        '
        'BtnRetirar
        '
        Me.BtnRetirar.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.BtnRetirar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnRetirar.Location = New System.Drawing.Point(13, 310)
        Me.BtnRetirar.Name = "BtnRetirar"
        Me.BtnRetirar.Size = New System.Drawing.Size(160, 30)
        Me.BtnRetirar.TabIndex = 5
        Me.BtnRetirar.Text = "Retirar el señalado"
        Me.BtnRetirar.UseVisualStyleBackColor = True
        '
        'BtnPrueba
        '
        Me.BtnPrueba.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.BtnPrueba.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnPrueba.Location = New System.Drawing.Point(179, 310)
        Me.BtnPrueba.Name = "BtnPrueba"
        Me.BtnPrueba.Size = New System.Drawing.Size(180, 30)
        Me.BtnPrueba.TabIndex = 6
        Me.BtnPrueba.Text = "Imprimir una de prueba"
        Me.BtnPrueba.UseVisualStyleBackColor = True
        '
        'LabelImpresora
        '
        Me.LabelImpresora.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.LabelImpresora.AutoSize = True
        Me.LabelImpresora.Location = New System.Drawing.Point(13, 360)
        Me.LabelImpresora.Name = "LabelImpresora"
        Me.LabelImpresora.Size = New System.Drawing.Size(300, 17)
        Me.LabelImpresora.Text = "Impresora:"
        '
        'BtnImpresora
        '
        Me.BtnImpresora.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.BtnImpresora.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnImpresora.Location = New System.Drawing.Point(13, 382)
        Me.BtnImpresora.Name = "BtnImpresora"
        Me.BtnImpresora.Size = New System.Drawing.Size(160, 30)
        Me.BtnImpresora.TabIndex = 7
        Me.BtnImpresora.Text = "Cambiar impresora…"
        Me.BtnImpresora.UseVisualStyleBackColor = True
        '
        'LabelPpp
        '
        Me.LabelPpp.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.LabelPpp.AutoSize = True
        Me.LabelPpp.Location = New System.Drawing.Point(190, 389)
        Me.LabelPpp.Name = "LabelPpp"
        Me.LabelPpp.Size = New System.Drawing.Size(150, 17)
        Me.LabelPpp.Text = "Resolución del cabezal:"
        '
        'ComboPpp
        '
        Me.ComboPpp.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.ComboPpp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPpp.Location = New System.Drawing.Point(348, 385)
        Me.ComboPpp.Name = "ComboPpp"
        Me.ComboPpp.Size = New System.Drawing.Size(195, 24)
        Me.ComboPpp.TabIndex = 8
        '
        'tamanosEtiqueta
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(556, 430)
        Me.Controls.Add(Me.LabelAyuda)
        Me.Controls.Add(Me.Lista)
        Me.Controls.Add(Me.LabelNombre)
        Me.Controls.Add(Me.TextNombre)
        Me.Controls.Add(Me.LabelAncho)
        Me.Controls.Add(Me.TextAncho)
        Me.Controls.Add(Me.LabelAlto)
        Me.Controls.Add(Me.TextAlto)
        Me.Controls.Add(Me.BtnAgregar)
        Me.Controls.Add(Me.BtnRetirar)
        Me.Controls.Add(Me.BtnPrueba)
        Me.Controls.Add(Me.LabelImpresora)
        Me.Controls.Add(Me.BtnImpresora)
        Me.Controls.Add(Me.LabelPpp)
        Me.Controls.Add(Me.ComboPpp)
        Me.MinimizeBox = False
        Me.Name = "tamanosEtiqueta"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Tamaños de etiqueta"
        CType(Me.Lista, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents LabelAyuda As System.Windows.Forms.Label
    Friend WithEvents Lista As System.Windows.Forms.DataGridView
    Friend WithEvents LabelNombre As System.Windows.Forms.Label
    Friend WithEvents TextNombre As System.Windows.Forms.TextBox
    Friend WithEvents LabelAncho As System.Windows.Forms.Label
    Friend WithEvents TextAncho As System.Windows.Forms.TextBox
    Friend WithEvents LabelAlto As System.Windows.Forms.Label
    Friend WithEvents TextAlto As System.Windows.Forms.TextBox
    Friend WithEvents BtnAgregar As System.Windows.Forms.Button
    Friend WithEvents BtnRetirar As System.Windows.Forms.Button
    Friend WithEvents BtnPrueba As System.Windows.Forms.Button
    Friend WithEvents LabelImpresora As System.Windows.Forms.Label
    Friend WithEvents BtnImpresora As System.Windows.Forms.Button
    Friend WithEvents LabelPpp As System.Windows.Forms.Label
    Friend WithEvents ComboPpp As System.Windows.Forms.ComboBox
End Class
