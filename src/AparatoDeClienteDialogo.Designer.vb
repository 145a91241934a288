Imports System.Windows.Forms

Partial Class AparatoDeClienteDialogo
    Inherits Form

    Private txtNombre As TextBox
    Private cboMarca As ComboBox
    Private cboModelo As ComboBox
    Private txtIp As TextBox
    Private txtMac As TextBox

End Class
