''' <summary>
''' Const values compile into callers, so rebuild everything that references them after editing.
''' </summary>
Module ModVersionApp

    ' Versión actual de la aplicación.
    Public Const VersionApp As String = "16.5"

    ' Número de esquema requerido por la aplicación.
    Public Const EsquemaRequerido As Integer = 54

End Module
