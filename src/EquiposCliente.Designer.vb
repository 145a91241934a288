Partial Class EquiposCliente
    Inherits Form

    Private lblEncabezado As Label
    Private dgv As DataGridView
    Private lblPie As Label
    Private btnAgregar As Button
    Private btnEditar As Button
    Private btnQuitar As Button
    Private btnSubir As Button
    Private btnBajar As Button
    Private btnPrincipal As Button
End Class
