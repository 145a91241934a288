Imports System.Text

''' <summary>
''' El corte del periodo por adeudo aplicado solo: MDIParent1 lo revisa al entrar y cada media
''' hora. Corta igual que «Cortar a los marcados» de corteMensual, a todos los morosos que tienen
''' identificador de router: ServicioCliente.Cortar, bitácora CORTE_PERIODO y, lo que falla o no
''' llega al router, a la cola de MikrotikReintentos.
''' </summary>
Public Module CorteAutomatico

    ''' <summary>
    ''' Corta si el corte automático está encendido, ya llegó el día de corte (y, ese mismo día,
    ''' la hora de corte) y este periodo todavía no se corrió. Nothing si no tocaba cortar o no hay
    ''' a quién cortar.
    ''' </summary>
    Public Function CorrerSiToca() As ResumenCorte
        If Not MikrotikConfiguracion.CorteAutomaticoActivo OrElse Not CorteAdeudo.TocaCortar() Then Return Nothing
        ' El día mismo del corte se aplica a partir de la hora configurada; los días siguientes, ya.
        If Date.Today = CorteAdeudo.FechaCorteDelMes(Date.Today) AndAlso
           Date.Now.Hour < MikrotikConfiguracion.HoraCorte Then Return Nothing

        Dim resumen As New ResumenCorte()
        Dim aCortar As List(Of ClienteMoroso)
        Using conn = Datos.AbrirConexion()
            MikrotikEsquema.Asegurar(conn, False)
            If CorteAdeudo.YaSeCorrioEstePeriodo(conn) Then Return Nothing
            Dim morosos = CorteAdeudo.ObtenerMorosos(conn)
            resumen.Prorrogados = CorteAdeudo.ConProrroga(conn)
            ' Como en corteMensual, sin identificador no se puede cortar desde aquí.
            aCortar = morosos.Where(Function(m) Not String.IsNullOrWhiteSpace(m.Identificador)).ToList()
            resumen.SinIdentificador = morosos.Count - aCortar.Count
        End Using
        ' Sin nadie a quien cortar no queda nada en la bitácora, así que se vuelve a revisar en la
        ' siguiente vuelta (por ejemplo, cuando vence una prórroga).
        If aCortar.Count = 0 Then Return Nothing
        resumen.Intentados = aCortar.Count

        Using servicio As New MikrotikServicio()
            Dim conexion = servicio.Conectar()
            If Not conexion.Exito Then
                ' Router caído: nadie se corta, todos quedan pendientes con el motivo.
                resumen.Mensaje = conexion.Mensaje
                For Each m In aCortar
                    MikrotikReintentos.EncolarSeguro(m.ClienteId, MikrotikReintentos.Corte, m.Identificador, m.Nombre, conexion.Mensaje)
                Next
                Return resumen
            End If
            resumen.LlegoAlRouter = True

            Using conn = Datos.AbrirConexion()
                For Each m In aCortar
                    Dim res = ServicioCliente.Cortar(servicio, m.ClienteId, m.Identificador, m.Ip)
                    ' Cada intento queda en la bitácora; es lo que marca el periodo como corrido.
                    MikrotikEsquema.Registrar(conn, m.ClienteId, "CORTE_PERIODO", m.Identificador, m.Nombre, res)
                    If res.Exito Then
                        resumen.Cortados += 1
                        MikrotikReintentos.Resolver(conn, m.ClienteId, MikrotikReintentos.Corte, res.Mensaje)
                    Else
                        resumen.Fallidos += 1
                        MikrotikReintentos.Encolar(conn, m.ClienteId, MikrotikReintentos.Corte, m.Identificador, m.Nombre, res.Mensaje)
                        resumen.Mensaje &= $"{m.Nombre} ({m.Identificador}): {res.Mensaje}" & vbCrLf
                    End If
                Next
            End Using
        End Using
        Return resumen
    End Function

    ''' <summary>El aviso que MDIParent1 muestra después del corte automático.</summary>
    Public Function ParteDelCorte(resumen As ResumenCorte) As String
        Dim texto As New StringBuilder()
        If Not resumen.LlegoAlRouter Then
            texto.AppendLine($"Tocaba el corte del periodo a {resumen.Intentados} cliente(s) con adeudo, pero no se pudo entrar al router:")
            texto.AppendLine(resumen.Mensaje.Trim())
            texto.AppendLine()
            texto.AppendLine("Nadie quedó cortado: los cortes quedaron pendientes y se reintentan al iniciar el sistema (Red › Pendientes del router).")
        Else
            texto.AppendLine($"Se aplicó solo el corte del periodo: {resumen.Cortados} de {resumen.Intentados} cliente(s) cortado(s), {resumen.Fallidos} con error.")
            If resumen.Fallidos > 0 Then
                texto.AppendLine()
                texto.AppendLine("Los que fallaron quedaron pendientes y se reintentan al iniciar el sistema (Red › Pendientes del router):")
                texto.AppendLine(resumen.Mensaje.Trim())
            End If
        End If
        If resumen.SinIdentificador > 0 Then
            texto.AppendLine()
            texto.AppendLine($"{resumen.SinIdentificador} cliente(s) no tienen identificador de router capturado y no se cortaron: revísalos en Red › Corte del periodo por adeudo.")
        End If
        If resumen.Prorrogados > 0 Then
            texto.AppendLine()
            texto.AppendLine($"{resumen.Prorrogados} más quedaron fuera por prórroga vigente (Red › Prórrogas de pago).")
        End If
        Return texto.ToString().TrimEnd()
    End Function

End Module
