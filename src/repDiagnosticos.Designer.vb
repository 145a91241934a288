Partial Class repDiagnosticos
    Inherits System.Windows.Forms.Form

    Private dtpDesde As DateTimePicker
    Private dtpHasta As DateTimePicker
    Private chkRetirados As CheckBox
    Private pestanas As TabControl
    Private dgvClientes As DataGridView
    Private dgvComunidades As DataGridView
    Private dgvEquipos As DataGridView
    Private lblEstado As Label

End Class
