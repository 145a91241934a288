''' <summary>
''' Plain data holder: five integer counters, a message that starts empty, and a flag, with no
''' behavior of its own.
''' </summary>
Public Class ResumenCorte
    Public Property Intentados As Integer
    Public Property Cortados As Integer
    Public Property Fallidos As Integer
    Public Property Prorrogados As Integer
    Public Property SinIdentificador As Integer
    Public Property Mensaje As String = ""
    Public Property LlegoAlRouter As Boolean
End Class
