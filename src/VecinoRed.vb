''' <summary>
''' Carries the string fields of one neighbour entry, all starting as empty text, plus two
''' properties computed on each read.
''' </summary>
Public Class VecinoRed
    Public Property Interfaz As String = ""
    Public Property Ip As String = ""
    Public Property Mac As String = ""
    Public Property Identidad As String = ""
    Public Property Plataforma As String = ""
    Public Property Version As String = ""
    Public Property Placa As String = ""

    Public ReadOnly Property Modelo As String
        Get
            ' Trimmed Placa wins when it is not blank; otherwise trimmed Plataforma is returned,
            ' which may itself be empty.
            Return If(Placa.Trim() <> "", Placa.Trim(), Plataforma.Trim())
        End Get
    End Property

    '  Segmento al que pertenece la IP del vecino.
    Public ReadOnly Property Segmento As String
        Get
            Return DiagnosticoRed.NormalizarPrefijo(Ip)
        End Get
    End Property
End Class
