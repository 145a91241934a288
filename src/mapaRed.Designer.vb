Partial Class mapaRed
    Inherits System.Windows.Forms.Form

    Private cboComunidad As ComboBox
    Private chkClientes As CheckBox
    Private btnActualizar, btnRevisar, btnGuardarImagen As Button
    Private lblResumen, lblEstado As Label
    Private contenedor As Panel
    Private dibujo As LienzoMapa
    Private txtDetalle As TextBox
    Private btnAlejar, btnAcercar, btnAjustar As Button
    Private lblZoom As Label

End Class
