Partial Class descuentoPago
    Inherits System.Windows.Forms.Form

    Private lblRecibo As System.Windows.Forms.Label
    Private txtDias As System.Windows.Forms.TextBox
    Private lblMonto As System.Windows.Forms.Label
    Private btnAceptar As System.Windows.Forms.Button

End Class
