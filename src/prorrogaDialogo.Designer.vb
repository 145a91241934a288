Partial Class prorrogaDialogo
    Inherits System.Windows.Forms.Form

    Private lblInfo As System.Windows.Forms.Label
    Private nudDias As System.Windows.Forms.NumericUpDown
    Private txtMotivo As System.Windows.Forms.TextBox
    Private lblQuedaria As System.Windows.Forms.Label
    Private lblEstado As System.Windows.Forms.Label
    Private btnAceptar As System.Windows.Forms.Button

End Class
