Partial Module ModVersionApp

    ''' <summary>
    ''' Versión visible actual de la aplicación.
    ''' </summary>
    Public Const VersionApp As String = "16.8"

    ''' <summary>
    ''' Esquema mínimo requerido en la base de datos.
    ''' </summary>
    Public Const EsquemaRequerido As Integer = 55

End Module
