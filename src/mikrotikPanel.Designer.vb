Partial Public Class mikrotikPanel
    Inherits System.Windows.Forms.Form

    ' --- Controles ---
    Private lblConexion As System.Windows.Forms.Label
    Private txtBuscar As System.Windows.Forms.TextBox
    Private chkSoloActivos As System.Windows.Forms.CheckBox
    Private dgvClientes As System.Windows.Forms.DataGridView
    Private txtSalida As System.Windows.Forms.TextBox
    Private lblEstado As System.Windows.Forms.Label
    Private barraProgreso As System.Windows.Forms.ProgressBar
    Private txtSubida As System.Windows.Forms.TextBox
    Private txtBajada As System.Windows.Forms.TextBox
    Private btnAlta As System.Windows.Forms.Button
    Private btnCortar As System.Windows.Forms.Button
    Private btnActivar As System.Windows.Forms.Button
    Private btnVelocidad As System.Windows.Forms.Button
    Private btnRevisar As System.Windows.Forms.Button
    Private btnGuardarDatos As System.Windows.Forms.Button
    Private btnCortados As System.Windows.Forms.Button
    Private btnActivos As System.Windows.Forms.Button
    Private btnConfigurar As System.Windows.Forms.Button

End Class
