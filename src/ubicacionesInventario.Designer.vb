<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ubicacionesInventario
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Arbol = New System.Windows.Forms.TreeView()
        Me.LabelAyuda = New System.Windows.Forms.Label()
        Me.LabelNombre = New System.Windows.Forms.Label()
        Me.TextNombre = New System.Windows.Forms.TextBox()
        Me.LabelTipo = New System.Windows.Forms.Label()
        Me.ComboTipo = New System.Windows.Forms.ComboBox()
        Me.BtnAgregar = New System.Windows.Forms.Button()
        Me.LabelCuantos = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'LabelAyuda
        '
        Me.LabelAyuda.AutoSize = True
        Me.LabelAyuda.Location = New System.Drawing.Point(13, 12)
        Me.LabelAyuda.Name = "LabelAyuda"
        Me.LabelAyuda.Size = New System.Drawing.Size(400, 17)
        Me.LabelAyuda.Text = "Señala dónde va el lugar nuevo y escribe su nombre. Sin señalar nada, queda arrib" & _
    "a."
        '
        'Arbol
        '
        Me.Arbol.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Arbol.HideSelection = False
        Me.Arbol.Location = New System.Drawing.Point(13, 38)
        Me.Arbol.Name = "Arbol"
        Me.Arbol.Size = New System.Drawing.Size(470, 320)
        Me.Arbol.TabIndex = 0
        '
        'LabelCuantos
        '
        Me.LabelCuantos.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelCuantos.AutoSize = True
        Me.LabelCuantos.Location = New System.Drawing.Point(13, 368)
        Me.LabelCuantos.Name = "LabelCuantos"
        Me.LabelCuantos.Size = New System.Drawing.Size(0, 17)
        '
        'LabelNombre
        '
        Me.LabelNombre.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelNombre.AutoSize = True
        Me.LabelNombre.Location = New System.Drawing.Point(13, 400)
        Me.LabelNombre.Name = "LabelNombre"
        Me.LabelNombre.Size = New System.Drawing.Size(64, 17)
        Me.LabelNombre.Text = "Nombre:"
        '
        'TextNombre
        '
        Me.TextNombre.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TextNombre.Location = New System.Drawing.Point(84, 396)
        Me.TextNombre.MaxLength = 60
        Me.TextNombre.Name = "TextNombre"
        Me.TextNombre.Size = New System.Drawing.Size(180, 22)
        Me.TextNombre.TabIndex = 1
        '
        'LabelTipo
        '
        Me.LabelTipo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelTipo.AutoSize = True
        Me.LabelTipo.Location = New System.Drawing.Point(274, 400)
        Me.LabelTipo.Name = "LabelTipo"
        Me.LabelTipo.Size = New System.Drawing.Size(40, 17)
        Me.LabelTipo.Text = "Tipo:"
        '
        'ComboTipo
        '
        Me.ComboTipo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ComboTipo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboTipo.Location = New System.Drawing.Point(320, 396)
        Me.ComboTipo.Name = "ComboTipo"
        Me.ComboTipo.Size = New System.Drawing.Size(163, 24)
        Me.ComboTipo.TabIndex = 2
        '
        'BtnAgregar
        '
        Me.BtnAgregar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnAgregar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnAgregar.Location = New System.Drawing.Point(13, 430)
        Me.BtnAgregar.Name = "BtnAgregar"
        Me.BtnAgregar.Size = New System.Drawing.Size(180, 34)
        Me.BtnAgregar.TabIndex = 3
        Me.BtnAgregar.Text = "Agregar el lugar"
        Me.BtnAgregar.UseVisualStyleBackColor = True
        '
        'ubicacionesInventario
        '
        Me.AcceptButton = Me.BtnAgregar
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(496, 478)
        Me.Controls.Add(Me.LabelAyuda)
        Me.Controls.Add(Me.Arbol)
        Me.Controls.Add(Me.LabelCuantos)
        Me.Controls.Add(Me.LabelNombre)
        Me.Controls.Add(Me.TextNombre)
        Me.Controls.Add(Me.LabelTipo)
        Me.Controls.Add(Me.ComboTipo)
        Me.Controls.Add(Me.BtnAgregar)
        Me.MinimizeBox = False
        Me.Name = "ubicacionesInventario"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Lugares del inventario"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Arbol As TreeView
    Friend WithEvents LabelAyuda As Label
    Friend WithEvents LabelCuantos As Label
    Friend WithEvents LabelNombre As Label
    Friend WithEvents TextNombre As TextBox
    Friend WithEvents LabelTipo As Label
    Friend WithEvents ComboTipo As ComboBox
    Friend WithEvents BtnAgregar As Button
End Class
