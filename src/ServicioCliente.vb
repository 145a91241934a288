Imports System.Text

''' <summary>
''' Operaciones de red sobre un servicio <b>considerando todos los equipos del cliente</b>.
'''
''' Qué resuelve: los procesos automáticos (y el botón manual de Estado de cuenta) suspenden
''' el servicio en el router actuando sobre el identificador que el cliente trae capturado.
''' Si se usara <b>solo</b> ese identificador principal y el cliente tuviera antena + router
''' u otro aparato adicional, el segundo seguiría ligado y el cliente conservaría servicio por
''' el otro equipo.
'''
''' Aquí «operar sobre el identificador principal de un cliente» se amplía a
''' «identificador principal + cada equipo del catálogo que el cliente tenga dado de alta».
''' El principal va primero; el equipo que no esté dado de alta en el router se reporta como
''' no encontrado y la operación sigue con los demás.
''' </summary>
Public Module ServicioCliente

    ''' <summary>Un identificador de equipo que hay que operar: un solo servicio puede apuntar a
    ''' varios aparatos (el principal y cada aparato adicional).</summary>
    Public Class EquipoEnRouter
        Public Property Identificador As String = ""
        Public Property Ip As String = ""
        Public Property Nombre As String = ""
        Public Property EsElDelServicio As Boolean
    End Class

    ''' <summary>Lista de identificadores de router del cliente: principal y equipos adicionales.</summary>
    Public Function EquiposDelCliente(clienteId As Integer,
                                      identificadorPrincipal As String,
                                      ipPrincipal As String) As List(Of EquipoEnRouter)
        ' The principal always comes first, followed by extra devices in query order. The list is
        ' empty only when there is no principal and no extras are found.
        Dim resultado As New List(Of EquipoEnRouter)

        ' Principal siempre va primero.
        Dim principalLimpio = If(identificadorPrincipal, "").Trim()
        If principalLimpio <> "" Then
            resultado.Add(New EquipoEnRouter With {
                .Identificador = principalLimpio,
                .Ip = If(ipPrincipal, "").Trim(),
                .Nombre = "el equipo principal",
                .EsElDelServicio = True})
        End If

        ' Without a valid customer id, only the principal is returned and no query is made.
        If clienteId <= 0 Then Return resultado

        ' Adicionales: los equipos del catálogo que el cliente trae dados de alta, distintos del
        ' principal. Se cuida no repetir un identificador que ya entró.
        Try
            ' A failed query silently drops the extras; the operation continues on the principal
            ' alone, and the result does not say so.
            Using cn = Datos.AbrirConexion()
                For Each aparato In CatalogoEquipos.EquiposDeCliente(cn, clienteId, ipPrincipal)
                    ' The device that gives the service is covered by the principal entry.
                    If aparato.DaElServicio Then Continue For
                    Dim identificador = IdentificadorDe(aparato)
                    If identificador = "" Then Continue For
                    ' Compared ignoring case, so "aa:bb:cc:dd:ee:ff" and "AA:BB:CC:DD:EE:FF" count
                    ' once. This also skips an extra whose IP equals the principal in IP modes.
                    If resultado.Any(Function(e) e.Identificador.Equals(identificador, StringComparison.OrdinalIgnoreCase)) Then Continue For
                    resultado.Add(New EquipoEnRouter With {
                        .Identificador = identificador,
                        .Ip = aparato.Ip,
                        .Nombre = If(aparato.Nombre = "", "otro equipo", aparato.Nombre),
                        .EsElDelServicio = False})
                Next
            End Using
        Catch
            ' Si falla la consulta, se opera solo sobre el principal.
        End Try
        Return resultado
    End Function

    ''' <summary>Identificador de red con el que se gobierna un aparato adicional del cliente en el
    ''' router, según el modo de gestión del router: la IP en los modos que identifican por IP;
    ''' la MAC en hotspot cuando el usuario del hotspot es la MAC. En cualquier otro caso el
    ''' aparato no tiene identificador propio en el router y no se opera.</summary>
    Private Function IdentificadorDe(aparato As EquipoCliente) As String
        ' Returns the IP as stored; an empty IP makes the device skipped.
        If MikrotikConfiguracion.IdentificadorEsIP(MikrotikConfiguracion.Modo) Then Return aparato.Ip
        If MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot _
           AndAlso MikrotikConfiguracion.UsuarioHotspotEsMac Then
            Return MikrotikServicio.NormalizarMac(aparato.Mac)
        End If
        Return ""
    End Function

    ''' <summary>Corta un servicio en todos sus equipos conocidos. Si al menos un equipo falla
    ''' se reporta como falla parcial, con el detalle por aparato.</summary>
    Public Function Cortar(servicio As MikrotikServicio,
                           clienteId As Integer,
                           identificadorPrincipal As String,
                           ipPrincipal As String) As ResultadoMikrotik
        Return Operar(servicio, clienteId, identificadorPrincipal, ipPrincipal,
                      "corte", Function(equipo) servicio.Cortar(equipo.Identificador, equipo.Ip))
    End Function

    ''' <summary>Activa un servicio en todos sus equipos conocidos. Mismo comportamiento que
    ''' <see cref="Cortar"/>.</summary>
    Public Function Activar(servicio As MikrotikServicio,
                            clienteId As Integer,
                            identificadorPrincipal As String,
                            ipPrincipal As String) As ResultadoMikrotik
        Return Operar(servicio, clienteId, identificadorPrincipal, ipPrincipal,
                      "activación", Function(equipo) servicio.Activar(equipo.Identificador, equipo.Ip))
    End Function

    Private Function Operar(servicio As MikrotikServicio,
                            clienteId As Integer,
                            identificadorPrincipal As String,
                            ipPrincipal As String,
                            queEs As String, accion As Func(Of EquipoEnRouter, ResultadoMikrotik)) As ResultadoMikrotik
        Dim equipos = EquiposDelCliente(clienteId, identificadorPrincipal, ipPrincipal)
        If equipos.Count = 0 Then
            Return ResultadoMikrotik.Falla("El cliente no tiene ningún identificador de router capturado.", "")
        End If

        ' Se opera cada equipo por turno. Un "no está dado de alta" en un adicional se reporta
        ' sin convertir la operación en fallida (puede ser legítimo: ese aparato está apagado de antes).
        Dim principal = accion.Invoke(equipos(0))
        ' With a single device, its result is returned untouched, without the per-device header.
        If equipos.Count = 1 Then Return principal

        Dim salida As New StringBuilder()
        salida.AppendLine(principal.Salida)
        Dim detalle As New List(Of String) From {Renglon(equipos(0), principal)}
        Dim hayFalla = Not principal.Exito
        For i = 1 To equipos.Count - 1
            Dim resultadoEquipo = accion.Invoke(equipos(i))
            salida.AppendLine(resultadoEquipo.Salida)
            detalle.Add(Renglon(equipos(i), resultadoEquipo))
            ' An extra that is not registered in the router is listed but does not turn the result
            ' into a failure.
            If Not resultadoEquipo.Exito AndAlso Not NoEstaDadoDeAlta(resultadoEquipo) Then hayFalla = True
        Next

        ' The count includes the principal: a principal plus two extras reads "3 equipos".
        Dim encabezado = $"La {queEs} se aplicó sobre los {equipos.Count} equipos del cliente:"
        If hayFalla Then encabezado = $"La {queEs} quedó a medias sobre los {equipos.Count} equipos del cliente:"
        Dim mensaje = encabezado & vbCrLf & String.Join(vbCrLf, detalle)
        ' This detection matches the text written by Renglon; rewording that line would drop this
        ' note.
        If Not hayFalla AndAlso detalle.Any(Function(d) d.Contains("no está dado de alta")) Then
            mensaje &= vbCrLf & vbCrLf &
                "El equipo que no está dado de alta en el router no se pudo operar. Mientras siga así, " &
                "ese aparato no se corta ni se reactiva con el cliente: revísalo en Red › Panel del router."
        End If
        Return If(hayFalla, ResultadoMikrotik.Falla(mensaje, salida.ToString()),
                            ResultadoMikrotik.Ok(mensaje, salida.ToString()))
    End Function

    Private Function Renglon(equipo As EquipoEnRouter, resultado As ResultadoMikrotik) As String
        Dim linea = $"   · {equipo.Nombre} ({equipo.Identificador})"
        If resultado.Exito Then Return linea & ": listo."
        If NoEstaDadoDeAlta(resultado) Then Return linea & ": no está dado de alta en el router."
        Return linea & ": " & resultado.Mensaje
    End Function

    ''' <summary>
    ''' Detection depends on this wording in the router message. If that text changes, unregistered
    ''' extras start counting as failures.
    ''' </summary>
    Private Function NoEstaDadoDeAlta(resultado As ResultadoMikrotik) As Boolean
        Return resultado IsNot Nothing AndAlso Not resultado.Exito _
            AndAlso resultado.Mensaje.IndexOf("no tiene ningún registro", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

End Module
