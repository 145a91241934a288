Partial Public Class contratoPlantilla
    Inherits Form

    Private cajaTexto As TextBox
    Private lblEstado As Label
    Private botonGuardar As Button

End Class
