''' <summary>
''' Lo que dejó una corrida de la baja automática por adeudo (BajaAutomatica.CorrerSiToca).
''' </summary>
Public Class ResumenBaja
    ''' <summary>Un renglón por cliente mandado al baúl, ya listo para el informe.</summary>
    Public ReadOnly Property Archivados As New List(Of String)
    ''' <summary>Un renglón por cliente cuya baja no se completó: nombre y el error.</summary>
    Public ReadOnly Property Errores As New List(Of String)

    Public ReadOnly Property Fallidos As Integer
        Get
            Return Errores.Count
        End Get
    End Property
End Class
