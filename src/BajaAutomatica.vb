Imports System.Text

''' <summary>
''' Baja automática por adeudo: manda al baúl, sin preguntar, a quien debe
''' MikrotikConfiguracion.MesesParaBajaAutomatica periodos o más. Los periodos se cuentan igual
''' que para el corte (CorteAdeudo.ObtenerMorosos: servicio instalado, no TRONKAL, sin prórroga
''' vigente, cargos anteriores al periodo vigente sin pago). MDIParent1 la revisa al entrar y
''' cada media hora, después del corte.
''' </summary>
Public Module BajaAutomatica

    ''' <summary>
    ''' Archiva a cada cliente que ya llegó al tope de periodos sin pagar y deja la baja en la
    ''' bitácora como automática, con el pendiente de recoger la antena. Nothing si la baja
    ''' automática está apagada o nadie llega al tope.
    ''' </summary>
    Public Function CorrerSiToca() As ResumenBaja
        If Not MikrotikConfiguracion.BajaAutomaticaActiva Then Return Nothing
        Dim meses = MikrotikConfiguracion.MesesParaBajaAutomatica

        Using conn = Datos.AbrirConexion()
            ' ObtenerMorosos lee prorroga_pago, que crea este paso.
            MikrotikEsquema.Asegurar(conn, False)
            Dim aArchivar = CorteAdeudo.ObtenerMorosos(conn).Where(Function(m) m.PeriodosVencidos >= meses).ToList()
            If aArchivar.Count = 0 Then Return Nothing

            Dim resumen As New ResumenBaja()
            For Each m In aArchivar
                Dim motivo = $"Baja automática por adeudo: {m.PeriodosVencidos} periodo(s) sin pagar, {m.Adeudo:C2}."
                Try
                    ' La MAC se lee antes: el cliente queda en estatus 0, pero su historial se muda.
                    Dim mac = Convert.ToString(Datos.Escalar(conn, "SELECT COALESCE(mac,'') FROM cliente WHERE id = @id",
                                                             Datos.Parametros("@id", m.ClienteId)))
                    Dim resultado = ArchivoClientes.Archivar(conn, m.ClienteId, motivo, False)
                    ' Archivar avisa con "OJO:" cuando no pudo quitarlo del router.
                    resumen.Archivados.Add($"{m.Nombre} ({m.Comunidad}): {m.PeriodosVencidos} periodo(s), {m.Adeudo:C2}" &
                        If(resultado.Contains("OJO:"), " — sigue en el router: quítalo a mano en Red › Router MikroTik.", ""))
                    BajaBitacora.Registrar(conn, m.ClienteId, ArchivoClientes.FolioDe(conn, m.ClienteId),
                                           m.Nombre, m.Comunidad, m.Ip, mac, motivo, m.PeriodosVencidos, m.Adeudo,
                                           BajaBitacora.RecogerAntena, True)
                Catch ex As Exception
                    resumen.Errores.Add($"{m.Nombre}: {ex.Message}")
                End Try
            Next
            Return resumen
        End Using
    End Function

    ''' <summary>El aviso de la corrida; "" si no hay nada que decir.</summary>
    Public Function Informe(resumen As ResumenBaja) As String
        If resumen Is Nothing OrElse (resumen.Archivados.Count = 0 AndAlso resumen.Fallidos = 0) Then Return ""
        Dim texto As New StringBuilder()
        If resumen.Archivados.Count > 0 Then
            texto.AppendLine($"Se mandaron al baúl {resumen.Archivados.Count} cliente(s) por deber {MikrotikConfiguracion.MesesParaBajaAutomatica} periodo(s) o más:")
            For Each renglon In resumen.Archivados
                texto.AppendLine("  • " & renglon)
            Next
            texto.AppendLine()
            texto.AppendLine($"Queda anotado «{BajaBitacora.RecogerAntena}» para cada uno en Bajas permanentes (baúl).")
        End If
        If resumen.Fallidos > 0 Then
            If texto.Length > 0 Then texto.AppendLine()
            texto.AppendLine($"No se pudo completar la baja de {resumen.Fallidos} cliente(s); se vuelve a intentar en la siguiente revisión:")
            For Each renglon In resumen.Errores
                texto.AppendLine("  • " & renglon)
            Next
        End If
        Return texto.ToString().TrimEnd()
    End Function

End Module
