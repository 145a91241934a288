Partial Public Class tiposReporte
    Inherits Form

    Private dgvTipos As DataGridView
    Private txtDescripcion As TextBox
    Private txtOrden As TextBox
    Private txtNotas As TextBox
    Private chkActivo As CheckBox
    Private lblClave As Label
    Private lblEstado As Label
    Private btnEliminar As Button

End Class
