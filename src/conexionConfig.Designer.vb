Partial Public Class conexionConfig
    Inherits System.Windows.Forms.Form

    Private txtServidor As TextBox
    Private txtPuerto As TextBox
    Private txtUsuario As TextBox
    Private txtClave As TextBox
    Private txtBase As TextBox
    Private lblEstado As Label
    Private btnProbar As Button
    Private btnGuardar As Button

End Class
