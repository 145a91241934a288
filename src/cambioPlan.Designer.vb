Partial Class cambioPlan
    Inherits Form

    Private cboMotivo As ComboBox
    Private chkAplicar As CheckBox
    Private lblAvisos As Label

End Class
