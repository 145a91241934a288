''' <summary>
''' Maps an audit-mode text to one of three fixed values. Input is trimmed and lower-cased first.
''' "internet" and "ninguna" map to themselves, and anything else, including Nothing or blank, falls
''' back to "enlace". For example, " Internet " gives "internet" and "xyz" gives "enlace".
''' Descripcion uses the same fallback for its labels. Opciones pairs each value with its label in
''' the order enlace, internet, ninguna.
''' </summary>
Public Class Auditoria

    Public Const Internet As String = "internet"
    Public Const Enlace As String = "enlace"
    Public Const Ninguna As String = "ninguna"

    Public Const LatenciaAltaMs As Double = 50

    Public Shared Function Normalizar(valor As String) As String
        Select Case (If(valor, "")).Trim().ToLowerInvariant()
            Case Internet : Return Internet
            Case Ninguna : Return Ninguna
            Case Else : Return Enlace
        End Select
    End Function

    Public Shared Function Descripcion(valor As String) As String
        Select Case (If(valor, "")).Trim().ToLowerInvariant()
            Case Internet : Return "Internet (responde y da salida)"
            Case Ninguna : Return "No se audita"
            Case Else : Return "Enlace (responde y su latencia)"
        End Select
    End Function

    Public Shared Function Opciones() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(Enlace, Descripcion(Enlace)),
            New KeyValuePair(Of String, String)(Internet, Descripcion(Internet)),
            New KeyValuePair(Of String, String)(Ninguna, Descripcion(Ninguna))
        }
    End Function

End Class
