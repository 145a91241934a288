''' <summary>
''' Mantenimiento de la base, a mano: lo mismo que MDIParent1 revisa al entrar.
''' Muestra en qué esquema va la base y los cambios de esquema pendientes
''' (MigracionesBD), y las tablas y columnas del esquema estándar que le faltan
''' (EstructuraBD.Revisar). Cada botón aplica su parte a pedido y el resultado
''' queda escrito abajo.
''' </summary>
Public Class mantenimientoBD

    ''' <summary>
    ''' The window opens already showing the current state, and both action buttons stay off until
    ''' Revisar finds something to apply.
    ''' </summary>
    Private Sub mantenimientoBD_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Revisar()
    End Sub

    Private Sub btnRevisar_Click(sender As Object, e As EventArgs) Handles btnRevisar.Click
        Revisar()
        Anotar("Revisión hecha.")
    End Sub

    ''' <summary>
    ''' Llena las dos listas. Cada parte tiene su propio Try: si una falla, la
    ''' otra se sigue mostrando.
    ''' </summary>
    Private Sub Revisar()
        ' Lists and buttons are reset before any query, so a part that fails leaves its list empty
        ' and its button off instead of showing stale results.
        lstMigraciones.Items.Clear()
        lstFaltantes.Items.Clear()
        btnAplicarMigraciones.Enabled = False
        btnEstandarizar.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Try
            Try
                Dim esquema As Integer
                Dim pendientes As List(Of DefinicionMigracion)
                ' The schema number and the pending list are read on one connection, which is
                ' closed before the form is filled.
                Using cnx = Datos.AbrirConexion()
                    esquema = MigracionesBD.EsquemaActual(cnx)
                    pendientes = MigracionesBD.Pendientes(cnx)
                End Using

                ' The base's schema comes from the database and the required one from
                ' ModVersionApp, so a mismatch can be seen here next to the pending list.
                lblEsquema.Text = $"La base va en el esquema {esquema}; el programa ({ModVersionApp.VersionApp}) necesita el {ModVersionApp.EsquemaRequerido}."
                For Each m In pendientes
                    lstMigraciones.Items.Add($"Esquema {m.NumeroEsquema} ({m.VersionApp}): {m.Descripcion}")
                Next
                ' The placeholder row goes in only when nothing is pending, and then the apply
                ' button stays off, so the placeholder is never counted in the confirmation.
                If pendientes.Count = 0 Then lstMigraciones.Items.Add("(Ninguno: la base está al día.)")
                ' A read-only session can see the pending changes but never gets the button
                ' enabled; the click handler checks read-only again anyway.
                btnAplicarMigraciones.Enabled = pendientes.Count > 0 AndAlso Not variables.SoloConsulta
            Catch ex As Exception
                lblEsquema.Text = "No se pudo leer el esquema de la base."
                Anotar("No se pudieron revisar los cambios de esquema: " & ex.Message)
            End Try

            Try
                Dim faltantes As List(Of FaltanteEstructura)
                ' This part opens its own connection, so a failure while opening or reading in the
                ' schema part does not stop this one from running.
                Using cnx = Datos.AbrirConexion()
                    faltantes = EstructuraBD.Revisar(cnx)
                End Using

                For Each f In faltantes
                    lstFaltantes.Items.Add(f.Descripcion)
                Next
                If faltantes.Count = 0 Then
                    ' Revisar no compara en la base histórica: ahí siempre da la lista vacía.
                    lstFaltantes.Items.Add(If(variables.SoloConsulta,
                                              "(La base histórica es de solo consulta: no se revisa.)",
                                              "(Nada: la estructura está completa.)"))
                End If
                ' As with migrations, a read-only session never gets this button, even when pieces
                ' are missing.
                btnEstandarizar.Enabled = faltantes.Count > 0 AndAlso Not variables.SoloConsulta
            Catch ex As Exception
                Anotar("No se pudo revisar la estructura de la base: " & ex.Message)
            End Try
        Finally
            ' Finally restores the cursor even if something outside the two inner Try blocks
            ' throws.
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnAplicarMigraciones_Click(sender As Object, e As EventArgs) Handles btnAplicarMigraciones.Click
        If Sesion.BloqueadoPorSoloConsulta(Me, "actualizar la estructura de la base") Then Exit Sub

        ' The count in the prompt is the number of rows in lstMigraciones; with the button enabled
        ' they are all pending changes, so 3 rows means 3 changes.
        If MessageBox.Show(Me,
                $"Se aplicarán {lstMigraciones.Items.Count} cambio(s) de esquema a la base." & Environment.NewLine & Environment.NewLine &
                "¿Aplicarlos ahora? (si prefieres respaldar primero, contesta No)",
                "Mantenimiento de BD",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub

        Me.Cursor = Cursors.WaitCursor
        Try
            Dim aplicados As Integer
            Dim esquema As Integer
            Using cnx = Datos.AbrirConexion()
                ' Anotar is passed as the progress callback, so each step shows up in txtResultado
                ' while the changes run.
                aplicados = MigracionesBD.AplicarPendientes(cnx, AddressOf Anotar)
                ' The schema is read again on the same connection after applying, so the message
                ' reports where the base actually ended up.
                esquema = MigracionesBD.EsquemaActual(cnx)
            End Using
            Anotar($"Base actualizada: {aplicados} cambio(s) aplicado(s). Ahora va en el esquema {esquema}; " &
                   "queda registrado en la tabla sistema_migraciones con la fecha y la versión.")
        Catch ex As Exception
            ' The error goes both to the log and to a message box, and Revisar still runs below,
            ' so the lists then show whatever is still pending.
            Anotar("ERROR: " & ex.Message)
            MessageBox.Show(Me,
                "No se pudo actualizar la estructura de la base: " & ex.Message & Environment.NewLine & Environment.NewLine &
                "Los cambios que sí se aplicaron quedaron anotados; el resto sigue pendiente.",
                "Mantenimiento de BD",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' This runs after the Finally on success and on failure, refreshing lists and buttons from
        ' the database rather than from what was assumed to be applied.
        Revisar()
    End Sub

    Private Sub btnEstandarizar_Click(sender As Object, e As EventArgs) Handles btnEstandarizar.Click
        If Sesion.BloqueadoPorSoloConsulta(Me, "estandarizar la base") Then Exit Sub

        If MessageBox.Show(Me,
                $"Se agregarán {lstFaltantes.Items.Count} pieza(s) de la estructura del sistema." & Environment.NewLine & Environment.NewLine &
                "SÓLO SE AGREGA lo que falta: no se borra ninguna tabla, no se cambia ninguna columna existente y no se toca ningún dato." &
                Environment.NewLine & Environment.NewLine & "¿Estandarizar la base ahora?",
                "Mantenimiento de BD",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub

        Me.Cursor = Cursors.WaitCursor
        Try
            Dim agregados As Integer
            ' noAplicadas starts as Nothing and is handed to Estandarizar, which may fill it; the
            ' check below treats Nothing and an empty list alike.
            Dim noAplicadas As List(Of String) = Nothing
            Using cnx = Datos.AbrirConexion()
                agregados = EstructuraBD.Estandarizar(cnx, noAplicadas)
            End Using
            ' agregados counts only the pieces that were added; the ones that could not be applied
            ' are listed below, one per line.
            Anotar($"Estructura estandarizada: {agregados} pieza(s) agregada(s).")
            If noAplicadas IsNot Nothing AndAlso noAplicadas.Count > 0 Then
                Anotar($"No se pudieron aplicar {noAplicadas.Count}:")
                For Each t In noAplicadas
                    Anotar("  · " & t)
                Next
            End If
        Catch ex As Exception
            Anotar("ERROR: " & ex.Message)
            MessageBox.Show(Me,
                "No se pudo estandarizar la base: " & ex.Message,
                "Mantenimiento de BD",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try

        Revisar()
    End Sub

    ''' <summary>
    ''' Agrega una línea, con la hora, al cuadro de resultados. También es el
    ''' aviso de avance de MigracionesBD.AplicarPendientes.
    ''' </summary>
    Private Sub Anotar(texto As String)
        ' AppendText adds the line at the end and scrolls to it; the time stamp comes from the
        ' local clock.
        txtResultado.AppendText($"[{DateTime.Now:HH:mm:ss}] {texto}{Environment.NewLine}")
        ' Un cambio largo bloquea la ventana; así la línea se ve antes de que empiece.
        txtResultado.Refresh()
    End Sub

End Class
