Partial Class MonitoreoRed
    Inherits System.Windows.Forms.Form

    Private lblEncabezado As Label
    Private chkCortados As CheckBox
    Private tabs As TabControl
    Private tabEnLinea As TabPage
    Private tabIncidencias As TabPage
    Private tabHistorial As TabPage
    Private dgvEnLinea As DataGridView
    Private dgvIncidencias As DataGridView
    Private cboPeriodo As ComboBox
    Private lblHistoria As Label
    Private rbConsumo As RadioButton
    Private rbDisponibilidad As RadioButton
    Private cboRango As ComboBox
    Private panelHistoria As PanelHistorial
    Private lblResumen As Label
    Private WithEvents reloj As System.Windows.Forms.Timer

End Class
