Partial Class CajaGeneral
    Inherits Form

    Private pestanas As TabControl
    Private cboConcepto As ComboBox
    Private lblTipo As Label
    Private txtBeneficiario As TextBox
    Private txtCantidad As TextBox
    Private txtDescripcion As TextBox
    Private btnRegistrar As Button
    Private dgvHoy As DataGridView
    Private cboAnio As ComboBox
    Private cboMes As ComboBox
    Private txtBuscar As TextBox
    Private dgvMovimientos As DataGridView
    Private lblTotales As Label
    Private dtpFechaEdicion As DateTimePicker
    Private cboConceptoEdicion As ComboBox
    Private txtBeneficiarioEdicion As TextBox
    Private txtCantidadEdicion As TextBox
    Private txtDescripcionEdicion As TextBox
    Private lblDeQuienEdicion As Label
    Private lblDeQuienAviso As Label
    Private btnGuardar As Button
    Private btnCancelarMovimiento As Button
    Private lblEstado As Label

End Class
