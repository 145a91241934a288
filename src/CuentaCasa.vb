''' <summary>
''' Una cuenta de la casa (banco / caja) en la que el cliente llega a pagar
''' —o a registrar, en Wisp, un pago hecho ahí que todavía no cae en el
''' estado de cuenta—. Se le liga su terminación para aguantar a que a Mercado
''' Pago se le olvide mandar la terminación y llegue solo un nombre.
''' </summary>
Public Class CuentaCasa
    Public Property Id As Integer
    Public Property Alias_ As String = ""
    Public Property Banco As String = ""
    ''' <summary>
    ''' Only CUENTA, CREDITO or CAJA are expected here.
    ''' </summary>
    Public Property Tipo As String = "CUENTA"   ' CUENTA / CREDITO / CAJA
    Public Property Numero As String = ""
    Public Property Terminacion As String = ""
    Public Property FormaPagoId As Integer
    Public Property Titular As String = ""
    Public Property ComoAparece As String = ""
    Public Property Activa As Boolean = True
    Public Property Notas As String = ""

    Public Overrides Function ToString() As String
        ' Shows only the account's last digits, after the dots. If Terminacion is empty, only the
        ' dots appear.
        Return $"{Alias_} · {Banco} · ···{Terminacion}"
    End Function
End Class
