''' <summary>Un aparato concreto de una marca (modelo + banda), por ejemplo
''' "Rocket M5 GPS (5GHz)" o "Loco5AC (2.4GHz)".</summary>
Public Class EquipoModelo
    Public Property Id As Integer
    Public Property MarcaId As Integer
    Public Property Marca As String = ""
    Public Property Nombre As String = ""
    Public Property Tipo As String = ""
    Public Property Banda As String = ""

    ''' <summary>Texto que se ve en los combos.</summary>
    Public ReadOnly Property Etiqueta As String
        Get
            ' A record with Id 0 always shows the placeholder, even if it has a name or band.
            If Id = 0 Then Return "(sin capturar)"
            ' An empty band shows the name alone, without empty parentheses.
            If Banda = "" Then Return Nombre
            Return $"{Nombre} ({Banda})"
        End Get
    End Property
End Class
