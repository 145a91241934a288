Partial Class prorrogaPago
    Inherits System.Windows.Forms.Form

    Private pestanas As TabControl

    Private txtBuscar As TextBox
    Private chkSoloAdeudo As CheckBox
    Private dgvClientes As DataGridView
    Private lblSeleccion As Label
    Private btnOtorgar As Button

    Private dgvVigentes As DataGridView
    Private lblResumenVigentes As Label
    Private btnCancelar As Button

    Private lblEstado As Label

End Class
