''' <summary>Un cliente a quien se le está haciendo la revisión de red: qué
''' prueba hay que correrle depende de cómo esté registrado.</summary>
Public Class ClienteRevisado
    Public Property ClienteId As Integer
    Public Property Nombre As String = ""
    Public Property Comunidad As String = ""
    Public Property Ip As String = ""
    Public Property Plan As String = ""
    Public Property Ping As ResultadoPing

    ''' <summary>
    ''' False both before any ping has run and when the ping got no reply.
    ''' </summary>
    Public ReadOnly Property Responde As Boolean
        Get
            Return Ping IsNot Nothing AndAlso Ping.Respondio
        End Get
    End Property
End Class
