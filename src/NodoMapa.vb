''' <summary>
''' Holds one node of a tree, with text fields, a status, a Rectangle and a list of child nodes.
''' Agregar returns the child it adds, so calls can be chained to build deeper levels.
''' </summary>
Public Class NodoMapa

    Public Property Clave As String = ""
    Public Property Titulo As String = ""
    Public Property Subtitulo As String = ""
    Public Property Ip As String = ""
    Public Property Tipo As String = ""

    Public Property Estado As EstadoNodo = EstadoNodo.Desconocido
    Public Property Detalle As String = ""
    Public Property EsCliente As Boolean

    Public ReadOnly Property Hijos As New List(Of NodoMapa)

    Public Property Marco As Rectangle

    Public Function Agregar(hijo As NodoMapa) As NodoMapa
        Hijos.Add(hijo)
        Return hijo
    End Function

    Public Function Total() As Integer
        Return 1 + Hijos.Sum(Function(h) h.Total())
    End Function

    Public Function Contar(condicion As Func(Of NodoMapa, Boolean)) As Integer
        ' The node itself is tested too, so a single matching node with no children yields 1.
        Return (If(condicion(Me), 1, 0)) + Hijos.Sum(Function(h) h.Contar(condicion))
    End Function

End Class
