Partial Class cuentasPago
    Inherits System.Windows.Forms.Form

    Private rejilla As System.Windows.Forms.DataGridView
    Private lblComoAparece As System.Windows.Forms.Label
End Class
