''' <summary>
''' Estado de UN router dentro del grupo de salidas a internet de la sucursal.
''' </summary>
Public Class SalidaInternet
    ''' <summary>Nombre del router, tal como está en la base de datos.</summary>
    Public Property Nombre As String = ""

    ''' <summary>Dirección con la que nos conectamos al router.</summary>
    Public Property Ip As String = ""

    ''' <summary>Si el router respondió al intento de conexión.</summary>
    Public Property Responde As Boolean

    ''' <summary>Porcentaje de paquetes perdidos en el ping de internet (0 = sin pérdida).</summary>
    Public Property PerdidaPorcentaje As Integer = 100

    ''' <summary>Latencia promedio del ping de internet, en milisegundos.</summary>
    Public Property LatenciaMs As Double

    ''' <summary>Si este router está configurado para ser una salida a internet del grupo.</summary>
    Public Property EsSalida As Boolean

    ''' <summary>Si este router tiene internet.</summary>
    Public Property ConInternet As Boolean

    ''' <summary>Si está en uso como salida principal.</summary>
    Public Property EnUso As Boolean

    ''' <summary>Etiqueta legible del estado.</summary>
    Public ReadOnly Property Estado As String
        Get
            ' The order decides the label: a router that does not respond shows NO RESPONDE
            ' whatever the other flags say, and one that is not an outlet never reports internet.
            If Not Responde Then Return "NO RESPONDE"
            If Not EsSalida Then Return "Sin salida configurada"
            If Not ConInternet Then Return "SIN INTERNET"
            If EnUso Then Return "Con internet (salida principal)"
            Return "Con internet"
        End Get
    End Property

    ''' <summary>Si el router se ve bien: responde y, cuando es salida, tiene internet.</summary>
    Public ReadOnly Property Correcta As Boolean
        Get
            ' A router that is not configured as an outlet is correct just by responding; an
            ' outlet also needs internet. For example, Responde with EsSalida and no ConInternet
            ' is not correct.
            Return Responde AndAlso (Not EsSalida OrElse ConInternet)
        End Get
    End Property

    ''' <summary>Explicación breve del estado.</summary>
    Public Property Detalle As String = ""
End Class

''' <summary>Estado del grupo de salidas a internet de la sucursal.</summary>
Public Class ResultadoSalidas
    ''' <summary>Estado de cada router del grupo.</summary>
    Public ReadOnly Property Salidas As New List(Of SalidaInternet)

    ''' <summary>Si hay respuesta de internet en el grupo.</summary>
    Public Property InternetResponde As Boolean

    ''' <summary>Porcentaje de pérdida de internet del grupo.</summary>
    Public Property InternetPerdida As Integer = 100

    ''' <summary>De dónde sale realmente el internet, o vacío si de ninguno.</summary>
    Public Property PorDondeSale As String = ""

    ''' <summary>Estado global: "SI", "NO" o "DEGRADADO" (responde pero con pérdida).</summary>
    Public ReadOnly Property Estado As String
        Get
            ' Any loss above zero gives DEGRADADO, for example 20 gives DEGRADADO and 0 gives SI.
            ' Since InternetPerdida starts at 100, a group marked responding without a measured
            ' loss shows DEGRADADO.
            If Not InternetResponde Then Return "NO"
            If InternetPerdida > 0 Then Return "DEGRADADO"
            Return "SI"
        End Get
    End Property

    ''' <summary>Mensaje resumen listo para mostrar o enviar.</summary>
    Public Property Resumen As String = ""

    ''' <summary>Explicación breve del estado global.</summary>
    Public Property Detalle As String = ""

    ''' <summary>Si se pudo consultar el balanceador de cargas del grupo.</summary>
    Public Property BalanceadorConsultado As Boolean
End Class
