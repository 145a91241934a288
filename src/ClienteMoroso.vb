''' <summary>
''' Plain data holder for one client with overdue charges: name, community, Ip, identifier, overdue
''' period count, amount owed and oldest charge date.
''' </summary>
Public Class ClienteMoroso
    Public Property ClienteId As Integer
    Public Property Nombre As String = ""
    Public Property Comunidad As String = ""
    Public Property Ip As String = ""
    Public Property Identificador As String = ""
    Public Property PeriodosVencidos As Integer
    Public Property Adeudo As Decimal
    Public Property CargoMasViejo As Date
End Class
