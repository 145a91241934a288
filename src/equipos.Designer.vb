Partial Class equipos
    Inherits System.Windows.Forms.Form

    Private pestanas As TabControl

    Private dgvSistema As DataGridView
    Private dgvClientes As DataGridView
    Private dgvInventario As DataGridView

    ' Ficha de captura del equipo del sistema
    Private cboMarca As ComboBox
    Private cboModelo As ComboBox
    Private cboComunidad As ComboBox
    Private cboRol As ComboBox
    Private txtIp As TextBox
    Private txtNombre As TextBox
    Private txtMac As TextBox
    Private txtFirmware As TextBox
    Private chkActivo As CheckBox
    Private lblUbicacion As Label
    Private lblResumenSistema As Label
    Private lblResumenClientes As Label
    Private lblResumenInventario As Label
    Private lblEstado As Label

    ' Filtros de las pestañas de red
    Private cboFiltroComunidad As ComboBox
    Private txtFiltroSistema As TextBox
    Private chkSoloFaltanSistema As CheckBox
    Private cboFiltroComunidadCli As ComboBox
    Private txtFiltroClientes As TextBox
    Private chkSoloFaltanClientes As CheckBox

    ' Los tronkales no son aparatos de cliente: por defecto se ocultan
    ' de la pestaña de clientes. Este interruptor permite revisarlos
    ' cuando se necesite.
    Private chkIncluirTronkales As CheckBox

End Class
