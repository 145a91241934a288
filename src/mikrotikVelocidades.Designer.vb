Partial Public Class mikrotikVelocidades
    Inherits System.Windows.Forms.Form

    Private lblEncabezado As System.Windows.Forms.Label
    Private lblResumen As System.Windows.Forms.Label
    Private chkSoloDiferencias As System.Windows.Forms.CheckBox
    Private dgv As System.Windows.Forms.DataGridView
    Private lblEstado As System.Windows.Forms.Label
    Private barraProgreso As System.Windows.Forms.ProgressBar
    Private btnComparar As System.Windows.Forms.Button
    Private btnAlRouter As System.Windows.Forms.Button
    Private btnAlSistema As System.Windows.Forms.Button
End Class
