''' <summary>
''' Un paquete o plan de servicio ofrecido en la comunidad. El objetivo es simple: que a cada
''' cliente se le pueda asignar a qué velocidad se va a conectar y cuánto va a pagar al mes. La
''' velocidad se representa de una forma alineable contra la cola simple del Mikrotik, así no se
''' adivina a qué se refiere una velocidad.
''' </summary>
Public Class PlanServicio
    ''' <summary>Identificador del plan en la base; 0 significa que el cliente no tiene plan
    ''' asignado.</summary>
    Public Property Id As Integer
    ''' <summary>Nombre del plan, por ejemplo "20 megas".</summary>
    Public Property Nombre As String = ""
    ''' <summary>Cuánto le cuesta al cliente al mes.</summary>
    Public Property Tarifa As Decimal
    ''' <summary>Velocidad de subida que se le configura al cliente, en la forma en que Mikrotik la
    ''' entiende en max-limit, por ejemplo "5M".</summary>
    Public Property Subida As String = ""
    ''' <summary>Velocidad de bajada que se le configura al cliente, en la forma en que Mikrotik la
    ''' entiende en max-limit, por ejemplo "10M".</summary>
    Public Property Bajada As String = ""

    ''' <summary>Lo que se pinta cuando el plan se elige o se muestra asignado a un cliente.</summary>
    Public ReadOnly Property Etiqueta As String
        Get
            ' An Id of 0 stands for no plan, so the other fields are ignored for the label.
            If Id = 0 Then
                Return "(sin plan asignado)"
            End If
            ' The fee is formatted as currency with two decimals in the current culture. Download
            ' is shown before upload, which is the reverse of the max-limit order.
            Return $"{Nombre} — {Tarifa:C2} · {Bajada} bajada / {Subida} subida"
        End Get
    End Property
End Class
