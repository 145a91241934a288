Partial Class ajustePlanDialogo
    Inherits System.Windows.Forms.Form

    Private cboPlan As System.Windows.Forms.ComboBox
    Private cboMotivo As System.Windows.Forms.ComboBox
    Private lblAntes As System.Windows.Forms.Label
    Private lblDespues As System.Windows.Forms.Label
    Private lblQuePasa As System.Windows.Forms.Label

    Private btnHacerlo As System.Windows.Forms.Button

End Class
