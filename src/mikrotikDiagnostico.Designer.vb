Partial Class mikrotikDiagnostico
    Inherits System.Windows.Forms.Form

    Private cboComunidad As System.Windows.Forms.ComboBox
    Private lblEstado As System.Windows.Forms.Label
    Private barraProgreso As System.Windows.Forms.ProgressBar
    Private pestanas As System.Windows.Forms.TabControl

    Private cboCliente As System.Windows.Forms.ComboBox
    Private chkIncluirCliente As System.Windows.Forms.CheckBox
    Private dgvResultado As System.Windows.Forms.DataGridView
    Private lblResumen As System.Windows.Forms.Label
    Private txtSalida As System.Windows.Forms.TextBox

    Private txtPrefijo As System.Windows.Forms.TextBox
    Private dgvDispositivos As System.Windows.Forms.DataGridView

    Private dgvClientesRed As System.Windows.Forms.DataGridView

    Private dtpDesde As System.Windows.Forms.DateTimePicker
    Private dtpHasta As System.Windows.Forms.DateTimePicker
    Private dgvHistorial As System.Windows.Forms.DataGridView
    Private dgvHistorialDetalle As System.Windows.Forms.DataGridView
End Class
