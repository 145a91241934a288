''' <summary>
''' Holds the outcome of a routine run as a list of per-community blocks, plus summary text and the
''' related result objects. The counters are recalculated from Bloques on every read: TotalEquipos
''' counts every Paso, EquiposCaidos counts those whose Ping did not respond, and BloquesConFalla
''' counts blocks whose Resultado is not Exito.
''' </summary>
Public Class ResultadoRutina
    Public ReadOnly Property Bloques As New List(Of BloqueRevision)
    Public Property Resumen As String = ""

    Public Property Salidas As ResultadoSalidas
    Public Property Clientes As ResultadoRevisionClientes

    ' Comunidades que no devolvieron nada a la gráfica.
    Public ReadOnly Property SinTopologia As New List(Of String)

    Public Property Folio As Integer

    Public ReadOnly Property TotalEquipos() As Integer
        Get
            ' Blocks whose Resultado is still Nothing are skipped by all three counters, so a
            ' block without a diagnosis adds neither devices nor failures.
            Return Bloques.Where(Function(b) b.Resultado IsNot Nothing) _
                          .Sum(Function(b) b.Resultado.Pasos.Count)
        End Get
    End Property

    Public ReadOnly Property EquiposCaidos() As Integer
        Get
            Return Bloques.Where(Function(b) b.Resultado IsNot Nothing) _
                          .Sum(Function(b) b.Resultado.Pasos.Where(Function(p) Not p.Ping.Respondio).Count())
        End Get
    End Property

    Public ReadOnly Property BloquesConFalla() As Integer
        Get
            Return Bloques.Where(Function(b) b.Resultado IsNot Nothing AndAlso Not b.Resultado.Exito).Count()
        End Get
    End Property
End Class

Public Class BloqueRevision
    Public Property Titulo As String = ""
    Public Property ComunidadId As Integer = 0
    Public Property Resultado As ResultadoDiagnostico
    Public Property Folio As Integer = 0
End Class
