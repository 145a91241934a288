Imports MySql.Data.MySqlClient

''' <summary>
''' Una operación hacia el Mikrotik que no se pudo aplicar y se dejó en cola
''' para reintentar (cola de cambios pendientes).
''' </summary>
Public Class OperacionPendiente
    Public Property Id As Integer
    Public Property ClienteId As Integer
    Public Property Nombre As String = ""
    Public Property Operacion As String = ""
    Public Property Identificador As String = ""
    Public Property Intentos As Integer
End Class

''' <summary>Resultado de un reintento masivo.</summary>
Public Class ResultadoReintento
    Public Property Pendientes As Integer
    Public Property Resueltos As Integer
    Public Property Fallidos As Integer
    Public Property Cancelados As Integer
    Public Property Mensaje As String = ""

    ''' <summary>
    ''' True whenever the queue had entries, even if every one failed or was cancelled; it does not
    ''' say whether anything was resolved.
    ''' </summary>
    Public ReadOnly Property HuboTrabajo As Boolean
        Get
            Return Pendientes > 0
        End Get
    End Property
End Class
