Imports MySql.Data.MySqlClient

''' <summary>
''' Compara el paquete de un cliente con lo que dice su ficha y con lo que le da el router.
''' 
''' Es también la puerta para cambiar el paquete de un cliente. Cambiar el paquete
''' cambia la cuota de la ficha y la de los recibos que siguen sin pagar. El cambio
''' queda anotado en plan_ajuste. Las bajadas quedan pendientes de avisar.
''' </summary>
Public Module AjustePlan

    ' estados de plan_ajuste.estado
    Public Const EstadoPendiente = "PENDIENTE"
    Public Const EstadoAutorizado = "AUTORIZADO"
    Public Const EstadoRechazado = "RECHAZADO"
    Public Const EstadoAplicado = "APLICADO"
    Public Const EstadoError = "ERROR"

#Region "Clases"

    ''' <summary>
    ''' la foto: lo que hay en la base y, si se pudo leer, lo que está en el router.
    ''' 
    ''' Se comparan el paquete, la ficha y el router. Cada diferencia queda como un aviso.
    ''' </summary>
    Public Class Desajuste
        Public Property ClienteId As Integer
        Public Property Nombre As String = ""
        Public Property TipoId As Integer
        Public Property Ip As String = ""
        Public Property Identificador As String = ""

        Public Property Plan As PlanServicio
        Public Property CuotaFicha As Decimal
        Public Property BajadaFicha As String = ""
        Public Property SubidaFicha As String = ""
        ''' <summary>La cantidad del recibo sin pagar más antiguo.</summary>
        Public Property ImportePendiente As Decimal
        Public Property CargosAbiertos As Integer
        Public Property VelocidadRouter As String = ""
        ''' <summary>
        ''' ¿se leyó el router de este cliente?
        ''' </summary>
        Public Property RouterLeido As Boolean
        ''' <summary>
        ''' Filled by Revisar and then LeerRouter; the list itself cannot be replaced.
        ''' </summary>
        Public ReadOnly Avisos As New List(Of String)
        Public ReadOnly Property VelocidadFicha As String
            Get
                Return BajadaFicha & "/" & SubidaFicha
            End Get
        End Property
        ''' <summary>¿El paquete, la ficha y el router están de acuerdo?</summary>
        Public ReadOnly Property Cuadra As Boolean
            Get
                ' No warnings means it agrees. That also covers a client whose fee is zero or
                ' less, and one whose router was not read.
                Return Avisos.Count = 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' lo que dice la puerta
    ''' </summary>
    Public Class Resultado
        Public Property Bien As Boolean
        Public Property Mensaje As String = ""
        Public Property CargosTocados As Integer
        ''' <summary>
        ''' The id of the plan_ajuste row written by Aplicar.
        ''' </summary>
        Public Property Folio As Integer
        Public Property EsBajada As Boolean
    End Class

