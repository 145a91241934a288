''' <summary>Equipo instalado en una comunidad, con su lugar (Orden) en la
''' cadena de conexión.</summary>
Public Class EquipoCliente
    Public Property Id As Integer
    Public Property ComunidadId As Integer
    Public Property MarcaId As Integer
    Public Property ModeloId As Integer
    ''' <summary>
    ''' The text fields start as empty strings, not Nothing, so a record that was never filled in
    ''' holds no null strings.
    ''' </summary>
    Public Property Mac As String = ""
    Public Property Ip As String = ""
    Public Property Firmware As String = ""
    Public Property Nombre As String = ""
    Public Property Aparato As String = ""
    Public Property Orden As Integer
    Public Property DaElServicio As Boolean
End Class
