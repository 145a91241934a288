Partial Class apiConfig
    Inherits System.Windows.Forms.Form

    Private pestanas As System.Windows.Forms.TabControl

    ' --- Pestaña "Llaves" ---
    Private txtNombre As System.Windows.Forms.TextBox
    Private btnGenerar As System.Windows.Forms.Button
    Private btnRevocar As System.Windows.Forms.Button
    Private dgvTokens As System.Windows.Forms.DataGridView
    Private lblTokens As System.Windows.Forms.Label

    ' --- Pestaña "Bitácora" ---
    Private dtpDesde As System.Windows.Forms.DateTimePicker
    Private dtpHasta As System.Windows.Forms.DateTimePicker
    Private dgvBitacora As System.Windows.Forms.DataGridView
    Private lblBitacora As System.Windows.Forms.Label
End Class
