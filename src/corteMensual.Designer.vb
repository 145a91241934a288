Partial Class corteMensual
    Inherits System.Windows.Forms.Form

    Private lblEncabezado As Label
    Private lblResumen As Label
    Private dgvMorosos As DataGridView
    Private txtSalida As TextBox
    Private lblEstado As Label
    Private barraProgreso As ProgressBar
    Private btnCortar As Button
    Private btnTodos As Button
    Private btnNinguno As Button
    Private btnProrroga As Button
    Private btnCerrar As Button

End Class