#End Region

    ''' <summary>
    ''' arma la foto completa de un cliente: qué tiene, por qué no cuadra
    ''' 
    ''' Nada más LEE; no cambia nada.
    ''' </summary>
    Public Function Revisar(conn As MySqlConnection, clienteId As Integer) As Desajuste

        Dim tabla = Datos.Consultar(conn,
           "SELECT cl.id, cl.nombre, cl.id_tiposcliente, COALESCE(cl.ip,'') AS ip,
                    COALESCE(cl.usuario_mk,'') AS usuario_mk,
                    COALESCE(cl.cantidad,0) AS cantidad,
                    COALESCE(cl.velocidad_bajada,'') AS velocidad_bajada,
                    COALESCE(cl.velocidad_subida,'') AS velocidad_subida,
                    cl.plan_id,
                    (SELECT COUNT(*) FROM pagos p
                      WHERE p.cliente_id = cl.id AND p.fecha_pago IS NULL) AS abiertos,
                    (SELECT p.cantidad FROM pagos p
                      WHERE p.cliente_id = cl.id AND p.fecha_pago IS NULL
                      ORDER BY p.fecha_cargo LIMIT 1) AS importe_abierto
               FROM cliente cl WHERE cl.id = @id",
           Datos.Parametros("@id", clienteId))
        ' Nothing when the client id does not exist; callers must check before using the snapshot.
        If tabla.Rows.Count = 0 Then Return Nothing
        Dim fila = tabla.Rows(0)

        Dim d As New Desajuste With {
            .ClienteId = clienteId,
            .Nombre = Convert.ToString(fila("nombre")),
            .TipoId = If(fila.IsNull("id_tiposcliente"), 0, Convert.ToInt32(fila("id_tiposcliente"))),
            .Ip = Convert.ToString(fila("ip")),
            .Identificador = Convert.ToString(fila("usuario_mk")),
            .CuotaFicha = Convert.ToDecimal(fila("cantidad")),
            .BajadaFicha = Convert.ToString(fila("velocidad_bajada")),
            .SubidaFicha = Convert.ToString(fila("velocidad_subida")),
            .CargosAbiertos = Convert.ToInt32(fila("abiertos")),
            .ImportePendiente = If(fila.IsNull("importe_abierto"), 0D, Convert.ToDecimal(fila("importe_abierto")))
        }

        ' A null plan_id is passed as 0.
        d.Plan = CatalogoPlanes.Obtener(conn, If(fila.IsNull("plan_id"), 0, Convert.ToInt32(fila("plan_id"))))

        ' A fee of zero or less ends the check with no warnings, so Cuadra is True for such a
        ' client even without a plan.
        If d.CuotaFicha <= 0 Then Return d

        If d.Plan Is Nothing Then
            d.Avisos.Add("No tiene paquete asignado, así que no hay contra qué comparar lo que paga.")
            Return d
        End If

        If d.Plan.Tarifa <> d.CuotaFicha Then
            d.Avisos.Add("Su ficha dice " & d.CuotaFicha.ToString("C2") &
               " y el paquete «" & d.Plan.Nombre & "» vale " & d.Plan.Tarifa.ToString("C2") & ".")
        End If
        If d.Plan.Bajada <> d.BajadaFicha OrElse d.Plan.Subida <> d.SubidaFicha Then
            d.Avisos.Add("Su ficha dice " & d.VelocidadFicha &
               " y el paquete «" & d.Plan.Nombre & "» da " &
               d.Plan.Bajada & "/" & d.Plan.Subida & ".")
        End If
        ' Only the oldest unpaid charge, by fecha_cargo, is compared with the fee; newer open
        ' charges with another amount raise nothing.
        If d.CargosAbiertos > 0 AndAlso d.ImportePendiente > 0 AndAlso d.ImportePendiente <> d.CuotaFicha Then
            d.Avisos.Add("El recibo que va a pagar es de " & d.ImportePendiente.ToString("C2") &
               ", pero su cuota es " & d.CuotaFicha.ToString("C2") & ".")
        End If

        Return d
    End Function

    ''' <summary>
    ''' pregunta al router a qué velocidad anda de verdad y, si no coincide con
    ''' la ficha, lo agrega a los avisos.
    ''' 
    ''' El router solo avisa.
    ''' </summary>
    Public Sub LeerRouter(d As Desajuste)
        If d Is Nothing OrElse d.Ip = "" Then Return
        ' Any failure talking to the router is swallowed. The same goes for a failed connection or
        ' an IP with no queue. In each case RouterLeido stays False and the snapshot keeps only
        ' the database warnings.
        Try
            Using mk As New MikrotikServicio
                If Not mk.Conectar().Exito Then Return
                Dim colas = mk.ObtenerColasPorIp()
                Dim limite As String = Nothing
                If Not colas.TryGetValue(d.Ip, limite) Then Return

                d.RouterLeido = True
                d.VelocidadRouter = EnMegas(limite)

                ' VelocidadFicha is "/" only when both ficha speeds are empty; then there is
                ' nothing to compare and no warning is added.
                If d.VelocidadRouter <> "" AndAlso d.VelocidadFicha <> "/" AndAlso
                   d.VelocidadRouter <> d.VelocidadFicha Then
                    d.Avisos.Add("El router le está dando " & d.VelocidadRouter &
                       " y su ficha dice " & d.VelocidadFicha & ".")
                End If
            End Using
        Catch
        End Try
    End Sub

    ' "20000000/20000000"  ->  "20M/20M";  "1M/5M" (as the program writes it)  ->  "5M/1M"
    Private Function EnMegas(limite As String) As String
        Dim partes = (If(limite, "")).Split("/"c)
        ' Anything that is not two parts comes back as the raw text and is compared with the
        ' ficha as it stands.
        If partes.Length <> 2 Then Return If(limite, "")
        ' The router text holds upload first and download second, so partes(0) is the upload;
        ' the result is turned round to download/upload to match VelocidadFicha. A plain bit
        ' count is put in megas, a side already in k/M/G stays as written. Example:
        ' "20000000/10000000" gives "10M/20M".
        Dim bits As Long
        Dim subida = If(Long.TryParse(partes(0), bits), (bits / 1000000).ToString() & "M", partes(0))
        Dim bajada = If(Long.TryParse(partes(1), bits), (bits / 1000000).ToString() & "M", partes(1))
        Return bajada & "/" & subida
    End Function

    ''' <summary>
    ''' el paquete activo cuya tarifa es ese importe; si hay varios, prefiere
    ''' el del tipo de cliente y luego el de menor id.
    ''' </summary>
    Public Function PlanQueCorresponde(conn As MySqlConnection, tipoId As Integer,
                                       importe As Decimal) As PlanServicio
        CatalogoPlanes.Asegurar(conn)
        Dim fila = Datos.Consultar(conn,
           "SELECT id FROM plan_servicio
              WHERE activo = 1 AND tarifa = @importe
                AND (tipo_id IS NULL OR tipo_id = @tipo)
              ORDER BY (tipo_id = @tipo) DESC, id LIMIT 1",
           Datos.Parametros("@importe", importe, "@tipo", tipoId))
        If fila.Rows.Count = 0 Then Return Nothing
        Return CatalogoPlanes.Obtener(conn, Convert.ToInt32(fila.Rows(0)("id")))
    End Function


    ''' <summary>
    ''' los paquetes que este tipo de cliente puede tener.
    ''' </summary>
    Public Function ParaSuTipo(conn As MySqlConnection, tipoId As Integer,
                               Optional planActual As Integer = 0) As DataTable
        CatalogoPlanes.Asegurar(conn)
        Dim t = Datos.Consultar(conn,
           "SELECT id, nombre, tarifa, velocidad_subida, velocidad_bajada
               FROM plan_servicio
              WHERE (activo = 1 OR id = @actual)
                AND (tipo_id IS NULL OR tipo_id = @tipo OR id = @actual)
              ORDER BY tarifa",
           Datos.Parametros("@tipo", tipoId, "@actual", planActual))
        t.Columns.Add("etiqueta", GetType(String))
        For Each r As DataRow In t.Rows
            r("etiqueta") = Convert.ToString(r("nombre")) & " — " &
               Convert.ToDecimal(r("tarifa")).ToString("C2") & " · " &
               Convert.ToString(r("velocidad_bajada")) & " bajada / " &
               Convert.ToString(r("velocidad_subida")) & " subida"
        Next
        ' AcceptChanges leaves the rows unchanged after the added etiqueta column is filled.
        t.AcceptChanges()
        Return t
    End Function

    ''' <summary>
    '''  pregunta si es una bajada, que se obtiene del desajuste
    ''' </summary>
    Public Function EsBajada(d As Desajuste, nuevo As PlanServicio) As Boolean
        ' A missing snapshot or plan is never a downgrade.
        If nuevo Is Nothing OrElse d Is Nothing Then Return False
        Return EsBajada(d.CuotaFicha, d.BajadaFicha, nuevo.Tarifa, nuevo.Bajada)
    End Function

    ''' <summary>
    ''' Cambió el PRECIO hacia abajo, O CAMBIO la bajada a una menor que antes, sin importar la subida.
    ''' </summary>
    Public Function EsBajada(cuotaAntes As Decimal, bajadaAntes As String,
                             cuotaDespues As Decimal, bajadaDespues As String) As Boolean
        ' Either condition alone makes it a downgrade. 350 to 300 with the same speed is one, and
        ' so is the same fee going from 20M to 10M download. A cheaper plan with more speed still
        ' counts.
        If cuotaDespues < cuotaAntes Then Return True
        Return MenosMegas(bajadaDespues, bajadaAntes)
    End Function

    ''' <summary>
    ''' Anota un cambio hecho desde la ficha del cliente y pasa la cuota nueva a sus
    ''' recibos sin pagar. Devuelve cuántos recibos se tocaron.
    ''' </summary>
    Public Function RegistrarDesdeLaFicha(conn As MySqlConnection, clienteId As Integer,
                                          nombre As String, planAntes As PlanServicio,
                                          bajadaAntes As String, subidaAntes As String,
                                          cuotaAntes As Decimal, planNuevo As PlanServicio,
                                          cuotaNueva As Decimal, bajadaNueva As String,
                                          subidaNueva As String, motivo As String) As Integer

        Datos.ExigirBaseDeOperacion()
        ' Runs without a transaction on the caller's connection. The unpaid charges are updated
        ' before the log row is inserted, and the cliente row itself is not changed here.
        Dim tocados As Integer = Datos.Ejecutar(conn,
           "UPDATE pagos SET cantidad = @cuota WHERE cliente_id = @id AND fecha_pago IS NULL",
           Datos.Parametros("@cuota", cuotaNueva, "@id", clienteId))
        Dim baja As Boolean = EsBajada(cuotaAntes, bajadaAntes, cuotaNueva, bajadaNueva)
        Dim mensaje = AvisoTelegram.DeBajadaDePlan(nombre, clienteId, "", cuotaAntes,
                 cuotaNueva, bajadaAntes, bajadaNueva, subidaAntes, subidaNueva,
                 If(planAntes Is Nothing, "(sin plan)", planAntes.Nombre),
                 If(planNuevo Is Nothing, "(el mismo)", planNuevo.Nombre),
                 tocados, "Se cambió desde la ficha del cliente.", motivo,
                 Sesion.NombreUsuarioActual, DateTime.Now)


        ' The row is written straight as APLICADO with fecha_resolucion set to now. Downgrades go
        ' in with avisado 0 and their message so PorAvisar lists them; other changes go in already
        ' avisado and with no message.
        Datos.Ejecutar(conn,
           "INSERT INTO plan_ajuste
                (fecha, usuario, cliente_id, nombre, plan_antes, plan_despues,
                 cuota_antes, cuota_despues, bajada_antes, subida_antes,
                 bajada_despues, subida_despues, es_bajada, motivo, estado,
                 avisado, fecha_resolucion, cargos_tocados, detalle, mensaje)
             VALUES (@fecha,@usuario,@cli,@nom,@pa,@pd,@ca,@cd,@ba,@sa,@bd,@sd,@baja,
                     @mot,@est,@avisado,NOW(),@n,@det,@msg)",
           Datos.Parametros(
               "@fecha", DateTime.Now, "@usuario", Sesion.NombreUsuarioActual,
               "@cli", clienteId, "@nom", Recortar(nombre, 120),
               "@pa", If(planAntes Is Nothing, 0, planAntes.Id),
               "@pd", If(planNuevo Is Nothing, If(planAntes Is Nothing, 0, planAntes.Id), planNuevo.Id),
               "@ca", cuotaAntes, "@cd", cuotaNueva,
               "@ba", bajadaAntes, "@sa", subidaAntes,
               "@bd", bajadaNueva, "@sd", subidaNueva,
               "@baja", If(baja, 1, 0), "@mot", Recortar(motivo, 255),
               "@est", EstadoAplicado, "@avisado", If(baja, 0, 1),
               "@n", tocados, "@det", "desde la ficha del cliente",
               "@msg", If(baja, CObj(mensaje), Nothing)))

        Return tocados
    End Function

