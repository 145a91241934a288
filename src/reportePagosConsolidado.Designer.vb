Partial Class reportePagosConsolidado
    Inherits System.Windows.Forms.Form

    Private dtpDesde As DateTimePicker
    Private dtpHasta As DateTimePicker
    Private cboComunidad As ComboBox
    Private cboAgrupar As ComboBox
    Private dgvPagos As DataGridView
    Private lblTotales As Label

End Class
