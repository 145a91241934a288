Partial Class CierreInstalacion
    Private lblEncabezado As System.Windows.Forms.Label
    Private lblSegmento As System.Windows.Forms.Label

    ' El equipo
    Private dgvLeases As System.Windows.Forms.DataGridView
    Private btnLeer As System.Windows.Forms.Button
    Private lblEstadoLeases As System.Windows.Forms.Label
    Private chkYaCapturado As System.Windows.Forms.CheckBox
    Private chkManual As System.Windows.Forms.CheckBox
    Private txtIp As System.Windows.Forms.TextBox
    Private txtMac As System.Windows.Forms.TextBox

    ' El servicio
    Private cboPlan As System.Windows.Forms.ComboBox
    Private lblDetallePlan As System.Windows.Forms.Label
    Private cboMarca As System.Windows.Forms.ComboBox
    Private cboModelo As System.Windows.Forms.ComboBox
    Private dtpInstalacion As System.Windows.Forms.DateTimePicker

    ' Pie
    Private txtNota As System.Windows.Forms.TextBox
    Private btnCerrar As System.Windows.Forms.Button
End Class
