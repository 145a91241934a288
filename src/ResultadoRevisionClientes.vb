Option Strict On
Option Explicit On

Imports System.Text

''' <summary>
''' Resultado de la rutina de la mañana: una tanda de pings (ICMP) a los
''' clientes activos con IP capturada.
''' </summary>
Public Class ResultadoRevisionClientes
    ''' <summary>
    ''' Filled in query order, by community and then by name. The counts below are computed again
    ''' from this list on every read.
    ''' </summary>
    Public ReadOnly Property Clientes As New List(Of ClienteRevisado)
    Public Property Salida As String = ""

    Public ReadOnly Property Revisados As Integer
        Get
            Return Clientes.Count
        End Get
    End Property

    Public ReadOnly Property Apagados As Integer
        Get
            Return Clientes.Where(Function(c) Not c.Responde).Count()
        End Get
    End Property

    Public ReadOnly Property ApagadosPorComunidad As IEnumerable(Of IGrouping(Of String, ClienteRevisado))
        Get
            ' OrderByDescending is a stable sort. Communities with the same number of down clients
            ' keep the order in which they first appear in Clientes.
            Return Clientes.Where(Function(c) Not c.Responde).GroupBy(Function(c) c.Comunidad).OrderByDescending(Function(g) g.Count())
        End Get
    End Property
End Class

