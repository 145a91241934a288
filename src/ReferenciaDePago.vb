''' <summary>
''' Los datos del pago de un recibo para capturar: lo que el cliente lleva o
''' manda como comprobante. Todo es opcional menos el folio.
''' </summary>
Public Class ReferenciaDePago
    ''' <summary>
    ''' Only Folio is required. The strings start as "" because Guardar calls Trim on them
    ''' without checking for Nothing.
    ''' </summary>
    Public Property Folio As String = ""
    Public Property FechaOperacion As DateTime
    Public Property CuentaAbono As String = ""
    Public Property Descripcion As String = ""
    Public Property Tienda As String = ""
    Public Property Importe As Decimal
    ''' <summary>
    ''' 0 means the receipt covers only this payment, and Guardar then stores Importe in its
    ''' place.
    ''' </summary>
    Public Property ImporteDeposito As Decimal
    ' Foto del ticket o voucher: se guarda aparte y aqui va el nombre del archivo
    Public Property RutaComprobante As String = ""
End Class
