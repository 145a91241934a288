Partial Class equiposApagados
    Inherits System.Windows.Forms.Form

    Private dgvApagados As DataGridView
    Private dgvHistorial As DataGridView
    Private lblEncabezado As Label
    Private lblDetalle As Label
    Private lblEstadistica As Label

End Class
