Partial Class baul
    Inherits System.Windows.Forms.Form

    Private pestanas As System.Windows.Forms.TabControl
    Private cboComunidad As System.Windows.Forms.ComboBox
    Private txtBuscarActivo As System.Windows.Forms.TextBox
    Private dgvCandidatos As System.Windows.Forms.DataGridView
    Private txtMotivo As System.Windows.Forms.TextBox
    Private chkEliminarRegistro As System.Windows.Forms.CheckBox
    Private btnArchivar As System.Windows.Forms.Button
    Private btnTodosVisibles As System.Windows.Forms.Button
    Private txtBuscarArchivo As System.Windows.Forms.TextBox
    Private dgvArchivo As System.Windows.Forms.DataGridView
    Private dgvPagosArchivo As System.Windows.Forms.DataGridView
    Private dgvReportesArchivo As System.Windows.Forms.DataGridView
    Private lblPendienteBaja As System.Windows.Forms.Label
    Private btnReintegrar As System.Windows.Forms.Button
    Private lblEstado As System.Windows.Forms.Label
    Private barraProgreso As System.Windows.Forms.ProgressBar

End Class
