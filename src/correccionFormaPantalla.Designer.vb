Partial Class correccionFormaPantalla
    Inherits System.Windows.Forms.Form

    Private dtpDesde As System.Windows.Forms.DateTimePicker
    Private txtBuscar As System.Windows.Forms.TextBox
    Private rejilla As System.Windows.Forms.DataGridView
    Private lblEstado As System.Windows.Forms.Label

End Class
