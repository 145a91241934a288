''' <summary>
''' Carries the string fields of one lease record, all initialised to empty text; Segmento is not
''' stored but recomputed on each read by passing Ip to DiagnosticoRed.NormalizarPrefijo.
''' </summary>
Public Class LeaseDhcp
    Public Property Ip As String = ""
    Public Property Mac As String = ""
    Public Property Equipo As String = ""
    Public Property Servidor As String = ""
    Public Property Estado As String = ""
    Public Property Expira As String = ""
    Public Property Comentario As String = ""
    Public Property YaAsignadoA As String = ""

    '  Segmento al que pertenece la IP del lease.
    Public ReadOnly Property Segmento As String
        Get
            Return DiagnosticoRed.NormalizarPrefijo(Ip)
        End Get
    End Property
End Class
