Partial Class cuentaPagoDialogo
    Inherits System.Windows.Forms.Form

    Private txtAlias As System.Windows.Forms.TextBox
    Private txtBanco As System.Windows.Forms.TextBox
    Private txtNumero As System.Windows.Forms.TextBox
    Private txtTitular As System.Windows.Forms.TextBox
    Private txtComoAparece As System.Windows.Forms.TextBox
    Private txtNotas As System.Windows.Forms.TextBox
    Private cboTipo As System.Windows.Forms.ComboBox
    Private cboForma As System.Windows.Forms.ComboBox
    Private chkActiva As System.Windows.Forms.CheckBox
    Private lblTermina As System.Windows.Forms.Label
End Class
