Imports System.Drawing.Printing

Partial Public Class repEquipos
    Inherits Form

    Private cboComunidad As ComboBox
    Private cboEstatus As ComboBox
    Private cboMarca As ComboBox
    Private cboModelo As ComboBox
    Private cboPlan As ComboBox
    Private cboFalta As ComboBox
    Private txtBuscar As TextBox
    Private dgv As DataGridView
    Private lblResumen As Label
    Private lblEstado As Label
    Private documento As PrintDocument

End Class
