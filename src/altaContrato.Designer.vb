Partial Class altaContrato
    Inherits Form

    Private txtNombre As TextBox
    Private txtDireccion As TextBox
    Private txtTelefono As TextBox
    Private txtCelular As TextBox
    Private txtCorreo As TextBox
    Private cboComunidad As ComboBox
    Private cboTipoCliente As ComboBox
    Private cboPlan As ComboBox
    Private lblPlan As Label
    Private cboTipoPersona As ComboBox
    Private txtRfc As TextBox
    Private txtRepresentante As TextBox
    Private txtFolioCrt As TextBox
    Private dtpFirma As DateTimePicker
    Private txtPlazo As TextBox
    Private chkReconexion As CheckBox
    Private txtReconexion As TextBox
    Private cboModalidad As ComboBox
    Private txtMontoEquipo As TextBox
    Private cboMetodoPago As ComboBox
    Private txtInstalacion As TextBox
    Private chkContrato As CheckBox
    Private chkIdentificacion As CheckBox
    Private chkComprobante As CheckBox
    Private chkImprimir As CheckBox
    Private chkCobrar As CheckBox
    Private lblEstado As Label

End Class
