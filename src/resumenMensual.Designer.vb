Partial Class resumenMensual
    Inherits System.Windows.Forms.Form

    Private dgvMeses As DataGridView
    Private dgvConceptos As DataGridView
    Private lblEncabezado As Label
    Private lblDetalle As Label
    Private cboAnio As ComboBox

End Class
