Partial Class AboutBox1
    Inherits System.Windows.Forms.Form

    Private lblProducto As System.Windows.Forms.Label
    Private lblVersion As System.Windows.Forms.Label
    Private txtDescripcion As System.Windows.Forms.TextBox
    Private btnAceptar As System.Windows.Forms.Button

End Class
