Partial Class ReintegroDialogo
    Inherits System.Windows.Forms.Form

    Private lblFicha As Label
    Private cboComunidad As ComboBox
    Private cboTipo As ComboBox
    Private txtDireccion As TextBox
    Private lblEstado As Label
    Private btnReintegrar As Button
End Class
