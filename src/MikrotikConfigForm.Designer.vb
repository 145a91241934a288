Partial Public Class mikrotikConfig
    Inherits System.Windows.Forms.Form

    Private txtHost As TextBox
    Private txtBalanceador As TextBox
    Private txtPuerto As TextBox
    Private txtUsuario As TextBox
    Private txtClave As TextBox
    Private cboModo As ComboBox
    Private txtPerfilActivo As TextBox
    Private txtListaBloqueo As TextBox
    Private txtServidorDhcp As TextBox
    Private txtSubida As TextBox
    Private txtBajada As TextBox
    Private txtEspera As TextBox
    Private chkVelocidadPorCola As CheckBox
    Private chkUsuarioEsMac As CheckBox
    Private txtDiasProrroga As TextBox
    Private txtDiaCorte As TextBox
    Private txtDiaCargo As TextBox
    Private txtUsuarioAntena As TextBox
    Private txtClaveAntena As TextBox
    Private txtPuertoAntena As TextBox
    Private cboProtocoloAntena As ComboBox
    Private lblEstado As Label
    Private lblAyudaModo As Label

End Class
