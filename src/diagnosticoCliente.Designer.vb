Partial Class diagnosticoCliente

    ' --- Controles ---
    Private pestanas As TabControl
    Private paginaDiagnostico As TabPage
    Private paginaHistorial As TabPage
    Private lblCliente As Label
    Private lblResumen As Label
    Private dgvCadena As DataGridView
    Private txtDetalle As TextBox
    Private lblEstado As Label
    Private barraProgreso As ProgressBar
    Private btnRepetir As Button
    Private btnAbrirAntena As Button
    Private btnCopiar As Button
    Private lblLecturaHistorial As Label
    Private dgvHistorial As DataGridView
    Private dgvHistorialDetalle As DataGridView
    Private btnActualizarHistorial As Button
    Private chkAbrirAlTerminar As CheckBox

End Class
