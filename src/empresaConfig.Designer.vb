Imports System.Windows.Forms

Partial Class empresaConfig
    Inherits Form

    ' -- Los campos -----------------------------------------------------
    Private txtNombre, txtPropietario, txtRfc As TextBox
    Private txtDomicilio, txtPoblacion, txtCp As TextBox
    Private txtTelefono, txtCorreo, txtWeb As TextBox
    Private txtInstalacion, txtDiaPeriodo As TextBox

    ' -- El logotipo que se está editando (todavía no guardado) ----------
    Private cuadroLogo As PictureBox
    Private lblLogo As Label
    Private lblEstado As Label
End Class
