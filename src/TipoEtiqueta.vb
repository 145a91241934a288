' ============================================================
'  TipoEtiqueta
'  Los tamaños de etiqueta que existen hoy en el sistema,
'  en milímetros. No son dos medidas quemadas en el código:
'  es un catálogo chico (etiqueta_tipo) y el usuario puede
'  agregarle los que necesite.
' ============================================================
Public Class TipoEtiqueta

    Public Property Id As Integer
    Public Property Nombre As String = ""
    ''' <summary>
    ''' These match PorOmision, so a new TipoEtiqueta with no sizes set is 51 x 25.
    ''' </summary>
    Public Property AnchoMm As Integer = 51
    Public Property AltoMm As Integer = 25

    Public Overrides Function ToString() As String
        Return $"{Nombre} ({AnchoMm} x {AltoMm} mm)"
    End Function

    ''' <summary>
    ''' Los tamaños que existen. Si la tabla aún no tiene nada,
    ''' garantiza al menos la 51 x 25 de toda la vida; así el
    ''' sistema queda operable sin obligar al usuario.
    ''' </summary>
    Public Shared Function Todos() As List(Of TipoEtiqueta)
        Dim lista As New List(Of TipoEtiqueta)

        ' Any failure of the query is swallowed, not only a missing table. The caller then
        ' gets just the default size.
        Try
            Dim tabla = Datos.Consultar(
                "SELECT id, nombre, ancho_mm, alto_mm FROM etiqueta_tipo WHERE activo = 1 ORDER BY orden, nombre", Nothing)

            For Each fila As DataRow In tabla.Rows
                lista.Add(New TipoEtiqueta With {
                    .Id = Convert.ToInt32(fila("id")),
                    .Nombre = Convert.ToString(fila("nombre")),
                    .AnchoMm = Convert.ToInt32(fila("ancho_mm")),
                    .AltoMm = Convert.ToInt32(fila("alto_mm"))
                })
            Next
        Catch
            ' La tabla aún no existe (no se ha corrido el SQL): se sirve el de fábrica.
        End Try

        ' This also applies when the table exists but has no active rows. Id 0 marks the
        ' default as never stored.
        If lista.Count = 0 Then
            lista.Add(PorOmision())
        End If

        Return lista
    End Function

    ''' <summary>El tamaño de toda la vida: 51 x 25 mm.</summary>
    Public Shared Function PorOmision() As TipoEtiqueta
        Return New TipoEtiqueta With {.Id = 0, .Nombre = "51 x 25 mm", .AnchoMm = 51, .AltoMm = 25}
    End Function

    ''' <summary>Da de alta un tamaño nuevo; las medidas no pueden ser absurdas.</summary>
    Public Shared Function Agregar(nombre As String, anchoMm As Integer, altoMm As Integer) As Integer
        Dim limpio = nombre.Trim()
        If limpio = "" Then
            Throw New ArgumentException("El tamaño necesita un nombre.")
        End If

        ' The minimum is 10 mm wide and 8 mm high. Height has no upper limit.
        If anchoMm < 10 OrElse altoMm < 8 Then
            Throw New ArgumentException("Esa etiqueta es demasiado chica: no cabría ni el QR.")
        End If

        ' The 104 mm width cap is the printer's limit, as the message states.
        If anchoMm > 104 Then
            Throw New ArgumentException("El ancho máximo que imprime la Zebra GC420t es 104 mm. Más ancho se recorta.")
        End If

        Dim repetido = Datos.EscalarEntero(
            "SELECT COUNT(*) FROM etiqueta_tipo WHERE nombre = @n",
            Datos.Parametros("@n", limpio), 0)

        If repetido > 0 Then
            Throw New InvalidOperationException($"Ya hay un tamaño que se llama ""{limpio}"".")
        End If

        Datos.Ejecutar(
            "INSERT INTO etiqueta_tipo (nombre, ancho_mm, alto_mm, orden) SELECT @n, @a, @h, COALESCE(MAX(orden), 0) + 1 FROM etiqueta_tipo",
            Datos.Parametros("@n", limpio, "@a", anchoMm, "@h", altoMm))

        Return Datos.EscalarEntero("SELECT LAST_INSERT_ID()", Nothing, 0)
    End Function

    ''' <summary>Lo retira del catálogo sin borrarlo: los archivos viejos pueden seguir diciendo "51 x 25".</summary>
    Public Shared Sub Retirar(id As Integer)
        Datos.Ejecutar("UPDATE etiqueta_tipo SET activo = 0 WHERE id = @id",
                       Datos.Parametros("@id", id))
    End Sub

End Class
