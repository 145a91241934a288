''' <summary>
''' Carries the outcome of an operation as a success flag, a message and optional output text; Ok
''' and Falla differ only in the Exito value they set.
''' </summary>
Public Class ResultadoMikrotik
    Public Property Exito As Boolean
    Public Property Mensaje As String = ""
    Public Property Salida As String = ""

    Public Shared Function Ok(mensaje As String, Optional salida As String = "") As ResultadoMikrotik
        Return New ResultadoMikrotik With {.Exito = True, .Mensaje = mensaje, .Salida = salida}
    End Function

    Public Shared Function Falla(mensaje As String, Optional salida As String = "") As ResultadoMikrotik
        Return New ResultadoMikrotik With {.Exito = False, .Mensaje = mensaje, .Salida = salida}
    End Function
End Class
