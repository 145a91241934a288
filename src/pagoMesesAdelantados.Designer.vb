<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class pagoMesesAdelantados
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
        Me.lblClave = New System.Windows.Forms.Label()
        Me.txtClave = New System.Windows.Forms.TextBox()
        Me.lblNombre = New System.Windows.Forms.Label()
        Me.txtNombre = New System.Windows.Forms.TextBox()
        Me.lblComunidad = New System.Windows.Forms.Label()
        Me.txtComunidad = New System.Windows.Forms.TextBox()
        Me.lblCuota = New System.Windows.Forms.Label()
        Me.txtCuota = New System.Windows.Forms.TextBox()
        Me.lblMeses = New System.Windows.Forms.Label()
        Me.cboMeses = New System.Windows.Forms.ComboBox()
        Me.dgvPreview = New System.Windows.Forms.DataGridView()
        Me.lblTotal = New System.Windows.Forms.Label()
        Me.txtTotal = New System.Windows.Forms.TextBox()
        Me.lblFecha = New System.Windows.Forms.Label()
        Me.lblFormaPago = New System.Windows.Forms.Label()
        Me.cboFormaPago = New System.Windows.Forms.ComboBox()
        Me.btnRegistrar = New System.Windows.Forms.Button()
        Me.PrintPreviewDialog1 = New System.Windows.Forms.PrintPreviewDialog()
        CType(Me.dgvPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblClave
        '
        Me.lblClave.AutoSize = True
        Me.lblClave.Location = New System.Drawing.Point(12, 18)
        Me.lblClave.Name = "lblClave"
        Me.lblClave.Size = New System.Drawing.Size(38, 13)
        Me.lblClave.TabIndex = 0
        Me.lblClave.Text = "Clave:"
        '
        'txtClave
        '
        Me.txtClave.Location = New System.Drawing.Point(70, 15)
        Me.txtClave.Name = "txtClave"
        Me.txtClave.ReadOnly = True
        Me.txtClave.Size = New System.Drawing.Size(50, 20)
        Me.txtClave.TabIndex = 1
        '
        'lblNombre
        '
        Me.lblNombre.AutoSize = True
        Me.lblNombre.Location = New System.Drawing.Point(140, 18)
        Me.lblNombre.Name = "lblNombre"
        Me.lblNombre.Size = New System.Drawing.Size(50, 13)
        Me.lblNombre.TabIndex = 2
        Me.lblNombre.Text = "Nombre:"
        '
        'txtNombre
        '
        Me.txtNombre.Location = New System.Drawing.Point(195, 15)
        Me.txtNombre.Name = "txtNombre"
        Me.txtNombre.ReadOnly = True
        Me.txtNombre.Size = New System.Drawing.Size(255, 20)
        Me.txtNombre.TabIndex = 3
        '
        'lblComunidad
        '
        Me.lblComunidad.AutoSize = True
        Me.lblComunidad.Location = New System.Drawing.Point(12, 48)
        Me.lblComunidad.Name = "lblComunidad"
        Me.lblComunidad.Size = New System.Drawing.Size(65, 13)
        Me.lblComunidad.TabIndex = 4
        Me.lblComunidad.Text = "Comunidad:"
        '
        'txtComunidad
        '
        Me.txtComunidad.Location = New System.Drawing.Point(90, 45)
        Me.txtComunidad.Name = "txtComunidad"
        Me.txtComunidad.ReadOnly = True
        Me.txtComunidad.Size = New System.Drawing.Size(180, 20)
        Me.txtComunidad.TabIndex = 5
        '
        'lblCuota
        '
        Me.lblCuota.AutoSize = True
        Me.lblCuota.Location = New System.Drawing.Point(287, 48)
        Me.lblCuota.Name = "lblCuota"
        Me.lblCuota.Size = New System.Drawing.Size(79, 13)
        Me.lblCuota.TabIndex = 6
        Me.lblCuota.Text = "Cuota mensual:"
        '
        'txtCuota
        '
        Me.txtCuota.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCuota.Location = New System.Drawing.Point(370, 45)
        Me.txtCuota.Name = "txtCuota"
        Me.txtCuota.ReadOnly = True
        Me.txtCuota.Size = New System.Drawing.Size(90, 20)
        Me.txtCuota.TabIndex = 7
        '
        'lblMeses
        '
        Me.lblMeses.AutoSize = True
        Me.lblMeses.Location = New System.Drawing.Point(12, 82)
        Me.lblMeses.Name = "lblMeses"
        Me.lblMeses.Size = New System.Drawing.Size(83, 13)
        Me.lblMeses.TabIndex = 8
        Me.lblMeses.Text = "Meses a pagar:"
        '
        'cboMeses
        '
        Me.cboMeses.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMeses.FormattingEnabled = True
        Me.cboMeses.Location = New System.Drawing.Point(120, 79)
        Me.cboMeses.Name = "cboMeses"
        Me.cboMeses.Size = New System.Drawing.Size(340, 21)
        Me.cboMeses.TabIndex = 9
        '
        'dgvPreview
        '
        Me.dgvPreview.AllowUserToAddRows = False
        Me.dgvPreview.AllowUserToDeleteRows = False
        Me.dgvPreview.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvPreview.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvPreview.Location = New System.Drawing.Point(12, 115)
        Me.dgvPreview.Name = "dgvPreview"
        Me.dgvPreview.ReadOnly = True
        Me.dgvPreview.Size = New System.Drawing.Size(460, 150)
        Me.dgvPreview.TabIndex = 10
        '
        'lblTotal
        '
        Me.lblTotal.AutoSize = True
        Me.lblTotal.Location = New System.Drawing.Point(12, 282)
        Me.lblTotal.Name = "lblTotal"
        Me.lblTotal.Size = New System.Drawing.Size(70, 13)
        Me.lblTotal.TabIndex = 11
        Me.lblTotal.Text = "Total a cobrar:"
        '
        'txtTotal
        '
        Me.txtTotal.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTotal.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.txtTotal.Location = New System.Drawing.Point(120, 275)
        Me.txtTotal.Name = "txtTotal"
        Me.txtTotal.ReadOnly = True
        Me.txtTotal.Size = New System.Drawing.Size(180, 30)
        Me.txtTotal.TabIndex = 12
        '
        'lblFecha
        '
        Me.lblFecha.AutoSize = True
        Me.lblFecha.Location = New System.Drawing.Point(12, 320)
        Me.lblFecha.Name = "lblFecha"
        Me.lblFecha.Size = New System.Drawing.Size(75, 13)
        Me.lblFecha.TabIndex = 13
        Me.lblFecha.Text = "Fecha de pago:"
        '
        'lblFormaPago
        '
        Me.lblFormaPago.AutoSize = True
        Me.lblFormaPago.Location = New System.Drawing.Point(12, 350)
        Me.lblFormaPago.Name = "lblFormaPago"
        Me.lblFormaPago.Size = New System.Drawing.Size(80, 13)
        Me.lblFormaPago.TabIndex = 15
        Me.lblFormaPago.Text = "Forma de pago:"
        '
        'cboFormaPago
        '
        Me.cboFormaPago.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFormaPago.FormattingEnabled = True
        Me.cboFormaPago.Location = New System.Drawing.Point(120, 347)
        Me.cboFormaPago.Name = "cboFormaPago"
        Me.cboFormaPago.Size = New System.Drawing.Size(200, 21)
        Me.cboFormaPago.TabIndex = 16
        '
        'btnRegistrar
        '
        Me.btnRegistrar.Location = New System.Drawing.Point(120, 385)
        Me.btnRegistrar.Name = "btnRegistrar"
        Me.btnRegistrar.Size = New System.Drawing.Size(280, 45)
        Me.btnRegistrar.TabIndex = 17
        Me.btnRegistrar.Text = "Registrar pago y generar recibo"
        Me.btnRegistrar.UseVisualStyleBackColor = True
        '
        'PrintPreviewDialog1
        '
        Me.PrintPreviewDialog1.AutoScrollMargin = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog1.AutoScrollMinSize = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog1.ClientSize = New System.Drawing.Size(400, 300)
        Me.PrintPreviewDialog1.Enabled = True
        Me.PrintPreviewDialog1.Name = "PrintPreviewDialog1"
        Me.PrintPreviewDialog1.Visible = False
        '
        'pagoMesesAdelantados
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(496, 450)
        Me.Controls.Add(Me.btnRegistrar)
        Me.Controls.Add(Me.cboFormaPago)
        Me.Controls.Add(Me.lblFormaPago)
        Me.Controls.Add(Me.lblFecha)
        Me.Controls.Add(Me.txtTotal)
        Me.Controls.Add(Me.lblTotal)
        Me.Controls.Add(Me.dgvPreview)
        Me.Controls.Add(Me.cboMeses)
        Me.Controls.Add(Me.lblMeses)
        Me.Controls.Add(Me.txtCuota)
        Me.Controls.Add(Me.lblCuota)
        Me.Controls.Add(Me.txtComunidad)
        Me.Controls.Add(Me.lblComunidad)
        Me.Controls.Add(Me.txtNombre)
        Me.Controls.Add(Me.lblNombre)
        Me.Controls.Add(Me.txtClave)
        Me.Controls.Add(Me.lblClave)
        Me.Name = "pagoMesesAdelantados"
        Me.Text = "Pago de Meses Adelantados"
        CType(Me.dgvPreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblClave As Label
    Friend WithEvents txtClave As TextBox
    Friend WithEvents lblNombre As Label
    Friend WithEvents txtNombre As TextBox
    Friend WithEvents lblComunidad As Label
    Friend WithEvents txtComunidad As TextBox
    Friend WithEvents lblCuota As Label
    Friend WithEvents txtCuota As TextBox
    Friend WithEvents lblMeses As Label
    Friend WithEvents cboMeses As ComboBox
    Friend WithEvents dgvPreview As DataGridView
    Friend WithEvents lblTotal As Label
    Friend WithEvents txtTotal As TextBox
    Friend WithEvents lblFecha As Label
    Friend WithEvents lblFormaPago As Label
    Friend WithEvents cboFormaPago As ComboBox
    Friend WithEvents btnRegistrar As Button
    Friend WithEvents PrintPreviewDialog1 As PrintPreviewDialog
End Class