#Region "Apartado para manipular el número de la cuota y la velocidad"

    ' ¿La velocidad nueva es MENOR que la anterior? Compara 20M/20M con 25M/25M.
    Private Function MenosMegas(nueva As String, anterior As String) As Boolean
        Dim megasNueva As Decimal = SoloNumero(nueva)
        Dim megasAnterior As Decimal = SoloNumero(anterior)
        ' When either speed cannot be read, the download is not counted as lower, so EsBajada then
        ' depends on the price alone.
        If megasNueva < 0 OrElse megasAnterior < 0 Then Return False
        Return megasNueva < megasAnterior
    End Function

    ' Junta los dígitos y puntos del texto y los lee como número; -1 si no se puede
    Private Function SoloNumero(texto As String) As Decimal
        If String.IsNullOrWhiteSpace(texto) Then Return -1
        Dim n As Decimal
        ' Every digit and dot in the text is joined before parsing, so "20M" gives 20. Text with
        ' no digits gives -1.
        Return If(Decimal.TryParse(New String(texto.Where(
                 Function(c) Char.IsDigit(c) OrElse c = "."c).ToArray()), n), n, -1)
    End Function

#End Region

    ''' <summary>
    ''' Cambia el paquete de un cliente: su ficha, sus recibos sin pagar y su router.
    ''' </summary>
    Public Function Aplicar(conn As MySqlConnection, d As Desajuste, nuevo As PlanServicio,
                            motivo As String) As Resultado
        Dim res As New Resultado

        Datos.ExigirBaseDeOperacion()

        ' A plan with Id 0 is refused the same as none; res.Bien stays False on this and every
        ' other early return.
        If nuevo Is Nothing OrElse nuevo.Id = 0 Then
            res.Mensaje = "No señalaste el paquete nuevo."
            Return res
        End If

        ' EN UNA TRANSACCIÓN TODO O NADA.
        Dim ajusteId As Integer = 0
        Dim detalle As String = "sin IP capturada, no se tocó el router"
        Using tx = conn.BeginTransaction()
            Try
                ' 1. el cliente toma el paquete nuevo y su cuota
                Datos.Ejecutar(conn, tx,
                   "UPDATE cliente SET plan_id = @plan, cantidad = @cuota,
                            velocidad_bajada = @baj, velocidad_subida = @sub
                      WHERE id = @id",
                   Datos.Parametros(
                       "@plan", nuevo.Id, "@cuota", nuevo.Tarifa,
                       "@baj", nuevo.Bajada, "@sub", nuevo.Subida, "@id", d.ClienteId))

                ' 2. los recibos sin pagar pasan a la cuota del NUEVO paquete. Los
                '    pagados no se tocan.
                res.CargosTocados = Datos.Ejecutar(conn, tx,
                   "UPDATE pagos SET cantidad = @cuota
                      WHERE cliente_id = @id AND fecha_pago IS NULL",
                   Datos.Parametros("@cuota", nuevo.Tarifa, "@id", d.ClienteId))

                ' 3. y se anota AHÍ MISMO, en la misma transacción.
                Dim baja As Boolean = EsBajada(d, nuevo)
                ' The notice text is built here with the initial detalle text and built again once
                ' the router step has set detalle.
                Dim armarMensaje = Function() AvisoTelegram.DeBajadaDePlan(
                   d.Nombre, d.ClienteId, "", d.CuotaFicha, nuevo.Tarifa,
                   d.BajadaFicha, nuevo.Bajada, d.SubidaFicha, nuevo.Subida,
                   If(d.Plan Is Nothing, "(sin plan)", d.Plan.Nombre), nuevo.Nombre,
                   res.CargosTocados, detalle, motivo, Sesion.NombreUsuarioActual, DateTime.Now)
                Dim mensaje = armarMensaje()

                ' The log row goes in before the router is touched so that its id exists; its
                ' detalle is filled in after the router result is known.
                Datos.Ejecutar(conn, tx,
                   "INSERT INTO plan_ajuste
                        (fecha, usuario, cliente_id, nombre, plan_antes, plan_despues,
                         cuota_antes, cuota_despues, bajada_antes, subida_antes,
                         bajada_despues, subida_despues, es_bajada, motivo, estado,
                         avisado, fecha_resolucion, cargos_tocados, mensaje)
                     VALUES (@fecha,@usuario,@cli,@nom,@pa,@pd,@ca,@cd,@ba,@sa,@bd,@sd,@baja,
                             @mot,@est,@avisado,NOW(),@n,@msg)",
                   Datos.Parametros(
                       "@fecha", DateTime.Now, "@usuario", Sesion.NombreUsuarioActual,
                       "@cli", d.ClienteId, "@nom", d.Nombre,
                       "@pa", If(d.Plan Is Nothing, 0, d.Plan.Id), "@pd", nuevo.Id,
                       "@ca", d.CuotaFicha, "@cd", nuevo.Tarifa,
                       "@ba", d.BajadaFicha, "@sa", d.SubidaFicha,
                       "@bd", nuevo.Bajada, "@sd", nuevo.Subida,
                       "@baja", If(baja, 1, 0), "@mot", Recortar(motivo, 255),
                       "@est", EstadoAplicado, "@avisado", If(baja, 0, 1),
                       "@n", res.CargosTocados, "@msg", If(baja, CObj(mensaje), Nothing)))
                ' LAST_INSERT_ID is kept per connection, so it returns the id of the insert just
                ' above on this same conn.
                ajusteId = Datos.EscalarEntero(conn, tx, "SELECT LAST_INSERT_ID()", Nothing, 0)

                ' 4. si tiene IP, el router debe quedar con la velocidad nueva; si no se
                '    puede, se deshace todo.
                If d.Ip <> "" Then
                    Using mk As New MikrotikServicio
                        Dim rc = mk.Conectar()
                        If Not rc.Exito Then
                            ' Rolling back undoes the client, the charges and the log row
                            ' together; leaving the Using then disposes the transaction.
                            tx.Rollback()
                            res.Mensaje = "No se pudo entrar al router: " & rc.Mensaje & vbCrLf &
                               "No se cambió nada. El cliente sigue como estaba."
                            Return res
                        End If
                        ' si el router no acepta la velocidad, no se hace el cambio.
                        Dim r = mk.CambiarVelocidad(d.Identificador, d.Ip, nuevo.Subida,
                                                    nuevo.Bajada, True)
                        If Not r.Exito Then
                            tx.Rollback()
                            res.Mensaje = "El router no aceptó el cambio: " & r.Mensaje & vbCrLf & vbCrLf &
                               "Se deshizo todo. Vale más que no cambie nada a que su ficha diga una" &
                               " velocidad y el equipo le dé otra."
                            Return res
                        End If
                        detalle = "router: " & nuevo.Bajada & "/" & nuevo.Subida & " aplicado"
                        mensaje = armarMensaje()
                    End Using
                End If

                Datos.Ejecutar(conn, tx, "UPDATE plan_ajuste SET detalle = @det, mensaje = @msg WHERE id = @id",
                   Datos.Parametros("@det", Recortar(detalle, 255),
                                    "@msg", If(baja, CObj(mensaje), Nothing), "@id", ajusteId))

                tx.Commit()
                res.Bien = True
                res.Mensaje = d.Nombre & vbCrLf &
                   "   " & d.CuotaFicha.ToString("C2") & " " & d.VelocidadFicha &
                   "  ->  " & nuevo.Tarifa.ToString("C2") & " " & nuevo.Bajada & "/" & nuevo.Subida
                If res.CargosTocados > 0 Then _
                   res.Mensaje &= vbCrLf & "   " & res.CargosTocados.ToString() & " recibo(s) sin pagar" &
                             " quedaron a la cuota nueva"
                res.Mensaje &= vbCrLf & "   " & detalle
                res.EsBajada = baja
                res.Folio = ajusteId
                If baja Then
                    res.Mensaje &= vbCrLf & vbCrLf & "Es una BAJADA (folio " & ajusteId.ToString() &
                                   "). Esto es lo que se avisa:" & vbCrLf & vbCrLf &
                                   AvisoTelegram.SinEtiquetas(mensaje)
                End If
            Catch ex As Exception
                ' Rollback is wrapped because it can itself throw once the transaction or
                ' connection has already failed; the original error is the one reported.
                Try
                    tx.Rollback()
                Catch
                End Try
                res.Mensaje = "No se pudo cambiar el paquete: " & ex.Message
            End Try
        End Using

        ' The history entry is written after the commit and outside the transaction. Its errors
        ' are swallowed, so a logging failure never turns an applied change into a failure. The
        ' last argument is EstadoAplicado when the client has an IP and EstadoNoIntentado otherwise.
        If res.Bien Then
            Try
                BitacoraPlan.Registrar(conn, d.ClienteId, d.Nombre, d.Plan, d.VelocidadFicha, nuevo,
                  motivo, If(d.Ip <> "", BitacoraPlan.EstadoAplicado, BitacoraPlan.EstadoNoIntentado))
            Catch
            End Try
        End If

        Return res
    End Function

#Region "Avisos"

    ' Las bajadas que todavía no se han avisado.
    Public Function PorAvisar(conn As MySqlConnection) As DataTable
        ' In this module only downgrades are inserted with avisado 0, so this lists the pending
        ' notices, oldest first.
        Return Datos.Consultar(conn,
           "SELECT id, fecha, usuario, cliente_id, nombre, cuota_antes, cuota_despues,
                    bajada_antes, subida_antes, bajada_despues, subida_despues, motivo,
                    estado, cargos_tocados, detalle, mensaje
               FROM plan_ajuste WHERE es_bajada = 1 AND avisado = 0 ORDER BY fecha", Nothing)
    End Function


    Private Function Recortar(texto As String, tope As Integer) As String
        If texto Is Nothing Then Return ""
        ' A null text becomes ""; longer text is cut to tope characters.
        Return If(texto.Length <= tope, texto, texto.Substring(0, tope))
    End Function

#End Region

End Module
