''' <summary>
''' Declares a four-state node status and a day, week or month consumption range.
''' </summary>
Public Enum EstadoNodo
    Desconocido
    Responde
    Degradado
    NoResponde
End Enum

Friend Enum RangoConsumo
    Dia
    Semana
    Mes
End Enum
