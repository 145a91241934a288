<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class altainventario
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
        components = New ComponentModel.Container()
        LabelCodigo = New Label()
        LabelDescripcion = New Label()
        TextDescripcion = New TextBox()
        LabelFamilia = New Label()
        ComboFamilia = New ComboBox()
        LabelProveedor = New Label()
        ComboProveedor = New ComboBox()
        LabelLugar = New Label()
        ComboLugar = New ComboBox()
        LabelEstado = New Label()
        ComboEstado = New ComboBox()
        LabelSerie = New Label()
        TextSerie = New TextBox()
        LabelMac = New Label()
        TextMac = New TextBox()
        ChkPorCantidad = New CheckBox()
        LabelCantidad = New Label()
        TextCantidad = New TextBox()
        LabelCosto = New Label()
        TextCosto = New TextBox()
        LabelCompra = New Label()
        FechaCompra = New DateTimePicker()
        ChkSinFechaCompra = New CheckBox()
        LabelObservaciones = New Label()
        TextObservaciones = New TextBox()
        LabelHistorial = New Label()
        GridHistorial = New DataGridView()
        BtnGuardar = New Button()
        PanelEtiquetas = New FlowLayoutPanel()
        CuadroFoto = New PictureBox()
        BtnFoto = New Button()
        CType(GridHistorial, ComponentModel.ISupportInitialize).BeginInit()
        CType(CuadroFoto, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' LabelCodigo
        ' 
        LabelCodigo.AutoSize = True
        LabelCodigo.Font = New Font("Segoe UI", 14F, FontStyle.Bold)
        LabelCodigo.Location = New Point(16, 14)
        LabelCodigo.Name = "LabelCodigo"
        LabelCodigo.Size = New Size(120, 25)
        LabelCodigo.Text = "Artículo nuevo"
        ' 
        ' LabelDescripcion
        ' 
        LabelDescripcion.AutoSize = True
        LabelDescripcion.Location = New Point(16, 56)
        LabelDescripcion.Name = "LabelDescripcion"
        LabelDescripcion.Size = New Size(70, 17)
        LabelDescripcion.Text = "Qué es:"
        ' 
        ' TextDescripcion
        ' 
        TextDescripcion.Location = New Point(120, 52)
        TextDescripcion.MaxLength = 120
        TextDescripcion.Name = "TextDescripcion"
        TextDescripcion.Size = New Size(460, 22)
        TextDescripcion.TabIndex = 0
        ' 
        ' LabelFamilia
        ' 
        LabelFamilia.AutoSize = True
        LabelFamilia.Location = New Point(16, 90)
        LabelFamilia.Name = "LabelFamilia"
        LabelFamilia.Size = New Size(60, 17)
        LabelFamilia.Text = "Familia:"
        ' 
        ' ComboFamilia
        ' 
        ComboFamilia.DropDownStyle = ComboBoxStyle.DropDownList
        ComboFamilia.Location = New Point(120, 86)
        ComboFamilia.Name = "ComboFamilia"
        ComboFamilia.Size = New Size(220, 24)
        ComboFamilia.TabIndex = 1
        ' 
        ' LabelProveedor
        ' 
        LabelProveedor.AutoSize = True
        LabelProveedor.Location = New Point(360, 90)
        LabelProveedor.Name = "LabelProveedor"
        LabelProveedor.Size = New Size(75, 17)
        LabelProveedor.Text = "Proveedor:"
        ' 
        ' ComboProveedor
        ' 
        ComboProveedor.DropDownStyle = ComboBoxStyle.DropDownList
        ComboProveedor.Location = New Point(444, 86)
        ComboProveedor.Name = "ComboProveedor"
        ComboProveedor.Size = New Size(136, 24)
        ComboProveedor.TabIndex = 2
        ' 
        ' LabelLugar
        ' 
        LabelLugar.AutoSize = True
        LabelLugar.Location = New Point(16, 124)
        LabelLugar.Name = "LabelLugar"
        LabelLugar.Size = New Size(90, 17)
        LabelLugar.Text = "Dónde está:"
        ' 
        ' ComboLugar
        ' 
        ComboLugar.DropDownStyle = ComboBoxStyle.DropDownList
        ComboLugar.Location = New Point(120, 120)
        ComboLugar.Name = "ComboLugar"
        ComboLugar.Size = New Size(220, 24)
        ComboLugar.TabIndex = 3
        ' 
        ' LabelEstado
        ' 
        LabelEstado.AutoSize = True
        LabelEstado.Location = New Point(360, 124)
        LabelEstado.Name = "LabelEstado"
        LabelEstado.Size = New Size(56, 17)
        LabelEstado.Text = "Estado:"
        ' 
        ' ComboEstado
        ' 
        ComboEstado.DropDownStyle = ComboBoxStyle.DropDownList
        ComboEstado.Location = New Point(444, 120)
        ComboEstado.Name = "ComboEstado"
        ComboEstado.Size = New Size(136, 24)
        ComboEstado.TabIndex = 4
        ' 
        ' LabelSerie
        ' 
        LabelSerie.AutoSize = True
        LabelSerie.Location = New Point(16, 158)
        LabelSerie.Name = "LabelSerie"
        LabelSerie.Size = New Size(45, 17)
        LabelSerie.Text = "Serie:"
        ' 
        ' TextSerie
        ' 
        TextSerie.Location = New Point(120, 154)
        TextSerie.MaxLength = 60
        TextSerie.Name = "TextSerie"
        TextSerie.Size = New Size(220, 22)
        TextSerie.TabIndex = 5
        ' 
        ' LabelMac
        ' 
        LabelMac.AutoSize = True
        LabelMac.Location = New Point(360, 158)
        LabelMac.Name = "LabelMac"
        LabelMac.Size = New Size(40, 17)
        LabelMac.Text = "MAC:"
        ' 
        ' TextMac
        ' 
        TextMac.Location = New Point(444, 154)
        TextMac.MaxLength = 20
        TextMac.Name = "TextMac"
        TextMac.Size = New Size(136, 22)
        TextMac.TabIndex = 6
        ' 
        ' ChkPorCantidad
        ' 
        ChkPorCantidad.AutoSize = True
        ChkPorCantidad.Location = New Point(120, 190)
        ChkPorCantidad.Name = "ChkPorCantidad"
        ChkPorCantidad.Size = New Size(230, 21)
        ChkPorCantidad.TabIndex = 7
        ChkPorCantidad.Text = "Se cuenta por montón"
        ChkPorCantidad.UseVisualStyleBackColor = True
        ' 
        ' LabelCantidad
        ' 
        LabelCantidad.AutoSize = True
        LabelCantidad.Location = New Point(360, 191)
        LabelCantidad.Name = "LabelCantidad"
        LabelCantidad.Size = New Size(70, 17)
        LabelCantidad.Text = "Cantidad:"
        ' 
        ' TextCantidad
        ' 
        TextCantidad.Location = New Point(444, 188)
        TextCantidad.Name = "TextCantidad"
        TextCantidad.Size = New Size(136, 22)
        TextCantidad.TabIndex = 8
        TextCantidad.Text = "1"
        ' 
        ' LabelCosto
        ' 
        LabelCosto.AutoSize = True
        LabelCosto.Location = New Point(16, 226)
        LabelCosto.Name = "LabelCosto"
        LabelCosto.Size = New Size(48, 17)
        LabelCosto.Text = "Costo:"
        ' 
        ' TextCosto
        ' 
        TextCosto.Location = New Point(120, 222)
        TextCosto.Name = "TextCosto"
        TextCosto.Size = New Size(220, 22)
        TextCosto.TabIndex = 9
        ' 
        ' LabelCompra
        ' 
        LabelCompra.AutoSize = True
        LabelCompra.Location = New Point(360, 226)
        LabelCompra.Name = "LabelCompra"
        LabelCompra.Size = New Size(70, 17)
        LabelCompra.Text = "Comprado:"
        ' 
        ' FechaCompra
        ' 
        FechaCompra.Format = DateTimePickerFormat.[Short]
        FechaCompra.Location = New Point(444, 222)
        FechaCompra.Name = "FechaCompra"
        FechaCompra.Size = New Size(136, 22)
        FechaCompra.TabIndex = 10
        ' 
        ' ChkSinFechaCompra
        ' 
        ChkSinFechaCompra.AutoSize = True
        ChkSinFechaCompra.Checked = True
        ChkSinFechaCompra.CheckState = CheckState.Checked
        ChkSinFechaCompra.Location = New Point(444, 250)
        ChkSinFechaCompra.Name = "ChkSinFechaCompra"
        ChkSinFechaCompra.Size = New Size(136, 21)
        ChkSinFechaCompra.TabIndex = 11
        ChkSinFechaCompra.Text = "No se sabe"
        ChkSinFechaCompra.UseVisualStyleBackColor = True
        ' 
        ' LabelObservaciones
        ' 
        LabelObservaciones.AutoSize = True
        LabelObservaciones.Location = New Point(16, 284)
        LabelObservaciones.Name = "LabelObservaciones"
        LabelObservaciones.Size = New Size(60, 17)
        LabelObservaciones.Text = "Notas:"
        ' 
        ' TextObservaciones
        ' 
        TextObservaciones.Location = New Point(120, 280)
        TextObservaciones.Multiline = True
        TextObservaciones.Name = "TextObservaciones"
        TextObservaciones.ScrollBars = ScrollBars.Vertical
        TextObservaciones.Size = New Size(460, 70)
        TextObservaciones.TabIndex = 12
        ' 
        ' LabelHistorial
        ' 
        LabelHistorial.AutoSize = True
        LabelHistorial.Location = New Point(16, 366)
        LabelHistorial.Name = "LabelHistorial"
        LabelHistorial.Size = New Size(150, 17)
        LabelHistorial.Text = "Por dónde ha pasado:"
        ' 
        ' GridHistorial
        ' 
        GridHistorial.AllowUserToAddRows = False
        GridHistorial.AllowUserToDeleteRows = False
        GridHistorial.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        GridHistorial.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        GridHistorial.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        GridHistorial.Location = New Point(16, 388)
        GridHistorial.Name = "GridHistorial"
        GridHistorial.ReadOnly = True
        GridHistorial.RowHeadersVisible = False
        GridHistorial.Size = New Size(564, 150)
        GridHistorial.TabIndex = 13
        ' 
        ' BtnGuardar
        ' 
        BtnGuardar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        BtnGuardar.FlatStyle = FlatStyle.Flat
        BtnGuardar.Location = New Point(16, 550)
        BtnGuardar.Name = "BtnGuardar"
        BtnGuardar.Size = New Size(160, 36)
        BtnGuardar.TabIndex = 14
        BtnGuardar.Text = "Guardar"
        BtnGuardar.UseVisualStyleBackColor = True
        ' 
        ' PanelEtiquetas
        ' 
        PanelEtiquetas.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        PanelEtiquetas.Location = New Point(184, 548)
        PanelEtiquetas.Name = "PanelEtiquetas"
        PanelEtiquetas.Size = New Size(680, 40)
        PanelEtiquetas.TabIndex = 15
        PanelEtiquetas.WrapContents = False
        ' 
        ' CuadroFoto
        ' 
        CuadroFoto.BackColor = SystemColors.ControlLight
        CuadroFoto.BorderStyle = BorderStyle.FixedSingle
        CuadroFoto.Location = New Point(600, 52)
        CuadroFoto.Name = "CuadroFoto"
        CuadroFoto.Size = New Size(260, 260)
        CuadroFoto.SizeMode = PictureBoxSizeMode.Zoom
        CuadroFoto.TabStop = False
        ' 
        ' BtnFoto
        ' 
        BtnFoto.FlatStyle = FlatStyle.Flat
        BtnFoto.Location = New Point(600, 320)
        BtnFoto.Name = "BtnFoto"
        BtnFoto.Size = New Size(260, 34)
        BtnFoto.TabIndex = 16
        BtnFoto.Text = "Poner foto…"
        BtnFoto.UseVisualStyleBackColor = True
        ' 
        ' altainventario
        ' 
        AutoScaleDimensions = New SizeF(8F, 16F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(880, 600)
        Controls.Add(LabelCodigo)
        Controls.Add(LabelDescripcion)
        Controls.Add(TextDescripcion)
        Controls.Add(LabelFamilia)
        Controls.Add(ComboFamilia)
        Controls.Add(LabelProveedor)
        Controls.Add(ComboProveedor)
        Controls.Add(LabelLugar)
        Controls.Add(ComboLugar)
        Controls.Add(LabelEstado)
        Controls.Add(ComboEstado)
        Controls.Add(LabelSerie)
        Controls.Add(TextSerie)
        Controls.Add(LabelMac)
        Controls.Add(TextMac)
        Controls.Add(ChkPorCantidad)
        Controls.Add(LabelCantidad)
        Controls.Add(TextCantidad)
        Controls.Add(LabelCosto)
        Controls.Add(TextCosto)
        Controls.Add(LabelCompra)
        Controls.Add(FechaCompra)
        Controls.Add(ChkSinFechaCompra)
        Controls.Add(LabelObservaciones)
        Controls.Add(TextObservaciones)
        Controls.Add(LabelHistorial)
        Controls.Add(GridHistorial)
        Controls.Add(BtnGuardar)
        Controls.Add(PanelEtiquetas)
        Controls.Add(CuadroFoto)
        Controls.Add(BtnFoto)
        MinimizeBox = False
        Name = "altainventario"
        StartPosition = FormStartPosition.CenterParent
        Text = "Artículo del inventario"
        CType(GridHistorial, ComponentModel.ISupportInitialize).EndInit()
        CType(CuadroFoto, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents LabelCodigo As Label
    Friend WithEvents LabelDescripcion As Label
    Friend WithEvents TextDescripcion As TextBox
    Friend WithEvents LabelFamilia As Label
    Friend WithEvents ComboFamilia As ComboBox
    Friend WithEvents LabelProveedor As Label
    Friend WithEvents ComboProveedor As ComboBox
    Friend WithEvents LabelLugar As Label
    Friend WithEvents ComboLugar As ComboBox
    Friend WithEvents LabelEstado As Label
    Friend WithEvents ComboEstado As ComboBox
    Friend WithEvents LabelSerie As Label
    Friend WithEvents TextSerie As TextBox
    Friend WithEvents LabelMac As Label
    Friend WithEvents TextMac As TextBox
    Friend WithEvents ChkPorCantidad As CheckBox
    Friend WithEvents LabelCantidad As Label
    Friend WithEvents TextCantidad As TextBox
    Friend WithEvents LabelCosto As Label
    Friend WithEvents TextCosto As TextBox
    Friend WithEvents LabelCompra As Label
    Friend WithEvents FechaCompra As DateTimePicker
    Friend WithEvents ChkSinFechaCompra As CheckBox
    Friend WithEvents LabelObservaciones As Label
    Friend WithEvents TextObservaciones As TextBox
    Friend WithEvents LabelHistorial As Label
    Friend WithEvents GridHistorial As DataGridView
    Friend WithEvents BtnGuardar As Button
    Friend WithEvents PanelEtiquetas As FlowLayoutPanel
    Friend WithEvents CuadroFoto As PictureBox
    Friend WithEvents BtnFoto As Button
End Class
