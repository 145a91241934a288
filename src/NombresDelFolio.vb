''' <summary>
''' Como se llama el numero de operacion ("folio") en el papel de cada banco,
''' para que el cliente sepa de donde sacarlo. En el ticket de OXXO el nombre
''' cambia de ticket a ticket, asi que ahi el letrero es mas bien una guia y el
''' dato valioso es el "No. de autorizacion".
''' </summary>
Public Module NombresDelFolio

    ''' <summary>
    ''' Rows appear in this order in the customer guide. Renglones pads every bank name to the
    ''' longest one, so a longer name widens every row.
    ''' </summary>
    Public ReadOnly PorBanco As (Banco As String, Nombre As String)() =
        {("Santander", "Ref. SuperMóvil"),
         ("BBVA", "No. de referencia"),
         ("Banorte", "Folio"),
         ("Banamex", "Referencia"),
         ("HSBC", "Folio de operación"),
         ("Scotiabank", "No. de autorización"),
         ("Banco Azteca", "No. de autorización"),
         ("BanCoppel", "Folio"),
         ("Nu", "Clave de rastreo"),
         ("Mercado Pago", "No. de operación"),
         ("Spin by OXXO", "Clave de rastreo"),
         ("Ticket de OXXO", "No. de autorización")}

    ''' <summary>
    ''' Guia hands back this same array rather than a copy, so a caller that edits it changes
    ''' the OXXO guide for everyone after it.
    ''' </summary>
    Public ReadOnly EnElTicketDeOxxo As (Nombre As String, Comentario As String)() =
        {("AUTORIZACION", "es ESTE"),
         ("No. de operación", "a veces así"),
         ("Folio", "a veces así"),
         ("REFERENCIA", "ojo: es la CUENTA"),
         ("TIENDA", "va en su casilla")}

    ''' <summary>
    ''' Los folios que se le piden al cliente: la guia OXXO si su forma de pago
    ''' es OXXO, si no la de los bancos en general.
    ''' </summary>
    Public Function Guia(esOxxo As Boolean) As (Nombre As String, Comentario As String)()
        If esOxxo Then Return EnElTicketDeOxxo
        ' Reshapes (Banco, Nombre) into (Nombre, Comentario) so both guides share one return
        ' type. The bank name lands in Nombre and its printed label in Comentario.
        Return PorBanco.Select(Function(b) (b.Item1, b.Item2)).ToArray()
    End Function

    Public Function Renglones() As String
        ' Longest name today is "Ticket de OXXO", 14 chars, so "BBVA" gets 10 spaces plus the
        ' 3-space gap. Max throws if PorBanco is ever empty.
        Dim mas = PorBanco.Max(Function(b) b.Item1.Length)
        Return String.Join(vbCrLf, PorBanco.Select(Function(b) b.Item1.PadRight(mas) & "   " & b.Item2))
    End Function

End Module
