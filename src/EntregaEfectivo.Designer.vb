Partial Class EntregaEfectivo
    Inherits Form

    Private pestanas As TabControl

    ' Pestaña "Hacer el corte".
    Private lblDesde As Label
    Private lblFondo As Label
    Private lblCobros As Label
    Private lblIngresos As Label
    Private lblGastos As Label
    Private lblDebe As Label
    Private cboEntrega As ComboBox
    Private txtEntregado As TextBox
    Private txtQueda As TextBox
    Private txtNota As TextBox
    Private lblDiferencia As Label
    Private btnCorte As Button
    Private dgvPendiente As DataGridView

    ' Pestaña "Cortes anteriores".
    Private dgvCortes As DataGridView
    Private dgvDetalleCorte As DataGridView

    Private lblEstado As Label

End Class
