<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mantenimientoBD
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
        Me.lblEsquema = New System.Windows.Forms.Label()
        Me.grpMigraciones = New System.Windows.Forms.GroupBox()
        Me.lstMigraciones = New System.Windows.Forms.ListBox()
        Me.btnAplicarMigraciones = New System.Windows.Forms.Button()
        Me.grpEstructura = New System.Windows.Forms.GroupBox()
        Me.lstFaltantes = New System.Windows.Forms.ListBox()
        Me.btnEstandarizar = New System.Windows.Forms.Button()
        Me.btnRevisar = New System.Windows.Forms.Button()
        Me.txtResultado = New System.Windows.Forms.TextBox()
        Me.grpMigraciones.SuspendLayout()
        Me.grpEstructura.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblEsquema
        '
        Me.lblEsquema.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblEsquema.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEsquema.Location = New System.Drawing.Point(12, 12)
        Me.lblEsquema.Name = "lblEsquema"
        Me.lblEsquema.Size = New System.Drawing.Size(736, 20)
        Me.lblEsquema.TabIndex = 0
        Me.lblEsquema.Text = "Esquema de la base:"
        '
        'grpMigraciones
        '
        Me.grpMigraciones.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpMigraciones.Controls.Add(Me.lstMigraciones)
        Me.grpMigraciones.Controls.Add(Me.btnAplicarMigraciones)
        Me.grpMigraciones.Location = New System.Drawing.Point(12, 40)
        Me.grpMigraciones.Name = "grpMigraciones"
        Me.grpMigraciones.Size = New System.Drawing.Size(736, 170)
        Me.grpMigraciones.TabIndex = 1
        Me.grpMigraciones.TabStop = False
        Me.grpMigraciones.Text = "Cambios de esquema pendientes"
        '
        'lstMigraciones
        '
        Me.lstMigraciones.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstMigraciones.FormattingEnabled = True
        Me.lstMigraciones.HorizontalScrollbar = True
        Me.lstMigraciones.Location = New System.Drawing.Point(10, 20)
        Me.lstMigraciones.Name = "lstMigraciones"
        Me.lstMigraciones.Size = New System.Drawing.Size(716, 108)
        Me.lstMigraciones.TabIndex = 0
        '
        'btnAplicarMigraciones
        '
        Me.btnAplicarMigraciones.Location = New System.Drawing.Point(10, 134)
        Me.btnAplicarMigraciones.Name = "btnAplicarMigraciones"
        Me.btnAplicarMigraciones.Size = New System.Drawing.Size(240, 27)
        Me.btnAplicarMigraciones.TabIndex = 1
        Me.btnAplicarMigraciones.Text = "Aplicar los cambios de esquema"
        Me.btnAplicarMigraciones.UseVisualStyleBackColor = True
        '
        'grpEstructura
        '
        Me.grpEstructura.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpEstructura.Controls.Add(Me.lstFaltantes)
        Me.grpEstructura.Controls.Add(Me.btnEstandarizar)
        Me.grpEstructura.Location = New System.Drawing.Point(12, 216)
        Me.grpEstructura.Name = "grpEstructura"
        Me.grpEstructura.Size = New System.Drawing.Size(736, 170)
        Me.grpEstructura.TabIndex = 2
        Me.grpEstructura.TabStop = False
        Me.grpEstructura.Text = "Piezas de la estructura estándar que le faltan a la base"
        '
        'lstFaltantes
        '
        Me.lstFaltantes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstFaltantes.FormattingEnabled = True
        Me.lstFaltantes.HorizontalScrollbar = True
        Me.lstFaltantes.Location = New System.Drawing.Point(10, 20)
        Me.lstFaltantes.Name = "lstFaltantes"
        Me.lstFaltantes.Size = New System.Drawing.Size(716, 108)
        Me.lstFaltantes.TabIndex = 0
        '
        'btnEstandarizar
        '
        Me.btnEstandarizar.Location = New System.Drawing.Point(10, 134)
        Me.btnEstandarizar.Name = "btnEstandarizar"
        Me.btnEstandarizar.Size = New System.Drawing.Size(240, 27)
        Me.btnEstandarizar.TabIndex = 1
        Me.btnEstandarizar.Text = "Estandarizar (agregar lo que falta)"
        Me.btnEstandarizar.UseVisualStyleBackColor = True
        '
        'btnRevisar
        '
        Me.btnRevisar.Location = New System.Drawing.Point(12, 392)
        Me.btnRevisar.Name = "btnRevisar"
        Me.btnRevisar.Size = New System.Drawing.Size(160, 27)
        Me.btnRevisar.TabIndex = 3
        Me.btnRevisar.Text = "Volver a revisar"
        Me.btnRevisar.UseVisualStyleBackColor = True
        '
        'txtResultado
        '
        Me.txtResultado.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResultado.Location = New System.Drawing.Point(12, 425)
        Me.txtResultado.Multiline = True
        Me.txtResultado.Name = "txtResultado"
        Me.txtResultado.ReadOnly = True
        Me.txtResultado.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtResultado.Size = New System.Drawing.Size(736, 124)
        Me.txtResultado.TabIndex = 4
        Me.txtResultado.WordWrap = False
        '
        'mantenimientoBD
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(760, 561)
        Me.Controls.Add(Me.txtResultado)
        Me.Controls.Add(Me.btnRevisar)
        Me.Controls.Add(Me.grpEstructura)
        Me.Controls.Add(Me.grpMigraciones)
        Me.Controls.Add(Me.lblEsquema)
        Me.Name = "mantenimientoBD"
        Me.Text = "Mantenimiento de BD"
        Me.grpMigraciones.ResumeLayout(False)
        Me.grpEstructura.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblEsquema As Label
    Friend WithEvents grpMigraciones As GroupBox
    Friend WithEvents lstMigraciones As ListBox
    Friend WithEvents btnAplicarMigraciones As Button
    Friend WithEvents grpEstructura As GroupBox
    Friend WithEvents lstFaltantes As ListBox
    Friend WithEvents btnEstandarizar As Button
    Friend WithEvents btnRevisar As Button
    Friend WithEvents txtResultado As TextBox
End Class
