''' <summary>Nodo del árbol de ubicaciones físicas (Bodega / Estante 1 / Repisa 2...).</summary>
Public Class UbicacionInventario

    Public Property Id As Integer
    Public Property PadreId As Integer

    Public Property Nombre As String = ""

    ''' <summary>bodega, estante, repisa, vitrina u otro.</summary>
    Public Property Tipo As String = "otro"

    ''' <summary>Ruta completa "Bodega / Estante 1 / Repisa 1". La arma la vista.</summary>
    Public Property Ruta As String = ""

    Public Property Nivel As Integer

    Public Overrides Function ToString() As String
        ' Indents four spaces per level below the first. Nivel 3 gives eight spaces, and Nivel 0
        ' or 1 gives none.
        Return New String(" "c, Math.Max(0, (Nivel - 1) * 4)) & Nombre
    End Function

End Class