''' <summary>Un cliente de la red sometido a la revisión.</summary>
Public Class ClienteRevisado
    Public Property ClienteId As Integer
    Public Property Nombre As String = ""
    Public Property Ip As String = ""
    Public Property Comunidad As String = ""
    Public Property Plan As String = ""
    Public Property Ping As ResultadoPing

    Public ReadOnly Property Responde As Boolean
        Get
            ' A client with no ping result counts as not responding, so it is reported and saved
            ' as down.
            Return Ping IsNot Nothing AndAlso Ping.Respondio
        End Get
    End Property
End Class

''' <summary>
''' Rutina de la mañana: revision automatica de la red de clientes.
''' Le manda un ping a cada cliente activo con IP; el que no contesta
''' aparece "apagado". <see cref="RevisionClientes.Guardar"/> deja el
''' resultado en el sistema.
''' </summary>
Public Module RevisionClientes

    ''' <summary>
    ''' Tira el ping (ICMP) a cada cliente activo con IP capturada.
    ''' <paramref name="avance"/> reporta (actual, total) para la barra de
    ''' progreso; <paramref name="intentos"/> son los ICMP que se mandan a
    ''' cada cliente.
    ''' </summary>
    Public Function Ejecutar(servicio As MikrotikServicio, conn As MySql.Data.MySqlClient.MySqlConnection,
                                    Optional avance As Action(Of Integer, Integer) = Nothing,
                                    Optional intentos As Integer = 2) As ResultadoRevisionClientes
        Dim resultado As New ResultadoRevisionClientes()
        Dim salida As New StringBuilder()

        ' Only active clients (estatus = 1) with a non-empty IP are checked. The order uses the
        ' raw description, not the '(sin comunidad)' label, so clients with no community sort
        ' first.
        Dim dt = Datos.Consultar(conn,
            "SELECT c.id, c.nombre, COALESCE(c.ip,'') AS ip,
                    COALESCE(com.descripcion,'(sin comunidad)') AS comunidad,
                    COALESCE(p.nombre,'(sin plan)') AS plan
               FROM cliente c
               LEFT JOIN comunidad com ON com.id = c.id_comunidad
               LEFT JOIN plan_servicio p ON p.id = c.plan_id
              WHERE c.estatus = 1 AND COALESCE(c.ip,'') <> ''
              ORDER BY com.descripcion, c.nombre", Nothing)

        Dim total = dt.Rows.Count
        Dim hechos = 0
        For Each row As DataRow In dt.Rows
            hechos += 1
            ' Progress is reported before the client is pinged, so (total, total) arrives while
            ' the last ping is still running. With no rows it is never called.
            avance?.Invoke(hechos, total)
            Dim c As New ClienteRevisado With {
                .ClienteId = Convert.ToInt32(row("id")),
                .Nombre = Convert.ToString(row("nombre")),
                .Comunidad = Convert.ToString(row("comunidad")),
                .Ip = Convert.ToString(row("ip")).Trim(),
                .Plan = Convert.ToString(row("plan"))
            }
            ' An invalid IP is not sent to the router. It gets a result with nothing sent and 100
            ' percent loss, so it counts as down and is saved like any other.
            If Not MikrotikServicio.EsIPValida(c.Ip) Then
                c.Ping = New ResultadoPing() With {.Detalle = "IP inválida o sin capturar", .Enviados = 0, .Recibidos = 0, .PerdidaPorcentaje = 100}
            Else
                ' The IP is escaped before it goes into the router command, and each client gets
                ' intentos echo requests.
                c.Ping = DiagnosticoRed.ParsearPing(servicio.Ejecutar($"/ping address={MikrotikServicio.EscaparValor(c.Ip)} count={intentos}"))
            End If

            If Not c.Responde Then
                salida.AppendLine($"{c.Comunidad} — {c.Nombre} ({c.Ip}): NO RESPONDE")
            End If
            resultado.Clientes.Add(c)
        Next

        ' With zero rows this still reports "Los 0 clientes revisados responden."
        If resultado.Apagados = 0 Then salida.AppendLine($"Los {resultado.Revisados} clientes revisados responden.")
        resultado.Salida = salida.ToString()
        Return resultado
    End Function

    ''' <summary>Resumen corto de la revisión.</summary>
    Public Function Resumen(revision As ResultadoRevisionClientes) As String
        If revision Is Nothing OrElse revision.Revisados = 0 Then Return "No se revisó ningún cliente."
        If revision.Apagados = 0 Then Return $"Clientes: los {revision.Revisados} responden."
        ' At most four communities are named, the ones with the most down clients first. For
        ' example, six affected communities give four names followed by "y otras".
        Dim munis = revision.ApagadosPorComunidad.Select(Function(g) $"{g.Key} ({g.Count()})").Take(4)
        Dim texto = $"Clientes: {revision.Apagados} de {revision.Revisados} no responden — " & String.Join(", ", munis)
        If revision.ApagadosPorComunidad.Count() > 4 Then texto &= " y otras"
        Return texto & "."
    End Function

    ''' <summary>
    ''' Guarda la revisión en el sistema: el estado de red de cada cliente
    ''' (<see cref="EstadoRedCliente"/>) y un diagnóstico por cada cliente
    ''' que no respondió.
    ''' </summary>
    Public Sub Guardar(conn As MySql.Data.MySqlClient.MySqlConnection, revision As ResultadoRevisionClientes)
        If revision Is Nothing Then Exit Sub
        ' Every checked client is recorded, responding or not. Registrar skips ids of zero or less
        ' and hides its own errors.
        For Each c In revision.Clientes
            EstadoRedCliente.Registrar(conn, c.ClienteId, c.Ping, EstadoRedCliente.OrigenRutina)
        Next
        For Each c In revision.Clientes.Where(Function(x) Not x.Responde)
            ' Each diagnosis has its own Try, so one that fails does not stop the rest.
            Try
                Dim r As New ResultadoDiagnostico()
                r.Pasos.Add(New PasoDiagnostico() With {
                            .Dispositivo = New DispositivoRed() With {.Rol = "cliente", .Nombre = c.Nombre, .Ip = c.Ip},
                            .Ping = c.Ping})
                r.PuntoFalla = $"{c.Nombre} ({c.Ip})"
                r.Resumen = "No responde en la revisión de la mañana."
                r.Salida = $"{c.Comunidad} — {c.Nombre} ({c.Ip}): NO RESPONDE"
                DiagnosticoRed.GuardarDiagnostico(conn, 0, c.ClienteId, r)
            Catch
                ' Un diagnóstico que no se logra guardar no borra la revisión.
            End Try
        Next
    End Sub

End Module
